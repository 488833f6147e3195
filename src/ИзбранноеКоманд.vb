''' <summary>
''' Keeps each user's favourite commands and recent-command history in two application settings
''' strings, with one line per entry: the login, a tab, then the entry's fields. Readers keep only
''' lines whose login matches the current user, ignoring case. Writers first copy back the lines of
''' every other user through ЧужиеСтроки, then append the current user's entries and save the
''' settings. The recent list moves a repeated command to the front and is capped at МаксНедавних.
''' </summary>
Public Module ИзбранноеКоманд

    ''' <summary>
    ''' One favourite: a display title and the command text that is stored and compared.
    ''' </summary>
    Public Structure ЗаписьИзбранного
        Public Название As String
        Public Команда As String
    End Structure

    ''' <summary>
    ''' Upper bound on one user's recent list; with 15 entries already stored, inserting a new
    ''' command makes 16 and RemoveRange(15, 1) drops the oldest.
    ''' </summary>
    Public Const МаксНедавних As Integer = 15

    Public Function ПрочитатьИзбранное() As List(Of ЗаписьИзбранного)
        Dim результат As New List(Of ЗаписьИзбранного)
        Dim лог As String = If(ГлобДанные.Логин, "")
        ' Each line has the form login, tab, title, tab, command; empty lines are skipped, and
        ' lines with fewer than three fields, another login or a blank command are ignored.
        For Each строка As String In If(My.Settings.ИзбранныеКоманды, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части As String() = строка.Split(ControlChars.Tab)
            If части.Length >= 3 AndAlso
               String.Compare(части(0), лог, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
               части(2).Trim.Length <> 0 Then
                результат.Add(New ЗаписьИзбранного With {.Название = части(1), .Команда = части(2)})
            End If
        Next
        Return результат
    End Function

    ''' Перезаписывает избранное ТЕКУЩЕГО пользователя, сохраняя строки других.
    ''' Пустые команды отбрасываются.
    Public Sub СохранитьИзбранное(записи As List(Of ЗаписьИзбранного))
        Dim лог As String = If(ГлобДанные.Логин, "")
        Dim буфер As New System.Text.StringBuilder
        ' Other users' lines go first, so the current user's block is rebuilt at the end of the
        ' string in list order.
        For Each строка As String In ЧужиеСтроки(If(My.Settings.ИзбранныеКоманды, ""), лог)
            буфер.Append(строка).Append(ControlChars.Lf)
        Next
        If записи IsNot Nothing Then
            For Each з As ЗаписьИзбранного In записи
                ' Entries whose command is Nothing or whitespace are dropped; a Nothing title is
                ' stored as an empty field.
                If з.Команда IsNot Nothing AndAlso з.Команда.Trim.Length <> 0 Then
                    буфер.Append(лог).Append(ControlChars.Tab)
                    буфер.Append(If(з.Название, "").Trim).Append(ControlChars.Tab)
                    буфер.Append(з.Команда.Trim).Append(ControlChars.Lf)
                End If
            Next
        End If
        My.Settings.ИзбранныеКоманды = буфер.ToString
        My.Settings.Save()
    End Sub

    ''' Добавляет команду в избранное; дубли (без учёта регистра) не плодит.
    ''' True — если добавлено.
    Public Function ДобавитьВИзбранное(команда As String, название As String) As Boolean
        If команда Is Nothing OrElse команда.Trim.Length = 0 Then Return False
        Dim список As List(Of ЗаписьИзбранного) = ПрочитатьИзбранное()
        For Each з As ЗаписьИзбранного In список
            ' Both sides are trimmed and compared ignoring case, so "Dir " and "dir" count as the
            ' same command.
            If String.Compare(з.Команда.Trim, команда.Trim, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return False
            End If
        Next
        список.Add(New ЗаписьИзбранного With {.Название = If(название, ""), .Команда = команда.Trim})
        СохранитьИзбранное(список)
        Return True
    End Function

    Public Function ПрочитатьНедавние() As List(Of String)
        Dim результат As New List(Of String)
        Dim лог As String = If(ГлобДанные.Логин, "")
        ' Recent lines have only two fields, login and command.
        For Each строка As String In If(My.Settings.НедавниеКоманды, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части As String() = строка.Split(ControlChars.Tab)
            If части.Length >= 2 AndAlso
               String.Compare(части(0), лог, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
               части(1).Trim.Length <> 0 Then
                результат.Add(части(1))
            End If
        Next
        Return результат
    End Function

    ''' Вставляет команду в начало истории текущего пользователя (без дублей),
    ''' обрезает до МаксНедавних и сохраняет вместе со строками других.
    Public Sub ЗапомнитьНедавнюю(команда As String)
        If команда Is Nothing Then Return
        команда = команда.Trim
        If команда.Length = 0 Then Return
        Dim список As List(Of String) = ПрочитатьНедавние()
        ' The loop runs backwards so that RemoveAt does not shift entries that are still to be
        ' checked; every earlier copy of the command is removed before it is re-added at index 0.
        For i As Integer = список.Count - 1 To 0 Step -1
            If String.Compare(список(i).Trim, команда, StringComparison.OrdinalIgnoreCase) = 0 Then список.RemoveAt(i)
        Next
        список.Insert(0, команда)
        If список.Count > МаксНедавних Then список.RemoveRange(МаксНедавних, список.Count - МаксНедавних)
        ЗаписатьНедавние(список)
    End Sub

    ''' <summary>
    ''' Only the current user's history is cleared, because ЗаписатьНедавние still copies back other
    ''' users' lines.
    ''' </summary>
    Public Sub ОчиститьНедавние()
        ЗаписатьНедавние(New List(Of String))
    End Sub

    Private Sub ЗаписатьНедавние(список As List(Of String))
        Dim лог As String = If(ГлобДанные.Логин, "")
        Dim буфер As New System.Text.StringBuilder
        For Each строка As String In ЧужиеСтроки(If(My.Settings.НедавниеКоманды, ""), лог)
            буфер.Append(строка).Append(ControlChars.Lf)
        Next
        For Each команда As String In список
            буфер.Append(лог).Append(ControlChars.Tab).Append(команда).Append(ControlChars.Lf)
        Next
        My.Settings.НедавниеКоманды = буфер.ToString
        My.Settings.Save()
    End Sub

    Private Function ЧужиеСтроки(сырое As String, логин As String) As List(Of String)
        Dim результат As New List(Of String)
        For Each строка As String In сырое.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части As String() = строка.Split(ControlChars.Tab)
            ' A line is kept when its first field differs from the given login, ignoring case.
            If части.Length >= 1 AndAlso String.Compare(части(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then
                результат.Add(строка)
            End If
        Next
        Return результат
    End Function

End Module
