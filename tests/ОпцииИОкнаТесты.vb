Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' Опции (автообновление, проверка связи, тема, оформление, клавиши, год базы, история полей, калькулятор),
''' окна и их список, помощь и заставка, выход, часы и уведомление о файле настроек — как их делает пользователь.
''' </summary>
<Collection("Программа")>
Public Class ОпцииИОкнаТесты
    ''' <summary>
    ''' Holds the Сеанс passed to the constructor. Every test in the class reaches the main window,
    ''' its menus and the settings through this one object.
    ''' </summary>
    Private ReadOnly _с As Сеанс

    ''' <summary>
    ''' xunit creates a new instance of the test class for each test. Calling Вернуть here therefore
    ''' runs before every test in the class, not only once per run.
    ''' </summary>
    Public Sub New(сеанс As Сеанс)
        _с = сеанс
        _с.Вернуть()
    End Sub

    Private Shared Function Пункт(меню As ToolStripMenuItem, текст As String) As ToolStripMenuItem
        ' First throws when no direct child has exactly this caption, so a renamed item fails the
        ' test at the lookup itself. OfType skips separators and other items that are not menu
        ' items.
        Return меню.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = текст)
    End Function

    Private Function Опция(текст As String) As ToolStripMenuItem
        ' Finds a direct child of the main window's Options menu by its visible caption, for
        ' example "Автообновление" or "Год базы…".
        Return Пункт(_с.Главное.ОпцииToolStripMenuItem, текст)
    End Function

    ' Клавиша главного окна, как её разбирает ProcessCmdKey (на потоке окон).
    Private Sub Клавиша(клавиши As Keys)
        ' Only the key-code bits go into WParam. Modifiers are passed separately as keyData, the
        ' second argument of ProcessCmdKey. For example, Alt+F1 gives WParam F1 and keyData Alt Or
        ' F1.
        Dim сообщение As Message = Message.Create(_с.Главное.Handle, &H100, New IntPtr(клавиши And Keys.KeyCode), IntPtr.Zero)
        ' ProcessCmdKey is protected, so it is looked up on Main by reflection and invoked on the
        ' main window. Its Boolean result is discarded here.
        GetType(Main).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_с.Главное, New Object() {сообщение, клавиши})
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first: each match is yielded before its own descendants, and a control
    ''' of type T is still searched inside. The root control itself is never yielded.
    ''' </summary>
    Private Shared Iterator Function Вложенные(Of T As Control)(корень As Control) As IEnumerable(Of T)
        For Each к As Control In корень.Controls
            If TypeOf к Is T Then Yield DirectCast(к, T)
            For Each в In Вложенные(Of T)(к)
                Yield в
            Next
        Next
    End Function

    ' Файл настроек возвращается, каким был до теста, и My.Settings перечитываются из него.
    Private Shared Sub ВернутьНастройки(текст As String)
        ' The raw text is written back first. Then the private static _значения is set to Nothing,
        ' so that what is read next comes from the restored file.
        File.WriteAllText(ФайлНастроек.Путь, текст)
        GetType(ФайлНастроек).GetField("_значения", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Настройки.Default.Reload()
    End Sub

    ''' <summary>
    ''' Opens a report without asking the server. ГотовыйОтвет is a ready answer whose first line is
    ''' the query plus ";" and whose second line is "строка". The form is an MDI child of the main
    ''' window, and the variable assigned inside the delegate is returned.
    ''' </summary>
    Private Function ОткрытьОтчёт(запрос As String) As ОтчФорма
        Dim отчёт As ОтчФорма = Nothing
        _с.На(Sub()
                  отчёт = New ОтчФорма With {.ЗапросДляОтчФормы = запрос, .ГотовыйОтвет = New List(Of String) From {запрос & ";", "строка"}, .MdiParent = _с.Главное}
                  отчёт.Show()
              End Sub)
        Return отчёт
    End Function

    <Fact>
    Public Sub АвтообновлениеИТемаЗапоминаютсяАТемаПерекрашиваетОкна()
        ' The previous theme and refresh mode are saved before any click, so the Finally block can
        ' restore both even when an assertion fails midway.
        Dim авто = Опция("Автообновление")
        Dim прежняяТема = Оформление.Тема, прежнийРежим = ГлобДанные.РежимАвтообновления
        Try
            ' Clicking "Нет" first forces a known starting state. The following click on "Да" is
            ' then a real change, which must reach both ГлобДанные and the settings file.
            _с.На(Sub() Пункт(авто, "Нет").PerformClick())
            Assert.Equal(0, ГлобДанные.РежимАвтообновления)
            _с.На(Sub() Пункт(авто, "Да").PerformClick())
            Assert.Equal(1, ГлобДанные.РежимАвтообновления)
            Assert.Equal("1", ФайлНастроек.Прочитать("РежимАвтообновления"))
            ' The two items behave as a radio pair: after "Да" only it is checked.
            Assert.True(_с.На(Function() Пункт(авто, "Да").Checked AndAlso Not Пункт(авто, "Нет").Checked))

            ' This report is opened before the theme changes, so the test checks that windows
            ' already open are repainted, not just new ones.
            Dim отчёт = ОткрытьОтчёт("R ТЕМА")
            _с.На(Sub() Пункт(Опция("Тема"), "Тёмная — мягкая").PerformClick())
            ' One menu choice writes two keys: the theme name ТёмнаяМягкая and the separate
            ' ТёмнаяТема flag, stored as the string "True".
            Assert.Equal("ТёмнаяМягкая", ФайлНастроек.Прочитать("Тема"))
            Assert.Equal("True", ФайлНастроек.Прочитать("ТёмнаяТема"))
            ' The report form and the MDI client area get different shades, so each is compared
            ' with its own exact RGB value.
            Assert.Equal(Color.FromArgb(72, 72, 78), _с.На(Function() отчёт.BackColor))
            Assert.Equal(Color.FromArgb(54, 54, 58), _с.На(Function() _с.Главное.Controls.OfType(Of MdiClient)().Single().BackColor))
        Finally
            ' The mode is restored by clicking its menu item, so the settings file is rewritten as
            ' well. The theme is restored through УстановитьТему with the value saved at the
            ' start.
            _с.На(Sub()
                      Пункт(авто, If(прежнийРежим = 1, "Да", "Нет")).PerformClick()
                      _с.Главное.УстановитьТему(прежняяТема)
                  End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub ПроверкаСвязиЗажигаетИндикаторАЩелчокПроверяетСейчас()
        Dim пункт = Опция("Проверка связи с Сервером")
        ' Single requires exactly one КнопкаСостояния on the toolbar, and that same object is
        ' reused for every later check.
        Dim индикатор = _с.На(Function() _с.Главное.ПанельИнструментов.Items.OfType(Of КнопкаСостояния)().Single())
        Try
            ' The test expects the option to start off: one click turns it on, stores "1" and must
            ' show the indicator.
            _с.На(Sub() пункт.PerformClick())
            Assert.True(_с.На(Function() индикатор.Visible))
            Assert.Equal("1", ФайлНастроек.Прочитать("ПроверкаСвязи"))
            Сеанс.Ждать(Function() _с.На(Function() индикатор.ToolTipText.Contains("Сервер отвечает.")), 30)
            ' The fill colour is compared only after the tooltip reports an answer, so it is the
            ' colour of a successful check.
            Assert.Equal(Color.FromArgb(&H2E, &H8B, &H57), _с.На(Function() индикатор.Заливка.Value))

            ' The click and the tooltip read happen inside one delegate, so the "checking" text is
            ' caught before any later update replaces it.
            Assert.Contains("Идёт проверка…", _с.На(Function()
                                                      индикатор.PerformClick()
                                                      Return индикатор.ToolTipText
                                                  End Function))
            Сеанс.Ждать(Function() _с.На(Function() Not индикатор.ToolTipText.Contains("Идёт проверка…")), 30)
            ' When the manual check ends, the tooltip must again report that the server answered.
            Assert.Contains("Сервер отвечает.", _с.На(Function() индикатор.ToolTipText))
        Finally
            ' The option is clicked only if it is still checked. This leaves it off whether the
            ' test failed before or after turning it on.
            _с.На(Sub() If пункт.Checked Then пункт.PerformClick())
        End Try
        ' These checks run after Finally: switching off must hide the indicator and store "0".
        Assert.False(_с.На(Function() индикатор.Visible))
        Assert.Equal("0", ФайлНастроек.Прочитать("ПроверкаСвязи"))
    End Sub

    <Fact>
    Public Sub ОформлениеЗапоминаетВыбранныеШрифтыИЦветаИПрименяетКОкнам()
        ' The raw file text is kept so that ВернутьНастройки restores exactly what was on disk,
        ' including the keys the dialog rewrites.
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        Настройки.Default.ШрифтОтчФормы = New Font("DejaVu Sans", 14)
        Настройки.Default.ЦветСинтаксиса = Color.Blue
        Настройки.Default.ШрифтЖурнала = New Font("DejaVu Sans", 14)
        ' The non-default 14 pt fonts and blue colour are set before the windows open. The later
        ' reset to defaults is then a visible change in each window.
        Dim отчёт = ОткрытьОтчёт("R ШРИФТ")
        Try
            ' Ячейки журнала (их шрифт под Mono — из стилей ячеек сетки) — шрифтом журнала.
            _с.На(Sub() _с.Главное.ОперацииToolStripMenuItem.PerformClick())
            ' Waits for an operations journal whose grid already has rows, because the font is
            ' read from the cell in row 0, column 0.
            Dim журнал = _с.Окно(Of ЖурОпераций)(Function(ж) ж.ГлавПанельЖурналаОпераций.Controls.OfType(Of DataGridView)().Any(Function(с) с.RowCount > 0))
            ' Kept as a lambda rather than a value, so each call reads the cell font again before
            ' and after the dialog.
            Dim ячейка = Function() _с.На(Function() журнал.ГлавПанельЖурналаОпераций.Controls.OfType(Of DataGridView)().Single().Rows(0).Cells(0).InheritedStyle.Font)
            ' Fonts are compared by name and by size as a string; a size of 14 gives "14".
            Assert.Equal({"DejaVu Sans", "14"}, {ячейка().Name, ячейка().Size.ToString()})
            Dim ширинаСуммы = Function() _с.На(Function() журнал.ГлавПанельЖурналаОпераций.Controls.OfType(Of DataGridView)().Single().Columns(3).Width)
            ' Width of the column at index 3 under the 14 pt font, kept for comparison after the
            ' font shrinks.
            Dim ширинаПри14 = ширинаСуммы()
            ' The click is queued with BeginInvoke because the dialog is modal: a direct click
            ' would not return until the dialog closed, and the test needs to operate the dialog
            ' meanwhile.
            _с.Главное.BeginInvoke(New MethodInvoker(Sub() Опция("Оформление…").PerformClick()))
            Dim окно = _с.Окно(Of Form)(Function(ф) ф.Text = "Оформление")
            ' Resets every choice to its default and confirms through the form's AcceptButton,
            ' both in one delegate.
            _с.На(Sub()
                      окно.Controls.OfType(Of Button)().First(Function(к) к.Text = "По умолчанию").PerformClick()
                      CType(окно.AcceptButton, Button).PerformClick()
                  End Sub)
            Сеанс.Ждать(Function() _с.На(Function() окно.IsDisposed))
            ' Reads the file straight from disk as a map from each Настройка element's ключ
            ' attribute to its text. ToDictionary throws if a key appears twice.
            Dim файл = XElement.Load(ФайлНастроек.Путь).Elements("Настройка").ToDictionary(Function(н) CStr(н.Attribute("ключ")), Function(н) н.Value)
            ' «По умолчанию» — Courier New (под Mono его заменяет моноширинный шрифт системы).
            Dim моно = New Font("Courier New", 9).Name
            ' The defaults differ by window: 9 pt for report forms and 8 pt for the journal.
            Assert.Equal(моно & ", 9pt", файл("ШрифтОтчФормы"))
            Assert.Equal(моно & ", 8pt", файл("ШрифтЖурнала"))
            ' Compared with ToArgb because Color equality also compares the colour's name, and a
            ' FromArgb value is not equal to a named colour with the same channels.
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), Настройки.Default.ЦветСинтаксиса.ToArgb())
            ' The first ListBox anywhere inside the already open report must have switched to the
            ' default font.
            Assert.Equal(моно, _с.На(Function() Вложенные(Of ListBox)(отчёт).First().Font.Name))
            Assert.Equal({моно, "8"}, {ячейка().Name, ячейка().Size.ToString()})
            ' Колонки подогнаны под новый шрифт, как при перечитывании журнала.
            Assert.True(ширинаСуммы() < ширинаПри14)
        Finally
            ВернутьНастройки(файлДо)
        End Try
    End Sub

    <Fact>
    Public Sub ОпределениеКлавишиСтавитКнопкуМакросаИAltFЕгоВыполняет()
        ' Key definitions saved by the dialog land in the settings file, and Finally writes this
        ' text back.
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        Try
            ' Queued with BeginInvoke because the key-definitions dialog is modal.
            _с.Главное.BeginInvoke(New MethodInvoker(Sub() Опция("Определения клавиш…").PerformClick()))
            Dim диалог = _с.Окно(Of Form)(Function(ф) ф.Text = "Определения клавиш")
            _с.На(Sub()
                      ' Single requires exactly one grid in the dialog. Row 0 then receives the
                      ' number "1", the caption "Запросы" and the command "LW".
                      Dim таблица = диалог.Controls.OfType(Of DataGridView)().Single()
                      ' Правка, открытая при входе в таблицу, — на второй строке, чтобы OK не затёр первую.
                      таблица.CurrentCell = таблица.Rows(1).Cells(1)
                      таблица.Rows(0).Cells(0).Value = "1"
                      таблица.Rows(0).Cells(1).Value = "Запросы"
                      таблица.Rows(0).Cells(2).Value = "LW"
                      ' Clicking OK saves the rows. The toolbar is read only after the dialog has
                      ' been disposed.
                      CType(диалог.AcceptButton, Button).PerformClick()
                  End Sub)
            Сеанс.Ждать(Function() _с.На(Function() диалог.IsDisposed))
            ' Exactly one macro button must exist after saving, and its caption must come from row
            ' 0.
            Dim кнопка = _с.На(Function() _с.Главное.ПанельИнструментов.Items.OfType(Of КнопкаМакроса)().Single())
            Assert.Equal("Запросы", _с.На(Function() кнопка.Text))

            ' Alt+F1 без определения ничего не открывает: окно запросов — от макроса.
            _с.На(Sub() Клавиша(Keys.Alt Or Keys.F1))
            ' The window opened by Alt+F1 is kept, so the next check can demand a different
            ' instance.
            Dim запросы = _с.Окно(Of ЗапросыКСерверуФорма)()
            ' Closing this window first means that the query window found after the toolbar click
            ' must be a new one opened by that click.
            _с.На(Sub() запросы.Close())
            _с.На(Sub() кнопка.PerformClick())
            _с.Окно(Of ЗапросыКСерверуФорма)(Function(з) з IsNot запросы)
        Finally
            ВернутьНастройки(файлДо)
            ' Restoring the file does not rebuild the toolbar. ПерестроитьМакросы is called after
            ' ВернутьНастройки, so it sees the restored settings.
            _с.На(Sub() _с.Главное.ПерестроитьМакросы())
        End Try
    End Sub

    <Fact>
    Public Sub ГодБазыПереноситПериодИЗапоминаетсяАНеверныйГодОтклоняется()
        ' The year and both period bounds are saved, because setting the year moves the period and
        ' Finally must put all three back.
        Dim прежний = ГлобДанные.ГодБазы, начало = ГлобДанные.НачальнаяДата, конец = ГлобДанные.КонечнаяДата
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        Dim пункт = Опция("Год базы…")
        Try
            ВвестиГод(пункт, "2024", Nothing)
            Assert.Equal(2024, ГлобДанные.ГодБазы)
            ' Only the year of the period start is replaced; its month and day stay as they were.
            Assert.Equal(New Date(2024, начало.Month, начало.Day), ГлобДанные.НачальнаяДата)
            ' The main window's caption must end with the login, then the year followed by " г.".
            Assert.EndsWith("; ADMIN; 2024 г.", _с.На(Function() _с.Главное.Text))
            ' The toolbar field shows the new start date after " с ", using the default
            ' Date-to-String conversion.
            Assert.Equal(" с " & ГлобДанные.НачальнаяДата, _с.На(Function() _с.Главное.НачПериодаПанельИнстрТекстПоле.Text))
            ' The year is also stored in the exchange directory and is read back from there with
            ' ПрочитатьГодБазы.
            Assert.Equal(2024, ПрочитатьГодБазы(ГлобДанные.КатОбмена))

            ' 1899 is one below the allowed range. The OK click is handed over as нажать, so the
            ' refusal text returned by Сообщение lands in отказ.
            Dim отказ As String = Nothing
            ВвестиГод(пункт, "1899", Sub(ок) отказ = _с.Сообщение(Sub() ок.PerformClick()))
            Assert.Equal("Год должен быть числом от 1900 до 2999.", отказ)
            ' A refused year changes nothing, either in ГлобДанные or in the exchange directory.
            Assert.Equal(2024, ГлобДанные.ГодБазы)
            Assert.Equal(2024, ПрочитатьГодБазы(ГлобДанные.КатОбмена))
        Finally
            ВернутьНастройки(файлДо)
            ' ПрименитьГодБазы is called with the saved year; the period bounds are then set back
            ' directly.
            _с.На(Sub() _с.Главное.ПрименитьГодБазы(прежний))
            ГлобДанные.НачальнаяДата = начало : ГлобДанные.КонечнаяДата = конец
        End Try
    End Sub

    <Fact>
    Public Sub ЗабытьИсториюПолейСтираетВведённоеИНедавниеКомандыПослеСогласия()
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        Try
            ПоляВвода.ЗапомнитьЗначение("Счёт", "5001")
            Assert.Equal({"5001"}, ПоляВвода.ПрочитатьИсторию("Счёт"))
            ' Строка запроса предлагает недавние команды; они в меню «Избранное».
            ИзбранноеКоманд.ЗапомнитьНедавнюю("R ТЕСТ")
            _с.На(Sub() _с.Главное.ПерестроитьМенюИзбранного())
            ' Queued because the confirmation is a modal message box.
            _с.Главное.BeginInvoke(New MethodInvoker(Sub() Опция("Забыть историю полей…").PerformClick()))
            ' The message box is found by its runtime type name, since that class is not
            ' referenced directly.
            Dim вопрос = _с.Окно(Of Form)(Function(ф) ф.GetType().Name = "MessageBoxForm")
            ' Setting DialogResult on a modal form closes it with that result, the same as
            ' clicking Yes.
            _с.На(Sub() вопрос.DialogResult = DialogResult.Yes)
            Сеанс.Ждать(Function() _с.На(Function() вопрос.IsDisposed OrElse Not вопрос.Visible))
            ' Both the field history and the recent commands must be empty after agreeing.
            Assert.Empty(ПоляВвода.ПрочитатьИсторию("Счёт"))
            Assert.Empty(ИзбранноеКоманд.ПрочитатьНедавние())
            ' The recent submenu must shrink to a single placeholder item.
            Dim недавние = Пункт(_с.На(Function() _с.Главное.ГлавноеМеню.Items.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = "Избранное")), "Недавние (Список Запросов)")
            Assert.Equal({"(пока пусто)"}, _с.На(Function() недавние.DropDownItems.Cast(Of ToolStripItem)().Select(Function(п) п.Text).ToArray()))
        Finally
            ВернутьНастройки(файлДо)
            ' Rebuilt after the restore, so the menu matches the restored settings again.
            _с.На(Sub() _с.Главное.ПерестроитьМенюИзбранного())
        End Try
    End Sub

    <Fact>
    Public Sub КалькуляторСчитаетСамАИмяСчётаИФункциюИзМенюСпрашиваетУСервера()
        ' Ctrl+F3 reaches the main window's ProcessCmdKey and must open the calculator.
        _с.На(Sub() Клавиша(Keys.Control Or Keys.F3))
        Dim калькулятор = _с.Окно(Of Калькулятор)()
        ' The input is the first writable TextBox; the read-only one holds the result read later.
        Dim ввод = _с.На(Function() калькулятор.Controls.OfType(Of TextBox)().First(Function(т) Not т.ReadOnly))
        Dim история = _с.На(Function() калькулятор.Controls.OfType(Of ListBox)().Single())
        ' The functions menu is a private field, read by reflection so that its items can be
        ' clicked after the "Функции…" button opens it.
        Dim меню = CType(GetType(Калькулятор).GetField("_менюФункций", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(калькулятор), ContextMenuStrip)
        ' Выражение (из меню — как пользователь: «Функции…», затем пункт) и Enter в его поле; результат — когда строка
        ' с ним встала в историю.
        Dim вычислить = Function(выражение As String, изМеню As Boolean)
                            ' The whole input sequence is queued and the test waits on the history
                            ' list, not on the call, so the check works however long the
                            ' evaluation takes.
                            _с.Главное.BeginInvoke(New MethodInvoker(
                                Sub()
                                    ввод.Text = If(изМеню, "", выражение)
                                    If изМеню Then
                                        калькулятор.Controls.OfType(Of Button)().First(Function(к) к.Text = "Функции…").PerformClick()
                                        меню.Items.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text.StartsWith(выражение & " ")).PerformClick()
                                    End If
                                    ' OnKeyDown is protected on Control. It is invoked by
                                    ' reflection with Enter, so the box's KeyDown handlers run as
                                    ' for a real key press.
                                    GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ввод, {New KeyEventArgs(Keys.Enter)})
                                End Sub))
                            Сеанс.Ждать(Function() _с.На(Function() история.Items.Count > 0 AndAlso CStr(история.Items(0)).StartsWith(выражение & "  =  ")))
                            ' The result is read from the read-only box only after the new history
                            ' line has appeared at index 0.
                            Return _с.На(Function() калькулятор.Controls.OfType(Of TextBox)().First(Function(т) т.ReadOnly).Text)
                        End Function
        ' With operator precedence, 2+3*4 gives 14, shown with two decimals.
        Assert.Equal("14.00", вычислить("2+3*4", False))
        Assert.Equal("Касса", вычислить("[n2 50]", False))
        ' The history is newest-first: the bracketed query, evaluated second, is at index 0.
        Assert.Equal({"[n2 50]  =  Касса", "2+3*4  =  14.00"}, _с.На(Function() история.Items.Cast(Of String)().Take(2).ToArray()))

        ' [AK 70] — кредит 70 с начала года по конец периода (декабрь): ноябрьское начисление 40000 + 30000.
        Dim начало = ГлобДанные.НачальнаяДата, конец = ГлобДанные.КонечнаяДата
        ' The calculation here depends on the global period, so the period is set to one month and
        ' restored in Finally whatever the outcome.
        Try
            ГлобДанные.НачальнаяДата = New Date(2026, 12, 1) : ГлобДанные.КонечнаяДата = New Date(2026, 12, 31)
            Assert.Equal("70000.00", вычислить("[AK 70]", True))
        Finally
            ГлобДанные.НачальнаяДата = начало : ГлобДанные.КонечнаяДата = конец
        End Try
    End Sub

    <Fact>
    Public Sub РаскладкаОкон_СписокОкнаАктивируетАНовыеВстаютВРаскладку()
        Dim главное = _с.Главное
        Dim режимы = {главное.МнуВоВесьЭкранToolStripMenuItem, главное.MnuCascadeToolStripMenuItem, главное.MnuTileVToolStripMenuItem, главное.MnuTileHToolStripMenuItem}
        ' First throws if none of the four mutually exclusive layout items is checked. The checked
        ' one is clicked again in Finally.
        Dim прежний = _с.На(Function() режимы.First(Function(п) п.Checked))
        Try
            ' В режиме «во весь экран» новое окно разворачивает главное окно (редактор сам этого не делает).
            _с.На(Sub() главное.МнуВоВесьЭкранToolStripMenuItem.PerformClick())
            ' A new script editor is opened while the full-screen mode is on, and the test waits
            ' until it is maximized.
            _с.На(Sub() главное.РедНовыйToolStripMenuItem.PerformClick())
            Dim редактор = _с.Окно(Of РедакторСкриптов)()
            Сеанс.Ждать(Function() _с.На(Function() редактор.WindowState = FormWindowState.Maximized))
            _с.На(Sub() редактор.Close())

            ' Открытие отчёта перезапускает счёт секунд UptiTimer.
            _с.На(Sub() главное.UptiTimerSumma = 99)
            ' Both reports are opened after the counter is set to 99. Opening must restart the
            ' counter below 99 and leave the timer running.
            Dim а = ОткрытьОтчёт("R ОКНО1"), б = ОткрытьОтчёт("R ОКНО2")
            Assert.True(_с.На(Function() главное.UptiTimerSumma < 99 AndAlso главное.UptiTimer.Enabled))

            ' Cascade leaves both windows normal and at different positions.
            _с.На(Sub() главное.MnuCascadeToolStripMenuItem.PerformClick())
            Assert.True(_с.На(Function() а.WindowState = FormWindowState.Normal AndAlso б.WindowState = FormWindowState.Normal AndAlso а.Location <> б.Location))
            ' A vertical tile puts the windows side by side: same top, different left.
            _с.На(Sub() главное.MnuTileVToolStripMenuItem.PerformClick())
            Assert.True(_с.На(Function() а.Top = б.Top AndAlso а.Left <> б.Left))
            ' A horizontal tile stacks them: same left, different top.
            _с.На(Sub() главное.MnuTileHToolStripMenuItem.PerformClick())
            Assert.True(_с.На(Function() а.Left = б.Left AndAlso а.Top <> б.Top))
            ' Окно, открытое потом, встаёт в ту же раскладку.
            Dim в = ОткрытьОтчёт("R ОКНО3")
            Сеанс.Ждать(Function() _с.На(Function() в.Left = а.Left AndAlso в.Height = а.Height AndAlso {а.Top, б.Top, в.Top}.Distinct().Count() = 3), 5)
            ' Going back to full screen must maximize the active child.
            _с.На(Sub() главное.МнуВоВесьЭкранToolStripMenuItem.PerformClick())
            Сеанс.Ждать(Function() _с.На(Function() главное.ActiveMdiChild.WindowState = FormWindowState.Maximized), 5)

            ' Меню «Окно» перечисляет дочерние окна; выбор окна делает его активным.
            Dim пункты = _с.На(Function()
                                   главное.windowMenu.ShowDropDown()
                                   ' Only ПунктОкна items are counted, so other entries in the
                                   ' Window menu are ignored. Three are expected because the
                                   ' editor was closed earlier.
                                   Return главное.windowMenu.DropDownItems.OfType(Of ПунктОкна)().ToArray()
                               End Function)
            Assert.Equal(3, пункты.Length)
            ' Matched by the ending " " plus the window caption, since the item text carries a
            ' prefix before the caption.
            Dim пунктА = _с.На(Function() пункты.Single(Function(п) п.Text.EndsWith(" " & а.Text)))
            _с.На(Sub()
                      пунктА.PerformClick()
                      главное.windowMenu.HideDropDown()
                  End Sub)
            ' Choosing the item must make а the active MDI child.
            Assert.Same(а, _с.На(Function() главное.ActiveMdiChild))
            Сеанс.Ждать(Function() _с.На(Function() а.WindowState = FormWindowState.Maximized), 5)
        Finally
            ' Clicking the saved item restores the layout mode that was on before the test.
            _с.На(Sub() прежний.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub ПомощьОткрываетФайлВОкнеАОПрограммеЖдётАЗаставкаЗакрываетсяСама()
        ' Помощь ищется рядом с программой; под тестами программа — запускатель xunit.
        Dim рядом = Path.Combine(Application.StartupPath, "PRIBEREX_help.html")
        ' Records whether this test put the file there, so that only a file it copied is deleted
        ' afterwards.
        Dim положили = Not File.Exists(рядом)
        ' The copy comes from src under the project root.
        If положили Then File.Copy(Path.Combine(Сеанс.КореньПроекта(), "src", "PRIBEREX_help.html"), рядом)
        Try
            ' F1 goes through ProcessCmdKey like any other main-window key.
            _с.На(Sub() Клавиша(Keys.F1))
            Dim помощь = _с.Окно(Of ПомощьОкно)()
            ' The help window must be an MDI child of the main window.
            Assert.Same(_с.Главное, _с.На(Function() помощь.MdiParent))
            ' Под Mono у WebBrowser нет движка: адрес (и якорь) не виден, открытый файл — только в поле окна.
            Dim файл = GetType(ПомощьОкно).GetField("_файлПомощи", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The private field _файлПомощи is read by reflection and must hold the path next to
            ' the program.
            Assert.Equal(рядом, _с.На(Function() CStr(файл.GetValue(помощь))))
            ' «Горячие клавиши» ведут в то же окно.
            _с.На(Sub() _с.Главное.ПомощьКлавишиToolStripMenuItem.PerformClick())
            ' Single over all open forms means the hotkeys item must reuse the help window, not
            ' open a second one.
            Assert.Same(помощь, _с.На(Function() Application.OpenForms.OfType(Of ПомощьОкно)().Single()))
        Finally
            If положили Then File.Delete(рядом)
        End Try

        ' Заставка, как при запуске, закрывается сама, а «О программе» (та же заставка без таймера) стоит.
        _с.Главное.BeginInvoke(New MethodInvoker(Sub()
                                                     ' The splash is shown modally from a queued call.
                                                     ' Using disposes it as soon as ShowDialog returns,
                                                     ' which is what the next wait observes.
                                                     Using заставка As New Заставка()
                                                         заставка.ShowDialog()
                                                     End Using
                                                 End Sub))
        ' The first splash must close by itself within the limit of 10 given to Ждать.
        Dim первая = _с.Окно(Of Заставка)()
        Сеанс.Ждать(Function() _с.На(Function() первая.IsDisposed), 10)
        ' "О программе" is queued the same way, because it also shows a modal window.
        _с.Главное.BeginInvoke(New MethodInvoker(Sub() _с.Главное.ПомощьОПрограммеToolStripMenuItem.PerformClick()))
        Dim оПрограмме = _с.Окно(Of Заставка)()
        ' After a 3000 ms pause the window must still be open; it is then closed by the test.
        Threading.Thread.Sleep(3000)
        Assert.True(_с.На(Function() оПрограмме.Visible AndAlso Not оПрограмме.IsDisposed))
        _с.На(Sub() оПрограмме.Close())
    End Sub

    ''' <summary>
    ''' Выход (Alt+X). Закрыть общее главное окно нельзя — на нём сеанс всех тестов: закрытие отменяет обработчик теста,
    ''' подписанный после программы, так что её FormClosing отрабатывает как при выходе; обработчик FormClosed зовётся сам.
    ''' </summary>
    <Fact>
    Public Sub ВыходЗапоминаетПериодИОкноАЗакрытиеСтираетОтветы()
        Dim главное = _с.Главное
        ' The main window's bounds are saved before being forced to 20, 30, 1000, 700, and Finally
        ' restores them.
        Dim прежнее = _с.На(Function() главное.Bounds)
        Dim начало = ГлобДанные.НачальнаяДата, конец = ГлобДанные.КонечнаяДата
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        ' «Формы на Сервере» держат файл ответа до закрытия окна.
        Dim было = Directory.GetFiles(_с.Обмен, "*.OUT")
        ' Only .OUT files that did not exist before the request are kept, so ответы holds the
        ' answer files created by this request.
        _с.На(Sub() главное.ФормыНаСервереГлМеню.PerformClick())
        Dim отчёт = _с.Окно(Of ОтчФорма)(Function(о) о.СтрокиДляЭкспорта().Count > 0)
        Dim ответы = Directory.GetFiles(_с.Обмен, "*.OUT").Except(было).ToArray()
        Assert.NotEmpty(ответы)
        ' Kept in a variable so the same delegate instance can be removed with RemoveHandler.
        Dim отмена As FormClosingEventHandler = Sub(о, а) а.Cancel = True
        Try
            ГлобДанные.НачальнаяДата = New Date(2026, 2, 3) : ГлобДанные.КонечнаяДата = New Date(2026, 3, 4)
            ' The window is made Normal first, so the new Bounds apply to the shown window and the
            ' exit saves exactly these numbers.
            _с.На(Sub()
                      главное.WindowState = FormWindowState.Normal
                      главное.Bounds = New Rectangle(20, 30, 1000, 700)
                      ' The handler is added and removed around the single exit click, so it
                      ' cancels only this close.
                      AddHandler главное.FormClosing, отмена
                      главное.ExitToolStripMenuItem.PerformClick()
                      RemoveHandler главное.FormClosing, отмена
                  End Sub)
            ' The cancelled exit leaves the main window visible and the report open.
            Assert.True(_с.На(Function() главное.Visible AndAlso Not отчёт.IsDisposed))
            Dim файл = XElement.Load(ФайлНастроек.Путь).Elements("Настройка").ToDictionary(Function(н) CStr(н.Attribute("ключ")), Function(н) н.Value)
            ' The period is stored as year-month-day strings and the geometry as plain integers,
            ' under the six keys listed.
            Assert.Equal({"2026-02-03", "2026-03-04", "20", "30", "1000", "700"},
                         {"НачалоПериода", "КонецПериода", "ЛевГлОкна", "ВерхГлОкна", "ШирГлОкна", "ВысГлОкна"}.Select(Function(к) файл(к)))

            ' Обработчик FormClosed программы (событие целиком Mono не даёт: оно вынимает окно из OpenForms).
            GetType(Main).GetMethod("MainForm_FormClosed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(главное, {главное, New FormClosedEventArgs(CloseReason.UserClosing)})
            ' After the handler runs, every answer file recorded earlier must be gone.
            Assert.All(ответы, Sub(о) Assert.False(File.Exists(о)))
        Finally
            ГлобДанные.НачальнаяДата = начало : ГлобДанные.КонечнаяДата = конец
            ' The saved bounds are restored, undoing the forced rectangle.
            _с.На(Sub() главное.Bounds = прежнее)
            ВернутьНастройки(файлДо)
        End Try
    End Sub

    <Fact>
    Public Sub ЧасыИдутАИспорченныйФайлНастроекДаётУведомление()
        ' The clock is the ToolStripLabel in the main menu with this exact tooltip.
        Dim часы = _с.На(Function() _с.Главное.ГлавноеМеню.Items.OfType(Of ToolStripLabel)().Single(Function(м) м.ToolTipText = "Текущая дата и время компьютера"))
        Dim было = _с.На(Function() часы.Text)
        ' Expected format: two word characters, a dd.MM.yyyy date, two spaces, then hh:mm:ss.
        Assert.Matches("^\w\w \d\d\.\d\d\.\d{4}  \d\d:\d\d:\d\d$", было)
        Сеанс.Ждать(Function() _с.На(Function() часы.Text) <> было, 3)

        ' Испорченный файл настроек при запуске: сообщение о чтении и уведомление при показе главного окна.
        Dim файлДо = File.ReadAllText(ФайлНастроек.Путь)
        ' The file is cut off inside an attribute, so it is not valid XML.
        File.WriteAllText(ФайлНастроек.Путь, "<Настройки><Настройка ключ=")
        ' Clearing the cache after the write makes the next access read the broken file.
        GetType(ФайлНастроек).GetField("_значения", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Try
            ' The message must start with the full path of the file, followed by "не прочитан (".
            Assert.StartsWith("Файл настроек " & ФайлНастроек.Путь & " не прочитан (", ФайлНастроек.СообщениеОЧтении)
            ' Shown главного окна уже был — зовём его обработчик программы.
            _с.На(Sub() GetType(Main).GetMethod("MainForm_Activated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_с.Главное, {_с.Главное, EventArgs.Empty}))
            ' The notification must appear after the Activated handler is invoked.
            Dim плашка = _с.Окно(Of ПлашкаУведомления)()
            ' Exactly two labels are expected: the title "Настройки клиента" and the same read
            ' message.
            Assert.Equal({"Настройки клиента", ФайлНастроек.СообщениеОЧтении}, _с.На(Function() плашка.Controls.OfType(Of Label)().Select(Function(н) н.Text).ToArray()))
        Finally
            ' _сообщение is cleared directly because ВернутьНастройки resets only _значения.
            GetType(ФайлНастроек).GetField("_сообщение", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
            ВернутьНастройки(файлДо)
        End Try
    End Sub

    ' «Опции → Год базы…»: в окне ввода (под Mono это форма) набирает год и жмёт OK — сам или через нажать(OK).
    Private Sub ВвестиГод(пункт As ToolStripMenuItem, год As String, нажать As Action(Of Button))
        ' Queued because the year dialog is modal.
        _с.Главное.BeginInvoke(New MethodInvoker(Sub() пункт.PerformClick()))
        Dim ввод = _с.Окно(Of Form)(Function(ф) ф.Text = "Год базы")
        Dim ок = _с.На(Function()
                           ввод.Controls.OfType(Of TextBox)().Single().Text = год
                           Return ввод.Controls.OfType(Of Button)().First(Function(к) к.Text = "OK")
                       End Function)
        ' Nothing means a plain click; otherwise нажать clicks OK, which lets the caller capture a
        ' refusal.
        If нажать Is Nothing Then _с.На(Sub() ок.PerformClick()) Else нажать(ок)
        Сеанс.Ждать(Function() _с.На(Function() ввод.IsDisposed OrElse Not ввод.Visible))
    End Sub
End Class
