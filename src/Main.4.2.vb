' Prints the text lines of the active MDI window and manages print settings, routes Documents and
' script-editor menu commands to the active child window, and rebuilds the toolbar's macro
' buttons. Печатать gets the lines, picks a mode (print, preview or cancel; the mode can come from
' the ПоказатьДиалогПечати dialog), builds a PrintDocument, applies printer and margins, and
' chooses orientation and font size. It then attaches the BeginPrint and PrintPage handlers.
' ПодобратьОриентациюИКегль must run before printing because it sets the font fields that
' Печать_СтраницаДокумента reads. The page handler consumes _строкиПечати from _индексПечати
' onward and splits lines at form feeds, and Печатать clears both line lists when the run ends.
' Dialog choices are stored in My.Settings, with margins in hundredths of an inch.
Imports System.IO
Imports PRIBEREX.МодульФормы

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' Текущий список определений комбинаций и макросных кнопок

    ' текст печатаемого файла

    ' определяется, нужно ли выводить данные в альбомную ориентацию
    ' шрифт печати

    Private Const WM_SETTEXT As Integer = 12

    ' Обработчик печати страницы
    Private Sub Печать_СтраницаДокумента(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' The font is rebuilt on every page from _печатьИмяШрифта and _печатьРазмерШрифта, which
        ' ПодобратьОриентациюИКегль set before printing, and it is disposed when the page ends.
        Using font As New Drawing.Font(_печатьИмяШрифта, _печатьРазмерШрифта, FontStyle.Regular, GraphicsUnit.Point)
            ' Height of one line on this page's Graphics; yPos advances by this step after every
            ' line, including empty ones.
            Dim lineHeight As Single = font.GetHeight(e.Graphics)

            ' ширина символа для подсчёта количества символов в строке
            Dim formato = StringFormat.GenericTypographic
            ' Measuring 80 X's with GenericTypographic and dividing by 80 avoids the extra padding
            ' that MeasureString adds around a single string. For example, if 80 X's measure 560
            ' units, charWidth is 7; the count below is exact only for a fixed-pitch font.
            Dim charWidth As Single = e.Graphics.MeasureString(New String("X"c, 80), font, Integer.MaxValue, formato).Width / 80.0F
            ' For example, a margin width of 650 and a charWidth of 7 give floor(92.86) = 92
            ' characters; longer lines are cut, not wrapped.
            Dim lineCharCount As Integer = CInt(Math.Floor(e.MarginBounds.Width / charWidth))
            ' Keeps at least one character per line when the margins are narrower than a single
            ' character.
            If lineCharCount < 1 Then lineCharCount = 1

            ' Printing starts at the top margin and stops before any line whose full height would
            ' cross the bottom margin.
            Dim yPos As Single = e.MarginBounds.Top
            Dim maxY As Single = e.MarginBounds.Bottom

            ' выводим строки на 1 страницу
            While _индексПечати < _строкиПечати.Count AndAlso yPos + lineHeight <= maxY
                ' The handler never resets _строкиПечати or _индексПечати, so both must be
                ' prepared before the first page is requested.
                Dim line As String = _строкиПечати(_индексПечати)
                ' The index is advanced before any Insert, so a remainder inserted at
                ' _индексПечати becomes the very next line read, at the top of the next page.
                _индексПечати += 1
                ' Only the first form feed (ChrW(12)) in the line is handled here; any later ones
                ' stay inside the remainder and are handled when that remainder is read as its own
                ' line.
                Dim ffIndex As Integer = line.IndexOf(ChrW(12))
                ' A leading form feed ends the page without drawing anything; for example, a line
                ' made of a form feed followed by "Total" puts "Total" first on the next page.
                If ffIndex = 0 Then
                    ' перевод страницы в начале строки
                    ' путь в строкиПечати следующей строки оставляем как есть
                    ' чтобы начать вывод после перевод строки
                    Dim restline As String = line.Substring(1)
                    ' A line that holds only a form feed inserts nothing, so the next page starts
                    ' with the following stored line.
                    If restline.Length > 0 Then
                        ' The remainder is added to the list itself, which grows by one; the Count
                        ' check below sees it.
                        _строкиПечати.Insert(_индексПечати, restline)
                    End If
                    ' HasMorePages is set only if entries remain, so a form feed on the last line
                    ' does not produce a blank trailing page.
                    e.HasMorePages = _индексПечати < _строкиПечати.Count
                    ' Returning here ends the page even if vertical room is left.
                    Return
                ElseIf ffIndex > 0 Then
                    ' перевод страницы в середине строки

                    ' строка до перевода страницы
                    Dim lineBeforeFF As String = line.Substring(0, ffIndex)
                    ' строка после перевода страницы
                    Dim lineAfterFF As String = line.Substring(ffIndex + 1)
                    ' The part before the form feed is truncated to the line width, as ordinary
                    ' lines are.
                    If lineBeforeFF.Length > lineCharCount Then
                        lineBeforeFF = lineBeforeFF.Substring(0, lineCharCount)
                    End If
                    ' выводим часть перед FF на страницу
                    If lineBeforeFF.Length > 0 Then
                        ' Drawn at the left margin at the current yPos, with the same typographic
                        ' format used for measuring.
                        e.Graphics.DrawString(lineBeforeFF, font, Brushes.Black, e.MarginBounds.Left, yPos, formato)
                    End If
                    ' For example, with "abc", then a form feed, then "def", "abc" prints here and
                    ' "def" is printed first on the next page.
                    If lineAfterFF.Length > 0 Then
                        ' вкладываем строку после перевода страницы на текущей позции в строкиПечати
                        _строкиПечати.Insert(_индексПечати, lineAfterFF)
                    End If
                    ' заканчиваем вывод текущей страницы
                    e.HasMorePages = _индексПечати < _строкиПечати.Count
                    ' The page is finished right after the text before the form feed.
                    Return
                Else
                    ' обыкновенная строка
                    If line.Length > lineCharCount Then
                        ' Characters beyond lineCharCount are dropped.
                        line = line.Substring(0, lineCharCount)
                    End If
                    ' Empty lines are not drawn but still take up one line height through the yPos
                    ' step below.
                    If line.Length > 0 Then
                        ' обыкновенная строка выводится на страницу
                        e.Graphics.DrawString(line, font, Brushes.Black, e.MarginBounds.Left, yPos, formato)
                    End If
                End If
                ' For example, with a top of 100, a bottom of 1000 and a lineHeight of 15, the
                ' loop condition allows 60 lines per page.
                yPos += lineHeight
            End While ' yPos + lineHeight <= maxY

            ' проверяем, надо ли выводить страницу на следующей страницы
            e.HasMorePages = _индексПечати < _строкиПечати.Count
        End Using
    End Sub

    ''' <summary>
    ''' Quick print: no dialog, with the preview decided by the ПечатьПредпросмотр setting.
    ''' </summary>
    Private Sub ПечатьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ПечатьToolStripMenuItem.Click
        Печатать(False)
    End Sub

    ''' <summary>
    ''' Print with parameters: always opens the settings dialog first.
    ''' </summary>
    Private Sub ПечатьСПараметрами_Click(sender As Object, e As EventArgs)
        Печатать(True)
    End Sub

    ' Вывод содержимого активного окна на печать
    ' показатьДиалог — открывать ли диалог настроек печати (иначе «быстрая печать»)
    Private Sub Печатать(показатьДиалог As Boolean)
        ' A Nothing or empty result shows a notice and nothing is printed.
        Dim строки = СтрокиАктивногоОкна()
        If строки Is Nothing OrElse строки.Count = 0 Then
            Уведомления.Показать("В активном окне нет строк.", "Печать", Уведомления.ВидУведомления.Внимание, 4000)
            ' Leaves before any print state is touched, so the Finally below does not run here.
            Return
        End If

        ' куда отправляем документ: шлём на принтер, открываем предварительный просмотр или отменяем
        Dim режим = РежимПечати.Печатать
        ' With the dialog, the mode comes from the button pressed; otherwise the
        ' ПечатьПредпросмотр setting turns quick print into preview.
        If показатьДиалог Then
            режим = ПоказатьДиалогПечати(False)
        ElseIf My.Settings.ПечатьПредпросмотр Then
            ' быстрая печать с показом предпросмотра (настройка предпросмотра не трогается)
            режим = РежимПечати.Просмотр
        End If
        ' Cancel in the dialog stops here; settings saved by the dialog's OK or Preview paths stay
        ' saved.
        If режим = РежимПечати.Отмена Then Return

        ' Any exception while setting up, measuring or printing is shown in a message box; the
        ' Finally clears the print state whether or not an error occurs.
        Try
            ' печать подготовленного текста с параметрами принтера по настройкам
            _строкиПечатиИсточник = строки
            ' The order matters: printer settings are applied first so the PaperSize read by
            ' ПодобратьОриентациюИКегль belongs to the chosen printer, and the font fields it sets
            ' are read by the page handler.
            Using pd As New Printing.PrintDocument
                ПрименитьНастройкиКДокументу(pd)
                ПодобратьОриентациюИКегль(pd, строки)
                ' The handlers are attached only for this run and are removed in the inner Finally
                ' even if printing or the preview throws.
                AddHandler pd.BeginPrint, AddressOf Печать_НачалоДокумента
                AddHandler pd.PrintPage, AddressOf Печать_СтраницаДокумента
                Try
                    ' In preview mode the preview window renders the pages, and
                    ' ПоказатьПредпросмотр may then print the same document again; each Print run
                    ' raises BeginPrint before its pages.
                    If режим = РежимПечати.Просмотр Then
                        ПоказатьПредпросмотр(pd)
                    Else
                        ' Print raises BeginPrint, then PrintPage once for each page until
                        ' HasMorePages is False.
                        pd.Print()
                        СообщитьОбОтправке(pd)
                    End If
                Finally
                    RemoveHandler pd.BeginPrint, AddressOf Печать_НачалоДокумента
                    RemoveHandler pd.PrintPage, AddressOf Печать_СтраницаДокумента
                End Try
            End Using
        Catch ex As Exception
            ' The exception text is shown to the user; the error is not rethrown.
            MessageBox.Show("Ошибка печати:" & Environment.NewLine & ex.Message,
                            "Печать", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Both line lists are dropped after every run, so a later run starts without leftover
            ' lines.
            _строкиПечатиИсточник = Nothing
            _строкиПечати = Nothing
        End Try
    End Sub

    ' Переносит выбранный принтер и параметры листа из настроек в настройки документа
    Private Sub ПрименитьНастройкиКДокументу(документ As Printing.PrintDocument)
        ' A Nothing setting becomes an empty string; an empty or blank name keeps the system's
        ' default printer.
        Dim принтер = If(My.Settings.ПечатьПринтер, "").Trim()
        If принтер.Length > 0 Then
            документ.PrinterSettings.PrinterName = принтер
            ' IsValid is False when no installed printer has that name; a fresh PrinterSettings
            ' object means the default printer, and the user is notified.
            If Not документ.PrinterSettings.IsValid Then
                ' сохранённый принтер недоступен — печатаем на принтере по умолчанию
                документ.PrinterSettings = New Printing.PrinterSettings()
                Уведомления.Показать("Принтер «" & принтер & "» недоступен — печать на принтере по умолчанию.",
                                     "Печать", Уведомления.ВидУведомления.Внимание, 4000)
            End If
        End If
        документ.PrinterSettings.Copies = CShort(Math.Max(1, Math.Min(99, My.Settings.ПечатьКопий)))
        документ.PrinterSettings.Collate = True
        документ.DefaultPageSettings.Margins.Left = My.Settings.ПечатьПолеЛево
        документ.DefaultPageSettings.Margins.Right = My.Settings.ПечатьПолеПраво
        документ.DefaultPageSettings.Margins.Top = My.Settings.ПечатьПолеВерх
        документ.DefaultPageSettings.Margins.Bottom = My.Settings.ПечатьПолеНиз
    End Sub

    ' Если задано автоподбирать ориентацию по ширине формы — принимает решение по самому
    ' длинной строке: по ширине листа выбирается альбомная или книжная ориентация, а при
    ' необходимости уменьшается размер шрифта, чтобы строка поместилась на листе
    Private Sub ПодобратьОриентациюИКегль(документ As Printing.PrintDocument, строки As List(Of String))
        ' значения по умолчанию — взятые из настроек
        _печатьАльбомная = My.Settings.ПечатьАльбомная
        ' The size is clamped to the range 5..МаксКегльПечати; for example, a stored 3 becomes 5.
        _печатьРазмерШрифта = Math.Max(5, Math.Min(МаксКегльПечати, My.Settings.ПечатьРазмерШрифта))
        ' An unknown or blank font name falls back to ШрифтПечатиПоУмолчанию.
        _печатьИмяШрифта = ПроверенноеИмяШрифта(My.Settings.ПечатьШрифт)
        ' Without auto-fit, the orientation and font size stay as taken from the settings.
        If My.Settings.ПечатьАвтоПодбор Then
            ' Length in characters of the longest form-feed segment, ignoring trailing spaces.
            Dim maxДлина As Integer = НаибольшаяДлинаСтроки(строки)
            ' If every line is empty, the orientation from the settings is kept.
            If maxДлина > 0 Then
                ' PaperSize gives portrait width and height in hundredths of an inch; in landscape
                ' the height becomes the printable width.
                Dim page = документ.DefaultPageSettings.PaperSize
                ' Only the left and right margins are subtracted, for both directions. For
                ' example, 827×1169 paper with 100+100 margins gives 627 for portrait and 969 for
                ' landscape.
                Dim запасы As Integer = My.Settings.ПечатьПолеЛево + My.Settings.ПечатьПолеПраво
                Dim ширинаСтраницы As Integer = page.Width - запасы
                Dim высотаСтраницы As Integer = page.Height - запасы

                ' Portrait is tried first with the unchanged font size; landscape is chosen only
                ' if portrait is too narrow.
                If ЗнаковВСтроке(ширинаСтраницы, _печатьИмяШрифта, _печатьРазмерШрифта) >= maxДлина Then
                    ' строка помещается на книжном листе
                    _печатьАльбомная = False
                ElseIf ЗнаковВСтроке(высотаСтраницы, _печатьИмяШрифта, _печатьРазмерШрифта) >= maxДлина Then
                    ' строка помещается на альбомном листе
                    _печатьАльбомная = True
                Else
                    ' строка шире и альбомного листа — альбомная ориентация, по возможности шрифт поменьше
                    _печатьАльбомная = True
                    ' Shrinks the font one point at a time until the longest line fits across the
                    ' landscape sheet or the size reaches 5; lines still too long at size 5 are
                    ' cut by the page handler.
                    While _печатьРазмерШрифта > 5 AndAlso ЗнаковВСтроке(высотаСтраницы, _печатьИмяШрифта, _печатьРазмерШрифта) < maxДлина
                        _печатьРазмерШрифта -= 1
                    End While
                End If
            End If
        End If

        документ.DefaultPageSettings.Landscape = _печатьАльбомная
    End Sub

    ' Длина самой длинной строки (в символах); перевод страницы внутри строки не учитывается
    Private Shared Function НаибольшаяДлинаСтроки(строки As List(Of String)) As Integer
        ' Returns 0 for an empty list or for lines that hold only spaces and form feeds.
        Dim maxДлина As Integer = 0
        For Each строка In строки
            ' Nothing entries are skipped instead of failing.
            If строка Is Nothing Then Continue For
            ' Each form-feed segment is printed as its own line, so each is measured separately;
            ' for example, "ab  ", a form feed and "xyz" give lengths 2 and 3, and the result is
            ' 3.
            For Each часть As String In строка.Split(ChrW(12))
                Dim длина = часть.TrimEnd().Length
                If длина > maxДлина Then maxДлина = длина
            Next
        Next
        Return maxДлина
    End Function

    ' Проверяем существует ли шрифт в системе, иначе — шрифт по умолчанию
    Private Shared Function ПроверенноеИмяШрифта(имя As String) As String
        ' Nothing or a blank name yields the default name right away.
        Dim name = If(имя, "").Trim()
        If name.Length = 0 Then Return ШрифтПечатиПоУмолчанию
        ' GDI+ does not fail on an unknown family; it substitutes another font, so comparing the
        ' resulting Name tells whether the requested font exists.
        Try
            Using f As New Font(name, 9)
                ' Case-insensitive so that a stored name typed in different case still counts as
                ' installed; any exception falls through to the default.
                If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) Then Return name
            End Using
        Catch
        End Try
        Return ШрифтПечатиПоУмолчанию
    End Function

    ' Сколько знаков фиксированного шрифта умещается в строку заданной ширины
    ' (ширинаСотых — ширина в сотых долях дюйма)
    Private Shared Function ЗнаковВСтроке(ширинаСотых As Integer, имяШрифта As String, кегль As Integer) As Integer
        ' A width of zero or less gives 0 characters, so every fit test in
        ' ПодобратьОриентациюИКегль fails for it.
        If ширинаСотых <= 0 Then Return 0
        ' A 1×1 bitmap supplies a Graphics object for off-screen measuring at the bitmap's DPI.
        Using bmp As New Bitmap(1, 1)
            Using g = Graphics.FromImage(bmp)
                Using f As New Drawing.Font(имяШрифта, кегль, FontStyle.Regular, GraphicsUnit.Point)
                    ' This uses the same 80-X typographic measurement as the page handler, so both
                    ' agree on character width.
                    Dim szСимволов = g.MeasureString(New String("X"c, 80), f, Integer.MaxValue, StringFormat.GenericTypographic)
                    If szСимволов.Width <= 0 Then Return 0
                    ' The result is one character's width in hundredths of an inch; for example,
                    ' 576 pixels / 80 = 7.2 pixels at 96 DPI, which gives 7.5.
                    Dim символовВДюйме As Double = szСимволов.Width / 80 / g.DpiX * 100
                    ' Floor minus one keeps a one-character reserve; for example, 627 / 7.5 = 83.6
                    ' gives 83 - 1 = 82 characters.
                    Return CInt(Math.Floor(ширинаСотых / символовВДюйме)) - 1
                End Using
            End Using
        End Using
    End Function

    ' Открывает на весь основной экран окно предпросмотра печати; при нажатии печати
    ' отправляет документ на печать
    Private Sub ПоказатьПредпросмотр(документ As Printing.PrintDocument)
        ' The preview window is modal and disposed after closing; its НадоПечатать flag decides
        ' whether the same document is then printed.
        Using окно As New ОкноПредпросмотраПечати
            окно.Document = документ
            окно.Text = "Предпросмотр печати — F5 или Enter — печать     Esc — закрыть"
            окно.WindowState = FormWindowState.Maximized
            окно.ShowDialog(Me)
            If окно.НадоПечатать Then
                документ.Print()
                СообщитьОбОтправке(документ)
            End If
        End Using
    End Sub

    ' Сообщение в углу окна с именем принтера и количеством копий
    Private Shared Sub СообщитьОбОтправке(документ As Printing.PrintDocument)
        ' The copy count is the value already clamped to the range 1..99; with one copy only the
        ' printer name is reported.
        Dim копий As Integer = документ.PrinterSettings.Copies
        ' This is the printer that actually received the job, including the default printer used
        ' after a fallback.
        Dim текст = документ.PrinterSettings.PrinterName
        If копий > 1 Then текст &= ", комплектов: " & копий.ToString()
        Уведомления.Показать(текст, "Отправлено на печать", Уведомления.ВидУведомления.Успех, 4000)
    End Sub

    ' Показывает диалог выбора и настройки принтера; возвращает куда отправить документ
    ' режимНастройки — диалог открыт из настроек (только настройка, без запроса на печать)
    Private Function ПоказатьДиалогПечати(режимНастройки As Boolean) As РежимПечати
        ' The dialog is built in code and disposed by Using together with its child controls.
        Using окно As New Form
            окно.Text = If(режимНастройки, "Настройка печати", "Печать с параметрами")
            окно.FormBorderStyle = FormBorderStyle.FixedDialog
            окно.MinimizeBox = False
            окно.MaximizeBox = False
            окно.ShowInTaskbar = False
            окно.StartPosition = FormStartPosition.CenterParent
            окно.ClientSize = New Size(430, 330)

            ' принтер
            Dim lblPrinter As New Label With {.Text = "Принтер:", .Left = 12, .Top = 15, .AutoSize = True}
            ' DropDownList lets the user pick only from the list, never type a printer name.
            Dim cbPrinter As New ComboBox With {.Left = 90, .Top = 11, .Width = 328, .DropDownStyle = ComboBoxStyle.DropDownList}
            ' Entry 0 stands for the default printer and is saved as an empty string.
            cbPrinter.Items.Add("(принтер Windows по умолчанию)")
            For Each p As String In Printing.PrinterSettings.InstalledPrinters
                cbPrinter.Items.Add(p)
            Next
            Dim сохранённыйПринтер = If(My.Settings.ПечатьПринтер, "").Trim()
            ' IndexOf returns -1 for an empty or no-longer-installed saved printer, and Max turns
            ' that into entry 0.
            cbPrinter.SelectedIndex = Math.Max(0, cbPrinter.Items.IndexOf(сохранённыйПринтер))

            Dim lblCopies As New Label With {.Text = "Комплектов:", .Left = 12, .Top = 47, .AutoSize = True}
            ' The value is clamped before assignment because NumericUpDown throws when Value is
            ' outside Minimum..Maximum.
            Dim nudCopies As New NumericUpDown With {.Left = 90, .Top = 45, .Width = 60, .Minimum = 1, .Maximum = 99,
                                                     .Value = Math.Max(1, Math.Min(99, My.Settings.ПечатьКопий))}

            ' ориентация и шрифт
            Dim gbOrient As New GroupBox With {.Text = "Ориентация и шрифт", .Left = 12, .Top = 78, .Width = 406, .Height = 100}
            ' When auto-fit is checked, the manual orientation and font controls are disabled by
            ' обновить.
            Dim chkAuto As New CheckBox With {.Text = "Подбирать по ширине формы", .Left = 12, .Top = 20, .AutoSize = True,
                                              .Checked = My.Settings.ПечатьАвтоПодбор}
            Dim rdPortrait As New RadioButton With {.Text = "Книжная", .Left = 28, .Top = 46, .AutoSize = True,
                                                    .Checked = Not My.Settings.ПечатьАльбомная}
            Dim rdLandscape As New RadioButton With {.Text = "Альбомная", .Left = 130, .Top = 46, .AutoSize = True,
                                                     .Checked = My.Settings.ПечатьАльбомная}
            ' The same validation and clamping as in ПодобратьОриентациюИКегль, so the label shows
            ' the font that would really be used.
            Dim имяШрифта = ПроверенноеИмяШрифта(My.Settings.ПечатьШрифт)
            Dim размерШрифта = Math.Max(5, Math.Min(МаксКегльПечати, My.Settings.ПечатьРазмерШрифта))
            Dim lblFont As New Label With {.Text = "Шрифт:", .Left = 28, .Top = 72, .AutoSize = True}
            Dim lblFontName As New Label With {.Left = 90, .Top = 68, .Width = 216, .Height = 22,
                                               .BorderStyle = BorderStyle.Fixed3D, .TextAlign = ContentAlignment.MiddleLeft}
            Dim btnFont As New Button With {.Text = "Шрифт…", .Left = 314, .Top = 67, .Width = 80, .Height = 24}
            gbOrient.Controls.AddRange({chkAuto, rdPortrait, rdLandscape, lblFont, lblFontName, btnFont})

            ' The lambda captures the locals имяШрифта and размерШрифта, so values changed by the
            ' font button are the ones saved on OK.
            Dim обновитьПодписьШрифта As Action = Sub()
                                                      lblFontName.Text = имяШрифта & ", " & размерШрифта.ToString() & " pt"
                                                  End Sub
            обновитьПодписьШрифта()
            ' выбор шрифта — стандартным диалогом Windows
            AddHandler btnFont.Click, Sub()
                                          ' The font dialog is limited to the same size range of
                                          ' 5..МаксКегльПечати as printing.
                                          Using dlg As New FontDialog
                                              dlg.MinSize = 5
                                              dlg.MaxSize = МаксКегльПечати
                                              Try
                                                  ' If the current font cannot be created, the dialog
                                                  ' opens with its own default font.
                                                  dlg.Font = New Font(имяШрифта, размерШрифта, FontStyle.Regular, GraphicsUnit.Point)
                                              Catch
                                              End Try
                                              ' The chosen name is validated again; the size goes
                                              ' through CInt, which rounds half to even (10.5
                                              ' becomes 10), and is then clamped; the chosen style
                                              ' is not kept.
                                              If dlg.ShowDialog(окно) = DialogResult.OK Then
                                                  имяШрифта = ПроверенноеИмяШрифта(dlg.Font.Name)
                                                  размерШрифта = Math.Max(5, Math.Min(МаксКегльПечати, CInt(dlg.Font.SizeInPoints)))
                                                  обновитьПодписьШрифта()
                                              End If
                                          End Using
                                      End Sub

            ' при подборе ориентации автоматически ориентация и шрифт не выбираются
            Dim обновить As Action = Sub()
                                         ' Runs once at start-up and on every check change, so the
                                         ' enabled state always follows chkAuto.
                                         rdPortrait.Enabled = Not chkAuto.Checked
                                         rdLandscape.Enabled = Not chkAuto.Checked
                                         lblFontName.Enabled = Not chkAuto.Checked
                                         lblFont.Enabled = Not chkAuto.Checked
                                         btnFont.Enabled = Not chkAuto.Checked
                                     End Sub
            ' The handler wraps обновить because CheckedChanged passes sender and event arguments
            ' that it does not use.
            AddHandler chkAuto.CheckedChanged, Sub() обновить()
            обновить()

            ' поля листа (мм), 100 сотых дюйма = 25.4 мм
            Dim мм As Func(Of Integer, Double) = Function(сотых) Math.Round(сотых * 25.4 / 100.0, 1)
            ' The margin conversion above shows hundredths of an inch as millimetres to one
            ' decimal; for example, 79 gives 20.1 mm.
            Dim gbMargins As New GroupBox With {.Text = "Поля листа, мм", .Left = 12, .Top = 186, .Width = 406, .Height = 62}
            ' Числовое поле (поле листа, мм) на группе настройки печати
            Dim полеЧисла As Func(Of String, Integer, Double, NumericUpDown) =
                Function(подпись, лево, значение)
                    ' Each field is a label with a numeric box 52 pixels to its right; callers
                    ' space the fields 100 pixels apart.
                    gbMargins.Controls.Add(New Label With {.Text = подпись, .Left = лево, .Top = 24, .AutoSize = True})
                    Dim nud As New NumericUpDown With {.Left = лево + 52, .Top = 21, .Width = 58,
                                                       .Minimum = 0, .Maximum = 99, .DecimalPlaces = 1, .Increment = 0.5D}
                    ' Out-of-range stored margins are clamped to 0..99 mm before assignment, since
                    ' Value would throw otherwise.
                    nud.Value = CDec(Math.Max(0, Math.Min(99, значение)))
                    gbMargins.Controls.Add(nud)
                    Return nud
                End Function
            ' Stored margins are in hundredths of an inch and are converted to millimetres for
            ' display.
            Dim nudLeft = полеЧисла("Слева:", 12, мм(My.Settings.ПечатьПолеЛево))
            Dim nudTop = полеЧисла("Сверху:", 112, мм(My.Settings.ПечатьПолеВерх))
            Dim nudRight = полеЧисла("Справа:", 212, мм(My.Settings.ПечатьПолеПраво))
            Dim nudBottom = полеЧисла("Снизу:", 312, мм(My.Settings.ПечатьПолеНиз))

            ' This checkbox only affects the quick-print path in Печатать, not this dialog.
            Dim chkPreview As New CheckBox With {.Left = 12, .Top = 256, .AutoSize = True,
                                                 .Checked = My.Settings.ПечатьПредпросмотр,
                                                 .Text = "Показывать предпросмотр при быстрой печати (Alt+F5)"}

            ' In settings mode the OK button only saves, and the function then returns Отмена.
            Dim btnOk As New Button With {.Text = If(режимНастройки, "Сохранить", "Печать"),
                                          .DialogResult = DialogResult.OK, .Left = 172, .Top = 290, .Width = 80, .Height = 28}
            ' Preview is reported as DialogResult.Yes and is hidden when the dialog is opened from
            ' settings.
            Dim btnPreview As New Button With {.Text = "Просмотр", .DialogResult = DialogResult.Yes,
                                               .Left = 258, .Top = 290, .Width = 80, .Height = 28, .Visible = Not режимНастройки}
            Dim btnCancel As New Button With {.Text = "Отмена", .DialogResult = DialogResult.Cancel,
                                              .Left = 344, .Top = 290, .Width = 74, .Height = 28}

            окно.Controls.AddRange({lblPrinter, cbPrinter, lblCopies, nudCopies,
                                    gbOrient, gbMargins, chkPreview, btnOk, btnPreview, btnCancel})
            окно.AcceptButton = btnOk
            окно.CancelButton = btnCancel

            ' Closing the window or pressing Esc gives Cancel, so nothing is saved.
            Select Case окно.ShowDialog(Me)
                Case DialogResult.OK, DialogResult.Yes
                    ' Entry 0 (the default printer) is saved as an empty string, which
                    ' ПрименитьНастройкиКДокументу treats as "use the default".
                    My.Settings.ПечатьПринтер = If(cbPrinter.SelectedIndex <= 0, "", cbPrinter.SelectedItem.ToString())
                    My.Settings.ПечатьКопий = Convert.ToInt32(nudCopies.Value)
                    My.Settings.ПечатьАвтоПодбор = chkAuto.Checked
                    My.Settings.ПечатьАльбомная = rdLandscape.Checked
                    My.Settings.ПечатьШрифт = имяШрифта
                    My.Settings.ПечатьРазмерШрифта = размерШрифта
                    My.Settings.ПечатьПредпросмотр = chkPreview.Checked
                    ' поля сохраняются в сотых долях дюйма
                    My.Settings.ПечатьПолеЛево = CInt(Convert.ToDouble(nudLeft.Value) * 100.0 / 25.4)
                    My.Settings.ПечатьПолеВерх = CInt(Convert.ToDouble(nudTop.Value) * 100.0 / 25.4)
                    My.Settings.ПечатьПолеПраво = CInt(Convert.ToDouble(nudRight.Value) * 100.0 / 25.4)
                    My.Settings.ПечатьПолеНиз = CInt(Convert.ToDouble(nudBottom.Value) * 100.0 / 25.4)
                    ' The settings are saved before printing starts, so they persist even if the
                    ' user cancels in the preview.
                    My.Settings.Save()
                    If режимНастройки Then Return РежимПечати.Отмена
                    ' The Preview button (Yes) leads to preview; OK prints directly.
                    Return If(окно.DialogResult = DialogResult.Yes, РежимПечати.Просмотр, РежимПечати.Печатать)
                Case Else
                    Return РежимПечати.Отмена
            End Select
        End Using
    End Function

    ' Создание нового окна редактора скриптов
    Private Sub РедакторСкриптовToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедакторСкриптовToolStripMenuItem.Click
        ОткрытьРедакторСкриптов()
    End Sub

    ''' <summary>
    ''' The editor opens as a non-modal MDI child of this form.
    ''' </summary>
    Public Sub ОткрытьРедакторСкриптов()
        Dim ds = New РедакторСкриптов With {
            .MdiParent = Me
        }
        ds.Show()
    End Sub

    ' меню Документы: экспорт в Excel и ссылка только для окна отчёта

    Private Sub ДокументыToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles ДокументыToolStripMenuItem.DropDownOpening
        ' The check is False when no child window is active, which disables export.
        Dim этоОтчёт = TypeOf ActiveMdiChild Is ОтчФорма
        ЭкспортExcelToolStripMenuItem.Enabled = этоОтчёт
        ' The field is checked first because it may be Nothing.
        If _пунктКопироватьСсылку IsNot Nothing Then _пунктКопироватьСсылку.Enabled = этоОтчёт
    End Sub

    Private Sub ЭкспортExcelToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ЭкспортExcelToolStripMenuItem.Click
        ' TryCast gives Nothing for any other window type, so the click does nothing then.
        Dim отчёт = TryCast(ActiveMdiChild, ОтчФорма)
        If отчёт IsNot Nothing Then
            отчёт.ЭкспортВExcel()
        End If
    End Sub

    ' Обновление состояния меню Редактор скриптов
    Private Sub РедакторToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles РедакторToolStripMenuItem.DropDownOpening
        ' Items that act on an editor are enabled only when the active child is a
        ' РедакторСкриптов.
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        Dim естьРед = ред IsNot Nothing
        РедСохранитьToolStripMenuItem.Enabled = естьРед
        РедСохранитьКакToolStripMenuItem.Enabled = естьРед
        РедКомпилироватьToolStripMenuItem.Enabled = естьРед
        РедВыполнитьToolStripMenuItem.Enabled = естьРед
        РедШаблоныToolStripMenuItem.Enabled = естьРед
        РедНайтиToolStripMenuItem.Enabled = естьРед
        РедСинтаксисToolStripMenuItem.Enabled = естьРед
        РедЛинииToolStripMenuItem.Enabled = естьРед
        ' пункты открытия файлов и новый скрипт доступны всегда, перенос — только из отчёта
        РедНовыйToolStripMenuItem.Enabled = True
        РедОткрытьToolStripMenuItem.Enabled = True
        РедПереносToolStripMenuItem.Enabled = TypeOf ActiveMdiChild Is ОтчФорма
        ' The checkmarks mirror the active editor's state each time the menu opens.
        If естьРед Then
            РедСинтаксисToolStripMenuItem.Checked = ред.ПодсветкаВключена
            РедЛинииToolStripMenuItem.Checked = ред.РежимЛиний
        Else
            РедСинтаксисToolStripMenuItem.Checked = False
            РедЛинииToolStripMenuItem.Checked = False
        End If
    End Sub

    ' Новый — создание нового редактора скриптов
    Private Sub РедНовыйToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедНовыйToolStripMenuItem.Click
        ОткрытьРедакторСкриптов()
    End Sub

    ' открыть файл скрипта на диске в новом окне редактора скриптов
    Private Sub РедОткрытьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедОткрытьToolStripMenuItem.Click
        ' The file dialog starts from the active editor's file; that editor is offered for every
        ' selected file, and ОткрытьФайлВРедакторе reuses it only while its Пустой is True.
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        For Each путь In РедакторСкриптов.ВыбратьФайлы(Me, If(ред Is Nothing, "", ред.ПутьФайла))
            ОткрытьФайлВРедакторе(путь, ред)
        Next
    End Sub

    ' Открывает файл скрипта в окне редактора; если файл уже открыт, активирует окно с ним.
    ' пустоеОкно — редактор, который при пустом содержимом можно использовать под файл
    Public Function ОткрытьФайлВРедакторе(путь As String, Optional пустоеОкно As РедакторСкриптов = Nothing) As РедакторСкриптов
        ' Full paths with a case-insensitive comparison let relative and differently-cased paths
        ' match the same open window.
        Dim полныйПуть = Path.GetFullPath(путь)
        For Each форма In MdiChildren
            Dim ред = TryCast(форма, РедакторСкриптов)
            ' Editors without a file path are never matched.
            If ред IsNot Nothing AndAlso ред.ПутьФайла <> "" AndAlso
               String.Equals(Path.GetFullPath(ред.ПутьФайла), полныйПуть, StringComparison.OrdinalIgnoreCase) Then
                ' A minimized window is restored before activation so the user sees it.
                If ред.WindowState = FormWindowState.Minimized Then
                    ред.WindowState = FormWindowState.Normal
                End If
                ред.Activate()
                ' A file already open is not loaded a second time.
                Return ред
            End If
        Next
        ' не нашли окно, в котором был бы открыт указанный файл
        Dim пустоеОкно1 = пустоеОкно
        ' The offered window is reused only if it exists, is not disposed and is Пустой; otherwise
        ' a new MDI editor is created and shown.
        If пустоеОкно1 Is Nothing OrElse пустоеОкно1.IsDisposed OrElse Not пустоеОкно1.Пустой Then
            пустоеОкно1 = New РедакторСкриптов()
            пустоеОкно1.MdiParent = Me
            пустоеОкно1.Show()
        End If
        пустоеОкно1.ЗагрузитьФайл(полныйПуть)
        ' Returns the window that now holds the file.
        Return пустоеОкно1
    End Function

    Private Sub РедПереносToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедПереносToolStripMenuItem.Click
        ' Moving text into the editor works only from a report window.
        Dim форма = TryCast(ActiveMdiChild, ОтчФорма)
        If форма IsNot Nothing Then
            форма.ПеренестиВРедактор()
        End If
    End Sub

    ''' <summary>
    ''' Each editor command below acts on the active editor and does nothing when another window is
    ''' active.
    ''' </summary>
    Private Sub РедСохранитьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедСохранитьToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.СохранитьФайл()
        End If
    End Sub

    Private Sub РедСохранитьКакToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедСохранитьКакToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.СохранитьКак()
        End If
    End Sub

    Private Sub РедКомпилироватьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедКомпилироватьToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.КомпилироватьСкрипт()
        End If
    End Sub

    Private Sub РедВыполнитьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедВыполнитьToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.ВыполнитьСкрипт()
        End If
    End Sub

    Private Sub РедШаблоныToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедШаблоныToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.ПоказатьШаблоны()
        End If
    End Sub

    Private Sub РедНайтиToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедНайтиToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.НайтиДиалог()
        End If
    End Sub

    Private Sub РедСинтаксисToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедСинтаксисToolStripMenuItem.Click
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        ' The checkmark is refreshed right away because the menu is not reopened after the click.
        If ред IsNot Nothing Then
            ред.ПереключитьПодсветку()
            РедСинтаксисToolStripMenuItem.Checked = ред.ПодсветкаВключена
        End If
    End Sub

    Private Sub РедЛинииToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles РедЛинииToolStripMenuItem.Click
        ' Same pattern as syntax highlighting: toggle, then copy the new state to the checkmark.
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then
            ред.ПереключитьРежимЛиний()
            РедЛинииToolStripMenuItem.Checked = ред.РежимЛиний
        End If
    End Sub

    ''' <summary>
    ''' Opens the key-definition dialog.
    ''' </summary>
    Private Sub ОпределенияКлавиш_Click(sender As Object, e As EventArgs)
        ПоказатьДиалогОпределенийКлавиш()
    End Sub

    ' Перестроение списка комбинаций и кнопок макросов, перечитывание настройки любой
    Public Sub ПерестроитьМакросы()
        ' Перестроение списка комбинаций
        _макросы.Clear()
        ' A Nothing login is treated as empty, so records saved under an empty login match.
        Dim логин = ГлобДанные.Логин
        If логин Is Nothing Then
            логин = ""
        End If
        ' The stored definitions hold one record per LF line, with tab-separated login, number,
        ' title and command; empty lines are dropped.
        Dim строки = (If(My.Settings.ОпределенияКлавиш, "")).Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        For i As Int32 = 0 To строки.Length - 1
            Dim части = строки(i).Split(Convert.ToChar(9))
            ' Only records for the current login (case-insensitive) with at least four fields are
            ' used; extra fields are ignored.
            If части.Length >= 4 AndAlso String.Compare(части(0), логин, StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim вступительный As Int32 = 0
                ' A number that fails to parse leaves the value at 0.
                Int32.TryParse(части(1), вступительный)
                Dim entry As New ЗаписьМакроса With {
                    .Альт = вступительный,
                    .Название = части(2),
                    .Команда = части(3)
                }
                _макросы.Add(entry)
            End If
        Next

        ' удаляем существующие кнопки макросов
        For Each item In _кнопкиМакросов
            ПанельИнструментов.Items.Remove(item)
            ' Removed buttons are disposed so old items do not pile up across rebuilds.
            item.Dispose()
        Next
        ' The tracking list is emptied so the next rebuild removes only the items it added itself.
        _кнопкиМакросов.Clear()
        ' вставляем новые кнопки макросов
        If _макросы.Any(Function(м) If(м.Команда, "").Trim().Length > 0) Then
            Dim separator As New ToolStripSeparator
            ПанельИнструментов.Items.Add(separator)
            ' The separator is tracked with the buttons so the next rebuild removes it too.
            _кнопкиМакросов.Add(separator)
            For Each м As ЗаписьМакроса In _макросы
                Dim команда = If(м.Команда, "").Trim()
                Dim название = If(м.Название, "").Trim()
                ' Macros with a blank command stay in _макросы but get no button.
                If команда.Length = 0 Then
                    ' пустая команда — без кнопки
                    Continue For
                End If
                ' The caption falls back to the command; for example, a blank title with the
                ' command REPORT1 gives a button labelled REPORT1.
                Dim подпись As String = If(название.Length > 0, название, команда)
                ' A per-iteration local holds the command for the Tag and the tooltip.
                Dim cmdName = команда
                Dim item As New КнопкаМакроса With {
                    .Text = подпись,
                    .DisplayStyle = ToolStripItemDisplayStyle.Text,
                    .Margin = New Padding(3, 1, 3, 2),
                    .Padding = New Padding(4, 0, 4, 0),
                    .ToolTipText = cmdName,
                    .Tag = cmdName
                }
                ' The command is read from the clicked button's Tag, not from the loop; if the
                ' sender is not a ToolStripButton, имя is Nothing.
                AddHandler item.Click, Sub(s, ev)
                                           Dim имя = TryCast(TryCast(s, ToolStripButton)?.Tag, String)
                                           ВыполнитьМакрос(имя)
                                       End Sub

                ПанельИнструментов.Items.Add(item)
                ' Each button is tracked so the next call to ПерестроитьМакросы can remove it.
                _кнопкиМакросов.Add(item)
            Next
        End If
    End Sub

End Class
