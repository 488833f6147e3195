''' Stand-in for the accounting Server that the PRIBEREX client talks to (we don't have it);
''' written from the client's code (its exchange layer, src/МодульФункций.vb, and the requests its windows send), not from any published product.
''' This file: one request (prefix, core lines, #CT/#A1/#A2, REQ body) and the answers.

Public Class Запрос
    Public Shared Данные As Данные
    Public Shared КаталогОбмена As String
    ' Последний текст формы G по логину и имени: правленый ответ приходит без тела.
    Private Shared ReadOnly _кэшG As New Dictionary(Of String, List(Of String))

    Public Логин As String = ""
    Private _пароль As String
    Public Числа As Integer = 2          ' p префикса: 1 — разделять разряды, 2 — копейки
    Public Хранить As Boolean            ' s префикса: кэшировать документы L в TXA\
    Public НачДата, КонДата As Date
    Public Ядро As String = ""
    Public Строки As New List(Of String)
    Public Контекст As String = "", А1 As String = "", А2 As String = ""
    Public Тело As List(Of String)
    Public Изменены As Boolean           ' данные изменены — обновить UPTI1

    Public Sub New(вход As List(Of String), тело As List(Of String))
        Me.Тело = тело
        НачДата = New Date(Данные.Год, 1, 1)
        КонДата = New Date(Данные.Год, 12, 31)
        ' Префикс делится только по первым трём «·».
        Dim ч = вход(0).Split({"·"c}, 4)
        If ч.Length < 4 Then Return
        Логин = ч(0).Trim().ToUpperInvariant()
        _пароль = ч(1)
        Флаги(ч(2))
        Строки.Add(ч(3))
        For Each с In вход.Skip(1)
            If с.StartsWith("#CT") Then
                Контекст = Mid(с, 5)
            ElseIf с.StartsWith("#A1") Then
                А1 = Mid(с, 5)
            ElseIf с.StartsWith("#A2") Then
                А2 = Mid(с, 5)
            ElseIf с.Trim() <> "" Then
                Строки.Add(с)
            End If
        Next
        Ядро = Строки(0)
    End Sub

    ' «6<p><s><M1>2<M2><D1><D2>»: месяцы A..L, день Chr(64+d), «@» — первый или последний день.
    Private Sub Флаги(ф As String)
        If ф.Length < 8 OrElse ф(0) <> "6"c Then Return
        Числа = AscW(ф(1)) - 48
        Хранить = ф(2) = "1"c
        Dim м1 = AscW(ф(3)) - 64, м2 = AscW(ф(5)) - 64
        If м1 < 1 OrElse м1 > 12 OrElse м2 < 1 OrElse м2 > 12 Then Return
        НачДата = Дата(м1, If(ф(6) = "@"c, 1, AscW(ф(6)) - 64))
        КонДата = Дата(м2, If(ф(7) = "@"c, 31, AscW(ф(7)) - 64))
    End Sub

    ' Дата базового года; день вне месяца прижимается к его краю.
    Private Function Дата(м As Integer, д As Integer) As Date
        Return New Date(Данные.Год, м, Math.Max(1, Math.Min(д, Date.DaysInMonth(Данные.Год, м))))
    End Function

    Public Function Выполнить() As List(Of String)
        If Строки.Count = 0 Then Return Сп("E-01 Нет префикса запроса")
        Dim п As String() = Nothing
        If Not Данные.Пользователи.TryGetValue(Логин, п) OrElse п(0) <> _пароль Then Return Сп("E-03 Неизвестное имя или пароль")
        Dim я = Ядро.Trim()
        Select Case я.Split(" "c)(0).ToUpperInvariant()
            Case "I", "I:" : Return Сп("YES", Данные.Метка, CStr(Данные.Год), (Данные.Год Mod 100).ToString("00"), (Date.Today.Year Mod 100).ToString("00"))
            Case "U:" : Return Пользователи()
            Case "T" : Return New List(Of String)(Данные.СтрокиДерева)
            Case "F" : Return СписокФорм()
            Case "W" : Return ПроверкаФорм()
            Case "R" : Return ЗапросR(я.Substring(1))
            Case "J" : Return Журнал(я.Substring(1))
            Case "E" : Return Сп(Скрипты.Вычислить(я.Substring(1).Trim(), Me))
            Case "L" : Return Документ(я.Substring(1).Trim())
            Case "G" : Return ФормаG(я.Substring(1))
            Case "O", "A", "D" : Return Пакет()
        End Select
        Return Сп("E-01 Неизвестный запрос: " & я)
    End Function

#Region "Вспомогательное"
    Private Shared Function Сп(ParamArray строки As String()) As List(Of String)
        Return New List(Of String)(строки)
    End Function

    Public Function Число(x As Decimal) As String
        Return x.ToString(If((Числа And 1) <> 0, "#,##0", "0") & If((Числа And 2) <> 0, ".00", ""), Инв)
    End Function

    Public Function Период() As String
        Return НачДата.ToString("dd.MM.yyyy") & " - " & КонДата.ToString("dd.MM.yyyy")
    End Function

    ' F5 в таблицах: журнал периода по счёту строки (#0).
    Private Function F5() As String
        Return "N:F5:J O MC=" & НачДата.Month & "," & КонДата.Month & " " & НачДата.Day & "," & КонДата.Day & " ALL ACC=#0"
    End Function

    ' Имя формы — до первой «·»; ответы — через «·», без последнего пустого.
    Private Shared Function РазобратьИмя(текст As String, ответы As List(Of String)) As String
        Dim и = текст.IndexOf("·"c)
        If и < 0 Then Return текст.Trim()
        ответы.AddRange(текст.Substring(и + 1).Split("·"c).Select(Function(о) о.Trim()))
        If ответы.Last() = "" Then ответы.RemoveAt(ответы.Count - 1)
        Return текст.Substring(0, и).Trim()
    End Function

    ' Строка таблицы: код с пробелом (его берут ВыборСчета и #0), «│», наименование, суммы.
    Private Function СтрокаСчёта(код As String, имя As String, суммы As IEnumerable(Of Decimal)) As String
        Return (код & " ").PadRight(6) & "│" & Скрипты.Лев(имя, 25) & String.Concat(суммы.Select(Function(с) "│" & Число(с).PadLeft(13)))
    End Function

    Private Function Найти(код As String) As Оп
        Return Данные.Журнал.FirstOrDefault(Function(о) о.Код = код.Trim())
    End Function

    Private Function ИмяСчёта(код As String) As String
        Dim с = Данные.НайтиСчёт(код)
        Return If(с Is Nothing, "?", с.Имя)
    End Function

    Private Function ФайлыФорм() As IEnumerable(Of String)
        Dim к = Path.Combine(Данные.Каталог, "формы")
        Return If(Directory.Exists(к), Directory.GetFiles(к, "*.txt").OrderBy(Function(ф) ф, StringComparer.Ordinal), Enumerable.Empty(Of String))
    End Function

    Private Shared Function ПрочитатьФорму(файл As String) As List(Of String)
        Return File.ReadAllLines(файл, Encoding.UTF8).ToList()
    End Function
#End Region

#Region "Списки и формы"
    ' U: — число пользователей, имена, пустая строка, 12 строк «␠число операций месяца».
    Private Function Пользователи() As List(Of String)
        Dim рез = Сп(CStr(Данные.Пользователи.Count))
        рез.AddRange(Данные.Пользователи.Keys)
        рез.Add(" ")
        For м = 1 To 12
            Dim мм = м
            рез.Add(" " & Данные.Журнал.Where(Function(о) о.Мс = мм AndAlso Not о.Рамка()).Count())
        Next
        Return рез
    End Function

    ' F: «ФОРМА описание» (описание — первая строка «*» формы); Enter открывает R <ФОРМА>.
    Private Function СписокФорм() As List(Of String)
        Dim рез = Сп(" Форма      Описание")
        For Each ф In ФайлыФорм()
            рез.Add(Path.GetFileNameWithoutExtension(ф).PadRight(10) & " " & If(ПрочитатьФорму(ф).FirstOrDefault(Function(с) с.StartsWith("*")), "*").Substring(1).Trim())
        Next
        рез.Add("__sys001   Оборотный баланс (R sys1)")
        рез.Add("■ Enter - открыть форму")
        Return рез
    End Function

    ' W FORM: «ФОРМА OK» или «ФОРМА строка n: ошибка» по каждой форме Сервера.
    Private Function ПроверкаФорм() As List(Of String)
        Dim рез = Сп(" Проверка форм Сервера")
        Dim плохих = 0
        For Each ф In ФайлыФорм()
            Dim имя = Path.GetFileNameWithoutExtension(ф).PadRight(10)
            Dim ош = Скрипты.Проверить(ПрочитатьФорму(ф))
            If ош.Count > 0 Then плохих += 1
            рез.AddRange(If(ош.Count = 0, {имя & " OK"}, ош.Select(Function(о) имя & " " & о)))
        Next
        рез.Add("■ Форм: " & ФайлыФорм().Count() & ", с ошибками: " & плохих)
        Return рез
    End Function

    Private Function ЗапросR(текст As String) As List(Of String)
        Dim ответы As New List(Of String)
        Dim имя = РазобратьИмя(текст, ответы)
        Select Case имя.ToUpperInvariant()
            Case "" : Return Сп("E-01 Нет имени формы")
            Case "USERS" : Return СтартовыеСтроки()
            Case "PROTO" : Return Данные.Строки("PROTO.txt")
            Case "SYS1", "__SYS001" : Return Баланс(ответы)
            Case "__SYS000" : Return ПроводкиОперации(ответы)
        End Select
        Dim файл = ФайлыФорм().FirstOrDefault(Function(ф) String.Equals(Path.GetFileNameWithoutExtension(ф), имя, StringComparison.OrdinalIgnoreCase))
        If файл IsNot Nothing Then Return Форма(имя, ПрочитатьФорму(файл), ответы)
        Dim код = имя.TrimStart("@"c).Trim()
        If Данные.НайтиСчёт(код) IsNot Nothing Then Return СписокСубсчетов(код)
        Return Сп("E-02 Нет формы или счёта " & имя)
    End Function

    ' R USERS: строки USERS.txt; «ЛОГИН·строка» — только этому пользователю.
    Private Function СтартовыеСтроки() As List(Of String)
        Dim рез = Сп()
        For Each с In Данные.Строки("USERS.txt")
            Dim кому = с.Split("·"c)(0).Trim().ToUpperInvariant()
            If Not Данные.Пользователи.ContainsKey(кому) Then
                рез.Add(с)
            ElseIf кому = Логин Then
                рез.Add(с.Substring(с.IndexOf("·"c) + 1))
            End If
        Next
        Return If(рез.Count = 0, Сп(" "), рез)
    End Function

    Private Function Форма(имя As String, строки As List(Of String), ответы As List(Of String)) As List(Of String)
        Dim ош = Скрипты.Проверить(строки)
        Return If(ош.Count > 0, Сп("E-01 Форма " & имя & ", " & ош(0)), Скрипты.Выполнить(строки, ответы, Me))
    End Function

    ' G <имя>: текст формы — в REQ; без тела берётся последний текст этой формы этого логина.
    Private Function ФормаG(текст As String) As List(Of String)
        Dim ответы As New List(Of String)
        Dim имя = РазобратьИмя(текст, ответы)
        Dim ключ = Логин & "|" & имя.ToUpperInvariant()
        If Тело IsNot Nothing AndAlso Тело.Count > 0 Then _кэшG(ключ) = Тело
        If Not _кэшG.ContainsKey(ключ) Then Return Сп("E-02 Нет текста формы " & имя)
        Return Форма(имя, _кэшG(ключ), ответы)
    End Function
#End Region

#Region "Счета, баланс, проводки, документ"
    ' R <счёт> / R @<счёт>: субсчета (или сам счёт) с сальдо на конец периода.
    Private Function СписокСубсчетов(код As String) As List(Of String)
        Dim рез = Сп(" Счёт  │Наименование             │ Сальдо " & КонДата.ToString("dd.MM.yy"), F5())
        Dim список = Данные.Субсчета(код)
        If список.Count = 0 Then список.Add(Данные.НайтиСчёт(код))
        рез.AddRange(список.Select(Function(с) СтрокаСчёта(с.Код, с.Имя, {Данные.Обороты(с.Код, НачДата, КонДата)(3)})))
        рез.Add("■ Счёт " & код & " " & ИмяСчёта(код) & ". F5 - операции по субсчёту за период")
        Return рез
    End Function

    ' Оборотный баланс периода: вопрос Q-M (1 — синтетические счета, 2 — с субсчетами),
    ' затем по счёту сальдо на начало, дебет, кредит, сальдо на конец (Дт +, Кт −).
    Private Function Баланс(ответы As List(Of String)) As List(Of String)
        If ответы.Count = 0 Then Return Сп("Q-M·По субсчетам·По синтетическим счетам·Оборотный баланс·")
        If ответы(0) <> "1" AndAlso ответы(0) <> "2" Then Return Сп("E-04 Ответ на вопрос баланса: 1 или 2")
        Dim рез = Сп(" Счёт  │Наименование             │  Сальдо нач.│        Дебет│       Кредит│  Сальдо кон.", "N:ENTER:R #0", F5())
        Dim итог(3) As Decimal
        For Each сч In Данные.Счета.Where(Function(с) с.Родитель = "" OrElse ответы(0) = "2")
            Dim о = Данные.Обороты(сч.Код, НачДата, КонДата)
            If о.Any(Function(х) х <> 0) Then рез.Add(СтрокаСчёта(сч.Код, сч.Имя, о))
            If сч.Родитель = "" Then
                For i = 0 To 3 : итог(i) += о(i) : Next
            End If
        Next
        рез.Add(СтрокаСчёта("", "Итого", итог))
        рез.Add("■ Оборотный баланс за " & Период() & ". Enter - субсчета, F5 - операции по счёту")
        Return рез
    End Function

    ' R __sys000 ·код·: проводки операции по правилу её вида.
    Private Function ПроводкиОперации(ответы As List(Of String)) As List(Of String)
        Dim о = If(ответы.Count > 0, Найти(ответы(0)), Nothing)
        If о Is Nothing Then Return Сп("E-02 Нет операции " & String.Join("", ответы))
        Dim рез = Данные.Проводки(о).Select(Function(п) Проводка(п, о)).ToList()
        Return If(рез.Count > 0, рез, Сп(If(о.Рамка, "Рамка групповой операции: проводок нет", "Проводок нет")))
    End Function

    Private Function Проводка(п As String(), о As Оп) As String
        Return "Дт " & п(0) & " " & ИмяСчёта(п(0)) & "  Кт " & п(1) & " " & ИмяСчёта(п(1)) & "  " & Число(о.Сумма)
    End Function

    ' L <код>: документ операции; при s=1 он кэшируется в TXA\<код>.TXA каталога обмена.
    Private Function Документ(код As String) As List(Of String)
        Dim о = Найти(код)
        If о Is Nothing Then Return Сп("E-02 Нет операции " & код)
        Dim рез = Сп(" Документ " & о.Код & " от " & Данные.ДатаОп(о).ToString("dd.MM.yyyy"))
        If о.Рамка Then
            рез.Add(" Рамка групповой операции " & о.Тело)
        Else
            Dim поля = Поле.РазобратьТело(о.Тело)
            рез.Add(" Вид операции: " & Данные.ПутьВида(поля).Replace("/", " / "))
            рез.AddRange(поля.Where(Function(х) х.Вид = "В"c).Select(Function(п) " " & п.Метка & " " & п.Значение))
            рез.Add(" Сумма: " & Число(о.Сумма))
            рез.AddRange(Данные.Проводки(о).Select(Function(п) " " & Проводка(п, о)))
        End If
        If о.Коммент <> "" Then рез.Add(" Комментарий: " & о.Коммент)
        Dim ш = о.Штамп.PadRight(10)
        рез.Add(" Записал: " & о.Польз & ", " & ш.Substring(0, 2) & "." & ш.Substring(2, 2) & " " & ш.Substring(4, 2) & ":" & ш.Substring(6, 2) & ":" & ш.Substring(8, 2))
        рез.Add("■ Первичный документ операции " & о.Код)
        If Хранить Then
            Directory.CreateDirectory(Path.Combine(КаталогОбмена, "TXA"))
            File.WriteAllBytes(Path.Combine(КаталогОбмена, "TXA", о.Код & ".TXA"), Программа.ВБайты(рез))
        End If
        Return рез
    End Function

    Private Sub УдалитьTXA(код As String)
        If File.Exists(Path.Combine(КаталогОбмена, "TXA", код & ".TXA")) Then File.Delete(Path.Combine(КаталогОбмена, "TXA", код & ".TXA"))
    End Sub
#End Region

    ' J O MC=m1,m2 d1,d2 ALL | USER=a,b; ещё ACC=<счёт> и слова-фильтры (подстроки строки).
    ' Без MC= — период префикса. Строка 1 — заголовок, дальше строки операций (Операция.Строка).
    Private Function Журнал(текст As String) As List(Of String)
        Dim с = НачДата, по = КонДата, счёт = ""
        Dim польз As HashSet(Of String) = Nothing
        Dim фильтры As New List(Of String)
        Dim т = текст.Split(Пробел, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To т.Length - 1
            Dim в = т(i).ToUpperInvariant()
            If в = "O" OrElse в = "ALL" Then
            ElseIf в.StartsWith("MC=") Then
                Dim м = в.Substring(3).Split(","c).Select(Function(х) CInt(Val(х))).ToArray()
                If м.Any(Function(х) х < 1 OrElse х > 12) Then Return Сп("E-05 Неверный месяц: " & т(i))
                Dim д = {1, 31}
                If i + 1 < т.Length AndAlso Regex.IsMatch(т(i + 1), "^\d+(,\d+)?$") Then
                    i += 1
                    д = т(i).Split(","c).Select(Function(х) CInt(х)).ToArray()
                End If
                с = Дата(м(0), д(0))
                по = Дата(м.Last(), д.Last())
            ElseIf в.StartsWith("USER=") Then
                польз = New HashSet(Of String)(в.Substring(5).Split({","c}, StringSplitOptions.RemoveEmptyEntries))
            ElseIf в.StartsWith("ACC=") Then
                счёт = т(i).Substring(4)
            Else
                фильтры.Add(т(i))
            End If
        Next
        Dim строки = Данные.Журнал.Where(Function(о) Данные.ДатаОп(о) >= с AndAlso Данные.ДатаОп(о) <= по AndAlso
                                             (польз Is Nothing OrElse польз.Contains(о.Польз.ToUpperInvariant()))).ToList()
        Dim взять = строки.Select(Function(о) Not о.Рамка AndAlso
            (счёт = "" OrElse Данные.Проводки(о).Any(Function(п) Данные.ВСчёте(п(0), счёт) OrElse Данные.ВСчёте(п(1), счёт))) AndAlso
            фильтры.All(Function(ф) о.Строка().IndexOf(ф, StringComparison.OrdinalIgnoreCase) >= 0)).ToArray()
        ' Рамки «{»/«}» — в ответ, если взята хоть одна строка их группы.
        For i = 0 To строки.Count - 1
            If строки(i).Тело <> "{" Then Continue For
            Dim j = строки.FindIndex(i, Function(о) о.Тело = "}")
            If j > 0 AndAlso взять.Skip(i).Take(j - i).Any(Function(х) х) Then взять(i) = True : взять(j) = True
        Next
        Dim рез = Сп("Операции с " & с.ToString("dd.MM.yyyy") & " по " & по.ToString("dd.MM.yyyy") &
            If(польз Is Nothing, "", ", пользователи: " & String.Join(",", польз)) & If(счёт = "", "", ", счёт " & счёт) &
            If(фильтры.Count = 0, "", ", отбор: " & String.Join(" ", фильтры)))
        рез.AddRange(строки.Where(Function(о, i) взять(i)).Select(Function(о) о.Строка()))
        If рез.Count = 1 Then рез.Add(" Операций нет")
        Return рез
    End Function

#Region "O, A, D"
    ' Строки O/A/D (пакет или групповая O) по очереди; на первой ошибке строка E- ставится
    ' первой, перед ответами уже выполненных строк.
    Private Function Пакет() As List(Of String)
        Dim рез = Сп()
        Dim i = 0
        While i < Строки.Count
            Dim с = Строки(i).Trim(), ошибка As String
            Select Case Char.ToUpperInvariant(с(0))
                Case "O"c
                    Dim д = РазобратьO(с)
                    If д IsNot Nothing AndAlso д.Тело = "{" Then
                        Dim j = Строки.FindIndex(i, Function(х) РазобратьO(х)?.Тело = "}")
                        ошибка = If(j < 0, "E-01 Нет замыкающей строки группы", ГруппаO(Строки.GetRange(i, j - i + 1), рез))
                        i = Math.Max(i, j)
                    Else
                        ошибка = ОдиночнаяO(д, рез)
                    End If
                Case "A"c : ошибка = СубсчётA(с, рез)
                Case "D"c : ошибка = Удалить(с, рез)
                Case Else : ошибка = "E-01 Неизвестная строка пакета: " & с
            End Select
            If ошибка IsNot Nothing Then
                рез.Insert(0, ошибка)
                Exit While
            End If
            i += 1
        End While
        If Изменены Then Данные.ЗаписатьЖурнал()
        Return рез
    End Function

    ' Слова между «O » и первой «·»: KEY=, PD=, DC=, MC=, прочее — сумма (последнее слово);
    ' остальное по первой «···» — тело и комментарий. Nothing — нет «·».
    Private Shared Function РазобратьO(с As String) As Оп
        с = с.Trim()
        Dim и = с.IndexOf("·"c)
        If и < 0 Then Return Nothing
        Dim д As New Оп
        For Each т In с.Substring(1, и - 1).Split(Пробел, StringSplitOptions.RemoveEmptyEntries)
            Select Case т.Split("="c)(0).ToUpperInvariant()
                Case "KEY" : д.Код = т.Substring(4)
                Case "PD" : д.ПД = т.Substring(3)
                Case "DC" : д.Дн = CInt(Val(т.Substring(3)))
                Case "MC" : д.Мс = CInt(Val(т.Substring(3)))
                Case Else : д.Штамп = т      ' сумма, пока текстом
            End Select
        Next
        Dim ост = с.Substring(и + 1)
        Dim и3 = ост.IndexOf("···")
        д.Тело = If(и3 < 0, ост, ост.Substring(0, и3)).TrimEnd("·"c).Trim()
        д.Коммент = If(и3 < 0, "", ост.Substring(и3 + 3)).Trim("·"c, " "c)
        Return д
    End Function

    Private Function ПроверитьДату(д As Оп) As String
        If д.Мс < 1 OrElse д.Мс > 12 OrElse д.Дн < 1 OrElse д.Дн > Date.DaysInMonth(Данные.Год, д.Мс) Then Return "E-05 Нет такой даты: " & д.Дн & "." & д.Мс & "." & Данные.Год
        If д.ПД <> "0" AndAlso д.ПД <> "-1" AndAlso д.ПД <> "1" Then Return "E-04 Место в дне PD=" & д.ПД & ": нужно -1, 0 или 1"
        Return Nothing
    End Function

    ' Тело — по дереву видов, счетам и правилам проводок; сумма (в д.Штамп) — в д.Сумма.
    Private Function ПроверитьТело(д As Оп) As String
        Dim поля = Поле.РазобратьТело(д.Тело)
        Dim путь = Данные.ПутьВида(поля)
        Dim сСуммой As Boolean
        Dim узлы = Данные.НайтиВид(поля, сСуммой)
        If узлы Is Nothing Then Return "E-04 Нет такого вида операции в дереве (поля не совпадают): " & путь
        If Not Данные.Правила.ContainsKey(путь) Then Return "E-04 Нет правила проводок для вида " & путь
        For i = 0 To поля.Count - 1
            Dim п = поля(i), сч = Данные.НайтиСчёт(п.Значение), р = узлы(i).Имя.Trim().TrimStart("@"c)
            If п.Вид = "В"c AndAlso п.Значение = "" Then Return "E-04 Не заполнено поле " & п.Метка
            If п.Вид <> "С"c Then Continue For
            If сч Is Nothing Then Return "E-04 Нет счёта " & п.Значение
            ' Субсчёт — под счётом узла выбора (сам счёт, только если у него нет субсчетов).
            If Данные.НайтиСчёт(р) IsNot Nothing AndAlso сч.Родитель <> р AndAlso
               Not (сч.Код = р AndAlso Данные.Субсчета(р).Count = 0) Then Return "E-04 Счёт " & сч.Код & " - не субсчёт счёта " & р
        Next
        For Each код In Данные.Проводки(д).SelectMany(Function(п) п)
            If код = "" Then Return "E-04 Не хватает счетов для проводок вида " & путь
            If Данные.НайтиСчёт(код) Is Nothing Then Return "E-04 Нет счёта для проводки: " & код
        Next
        If д.Штамп = "" AndAlso сСуммой Then Return "E-04 Нет суммы"
        If д.Штамп <> "" AndAlso Not Decimal.TryParse(д.Штамп.Replace(","c, "."c), NumberStyles.Number, Инв, д.Сумма) Then Return "E-04 Сумма - не число: " & д.Штамп
        If Not сСуммой Then д.Сумма = 0
        Return Nothing
    End Function

    ' Готовая строка журнала: пользователь, штамп записи, код.
    Private Sub Подписать(о As Оп)
        о.Польз = Логин
        о.Штамп = Date.Now.ToString("ddMMHHmmss", Инв)
        If о.Код = "" Then о.Код = Данные.НовыйКод(о.Мс, Логин)
        Изменены = True
    End Sub

    ' O PD= DC= MC= — новая операция; O KEY= — перезапись (дата и место в дне прежние).
    Private Function ОдиночнаяO(д As Оп, рез As List(Of String)) As String
        If д Is Nothing Then Return "E-01 В директиве O нет тела"
        Dim о = If(д.Код = "", Nothing, Найти(д.Код))
        If д.Код <> "" AndAlso о Is Nothing Then Return "E-02 Нет операции " & д.Код
        If о IsNot Nothing AndAlso о.Рамка Then Return "E-06 Рамку групповой операции не перебивают"
        Dim ош = If(If(о Is Nothing, ПроверитьДату(д), Nothing), ПроверитьТело(д))
        If ош IsNot Nothing Then Return ош
        If о Is Nothing Then
            Подписать(д)
            Данные.Журнал.Insert(Данные.МестоВставки(д), д)
            рез.Add(д.Код)
        Else
            о.Сумма = д.Сумма : о.Тело = д.Тело : о.Коммент = д.Коммент
            Подписать(о)
            УдалитьTXA(о.Код)
            рез.Add(о.Код)
        End If
        Return Nothing
    End Function

    ' Групповая O: «{», строки, «}» — проверяются все, пишутся n+2 строки, по коду на строку.
    Private Function ГруппаO(строки As List(Of String), рез As List(Of String)) As String
        Dim опы = строки.Select(Function(с) РазобратьO(с)).ToList()
        If опы.Count < 3 Then Return "E-04 Пустая групповая операция"
        For k = 0 To опы.Count - 1
            Dim ош = If(опы(k).Код <> "", "E-04 KEY= в групповой операции", ПроверитьДату(опы(k)))
            If ош Is Nothing AndAlso k > 0 AndAlso k < опы.Count - 1 Then ош = ПроверитьТело(опы(k))
            If ош IsNot Nothing Then Return ош & " (строка " & (k + 1) & " группы)"
        Next
        Dim место = Данные.МестоВставки(опы(0))
        For Each о In опы
            Подписать(о)
            Данные.Журнал.Insert(место, о)
            место += 1
            рез.Add(о.Код)
        Next
        Return Nothing
    End Function

    ' d <код> или d {<первый> <последний>}; ответ — код (коды).
    Private Function Удалить(с As String, рез As List(Of String)) As String
        Dim ост = с.Substring(1).Trim()
        Dim коды = ост.Trim("{"c, "}"c, " "c).Split(Пробел, StringSplitOptions.RemoveEmptyEntries)
        If коды.Length = 0 OrElse коды.Length > 2 OrElse (коды.Length = 2) <> ост.StartsWith("{") Then Return "E-01 Удаление: d <код> или d {<первый> <последний>}"
        Dim и1 = Данные.Журнал.FindIndex(Function(о) о.Код = коды(0)), и2 = Данные.Журнал.FindIndex(Function(о) о.Код = коды.Last())
        If и1 < 0 OrElse и2 < 0 Then Return "E-02 Нет операции " & If(и1 < 0, коды(0), коды.Last())
        If и2 < и1 Then Return "E-04 Первая строка группы стоит после последней"
        For i = и1 To и2 : УдалитьTXA(Данные.Журнал(i).Код) : Next
        Данные.Журнал.RemoveRange(и1, и2 - и1 + 1)
        рез.Add(String.Join(" ", коды))
        Изменены = True
        Return Nothing
    End Function

    ' A <счёт> <субсчёт> <наименование> — новый субсчёт; ответ «код наименование».
    Private Function СубсчётA(с As String, рез As List(Of String)) As String
        Dim ч = с.Substring(1).Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        If ч.Length < 3 Then Return "E-01 Формат: A <счёт> <субсчёт> <наименование>"
        Dim родитель = Данные.НайтиСчёт(ч(0))
        If родитель Is Nothing Then Return "E-02 Нет счёта " & ч(0)
        If родитель.Родитель <> "" Then Return "E-04 Субсчёт открывают у синтетического счёта, а " & ч(0) & " - субсчёт"
        If Данные.НайтиСчёт(ч(1)) IsNot Nothing Then Return "E-04 Счёт " & ч(1) & " уже есть"
        If Not Regex.IsMatch(ч(1), "^" & ч(0) & "\d+$") Then Return "E-04 Код субсчёта - цифры, начинается кодом счёта " & ч(0)
        Данные.Счета.Insert(Данные.Счета.FindLastIndex(Function(х) х.Код = ч(0) OrElse х.Родитель = ч(0)) + 1,
                            New Счёт With {.Код = ч(1), .Имя = ч(2).Trim(), .Родитель = ч(0)})
        Данные.ЗаписатьСчета()
        рез.Add(ч(1) & " " & ч(2).Trim())
        Изменены = True
        Return Nothing
    End Function
#End Region

End Class
