' Main-form handlers for user command shortcuts and for the window caption. Favorites and the
' Alt+F1…Alt+F9 key definitions are edited in modal dialogs built in code around a DataGridView.
' Each is then written back to storage and followed by a menu or macro rebuild. Command search,
' open-by-link and the Alt+F slots all end in either a menu item's PerformClick or a call to
' ВыполнитьМакрос with command text, and ProcessCmdKey routes keystrokes to these features before
' the base form sees them. WndProc, БезХвоста and ПоказатьЧистыйЗаголовок share _чистыйЗаголовок
' to keep the caption free of a trailing " - [...]" part, and child-form events apply it again.
Imports System.Text

Partial Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Настраивает избранное: в таблице можно добавлять строки, редактировать и удалять.
    ''' </summary>
    Private Sub НастроитьИзбранное_Click(sender As Object, e As EventArgs)
        ' Stored records are loaded once and the grid holds the working copy; nothing is written
        ' unless the dialog closes with OK.
        Dim записи = ИзбранноеКоманд.ПрочитатьИзбранное()

        Using диалог As New Form()
            диалог.Text = "Настроить избранное"
            диалог.FormBorderStyle = FormBorderStyle.Sizable
            диалог.MinimizeBox = False
            диалог.MaximizeBox = False
            диалог.ShowInTaskbar = False
            диалог.StartPosition = FormStartPosition.CenterParent
            диалог.ClientSize = New Size(560, 320)

            ' The grid is anchored on all sides so it grows with the sizable dialog.
            ' AllowUserToAddRows gives a trailing blank row for new entries, and row headers stay
            ' visible because a row is deleted by selecting its header.
            Dim таблица As New DataGridView()
            таблица.Left = 10
            таблица.Top = 10
            таблица.Width = 540
            таблица.Height = 250
            таблица.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            таблица.AllowUserToAddRows = True
            таблица.RowHeadersVisible = True
            таблица.MultiSelect = False
            таблица.EditMode = DataGridViewEditMode.EditOnEnter
            таблица.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            Dim колонкаНазвание As New DataGridViewTextBoxColumn()
            колонкаНазвание.HeaderText = "Название"
            колонкаНазвание.Width = 180
            колонкаНазвание.MaxInputLength = ПопытокРазворота
            таблица.Columns.Add(колонкаНазвание)

            Dim колонкаКоманда As New DataGridViewTextBoxColumn()
            колонкаКоманда.HeaderText = "Команда"
            колонкаКоманда.Width = 330
            колонкаКоманда.MaxInputLength = 80
            таблица.Columns.Add(колонкаКоманда)

            ' A Nothing name is shown as an empty cell; the command goes in as is.
            For Each з In записи
                таблица.Rows.Add(If(з.Название, ""), з.Команда)
            Next

            Dim подсказка As New Label() With {
                .Text = "Строку удаляют клавишей Del по заголовку слева.",
                .Left = 12,
                .Top = 272,
                .Width = 320,
                .Height = 20,
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            }
            Dim кнОк As New Button() With {
                .Text = "OK",
                .Left = 380,
                .Top = 278,
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.OK,
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            }
            Dim кнОтмена As New Button() With {
                .Text = "Отмена",
                .Left = 470,
                .Top = 278,
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.Cancel,
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            }

            диалог.Controls.AddRange({таблица, подсказка, кнОк, кнОтмена})
            диалог.AcceptButton = кнОк
            диалог.CancelButton = кнОтмена

            ' Click runs before the button's DialogResult closes the dialog, so EndEdit commits
            ' the cell still being edited; without it the last typed value would be missing when
            ' the rows are read below.
            AddHandler кнОк.Click, Sub(o, a)
                                       таблица.EndEdit()
                                   End Sub
            Масштаб.ПрименитьКОкну(диалог)
            ' Cancel, Esc or closing the window returns without saving anything.
            If диалог.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim новые As New List(Of ИзбранноеКоманд.ЗаписьИзбранного)
            For Each строка As DataGridViewRow In таблица.Rows
                ' The grid's empty placeholder row for new entries is not data and is skipped.
                If строка.IsNewRow Then Continue For
                Dim название As String = If(строка.Cells(0).Value IsNot Nothing, Convert.ToString(строка.Cells(0).Value).Trim(), "")
                Dim команда As String = If(строка.Cells(1).Value IsNot Nothing, Convert.ToString(строка.Cells(1).Value).Trim(), "")
                ' Values are trimmed. A row with a blank command is dropped even if it has a name,
                ' while a blank name is kept; for example, a row ("", " X ") saves as name "" and
                ' command "X".
                If команда.Length = 0 Then Continue For
                новые.Add(New ИзбранноеКоманд.ЗаписьИзбранного With {.Название = название, .Команда = команда})
            Next

            ИзбранноеКоманд.СохранитьИзбранное(новые)
            ОтложитьПерестройкуМенюИзбранного()
        End Using
    End Sub

    Private Sub НайтиКоманду_Click(sender As Object, e As EventArgs)
        ОткрытьПоискКоманд()
    End Sub

    ''' <summary>Открывает поиск команд по меню, избранному и недавним командам и выполняет выбранное.</summary>
    Friend Sub ОткрытьПоискКоманд()
        ' The search dialog gets the main menu plus fresh reads of favorites and recent commands,
        ' so changes made since startup are included.
        Using куда As New ПоискКоманд()
            куда.ЗаполнитьИсточники(ГлавноеМеню, ИзбранноеКоманд.ПрочитатьИзбранное(), ИзбранноеКоманд.ПрочитатьНедавние())
            If куда.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim компонент = куда.Выбранное
            If компонент Is Nothing Then Return
            ' A menu item takes priority over command text, and PerformClick runs that item's own
            ' Click handler. A text-only entry whose command is blank or whitespace does nothing.
            If компонент.ПунктМеню IsNot Nothing Then
                компонент.ПунктМеню.PerformClick()
            ElseIf компонент.Команда IsNot Nothing AndAlso компонент.Команда.Trim().Length > 0 Then
                ВыполнитьМакрос(компонент.Команда)
            End If
        End Using
    End Sub

    ''' <summary>Добавляет в меню «Документы» пункты «Копировать ссылку на форму» и «Открыть по ссылке…».</summary>
    Private Sub ПостроитьПунктыСсылок()
        ' Without the Documents menu nothing is added. Each call appends another separator and
        ' another pair of items, so this must run once per menu build.
        If ДокументыToolStripMenuItem Is Nothing Then Return

        ДокументыToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())

        _пунктКопироватьСсылку = New ToolStripMenuItem("Копировать ссылку на форму")
        ' ShortcutKeyDisplayString only shows the text beside the item and binds no key;
        ' Ctrl+Shift+V is handled in ProcessCmdKey.
        _пунктКопироватьСсылку.ShortcutKeyDisplayString = "Ctrl+Shift+C"
        AddHandler _пунктКопироватьСсылку.Click, AddressOf КопироватьСсылкуНаФорму_Click
        ДокументыToolStripMenuItem.DropDownItems.Add(_пунктКопироватьСсылку)

        _пунктОткрытьПоСсылке = New ToolStripMenuItem("Открыть по ссылке…")
        _пунктОткрытьПоСсылке.ShortcutKeyDisplayString = "Ctrl+Shift+V"
        AddHandler _пунктОткрытьПоСсылке.Click, AddressOf ОткрытьПоСсылке_Click
        ДокументыToolStripMenuItem.DropDownItems.Add(_пунктОткрытьПоСсылке)
    End Sub

    ''' <summary>Копирует ссылку на активную форму.</summary>
    Private Sub КопироватьСсылкуНаФорму_Click(sender As Object, e As EventArgs)
        ' Only a report child form can supply a link. With no active child, or with another kind
        ' of child, the command does nothing.
        Dim окно As ОтчФорма = TryCast(ActiveMdiChild, ОтчФорма)
        If окно IsNot Nothing Then окно.КопироватьСсылку()
    End Sub

    Private Sub ОткрытьПоСсылке_Click(sender As Object, e As EventArgs)
        ОткрытьФормуПоСсылке()
    End Sub

    ''' <summary>Открывает форму по введённой ссылке.</summary>
    Friend Sub ОткрытьФормуПоСсылке()
        ' The entered link is not parsed here. After the blank check it is handed to
        ' ВыполнитьМакрос as a command line, so a valid link is whatever that method accepts.
        Using куда As New ОткрытьПоСсылке()
            If куда.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim ссылка = куда.Ссылка
            If ссылка Is Nothing OrElse ссылка.Trim().Length = 0 Then Return
            ВыполнитьМакрос(ссылка)
        End Using
    End Sub

    Private Sub АргументыФильтры_Click(sender As Object, e As EventArgs)
        ПоказатьДиалогАргументовФильтров()
    End Sub

    ''' <summary>Убирает хвост « - [...]» в конце заголовка.</summary>
    Private Shared Function БезХвоста(заголовок As String) As String
        ' A title is cut only if it ends in "]" and contains " - [" after position 0, and the cut
        ' is at the last such occurrence. For example, "Отчёт - [Форма 1]" gives "Отчёт" and "A -
        ' [B] - [C]" gives "A - [B]". " - [X]" has index 0 and is returned unchanged, so the title
        ' never becomes empty.
        If String.IsNullOrEmpty(заголовок) Then Return заголовок
        If Not заголовок.EndsWith("]", StringComparison.Ordinal) Then Return заголовок
        Dim индекс = заголовок.LastIndexOf(" - [", StringComparison.Ordinal)
        If индекс <= 0 Then Return заголовок
        Return заголовок.Substring(0, индекс)
    End Function

    ''' <summary>Если заголовок окна отличается от чистого, возвращает чистый.</summary>
    Private Sub ПоказатьЧистыйЗаголовок()
        ' This needs a cached clean title from WndProc and a live window handle; before either
        ' exists there is nothing to compare.
        If String.IsNullOrEmpty(_чистыйЗаголовок) OrElse Not IsHandleCreated Then Return

        Dim буфер As New StringBuilder(512)
        ' The caption actually held by the window is read and compared with the cached clean
        ' title. Text longer than the 512-char buffer is cut off, so it fails the comparison and
        ' is simply rewritten.
        GetWindowTextW(Me.Handle, буфер, буфер.Capacity)
        If String.Equals(буфер.ToString(), _чистыйЗаголовок, StringComparison.Ordinal) Then Return
        Dim указатель As IntPtr = IntPtr.Zero
        Try
            указатель = Runtime.InteropServices.Marshal.StringToHGlobalUni(_чистыйЗаголовок)
            ' WM_SETTEXT is passed straight to DefWindowProcW rather than through WndProc, so the
            ' override below does not intercept it again and no recursion occurs. The unmanaged
            ' copy is freed in Finally after the call returns.
            DefWindowProcW(Me.Handle, WM_SETTEXT, IntPtr.Zero, указатель)
        Catch
        Finally
            If указатель <> IntPtr.Zero Then Runtime.InteropServices.Marshal.FreeHGlobal(указатель)
        End Try
    End Sub

    Private Sub СледитьЗаЗаголовкомДочернего()
        Dim текущее = Me.ActiveMdiChild
        ' Each child is subscribed only once, and the set keeps handlers from stacking up when the
        ' same child is activated again.
        If текущее Is Nothing OrElse текущее.IsDisposed OrElse _подписанныеДочерние.Contains(текущее) Then Return
        _подписанныеДочерние.Add(текущее)

        ' Text changes and resizes of the child, such as maximize or restore, both re-run the
        ' caption check.
        AddHandler текущее.TextChanged, Sub(o, a) ПоправитьЗаголовокПослеАктивации()
        AddHandler текущее.Resize, Sub(o, a) ПоправитьЗаголовокПослеАктивации()
        ' On close the child leaves the set, so the closed form is not held there, and the caption
        ' is checked once more.
        AddHandler текущее.FormClosed, Sub(о As Object, а As FormClosedEventArgs)
                                           _подписанныеДочерние.Remove(DirectCast(о, Form))
                                           ПоказатьЧистыйЗаголовок()
                                       End Sub
    End Sub

    ''' <summary>
    ''' This first makes sure the active child is subscribed and then restores the caption, so a
    ''' newly activated child gets its handlers on first use.
    ''' </summary>
    Private Sub ПоправитьЗаголовокПослеАктивации()
        СледитьЗаЗаголовкомДочернего()
        ПоказатьЧистыйЗаголовок()
    End Sub

    ''' <summary>
    ''' Перехватывает WM_SETTEXT и убирает хвост из нового заголовка.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Only WM_SETTEXT with a string pointer is intercepted; every other message falls through
        ' to the base call at the end.
        If m.Msg = WM_SETTEXT AndAlso m.LParam <> IntPtr.Zero Then
            Dim пришёл As String = Nothing
            Try
                пришёл = Runtime.InteropServices.Marshal.PtrToStringAuto(m.LParam)
            Catch
            End Try

            If пришёл IsNot Nothing Then
                ' Every incoming title is cleaned and cached, and ПоказатьЧистыйЗаголовок later
                ' enforces that cached value.
                Dim чистый As String = БезХвоста(пришёл)
                _чистыйЗаголовок = чистый

                If Not String.Equals(чистый, пришёл, StringComparison.Ordinal) Then
                    Dim указатель As IntPtr = IntPtr.Zero
                    Try
                        указатель = Runtime.InteropServices.Marshal.StringToHGlobalUni(чистый)
                        ' The message's string pointer is swapped for an unmanaged copy of the
                        ' cleaned text. That copy must stay alive until the base has processed the
                        ' message, so it is freed only afterwards.
                        m.LParam = указатель
                        MyBase.WndProc(m)
                    Finally
                        If указатель <> IntPtr.Zero Then Runtime.InteropServices.Marshal.FreeHGlobal(указатель)
                    End Try
                    ПоказатьЧистыйЗаголовок()
                    Return
                End If

                ' An already clean title passes through unchanged, but the caption is still
                ' checked after default processing.
                MyBase.WndProc(m)
                ПоказатьЧистыйЗаголовок()
                Return
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' F1 is left to the base when the active report form defines its own key line "F1", so
        ' that form handles it. Otherwise general help opens and the key is consumed.
        If keyData = Keys.F1 Then
            Dim активная = TryCast(ActiveMdiChild, ОтчФорма)
            If активная Is Nothing OrElse Not активная.ЕстьКлавишнаяСтрока("F1") Then
                ПомощьОкно.Показать(Me, "", False)
                Return True
            End If
        End If

        ' These fixed shortcuts are checked before the Alt+F slots, and returning True stops any
        ' further processing of the key.
        If keyData = (Keys.Control Or Keys.F3) Then
            ОткрытьКалькулятор()
            Return True
        End If

        If keyData = (Keys.Control Or Keys.F7) Then
            РедОткрытьToolStripMenuItem_Click(РедОткрытьToolStripMenuItem, EventArgs.Empty)
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Q) Then
            ОткрытьПоискКоманд()
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Shift Or Keys.V) Then
            ОткрытьФормуПоСсылке()
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Alt Or Keys.F5) Then
            Печатать(True)
            Return True
        End If

        ' Alt+F1..F9 — определения клавиш пользователя, иначе — стандартные команды
        Dim слот = 0
        ' Alt+Fn with n from 1 to 9 maps to slot n. Any other key leaves slot 0 and goes to the
        ' base unchanged.
        Select Case keyData
            Case Keys.Alt Or Keys.F1 : слот = 1
            Case Keys.Alt Or Keys.F2 : слот = 2
            Case Keys.Alt Or Keys.F3 : слот = 3
            Case Keys.Alt Or Keys.F4 : слот = 4
            Case Keys.Alt Or Keys.F5 : слот = 5
            Case Keys.Alt Or Keys.F6 : слот = 6
            Case Keys.Alt Or Keys.F7 : слот = 7
            Case Keys.Alt Or Keys.F8 : слот = 8
            Case Keys.Alt Or Keys.F9 : слот = 9
        End Select

        If слот = 0 Then Return MyBase.ProcessCmdKey(msg, keyData)

        ' The record is used as a value without New, so when no definition has this slot,
        ' FirstOrDefault gives an empty record whose Команда is Nothing and the slot's built-in
        ' action runs. A user definition always overrides the built-in action.
        Dim макрос = _макросы.FirstOrDefault(Function(m) m.Альт = слот)
        If макрос.Команда IsNot Nothing AndAlso макрос.Команда.Trim().Length > 0 Then
            ВыполнитьМакрос(макрос.Команда)
            Return True
        End If
        ' Slot 1 has no built-in action and falls through to the base. Alt+F4 is consumed here to
        ' open a report form, so it never reaches default handling.
        Select Case слот
            Case 2 : ОткрытьЖурналОпераций() : Return True
            Case 3 : ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "", False) : Return True
            Case 4
                Dim отч = New ОтчФорма() With {
                    .ЗапросДляОтчФормы = ГлобДанные.ДиррФ,
                    .MdiParent = Me
                }
                ' Text is set through the Form type, so Form.Text is the member assigned even if
                ' ОтчФорма declares its own Text.
                CType(отч, Form).Text = "Формы на Сервере"
                отч.Show()
                Return True
            Case 5 : ПечатьToolStripMenuItem.PerformClick() : Return True
            Case 6 : ОткрытьДеревоВидов() : Return True
            Case 7 : ОткрытьФормыНаКлиенте() : Return True
            Case 8 : ЗаписьВФайлToolStripMenuItem.PerformClick() : Return True
            Case 9 : ОткрытьСписокЗапросов() : Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Определения клавиш Alt+F1…Alt+F9 для текущего пользователя; сохраняются в настройках.</summary>
    Private Sub ПоказатьДиалогОпределенийКлавиш()
        ' One settings string holds the definitions of all users: lines are split by LF and fields
        ' by Tab, in the order login, slot, name, command. Logins are compared ignoring case.
        Dim логин As String = If(ГлобДанные.Логин, "")

        ' The dialog always shows exactly eight rows, indices 0 to 7, which start out blank.
        Dim копия(7) As ЗаписьМакроса
        For i = 0 To 7
            копия(i).Альт = 0
            копия(i).Название = ""
            копия(i).Команда = ""
        Next
        Dim кол = 0
        For Each строка As String In If(My.Settings.ОпределенияКлавиш, "").Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim поля = строка.Split(ChrW(9))
            If поля.Length >= 4 AndAlso String.Compare(поля(0), логин, StringComparison.OrdinalIgnoreCase) = 0 Then
                ' At most eight definitions of the current user are loaded. Any later ones are
                ' lost on save, because all of this user's lines are replaced.
                If кол >= 8 Then Exit For
                Dim клавишаFn As Integer = 0
                ' A slot field that is not a number leaves 0, meaning no key.
                Integer.TryParse(поля(1), клавишаFn)
                копия(кол).Альт = клавишаFn
                копия(кол).Название = поля(2)
                копия(кол).Команда = поля(3)
                кол += 1
            End If
        Next

        Using диалог As New Form()
            диалог.Text = "Определения клавиш"
            диалог.FormBorderStyle = FormBorderStyle.FixedDialog
            диалог.MinimizeBox = False
            диалог.MaximizeBox = False
            диалог.ShowInTaskbar = False
            диалог.StartPosition = FormStartPosition.CenterParent
            диалог.ClientSize = New Size(560, 290)

            Dim таблица As New DataGridView()
            таблица.Left = 10
            таблица.Top = 10
            таблица.Width = 540
            таблица.Height = 220
            таблица.AllowUserToAddRows = False
            таблица.RowHeadersVisible = False
            таблица.MultiSelect = False
            таблица.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            таблица.EditMode = DataGridViewEditMode.EditOnEnter
            таблица.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            ' The combo lists an empty item plus 1 to 9, so a cell holds either a valid slot or a
            ' blank.
            Dim колонкаКлавиша As New DataGridViewComboBoxColumn()
            колонкаКлавиша.HeaderText = "Alt+F"
            колонкаКлавиша.Width = 70
            колонкаКлавиша.Items.Add("")
            For номер = 1 To 9 : колонкаКлавиша.Items.Add(CStr(номер)) : Next
            колонкаКлавиша.FlatStyle = FlatStyle.Flat
            таблица.Columns.Add(колонкаКлавиша)

            Dim колонкаНазвание As New DataGridViewTextBoxColumn()
            колонкаНазвание.HeaderText = "Название"
            колонкаНазвание.Width = 150
            колонкаНазвание.MaxInputLength = 20
            таблица.Columns.Add(колонкаНазвание)

            Dim колонкаКоманда As New DataGridViewTextBoxColumn()
            колонкаКоманда.HeaderText = "Командная строка"
            колонкаКоманда.Width = 310
            колонкаКоманда.MaxInputLength = 41
            колонкаКоманда.MinimumWidth = 200
            таблица.Columns.Add(колонкаКоманда)

            For i = 0 To 7
                ' Slot 0 is shown as the combo's empty item.
                Dim клавиша As String = If(копия(i).Альт > 0, CStr(копия(i).Альт), "")
                таблица.Rows.Add(клавиша, копия(i).Название, копия(i).Команда)
                таблица.Rows(i).Height = 26
            Next

            диалог.Controls.Add(таблица)

            Dim кнОк As New Button() With {
                .Text = "OK",
                .Left = 380,
                .Top = 248,
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.OK
            }
            Dim кнОтмена As New Button() With {
                .Text = "Отмена",
                .Left = 470,
                .Top = 248,
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.Cancel
            }
            диалог.Controls.AddRange({кнОк, кнОтмена})
            диалог.AcceptButton = кнОк
            диалог.CancelButton = кнОтмена

            AddHandler кнОк.Click, Sub(o, a)
                                       таблица.EndEdit()
                                   End Sub

            ' The loop shows the same dialog again. A modal form is only hidden when it closes, so
            ' the user's edits survive a "No" answer.
            Dim результат As New List(Of ЗаписьМакроса)()
            ' Если одна Alt+F-клавиша назначена нескольким строкам, спрашиваем, сохранять ли.
            Do
                Масштаб.ПрименитьКОкну(диалог)
                If диалог.ShowDialog(Me) <> DialogResult.OK Then Return
                результат.Clear()
                Dim занятые As New List(Of Integer)()
                For i = 0 To 7
                    Dim клавиша As String = If(таблица.Rows(i).Cells(0).Value IsNot Nothing, CStr(таблица.Rows(i).Cells(0).Value).Trim(), "")
                    Dim назв As String = If(таблица.Rows(i).Cells(1).Value IsNot Nothing, CStr(таблица.Rows(i).Cells(1).Value).Trim(), "")
                    Dim ком As String = If(таблица.Rows(i).Cells(2).Value IsNot Nothing, CStr(таблица.Rows(i).Cells(2).Value).Trim(), "")
                    ' Rows with both name and command blank are skipped. A row with text but no
                    ' key is kept with slot 0 and is never triggered by a key.
                    If назв.Length = 0 AndAlso ком.Length = 0 Then Continue For
                    Dim клавишаFn As Integer = 0
                    Integer.TryParse(клавиша, клавишаFn)
                    Dim запись As ЗаписьМакроса
                    запись.Альт = клавишаFn
                    запись.Название = назв
                    запись.Команда = ком
                    результат.Add(запись)
                    If клавишаFn > 0 Then занятые.Add(клавишаFn)
                Next
                ' Duplicate slots are found by comparing counts: slots 3, 5, 3 give three entries
                ' but two distinct values, so the user is asked. No duplicates or a "Yes" ends the
                ' loop; "No" shows the dialog again.
                If занятые.Count = занятые.Distinct().Count() OrElse
               MessageBox.Show("Одна Alt+F-клавиша назначена нескольким строкам." & Environment.NewLine &
                     "Сохранить? (поздняя строка перекроет раннюю, как в CLW32)." & Environment.NewLine &
                     "«Нет» — вернуться в диалог.",
                     "Определения клавиш", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then Exit Do
            Loop

            ' Строки других пользователей сохраняются, строки текущего заменяются новыми.
            Dim исходное As String = If(My.Settings.ОпределенияКлавиш, "")
            Dim сб = New StringBuilder()
            ' Lines whose first field is another login are copied unchanged. All of the current
            ' user's lines are dropped and rebuilt from the result, so an empty result erases this
            ' user's definitions.
            For Each строка As String In исходное.Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                Dim поля = строка.Split(ChrW(9))
                If поля.Length >= 1 AndAlso String.Compare(поля(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    сб.Append(строка).Append(ChrW(10))
                End If
            Next
            For Each з In результат
                сб.Append(логин).Append(ChrW(9))
                сб.Append(з.Альт).Append(ChrW(9))
                сб.Append(з.Название).Append(ChrW(9))
                сб.Append(з.Команда).Append(ChrW(10))
            Next
            ' The new string is saved to settings at once instead of waiting for exit.
            My.Settings.ОпределенияКлавиш = сб.ToString()
            My.Settings.Save()

            ПерестроитьМакросы()
        End Using
    End Sub
End Class
