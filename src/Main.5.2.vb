' Part of the main MDI window that runs typed commands, builds the Favorites menu of saved and
' recent commands, adds the form-link items, keeps the window title without a trailing " - [...]"
' and maps keyboard shortcuts. Menu items, the command search dialog, the link dialog and
' Alt+F1…F9 macros all lead into ВыполнитьМакрос, which records the command as recent, schedules a
' Favorites rebuild, then either opens a local form for a few reserved commands or sends the text
' to the server. Every later rebuild is deferred through BeginInvoke, because it is often
' triggered from a click on an item of the very menu being rebuilt. Title handling shares
' _чистыйЗаголовок: WndProc stores the stripped text on each WM_SETTEXT, and
' ПоказатьЧистыйЗаголовок writes it back whenever the real window text differs.
Option Strict On

Imports System.Text
Imports System.Runtime.InteropServices

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Single entry point for command text. It is trimmed first, so " lw " still matches LW, and
    ''' the order of checks matters: the exact words LW and FCL (any case) are tested before the
    ''' one-letter rules, and whatever matches nothing goes to the server unchanged.
    ''' </summary>
    Friend Sub ВыполнитьМакрос(ByVal команда As String)
        команда = команда.Trim()
        ' Blank input stops here, before anything is recorded, so empty strings never reach the
        ' recent list.
        If команда.Length = 0 Then Return
        ' каждый набранный макрос оседает в недавних
        ИзбранноеКоманд.ЗапомнитьНедавнюю(команда)
        ОтложитьПерестройкуМенюИзбранного()
        ' нормализуем букву команды - приводим к верхнему регистру для сравнения с командами типа J, T
        Dim буква_команды = Char.ToUpperInvariant(команда(0)).ToString()
        ' Whole-word checks. "LWX" is not LW: it starts with L, so it falls through to the server
        ' request.
        If команда.Equals("LW", StringComparison.OrdinalIgnoreCase) Then
            ОткрытьСписокЗапросов()
            ' Exit Sub on each local branch keeps reserved commands from also being sent to the
            ' server.
            Exit Sub
        ElseIf команда.Equals("FCL", StringComparison.OrdinalIgnoreCase) Then
            ОткрытьФормыНаКлиенте()
            ' T counts only alone or followed by a space: "t 5" opens the tree of kinds, while
            ' "TX" has 'X' in second place and goes to the server.
            Exit Sub
        ElseIf буква_команды = "T" AndAlso (команда.Length = 1 OrElse команда(1) = " "c) Then
            ОткрытьДеревоВидов()
            Exit Sub
        ElseIf буква_команды = "J" Then
            ' Any command starting with J or j opens a new operations journal, and the whole text,
            ' J included, becomes its query. "j 15" therefore passes "j 15", not "15".
            Dim Журнал_Операций As New ЖурОпераций
            Журнал_Операций.ЗапросДляЖурОпер = команда
            Журнал_Операций.MdiParent = Me
            Журнал_Операций.Text = "Журнал операций"
            Журнал_Операций.Show()
            Exit Sub
        End If

        ' остальные команды уходят запросом к серверу
        ЗапросыКСерверуФорма.ЗапросОтвет(команда, "")
    End Sub


    ' Меню Избранного команд - сразу после Документов. Строится динамически:
    ' первая часть - сохраняемое пользователем избранное
    ' вторая часть - недавние команды

    Private Sub ПостроитьМенюИзбранного()
        ' Creates the Favorites top menu and inserts it once. IndexOf returns -1 when Документы is
        ' absent, giving 0, which the next check moves to the end. With Документы at index 2,
        ' Favorites lands at index 3.
        _менюИзбранное = New ToolStripMenuItem("Избранное")
        ' располагаем сразу после "Документы", если оно есть в меню
        Dim позиция = ГлавноеМеню.Items.IndexOf(ДокументыToolStripMenuItem) + 1
        If позиция <= 0 OrElse позиция > ГлавноеМеню.Items.Count Then позиция = ГлавноеМеню.Items.Count
        ГлавноеМеню.Items.Insert(позиция, _менюИзбранное)
        ПерестроитьМенюИзбранного()
    End Sub

    ''' <summary>
    ''' Rebuilds the drop-down from storage on every call, so it always shows the saved state. It
    ''' does nothing before ПостроитьМенюИзбранного has created the menu.
    ''' </summary>
    Friend Sub ПерестроитьМенюИзбранного()
        If _менюИзбранное Is Nothing Then Return
        ' Old items are discarded and recreated each time instead of being updated in place.
        _менюИзбранное.DropDownItems.Clear()

        Dim избранное = ИзбранноеКоманд.ПрочитатьИзбранное()
        ' A disabled placeholder keeps the section visible and unclickable when there are no
        ' favorites.
        If избранное.Count = 0 Then
            Dim заглушка As New ToolStripMenuItem("(избранное пусто)")
            заглушка.Enabled = False
            _менюИзбранное.DropDownItems.Add(заглушка)
        Else
            For Each запись In избранное
                Dim команда = запись.Команда.Trim()
                ' A name that is null or only spaces falls back to the trimmed command. The Tag
                ' holds that command, and the click handler runs the Tag, not the caption.
                Dim название_пункта = If(запись.Название IsNot Nothing AndAlso запись.Название.Trim().Length > 0,
                                         запись.Название.Trim(), команда)
                Dim пункт_меню As New ToolStripMenuItem(название_пункта)
                пункт_меню.ToolTipText = команда
                пункт_меню.Tag = команда
                AddHandler пункт_меню.Click, AddressOf ПунктКоманды_Click
                _менюИзбранное.DropDownItems.Add(пункт_меню)
            Next
        End If

        ' This separator divides the saved favorites from the recent submenu.
        _менюИзбранное.DropDownItems.Add(New ToolStripSeparator())

        ' The recent submenu gets the same disabled placeholder when empty, and its clear item is
        ' added only when there is something to clear.
        Dim подменюНедавние As New ToolStripMenuItem("Недавние (Список Запросов)")
        Dim недавние = ИзбранноеКоманд.ПрочитатьНедавние()
        If недавние.Count = 0 Then
            Dim заглушка As New ToolStripMenuItem("(пока пусто)")
            заглушка.Enabled = False
            подменюНедавние.DropDownItems.Add(заглушка)
        Else
            For Each команда In недавние
                Dim пункт_меню As New ToolStripMenuItem(команда)
                пункт_меню.Tag = команда
                AddHandler пункт_меню.Click, AddressOf ПунктКоманды_Click
                подменюНедавние.DropDownItems.Add(пункт_меню)
            Next
            подменюНедавние.DropDownItems.Add(New ToolStripSeparator())

            ' Clearing goes through storage and then a deferred rebuild, like every other change
            ' to the lists.
            Dim очистить As New ToolStripMenuItem("Очистить список")
            AddHandler очистить.Click, AddressOf ОчиститьНедавние_Click
            подменюНедавние.DropDownItems.Add(очистить)
        End If
        _менюИзбранное.DropDownItems.Add(подменюНедавние)

        _менюИзбранное.DropDownItems.Add(New ToolStripSeparator())

        ' The three action items are rebuilt each time together with the lists above them.
        Dim добавитьВИзбранное As New ToolStripMenuItem("Добавить в избранное…")
        AddHandler добавитьВИзбранное.Click, AddressOf ДобавитьВИзбранное_Click
        _менюИзбранное.DropDownItems.Add(добавитьВИзбранное)

        Dim настроитьИзбранное As New ToolStripMenuItem("Настроить избранное…")
        AddHandler настроитьИзбранное.Click, AddressOf НастроитьИзбранное_Click
        _менюИзбранное.DropDownItems.Add(настроитьИзбранное)

        ' ShortcutKeyDisplayString only labels the item; Ctrl+Q itself is handled in
        ' ProcessCmdKey.
        Dim найтиКоманду As New ToolStripMenuItem("Найти команду…")
        найтиКоманду.ShortcutKeyDisplayString = "Ctrl+Q"
        найтиКоманду.ShowShortcutKeys = True
        AddHandler найтиКоманду.Click, AddressOf НайтиКоманду_Click
        _менюИзбранное.DropDownItems.Add(найтиКоманду)
    End Sub

    ''' <summary>
    ''' Shared by favorite and recent items. Running the Tag through ВыполнитьМакрос records the
    ''' command as recent again and schedules a rebuild of the menu that holds the clicked item.
    ''' </summary>
    Private Sub ПунктКоманды_Click(sender As Object, e As EventArgs)
        Dim пункт_меню = TryCast(sender, ToolStripMenuItem)
        If пункт_меню IsNot Nothing AndAlso пункт_меню.Tag IsNot Nothing Then
            ВыполнитьМакрос(Convert.ToString(пункт_меню.Tag))
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke needs a window handle, so before the handle exists or after disposal the call is
    ''' skipped. The rebuild then runs once the current message, such as a menu click, has finished.
    ''' </summary>
    Friend Sub ОтложитьПерестройкуМенюИзбранного()
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(New MethodInvoker(AddressOf ПерестроитьМенюИзбранного))
    End Sub

    Private Sub ОчиститьНедавние_Click(sender As Object, e As EventArgs)
        ИзбранноеКоманд.ОчиститьНедавние()
        ОтложитьПерестройкуМенюИзбранного()
    End Sub

    ''' <summary>
    ''' The command box is prefilled with the first entry of the recent list, or left empty when
    ''' that list is empty.
    ''' </summary>
    Private Sub ДобавитьВИзбранное_Click(sender As Object, e As EventArgs)
        Dim недавние = ИзбранноеКоманд.ПрочитатьНедавние()
        Dim предложение = If(недавние.Count > 0, недавние(0), "")

        ' Plain dialog built in code; Using disposes it on every exit path, including the early
        ' Returns.
        Using диалог As New Form()
            диалог.Text = "Добавить в избранное"
            диалог.FormBorderStyle = FormBorderStyle.FixedDialog
            диалог.MinimizeBox = False
            диалог.MaximizeBox = False
            диалог.ShowInTaskbar = False
            диалог.StartPosition = FormStartPosition.CenterParent
            диалог.ClientSize = New Size(440, 150)

            Dim меткаКоманда As New Label() With {.Text = "Команда:", .Left = 12, .Top = 15, .Width = 80, .Height = 20}
            Dim полеКоманда As New TextBox() With {.Left = 100, .Top = 12, .Width = 320, .Text = предложение}

            Dim меткаНазвание As New Label() With {.Text = "Название:", .Left = 12, .Top = 50, .Width = 80, .Height = 20}
            Dim полеНазвание As New TextBox() With {.Left = 100, .Top = 47, .Width = 320}

            Dim меткаПодсказка As New Label() With {.Text = "Название пустое — в меню будет видна сама команда.",
                .Left = 100, .Top = 76, .Width = 320, .Height = 20}

            Dim ок_button As New Button() With {.Text = "OK", .Left = 260, .Top = 108, .Width = 80, .Height = 28, .DialogResult = DialogResult.OK}
            Dim отмена_button As New Button() With {.Text = "Отмена", .Left = 350, .Top = 108, .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}

            диалог.Controls.AddRange(New Control() {меткаКоманда, полеКоманда, меткаНазвание, полеНазвание, меткаПодсказка, ок_button, отмена_button})
            диалог.AcceptButton = ок_button
            диалог.CancelButton = отмена_button

            ' Cancel, or OK with an empty or whitespace command, leaves the favorites untouched.
            If диалог.ShowDialog(Me) <> DialogResult.OK Then Return
            If полеКоманда.Text.Trim().Length = 0 Then Return

            ' The raw text of both boxes is passed on. A False result is reported as an entry that
            ' is already in favorites, and the menu is rebuilt in either case.
            Dim добавлено = ИзбранноеКоманд.ДобавитьВИзбранное(полеКоманда.Text, полеНазвание.Text)
            If Not добавлено Then
                Уведомления.Показать("Такая команда уже есть в избранном.", "Избранное", Уведомления.ВидУведомления.Сведение, 4000)
            Else
                Уведомления.Показать(полеКоманда.Text.Trim(), "Добавлено в избранное", Уведомления.ВидУведомления.Успех, 4000)
            End If
            ОтложитьПерестройкуМенюИзбранного()
        End Using
    End Sub

    ' Правка избранного в таблице с колонками "Название" и "Команда";
    ' изменения сохраняются только при нажатии "OK".
    Private Sub НастроитьИзбранное_Click(sender As Object, e As EventArgs)
        ' The favorites are read once, before the dialog opens, and edits are made only in the
        ' grid. Storage is written only on OK.
        Dim избранное = ИзбранноеКоманд.ПрочитатьИзбранное()

        Using диалог As New Form()
            ' Declared before use because the OK handler below needs the grid.
            Dim таблица As DataGridView
            диалог.Text = "Настроить избранное"
            диалог.FormBorderStyle = FormBorderStyle.Sizable
            диалог.MinimizeBox = False
            диалог.MaximizeBox = False
            диалог.ShowInTaskbar = False
            диалог.StartPosition = FormStartPosition.CenterParent
            диалог.ClientSize = New Size(560, 320)

            таблица = New DataGridView()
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

            ' MaxInputLength limits only what can be typed into a cell: 40 characters for a name,
            ' 80 for a command.
            Dim колоНазвание As New DataGridViewTextBoxColumn()
            колоНазвание.HeaderText = "Название"
            колоНазвание.Width = 180
            колоНазвание.MaxInputLength = 40
            таблица.Columns.Add(колоНазвание)

            Dim колоКоманда As New DataGridViewTextBoxColumn()
            колоКоманда.HeaderText = "Команда"
            колоКоманда.Width = 330
            колоКоманда.MaxInputLength = 80
            таблица.Columns.Add(колоКоманда)

            ' A null name is shown as an empty cell, so every row has two plain text values.
            For Each запись In избранное
                таблица.Rows.Add(If(запись.Название, ""), запись.Команда)
            Next

            ' The grid's own row deletion is the only way to remove an entry, hence the hint.
            Dim меткаПодсказка As New Label() With {.Text = "Строку удаляют клавишей Del по заголовку слева.",
                .Left = 12, .Top = 272, .Width = 320, .Height = 20, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
            Dim ок_button As New Button() With {.Text = "OK", .Left = 380, .Top = 278, .Width = 80, .Height = 28, .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            Dim отмена_button As New Button() With {.Text = "Отмена", .Left = 470, .Top = 278, .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

            диалог.Controls.AddRange(New Control() {таблица, меткаПодсказка, ок_button, отмена_button})
            диалог.AcceptButton = ок_button
            диалог.CancelButton = отмена_button

            ' With EditOnEnter a cell may still be in edit mode when OK is pressed. EndEdit
            ' commits its text to Value before the rows are read, otherwise the last typed value
            ' would be lost. Enter also passes through this Click because it is the AcceptButton.
            AddHandler ок_button.Click, Sub(о, а)
                                             таблица.EndEdit()
                                         End Sub

            ' Closing by any means other than OK discards all edits.
            If диалог.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim новоеИзбранное As New List(Of ИзбранноеКоманд.ЗаписьИзбранного)
            ' Builds a new list in grid order, so saving replaces the whole favorites list, row
            ' order included.
            For Each строка As DataGridViewRow In таблица.Rows
                ' The blank new row that AllowUserToAddRows adds at the bottom is skipped.
                If строка.IsNewRow Then Continue For
                Dim название = If(строка.Cells(0).Value Is Nothing, "", Convert.ToString(строка.Cells(0).Value).Trim())
                Dim команда = If(строка.Cells(1).Value Is Nothing, "", Convert.ToString(строка.Cells(1).Value).Trim())
                ' A row with an empty command is dropped even if it has a name, while an empty
                ' name is kept and later shown as the command.
                If команда.Length = 0 Then Continue For
                Dim запись As ИзбранноеКоманд.ЗаписьИзбранного
                запись.Название = название
                запись.Команда = команда
                новоеИзбранное.Add(запись)
            Next
            ИзбранноеКоманд.СохранитьИзбранное(новоеИзбранное)
            ОтложитьПерестройкуМенюИзбранного()
        End Using
    End Sub

    ' Поиск команд по главному меню, избранному и недавним
    Private Sub НайтиКоманду_Click(sender As Object, e As EventArgs)
        ОткрытьПоискКоманд()
    End Sub

    ''' <summary>
    ''' The search dialog gets the live main menu plus the current favorites and recent lists. Its
    ''' selection is either a real menu item or a command string.
    ''' </summary>
    Friend Sub ОткрытьПоискКоманд()
        Using диалог_поиска As New ПоискКоманд()
            диалог_поиска.ЗаполнитьИсточники(ГлавноеМеню, ИзбранноеКоманд.ПрочитатьИзбранное(), ИзбранноеКоманд.ПрочитатьНедавние())
            If диалог_поиска.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim элемент_команды = диалог_поиска.Выбранное
            If элемент_команды Is Nothing Then Return
            ' A menu item is clicked through its own handler, which bypasses ВыполнитьМакрос, so
            ' the choice is not added to the recent list.
            If элемент_команды.ПунктМеню IsNot Nothing Then
                ' живой пункт меню - воспользуемся его настоящим обработчиком
                элемент_команды.ПунктМеню.PerformClick()
                Return
            End If
            ' Text commands go through the same dispatcher as typed input and are recorded as
            ' recent.
            If элемент_команды.Команда IsNot Nothing AndAlso элемент_команды.Команда.Trim().Length > 0 Then
                ВыполнитьМакрос(элемент_команды.Команда)
            End If
        End Using
    End Sub

    ' Копировать ссылку на форму и открыть форму по ссылке

    Private Sub ПостроитьПунктыСсылок()
        ' The link items are appended to the end of the Документы drop-down, after a separator,
        ' and only when that menu exists.
        If ДокументыToolStripMenuItem Is Nothing Then Return
        ДокументыToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        _пунктКопироватьСсылку = New ToolStripMenuItem("Копировать ссылку на форму")
        ' These strings only label the items; of the two, ProcessCmdKey here handles only
        ' Ctrl+Shift+V.
        _пунктКопироватьСсылку.ShortcutKeyDisplayString = "Ctrl+Shift+C"
        AddHandler _пунктКопироватьСсылку.Click, AddressOf КопироватьСсылкуНаФорму_Click
        ДокументыToolStripMenuItem.DropDownItems.Add(_пунктКопироватьСсылку)
        _пунктОткрытьПоСсылке = New ToolStripMenuItem("Открыть по ссылке…")
        _пунктОткрытьПоСсылке.ShortcutKeyDisplayString = "Ctrl+Shift+V"
        AddHandler _пунктОткрытьПоСсылке.Click, AddressOf ОткрытьПоСсылке_Click
        ДокументыToolStripMenuItem.DropDownItems.Add(_пунктОткрытьПоСсылке)
    End Sub

    Private Sub КопироватьСсылкуНаФорму_Click(sender As Object, e As EventArgs)
        ' Only an active child of type ОтчФорма can copy its link; any other child, or none, makes
        ' this a no-op.
        Dim форма = TryCast(ActiveMdiChild, ОтчФорма)
        If форма Is Nothing Then
            Return
        End If
        форма.КопироватьСсылку()
    End Sub

    Private Sub ОткрытьПоСсылке_Click(sender As Object, e As EventArgs)
        ОткрытьФормуПоСсылке()
    End Sub

    ''' <summary>
    ''' The link text is run as an ordinary command, so it follows the same dispatch rules and lands
    ''' in the recent list.
    ''' </summary>
    Friend Sub ОткрытьФормуПоСсылке()
        Using диалог_ссылки As New ОткрытьПоСсылке()
            If диалог_ссылки.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim ссылка = диалог_ссылки.Ссылка
            If ссылка Is Nothing OrElse ссылка.Trim().Length = 0 Then Return
            ВыполнитьМакрос(ссылка)
        End Using
    End Sub

    Private Sub АргументыФильтры_Click(sender As Object, e As EventArgs)
        ПоказатьДиалогАргументовФильтров()
    End Sub

    ' Заголовок главного окна держим без хвоста " - [...]":
    ' перехватываем WM_SETTEXT в WndProc и дописываем очищенный текст напрямую.
    Private Const WM_SETTEXT As Integer = 12

    ''' <summary>
    ''' Strips one trailing " - [...]" at its last occurrence. "Main - [Отчёт]" gives "Main", and "A
    ''' - [x] - [y]" gives "A - [x]". A title starting with " - [" (index 0) is kept whole so the
    ''' result is never empty, and null or empty is returned as is.
    ''' </summary>
    Private Shared Function БезХвоста(заголовок As String) As String
        If String.IsNullOrEmpty(заголовок) Then Return заголовок
        If Not заголовок.EndsWith("]", StringComparison.Ordinal) Then Return заголовок
        Dim начало = заголовок.LastIndexOf(" - [", StringComparison.Ordinal)
        If начало <= 0 Then Return заголовок
        Return заголовок.Substring(0, начало)
    End Function

    Private Sub ПоказатьЧистыйЗаголовок()
        ' Nothing is stored yet, or there is no window handle to write to.
        If String.IsNullOrEmpty(_чистыйЗаголовок) OrElse Not IsHandleCreated Then Return
        ' GetWindowTextW fills at most Capacity characters, including the terminator. A longer
        ' title reads back cut short, compares unequal and is rewritten.
        Dim текуще As New StringBuilder(512)
        GetWindowTextW(Handle, текуще, текуще.Capacity)
        If Not String.Equals(текуще.ToString(), _чистыйЗаголовок, StringComparison.Ordinal) Then
            Dim ptr As IntPtr = IntPtr.Zero
            Try
                ptr = Marshal.StringToHGlobalUni(_чистыйЗаголовок)
                ' The message goes straight to DefWindowProcW instead of SendMessage, so the
                ' WndProc override below is not re-entered. Errors are swallowed, and the finally
                ' still frees the unmanaged copy.
                DefWindowProcW(Handle, WM_SETTEXT, IntPtr.Zero, ptr)
            Catch
            Finally
                If ptr <> IntPtr.Zero Then
                    Marshal.FreeHGlobal(ptr)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Subscribes to the active child's events only once. The set's Add returns False for a child
    ''' already present, which stops handlers from being attached twice.
    ''' </summary>
    Private Sub СледитьЗаЗаголовкомДочернего()
        Dim дочернее = ActiveMdiChild
        If дочернее Is Nothing OrElse дочернее.IsDisposed Then Return
        If Not _подписанныеДочерние.Add(дочернее) Then Return
        AddHandler дочернее.TextChanged, AddressOf cv
        AddHandler дочернее.Resize, AddressOf cx
        ' On close the child leaves the set so a disposed form is not kept, and the clean title is
        ' reapplied.
        AddHandler дочернее.FormClosed, Sub(о, а)
                                             _подписанныеДочерние.Remove(DirectCast(о, Form))
                                             ПоказатьЧистыйЗаголовок()
                                         End Sub
    End Sub

    ''' <summary>
    ''' Subscription comes before the title rewrite, so later changes in the newly active child are
    ''' also tracked.
    ''' </summary>
    Private Sub ПоправитьЗаголовокПослеАктивации()
        СледитьЗаЗаголовкомДочернего()
        ПоказатьЧистыйЗаголовок()
    End Sub

    ''' <summary>
    ''' Intercepts every WM_SETTEXT carrying text. The stripped version is stored as the clean
    ''' title, and when it differs, the base handler gets a pointer to an unmanaged copy of the
    ''' stripped string instead of the original text.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_SETTEXT AndAlso m.LParam <> IntPtr.Zero Then
            Dim новыйТекст As String = Nothing
            Try
                новыйТекст = Marshal.PtrToStringAuto(m.LParam)
            Catch
            End Try

            ' If the text cannot be read, the message passes through untouched and the stored
            ' title stays as it was.
            If новыйТекст IsNot Nothing Then
                Dim чистый = БезХвоста(новыйТекст)
                _чистыйЗаголовок = чистый
                If Not String.Equals(чистый, новыйТекст, StringComparison.Ordinal) Then
                    Dim ptr As IntPtr = IntPtr.Zero
                    Try
                        ptr = Marshal.StringToHGlobalUni(чистый)
                        m.LParam = ptr
                        ' The unmanaged copy must stay valid until the base handler returns, so it
                        ' is freed only in the finally after that call.
                        MyBase.WndProc(m)
                    Finally
                        If ptr <> IntPtr.Zero Then
                            Marshal.FreeHGlobal(ptr)
                        End If
                    End Try
                    ПоказатьЧистыйЗаголовок()
                    Return
                End If
                ' The text had no suffix and passes as is, but the stored title is still written
                ' back in case the window text differs.
                MyBase.WndProc(m)
                ПоказатьЧистыйЗаголовок()
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Fixed shortcuts are checked first, then Alt+F1…F9 macros. Returning True marks a key as
    ''' handled, so it goes no further.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        If keyData = Keys.F1 Then
            Dim задача_Отчет = TryCast(ActiveMdiChild, ОтчФорма)
            ' F1 goes to the active ОтчФорма when it has its own F1 key line. Otherwise the help
            ' window opens. In the first case keyData matches no later rule, so F1 reaches the
            ' base handler.
            If задача_Отчет Is Nothing OrElse Not задача_Отчет.ЕстьКлавишнаяСтрока("F1") Then
                ПомощьОкно.Показать(Me, "")
                Return True
            End If
        End If

        If keyData = (Keys.F3 Or Keys.Control) Then
            ОткрытьКалькулятор()
            Return True
        ElseIf keyData = (Keys.F7 Or Keys.Control) Then
            РедОткрытьToolStripMenuItem_Click(РедОткрытьToolStripMenuItem, EventArgs.Empty)
            Return True
        ElseIf keyData = (Keys.Q Or Keys.Control) Then
            ОткрытьПоискКоманд()
            Return True
        ElseIf keyData = (Keys.V Or Keys.Control Or Keys.Shift) Then
            ОткрытьФормуПоСсылке()
            Return True
        ElseIf keyData = (Keys.F5 Or Keys.Control Or Keys.Alt) Then
            ' Печать Ctrl+Alt+F5
            Печатать(True)
            Return True
        End If


        ' Zero means "not an Alt+F# key". Only Alt with F1 through F9 yields 1 to 9.
        Dim номерМакроса As Integer = 0
        Select Case keyData
            Case Keys.F1 Or Keys.Alt
                номерМакроса = 1
            Case Keys.F2 Or Keys.Alt
                номерМакроса = 2
            Case Keys.F3 Or Keys.Alt
                номерМакроса = 3
            Case Keys.F4 Or Keys.Alt
                номерМакроса = 4
            Case Keys.F5 Or Keys.Alt
                номерМакроса = 5
            Case Keys.F6 Or Keys.Alt
                номерМакроса = 6
            Case Keys.F7 Or Keys.Alt
                номерМакроса = 7
            Case Keys.F8 Or Keys.Alt
                номерМакроса = 8
            Case Keys.F9 Or Keys.Alt
                номерМакроса = 9
        End Select

        If номерМакроса = 0 Then
            ' Every other key gets the normal handling.
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' сначала проверяем назначенные макросы: они переопределяют стандартное назначение клавиш
        Dim макрос = _макросы.FirstOrDefault(Function(з) з.Номер = номерМакроса)

        ' A macro counts as assigned only when its command is non-blank, and an assigned one
        ' overrides the default action for that number. Alt+F1 has no default, so without a macro
        ' it falls to the base handler.
        If макрос.Команда IsNot Nothing AndAlso макрос.Команда.Trim().Length > 0 Then
            ВыполнитьМакрос(макрос.Команда)
            Return True
        End If

        ' макрос на Alt+F# не задан - стандартное назначение
        Select Case номерМакроса
            ' Defaults act directly instead of going through ВыполнитьМакрос, so none of them is
            ' recorded as recent.
            Case 2
                ОткрытьЖурналОпераций()
            ' Alt+F3 sends a fixed request text straight to the server.
            Case 3
                ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "")
            Case 4
                ' Alt+F4 opens a server-forms report as a new child window, using a query taken
                ' from ГлобДанные.
                Dim задача_Отчет As New ОтчФорма
                задача_Отчет.ЗапросДляОтчФормы = ГлобДанные.ДиррФ
                задача_Отчет.MdiParent = Me
                задача_Отчет.Text = "Формы на Сервере"
                задача_Отчет.Show()
            ' Alt+F5 and Alt+F8 reuse the menu items' own handlers through PerformClick.
            Case 5
                ПечатьToolStripMenuItem.PerformClick()
            Case 6
                ОткрытьДеревоВидов()
            Case 7
                ОткрытьФормыНаКлиенте()
            Case 8
                ЗаписьВФайлToolStripMenuItem.PerformClick()
            Case 9
                ОткрытьСписокЗапросов()
            ' Unreachable for 1 to 9 except Alt+F1, which is passed on to the base handler.
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        ' Any default action that ran counts as handled.
        Return True
    End Function

End Class
