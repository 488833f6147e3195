''' <summary>
''' A window for typing server requests, with a recent-requests log that every open copy of the
''' window shares. Each request typed or picked is saved as recent and then routed by ЗапросОтвет
''' according to its text. Some requests open other windows, some run a local command, and the rest
''' open a new ОтчФорма for the reply. Each window joins the shared list on Load and leaves it on
''' FormClosed. ЗапросПакетом sends many requests in one call and handles errors, lost replies after
''' a write or delete, and plain messages.
''' </summary>
Public Class ЗапросыКСерверуФорма

    ''' <summary>Сколько последних запросов и ответов показывать в этом журнале.</summary>
    Private Const МаксСтрокЖурнала As Integer = 50

    ''' <summary>Уже открытые окна — в журнал каждого из них попадают записи ЗаписатьВЖурнал.</summary>
    Private Shared ReadOnly _открытыеОкна As New List(Of ЗапросыКСерверуФорма)

    ''' <summary>
    ''' Called from Load; the Contains check keeps a window from being listed twice.
    ''' </summary>
    Private Shared Sub ЗарегистрироватьОкно(окно As ЗапросыКСерверуФорма)
        SyncLock _открытыеОкна
            If Not _открытыеОкна.Contains(окно) Then
                _открытыеОкна.Add(окно)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removal uses the same lock as ЗаписатьВЖурнал, so the log never copies a half-changed list,
    ''' and a closed window gets no further lines.
    ''' </summary>
    Private Sub ЗапросыКСерверу_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        SyncLock _открытыеОкна
            _открытыеОкна.Remove(Me)
        End SyncLock
    End Sub

    ''' <summary>Запомнить текст запроса в журнале запросов и ответов у открытых окон «Запросы к Серверу».
    ''' Обращение через BeginInvoke из любого потока — обновление списка всегда идёт в окне.</summary>
    Public Shared Sub ЗаписатьВЖурнал(ByVal ядроЗапроса As String)
        If String.IsNullOrEmpty(ядроЗапроса) Then
            Return
        End If
        ' The list is copied under the lock so that BeginInvoke runs outside it; when no window is
        ' open, the text is not even split.
        Dim окна() As ЗапросыКСерверуФорма
        SyncLock _открытыеОкна
            If _открытыеОкна.Count = 0 Then
                Return
            End If
            окна = _открытыеОкна.ToArray
        End SyncLock
        ' Both CRLF and LF count as breaks and blank pieces are dropped, so "A" CRLF CRLF "B"
        ' gives {"A","B"}.
        Dim строки() As String = ядроЗапроса.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each окно In окна
            ' BeginInvoke needs a live handle, so disposed windows and windows without a handle
            ' are skipped.
            If Not (окно.IsDisposed OrElse Not окно.IsHandleCreated) Then
                ' The array is wrapped in Object() so that it arrives as the single parameter; if
                ' a window closes at that moment, the exception is swallowed and only that window
                ' misses the lines.
                Try
                    окно.BeginInvoke(New Action(Of String())(AddressOf окно.ДобавитьВЖурнал), New Object() {строки})
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the window's own thread; each line is trimmed and blank lines are ignored.
    ''' </summary>
    Private Sub ДобавитьВЖурнал(ByVal строки() As String)
        For Each строка In строки
            Dim текст As String = строка.Trim
            If текст.Length = 0 Then Continue For
            ' A line equal to the last item is skipped, so only adjacent repeats collapse; the
            ' same request can still appear further up the log.
            If (ИсторияЗапросов.Items.Count > 0) AndAlso (ИсторияЗапросов.Items(ИсторияЗапросов.Items.Count - 1).ToString = текст) Then
                Continue For
            End If
            ИсторияЗапросов.Items.Add(текст)
        Next
        ' The oldest items are removed from the top until 50 remain. сдвиг follows the selected
        ' item: with 53 items and index 10 selected, three removals give 7. An index that drops
        ' below 0 (the selected item was removed, or nothing was selected) is not restored.
        If ИсторияЗапросов.Items.Count > МаксСтрокЖурнала Then
            Dim сдвиг As Integer = ИсторияЗапросов.SelectedIndex
            While ИсторияЗапросов.Items.Count > МаксСтрокЖурнала
                ИсторияЗапросов.Items.RemoveAt(0)
                сдвиг -= 1
            End While
            If сдвиг >= 0 Then
                ИсторияЗапросов.SelectedIndex = сдвиг
            End If
        End If
    End Sub

    ''' <summary>Новое окно с ответом сервера на запрос формы.</summary>
    Private WithEvents _новаяОтчФорма As New ОтчФорма()
    Private Sub ReqestToServ_load(sender As Object, e As EventArgs) Handles Me.Load
        ShowIcon = True
        Icon = ЗначкиОкон.ЗначокЗапросов()
        ' Full-screen mode maximizes; with other normal child windows open, the default size is
        ' used; otherwise a МаксДочОкно setting of 0 gives the default size and any other value
        ' maximizes.
        If Main.РежимВоВесьЭкран Then
            WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            Select Case My.Settings.МаксДочОкно
                Case 0
                    Size = Main.РазмерДочернегоПоУмолчанию()
                Case Else
                    WindowState = FormWindowState.Maximized
            End Select
        End If
        ЗарегистрироватьОкно(Me)
        ПодсказкаЗапросов()
        окноДляТекстаЗапроса.Select()
    End Sub

    Private Sub ПодсказкаЗапросов()
        ПоляВвода.ПрикрепитьСписок(окноДляТекстаЗапроса, ИзбранноеКоманд.ПрочитатьНедавние())
    End Sub

    ''' <summary>
    ''' Enter with an empty input box does nothing.
    ''' </summary>
    Private Sub окноДляТекстаЗапроса_Enter(sender As Object, e As KeyEventArgs) Handles окноДляТекстаЗапроса.KeyDown
        If (e.KeyCode = Keys.Enter) And (окноДляТекстаЗапроса.Text.Length > 0) Then
            ЗапросРучнойВвод(окноДляТекстаЗапроса.Text)
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the log works because selecting an item has already copied it into the input
    ''' box.
    ''' </summary>
    Private Sub КнопкаОтпрЗапрос_Нажать(sender As Object, e As EventArgs) Handles КнопкаОтпрЗапрос.Click, окноДляТекстаЗапроса.DoubleClick, ИсторияЗапросов.DoubleClick
        If (окноДляТекстаЗапроса.Text.Length > 0) Then
            ЗапросРучнойВвод(окноДляТекстаЗапроса.Text)
        End If
    End Sub

    ''' <summary>
    ''' Sends the selected log item's text directly; any text, even empty, is still saved as recent
    ''' before ЗапросОтвет checks it.
    ''' </summary>
    Private Sub reqestListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ИсторияЗапросов.KeyDown
        If (e.KeyCode = Keys.Enter) Then
            ЗапросРучнойВвод(ИсторияЗапросов.Text)
        End If
    End Sub

    ''' <param name="строкаЗапроса">Текст запроса. Еще не проверен.</param>
    Private Sub ЗапросРучнойВвод(строкаЗапроса As String)
        ИзбранноеКоманд.ЗапомнитьНедавнюю(строкаЗапроса)
        ' Order: save as recent, schedule the favourites menu rebuild, refresh the suggestion list
        ' so it shows this entry, then send.
        Main.ОтложитьПерестройкуМенюИзбранного()
        ПодсказкаЗапросов()
        ЗапросОтвет(строкаЗапроса)
    End Sub

    ''' <summary>
    ''' Picking a log item puts it in the input box for editing or resending.
    ''' </summary>
    Private Sub reqestListBox_IndexChanged(sender As Object, e As EventArgs) Handles ИсторияЗапросов.SelectedIndexChanged
        окноДляТекстаЗапроса.Text = ИсторияЗапросов.Text
    End Sub

    ''' <summary>
    ''' Leading spaces are stripped, and empty input returns without clearing the box. "LW" and
    ''' "FCL" are matched case-insensitively after a full trim; they open other windows and return
    ''' early.
    ''' </summary>
    Public Sub ЗапросОтвет(строкаЗапроса As String, Optional контекст As String = "", Optional отСервера As Boolean = False)
        строкаЗапроса = LTrim(строкаЗапроса) 'строка запроса без левых пробелов
        If строкаЗапроса.Length = 0 Then
            Return
        End If

        If строкаЗапроса.Trim.Equals("LW", StringComparison.OrdinalIgnoreCase) Then
            окноДляТекстаЗапроса.Text = ""
            Main.ОткрытьСписокЗапросов()
            Return
        End If

        If строкаЗапроса.Trim.Equals("FCL", StringComparison.OrdinalIgnoreCase) Then
            окноДляТекстаЗапроса.Text = ""
            Main.ОткрытьФормыНаКлиенте()
            Return
        End If

        строкаЗапроса = Char.ToUpperInvariant(строкаЗапроса.Chars(0)) & строкаЗапроса.Substring(1)
        ' The first character is upper-cased before dispatch, so "j x" takes the "J" branch. Every
        ' routed request clears the input box at the end.
        Select Case строкаЗапроса.Substring(0, 1)

            ' Runs locally with no server request: the ">" marks and following spaces are
            ' stripped. A command that came from the server is first passed through
            ' КомандаСервераДляЗапуска.
            Case ">"
                ' запроса Серверу нет, есть команда для запуска на клиенте
                ЗаписатьВЖурнал(строкаЗапроса)
                Dim команда As String = строкаЗапроса.TrimStart(">"c).TrimStart(" "c)
                If отСервера Then
                    команда = КомандаСервераДляЗапуска(команда)
                End If
                ЗапускВнешнегоПроцесса(команда)
            ' "J" alone or "J 5" goes to the server-wide journal in Main; "JR" goes to a report
            ' window.
            Case "J"
                ' — если журнал по всему серверу, то он, а если по форме из запроса, то _отчФормаПоЗапросу
                If строкаЗапроса.Length = 1 OrElse строкаЗапроса.Chars(1) = " "c Then
                    Main.ОткрытьЖурналПоЗапросу(строкаЗапроса)
                Else
                    _отчФормаПоЗапросу(строкаЗапроса, контекст)
                End If
            ' Requests starting with "R" are rewritten by ПодставитьСистемнуюФорму before the
            ' window opens.
            Case "R"
                строкаЗапроса = ПодставитьСистемнуюФорму(строкаЗапроса)
                _отчФормаПоЗапросу(строкаЗапроса, контекст)
            Case Else
                _отчФормаПоЗапросу(строкаЗапроса, контекст)
        End Select

        окноДляТекстаЗапроса.Text = ""
    End Sub

    Private Sub КнопкаЗакрытьОкноЗапросовСерверу_Нажать(sender As Object, e As EventArgs) Handles КнопкаЗакрытьОкноЗапросовСерверу.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Requests are joined with CRLF into one Запрос_Ответ call. Element 0 of the reply holds
    ''' ";"-separated fields and element 1 a title. Fewer than two elements means no full reply. If
    ''' at least one element came back and any request is a write or delete, the result is awaited.
    ''' </summary>
    Public Sub ЗапросПакетом(запросы As List(Of String), Optional контекст As String = "")
        If (запросы Is Nothing) OrElse (запросы.Count = 0) Then Return
        Dim ШапкаСервера = Запрос_Ответ(String.Join(vbCrLf, запросы), False, контекст, "", "", Nothing)
        If (ШапкаСервера Is Nothing) OrElse (ШапкаСервера.Count < 2) Then
            If (ШапкаСервера IsNot Nothing) AndAlso (ШапкаСервера.Count > 0) AndAlso ЕстьЗаписьИлиУдаление(запросы) Then
                ' запрос записи или удаления отправлен, но ответ пропал —
                ' появляется готовность показать ответ, как только придет
                ЖдатьРезультатаПакета(ШапкаСервера(0))
            End If
            Return
        End If
        Dim заголовок As String = ШапкаСервера(1)

        ' A title starting with "E-" is a server error; it is shown and nothing opens.
        If заголовок.StartsWith("E-") Then
            MessageBox.Show(ТекстОшибкиСервера(заголовок), "Предупреждение")
            Return
        End If

        ' When the last request starts with "A", nothing is shown. Exactly two elements means a
        ' message with no data, shown unless it is empty or looks like an operation code.
        If Char.ToUpperInvariant(запросы.Last.Chars(0)) <> "A"c Then
            If ШапкаСервера.Count = 2 Then
                If (заголовок <> "") AndAlso (Not ЭтоКодОперации(заголовок)) Then
                    MessageBox.Show(заголовок, "Сообщение")
                End If
                Return
            End If
            ' Element 0 is rebuilt as name plus its last field: for {"Rx","Ry"} and "k;t" it
            ' becomes "Rx …;t". The reply is handed over so the window does not query again.
            Dim кодВремя() As String = ШапкаСервера(0).Split(";"c)
            Dim название As String = запросы.First & If(запросы.Count > 1, " …", "")
            ШапкаСервера(0) = название & ";" & кодВремя(кодВремя.Length - 1)
            _отчФормаПоЗапросу(название, контекст, ШапкаСервера)
        End If
    End Sub

    ''' <summary>
    ''' A request starting with "O" or "D", in either case, counts; empty strings are skipped.
    ''' </summary>
    Private Shared Function ЕстьЗаписьИлиУдаление(запросы As List(Of String)) As Boolean
        For Each запрос In запросы
            If запрос.Length = 0 Then Continue For
            Dim код As Char = Char.ToUpperInvariant(запрос.Chars(0))
            If (код = "O"c) OrElse (код = "D"c) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Sub ЖдатьРезультатаПакета(заголовок As String)
        ' The warning and wait apply only when ЗапросНеОтправлен says the request may have reached
        ' the server.
        If Not ЗапросНеОтправлен(New List(Of String) From {заголовок}) Then
            MessageBox.Show("Ответ Сервера не получен — неизвестно, выполнены ли запись или удаление операций из этой формы." & vbCrLf & vbCrLf &
                            "Клиент дождётся ответа сам и сообщит результат. До этого не повторяйте действие: повтор может задвоить операции.",
                            "Результат неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ОжиданиеОбмена.ЖдатьРезультатПрерванного(заголовок, AddressOf ПришёлРезультатПакета)
        End If
    End Sub

    ''' <summary>
    ''' Nothing means the reply never came. A first line starting with "E-" means the request was
    ''' rejected. Anything else is success, and an empty reply gets default text.
    ''' </summary>
    Private Shared Sub ПришёлРезультатПакета(строки As List(Of String))
        If строки Is Nothing Then
            MessageBox.Show("Ответ Сервера на прерванный запрос формы так и не пришёл." & vbCrLf & vbCrLf &
                            "Выполнен ли он — посмотрите в журнале операций.",
                            "Результат неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim ответ As String = If(строки.Count > 0, строки(0).Trim, "")
        If ответ.StartsWith("E-") Then
            MessageBox.Show("Сервер отклонил прерванный запрос формы — он НЕ выполнен:" & vbCrLf & vbCrLf &
                            ТекстОшибкиСервера(ответ), "Запрос не выполнен", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Уведомления.Показать(If(ответ = "", "Сервер выполнил запрос.", ответ),
                             "Прерванный запрос формы выполнен", Уведомления.ВидУведомления.Успех, 10000)
    End Sub

    Private Shared Function ЭтоКодОперации(ответ As String) As Boolean
        ' Only the first eight characters are checked: "ABCD-123" matches, and so does
        ' "ABCD-123x", but "MBCD-123" does not because the first letter must be A–L.
        If ответ.Length < 8 Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(ответ.Substring(0, 8), "^[A-L][A-Z]{3}-[0-9]{3}$")
    End Function


    ''' <summary>
    ''' Each call makes a new MDI child of Main titled with the request; the field keeps only the
    ''' latest window.
    ''' </summary>
    Private Sub _отчФормаПоЗапросу(строкаЗапроса As String, Optional контекст As String = "", Optional готовыйОтвет As List(Of String) = Nothing)
        ' Новое окно вместо нового запроса в том же окне, потому что: строки запросов не путаются и список последних строк четок,
        ' можно будет передвинуть новое окно отдельно и меньше его, есть сразу и запрос, и ответ, не нужно ждать.
        _новаяОтчФорма = New ОтчФорма()
        _новаяОтчФорма.ЗапросДляОтчФормы = строкаЗапроса
        _новаяОтчФорма.КонтекстОперации = контекст
        _новаяОтчФорма.ГотовыйОтвет = готовыйОтвет
        _новаяОтчФорма.MdiParent() = Main
        _новаяОтчФорма.Text() = строкаЗапроса
        _новаяОтчФорма.Show()
    End Sub

End Class
