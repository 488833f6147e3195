''' Stand-in for the accounting Server that the PRIBEREX client talks to (we don't have it);
''' written from the client's code (its exchange layer, src/МодульФункций.vb, and the requests its windows send), not from any published product.
''' This file: the data — UTF-8 text files of the data directory ("*" lines are comments):
''' база.txt, пользователи.txt, USERS.txt, PROTO.txt, счета.txt, дерево.txt, проводки.txt,
''' журнал.txt, формы\*.txt — and the accounting over them.

Public Class Счёт
    Public Код, Имя, Родитель As String
    Public Сальдо As Decimal             ' на начало года, Дт +, Кт −
End Class

' Узел дерева видов операций, разобранный так же, как его разбирает клиент.
Public Class Узел
    Public Имя As String = "", Контекст As String = ""
    Public Группа, ВводСуммы, Выбор As Boolean
    Public Родитель As Узел
    Public Дети As New List(Of Узел)

    Public Function Вопрос() As Boolean
        Return Имя.StartsWith("?")
    End Function

    Public Function Терминатор() As Boolean
        Return Группа AndAlso Not ВводСуммы AndAlso Имя.Trim() = ""
    End Function

    ' Подпись вопроса «?тип подпись».
    Public Function Метка() As String
        Dim м = Regex.Match(Имя, "^\? *[^ ]* (.*)$")
        Return If(м.Success, м.Groups(1).Value, "")
    End Function
End Class

' Строка журнала: операция или рамка «{»/«}» групповой операции.
Public Class Оп
    Public Мс, Дн As Integer
    Public ПД As String = "0"
    Public Сумма As Decimal
    Public Тело As String = "", Коммент As String = "", Польз As String = "", Штамп As String = "", Код As String = ""

    ' Строка журнала, как её читает журнал операций клиента; так она и хранится в журнал.txt.
    Public Function Строка() As String
        Return "O MC=" & Мс & " DC=" & Дн & " PD=" & ПД & " " & Сумма.ToString("0.00", Инв) &
            "·" & Тело & "···" & Коммент & "·" & Польз & "·" & Штамп & "·" & Код & "·"
    End Function

    Public Shared Function Разобрать(с As String) As Оп
        Dim и = с.IndexOf("·"c), о As New Оп
        For Each т In с.Substring(2, и - 2).Split(Пробел, StringSplitOptions.RemoveEmptyEntries)
            Select Case Left(т, 3)
                Case "MC=" : о.Мс = CInt(т.Substring(3))
                Case "DC=" : о.Дн = CInt(т.Substring(3))
                Case "PD=" : о.ПД = т.Substring(3)
                Case Else : о.Сумма = Decimal.Parse(т, Инв)
            End Select
        Next
        Dim и3 = с.IndexOf("···")
        о.Тело = с.Substring(и + 1, и3 - и - 1)
        Dim ч = с.Substring(и3 + 3).TrimEnd("·"c).Split("·"c)
        о.Код = ч(ч.Length - 1)
        о.Штамп = ч(ч.Length - 2)
        о.Польз = ч(ч.Length - 3)
        о.Коммент = String.Join(" ", ч.Take(ч.Length - 3))
        Return о
    End Function

    Public Function Рамка() As Boolean
        Return Тело = "{" OrElse Тело = "}"
    End Function
End Class

' Поле тела операции: К — категория, В — вопрос «·метка·значение·», С — субсчёт «■код».
Public Class Поле
    Public Вид As Char
    Public Метка As String = "", Значение As String = ""

    ' Разбор тела, как ПолеОперации.РазобратьТело клиента.
    Public Shared Function РазобратьТело(тело As String) As List(Of Поле)
        Dim поля As New List(Of Поле)
        Dim f = тело.TrimEnd("·"c).Split("·"c)
        Dim i = 0
        Do Until i >= f.Length
            If f(i) = "" AndAlso i + 1 < f.Length Then
                поля.Add(New Поле With {.Вид = "В"c, .Метка = f(i + 1), .Значение = If(i + 2 < f.Length, f(i + 2).Trim(), "")})
                i += 2
            ElseIf f(i).StartsWith("■") Then
                поля.Add(New Поле With {.Вид = "С"c, .Значение = ПервоеСлово(f(i).Substring(1))})
            ElseIf f(i) <> "" Then
                поля.Add(New Поле With {.Вид = "К"c, .Метка = f(i), .Значение = f(i)})
            End If
            i += 1
        Loop
        Return поля
    End Function

    Public Shared Function ПервоеСлово(s As String) As String
        Return s.Trim().Split(" "c)(0)
    End Function
End Class

Public Class Данные
    Public Каталог As String
    Public Метка As String = "Демо-база"
    Public Год As Integer = 2026
    Public Пользователи As New Dictionary(Of String, String())   ' ЛОГИН → {пароль, имя}
    Public Счета As New List(Of Счёт)
    Public СтрокиДерева As List(Of String)
    Public Корень As New Узел With {.Группа = True}
    Public Правила As New Dictionary(Of String, String)          ' «А/Б» → «Дт Кт; Дт Кт»
    Public Журнал As List(Of Оп)
    Private ReadOnly _выданные As New Dictionary(Of String, Integer)

    Public Sub New(каталог As String)
        Me.Каталог = каталог
        For Each с In Строки("база.txt")
            If с.StartsWith("МЕТКА=") Then Метка = с.Substring(6).Trim()
            If с.StartsWith("ГОД=") Then Год = CInt(с.Substring(4))
        Next
        For Each с In Строки("пользователи.txt")
            Dim ч = с.Split("·"c)
            Пользователи(ч(0).Trim().ToUpperInvariant()) = {ч(1), ч.Last().Trim()}
        Next
        For Each с In Строки("счета.txt")
            Dim ч = с.Split("·"c)
            Счета.Add(New Счёт With {.Код = ч(0).Trim(), .Имя = ч(1).Trim(), .Родитель = ч(2).Trim(), .Сальдо = CDec(Val(ч(3)))})
        Next
        СтрокиДерева = Строки("дерево.txt")
        ПостроитьДерево()
        For Each с In Строки("проводки.txt")
            Правила(с.Split("="c)(0).Trim()) = с.Split("="c)(1).Trim()
        Next
        Журнал = Строки("журнал.txt").Select(Function(с) Оп.Разобрать(с)).OrderBy(Function(о) Ключ(о)).ToList()
    End Sub

    ' Строки файла без пустых и комментариев «*».
    Public Function Строки(имя As String) As List(Of String)
        Dim путь = Path.Combine(Каталог, имя)
        If Not File.Exists(путь) Then Return New List(Of String)
        Return File.ReadAllLines(путь, Encoding.UTF8).Where(Function(с) с.Trim() <> "" AndAlso Not с.StartsWith("*")).ToList()
    End Function

    ' Порядок журнала: месяц, день, место в дне (-1, 0, 1).
    Private Shared Function Ключ(о As Оп) As Integer
        Return (о.Мс * 100 + о.Дн) * 10 + If(о.ПД = "-1", 0, If(о.ПД = "1", 2, 1))
    End Function

#Region "Дерево видов"
    ' Разбор дерева, как в клиенте (Kachestvo.vb, ДеревоВидов.ПостроитьДерево).
    Private Sub ПостроитьДерево()
        Dim уровни As New Dictionary(Of Integer, Узел) From {{1, Корень}}
        Dim пропуск = -1
        For Each исх In СтрокиДерева
            Dim с = исх.TrimStart("◄"c), уровень = исх.Length - с.Length + 1
            If пропуск >= 0 AndAlso уровень > пропуск Then Continue For
            пропуск = -1
            Dim у As New Узел
            If с.StartsWith("►") Then
                с = с.Substring(1)
                у.Имя = с : у.Группа = True : у.ВводСуммы = (с.Trim() = "$")
                If с.StartsWith("►") Then Continue For
            Else
                Dim р = с.IndexOf("·"c)
                If с.StartsWith("?") AndAlso р > 0 AndAlso р < с.Length - 1 Then у.Контекст = с.Substring(р + 1) : с = с.Substring(0, р).Trim()
                у.Имя = с.Replace("\", "")
            End If
            у.Выбор = Not у.ВводСуммы AndAlso у.Имя.TrimStart().StartsWith("@")
            If {"{", "}", "null"}.Contains(у.Имя.Trim().ToLowerInvariant()) Then
                пропуск = уровень
            ElseIf уровни.ContainsKey(уровень - 1) Then
                у.Родитель = уровни(уровень - 1)
                у.Родитель.Дети.Add(у)
                уровни(уровень) = у
            End If
        Next
        ПометитьВыбор(Корень)
    End Sub

    ' Соседи первого ребёнка-суммы или терминатора — выборы счёта.
    Private Sub ПометитьВыбор(у As Узел)
        If у.Дети.Count > 0 AndAlso (у.Дети(0).ВводСуммы OrElse у.Дети(0).Терминатор()) Then
            For Each д In у.Дети.Skip(1).Where(Function(х) Not х.ВводСуммы) : д.Выбор = True : Next
        End If
        For Each д In у.Дети : ПометитьВыбор(д) : Next
    End Sub

    ' Узлы пути от корня до листа, у листа суммы или терминатора — и соседи-выборы счёта
    ' (как ДеревоВидов.ЗвеньяУзлов).
    Private Function Звенья(лист As Узел) As List(Of Узел)
        Dim з As New List(Of Узел)
        Dim у = лист
        While у IsNot Корень : з.Insert(0, у) : у = у.Родитель : End While
        If лист.ВводСуммы OrElse лист.Терминатор() Then з.AddRange(лист.Родитель.Дети.Where(Function(д) д IsNot лист AndAlso д.Выбор))
        Return з
    End Function

    Private Iterator Function Листья(у As Узел) As IEnumerable(Of Узел)
        For Each д In у.Дети
            If д.Дети.Count = 0 Then Yield д
            For Each л In Листья(д) : Yield л : Next
        Next
    End Function

    ' Вид операции, которому соответствует тело: узлы его полей по порядку (без суммы и
    ' терминаторов) и признак ввода суммы; Nothing — такого вида в дереве нет.
    Public Function НайтиВид(поля As List(Of Поле), ByRef сСуммой As Boolean) As List(Of Узел)
        For Each лист In Листья(Корень)
            Dim все = Звенья(лист)
            Dim з = все.Where(Function(у) Not у.ВводСуммы AndAlso Not у.Терминатор()).ToList()
            If з.Count = поля.Count AndAlso Enumerable.Range(0, з.Count).All(Function(i) If(поля(i).Вид = "К"c,
                    Not з(i).Вопрос() AndAlso Not з(i).Выбор AndAlso з(i).Имя.Trim() = поля(i).Метка.Trim(),
                    If(поля(i).Вид = "В"c, з(i).Вопрос() AndAlso з(i).Метка() = поля(i).Метка, з(i).Выбор))) Then
                сСуммой = все.Any(Function(у) у.ВводСуммы)
                Return з
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "Счета и проводки"
    Public Function НайтиСчёт(код As String) As Счёт
        Return Счета.FirstOrDefault(Function(с) с.Код = код)
    End Function

    Public Function Субсчета(код As String) As List(Of Счёт)
        Return Счета.Where(Function(с) с.Родитель = код).ToList()
    End Function

    Public Shared Function ПутьВида(поля As List(Of Поле)) As String
        Return String.Join("/", поля.Where(Function(п) п.Вид = "К"c).Select(Function(п) п.Метка.Trim()))
    End Function

    ' Проводки {Дт, Кт} по правилу вида; операнд «■k» — k-й субсчёт тела, «?k» — значение
    ' k-го вопроса, иначе код счёта. У рамок и видов без правила проводок нет.
    Public Function Проводки(о As Оп) As List(Of String())
        Dim поля = Поле.РазобратьТело(о.Тело), правило As String = Nothing
        If о.Рамка() OrElse Not Правила.TryGetValue(ПутьВида(поля), правило) Then Return New List(Of String())
        Dim операнд = Function(т As String)
                          If т.Length < 2 OrElse (т(0) <> "■"c AndAlso т(0) <> "?"c) Then Return т
                          Dim подходящие = поля.Where(Function(п) п.Вид = If(т(0) = "■"c, "С"c, "В"c)).ToList()
                          Dim k = CInt(т.Substring(1))
                          Return If(k <= подходящие.Count, Поле.ПервоеСлово(подходящие(k - 1).Значение), "")
                      End Function
        Return правило.Split(";"c).Select(Function(пара) пара.Split(Пробел, StringSplitOptions.RemoveEmptyEntries).Select(операнд).ToArray()).
            Where(Function(п) п.Length >= 2).ToList()
    End Function

    ' Счёт «счёт» — это «код» или его субсчёт.
    Public Function ВСчёте(счёт As String, код As String) As Boolean
        Dim с = НайтиСчёт(счёт)
        Return счёт = код OrElse (с IsNot Nothing AndAlso с.Родитель = код)
    End Function

    Public Function ДатаОп(о As Оп) As Date
        Return New Date(Год, о.Мс, о.Дн)
    End Function

    ' {сальдо на начало, дебет, кредит, сальдо на конец} счёта с субсчетами за период.
    Public Function Обороты(код As String, с As Date, по As Date) As Decimal()
        Dim р(3) As Decimal
        р(0) = Счета.Where(Function(сч) ВСчёте(сч.Код, код)).Sum(Function(сч) сч.Сальдо)
        For Each о In Журнал.Where(Function(х) ДатаОп(х) <= по)
            For Each п In Проводки(о)
                Dim дт = If(ВСчёте(п(0), код), о.Сумма, 0D), кт = If(ВСчёте(п(1), код), о.Сумма, 0D)
                If ДатаОп(о) < с Then
                    р(0) += дт - кт
                Else
                    р(1) += дт
                    р(2) += кт
                End If
            Next
        Next
        р(3) = р(0) + р(1) - р(2)
        Return р
    End Function
#End Region

#Region "Запись"
    Public Sub ЗаписатьЖурнал()
        Записать("журнал.txt", "* Журнал операций: строки журнала, как их читает журнал операций клиента, по дате и месту в дне", Журнал.Select(Function(о) о.Строка()))
    End Sub

    Public Sub ЗаписатьСчета()
        Записать("счета.txt", "* Счета: код·наименование·родитель (у субсчёта)·сальдо на начало года (Дт +, Кт -)",
                 Счета.Select(Function(с) с.Код & "·" & с.Имя & "·" & с.Родитель & "·" & If(с.Сальдо = 0, "", с.Сальдо.ToString(Инв))))
    End Sub

    Private Sub Записать(имя As String, шапка As String, строки As IEnumerable(Of String))
        Dim путь = Path.Combine(Каталог, имя)
        File.WriteAllLines(путь & ".tmp", {шапка}.Concat(строки), New UTF8Encoding(False))
        File.Delete(путь)
        File.Move(путь & ".tmp", путь)
    End Sub

    ' Новый код: буква месяца, три буквы логина, номер (KADM-001); удалённый код за время
    ' работы снова не выдаётся.
    Public Function НовыйКод(месяц As Integer, логин As String) As String
        Dim начало = ChrW(64 + месяц) & (Regex.Replace(логин.ToUpperInvariant(), "[^A-Z]", "") & "XXX").Substring(0, 3) & "-"
        Dim номер = Журнал.Where(Function(о) о.Код.StartsWith(начало)).Select(Function(о) CInt(о.Код.Substring(5))).DefaultIfEmpty(0).Max()
        If _выданные.ContainsKey(начало) Then номер = Math.Max(номер, _выданные(начало))
        _выданные(начало) = номер + 1
        Return начало & (номер + 1).ToString("000")
    End Function

    ' Место новой строки: после последней строки той же или более ранней даты и места в дне.
    Public Function МестоВставки(о As Оп) As Integer
        Dim i = Журнал.Count
        While i > 0 AndAlso Ключ(Журнал(i - 1)) > Ключ(о) : i -= 1 : End While
        Return i
    End Function
#End Region

End Class
