''' <summary>
''' Аргументы и фильтры из настроек.
''' Для каждой формы отчёта хранится до 8 аргументов и 8 фильтров отдельно по пользователям.
''' </summary>
Public Module АргументыФильтры

    ''' <summary>Сколько аргументов и сколько фильтров хранится для формы.</summary>
    Public Const КолАргументов As Integer = 8
    Public Const КолФильтров As Integer = 8

    ''' <summary>Одна запись аргумента или фильтра.</summary>
    Public Structure ЗаписьАргФ
        Public Shift As Integer
        Public Название As String
        Public Строка1 As String
        Public Строка2 As String
        Public ПоУмолчанию As Boolean
        Public Тип As Integer
    End Structure

    ''' <summary>Извлекает первое слово строки (до первого пробела).</summary>
    Private Function ПервоеСлово(с As String) As String
        ' Leading spaces are skipped. An empty or all-space string gives an empty result.
        Dim н As Integer = 0
        Dim кс As Integer = с.Length
        While н < кс AndAlso с(н) = " "c : н += 1 : End While
        Dim к As Integer = н
        While к < кс AndAlso с(к) <> " "c : к += 1 : End While
        Return с.Substring(н, к - н)
    End Function

    ''' <summary>Извлекает второе слово строки, обрезая до 8 символов.</summary>
    Private Function ВтороеСлово(с As String) As String
        ' Leading spaces before the first word are skipped, as in ПервоеСлово.
        Dim н As Integer = 0
        Dim кс As Integer = с.Length
        While н < кс AndAlso с(н) = " "c : н += 1 : End While
        While н < кс AndAlso с(н) <> " "c : н += 1 : End While
        While н < кс AndAlso с(н) = " "c : н += 1 : End While
        Dim к As Integer = н
        ' Stops at the next space or after 8 characters, whichever comes first: "R ABCDEFGHIJ"
        ' gives "ABCDEFGH".
        While к < кс AndAlso с(к) <> " "c AndAlso (к - н) < 8 : к += 1 : End While
        Return с.Substring(н, к - н)
    End Function

    ''' <summary>
    ''' Собирает записи аргументов и фильтров текущего пользователя для формы из запроса.
    ''' Результаты выдаются в порядке номеров записей.
    ''' </summary>
    Public Sub ФоФиФормы(запрос As String,
                         ByRef аргументы As List(Of ЗаписьАргФ), ByRef фильтры As List(Of ЗаписьАргФ))
        аргументы = New List(Of ЗаписьАргФ)
        фильтры = New List(Of ЗаписьАргФ)

        ' Null, empty or blank requests give two empty lists, never Nothing.
        If запрос Is Nothing OrElse запрос.Length = 0 Then Exit Sub
        Dim слово1 = ПервоеСлово(запрос)
        If слово1.Length = 0 Then Exit Sub
        Dim первыйСимвол = слово1(0)

        ' Only requests whose first word begins with R or G, in either case, have saved entries.
        If первыйСимвол <> "R"c AndAlso первыйСимвол <> "G"c _
           AndAlso первыйСимвол <> "r"c AndAlso первыйСимвол <> "g"c Then Exit Sub

        Dim имяФормы = ВтороеСлово(запрос)
        If имяФормы.Length = 0 Then Exit Sub
        If имяФормы.Length > 8 Then имяФормы = имяФормы.Substring(0, 8)
        имяФормы = имяФормы.ToUpperInvariant()

        ' A missing login is matched as an empty user name, the same name СохранитьВсеЗаписи
        ' writes for it.
        Dim пользователь As String = ГлобДанные.Логин
        If пользователь Is Nothing Then пользователь = ""
        Dim содержимое As String = My.Settings.АргументыФильтры
        If содержимое Is Nothing Then содержимое = ""

        ' Собираем все записи для нужной формы.
        Dim найдено As Boolean = False
        Dim аргументов(7) As ЗаписьАргФ
        Dim фильтров(7) As ЗаписьАргФ
        Dim естьА(7) As Boolean
        Dim естьФ(7) As Boolean

        ' Each stored line holds user, form, kind, slot, Shift, name, Строка1, Строка2 and the
        ' default flag, separated by tabs. Lines end with LF, and blank lines are skipped.
        Dim строки = содержимое.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        For Each с In строки
            Dim част = с.Split(ChrW(9))
            ' Lines with fewer than nine fields are ignored.
            If част.Length < 9 Then Continue For
            If String.Compare(част(0), пользователь, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            If String.Compare(част(1), имяФормы, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For

            найдено = True
            Dim _вид As String = част(2) ' "А" или "Ф".
            Dim _шифт As Integer = 0
            ' An unparsable slot reads as 0. Slots outside 0..7 are skipped.
            Integer.TryParse(част(3), _шифт)
            If _шифт < 0 OrElse _шифт > 7 Then Continue For
            Dim _запись As ЗаписьАргФ
            Dim _сдвиг As Integer = 0
            ' An unparsable Shift reads as 0.
            Integer.TryParse(част(4), _сдвиг)
            _запись.Shift = _сдвиг
            _запись.Название = If(част.Length > 5, част(5), "")
            _запись.Строка1 = If(част.Length > 6, част(6), "")
            _запись.Строка2 = If(част.Length > 7, част(7), "")
            ' Only the exact text "1" marks a default.
            _запись.ПоУмолчанию = (част.Length > 8 AndAlso част(8) = "1")

            ' The kind markers are the Cyrillic letters А and Ф. Any other kind is dropped but
            ' still counts as found. A later line for the same slot overwrites an earlier one.
            If _вид = "А" Then
                аргументов(_шифт) = _запись
                естьА(_шифт) = True
            ElseIf _вид = "Ф" Then
                фильтров(_шифт) = _запись
                естьФ(_шифт) = True
            End If
        Next

        If Not найдено Then Exit Sub
        ' Results follow slot order with empty slots left out, so list indices are not slot
        ' numbers: slots 2 and 5 come back at indices 0 and 1.
        For _шифт = 0 To 7
            If естьА(_шифт) Then аргументы.Add(аргументов(_шифт))
            If естьФ(_шифт) Then фильтры.Add(фильтров(_шифт))
        Next
    End Sub

    ''' <summary>
    ''' Возвращает индекс последнего аргумента по умолчанию, у которого есть Строка1 или Строка2.
    ''' Если таких нет — возвращает -1.
    ''' </summary>
    ''' <param name="аргументы">Список записей аргументов, как его возвращает <see cref="ФоФиФормы"/>.</param>
    Public Function ДефолтныйАргумент(аргументы As List(Of ЗаписьАргФ)) As Integer
        If аргументы Is Nothing Then Return -1
        ' Scanning from the end makes the highest-slot default win. The result indexes the list,
        ' not the slot.
        For н = аргументы.Count - 1 To 0 Step -1
            With аргументы(н)
                If .ПоУмолчанию AndAlso (.Строка1 <> "" OrElse .Строка2 <> "") Then Return н
            End With
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Возвращает индекс записи с указанным Shift и сохранённой командой: сначала среди аргументов,
    ''' затем среди фильтров. Если не найдена — возвращается -1.
    ''' </summary>
    ''' <param name="аргументы">Список записей аргументов.</param>
    ''' <param name="фильтры">Список записей фильтров.</param>
    ''' <param name="сдвиг">Сдвиг записи.</param>
    ''' <param name="этоФильтр">Флаг, что поиск дошёл до фильтров.</param>
    Public Function НайтиПоShift(аргументы As List(Of ЗаписьАргФ), фильтры As List(Of ЗаписьАргФ),
                                  сдвиг As Integer, ByRef этоФильтр As Boolean) As Integer
        этоФильтр = False
        ' Аргумент с сохранённой командой на указанном shift.
        If аргументы IsNot Nothing Then
            ' Scanning from the end makes the last matching entry win.
            For i = аргументы.Count - 1 To 0 Step -1
                With аргументы(i)
                    If .Shift = сдвиг AndAlso (.Строка1 <> "" OrElse .Строка2 <> "") Then Return i
                End With
            Next i
        End If
        ' Фильтр с сохранённой командой на указанном shift.
        этоФильтр = True
        ' этоФильтр is already True here, so it stays True when -1 is returned.
        If фильтры IsNot Nothing Then
            For i = фильтры.Count - 1 To 0 Step -1
                With фильтры(i)
                    If .Shift = сдвиг AndAlso (.Строка1 <> "" OrElse .Строка2 <> "") Then Return i
                End With
            Next i
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Загружает все записи аргументов и фильтров для текущего пользователя.
    ''' </summary>
    ''' <returns>
    ''' Dictionary, ключ — имя формы (верхний регистр),
    ''' значение — кортеж: (аргументы (8 элементов), фильтры (8 элементов)).
    ''' </returns>
    Public Function ЗагрузитьВсеЗаписи() As Dictionary(Of String, (аргументы As ЗаписьАргФ(), фильтры As ЗаписьАргФ()))
        ' Keys ignore case and are stored uppercase. Form names are not cut to 8 characters here.
        Dim результат As New Dictionary(Of String, (аргументы As ЗаписьАргФ(), фильтры As ЗаписьАргФ()))(StringComparer.OrdinalIgnoreCase)
        Dim пользователь As String = ГлобДанные.Логин
        If пользователь Is Nothing Then пользователь = ""
        Dim содержимое As String = My.Settings.АргументыФильтры
        If содержимое Is Nothing Then содержимое = ""

        Dim строки = содержимое.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        For Each с In строки
            Dim част = с.Split(ChrW(9))
            If част.Length < 9 Then Continue For
            If String.Compare(част(0), пользователь, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            Dim имяФормы = част(1).ToUpperInvariant()
            ' A form gets its two 8-slot arrays before the slot check, so a line with a bad slot
            ' still leaves an entry. Unused slots keep default values with Nothing strings.
            If Not результат.ContainsKey(имяФормы) Then
                результат(имяФормы) = (New ЗаписьАргФ(7) {}, New ЗаписьАргФ(7) {})
            End If
            Dim _вид As String = част(2)
            Dim _шифт As Integer = 0
            Integer.TryParse(част(3), _шифт)
            If _шифт < 0 OrElse _шифт > 7 Then Continue For
            Dim _запись As ЗаписьАргФ
            Dim _сдвиг As Integer = 0
            Integer.TryParse(част(4), _сдвиг)
            _запись.Shift = _сдвиг
            _запись.Название = If(част.Length > 5, част(5), "")
            _запись.Строка1 = If(част.Length > 6, част(6), "")
            _запись.Строка2 = If(част.Length > 7, част(7), "")
            _запись.ПоУмолчанию = (част.Length > 8 AndAlso част(8) = "1")

            ' Later lines for the same slot overwrite earlier ones.
            If _вид = "А" Then результат(имяФормы).аргументы(_шифт) = _запись
            If _вид = "Ф" Then результат(имяФормы).фильтры(_шифт) = _запись
        Next

        Return результат
    End Function

    ''' <summary>
    ''' Сохраняет все записи аргументов и фильтров для текущего пользователя.
    ''' Старые данные текущего пользователя удаляются, новые добавляются.
    ''' </summary>
    ''' <param name="данные">Dictionary из ЗагрузитьВсеЗаписи (отредактированный пользователем).</param>
    ''' <param name="имяФормыСлот">Имена форм, записи которых сохраняются.</param>
    Public Sub СохранитьВсеЗаписи(
        данные As Dictionary(Of String, (аргументы As ЗаписьАргФ(), фильтры As ЗаписьАргФ())),
        имяФормыСлот() As String)
        Dim пользователь As String = ГлобДанные.Логин
        If пользователь Is Nothing Then пользователь = ""

        Dim sb As New System.Text.StringBuilder()

        ' Сохраняем записи всех других пользователей.
        Dim старыеСтроки = If(My.Settings.АргументыФильтры, "").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        ' Other users' lines are copied unchanged. Every line of the current user is dropped, so
        ' forms not listed in имяФормыСлот lose their saved entries.
        For Each с In старыеСтроки
            Dim част = с.Split(ChrW(9))
            If част.Length < 1 Then Continue For
            If String.Compare(част(0), пользователь, StringComparison.OrdinalIgnoreCase) <> 0 Then
                sb.Append(с).Append(ChrW(10))
            End If
        Next

        ' Добавляем записи текущего пользователя из Dictionary, только для переданных форм.
        For i = 0 To имяФормыСлот.Length - 1
            ' Names are uppercased and trimmed. Blank names and names missing from данные are
            ' skipped.
            Dim имяФормы = If(имяФормыСлот(i), "").ToUpperInvariant().Trim()
            If имяФормы = "" Then Continue For
            If Not данные.ContainsKey(имяФормы) Then Continue For

            Dim с = данные(имяФормы)

            ' Аргументы.
            For н = 0 To 7
                With с.аргументы(н)
                    ' Slots with no name and no text are not written, even if Shift or the default
                    ' flag is set. Nothing counts as empty here.
                    If .Название = "" AndAlso .Строка1 = "" AndAlso .Строка2 = "" Then Continue For
                    sb.Append(пользователь).Append(ChrW(9))
                    sb.Append(имяФормы).Append(ChrW(9))
                    sb.Append("А").Append(ChrW(9))
                    ' The slot number comes from the array position, so reading back restores each
                    ' entry to the same slot.
                    sb.Append(н).Append(ChrW(9))
                    sb.Append(.Shift).Append(ChrW(9))
                    sb.Append(If(.Название, "")).Append(ChrW(9))
                    sb.Append(If(.Строка1, "")).Append(ChrW(9))
                    sb.Append(If(.Строка2, "")).Append(ChrW(9))
                    sb.Append(If(.ПоУмолчанию, "1", "0")).Append(ChrW(10))
                End With
            Next

            ' Фильтры.
            For н = 0 To 7
                With с.фильтры(н)
                    If .Название = "" AndAlso .Строка1 = "" AndAlso .Строка2 = "" Then Continue For
                    sb.Append(пользователь).Append(ChrW(9))
                    sb.Append(имяФормы).Append(ChrW(9))
                    sb.Append("Ф").Append(ChrW(9))
                    sb.Append(н).Append(ChrW(9))
                    sb.Append(.Shift).Append(ChrW(9))
                    sb.Append(If(.Название, "")).Append(ChrW(9))
                    sb.Append(If(.Строка1, "")).Append(ChrW(9))
                    sb.Append(If(.Строка2, "")).Append(ChrW(9))
                    ' Filters are always written as non-default, so their ПоУмолчанию is not kept.
                    sb.Append("0").Append(ChrW(10))
                End With
            Next
        Next

        ' Values must hold no tab or LF, or the line reads back as different fields.
        My.Settings.АргументыФильтры = sb.ToString()
        ' Settings are saved at once, on every call.
        My.Settings.Save()
    End Sub

End Module
