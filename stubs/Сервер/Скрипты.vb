''' Stand-in for the accounting Server that the PRIBEREX client talks to (we don't have it);
''' written from the client's code (its exchange layer, src/МодульФункций.vb, and the requests its windows send), not from any published product.
''' This file: the stand-in's own tiny language of forms (данные\формы\*.txt and G bodies) and E:
'''   * text              comment
'''   ?M text·item1·…     question k: M menu, S string (text·default·maxlen), R number (text·default·
'''   ?S ?R ?Y ?A         digits), Y yes/no, A account (?A code); sent as Q-… while answer k is missing
'''   +k text, -k text    the line only if answer k is (is not) 1; +k=v, -k=v: is (is not) v
'''   @X template         the template per subaccount of X (X itself if none; @* all synthetic), ^0 = it
'''   other lines         output (N: lines too) with ^k = answer k and [fn args]: [n2 X] name, [s0 X] [d X]
'''                       [c X] [s X] opening, debit, credit, closing of the period (plain numbers),
'''                       the calculator's [N1 X] [NA X] code (and name), [BA X] [OD X] [OK X] [EA X] as
'''                       s0 d c s ([OD X,m1,m2]: months m1..m2), [AD X] [AK X] from January, [MD X] [MK X]
'''                       the last month, [ED X] [EK X] subaccounts' debit/credit closings, [sed v,n] v = n
'''                       (v by name in arithmetic),
'''                       [f x] number in the prefix format, [e expr] arithmetic, [r w text] [l w text]
'''                       aligned right/left in w, [per] [user] [name] [a1] [a2] [ctx] [date].

Module Скрипты
    Private ReadOnly Функции As String() = {"n2", "s0", "d", "c", "s", "n1", "na", "ba", "od", "ok", "ea", "ad", "ak", "md", "mk", "ed", "ek", "sed", "f", "e", "r", "l", "per", "user", "name", "a1", "a2", "ctx", "date"}
    Private ReadOnly Условие As New Regex("^([+-])(\d+)(=(\S*))?\s")
    ' Переменные [sed имя,значение]: общие на время работы, в выражениях — по имени.
    Private ReadOnly Переменные As New Dictionary(Of String, Decimal)

    Public Function Лев(с As String, ширина As Integer) As String
        Return If(с.Length > ширина, с.Substring(0, ширина), с.PadRight(ширина))
    End Function

    Private Function ЭтоВопрос(с As String) As Boolean
        Return Regex.IsMatch(с, "^\?[MSRYAmsrya](\s|$)")
    End Function

#Region "Выполнение"
    Public Function Выполнить(строки As List(Of String), ответы As List(Of String), з As Запрос) As List(Of String)
        Dim выход As New List(Of String)
        Dim отв As New List(Of String)(ответы)
        Dim k = 0
        For Each исх In строки
            Dim с = исх.TrimEnd()
            If с.StartsWith("*") Then Continue For
            If ЭтоВопрос(с) Then
                k += 1
                Dim вопрос = ПодставитьОтветы(с, отв)
                If k > отв.Count Then Return New List(Of String) From {СтрокаВопроса(вопрос)}
                ' Пустой ответ на ?A (клиент шлёт пробел) — сам счёт вопроса.
                If Char.ToUpperInvariant(с(1)) = "A"c AndAlso отв(k - 1) = "" Then отв(k - 1) = вопрос.Substring(2).Trim()
                Continue For
            End If
            Dim м = Условие.Match(с)
            If м.Success Then
                Dim н = CInt(м.Groups(2).Value)
                Dim ответ = If(н >= 1 AndAlso н <= отв.Count, отв(н - 1), "")
                Dim да = If(м.Groups(3).Success, ответ = м.Groups(4).Value, ответ = "1")
                If да <> (м.Groups(1).Value = "+") Then Continue For
                с = с.Substring(м.Length)
            End If
            с = ПодставитьОтветы(с, отв)
            If с.StartsWith("@") Then
                Dim п = с.IndexOf(" "c)
                If п < 0 Then Continue For
                For Each код In СчетаЦикла(с.Substring(1, п - 1))
                    выход.Add(ПодставитьФункции(с.Substring(п + 1).Replace("^0", код), з))
                Next
            Else
                выход.Add(ПодставитьФункции(с, з))
            End If
        Next
        If выход.Count = 0 Then выход.Add(" Пустая форма")
        Return выход
    End Function

    ' Строка вопроса, как её разбирает ОтчФорма (Q-M, Q-S, Q-R, Q-Y, Q-A); латинская Q — строчной (клиент делит строку по «Q»).
    Private Function СтрокаВопроса(с As String) As String
        Dim ч = с.Substring(2).Trim().Replace("Q"c, "q"c).Split("·"c).Select(Function(х) х.Trim()).ToArray()
        Dim часть = Function(i As Integer, умолч As String) If(ч.Length > i AndAlso ч(i) <> "", ч(i), умолч)
        Select Case Char.ToUpperInvariant(с(1))
            Case "M"c : Return "Q-M·" & String.Join("·", ч.Skip(1).Reverse()) & "·" & ч(0) & "·"
            Case "S"c : Return "Q-S·" & ч(0) & "·" & часть(1, "") & "·" & часть(2, "20") & "·"
            Case "R"c : Return "Q-R·" & ч(0) & "·" & часть(1, "0") & "·" & часть(2, "12") & "·"
            Case "Y"c : Return "Q-Y·" & ч(0) & "·"
            Case Else : Return "Q-A·" & ч(0) & "·"
        End Select
    End Function

    Private Function ПодставитьОтветы(с As String, ответы As List(Of String)) As String
        Return Regex.Replace(с, "\^(\d+)", Function(м)
                                               Dim k = CInt(м.Groups(1).Value)
                                               If k = 0 Then Return м.Value
                                               Return If(k <= ответы.Count, ответы(k - 1), "")
                                           End Function)
    End Function

    Private Function ПодставитьФункции(с As String, з As Запрос) As String
        For раз = 1 To 200
            Dim м = Regex.Match(с, "\[([^\[\]]*)\]")
            If Not м.Success Then Exit For
            с = с.Substring(0, м.Index) & Функция(м.Groups(1).Value, з) & с.Substring(м.Index + м.Length)
        Next
        Return с
    End Function

    Private Function СчетаЦикла(счёт As String) As List(Of String)
        Dim д = Запрос.Данные
        If счёт = "*" Then Return д.Счета.Where(Function(с) с.Родитель = "").Select(Function(с) с.Код).ToList()
        Dim суб = д.Субсчета(счёт).Select(Function(с) с.Код).ToList()
        If суб.Count = 0 AndAlso д.НайтиСчёт(счёт) IsNot Nothing Then суб.Add(счёт)
        Return суб
    End Function

    Private Function Функция(текст As String, з As Запрос) As String
        Dim т = текст.Trim()
        Dim и = т.IndexOf(" "c)
        Dim имя = If(и < 0, т, т.Substring(0, и)).ToLowerInvariant()
        Dim арг = If(и < 0, "", т.Substring(и + 1).Trim())
        Dim д = Запрос.Данные
        Dim х As Decimal
        Select Case имя
            Case "n2", "n1", "na"
                Dim сч = д.НайтиСчёт(арг)
                Return If(сч Is Nothing, "?", If(имя = "n1", сч.Код, If(имя = "na", сч.Код & " ", "") & сч.Имя))
            Case "s0", "d", "c", "s", "ba", "od", "ok", "ea", "ad", "ak", "md", "mk", "ed", "ek"
                Dim ч = арг.Split(","c), сч = ч(0).Trim()
                If д.НайтиСчёт(сч) Is Nothing Then Return "0"
                ' A… — с начала года, [OD X,m1,m2] — за месяцы m1..m2, M… — последний месяц периода.
                Dim с = If(имя(0) = "a"c, New Date(д.Год, 1, 1), з.НачДата), по = з.КонДата
                If ч.Length > 2 Then с = New Date(д.Год, CInt(Val(ч(1))), 1) : по = New Date(д.Год, CInt(Val(ч(2))), 1).AddMonths(1).AddDays(-1)
                If имя(0) = "m"c Then с = New Date(по.Year, по.Month, 1)
                ' ED/EK — развёрнутое сальдо: дебетовые (кредитовые) сальдо субсчетов на конец.
                If имя = "ed" OrElse имя = "ek" Then Return СчетаЦикла(сч).Sum(Function(к) Math.Max(0D, If(имя = "ed", 1, -1) * д.Обороты(к, с, по)(3))).ToString(Инв)
                Return д.Обороты(сч, с, по)(Array.FindIndex({"s0 ba", "d od ad md", "c ok ak mk", "s ea"}, Function(г) г.Split(" "c).Contains(имя))).ToString(Инв)
            Case "sed"
                Dim ч = арг.Split({","c}, 2)
                If ч.Length < 2 OrElse Not Арифметика(ч(1), х) Then Return "?"
                Переменные(ч(0).Trim().ToLowerInvariant()) = х
                Return ЧислоВСтроку(х)
            Case "f"
                Return If(Decimal.TryParse(арг, NumberStyles.Number, Инв, х), з.Число(х), арг)
            Case "e"
                Try
                    Return If(Арифметика(арг, х), ЧислоВСтроку(х), "?")
                Catch ex As ArithmeticException
                    Return "?"
                End Try
            Case "r", "l"
                Dim ч = арг.Split({" "c}, 2)
                Dim ширина = CInt(Val(ч(0))), с = If(ч.Length > 1, ч(1), "")
                Return If(имя = "r", с.PadLeft(ширина), Лев(с, ширина))
            Case "per" : Return з.Период()
            Case "user" : Return з.Логин
            Case "name" : Return д.Пользователи(з.Логин)(1)
            Case "a1" : Return з.А1.Trim()
            Case "a2" : Return з.А2.Trim()
            Case "ctx" : Return з.Контекст.Trim()
            Case "date" : Return Date.Today.ToString("dd.MM.yyyy")
        End Select
        Return "(?" & т & ")"
    End Function
#End Region

#Region "Проверка (W FORM)"
    ' Ошибки текста формы «строка n: что не так»; пусто — форма годна.
    Public Function Проверить(строки As List(Of String)) As List(Of String)
        Dim ош As New List(Of String)
        Dim вопросов = строки.Where(Function(с) ЭтоВопрос(с)).Count()
        For i = 0 To строки.Count - 1
            Dim с = строки(i).TrimEnd()
            Dim н = "строка " & (i + 1) & ": "
            If с.StartsWith("*") OrElse с.Trim() = "" Then Continue For
            If с.StartsWith("?") Then
                If Not ЭтоВопрос(с) Then
                    ош.Add(н & "неизвестный вопрос " & с.Split(" "c)(0))
                    Continue For
                End If
                Dim ч = с.Substring(2).Trim().Split("·"c)
                If ч(0).Trim() = "" Then ош.Add(н & "нет текста вопроса")
                If с.Contains("Q") Then ош.Add(н & "латинская Q в тексте вопроса")
                Select Case Char.ToUpperInvariant(с(1))
                    Case "M"c
                        If ч.Length < 2 Then ош.Add(н & "у меню нет пунктов")
                    Case "S"c, "R"c
                        If ч.Length > 2 AndAlso ч(2).Trim() <> "" AndAlso Not Regex.IsMatch(ч(2).Trim(), "^\d+$") Then ош.Add(н & "длина не число: " & ч(2))
                    Case "A"c
                        If Not ч(0).Contains("^") AndAlso Запрос.Данные.НайтиСчёт(ч(0).Trim()) Is Nothing Then ош.Add(н & "нет счёта " & ч(0).Trim())
                End Select
            End If
            Dim м = Условие.Match(с)
            If м.Success Then
                If CInt(м.Groups(2).Value) > вопросов OrElse CInt(м.Groups(2).Value) = 0 Then ош.Add(н & "условие на вопрос " & м.Groups(2).Value & ", а вопросов " & вопросов)
                с = с.Substring(м.Length)
            End If
            For Each в As Match In Regex.Matches(с, "\^(\d+)")
                If CInt(в.Groups(1).Value) > вопросов Then ош.Add(н & в.Value & ": нет такого вопроса")
            Next
            If с.Count(Function(ч) ч = "["c) <> с.Count(Function(ч) ч = "]"c) Then ош.Add(н & "непарные скобки [ ]")
            For Each в As Match In Regex.Matches(с, "\[\s*([^\s\[\]]*)")
                If Not Функции.Contains(в.Groups(1).Value.ToLowerInvariant()) Then ош.Add(н & "неизвестная функция [" & в.Groups(1).Value & "]")
            Next
            If с.StartsWith("@") Then
                Dim п = с.IndexOf(" "c)
                If п < 0 Then
                    ош.Add(н & "у цикла @ нет шаблона строки")
                ElseIf Not с.Substring(1, п - 1).Contains("^") AndAlso с.Substring(1, п - 1) <> "*" AndAlso Запрос.Данные.НайтиСчёт(с.Substring(1, п - 1)) Is Nothing Then
                    ош.Add(н & "нет счёта " & с.Substring(1, п - 1))
                End If
            End If
        Next
        Return ош
    End Function
#End Region

#Region "Выражения (E)"
    ' E <выражение>: число, обозначение или имя счёта для [n1 X], [n2 X], [na X] или строка E-.
    Public Function Вычислить(выражение As String, з As Запрос) As String
        Dim м = Regex.Match(выражение, "^\[\s*(n[12a])\s+(\S+)\s*\]$", RegexOptions.IgnoreCase)
        If м.Success Then
            If Запрос.Данные.НайтиСчёт(м.Groups(2).Value) Is Nothing Then Return "E-02 Нет счёта " & м.Groups(2).Value
            Return Функция(м.Groups(1).Value & " " & м.Groups(2).Value, з)
        End If
        Dim х As Decimal
        Try
            If Арифметика(ПодставитьФункции(выражение, з), х) Then Return ЧислоВСтроку(х)
        Catch ex As ArithmeticException
            Return "E-04 Деление на ноль или переполнение"
        End Try
        Return "E-01 Ошибка в выражении: " & выражение
    End Function

    Private Function ЧислоВСтроку(х As Decimal) As String
        Return х.ToString("0.##########", Инв)
    End Function

    ' + - * / и скобки, дробная часть через «,» или «.»; False — синтаксическая ошибка.
    Private Function Арифметика(т As String, ByRef рез As Decimal) As Boolean
        Dim п = 0
        Try
            рез = Сумма(т, п)
            Пропуск(т, п)
            Return п = т.Length
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Sub Пропуск(т As String, ByRef п As Integer)
        While п < т.Length AndAlso Char.IsWhiteSpace(т(п)) : п += 1 : End While
    End Sub

    Private Function Сумма(т As String, ByRef п As Integer) As Decimal
        Dim х = Произведение(т, п)
        Do
            Пропуск(т, п)
            If п >= т.Length OrElse (т(п) <> "+"c AndAlso т(п) <> "-"c) Then Return х
            п += 1
            If т(п - 1) = "+"c Then х += Произведение(т, п) Else х -= Произведение(т, п)
        Loop
    End Function

    Private Function Произведение(т As String, ByRef п As Integer) As Decimal
        Dim х = Множитель(т, п)
        Do
            Пропуск(т, п)
            If п >= т.Length OrElse (т(п) <> "*"c AndAlso т(п) <> "/"c) Then Return х
            п += 1
            If т(п - 1) = "*"c Then х *= Множитель(т, п) Else х /= Множитель(т, п)
        Loop
    End Function

    Private Function Множитель(т As String, ByRef п As Integer) As Decimal
        Пропуск(т, п)
        If п >= т.Length Then Throw New FormatException()
        Select Case т(п)
            Case "-"c
                п += 1
                Return -Множитель(т, п)
            Case "+"c
                п += 1
                Return Множитель(т, п)
            Case "("c
                п += 1
                Dim х = Сумма(т, п)
                Пропуск(т, п)
                If п >= т.Length OrElse т(п) <> ")"c Then Throw New FormatException()
                п += 1
                Return х
        End Select
        Dim м = Regex.Match(т.Substring(п), "^\d+([.,]\d+)?")
        Dim имя = Regex.Match(т.Substring(п), "^[^\W\d]\w*").Value.ToLowerInvariant()
        If Not м.Success AndAlso Переменные.ContainsKey(имя) Then п += имя.Length : Return Переменные(имя)
        If Not м.Success Then Throw New FormatException()
        п += м.Length
        Return Decimal.Parse(м.Value.Replace(","c, "."c), Инв)
    End Function
#End Region

End Module
