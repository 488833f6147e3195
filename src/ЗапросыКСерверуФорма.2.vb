''' <summary>
''' Keeps a log of query lines, takes query strings that are typed or picked, and opens a report
''' child form for each query. A shared registry of open windows lets any thread push log lines.
''' They are marshalled with BeginInvoke onto each window's UI thread. Windows join the registry on
''' Load and leave it on FormClosed. Manual input first records the command as recent and refreshes
''' the suggestions, then dispatches through ЗапросОтвет. ЗапросПакетом sends several lines as one
''' request and shows either a message or a report built from the ready answer.
''' </summary>
Public Class ЗапросыКСерверуФорма

    Private WithEvents _новаяОтчФорма As New ОтчФорма
    ''' <summary>
    ''' Caps the history list; once it is exceeded, the oldest lines are dropped first.
    ''' </summary>
    Private Const МаксСтрокЖурнала As Integer = 50
    ''' <summary>
    ''' Shared by all instances and locked on itself, because logging can arrive from any thread.
    ''' </summary>
    Private Shared ReadOnly _открытыеОкна As New List(Of ЗапросыКСерверуФорма)

    ''' <summary>Регистрирует новое окно в списке открытых.</summary>
    Private Shared Sub ЗарегистрироватьОкно(окно As ЗапросыКСерверуФорма)
        SyncLock _открытыеОкна
            ' The Contains check keeps a window from being listed twice if Load runs again.
            If Not _открытыеОкна.Contains(окно) Then _открытыеОкна.Add(окно)
        End SyncLock
    End Sub

    ''' <summary>Убирает закрытое окно из списка.</summary>
    Private Sub ЗапросыКСерверу_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        SyncLock _открытыеОкна
            _открытыеОкна.Remove(Me)
        End SyncLock
    End Sub

    ''' <summary>Пишет строку запроса во все открытые окна запросов. Вызывается из любого потока.</summary>
    Public Shared Sub ЗаписатьВЖурнал(ядроЗапроса As String)
        If String.IsNullOrEmpty(ядроЗапроса) Then Exit Sub
        Dim массив() As ЗапросыКСерверуФорма
        SyncLock _открытыеОкна
            ' The snapshot is taken under the lock so that BeginInvoke runs outside it; with no
            ' windows, the method returns before splitting.
            If _открытыеОкна.Count = 0 Then Exit Sub
            массив = _открытыеОкна.ToArray()
        End SyncLock
        ' Splitting on CRLF before LF turns "a\r\nb" into "a" and "b" and drops empty entries; one
        ' array is shared by every window.
        Dim массивСтрок() As String = ядроЗапроса.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each окно In массив
            ' BeginInvoke needs a window handle, so disposed windows and windows without a handle
            ' are skipped.
            If Not окно.IsDisposed AndAlso окно.IsHandleCreated Then
                Try
                    окно.BeginInvoke(New Action(Of String())(AddressOf окно.ДобавитьВЖурнал), New Object() {массивСтрок})

                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>Добавляет строки запросов в список. Вызывается только из UI-потока.</summary>
    Private Sub ДобавитьВЖурнал(строки() As String)
        For Each строка In строки
            Dim t As String = строка.Trim
            If t.Length = 0 Then Continue For
            ' Compares against the current last item, including items added earlier in this loop,
            ' so consecutive duplicates collapse: "X","X" adds a single "X".
            If ИсторияЗапросов.Items.Count > 0 AndAlso ИсторияЗапросов.Items(ИсторияЗапросов.Items.Count - 1).ToString = t Then Continue For
            ИсторияЗапросов.Items.Add(t)
        Next

        If ИсторияЗапросов.Items.Count > МаксСтрокЖурнала Then
            Dim текИндекс As Integer = ИсторияЗапросов.SelectedIndex
            ' Example: with 52 items and index 10 selected, two removals shift the index to 8, so
            ' the same line is selected again; a negative result leaves nothing selected.
            Do While ИсторияЗапросов.Items.Count > МаксСтрокЖурнала
                ИсторияЗапросов.Items.RemoveAt(0)
                текИндекс -= 1
            Loop
            If текИндекс >= 0 Then ИсторияЗапросов.SelectedIndex = текИндекс
        End If
    End Sub

    ''' <summary>Размещение и размер окна при открытии.</summary>
    Private Sub ReqestToServ_load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ShowIcon = True
        Me.Icon = ЗначкиОкон.ЗначокЗапросов
        ' In full-screen mode the window maximizes. Otherwise it takes the default size when other
        ' normal children exist or when МаксДочОкно is 0, and maximizes in the remaining case.
        If Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized
        Else
            If Main.ЕстьНормальныеДочерние(Me) Then
                Me.Size = Main.РазмерДочернегоПоУмолчанию()
            Else
                If My.Settings.МаксДочОкно = 0 Then
                    Me.Size = Main.РазмерДочернегоПоУмолчанию()
                Else
                    Me.WindowState = FormWindowState.Maximized
                End If
            End If
        End If
        ЗарегистрироватьОкно(Me)

        ПодсказкаЗапросов()
        окноДляТекстаЗапроса.Select()
    End Sub

    Private Sub ПодсказкаЗапросов()
        ' Attaches recent commands to the input box as suggestions; this is called again after
        ' each manual query so the new entry appears.
        Call ПоляВвода.ПрикрепитьСписок(окноДляТекстаЗапроса, ИзбранноеКоманд.ПрочитатьНедавние)
    End Sub

    Private Sub окноДляТекстаЗапроса_Enter(sender As Object, e As KeyEventArgs) Handles окноДляТекстаЗапроса.KeyDown
        ' A KeyDown handler: only Enter with non-empty text sends the query.
        If (e.KeyCode = Keys.Enter) And (окноДляТекстаЗапроса.Text.Length > 0) Then ЗапросРучнойВвод(окноДляТекстаЗапроса.Text)
    End Sub

    ''' <summary>
    ''' Double-clicking the history sends the input box text, which the SelectedIndexChanged handler
    ''' has already filled from the chosen line.
    ''' </summary>
    Private Sub КнопкаОтпрЗапрос_Нажать(sender As Object, e As EventArgs) Handles КнопкаОтпрЗапрос.Click, ИсторияЗапросов.DoubleClick, окноДляТекстаЗапроса.DoubleClick
        If окноДляТекстаЗапроса.Text.Length > 0 Then ЗапросРучнойВвод(окноДляТекстаЗапроса.Text)
    End Sub

    Private Sub reqestListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ИсторияЗапросов.KeyDown
        If e.KeyCode = Keys.Enter Then ЗапросРучнойВвод(ИсторияЗапросов.Text)
    End Sub

    ''' <summary>
    ''' Order: remember the command, schedule the favourites menu rebuild, refresh the suggestions,
    ''' then execute.
    ''' </summary>
    Private Sub ЗапросРучнойВвод(строкаЗапроса As String)
        ИзбранноеКоманд.ЗапомнитьНедавнюю(строкаЗапроса)
        Main.ОтложитьПерестройкуМенюИзбранного()
        ПодсказкаЗапросов()
        ЗапросОтвет(строкаЗапроса)
    End Sub

    Private Sub reqestListBox_IndexChanged(sender As Object, e As EventArgs) Handles ИсторияЗапросов.SelectedIndexChanged
        окноДляТекстаЗапроса.Text = ИсторияЗапросов.Text
    End Sub

    Public Sub ЗапросОтвет(ByVal строкаЗапроса As String, Optional ByVal контекст As String = "")

        строкаЗапроса = LTrim(строкаЗапроса)
        If строкаЗапроса.Length = 0 Then Exit Sub

        ' LW and FCL are handled locally, without regard to case, and open other windows instead
        ' of sending a query.
        If строкаЗапроса.Trim.Equals("LW", StringComparison.OrdinalIgnoreCase) Then
            окноДляТекстаЗапроса.Text = ""
            Main.ОткрытьСписокЗапросов()
            Exit Sub
        ElseIf строкаЗапроса.Trim.Equals("FCL", StringComparison.OrdinalIgnoreCase) Then
            окноДляТекстаЗапроса.Text = ""
            Main.ОткрытьФормыНаКлиенте()
            Exit Sub
        End If

        строкаЗапроса = Char.ToUpperInvariant(строкаЗапроса(0)) & строкаЗапроса.Substring(1)

        Select Case строкаЗапроса.Substring(0, 1)
            ' A ">" line is logged, converted, and then run as an external process with the
            ' leading ">" and spaces stripped, so "> dir" runs "dir".
            Case ">"
                ЗаписатьВЖурнал(строкаЗапроса)
                строкаЗапроса = МодульФункций.AsciiToDos(строкаЗапроса)
                МодульФункций.ЗапускВнешнегоПроцесса(строкаЗапроса.TrimStart(">"c).TrimStart(" "c))
            Case "R"
                строкаЗапроса = МодульФункций.ПодставитьСистемнуюФорму(строкаЗапроса)
                _отчФормаПоЗапросу(строкаЗапроса, контекст)
            Case Else
                _отчФормаПоЗапросу(строкаЗапроса, контекст)
        End Select

        окноДляТекстаЗапроса.Text = ""
    End Sub

    Private Sub КнопкаЗакрытьОкноЗапросовСерверу_Нажать(sender As Object, e As EventArgs) Handles КнопкаЗакрытьОкноЗапросовСерверу.Click
        Me.Close()
    End Sub

    Public Sub ЗапросПакетом(ByVal запросы As List(Of String), Optional ByVal контекст As String = "")
        If запросы Is Nothing OrElse запросы.Count = 0 Then Exit Sub

        ' All queries are joined with CRLF into one request; element 1 of the answer holds the
        ' overall reply.
        Dim Ответ As List(Of String) = МодульФункций.Запрос_Ответ(String.Join(vbCrLf, запросы), False, контекст, "", "")
        ' An answer with fewer than two elements has nothing to show.
        If Ответ Is Nothing OrElse Ответ.Count < 2 Then Exit Sub
        Dim ОбщийОтвет As String = Ответ(1)

        If ОбщийОтвет.StartsWith("E-") Then
            MessageBox.Show(ОбщийОтвет, "Предупреждение")
            Exit Sub
        ElseIf Char.ToUpperInvariant(запросы(запросы.Count - 1)(0)) = "A"c Then

        ElseIf Ответ.Count = 2 Then
            ' A two-element answer is a message only; replies that match the operation-code
            ' pattern are not shown.
            If ОбщийОтвет <> "" AndAlso Not ЭтоКодОперации(ОбщийОтвет) Then
                MessageBox.Show(ОбщийОтвет, "Сообщение")
            End If
        Else
            ' Example: for queries "R1","R2" and header "x;y;z", the header becomes "R1 …;z",
            ' keeping only the last part.
            Dim ЧастиОтвета() As String = Ответ(0).Split(";"c)
            Dim Название As String = запросы(0) & If(запросы.Count > 1, " …", "")
            Ответ(0) = Название & ";" & ЧастиОтвета(ЧастиОтвета.Length - 1)
            _отчФормаПоЗапросу(Название, контекст, Ответ)
        End If
    End Sub

    Private Shared Function ЭтоКодОперации(ответ As String) As Boolean
        ' Example: "ABCD-123 ok" has the first 8 characters "ABCD-123", which match; the first
        ' letter must be A–L.
        If ответ.Length < 8 Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(ответ.Substring(0, 8), "^[A-L][A-Z]{3}-[0-9]{3}$")
    End Function

    Private Sub _отчФормаПоЗапросу(строкаЗапроса As String, Optional контекст As String = "", Optional готовыйОтвет As List(Of String) = Nothing)
        ' Each call creates a new report form; the field keeps only the latest one, while earlier
        ' forms stay open as MDI children of Main.
        _новаяОтчФорма = New ОтчФорма
        _новаяОтчФорма.ЗапросДляОтчФормы = строкаЗапроса
        _новаяОтчФорма.КонтекстОперации = контекст
        _новаяОтчФорма.ГотовыйОтвет = готовыйОтвет
        _новаяОтчФорма.MdiParent = Main
        _новаяОтчФорма.Text = строкаЗапроса
        _новаяОтчФорма.Show()
    End Sub

End Class
