' Extends the main MDI window with a print-options dialog, menu commands for the script editor,
' toolbar macro buttons and the «Избранное» menu. Print options are read from My.Settings into a
' dialog built in code, and they are written back only when the user confirms. Editor menu items
' act on whichever script editor is the active MDI child. Their enabled and checked states are
' refreshed each time the menu opens. Macro buttons and favourites both end in ВыполнитьМакрос,
' which records the command as recent, schedules a rebuild of the «Избранное» menu through the
' message queue and then sends the command to a form or to the server.
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' Макросы: пользовательские кнопки на панели инструментов, выполняющие
    ' команды списка запросов.

    ' Наибольший кегль шрифта печати.

    ' Диалог выбора режима печати: печать с параметрами или настройка печати.
    ' Параметры берутся из пользовательских настроек и сохраняются в них.
    ' Возвращает выбранный режим.
    Private Function ПоказатьДиалогПечати(режимНастройки As Boolean) As РежимПечати
        ' The dialog is built entirely in code. Using disposes it, together with every control
        ' added to it, on each return path of the method.
        Using dlg As New Form()
            dlg.Text = If(режимНастройки, "Настройка печати", "Печать с параметрами")
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(430, 330)

            Dim cmbPrinter As New ComboBox With {.Left = 90, .Top = 11, .Width = 328,
                .DropDownStyle = ComboBoxStyle.DropDownList}
            ' Index 0 is the entry for the Windows default printer, and installed printer names
            ' follow it. Selecting index 0 is therefore saved as an empty setting.
            cmbPrinter.Items.Add("(принтер Windows по умолчанию)")
            For Each name As String In PrinterSettings.InstalledPrinters
                cmbPrinter.Items.Add(name)
            Next
            ' A saved name that is empty or no longer installed gives IndexOf -1. Math.Max turns
            ' that into 0, so the default-printer entry is selected.
            Dim сохран As String = If(My.Settings.ПечатьПринтер, "").Trim()
            cmbPrinter.SelectedIndex = Math.Max(0, cmbPrinter.Items.IndexOf(сохран))

            ' The saved count is clamped to 1..99 before it is assigned, because NumericUpDown
            ' rejects a Value outside Minimum..Maximum. For example, a saved 0 shows as 1 and a
            ' saved 150 shows as 99.
            Dim numCopies As New NumericUpDown With {.Left = 90, .Top = 45, .Width = 60,
                .Minimum = 1, .Maximum = 99,
                .Value = Math.Max(1, Math.Min(99, My.Settings.ПечатьКопий))}

            Dim grp As New GroupBox With {.Text = "Ориентация и шрифт", .Left = 12, .Top = 78,
                .Width = 406, .Height = 100}
            Dim chkFit As New CheckBox With {.Text = "Подбирать по ширине формы", .Left = 12,
                .Top = 20, .AutoSize = True, .Checked = My.Settings.ПечатьАвтоПодбор}
            Dim rbPortrait As New RadioButton With {.Text = "Книжная", .Left = 28, .Top = 46,
                .AutoSize = True, .Checked = Not My.Settings.ПечатьАльбомная}
            Dim rbLandscape As New RadioButton With {.Text = "Альбомная", .Left = 130, .Top = 46,
                .AutoSize = True, .Checked = My.Settings.ПечатьАльбомная}

            ' The font name and size live in these locals rather than in a control. The font
            ' button changes them, the preview shows them, and they are written to settings on
            ' confirm. The size is clamped to 5..МаксКегльПечати.
            Dim _шрифт As String = ПроверенноеИмяШрифта(My.Settings.ПечатьШрифт)
            Dim _кегль As Integer = Math.Max(5, Math.Min(МаксКегльПечати, My.Settings.ПечатьРазмерШрифта))
            Dim lblFont As New Label With {.Text = "Шрифт:", .Left = 28, .Top = 72, .AutoSize = True}
            Dim _предпросмотрШрифта As New Label With {.Left = 90, .Top = 68, .Width = 216, .Height = 22,
                .BorderStyle = BorderStyle.Fixed3D, .TextAlign = ContentAlignment.MiddleLeft}
            Dim btnFont As New Button With {.Text = "Шрифт…", .Left = 314, .Top = 67,
                .Width = 80, .Height = 24}
            grp.Controls.AddRange(New Control() {chkFit, rbPortrait, rbLandscape, lblFont, _предпросмотрШрифта, btnFont})

            Dim шрифтПредпросмотра As Font = Nothing
            ' Creates the new font and assigns it to the label before disposing the previous one,
            ' so the label never holds a disposed font. The caption shows the requested size and
            ' then f.Size in points with at most one decimal.
            Dim обновитьШрифт As Action = Sub()
                                              Dim f As Font = СоздатьШрифт(_шрифт, _кегль)
                                              _предпросмотрШрифта.Font = f
                                              If шрифтПредпросмотра IsNot Nothing Then шрифтПредпросмотра.Dispose()
                                              шрифтПредпросмотра = f
                                              _предпросмотрШрифта.Text = _шрифт & ", " & _кегль & " (" & f.Size.ToString("0.#") & " пт)"
                                          End Sub
            обновитьШрифт()
            ' The last preview font belongs to this closure, so it is released when the label is
            ' disposed along with the dialog.
            AddHandler _предпросмотрШрифта.Disposed, Sub()
                                                         If шрифтПредпросмотра IsNot Nothing Then шрифтПредпросмотра.Dispose()
                                                     End Sub
            AddHandler btnFont.Click, Sub()
                                          Using fd As New FontDialog()
                                              fd.Font = СоздатьШрифт(_шрифт, _кегль)
                                              fd.ShowEffects = False
                                              ' MinSize and MaxSize keep the font dialog in the
                                              ' same range as the clamp below. The chosen size is
                                              ' then rounded to a whole number; Math.Round rounds
                                              ' ties to even, so 10.5 becomes 10.
                                              fd.MinSize = 5
                                              fd.MaxSize = МаксКегльПечати
                                              If fd.ShowDialog(Me) = DialogResult.OK Then
                                                  _шрифт = fd.Font.Name
                                                  _кегль = Math.Max(5, Math.Min(МаксКегльПечати, CInt(Math.Round(fd.Font.Size))))
                                                  обновитьШрифт()
                                              End If
                                          End Using
                                      End Sub

            ' While fit-to-width is checked, the orientation buttons are disabled, but their
            ' checked state is still saved on confirm.
            Dim обновитьОрион As Action = Sub()
                                              Dim авто As Boolean = chkFit.Checked
                                              rbPortrait.Enabled = Not авто
                                              rbLandscape.Enabled = Not авто
                                          End Sub
            AddHandler chkFit.CheckedChanged, Sub() обновитьОрион()
            обновитьОрион()

            Dim grpПоля As New GroupBox With {.Text = "Поля листа, мм", .Left = 12, .Top = 186, .Width = 406, .Height = 62}
            ' Adds a label and a margin field to grpПоля. The field takes values from 0 to 100 mm
            ' in steps of 0.5 with one decimal, and the initial value is clamped into that range
            ' so the assignment cannot fail.
            Dim СоздатьПоле = Function(подпись As String, лев As Integer, мм As Double) As NumericUpDown
                                  Dim lbl As New Label With {.Text = подпись, .Left = лев, .Top = 14, .AutoSize = True}
                                  Dim num As New NumericUpDown With {.Left = лев + 55, .Top = 11, .Width = 58,
                                      .DecimalPlaces = 1, .Increment = CDec(0.5), .Minimum = 0D, .Maximum = 100D,
                                      .Value = CDec(Math.Max(0D, Math.Min(100D, мм)))}
                                  grpПоля.Controls.Add(lbl)
                                  grpПоля.Controls.Add(num)
                                  Return num
                              End Function
            ' The settings store margins in hundredths of an inch, and the inline lambda converts
            ' them to millimetres rounded to one decimal. For example, 100 becomes 25.4 mm and 39
            ' becomes 9.906, shown as 9.9.
            Dim pLeft As NumericUpDown = СоздатьПоле.Invoke("Слева:", 12, (Function(сотых As Integer) Math.Round(сотых * 25.4 / 100.0, 1)).Invoke(My.Settings.ПечатьПолеЛево))
            Dim pTop As NumericUpDown = СоздатьПоле.Invoke("Сверху:", 112, (Function(сотых As Integer) Math.Round(сотых * 25.4 / 100.0, 1)).Invoke(My.Settings.ПечатьПолеВерх))
            Dim pRight As NumericUpDown = СоздатьПоле.Invoke("Справа:", 212, (Function(сотых As Integer) Math.Round(сотых * 25.4 / 100.0, 1)).Invoke(My.Settings.ПечатьПолеПраво))
            Dim pBottom As NumericUpDown = СоздатьПоле.Invoke("Снизу:", 312, (Function(сотых As Integer) Math.Round(сотых * 25.4 / 100.0, 1)).Invoke(My.Settings.ПечатьПолеНиз))

            Dim chkPreview As New CheckBox With {
                .Text = "Показывать предпросмотр при быстрой печати (Alt+F5)",
                .Left = 12, .Top = 256, .AutoSize = True, .Checked = My.Settings.ПечатьПредпросмотр}

            ' Each button's DialogResult closes the modal dialog by itself: OK for
            ' Печать/Сохранить, Yes for Просмотр and Cancel for Отмена.
            Dim btnPrint As New Button With {.Text = If(режимНастройки, "Сохранить", "Печать"),
                .DialogResult = DialogResult.OK, .Left = 172, .Top = 290, .Width = 80, .Height = 28}
            ' In settings mode the preview button is hidden, so only OK and Cancel can close the
            ' dialog with a result.
            Dim btnPreview As New Button With {.Text = "Просмотр", .DialogResult = DialogResult.Yes,
                .Left = 258, .Top = 290, .Width = 80, .Height = 28, .Visible = Not режимНастройки}
            Dim btnCancel As New Button With {.Text = "Отмена", .DialogResult = DialogResult.Cancel,
                .Left = 344, .Top = 290, .Width = 74, .Height = 28}

            dlg.Controls.AddRange(New Control() {
                New Label With {.Text = "Принтер:", .Left = 12, .Top = 15, .AutoSize = True},
                cmbPrinter,
                New Label With {.Text = "Комплектов:", .Left = 12, .Top = 47, .AutoSize = True},
                numCopies, grp, grpПоля, chkPreview, btnPrint, btnPreview, btnCancel})
            dlg.AcceptButton = btnPrint
            dlg.CancelButton = btnCancel
            Масштаб.ПрименитьКОкну(dlg)

            Dim res As DialogResult = dlg.ShowDialog(Me)
            ' Both OK and Yes save the settings, so opening the preview also stores the options.
            If res = DialogResult.OK OrElse res = DialogResult.Yes Then
                ' Index 0, or no selection at all, is stored as an empty string meaning the
                ' default printer.
                My.Settings.ПечатьПринтер = If(cmbPrinter.SelectedIndex <= 0, "", cmbPrinter.SelectedItem.ToString())
                My.Settings.ПечатьКопий = CInt(numCopies.Value)
                My.Settings.ПечатьАвтоПодбор = chkFit.Checked
                My.Settings.ПечатьАльбомная = rbLandscape.Checked
                My.Settings.ПечатьШрифт = _шрифт
                My.Settings.ПечатьРазмерШрифта = _кегль
                My.Settings.ПечатьПредпросмотр = chkPreview.Checked
                ' Converts millimetres back to hundredths of an inch, and CInt rounds to the
                ' nearest whole number. For example, 25.4 gives 100 and 9.9 gives 38.98, which
                ' rounds to 39, so these values survive the round trip.
                My.Settings.ПечатьПолеЛево = CInt(Convert.ToDouble(pLeft.Value) * 100.0 / 25.4)
                My.Settings.ПечатьПолеВерх = CInt(Convert.ToDouble(pTop.Value) * 100.0 / 25.4)
                My.Settings.ПечатьПолеПраво = CInt(Convert.ToDouble(pRight.Value) * 100.0 / 25.4)
                My.Settings.ПечатьПолеНиз = CInt(Convert.ToDouble(pBottom.Value) * 100.0 / 25.4)
                My.Settings.Save()
                ' In settings mode the options are only saved. Returning Отмена tells the caller
                ' not to print.
                If режимНастройки Then Return РежимПечати.Отмена
                Return If(res = DialogResult.Yes, РежимПечати.Просмотр, РежимПечати.Печатать)
            End If
            ' Cancel, or closing the window, leaves every setting unchanged.
            Return РежимПечати.Отмена
        End Using
    End Function

    ' Шрифт печати: имя и кегль в пунктах, обычное начертание (как у шрифта печати в Печатать).
    Private Shared Function СоздатьШрифт(имя As String, кегль As Integer) As Font
        ' GraphicsUnit.Point makes the size a typographic point size, independent of screen
        ' pixels.
        Return New Font(имя, кегль, FontStyle.Regular, GraphicsUnit.Point)
    End Function

    Private Sub РедакторСкриптовToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедакторСкриптовToolStripMenuItem.Click
        ОткрытьРедакторСкриптов()
    End Sub

    ' Открывает новое окно редактора скриптов.
    Public Sub ОткрытьРедакторСкриптов()
        ' Each call creates a separate MDI child, even when editors are already open.
        Dim редактор As New РедакторСкриптов
        редактор.MdiParent = Me
        редактор.Show()
    End Sub

    Private Sub ДокументыToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ДокументыToolStripMenuItem.DropDownOpening
        ' Excel export and the copy-link item are enabled only while the active child is a report
        ' form.
        Dim отчёт As Boolean = TypeOf ActiveMdiChild Is ОтчФорма
        ЭкспортExcelToolStripMenuItem.Enabled = отчёт
        ' The copy-link item can be Nothing, so its state is set only when it exists.
        If _пунктКопироватьСсылку IsNot Nothing Then _пунктКопироватьСсылку.Enabled = отчёт
    End Sub

    Private Sub ЭкспортExcelToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ЭкспортExcelToolStripMenuItem.Click
        ' TryCast gives Nothing when there is no active child or it is of another type, and then
        ' the click does nothing.
        Dim отчФормаАкт As ОтчФорма = TryCast(ActiveMdiChild, ОтчФорма)
        If отчФормаАкт IsNot Nothing Then отчФормаАкт.ЭкспортВExcel()
    End Sub

    ' Команды сохранения и режимы меню «Редактор» работают с активным окном
    ' редактора скриптов; перенос текста — с активным окном отчёта.
    Private Sub РедакторToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедакторToolStripMenuItem.DropDownOpening
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        Dim ед = ред IsNot Nothing
        РедСохранитьToolStripMenuItem.Enabled = ед
        РедСохранитьКакToolStripMenuItem.Enabled = ед
        РедКомпилироватьToolStripMenuItem.Enabled = ед
        РедВыполнитьToolStripMenuItem.Enabled = ед
        РедШаблоныToolStripMenuItem.Enabled = ед
        РедНайтиToolStripMenuItem.Enabled = ед
        РедСинтаксисToolStripMenuItem.Enabled = ед
        РедЛинииToolStripMenuItem.Enabled = ед
        РедНовыйToolStripMenuItem.Enabled = True
        РедОткрытьToolStripMenuItem.Enabled = True
        РедПереносToolStripMenuItem.Enabled = TypeOf ActiveMdiChild Is ОтчФорма
        ' The check marks are copied from the active editor every time the menu opens, and cleared
        ' when no editor is active, so they never show the state of an editor that was active
        ' earlier.
        If ед Then
            РедСинтаксисToolStripMenuItem.Checked = ред.ПодсветкаВключена
            РедЛинииToolStripMenuItem.Checked = ред.РежимЛиний
        Else
            РедСинтаксисToolStripMenuItem.Checked = False
            РедЛинииToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub РедНовыйToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедНовыйToolStripMenuItem.Click
        ОткрытьРедакторСкриптов()
    End Sub

    ' Диалог выбора файлов и открытие каждого из них в окне редактора,
    ' не затирая уже открытый текст.
    Private Sub РедОткрытьToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедОткрытьToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        ' The start folder comes from the active editor's path, or is empty when no editor is
        ' active. The same active editor is offered as the target for every chosen file, and
        ' ОткрытьФайлВРедакторе decides for each file whether that window can take it.
        Dim файлы = РедакторСкриптов.ВыбратьФайлы(Me, If(ред Is Nothing, "", ред.ПутьФайла))
        For Each файл In файлы
            ОткрытьФайлВРедакторе(файл, ред)
        Next
    End Sub

    ' Если файл уже открыт в одном из окон – активирует его (не открывая дубликат).
    ' Файл загружается лишь в пустое окно редактора — иначе открывается новое окно,
    ' чтобы текст пользователя не затирался.
    '
    ' пустоеОкно — окно-цель для загрузки (например, текущее при «Открыть»).
    Public Function ОткрытьФайлВРедакторе(ByVal путь As String, Optional ByVal пустоеОкно As РедакторСкриптов = Nothing) As РедакторСкриптов
        ' Paths are made absolute and compared without regard to case, so a relative name and its
        ' upper-case absolute form find the same window.
        Dim полныйПуть = Path.GetFullPath(путь)
        For Each дочернее In MdiChildren
            Dim ред As РедакторСкриптов = TryCast(дочернее, РедакторСкриптов)
            ' Editors that have no file path yet are skipped, because no file can match them.
            If ред IsNot Nothing AndAlso ред.ПутьФайла <> "" AndAlso
               String.Equals(Path.GetFullPath(ред.ПутьФайла), полныйПуть, StringComparison.OrdinalIgnoreCase) Then
                ' A minimized window is restored before it is activated, so that it actually
                ' becomes visible.
                If ред.WindowState = FormWindowState.Minimized Then ред.WindowState = FormWindowState.Normal
                ред.Activate()
                Return ред
            End If
        Next
        Dim цель As РедакторСкриптов = пустоеОкно
        ' A new window is opened unless the given target exists, is not disposed and is empty. A
        ' target that has already been closed is replaced the same way.
        If цель Is Nothing OrElse цель.IsDisposed OrElse Not цель.Пустой Then
            цель = New РедакторСкриптов
            цель.MdiParent = Me
            цель.Show()
        End If
        цель.ЗагрузитьФайл(полныйПуть)
        ' Returns the window that now holds the file: either the existing window found above or
        ' the one the file was just loaded into.
        Return цель
    End Function

    ' Переносит текст текущей формы отчёта в редактор скриптов.
    Private Sub РедПереносToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедПереносToolStripMenuItem.Click
        Dim отчФормаАкт As ОтчФорма = TryCast(ActiveMdiChild, ОтчФорма)
        If отчФормаАкт IsNot Nothing Then отчФормаАкт.ПеренестиВРедактор()
    End Sub

    Private Sub РедСохранитьToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедСохранитьToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.СохранитьФайл()
    End Sub

    Private Sub РедСохранитьКакToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедСохранитьКакToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.СохранитьКак()
    End Sub

    Private Sub РедКомпилироватьToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедКомпилироватьToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.КомпилироватьСкрипт()
    End Sub

    Private Sub РедВыполнитьToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедВыполнитьToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.ВыполнитьСкрипт()
    End Sub

    Private Sub РедШаблоныToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедШаблоныToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.ПоказатьШаблоны()
    End Sub

    Private Sub РедНайтиToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедНайтиToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.НайтиДиалог()
    End Sub

    Private Sub РедСинтаксисToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедСинтаксисToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.ПереключитьПодсветку()
            РедСинтаксисToolStripMenuItem.Checked = ред.ПодсветкаВключена
        End If
    End Sub

    Private Sub РедЛинииToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles РедЛинииToolStripMenuItem.Click
        Dim ред As РедакторСкриптов = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.ПереключитьРежимЛиний()
            РедЛинииToolStripMenuItem.Checked = ред.РежимЛиний
        End If
    End Sub

    Private Sub ОпределенияКлавиш_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ПоказатьДиалогОпределенийКлавиш()
    End Sub

    ' Перестраивает список макросов из настройки ОпределенияКлавиш: отбирает строки
    ' текущего пользователя и пересоздаёт на панели инструментов кнопки макросов,
    ' у которых задана команда.
    Public Sub ПерестроитьМакросы()
        ' The macro list is rebuilt from scratch on every call.
        _макросы.Clear()
        Dim tabLogin = If(ГлобДанные.Логин, "")
        ' The setting holds one macro per LF-separated line, with tab-separated fields for login,
        ' number, caption and command. For example, "user\t1\tОстатки\tJ 15" gives Альт 1, the
        ' caption Остатки and the command J 15 for login user.
        For Each строка In (If(My.Settings.ОпределенияКлавиш, "")).Split(New Char() {Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim поля = строка.Split(New Char() {Chr(9)})
            ' Lines with fewer than four fields, or with a different login, are skipped, and any
            ' fields after the fourth are ignored. The login comparison ignores case, and an empty
            ' login matches lines whose first field is empty.
            If поля.Length >= 4 AndAlso String.Compare(поля(0), tabLogin, StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim запись As ЗаписьМакроса
                Dim n As Integer = 0
                ' If the number field is not numeric, TryParse fails and Альт stays 0.
                Integer.TryParse(поля(1), n)
                запись.Альт = n
                запись.Название = поля(2)
                запись.Команда = поля(3)
                _макросы.Add(запись)
            End If
        Next
        ' Удаляем старые кнопки макросов с панели.
        For Each элемент As ToolStripItem In _кнопкиМакросов
            ПанельИнструментов.Items.Remove(элемент)
            элемент.Dispose()
        Next
        ' The separator is tracked alongside the buttons, so the next rebuild removes it too.
        _кнопкиМакросов.Clear()
        ' Разделитель и кнопки макросов с командой добавляются, только если такие макросы есть.
        If _макросы.Any(Function(м) м.Команда.Trim().Length > 0) Then
            Dim разделитель As New ToolStripSeparator()
            ПанельИнструментов.Items.Add(разделитель)
            _кнопкиМакросов.Add(разделитель)
            For Each макрос In _макросы
                If макрос.Команда.Trim().Length = 0 Then Continue For
                ' The button caption falls back to the command when the name is blank.
                Dim подпись = If(макрос.Название.Trim().Length > 0, макрос.Название.Trim(), макрос.Команда.Trim())
                Dim команда = макрос.Команда.Trim()
                Dim кнопка As New КнопкаМакроса()
                кнопка.Text = подпись
                кнопка.DisplayStyle = ToolStripItemDisplayStyle.Text
                кнопка.Margin = New Padding(3, 1, 3, 2)
                кнопка.Padding = New Padding(4, 0, 4, 0)
                кнопка.ToolTipText = команда
                кнопка.Tag = команда
                ' The handler reads the command from the sender's Tag rather than from the loop
                ' variable, so each button runs its own command.
                AddHandler кнопка.Click, Sub(s, ev) ВыполнитьМакрос(DirectCast(DirectCast(s, ToolStripButton).Tag, String))
                ПанельИнструментов.Items.Add(кнопка)
                _кнопкиМакросов.Add(кнопка)
            Next
        End If
    End Sub

    ' Выполняет команду: запоминает её в недавних и открывает нужную форму
    ' или отправляет запрос серверу.
    Friend Sub ВыполнитьМакрос(ByVal команда As String)
        команда = команда.Trim()
        ' A blank command is ignored entirely and is not recorded as recent.
        If команда.Length <> 0 Then
            ИзбранноеКоманд.ЗапомнитьНедавнюю(команда)
            ОтложитьПерестройкуМенюИзбранного()
            Dim первая As String = Char.ToUpperInvariant(команда(0)).ToString()
            ' The checks run in this order: exactly LW, then exactly FCL (ignoring case), then "T"
            ' alone or "T" followed by a space, then anything starting with J, and finally a
            ' server request. For example, "t 5" opens the tree, "TAB" goes to the server and "j
            ' x" opens a journal for "j x".
            If команда.Equals("LW", StringComparison.OrdinalIgnoreCase) Then
                ОткрытьСписокЗапросов()
                Return
            End If
            If команда.Equals("FCL", StringComparison.OrdinalIgnoreCase) Then
                ОткрытьФормыНаКлиенте()
                Return
            End If
            If первая = "T" Then
                If команда.Length = 1 OrElse команда(1) = " "c Then
                    ОткрытьДеревоВидов()
                    Return
                End If
            End If
            If первая = "J" Then
                ОткрытьЖурналПоЗапросу(команда)
                Return
            End If
            My.Forms.ЗапросыКСерверуФорма.ЗапросОтвет(команда, "", False)
        End If
    End Sub

    ' Открывает журнал операций по заданному запросу.
    Public Sub ОткрытьЖурналПоЗапросу(ByVal запрос As String)
        ' Each call opens a separate journal window.
        Dim журнал As New ЖурОпераций
        журнал.ЗапросДляЖурОпер = запрос
        журнал.MdiParent = Me
        журнал.Text = "Журнал операций"
        журнал.Show()
    End Sub

    ' Меню «Избранное» и пункт копирования ссылки.

    ' Строит меню «Избранное»: избранное (команды, закреплённые пользователем)
    ' и недавние (последние выполненные команды списка запросов).
    Private Sub ПостроитьМенюИзбранного()
        ' Creates the top-level item, and ПерестроитьМенюИзбранного then fills its dropdown.
        _менюИзбранное = New ToolStripMenuItem("Избранное")
        ' Меню «Избранное» размещается после «Документы».
        Dim позДок = ГлавноеМеню.Items.IndexOf(ДокументыToolStripMenuItem) + 1
        ' If «Документы» is not in the main menu, IndexOf returns -1 and the +1 makes it 0. That
        ' case is caught here, and the menu is added at the end instead.
        If позДок <= 0 OrElse позДок > ГлавноеМеню.Items.Count Then
            позДок = ГлавноеМеню.Items.Count
        End If
        ГлавноеМеню.Items.Insert(позДок, _менюИзбранное)
        ПерестроитьМенюИзбранного()
    End Sub

    ' Перестроение меню «Избранное»: закреплённые команды, история последних команд
    ' основного списка запросов и пункты добавления/настройки.
    Friend Sub ПерестроитьМенюИзбранного()
        ' Calls made before the menu exists do nothing.
        If _менюИзбранное Is Nothing Then Return
        ' The whole dropdown is cleared and refilled on every call, so favourites and recent
        ' commands are always re-read from ИзбранноеКоманд.
        _менюИзбранное.DropDownItems.Clear()
        ' Команды, закреплённые в избранное.
        Dim избранное = ИзбранноеКоманд.ПрочитатьИзбранное()
        If избранное.Count = 0 Then
            Dim пустоИзб = New ToolStripMenuItem("(избранное пусто)")
            пустоИзб.Enabled = False
            _менюИзбранное.DropDownItems.Add(пустоИзб)
        Else
            For Each зап In избранное
                Dim команда = зап.Команда.Trim()
                ' The caption falls back to the command when the name is Nothing or blank.
                Dim подпись = If(зап.Название IsNot Nothing AndAlso зап.Название.Trim().Length > 0,
                                 зап.Название.Trim(), команда)
                Dim пункт = New ToolStripMenuItem(подпись)
                пункт.ToolTipText = команда
                пункт.Tag = команда
                ' All command items share one handler, and each carries its command in Tag.
                AddHandler пункт.Click, AddressOf ПунктКоманды_Click
                _менюИзбранное.DropDownItems.Add(пункт)
            Next
        End If
        _менюИзбранное.DropDownItems.Add(New ToolStripSeparator())
        ' Недавние команды основного списка запросов (история выполнения).
        Dim меню = New ToolStripMenuItem("Недавние (Список Запросов)")
        Dim недавние = ИзбранноеКоманд.ПрочитатьНедавние()
        ' The «Очистить список» item appears only when there are recent commands.
        If недавние.Count = 0 Then
            Dim пуст = New ToolStripMenuItem("(пока пусто)")
            пуст.Enabled = False
            меню.DropDownItems.Add(пуст)
        Else
            For Each команда In недавние
                Dim пункт = New ToolStripMenuItem(команда)
                пункт.Tag = команда
                AddHandler пункт.Click, AddressOf ПунктКоманды_Click
                меню.DropDownItems.Add(пункт)
            Next
            меню.DropDownItems.Add(New ToolStripSeparator())
            Dim очистить = New ToolStripMenuItem("Очистить список")
            AddHandler очистить.Click, AddressOf ОчиститьНедавние_Click
            меню.DropDownItems.Add(очистить)
        End If
        _менюИзбранное.DropDownItems.Add(меню)
        _менюИзбранное.DropDownItems.Add(New ToolStripSeparator())
        ' Добавление последней выполненной команды в избранное.
        Dim добавить = New ToolStripMenuItem("Добавить в избранное…")
        AddHandler добавить.Click, AddressOf ДобавитьВИзбранное_Click
        _менюИзбранное.DropDownItems.Add(добавить)
        ' Настройка избранного.
        Dim настроить = New ToolStripMenuItem("Настроить избранное…")
        AddHandler настроить.Click, AddressOf НастроитьИзбранное_Click
        _менюИзбранное.DropDownItems.Add(настроить)
        ' Поиск команды.
        Dim найти = New ToolStripMenuItem("Найти команду…")
        найти.ShortcutKeyDisplayString = "Ctrl+Q"
        найти.ShowShortcutKeys = True
        AddHandler найти.Click, AddressOf НайтиКоманду_Click
        _менюИзбранное.DropDownItems.Add(найти)
    End Sub

    ' Выполнение команды из меню «Избранное» / «Недавние»: пункт хранит
    ' строку команды в Tag.
    Private Sub ПунктКоманды_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' TryCast and the Tag check make clicks from any other sender do nothing.
        Dim пункт = TryCast(sender, ToolStripMenuItem)
        If пункт IsNot Nothing AndAlso пункт.Tag IsNot Nothing Then
            ВыполнитьМакрос(Convert.ToString(пункт.Tag))
        End If
    End Sub

    ' Перестроение меню откладывается в очередь сообщений формы.
    Friend Sub ОтложитьПерестройкуМенюИзбранного()
        ' BeginInvoke needs a window handle. Before the handle exists, or after disposal, the
        ' request is silently dropped and the menu keeps its old items. Deferring the rebuild lets
        ' a click from an item of this menu finish before the items are cleared.
        If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            Me.BeginInvoke(New MethodInvoker(AddressOf ПерестроитьМенюИзбранного))
        End If
    End Sub

    ' Очистка списка недавних команд.
    Private Sub ОчиститьНедавние_Click(ByVal sender As Object, ByVal e As EventArgs)
        ИзбранноеКоманд.ОчиститьНедавние()
        ОтложитьПерестройкуМенюИзбранного()
    End Sub

    ' Добавление последней выполненной команды в избранное: название можно ввести
    ' или оставить пустым — тогда в меню «Избранное» будет видна сама команда.
    Private Sub ДобавитьВИзбранное_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim недавние = ИзбранноеКоманд.ПрочитатьНедавние()
        ' The command box is prefilled with the first entry of the recent list, or left empty when
        ' the list is empty. The user can edit it.
        Dim команда As String = If(недавние.Count > 0, недавние(0), "")
        Using формаДобавить As New Form()
            формаДобавить.Text = "Добавить в избранное"
            формаДобавить.FormBorderStyle = FormBorderStyle.FixedDialog
            формаДобавить.MinimizeBox = False
            формаДобавить.MaximizeBox = False
            формаДобавить.ShowInTaskbar = False
            формаДобавить.StartPosition = FormStartPosition.CenterParent
            формаДобавить.ClientSize = New Size(440, 150)
            Dim lblCmd = New Label() With {.Text = "Команда:", .Left = 12, .Top = 15, .Width = 80, .Height = 20}
            Dim tbCmd = New TextBox() With {.Left = 100, .Top = 12, .Width = 320, .Text = команда}
            Dim lblName = New Label() With {.Text = "Название:", .Left = 12, .Top = 50, .Width = 80, .Height = 20}
            Dim tbName = New TextBox() With {.Left = 100, .Top = 47, .Width = 320}
            Dim lblHint = New Label() With {.Text = "Название пустое — в меню будет видна сама команда.",
                                            .Left = 100, .Top = 76, .Width = 320, .Height = 20}
            Dim btnOk = New Button() With {.Text = "OK", .Left = 260, .Top = 108, .Width = 80,
                                           .Height = 28, .DialogResult = DialogResult.OK}
            Dim btnCancel = New Button() With {.Text = "Отмена", .Left = 350, .Top = 108,
                                               .Width = 80, .Height = 28,
                                               .DialogResult = DialogResult.Cancel}
            формаДобавить.Controls.AddRange(New Control() {lblCmd, tbCmd, lblName, tbName,
                                                           lblHint, btnOk, btnCancel})
            формаДобавить.AcceptButton = btnOk
            формаДобавить.CancelButton = btnCancel
            Масштаб.ПрименитьКОкну(формаДобавить)
            ' Returning inside Using still disposes the form.
            If формаДобавить.ShowDialog(Me) <> DialogResult.OK Then Return
            ' A blank command is never added.
            If tbCmd.Text.Trim().Length = 0 Then Return
            ' A False result means the command is already in favourites, and the user is told so.
            ' The menu rebuild is scheduled in both cases.
            If Not ИзбранноеКоманд.ДобавитьВИзбранное(tbCmd.Text, tbName.Text) Then
                Уведомления.Показать("Такая команда уже есть в избранном.", "Избранное",
                                     Уведомления.ВидУведомления.Сведение, 4000)
            Else
                Уведомления.Показать(tbCmd.Text.Trim(), "Добавлено в избранное",
                                     Уведомления.ВидУведомления.Успех, 4000)
            End If
            ОтложитьПерестройкуМенюИзбранного()
        End Using
    End Sub

End Class
