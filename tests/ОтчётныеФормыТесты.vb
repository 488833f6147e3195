Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' Отчётные формы и их задания: оборотный баланс, формы на Сервере и на клиенте, вопросы и управляющие строки
''' формы, запись в файл, окно запросов, ссылки на форму, избранное, время ожидания и плашка ожидания, клавиши
''' главного окна. Всё против стенд-сервера сеанса.
''' </summary>
<Collection("Программа")>
Public Class ОтчётныеФормыТесты
    ''' <summary>
    ''' Holds the Сеанс passed in; every helper and test below works through it.
    ''' </summary>
    Private ReadOnly с As Сеанс

    ''' <summary>
    ''' xunit builds a new instance for each test, so Вернуть runs before every test in this class.
    ''' </summary>
    Public Sub New(сеанс As Сеанс)
        с = сеанс
        с.Вернуть()
    End Sub

#Region "Как пользователь"
    ' Клавиша, как её разносит цикл сообщений: ProcessCmdKey окон, затем WM_KEYDOWN самому элементу.
    Private Sub Нажать(элемент As Control, клавиша As Keys)
        с.На(Sub()
                 элемент.FindForm().Activate()
                 элемент.Focus()
                 ' The key is sent to the control's own handle with the value exactly as given;
                 ' the tests pass plain keys such as Enter, Space, Q, Down and F5.
                 Dim м = Message.Create(элемент.Handle, &H100, New IntPtr(клавиша), IntPtr.Zero)
                 ' PreProcessControlMessage runs the same preprocessing as the message loop. When
                 ' it consumes the key, WndProc is skipped, so the key is not handled twice.
                 If элемент.PreProcessControlMessage(м) = PreProcessControlState.MessageProcessed Then Return
                 ' WndProc is protected and is invoked by reflection. It delivers the keydown to
                 ' the control's own handlers.
                 GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(элемент, New Object() {м})
             End Sub)
    End Sub

    ' Сочетание клавиш главного окна: его ProcessCmdKey (модификаторы в сообщение не кладутся).
    Private Function КлавишаГлавного(клавиши As Keys) As Boolean
        ' Only the key-code bits go into WParam, as in Нажать, but with a different message code.
        Dim м = Message.Create(с.Главное.Handle, &H104, New IntPtr(клавиши And Keys.KeyCode), IntPtr.Zero)
        ' Returns the Boolean from ProcessCmdKey. КлавишиAltF... asserts it is True for each Alt+F
        ' key.
        Return CBool(GetType(Main).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(с.Главное, New Object() {м, клавиши}))
    End Function

    ' Отчётная форма (не наследник), у которой выполнилось условие; ищется среди всех открытых.
    Private Function Отчёт(условие As Func(Of ОтчФорма, Boolean), Optional секунд As Integer = 20) As ОтчФорма
        ' Waits for up to секунд, 20 by default. The exact type check excludes derived form types,
        ' and LastOrDefault takes the last match in OpenForms order.
        Dim найдено As ОтчФорма = Nothing
        Сеанс.Ждать(Function() с.На(Function()
                                        найдено = Application.OpenForms.OfType(Of ОтчФорма)().LastOrDefault(
                                            Function(ф) ф.GetType() Is GetType(ОтчФорма) AndAlso Not ф.IsDisposed AndAlso условие(ф))
                                        Return найдено IsNot Nothing
                                    End Function), секунд)
        Return найдено
    End Function

    ' Форма с этим запросом, когда её список заполнен.
    Private Function Отчёт(запрос As String) As ОтчФорма
        ' A form matches only once its export lines are non-empty, so callers always get a filled
        ' form.
        Return Отчёт(Function(ф) ф.ЗапросДляОтчФормы = запрос AndAlso ф.СтрокиДляЭкспорта().Count > 0)
    End Function

    Private Function Текст(элемент As Control) As String
        Return с.На(Function() элемент.Text)
    End Function

    Private Function СтрокиФормы(форма As ОтчФорма) As List(Of String)
        Return с.На(Function() форма.СтрокиДляЭкспорта())
    End Function

    ' Элемент окна по имени, когда он появится.
    Private Function Элемент(Of T As Control)(окно As Form, имя As String) As T
        ' Controls.Find with True searches nested controls by Name. When several share a name, the
        ' last one found is taken.
        Dim найдено As T = Nothing
        Сеанс.Ждать(Function() с.На(Function()
                                        найдено = окно.Controls.Find(имя, True).OfType(Of T)().LastOrDefault()
                                        Return найдено IsNot Nothing
                                    End Function))
        Return найдено
    End Function

    ' Список строк отчётной формы.
    Private Function Список(форма As Form) As ListBox
        ' Every report form's list is the control named ListBoxОтчетнойФормы.
        Return Элемент(Of ListBox)(форма, "ListBoxОтчетнойФормы")
    End Function

    ' Ставит курсор на первую строку, начинающуюся так.
    Private Function ВыбратьСтроку(строки As ListBox, начало As String) As String
        Return с.На(Function()
                        строки.SelectedIndex = строки.Items.Cast(Of Object)().ToList().FindIndex(Function(х) х.ToString().StartsWith(начало))
                        Return строки.SelectedItem.ToString()
                    End Function)
    End Function

    ' «OK» вопроса формы.
    Private Sub НажатьOK(форма As ОтчФорма)
        с.На(Sub() CType(форма.ReportPanel.Controls.Find("_вводОК", False).Single(), Button).PerformClick())
    End Sub

    Private Function ПунктМеню(меню As ToolStripMenuItem, текст As String) As ToolStripMenuItem
        ' Like Пункт in ОпцииИОкнаТесты, but the lookup is done through с.На.
        Return с.На(Function() меню.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = текст))
    End Function
#End Region

    <Fact>
    Public Sub ОборотныйБалансПоказываетСчетаАПослеСменыПериодаПробелЗапрашиваетЕгоЗаново()
        с.На(Sub() с.Главное.ОборотныйБалансToolStripMenuItem.PerformClick())
        ' Вид баланса уже в запросе (·1· — по синтетическим счетам): вопроса нет, сразу таблица.
        Dim баланс = Отчёт("R __sys001 ·1·")
        ' Row 0 is the table header; the remaining checks look at the rows for account 50 and the
        ' totals row.
        Dim строки = СтрокиФормы(баланс)
        Assert.StartsWith(" Счёт  │Наименование", строки(0))
        Assert.Contains(строки, Function(стр) стр.StartsWith("50    │Касса  "))
        Assert.Contains(строки, Function(стр) стр.StartsWith("      │Итого  "))
        ' Subaccount rows such as 5001 must be absent from this balance.
        Assert.DoesNotContain(строки, Function(стр) стр.StartsWith("5001"))
        ' The help text is kept to prove later that the reopened form covers a different period.
        Dim подсказка = Текст(баланс.HelpLabel)
        Assert.StartsWith("Оборотный баланс за ", подсказка)

        ' Другой период («Период», быстрый выбор): форма помечена «Период изменен», Пробел запрашивает её заново.
        Dim начало = ГлобДанные.НачальнаяДата, конец = ГлобДанные.КонечнаяДата
        Try
            с.Главное.BeginInvoke(New MethodInvoker(Sub() с.Главное.PeriodToolStripButton.PerformClick()))
            Dim период = с.Окно(Of ОтчПериод)()
            с.На(Sub()
                     ' Picks a quick choice that surely differs: month if the current period spans
                     ' more than 40 days, otherwise year. The new period therefore never equals
                     ' the old one.
                     If (конец - начало).TotalDays > 40 Then период.БыстроМесяцButton.PerformClick() Else период.БыстроГодButton.PerformClick()
                     период.ПодтвердитьButton.PerformClick()
                 End Sub)
            ' Changing the period must mark the open form as stale through its Обновить caption.
            Assert.Equal("Период изменен", с.На(Function() баланс.Обновить.Text))
            Нажать(Список(баланс), Keys.Space)
            ' Space must open a new instance with the same query and filled lines, and the old
            ' instance must be disposed.
            Dim новый = Отчёт(Function(ф) ф IsNot баланс AndAlso ф.ЗапросДляОтчФормы = "R __sys001 ·1·" AndAlso ф.СтрокиДляЭкспорта().Count > 0)
            Assert.True(с.На(Function() баланс.IsDisposed))
            Assert.StartsWith("Оборотный баланс за ", Текст(новый.HelpLabel))
            ' The help text names the period, so it must differ from the one saved before.
            Assert.NotEqual(подсказка, Текст(новый.HelpLabel))
        Finally
            ГлобДанные.НачальнаяДата = начало : ГлобДанные.КонечнаяДата = конец
        End Try
    End Sub

    <Fact>
    Public Sub ФормыНаСервереEnterОткрываетФормуСтрокиАПустойОтветНеОшибка()
        с.На(Sub() с.Главное.ФормыНаСервереГлМеню.PerformClick())
        ' The query "F" lists the forms stored on the server.
        Dim формы = Отчёт("F")
        Assert.Contains(СтрокиФормы(формы), Function(стр) стр.StartsWith("ОСТАТКИ    Остатки и обороты по субсчетам"))
        ' Enter, когда ни одна строка не выделена, ничего не открывает.
        Dim строкиФорм = Список(формы)
        с.На(Sub() строкиФорм.SelectedIndex = -1)
        Нажать(строкиФорм, Keys.Enter)
        ВыбратьСтроку(строкиФорм, "ОСТАТКИ")
        Нажать(строкиФорм, Keys.Enter)
        ' R ОСТАТКИ спрашивает счёт (Q-A) с наименованием; пустой ответ — сам счёт вопроса.
        Dim остатки = Отчёт(Function(ф) ф.ЗапросДляОтчФормы = "R ОСТАТКИ" AndAlso ф.Controls.Find("КодСчета0", True).Any())
        ' Label0 shows the question's account together with its name.
        Assert.Equal("62 Покупатели", Текст(Элемент(Of Label)(остатки, "Label0")))
        Нажать(Элемент(Of ComboBox)(остатки, "КодСчета0"), Keys.Enter)
        Dim даНет = Элемент(Of ComboBox)(остатки, "ДаНетComboBox1")
        Assert.Equal("С оборотами за период", Текст(Элемент(Of Label)(остатки, "Label1")))
        Нажать(даНет, Keys.Enter)
        ' The empty account answer leaves a blank between the first two · separators, and the yes
        ' answer is sent as 1.
        Dim строки = СтрокиФормы(Отчёт("R ОСТАТКИ · ·1·"))
        Assert.StartsWith(" Субсчета счёта 62 Покупатели за ", строки(0))
        ' The two subaccounts come in order and are compared by their first five characters.
        Assert.Equal({"6201 ", "6202 "}, строки.Skip(1).Select(Function(стр) стр.Substring(0, 5)))
        ' Each row has five │ separators, so Split gives six cells.
        Assert.Equal(6, строки(1).Split("│"c).Length)
    End Sub

    <Fact>
    Public Sub ВопросыФормыВсехВидовОтвечаютсяИОтчётСтроитсяПоОтветам()
        с.На(Sub() Call (New ОтчФорма With {.ЗапросДляОтчФормы = "R ДЕМО", .MdiParent = с.Главное}).Show())
        ' Waits until the first question's control, ComboBox0, exists.
        Dim форма = Отчёт(Function(ф) ф.ЗапросДляОтчФормы = "R ДЕМО" AndAlso ф.Controls.Find("ComboBox0", True).Any())
        ' Q-M: пункты в порядке меню, ответ — номер пункта.
        Dim меню = Элемент(Of ComboBox)(форма, "ComboBox0")
        Assert.Equal("Что показать", Текст(Элемент(Of Label)(форма, "Label0")))
        ' The menu items are compared with their order; selecting index 1 picks the second item.
        Assert.Equal({"Сальдо на конец периода", "Обороты за период"}, с.На(Function() меню.Items.Cast(Of String)().ToArray()))
        с.На(Sub() меню.SelectedIndex = 1)
        НажатьOK(форма)
        ' Q-S: строка с текстом по умолчанию.
        Dim строка = Элемент(Of TextBox)(форма, "TextBox1")
        Assert.Equal("Остатки по счёту", Текст(строка))
        ' Q (Й) в поле ответа — буква ответа, не правка вопросов формы.
        Нажать(строка, Keys.Q)
        ' Q typed into the answer box must not open the panel for editing the form's questions.
        Assert.Empty(с.На(Function() форма.Controls.Find("ПанельВопросовПовторно", True)))
        с.На(Sub() строка.Text = "Касса за год")
        ' Без ответа Сервера (каталога обмена нет) ответ не остаётся в запросе, и повторный Enter не удваивает его.
        Dim каталог = ГлобДанные.КатОбмена
        ГлобДанные.КатОбмена = каталог & "нет" & Path.DirectorySeparatorChar
        Try
            ' Сообщение returns the message shown during the Enter press, and it must report the
            ' missing answer.
            Assert.StartsWith("Нет ответа сервера на дозапрос формы.", с.Сообщение(Sub() Нажать(строка, Keys.Enter)))
        Finally
            ГлобДанные.КатОбмена = каталог
        End Try
        Сеанс.Ждать(Function() с.На(Function() Not форма.ЗапросДляОтчФормы.Contains("Касса за год")))
        Нажать(строка, Keys.Enter)
        ' Q-R: число.
        Dim число = Элемент(Of TextBox)(форма, "DigitBox2")
        ' The number field starts at "1" and is changed to 3, which becomes the multiplier.
        Assert.Equal("1", Текст(число))
        с.На(Sub() число.Text = "3")
        Нажать(число, Keys.Enter)
        ' Q-Y: «Да» уходит единицей.
        Нажать(Элемент(Of ComboBox)(форма, "ДаНетComboBox3"), Keys.Enter)
        ' Q-A: счёт с наименованием; ↓ открывает выбор субсчёта (R 50), Enter в нём отдаёт субсчёт вопросу.
        Dim счёт = Элемент(Of ComboBox)(форма, "КодСчета4")
        ' Label4 shows the default account of the question with its name.
        Assert.Equal("50 Касса", Текст(Элемент(Of Label)(форма, "Label4")))
        Нажать(счёт, Keys.Down)
        ' Waits for the subaccount chooser to hold more than one line.
        Dim выбор = с.Окно(Of ВыборСчета)(Function(в) в.СтрокиДляЭкспорта().Count > 1)
        ' The balance is the text after the last │ of row 5002, parsed with NumberStyles.Number so
        ' a thousands separator and a decimal point are accepted.
        Dim сальдо = Decimal.Parse(ВыбратьСтроку(Список(выбор), "5002").Split("│"c).Last(), NumberStyles.Number, CultureInfo.InvariantCulture)
        Нажать(Список(выбор), Keys.Enter)
        Сеанс.Ждать(Function() с.На(Function() выбор.IsDisposed))
        ' Enter in the chooser must write the chosen subaccount back into the question's combo
        ' box.
        Assert.Equal("5002", Текст(счёт))
        НажатьOK(форма)

        ' Отчёт по ответам: заголовок из строки и счёта, обороты (пункт 2), сальдо (да) со множителем 3.
        Dim строки = СтрокиФормы(Отчёт("R ДЕМО ·2·Касса за год·3·1·5002·"))
        Assert.StartsWith(" Касса за год: счёт 5002 Касса магазина, период ", строки(0))
        Assert.Contains(строки, Function(стр) стр.StartsWith("5002 │Касса магазина") AndAlso стр.Contains("│ дебет "))
        ' Takes the text after "│ сальдо " on the only line containing it; Single fails if there
        ' are none or several.
        Dim итог = строки.Single(Function(стр) стр.Contains("│ сальдо ")).Split({"│ сальдо "}, StringSplitOptions.None)(1)
        ' If row 5002 showed 100.00 in the chooser, the report must show 300.00.
        Assert.Equal(3 * сальдо, Decimal.Parse(итог, NumberStyles.Number, CultureInfo.InvariantCulture))
        ' Строка ■ — подсказка формы, не строка списка.
        Assert.Equal("Enter - субсчета, F5 - операции по счёту за период", Текст(форма.HelpLabel))
        ' The ■ line becomes the help label and must not appear among the list's lines.
        Assert.DoesNotContain(строки, Function(стр) стр.StartsWith("■"))
        ' N:ENTER:R #0 — Enter на строке открывает форму её счёта.
        ВыбратьСтроку(Список(форма), "5002 │")
        Нажать(Список(форма), Keys.Enter)
        Assert.StartsWith("5002  │Касса магазина", СтрокиФормы(Отчёт("R 5002"))(1))
        ' Q в списке формы открывает правку её вопросов.
        Нажать(Список(форма), Keys.Q)
        ' In the list itself, Q must open the question-editing panel.
        Assert.NotEmpty(с.На(Function() форма.Controls.Find("ПанельВопросовПовторно", True)))
    End Sub

    <Fact>
    Public Sub ФормаНаКлиентеВыполняетсяСервером_ЕёУправляющиеСтрокиРаботают()
        ' Имя в нижнем регистре, как пишет редактор: на Linux регистр имени файла различается.
        Dim путь = Path.Combine(ФайлНастроек.РабочийКаталог, "касса.rpt")
        ' The lines cover each directive the test checks: a "*" title, a title containing [n2 50],
        ' N:AUTO:, a bare N:, N:ENTER: with #1, N:F5:#CLOSE, two data rows and a ■ help line.
        File.WriteAllLines(путь, {"* Субсчета кассы", " Субсчета кассы: [n2 50]", "N:AUTO:A 19 1901 НДС по материалам", "N:R 62",
                                 "N:ENTER:R #1", "N:F5:#CLOSE", "5001│Касса основная", "5002│Касса магазина", "■ Enter - субсчёт, F5 - закрыть"},
                           Encoding.GetEncoding(866))
        Try
            с.На(Sub() с.Главное.ФормыНаКлиентеToolStripMenuItem.PerformClick())
            Dim формы = с.Окно(Of ФормыНаКлиенте)()
            Dim перечень = с.На(Function() формы.Controls.OfType(Of ListBox)().Single())
            ' The client-forms list shows the name in upper case, padded, followed by the "*"
            ' title.
            Assert.Equal("КАССА     * Субсчета кассы", ВыбратьСтроку(перечень, "КАССА"))
            Нажать(перечень, Keys.Enter)

            ' G КАССА с текстом формы: строки и подсказка ■.
            Dim касса = Отчёт("G КАССА")
            ' Directive lines and the "*" line are absent, and [n2 50] is replaced by the
            ' account's name.
            Assert.Equal({" Субсчета кассы: Касса", "5001│Касса основная", "5002│Касса магазина"}, СтрокиФормы(касса))
            Assert.Equal("Enter - субсчёт, F5 - закрыть", Текст(касса.HelpLabel))
            ' Голая N: открыла R 62 после заполнения, N:AUTO: однократно завела субсчёт пакетом.
            Assert.Contains(СтрокиФормы(Отчёт("R 62")), Function(стр) стр.StartsWith("6201 "))
            ' A direct query R 19 must now list subaccount 1901.
            Assert.Contains(Запрос_Ответ("R 19", True), Function(стр) стр.StartsWith("1901  │НДС по материалам"))
            ' N:ENTER:R #1 — Enter на строке подставляет её первую ячейку; N:F5:#CLOSE закрывает форму.
            ВыбратьСтроку(Список(касса), "5001")
            Нажать(Список(касса), Keys.Enter)
            Assert.StartsWith("5001  │Касса основная", СтрокиФормы(Отчёт("R 5001"))(1))
            Нажать(Список(касса), Keys.F5)
            Сеанс.Ждать(Function() с.На(Function() касса.IsDisposed))
        Finally
            ' The form file is removed in Finally, so the client-forms list is unchanged for later
            ' tests.
            File.Delete(путь)
        End Try
    End Sub

    <Fact>
    Public Sub ЗаписьВФайлПишетСтрокиОтчётаВВыбраннойКодировке()
        ' Данные, изменённые предыдущим тестом (UPTI), не должны подменить окно отчёта автообновлением посреди записи.
        Dim режим = ГлобДанные.РежимАвтообновления
        ГлобДанные.РежимАвтообновления = 0
        Try
            Dim путь = Path.Combine(с.Корень, "отчёт.txt")
            ' The ready answer starts with the query plus ";" and ends with a ■ line. Only the two
            ' table lines are expected in the file.
            Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Наименование", "50  │Касса", "■ подсказка"}
            с.На(Sub() Call (New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = с.Главное}).Show())
            Dim форма = Отчёт("R ТЕСТ")
            с.Главное.BeginInvoke(New MethodInvoker(Sub()
                                                        форма.Activate()
                                                        с.Главное.ЗаписьВФайлToolStripMenuItem.PerformClick()
                                                    End Sub))
            ' Диалог сохранения: вид файла «Текст UTF-8», имя файла, «Save».
            Dim диалог = с.Окно(Of Form)(Function(ф) ф.Text = "Save As")
            с.На(Sub()
                     ' The exact type check drops ComboBox subclasses. Of the two plain boxes
                     ' left, the one with items is the file type, and the other takes the file
                     ' name.
                     Dim поля = диалог.Controls.OfType(Of ComboBox)().Where(Function(к) к.GetType() Is GetType(ComboBox)).ToList()
                     Dim вид = поля.Single(Function(к) к.Items.Count > 0)
                     вид.SelectedIndex = вид.Items.IndexOf("Текст UTF-8 (*.txt)")
                     поля.Single(Function(к) к IsNot вид).Text = путь
                     диалог.Controls.OfType(Of Button)().Single(Function(к) к.Text = "Save").PerformClick()
                 End Sub)
            Сеанс.Ждать(Function() с.На(Function() Not диалог.Visible AndAlso File.Exists(путь)))
            Dim байты = File.ReadAllBytes(путь)
            ' The file must start with the UTF-8 byte order mark.
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, байты.Take(3).ToArray())
            ' Splitting on CRLF or LF and dropping empty entries makes the check independent of
            ' the line-ending style.
            Assert.Equal({" Счёт│Наименование", "50  │Касса"}, Encoding.UTF8.GetString(байты, 3, байты.Length - 3).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Finally
            ГлобДанные.РежимАвтообновления = режим
        End Try
    End Sub

    <Fact>
    Public Sub ОкноЗапросовОткрываетФормуНабранногоЗапросаСОтветомСервера()
        с.На(Sub() с.Главное.СписокЗапросовГлМеню.PerformClick())
        Dim окно = с.Окно(Of ЗапросыКСерверуФорма)()
        с.На(Sub() окно.окноДляТекстаЗапроса.Text = "a 19 1902 НДС по услугам")
        Нажать(окно.окноДляТекстаЗапроса, Keys.Enter)
        ' Строка директивы уходит Серверу (первая буква заглавной), ответ — в новой форме, запрос — в журнале окна.
        Assert.Equal({"1902 НДС по услугам"}, СтрокиФормы(Отчёт("A 19 1902 НДС по услугам")))
        ' The input box is emptied after sending.
        Assert.Equal("", Текст(окно.окноДляТекстаЗапроса))
        Сеанс.Ждать(Function() с.На(Function() окно.ИсторияЗапросов.Items.Contains("A 19 1902 НДС по услугам")))
    End Sub

    <Fact>
    Public Sub СсылкаНаФормуОткрываетЕёСОтветамиАЗапускПрограммыОтклоняется()
        с.На(Sub() Call (New ОтчФорма With {.ЗапросДляОтчФормы = "R СПРАВКА", .MdiParent = с.Главное}).Show())
        ' Waits until the first question's DigitBox0 exists.
        Dim справка = Отчёт(Function(ф) ф.ЗапросДляОтчФормы = "R СПРАВКА" AndAlso ф.Controls.Find("DigitBox0", True).Any())
        НажатьOK(справка)
        с.На(Sub() Элемент(Of ComboBox)(справка, "ComboBox1").SelectedIndex = 1)
        НажатьOK(справка)
        Элемент(Of TextBox)(справка, "TextBox2")
        НажатьOK(справка)
        ' Answers joined with ·: the default 1000, then 2 for menu index 1, then the text TextBox2
        ' already held.
        Const ссылка = "R СПРАВКА ·1000·2·ИП Петров·"
        Dim строки = СтрокиФормы(Отчёт(ссылка))
        Assert.Contains(строки, Function(стр) стр.StartsWith(" НДС 10%: "))

        ' «Документы» → «Копировать ссылку на форму»: запрос с ответами в буфере обмена.
        с.На(Sub()
                 справка.Activate()
                 ПунктМеню(с.Главное.ДокументыToolStripMenuItem, "Копировать ссылку на форму").PerformClick()
             End Sub)
        ' "Копировать ссылку на форму" must put exactly this query with answers on the clipboard.
        Assert.Equal(ссылка, с.На(Function() Clipboard.GetText()))
        ' «Открыть по ссылке…» подставляет её из буфера и открывает ту же форму без вопросов.
        Dim открыть = ПунктМеню(с.Главное.ДокументыToolStripMenuItem, "Открыть по ссылке…")
        с.Главное.BeginInvoke(New MethodInvoker(Sub() открыть.PerformClick()))
        Dim диалог = с.Окно(Of ОткрытьПоСсылке)()
        Dim поле = с.На(Function() диалог.Controls.OfType(Of TextBox)().Single())
        ' The dialog must be pre-filled from the clipboard.
        Assert.Equal(ссылка, Текст(поле))
        с.На(Sub() CType(диалог.AcceptButton, Button).PerformClick())
        ' The form reopened from the link must show the same lines as the original.
        Assert.Equal(строки, СтрокиФормы(Отчёт(Function(ф) ф IsNot справка AndAlso ф.ЗапросДляОтчФормы = ссылка AndAlso ф.СтрокиДляЭкспорта().Count > 0)))

        ' Ссылка, запускающая программу, отклоняется и не выполняется (под Mono окно при этом закрывается).
        с.Главное.BeginInvoke(New MethodInvoker(Sub() открыть.PerformClick()))
        диалог = с.Окно(Of ОткрытьПоСсылке)(Function(д) Not д.IsDisposed)
        поле = с.На(Function() диалог.Controls.OfType(Of TextBox)().Single())
        с.На(Sub() поле.Text = "> true")
        ' A link starting with ">" must be refused with a message.
        Dim отказ = с.Сообщение(Sub() CType(диалог.AcceptButton, Button).PerformClick())
        Assert.StartsWith("Строка запускает программу на этом компьютере:", отказ)
        ' After the refusal, Ссылка is empty, so nothing is opened.
        Assert.Equal("", с.На(Function() диалог.Ссылка))
        с.На(Sub() If диалог.Visible Then CType(диалог.CancelButton, Button).PerformClick())
    End Sub

    <Fact>
    Public Sub КомандаИзНедавнихВИзбранномВыполняетсяИзМенюАПоискКомандыЗапускаетПунктМеню()
        ' Both favourites settings are saved; Finally writes them back and calls Save.
        Dim избранные = Настройки.Default.ИзбранныеКоманды, недавние = Настройки.Default.НедавниеКоманды
        Const команда = "R СПРАВКА ·500·3·ООО Ромашка·"
        Try
            Настройки.Default.ИзбранныеКоманды = ""
            Настройки.Default.НедавниеКоманды = Сеанс.Логин & vbTab & команда & vbLf
            с.На(Sub() с.Главное.ПерестроитьМенюИзбранного())
            ' The Favourites menu is found by caption after the rebuild.
            Dim меню = с.На(Function() с.Главное.ГлавноеМеню.Items.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = "Избранное"))
            ' Недавняя команда выполняется из меню «Избранное».
            с.На(Sub() ПунктМеню(ПунктМеню(меню, "Недавние (Список Запросов)"), команда).PerformClick())
            ' The command from the recent list must open a form with filled lines.
            Dim справка = Отчёт(команда)
            Assert.Contains(СтрокиФормы(справка), Function(стр) стр.StartsWith(" Без НДС, всего: "))

            ' «Добавить в избранное…» предлагает последнюю команду; под своим названием она — пункт меню.
            с.Главное.BeginInvoke(New MethodInvoker(Sub() ПунктМеню(меню, "Добавить в избранное…").PerformClick()))
            Dim диалог = с.Окно(Of Form)(Function(ф) ф.Text = "Добавить в избранное")
            Dim поля = с.На(Function() диалог.Controls.OfType(Of TextBox)().ToArray())
            ' The first field must offer the last command, and the second field receives the
            ' caption.
            Assert.Equal(команда, с.На(Function() поля(0).Text))
            с.На(Sub()
                     поля(1).Text = "Справка без НДС"
                     CType(диалог.AcceptButton, Button).PerformClick()
                 End Sub)
            Сеанс.Ждать(Function() с.На(Function() меню.DropDownItems.OfType(Of ToolStripMenuItem)().Any(Function(п) п.Text = "Справка без НДС")))
            с.На(Sub() ПунктМеню(меню, "Справка без НДС").PerformClick())
            Отчёт(Function(ф) ф IsNot справка AndAlso ф.ЗапросДляОтчФормы = команда AndAlso ф.СтрокиДляЭкспорта().Count > 0)

            ' «Настроить избранное…»: название, исправленное в таблице, — новое название пункта.
            с.Главное.BeginInvoke(New MethodInvoker(Sub() ПунктМеню(меню, "Настроить избранное…").PerformClick()))
            Dim настройка = с.Окно(Of Form)(Function(ф) ф.Text = "Настроить избранное")
            с.На(Sub()
                     ' BeginEdit(True) selects the cell text, so setting EditingControl.Text
                     ' replaces the caption before AcceptButton saves.
                     Dim таблица = настройка.Controls.OfType(Of DataGridView)().Single()
                     таблица.CurrentCell = таблица.Rows(0).Cells(0)
                     таблица.BeginEdit(True)
                     таблица.EditingControl.Text = "Справка"
                     CType(настройка.AcceptButton, Button).PerformClick()
                 End Sub)
            Сеанс.Ждать(Function() с.На(Function() меню.DropDownItems.OfType(Of ToolStripMenuItem)().Any(Function(п) п.Text = "Справка")))

            ' Ctrl+Q: поиск по словам среди пунктов меню, Enter выполняет выбранный.
            с.Главное.BeginInvoke(New MethodInvoker(Sub() КлавишаГлавного(Keys.Control Or Keys.Q)))
            ' The search window must open for Ctrl+Q, pressed through a queued call.
            Dim поиск = с.Окно(Of ПоискКоманд)()
            Dim строкаПоиска = с.На(Function() поиск.Controls.OfType(Of TextBox)().Single())
            с.На(Sub() строкаПоиска.Text = "оборотный баланс")
            ' Typing the words must already select the matching menu entry, which Enter then runs.
            Assert.Equal("Меню: Документы → Оборотный баланс", с.На(Function() поиск.Controls.OfType(Of ListBox)().Single().SelectedItem.ToString()))
            Нажать(строкаПоиска, Keys.Enter)
            Отчёт("R __sys001 ·1·")
        Finally
            Настройки.Default.ИзбранныеКоманды = избранные : Настройки.Default.НедавниеКоманды = недавние
            Настройки.Default.Save()
            с.На(Sub() с.Главное.ПерестроитьМенюИзбранного())
        End Try
    End Sub

    <Fact>
    Public Sub ВремяОжиданияИзОпцийАПлашкаОжиданияПоказываетНепринятыйЗапросИEscЕгоОтзывает()
        ' The wait time, its setting and the exchange directory are saved together and restored in
        ' Finally.
        Dim прежнее = ГлобДанные.ОжиданСервера, прежняяНастройка = Настройки.Default.ОжиданиеОтветаМс, прежнийКаталог = ГлобДанные.КатОбмена
        Dim время = ПунктМеню(с.Главное.ОпцииToolStripMenuItem, "Время ожидания ответа")
        Dim плашка As ПлашкаОжидания = Nothing
        Try
            ' «Неограниченно» ставит предел, которого ожидание ответа не достигает.
            с.На(Sub() ПунктМеню(время, "Неограниченно").PerformClick())
            ' "Неограниченно" must set Integer.MaxValue.
            Assert.Equal(Integer.MaxValue, ГлобДанные.ОжиданСервера)
            с.На(Sub() ПунктМеню(время, "1 мин").PerformClick())
            ' "1 мин" is 60000 ms, both in memory and in the settings.
            Assert.Equal(60000, ГлобДанные.ОжиданСервера)
            Assert.Equal(60000, Настройки.Default.ОжиданиеОтветаМс)
            ' Only the chosen item may be checked.
            Assert.Equal({"1 мин"}, с.На(Function() время.DropDownItems.OfType(Of ToolStripMenuItem)().Where(Function(п) п.Checked).Select(Function(п) п.Text).ToArray()))

            ' Ответ на вопрос формы ждёт Сервер в потоке окон; каталог обмена больше никто не обслуживает.
            с.На(Sub() Call (New ОтчФорма With {.ЗапросДляОтчФормы = "R СПРАВКА", .MdiParent = с.Главное}).Show())
            Dim справка = Отчёт(Function(ф) ф.ЗапросДляОтчФормы = "R СПРАВКА" AndAlso ф.Controls.Find("DigitBox0", True).Any())
            ' A fresh, empty directory with no server reading it.
            Dim каталог = Path.Combine(с.Корень, "без-сервера") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(каталог)
            ГлобДанные.КатОбмена = каталог
            с.Главное.BeginInvoke(New MethodInvoker(Sub() НажатьOK(справка)))
            плашка = с.Окно(Of ПлашкаОжидания)(секунд:=5)
            ' Label 0 shows the query and label 1 its status.
            Dim надписи = с.На(Function() плашка.Controls.OfType(Of Label)().ToArray())
            ' The status shows the query with the first answer, 1000, and a trailing ·.
            Assert.Equal("Запрос: R СПРАВКА ·1000·", с.На(Function() надписи(0).Text))
            Сеанс.Ждать(Function() с.На(Function() надписи(1).Text.StartsWith("Запрос не принят ")), 10)
            Assert.EndsWith(" — каталог обмена не обслуживается", с.На(Function() надписи(1).Text))
            Assert.Contains("Отозвать (Esc)", с.На(Function() плашка.Controls.OfType(Of Button)().Select(Function(к) к.Text).ToArray()))
            ' Esc отзывает запрос: IN удалён, форма сообщает, что ответа нет.
            Dim сообщение = с.Сообщение(Sub() Application.FilterMessage(Message.Create(с.Главное.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero)))
            Assert.StartsWith("Нет ответа сервера на дозапрос формы.", сообщение)
            ' An empty directory shows that the request file was removed.
            Assert.Empty(Directory.GetFiles(каталог))
            ' Withdrawing the request must also close the waiting notice.
            Assert.True(с.На(Function() плашка.IsDisposed))
        Finally
            ' Не отозванный Esc запрос ждал бы вечно: его прерывает кнопка плашки.
            If плашка IsNot Nothing AndAlso Not с.На(Function() плашка.IsDisposed) Then
                с.Сообщение(Sub() плашка.Controls.OfType(Of Button)().Last().PerformClick())
            End If
            ГлобДанные.ОжиданСервера = прежнее : ГлобДанные.КатОбмена = прежнийКаталог
            Настройки.Default.ОжиданиеОтветаМс = прежняяНастройка
            Настройки.Default.Save()
        End Try
    End Sub

    <Fact>
    Public Sub КлавишиAltFГлавногоОкнаОткрываютСвоиЗадания()
        ' Each Alt key must report handled: F2 opens the journal, F3 the balance, F4 the form list
        ' "F", F7 the client forms, F9 the query window.
        Assert.True(с.На(Function() КлавишаГлавного(Keys.Alt Or Keys.F2)))
        с.Окно(Of ЖурОпераций)()
        Assert.True(с.На(Function() КлавишаГлавного(Keys.Alt Or Keys.F3)))
        Отчёт("R __sys001 ·1·")
        Assert.True(с.На(Function() КлавишаГлавного(Keys.Alt Or Keys.F4)))
        Отчёт("F")
        Assert.True(с.На(Function() КлавишаГлавного(Keys.Alt Or Keys.F7)))
        с.Окно(Of ФормыНаКлиенте)()
        Assert.True(с.На(Function() КлавишаГлавного(Keys.Alt Or Keys.F9)))
        с.Окно(Of ЗапросыКСерверуФорма)()
    End Sub
End Class
