''' <summary>
''' Хранение аргументов и фильтров окон ЛС/ГР в настройках.
''' Формат настройки АргументыФильтры (строки через LF):
''' УчСокращ TAB ИмяФормы TAB Тип(А/Ф) TAB Слот TAB Shift TAB Название TAB Строка1 TAB Строка2 TAB ПоУмолчанию(1/0)
''' </summary>
Public Module АргументыФильтры

    ''' <summary>
    ''' One saved argument or filter slot. A default instance, with Nothing strings, Shift 0 and
    ''' ПоУмолчанию False, marks an unused slot in the arrays built by ЗагрузитьВсеЗаписи.
    ''' </summary>
    Public Structure ЗаписьАргФ
        Public Shift As Integer
        Public Название As String
        Public Строка1 As String
        Public Строка2 As String
        Public ПоУмолчанию As Boolean
    End Structure

    ''' <summary>
    ''' Skips leading spaces and returns the text up to the next space, or "" for empty or all-space
    ''' input; for example "  R ABC" gives "R". Only the space character separates words; tabs do
    ''' not.
    ''' </summary>
    Private Function ПервоеСлово(с As String) As String
        Dim j As Integer = 0, n As Integer = с.Length
        Do While j < n AndAlso с(j) = " "c : j += 1 : Loop
        Dim e As Integer = j
        Do While e < n AndAlso с(e) <> " "c : e += 1 : Loop
        Return с.Substring(j, e - j)
    End Function

    ''' <summary>
    ''' Returns the second space-delimited word, cut to at most 8 characters; for example " R
    ''' ABCDEFGHIJ" gives "ABCDEFGH", and a one-word string gives "".
    ''' </summary>
    Private Function ВтороеСлово(с As String) As String
        Dim j As Integer = 0, n As Integer = с.Length
        Do While j < n AndAlso с(j) = " "c : j += 1 : Loop
        ' Пропускаем первое слово
        Do While j < n AndAlso с(j) <> " "c : j += 1 : Loop
        ' Пропускаем пробелы
        Do While j < n AndAlso с(j) = " "c : j += 1 : Loop
        Dim e As Integer = j
        Do While e < n AndAlso с(e) <> " "c AndAlso (e - j) < 8 : e += 1 : Loop
        Return с.Substring(j, e - j)
    End Function

    ''' <summary>Загрузить аргументы и фильтры для конкретного окна текущего пользователя</summary>
    Public Sub ФоФиФормы(запрос As String, ByRef аргументы As List(Of ЗаписьАргФ), ByRef фильтры As List(Of ЗаписьАргФ))
        аргументы = New List(Of ЗаписьАргФ)()
        фильтры = New List(Of ЗаписьАргФ)()

        ' Both lists were just replaced with new empty ones, so every early return leaves the
        ' caller with empty lists, never Nothing.
        If запрос Is Nothing OrElse запрос.Length = 0 Then Return

        Dim перваяБукваКоманды As String = ПервоеСлово(запрос)
        If перваяБукваКоманды.Length = 0 Then Return
        ' Only commands whose first word begins with R or G, in either case, have stored records;
        ' any other command yields empty lists.
        Select Case перваяБукваКоманды(0)
            Case "R"c, "G"c, "r"c, "g"c
                ' ok
            Case Else
                Return
        End Select

        ' The second word of the command is the form key. It is matched case-insensitively against
        ' field 1 of each stored line.
        Dim второеСлово As String = ВтороеСлово(запрос)
        If второеСлово.Length = 0 Then Return
        If второеСлово.Length > 8 Then
            второеСлово = второеСлово.Substring(0, 8)
        End If
        второеСлово = второеСлово.ToUpperInvariant()
        Dim логин As String = If(ГлобДанные.Логин, "")
        Dim всёХранение As String = If(My.Settings.АргументыФильтры, "")
        Dim найден As Boolean = False

        ' Eight fixed slots indexed by field 3. A later line for the same slot overwrites an
        ' earlier one, so the last line wins. The _есть flags tell filled slots apart from default
        ' structures.
        Dim арг As ЗаписьАргФ() = New ЗаписьАргФ(7) {}
        Dim фильт As ЗаписьАргФ() = New ЗаписьАргФ(7) {}
        Dim арг_есть As Boolean() = New Boolean(7) {}
        Dim фильт_есть As Boolean() = New Boolean(7) {}

        For Each строка As String In всёХранение.Split(New Char() {CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
            Dim поля As String() = строка.Split(CChar(vbTab))
            ' Lines with fewer than nine fields are skipped, so the Length > 5..8 guards below
            ' always hold for the lines that get past this check.
            If поля.Length < 9 Then Continue For
            If String.Compare(поля(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            If String.Compare(поля(1), второеСлово, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For

            найден = True

            Dim тип As String = поля(2) ' "А" или "Ф"
            ' When parsing fails, TryParse leaves 0, so a non-numeric slot is stored in slot 0 and
            ' a non-numeric shift becomes 0.
            Dim слот As Integer = 0 : Integer.TryParse(поля(3), слот)
            If слот < 0 OrElse слот > 7 Then Continue For

            Dim запись As ЗаписьАргФ
            Dim сдвиг As Integer = 0 : Integer.TryParse(поля(4), сдвиг)
            запись.Shift = сдвиг
            запись.Название = If(поля.Length > 5, поля(5), "")
            запись.Строка1 = If(поля.Length > 6, поля(6), "")
            запись.Строка2 = If(поля.Length > 7, поля(7), "")
            запись.ПоУмолчанию = (поля.Length > 8 AndAlso поля(8) = "1")

            ' The type is compared with the Cyrillic letters А and Ф. A line with any other type
            ' still sets найден but is stored nowhere.
            If тип = "А" Then
                арг(слот) = запись
                арг_есть(слот) = True
            ElseIf тип = "Ф" Then
                фильт(слот) = запись
                фильт_есть(слот) = True
            End If
        Next

        If Not найден Then Return

        ' Records are added in ascending slot order and gaps are dropped, so a list index equals
        ' the slot number only when there are no empty slots before it. For example, with slots 2
        ' and 5 filled, аргументы(0) is slot 2 and аргументы(1) is slot 5.
        For i = 0 To 7
            If арг_есть(i) Then аргументы.Add(арг(i))
            If фильт_есть(i) Then фильтры.Add(фильт(i))
        Next
    End Sub

    ''' <summary>Найти слот аргумента по умолчанию (последний ПоУмолчанию=1). Возвращает номер слота или -1.</summary>
    Public Function ДефолтныйАргумент(аргументы As List(Of ЗаписьАргФ)) As Integer
        If аргументы Is Nothing Then Return -1
        ' Scans from the end, so the last flagged entry wins. An entry whose two strings are both
        ' empty is skipped even if flagged, because in VB a Nothing string also compares equal to
        ' "". The result is a list index.
        For i = аргументы.Count - 1 To 0 Step -1
            Dim r = аргументы(i)
            If r.ПоУмолчанию AndAlso (r.Строка1 <> "" OrElse r.Строка2 <> "") Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Найти слот аргумента или фильтра по Shift (NumericUpDown). Возвращает номер слота или -1.</summary>
    Public Function НайтиПоShift(аргументы As List(Of ЗаписьАргФ), фильтры As List(Of ЗаписьАргФ), сдвиг As Integer, ByRef этоФильтр As Boolean) As Integer
        ' Сначала ищем в аргументах
        этоФильтр = False
        ' Arguments are searched before filters, so when a shift occurs in both lists the argument
        ' is returned with этоФильтр False.
        If аргументы IsNot Nothing Then
            For i = аргументы.Count - 1 To 0 Step -1
                Dim r = аргументы(i)
                If r.Shift = сдвиг AndAlso (r.Строка1 <> "" OrElse r.Строка2 <> "") Then
                    Return i
                End If
            Next
        End If
        ' Затем в фильтрах
        этоФильтр = True
        ' этоФильтр was set to True before this search, so a -1 result leaves it True.
        If фильтры IsNot Nothing Then
            For i = фильтры.Count - 1 To 0 Step -1
                Dim r = фильтры(i)
                If r.Shift = сдвиг AndAlso (r.Строка1 <> "" OrElse r.Строка2 <> "") Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>Прочитать все записи текущего пользователя: ИмяФормы → (массив Арг[8], массив Фил[8])</summary>
    Public Function ЗагрузитьВсеЗаписи() As Dictionary(Of String, (Арг As ЗаписьАргФ(), Фил As ЗаписьАргФ()))
        ' Keys are upper-cased and compared case-insensitively, so "abc" and "ABC" lines merge
        ' into one entry.
        Dim результат As New Dictionary(Of String, (Арг As ЗаписьАргФ(), Фил As ЗаписьАргФ()))(StringComparer.OrdinalIgnoreCase)
        Dim логин As String = If(ГлобДанные.Логин, "")
        Dim всёХранение As String = If(My.Settings.АргументыФильтры, "")
        For Each строка As String In всёХранение.Split(New Char() {CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
            Dim поля As String() = строка.Split(CChar(vbTab))
            If поля.Length < 9 Then Continue For
            If String.Compare(поля(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            Dim форма As String = поля(1).ToUpperInvariant()
            ' The entry is created before the slot range check, so a form whose lines all have
            ' out-of-range slots still appears with two empty arrays.
            If Not результат.ContainsKey(форма) Then
                Dim арг(7) As ЗаписьАргФ
                Dim фил(7) As ЗаписьАргФ
                результат(форма) = (арг, фил)
            End If
            Dim тип As String = поля(2)
            Dim слот As Integer = 0 : Integer.TryParse(поля(3), слот)
            If слот < 0 OrElse слот > 7 Then Continue For
            Dim запись As ЗаписьАргФ
            Dim сдвиг As Integer = 0 : Integer.TryParse(поля(4), сдвиг)
            запись.Shift = сдвиг
            запись.Название = If(поля.Length > 5, поля(5), "")
            запись.Строка1 = If(поля.Length > 6, поля(6), "")
            запись.Строка2 = If(поля.Length > 7, поля(7), "")
            запись.ПоУмолчанию = (поля.Length > 8 AndAlso поля(8) = "1")
            ' The tuple is copied on read, but its arrays are shared references, so assigning an
            ' element updates the arrays stored in the dictionary.
            If тип = "А" Then результат(форма).Арг(слот) = запись
            If тип = "Ф" Then результат(форма).Фил(слот) = запись
        Next
        Return результат
    End Function

    ''' <summary>Сохранить все записи: данные = ИмяФормы → (Арг[8], Фил[8]), имяФормыСлот[slot] = имя формы или пустая строка</summary>
    Public Sub СохранитьВсеЗаписи(данные As Dictionary(Of String, (Арг As ЗаписьАргФ(), Фил As ЗаписьАргФ())), имяФормыСлот As String())
        ' Rewrites the whole setting. Other users' lines are copied unchanged, and the current
        ' user's lines are rebuilt from данные.
        Dim логин As String = If(ГлобДанные.Логин, "")
        Dim нС As New System.Text.StringBuilder()
        Dim всёХранение As String = If(My.Settings.АргументыФильтры, "")
        ' 1. Сохраняем записи не-текущего пользователя
        For Each строка As String In всёХранение.Split(New Char() {CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
            Dim поля As String() = строка.Split(CChar(vbTab))
            If поля.Length < 1 Then Continue For
            If String.Compare(поля(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then
                нС.Append(строка).Append(vbLf)
            End If
        Next
        ' 2. Сохраняем записи текущего пользователя из данных
        For i As Integer = 0 To имяФормыСлот.Length - 1
            Dim форма As String = If(имяФормыСлот(i), "").ToUpperInvariant().Trim()
            If форма = "" OrElse Not данные.ContainsKey(форма) Then Continue For
            Dim д = данные(форма)
            ' Аргументы
            For j = 0 To 7
                Dim r = д.Арг(j)
                ' Slots with no name and both strings empty are not written; a default structure
                ' is skipped because Nothing equals "". Shift and ПоУмолчанию alone do not keep a
                ' slot.
                If r.Название = "" AndAlso r.Строка1 = "" AndAlso r.Строка2 = "" Then Continue For
                нС.Append(логин).Append(vbTab)
                нС.Append(форма).Append(vbTab)
                нС.Append("А").Append(vbTab)
                нС.Append(j).Append(vbTab)
                нС.Append(r.Shift).Append(vbTab)
                нС.Append(If(r.Название, "")).Append(vbTab)
                нС.Append(If(r.Строка1, "")).Append(vbTab)
                нС.Append(If(r.Строка2, "")).Append(vbTab)
                нС.Append(If(r.ПоУмолчанию, "1", "0")).Append(vbLf)
            Next
            ' Фильтры
            For j = 0 To 7
                ' Filters are always written with ПоУмолчанию "0", so a default flag set on a
                ' filter is lost after a save and reload.
                Dim r = д.Фил(j)
                If r.Название = "" AndAlso r.Строка1 = "" AndAlso r.Строка2 = "" Then Continue For
                нС.Append(логин).Append(vbTab)
                нС.Append(форма).Append(vbTab)
                нС.Append("Ф").Append(vbTab)
                нС.Append(j).Append(vbTab)
                нС.Append(r.Shift).Append(vbTab)
                нС.Append(If(r.Название, "")).Append(vbTab)
                нС.Append(If(r.Строка1, "")).Append(vbTab)
                нС.Append(If(r.Строка2, "")).Append(vbTab)
                нС.Append("0").Append(vbLf)
            Next
        Next
        My.Settings.АргументыФильтры = нС.ToString()
        ' Writes the setting to disk, so the change survives a restart.
        My.Settings.Save()
    End Sub

End Module
