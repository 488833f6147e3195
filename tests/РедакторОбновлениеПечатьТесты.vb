Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Редактор скриптов, обновление программы из папки «Обновление» и печать отчёта в очередь PDF.</summary>
<Collection("Программа")>
Public Class РедакторОбновлениеПечатьТесты
    Private ReadOnly _сеанс As Сеанс

    Public Sub New(сеанс As Сеанс)
        _сеанс = сеанс
        ' xUnit builds this class once per test, so Вернуть runs on the shared session before each
        ' one.
        _сеанс.Вернуть()
    End Sub

    Private Function ЕстьСообщение() As Boolean
        ' Finds an open message box by the runtime type name "MessageBoxForm" among all open
        ' forms.
        Return _сеанс.На(Function() Application.OpenForms.Cast(Of Form)().Any(Function(ф) ф.GetType().Name = "MessageBoxForm"))
    End Function

    <Fact>
    Public Sub РедакторОткрываетСкриптНумеруетИКраситСтроки()
        ' A unique temp name keeps parallel or repeated runs apart. WriteAllLines ends every line
        ' with a newline, so the editor shows a fourth, empty line, as asserted further down.
        Dim путь = Path.Combine(Path.GetTempPath(), "скрипт-" & Guid.NewGuid().ToString("N") & ".rpt")
        File.WriteAllLines(путь, {"FORM TEST", "  PRINT ""Привет""", "END FORM"}, Encoding.GetEncoding(866))
        ' The editor theme setting is saved here because the "Тема" button changes it; the Finally
        ' restores and saves it.
        Dim тёмная = Настройки.Default.ТёмнаяТемаРедактора
        Try
            ' Как «Редактор → Открыть файл…» после выбора файла; сбой чтения показал бы окно сообщения.
            _сеанс.Главное.BeginInvoke(Sub() _сеанс.Главное.ОткрытьФайлВРедакторе(путь))
            ' Waits for the editor window whose ПутьФайла is exactly this file.
            Dim редактор = _сеанс.Окно(Of РедакторСкриптов)(Function(р) р.ПутьФайла = путь)
            Assert.False(ЕстьСообщение())
            Dim текст = _сеанс.На(Function() редактор.Controls.OfType(Of RichTextBox)().Single())
            ' Раскраска может закончиться после показа окна: ключевое слово окрашено иначе, чем имя.
            Dim раскрашен = Function() _сеанс.На(Function()
                                                     текст.Select(текст.Text.IndexOf("PRINT"), 1)
                                                     ' Compares the colour of the first character of
                                                     ' "PRINT" with that of "TEST"; the lambda is kept so
                                                     ' that it can be checked again after the window
                                                     ' switch.
                                                     Dim цветСлова = текст.SelectionColor
                                                     текст.Select(текст.Text.IndexOf("TEST"), 1)
                                                     Return текст.SelectionColor <> цветСлова
                                                 End Function)
            Сеанс.Ждать(раскрашен, 10)
            ' Кнопка «Тема» редактора меняет его тему.
            _сеанс.На(Sub() редактор.Controls.OfType(Of ToolStrip)().SelectMany(Function(п) п.Items.Cast(Of ToolStripItem)()).First(Function(к) к.Text = "Тема").PerformClick())
            ' Другое окно, затем снова редактор: активированное окно главное оформляет заново, раскраска и тема редактора остаются.
            _сеанс.На(Sub() Call New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = New List(Of String) From {"R ТЕСТ;", "строка"}, .MdiParent = _сеанс.Главное}.Show())
            ' Программа доделывает окна, когда очередь сообщений пуста (Application.Idle): новое разворачивает, пока не увидит развёрнутым
            ' (позже это отняло бы место у редактора), активированное оформляет.
            Dim дождатьсяПростоя = Sub()
                                       ' This is a one-shot flag set on the next Application.Idle.
                                       ' The handler is removed after the wait, so it does not
                                       ' outlive this helper.
                                       Dim простой = False
                                       Dim приПростое As EventHandler = Sub(о, а) простой = True
                                       _сеанс.На(Sub() AddHandler Application.Idle, приПростое)
                                       Сеанс.Ждать(Function() простой)
                                       _сеанс.На(Sub() RemoveHandler Application.Idle, приПростое)
                                   End Sub
            Сеанс.Ждать(Function() _сеанс.На(Function() TypeOf _сеанс.Главное.ActiveMdiChild Is ОтчФорма AndAlso _сеанс.Главное.ActiveMdiChild.WindowState = FormWindowState.Maximized))
            дождатьсяПростоя()
            ' Reactivating the editor lets the main window restyle it; the checks after the next
            ' idle confirm that colouring and theme survived.
            _сеанс.На(Sub() редактор.Activate())
            Сеанс.Ждать(Function() _сеанс.На(Function() _сеанс.Главное.ActiveMdiChild Is редактор))
            дождатьсяПростоя()
            Assert.True(раскрашен())
            ' The button toggles both the editor and the stored setting, so each must be the
            ' opposite of the value saved at the start.
            Assert.Equal({Not тёмная, Not тёмная}, {_сеанс.На(Function() редактор.ТёмнаяТема), Настройки.Default.ТёмнаяТемаРедактора})
            _сеанс.На(Sub()
                          Assert.Equal({"FORM TEST", "  PRINT ""Привет""", "END FORM", ""}, текст.Lines)
                          ' Номера строк нарисованы на полосе слева: на ней не один цвет фона.
                          Dim полоса = редактор.Controls.OfType(Of Panel)().Single()
                          Assert.True(полоса.Visible)
                          ' Takes a snapshot of the line-number strip, and uses the top-left pixel
                          ' as the background colour.
                          Using снимок As New Bitmap(полоса.Width, полоса.Height)
                              полоса.DrawToBitmap(снимок, New Rectangle(Point.Empty, снимок.Size))
                              Dim фон = снимок.GetPixel(0, 0)
                              ' Scans at most the first 40 pixel rows, mapping index n to x = n
                              ' Mod width and y = n \ width. With width 30, n = 65 is pixel (5,
                              ' 2). The check passes on the first pixel that differs from the
                              ' background.
                              Assert.Contains(Enumerable.Range(0, снимок.Width * Math.Min(снимок.Height, 40)),
                                              Function(н) снимок.GetPixel(н Mod снимок.Width, н \ снимок.Width) <> фон)
                          End Using
                      End Sub)
        Finally
            File.Delete(путь)
            Настройки.Default.ТёмнаяТемаРедактора = тёмная
            Настройки.Default.Save()
        End Try
    End Sub

    <Fact>
    Public Sub НоваяПрограммаИзПапкиОбновлениеСкачиваетсяИЖдётЗапуска()
        ' The database-side "Обновление" folder is the source. каталогПрограммы is the
        ' "Обновление" folder beside the executable, where the ready archive and its XML are
        ' expected.
        Dim папка = Path.Combine(ФайлНастроек.РабочийКаталог, "Обновление")
        Dim каталогПрограммы = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Обновление")
        Directory.CreateDirectory(папка)
        ' Репозиторий обновлений — недоступный адрес на этой машине: остаётся только папка базы.
        ФайлНастроек.Записать("АдресОбновлений", "http://127.0.0.1:1/")
        Dim архив = Path.Combine(папка, "программа.zip")
        File.WriteAllBytes(архив, {1, 2, 3})
        ' The hash is computed from the three dummy bytes just written. BitConverter gives
        ' "AA-BB-…", and removing the dashes leaves plain upper-case hex.
        Dim часть As New ОбновлениеПрограммы.Часть With {.Имя = "программа", .Версия = "99.1", .Дата = "31.12.2099", .Файл = "программа.zip",
            .Sha256 = BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(архив))).Replace("-", "")}
        ' The manifest holds a single part, so Single below fails if Проверить reports none or
        ' more than one ready update.
        Call New XElement("Обновления", часть.ВXml()).Save(Path.Combine(папка, "manifest.xml"))
        Try
            Dim итог = ОбновлениеПрограммы.Проверить()
            Dim готовая = итог.Готовые.Single()
            Assert.Equal({"программа", "99.1", "31.12.2099", "программа.zip"}, {готовая.Имя, готовая.Версия, готовая.Дата, готовая.Файл})
            Assert.True(File.Exists(Path.Combine(каталогПрограммы, "готово", "программа.zip")))
            ' The copied archive must have a sibling программа.xml whose XML text equals the
            ' manifest entry exactly.
            Assert.Equal(часть.ВXml().ToString(), XElement.Load(Path.Combine(каталогПрограммы, "готово", "программа.xml")).ToString())
        Finally
            ' Both folders are deleted recursively even when an assertion fails.
            For Each каталог In {папка, каталогПрограммы}
                If Directory.Exists(каталог) Then Directory.Delete(каталог, True)
            Next
        End Try
    End Sub

    ' PDF из очереди «PDF» (cups-pdf пишет в ~/PDF), дописанный после начала и с меткой в тексте: слова с рамками
    ' (pdftotext -bbox) и сведения о первой странице (pdfinfo). Метка отличает его от PDF других; она заглавными буквами, так как «ff» pdftotext читает лигатурой.
    Private Shared Function НапечатанныйPDF(метка As String, начало As Date) As String()
        ' Watches ~/PDF and tries each .pdf in turn.
        Dim папка = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim найден As String() = Nothing
        Сеанс.Ждать(Function() Directory.Exists(папка) AndAlso Directory.GetFiles(папка, "*.pdf").Any(
                        Function(pdf)
                            ' Files older than начало are skipped, as are files whose text does
                            ' not yet end with "%%EOF". Reading as ASCII is enough to check that
                            ' trailer.
                            If File.GetLastWriteTime(pdf) < начало OrElse Not File.ReadAllText(pdf, Encoding.ASCII).TrimEnd().EndsWith("%%EOF") Then Return False
                            найден = {Вывод("pdftotext", "-bbox """ & pdf & """ -"), Вывод("pdfinfo", """" & pdf & """")}
                            ' найден holds the outputs of the file checked last, so after a
                            ' successful wait it belongs to the PDF that contains the label. Index
                            ' 0 is the pdftotext word boxes and index 1 is the pdfinfo text.
                            Return найден(0).Contains(метка)
                        End Function), 60)
        Return найден
    End Function

    Private Shared Function Вывод(программа As String, аргументы As String) As String
        ' Standard output is read to its end as UTF-8. ReadToEnd returns once the program closes
        ' its output, and Using disposes the process object.
        Using п = Process.Start(New ProcessStartInfo(программа, аргументы) With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8})
            Return п.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub ПечатьОтчётаУходитВОчередьPDF()
        ' The start time is set two seconds back, so a PDF stamped just before this line still
        ' counts. Automatic fitting is switched on and restored in the Finally.
        Dim начало = Date.Now.AddSeconds(-2)
        ' Отчёт длиннее листа, и ни одна строка не влезает в книжный: подбор по ширине кладёт его альбомом.
        Dim подбор = Настройки.Default.ПечатьАвтоПодбор
        Настройки.Default.ПечатьАвтоПодбор = True
        ' The label is "P" plus eight upper-case hex digits: 9 characters that no other run's PDF
        ' will contain.
        Dim метка = "P" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        ' The report has 101 lines of label-NNN, 62 "=" and label-END. Each is 13 + 1 + 62 + 1 +
        ' 13 = 90 characters, so "-007" and "-END" identify every line.
        Dim ответ As New List(Of String) From {"R ТЕСТ;"}
        ответ.AddRange(Enumerable.Range(0, 101).Select(Function(н) метка & "-" & н.ToString("000") & " " & New String("="c, 62) & " " & метка & "-END"))
        ' Последняя строка кончается переводом листа, как в отчётах DOS: пустого листа после неё нет.
        ответ(101) &= ChrW(12)
        _сеанс.На(Sub()
                      Dim отчёт As New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}
                      отчёт.Show()
                  End Sub)
        ' Waits for all 101 exportable lines, with the header excluded.
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 101)
        Dim слова As String
        Try
            ' Как пользователь: «Документы» → «Печать»; сбой печати показал бы окно сообщения.
            _сеанс.Главное.BeginInvoke(Sub()
                                          форма.Activate()
                                          ' The result is taken from the first PDF in the queue
                                          ' folder that carries the label.
                                          _сеанс.Главное.ПечатьToolStripMenuItem.PerformClick()
                                      End Sub)
            слова = НапечатанныйPDF(метка, начало)(0)
            Assert.False(ЕстьСообщение())
        Finally
            Настройки.Default.ПечатьАвтоПодбор = подбор
        End Try
        ' Напечатана каждая строка, целиком.
        For н = 0 To 100
            ' Each line number must appear as a whole pdftotext word between ">" and "<", so a
            ' line cut or split at the page edge fails.
            Assert.Contains(">" & метка & "-" & н.ToString("000") & "<", слова)
        Next
        ' Exactly 101 END markers means each line's right end was printed once.
        Assert.Equal(101, Regex.Matches(слова, ">" & метка & "-END<").Count)
        ' Каждый лист альбомный, и ни одно слово не выходит за его поля (в пунктах; 3 пт допуска на очертания букв).
        Dim число = Function(т As String) Double.Parse(т, CultureInfo.InvariantCulture)
        Dim поля As Настройки = Настройки.Default
        ' Each <page> element gives its width, height and body; Singleline with a lazy match keeps
        ' every body within its own page.
        Dim листы = Regex.Matches(слова, "<page width=""([\d.]+)"" height=""([\d.]+)"">(.*?)</page>", RegexOptions.Singleline)
        Assert.True(листы.Count > 1)
        For Each лист As Match In листы
            ' The page is landscape when its width in points exceeds its height; the message shows
            ' the size when it does not.
            Assert.True(число(лист.Groups(1).Value) > число(лист.Groups(2).Value), лист.Groups(1).Value & " x " & лист.Groups(2).Value)
            Assert.Contains(">" & метка & "-", лист.Groups(3).Value)
            For Each слово As Match In Regex.Matches(лист.Groups(3).Value, "xMin=""([\d.]+)"" yMin=""([\d.]+)"" xMax=""([\d.]+)"" yMax=""([\d.]+)"">([^<]*)<")
                Dim г = Function(к As Integer) число(слово.Groups(к).Value)
                ' The margins are multiplied by 0.72 and allowed 3 pt. For example, a left margin
                ' of 100 gives 72, so a word's xMin must exceed 69; the right bound is the page
                ' width minus the right margin plus 3.
                Assert.True(г(1) > поля.ПечатьПолеЛево * 0.72 - 3 AndAlso г(2) > поля.ПечатьПолеВерх * 0.72 - 3 AndAlso
                            г(3) < число(лист.Groups(1).Value) - поля.ПечатьПолеПраво * 0.72 + 3 AndAlso
                            г(4) < число(лист.Groups(2).Value) - поля.ПечатьПолеНиз * 0.72 + 3, слово.Value)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ПечатьСПараметрамиСохраняетИхАПросмотрПоказываетСтраницы()
        Dim начало = Date.Now.AddSeconds(-2)
        Dim метка = "P" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        ' Copies, orientation and fitting are saved here, because the dialog stores new values;
        ' the Finally restores and saves them.
        Dim копий = Настройки.Default.ПечатьКопий, альбомная = Настройки.Default.ПечатьАльбомная, подбор = Настройки.Default.ПечатьАвтоПодбор
        ' A single data row ends with the label, so the PDF can be found by it.
        Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Сумма", "│10│ 100.00│ " & метка}
        _сеанс.На(Sub() Call New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}.Show())
        ' Two exportable lines means the header row and the data row, without the query line.
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 2)
        Try
            ' «Документы» → «Печать с параметрами…»: два комплекта, без подбора по ширине альбомный лист, кнопка «Просмотр».
            _сеанс.Главное.BeginInvoke(Sub()
                                          форма.Activate()
                                          _сеанс.Главное.ДокументыToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().
                                              First(Function(п) п.Text = "Печать с параметрами…").PerformClick()
                                      End Sub)
            Dim диалог = _сеанс.Окно(Of Form)(Function(ф) ф.Text = "Печать с параметрами")
            ' Sets two copies, clears the only checkbox in the group (automatic fitting), picks
            ' "Альбомная" only if it is enabled, then presses "Просмотр".
            _сеанс.На(Sub()
                          диалог.Controls.OfType(Of NumericUpDown)().First().Value = 2
                          Dim группа = диалог.Controls.OfType(Of GroupBox)().First(Function(г) г.Text = "Ориентация и шрифт")
                          группа.Controls.OfType(Of CheckBox)().Single().Checked = False
                          Dim лист = группа.Controls.OfType(Of RadioButton)().First(Function(р) р.Text = "Альбомная")
                          ' Как мышью: недоступный переключатель не выбрать.
                          If лист.Enabled Then лист.Checked = True
                          диалог.Controls.OfType(Of Button)().First(Function(к) к.Text = "Просмотр").PerformClick()
                      End Sub)
            ' ProcessCmdKey is invoked through reflection on the preview window with a key-down
            ' message and F5, which bypasses focus and real keyboard input.
            Dim просмотр = _сеанс.Окно(Of ОкноПредпросмотраПечати)()
            ' F5 в окне просмотра отправляет на печать.
            _сеанс.На(Sub() GetType(Control).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).
                          Invoke(просмотр, New Object() {New Message With {.Msg = &H100}, Keys.F5}))
            ' Index 1 is the pdfinfo output of the labelled PDF.
            Dim сведения = НапечатанныйPDF(метка, начало)(1)
            Assert.Equal(2, Настройки.Default.ПечатьКопий)
            Assert.False(ЕстьСообщение())
            ' Лист альбомный: шире, чем высок, если страница не повёрнута.
            Dim размер = Regex.Match(сведения, "Page size:\s+([\d.]+) x ([\d.]+)")
            Dim поворот = CInt(Regex.Match(сведения, "Page rot:\s+(\d+)").Groups(1).Value)
            ' The Xor accepts landscape either way it may be written. A page of 842 x 595 with
            ' rotation 0 gives True Xor False; a page of 595 x 842 with rotation 90 gives False
            ' Xor True.
            Assert.True((Double.Parse(размер.Groups(1).Value, CultureInfo.InvariantCulture) > Double.Parse(размер.Groups(2).Value, CultureInfo.InvariantCulture)) Xor (поворот Mod 180 = 90), сведения)
        Finally
            Настройки.Default.ПечатьКопий = копий
            Настройки.Default.ПечатьАльбомная = альбомная
            Настройки.Default.ПечатьАвтоПодбор = подбор
            ' Диалог записал настройки в файл: записываются и прежние.
            Настройки.Default.Save()
        End Try
    End Sub
End Class
