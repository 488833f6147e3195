Imports System.Drawing.Printing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Редактор скриптов, обновление программы из папки «Обновление» и печать отчёта в очередь PDF.</summary>
<Collection("Программа")>
Public Class РедакторОбновлениеПечатьТесты
    Private ReadOnly _сеанс As Сеанс

    Public Sub New(сеанс As Сеанс)
        _сеанс = сеанс
        _сеанс.Вернуть()
    End Sub

    Private Function ЕстьСообщение() As Boolean
        Return _сеанс.На(Function() Application.OpenForms.Cast(Of Form)().Any(Function(ф) ф.GetType().Name = "MessageBoxForm"))
    End Function

    <Fact>
    Public Sub РедакторОткрываетСкриптНумеруетИКраситСтроки()
        Dim путь = Path.Combine(Path.GetTempPath(), "скрипт-" & Guid.NewGuid().ToString("N") & ".rpt")
        File.WriteAllLines(путь, {"FORM TEST", "  PRINT ""Привет""", "END FORM"}, Encoding.GetEncoding(866))
        Try
            ' Как «Редактор → Открыть файл…» после выбора файла; сбой чтения показал бы окно сообщения.
            _сеанс.Главное.BeginInvoke(Sub() _сеанс.Главное.ОткрытьФайлВРедакторе(путь))
            Dim редактор = _сеанс.Окно(Of РедакторСкриптов)(Function(р) р.ПутьФайла = путь)
            Assert.False(ЕстьСообщение())
            Dim текст = _сеанс.На(Function() редактор.Controls.OfType(Of RichTextBox)().Single())
            ' Раскраска может закончиться после показа окна: ключевое слово окрашено иначе, чем имя.
            Dim раскрашен = Function() _сеанс.На(Function()
                                                     текст.Select(текст.Text.IndexOf("PRINT"), 1)
                                                     Dim цветСлова = текст.SelectionColor
                                                     текст.Select(текст.Text.IndexOf("TEST"), 1)
                                                     Return текст.SelectionColor <> цветСлова
                                                 End Function)
            Сеанс.Ждать(раскрашен, 10)
            ' Другое окно, затем снова редактор: активированное окно главное оформляет заново, раскраска остаётся.
            _сеанс.На(Sub() Call New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = New List(Of String) From {"R ТЕСТ;", "строка"}, .MdiParent = _сеанс.Главное}.Show())
            Сеанс.Ждать(Function() _сеанс.На(Function() TypeOf _сеанс.Главное.ActiveMdiChild Is ОтчФорма))
            _сеанс.На(Sub() редактор.Activate())
            Сеанс.Ждать(Function() _сеанс.На(Function() _сеанс.Главное.ActiveMdiChild Is редактор))
            Assert.True(раскрашен())
            _сеанс.На(Sub()
                          Assert.Equal({"FORM TEST", "  PRINT ""Привет""", "END FORM", ""}, текст.Lines)
                          ' Номера строк нарисованы на полосе слева: на ней не один цвет фона.
                          Dim полоса = редактор.Controls.OfType(Of Panel)().Single()
                          Assert.True(полоса.Visible)
                          Using снимок As New Bitmap(полоса.Width, полоса.Height)
                              полоса.DrawToBitmap(снимок, New Rectangle(Point.Empty, снимок.Size))
                              Dim фон = снимок.GetPixel(0, 0)
                              Assert.Contains(Enumerable.Range(0, снимок.Width * Math.Min(снимок.Height, 40)),
                                              Function(н) снимок.GetPixel(н Mod снимок.Width, н \ снимок.Width) <> фон)
                          End Using
                      End Sub)
        Finally
            File.Delete(путь)
        End Try
    End Sub

    <Fact>
    Public Sub НоваяПрограммаИзПапкиОбновлениеСкачиваетсяИЖдётЗапуска()
        Dim папка = Path.Combine(ФайлНастроек.РабочийКаталог, "Обновление")
        Dim каталогПрограммы = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Обновление")
        Directory.CreateDirectory(папка)
        ' Репозиторий обновлений — недоступный адрес на этой машине: остаётся только папка базы.
        ФайлНастроек.Записать("АдресОбновлений", "http://127.0.0.1:1/")
        Dim архив = Path.Combine(папка, "программа.zip")
        File.WriteAllBytes(архив, {1, 2, 3})
        Dim часть As New ОбновлениеПрограммы.Часть With {.Имя = "программа", .Версия = "99.1", .Дата = "31.12.2099", .Файл = "программа.zip",
            .Sha256 = BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(архив))).Replace("-", "")}
        Call New XElement("Обновления", часть.ВXml()).Save(Path.Combine(папка, "manifest.xml"))
        Try
            Dim итог = ОбновлениеПрограммы.Проверить()
            Dim готовая = итог.Готовые.Single()
            Assert.Equal({"программа", "99.1", "31.12.2099", "программа.zip"}, {готовая.Имя, готовая.Версия, готовая.Дата, готовая.Файл})
            Assert.True(File.Exists(Path.Combine(каталогПрограммы, "готово", "программа.zip")))
            Assert.Equal(часть.ВXml().ToString(), XElement.Load(Path.Combine(каталогПрограммы, "готово", "программа.xml")).ToString())
        Finally
            For Each каталог In {папка, каталогПрограммы}
                If Directory.Exists(каталог) Then Directory.Delete(каталог, True)
            Next
        End Try
    End Sub

    ' Заданий в истории CUPS, законченных и нет.
    Private Shared Function ЗаданийПечати() As Integer
        Using lpstat = Process.Start(New ProcessStartInfo("lpstat", "-W all -o") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return lpstat.StandardOutput.ReadToEnd().Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Length
        End Using
    End Function

    <Fact>
    Public Sub ПечатьОтчётаУходитВОчередьPDF()
        ' Без очереди CUPS (.ci/printer) печатать некуда: проверять нечего.
        If PrinterSettings.InstalledPrinters.Count = 0 Then Return
        Dim заданий = ЗаданийПечати()
        Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Сумма", "│10│ 100.00│", "│51│  20.00│"}
        _сеанс.На(Sub()
                      Dim отчёт As New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}
                      отчёт.Show()
                  End Sub)
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 3)
        ' Как пользователь: «Документы» → «Печать»; сбой печати показал бы окно сообщения.
        _сеанс.Главное.BeginInvoke(Sub()
                                      форма.Activate()
                                      _сеанс.Главное.ПечатьToolStripMenuItem.PerformClick()
                                  End Sub)
        Сеанс.Ждать(Function() ЗаданийПечати() > заданий OrElse ЕстьСообщение(), 30)
        Assert.False(ЕстьСообщение())
    End Sub

    <Fact>
    Public Sub ПечатьСПараметрамиСохраняетИхАПросмотрПоказываетСтраницы()
        If PrinterSettings.InstalledPrinters.Count = 0 Then Return
        Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Сумма", "│10│ 100.00│"}
        _сеанс.На(Sub() Call New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}.Show())
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 2)
        ' «Документы» → «Печать с параметрами…»: два комплекта, кнопка «Просмотр».
        _сеанс.Главное.BeginInvoke(Sub()
                                      форма.Activate()
                                      _сеанс.Главное.ДокументыToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().
                                          First(Function(п) п.Text = "Печать с параметрами…").PerformClick()
                                  End Sub)
        Dim диалог = _сеанс.Окно(Of Form)(Function(ф) ф.Text = "Печать с параметрами")
        _сеанс.На(Sub()
                      диалог.Controls.OfType(Of NumericUpDown)().First().Value = 2
                      диалог.Controls.OfType(Of Button)().First(Function(к) к.Text = "Просмотр").PerformClick()
                  End Sub)
        Dim просмотр = _сеанс.Окно(Of ОкноПредпросмотраПечати)()
        _сеанс.На(Sub() просмотр.Close())
        Assert.Equal(2, Настройки.Default.ПечатьКопий)
        Assert.False(ЕстьСообщение())
    End Sub
End Class
