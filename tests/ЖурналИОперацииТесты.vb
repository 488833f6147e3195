Imports System.IO
Imports System.Reflection

''' <summary>Вход, журнал операций, ввод операции деревом видов, период, опции чисел и наблюдение за UPTI.</summary>
<Collection("Программа")>
Public Class ЖурналИОперацииТесты
    ''' <summary>
    ''' Session shared by every test of the «Программа» collection and passed in by the test
    ''' framework. All these tests drive one running client through it, so each test must leave the
    ''' login, period and options as it found them.
    ''' </summary>
    Private ReadOnly с As Сеанс

    ''' <summary>
    ''' The test framework builds a new instance of the class for each test, so Вернуть on the
    ''' shared session runs before every test.
    ''' </summary>
    Public Sub New(сеанс As Сеанс)
        с = сеанс
        с.Вернуть()
    End Sub

#Region "Как пользователь"
    ' Клавиша так, как её проводит окно: ProcessCmdKey от элемента вверх (к главному окну), затем KeyDown
    ' окна (KeyPreview) и элемента. Выполнять на потоке окон.
    Private Shared Sub ПровестиКлавишу(элемент As Control, клавиша As Keys)
        Dim аргументы As Object() = {New Message With {.Msg = &H100}, клавиша}
        ' ProcessCmdKey is protected, so it is called through reflection, with the Message and the
        ' key passed in an argument array. A True result means some control on the way up to the
        ' main window consumed the key; then no KeyDown is raised, just as with a real key press.
        If CBool(GetType(Control).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(элемент, аргументы)) Then Return
        Dim нажатие As New KeyEventArgs(клавиша)
        Dim приНажатии = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' When the key is sent to the form itself (Ctrl+Enter on a field window), the preview step
        ' is skipped so the form's OnKeyDown is not called twice. Otherwise a form with KeyPreview
        ' sees the key first, and if it marks the key Handled the control never gets it.
        Dim окно = элемент.FindForm()
        If окно IsNot элемент AndAlso окно.KeyPreview Then приНажатии.Invoke(окно, {нажатие})
        If Not нажатие.Handled Then приНажатии.Invoke(элемент, {нажатие})
    End Sub

    ' Клавиша без ожидания: она может открыть модальное окно.
    Private Sub Нажать(элемент As Control, клавиша As Keys)
        с.Главное.BeginInvoke(CType(Sub() ПровестиКлавишу(элемент, клавиша), MethodInvoker))
    End Sub

    ''' <summary>
    ''' Every descendant of корень, depth first, each control before its children; корень itself is
    ''' not included. This lets the tests reach text boxes, lists and date pickers without knowing
    ''' how a window nests them.
    ''' </summary>
    Private Shared Function Элементы(корень As Control) As IEnumerable(Of Control)
        Return корень.Controls.Cast(Of Control)().SelectMany(Function(э) {э}.Concat(Элементы(э)))
    End Function

    ' Сетка журнала и её строки «код|сумма|текст|пользователь» — то, что видит пользователь.
    Private Shared Function Сетка(журнал As ЖурОпераций) As DataGridView
        ' Only direct children of the journal's main panel are searched. Nothing means the grid is
        ' not there yet, which Журнал treats as «not loaded».
        Return журнал.ГлавПанельЖурналаОпераций.Controls.OfType(Of DataGridView)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' A missing grid or a closed journal yields no rows instead of an exception, so polling can
    ''' keep calling this while a journal is being replaced. The text cell may hold a line break:
    ''' «…ПКО-1 ■5001 ■6201», vbLf, «Оплата по счёту 12» is the operation text followed by its
    ''' comment.
    ''' </summary>
    Private Function Строки(журнал As ЖурОпераций) As String()
        Return с.На(Function()
                        Dim сетка1 = Сетка(журнал)
                        If сетка1 Is Nothing OrElse журнал.IsDisposed Then Return New String() {}
                        Return сетка1.Rows.Cast(Of DataGridViewRow)().Select(Function(р) String.Join("|",
                            {"КодОпер", "Сумма", "ТекстОперации", "Польз"}.Select(Function(к) CStr(р.Cells(к).Value)))).ToArray()
                    End Function)
    End Function

    ''' <summary>
    ''' A code is the part before the first «|», so it is compared exactly as the grid shows it,
    ''' including group codes such as «KBUH-003…KBUH-006».
    ''' </summary>
    Private Function Коды(журнал As ЖурОпераций) As String()
        Return Строки(журнал).Select(Function(с1) с1.Split("|"c)(0)).ToArray()
    End Function

    ' Журнал, когда он загрузит строки и условие о них выполнится.
    Private Function Журнал(Optional условие As Func(Of String(), Boolean) = Nothing, Optional прежний As ЖурОпераций = Nothing) As ЖурОпераций
        ' Assigned inside the polling lambda, so after the wait it holds the journal from the
        ' last, successful check.
        Dim найден As ЖурОпераций = Nothing
        Сеанс.Ждать(Function()
                        найден = с.На(Function() Application.OpenForms.OfType(Of ЖурОпераций)().LastOrDefault(Function(ж) ж IsNot прежний AndAlso Not ж.IsDisposed AndAlso Сетка(ж) IsNot Nothing))
                        ' Rows are re-read on every check, so a condition such as «no row starts
                        ' with LADM-002» waits out the journal's own reload.
                        Return найден IsNot Nothing AndAlso (условие Is Nothing OrElse условие(Строки(найден)))
                    End Function)
        Return найден
    End Function

    ' Курсор на строку с кодом — щелчок пользователя.
    Private Function Выбрать(журнал As ЖурОпераций, код As String) As DataGridView
        Return с.На(Function()
                        Dim сетка1 = Сетка(журнал)
                        ' First throws when no row has this code, so the test fails at the
                        ' selection rather than at a later key press.
                        Dim строка = сетка1.Rows.Cast(Of DataGridViewRow)().First(Function(р) CStr(р.Cells("КодОпер").Value) = код)
                        сетка1.CurrentCell = строка.Cells("Сумма")
                        ' Setting CurrentCell to the Сумма cell moves the grid's cursor as a click
                        ' would; the grid is returned so that keys can be sent to it.
                        Return сетка1
                    End Function)
    End Function

    ' Ответ на вопрос окна «Вопрос и ответ» с таким заголовком: значение в поле и «Далее».
    Private Sub Ответить(заголовок As String, значение As String)
        ' Windows are told apart by exact title. For example, «Изменить операцию KADM-003:
        ' Комментарий» is the field window's title, a colon and the field name.
        Dim окно = с.Окно(Of ОкноВопроса)(Function(о) о.Visible AndAlso о.Text = заголовок)
        с.На(Sub()
                 Элементы(окно).First(Function(э) TypeOf э Is TextBox OrElse TypeOf э Is ComboBox).Text = значение
                 ' The value goes into the first text box or combo box in the window's tree, and
                 ' AcceptButton is the window's «Далее». The wait that follows, for the window to
                 ' hide, keeps the next Ответить from finding this same window.
                 CType(окно.AcceptButton, Button).PerformClick()
             End Sub)
        Сеанс.Ждать(Function() с.На(Function() Not окно.Visible))
    End Sub

    ' Выбор счёта: строка счёта в списке формы выбора и Enter.
    Private Sub ВыбратьСчёт(запрос As String, счёт As String)
        ' The match needs both the window's query (for example «R @51») and a list line that
        ' starts with the code and a space. The space keeps «51» from matching a line for «5101».
        Dim выбор = с.Окно(Of ВыборСчета)(Function(в) в.ЗапросДляОтчФормы = запрос AndAlso в.СтрокиДляЭкспорта().Any(Function(х) х.StartsWith(счёт & " ")))
        Dim список = с.На(Function()
                              ' The item is selected by index in the first ListBox that holds it.
                              ' Enter is then sent without waiting, since the choice may open the
                              ' next question, and the test waits until the selection form is
                              ' disposed.
                              Dim сп = Элементы(выбор).OfType(Of ListBox)().First(Function(л) л.Items.Cast(Of Object)().Any(Function(х) CStr(х).StartsWith(счёт & " ")))
                              сп.SelectedIndex = сп.Items.Cast(Of Object)().ToList().FindIndex(Function(х) CStr(х).StartsWith(счёт & " "))
                              Return сп
                          End Function)
        Нажать(список, Keys.Enter)
        Сеанс.Ждать(Function() с.На(Function() выбор.IsDisposed))
    End Sub

    ''' <summary>
    ''' Rewrites a file the way Программа.ЗаписатьUpti rewrites UPTI: the existing file is opened
    ''' (FileMode.Open throws if it is gone), truncated and written in ASCII, sharing read, write
    ''' and delete. Whoever watches UPTI therefore sees new contents in the same file rather than a
    ''' deletion.
    ''' </summary>
    Private Shared Sub ПереписатьНаМесте(путь As String, текст As String)
        Using файл As New FileStream(путь, FileMode.Open, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
            Dim байты = Text.Encoding.ASCII.GetBytes(текст)
            файл.SetLength(0)
            файл.Write(байты, 0, байты.Length)
        End Using
    End Sub

    ' Узел дерева видов по пути подписей.
    Private Shared Function Узел(дерево As ДеревоВидов, ParamArray путь As String()) As TreeNode
        ' Walks the tree by node labels, one level at a time. First throws on a missing label, and
        ' an empty path returns Nothing.
        Dim узлы = дерево.ДеревоTreeView.Nodes
        Dim найден As TreeNode = Nothing
        For Each имя In путь
            найден = узлы.Cast(Of TreeNode)().First(Function(у) у.Text = имя)
            узлы = найден.Nodes
        Next
        Return найден
    End Function

    ' Строка окна полей операции (Поле | Значение | Было) и Enter на ней.
    Private Sub ИзменитьПоле(окно As ОкноПолейОперации, поле As String)
        ' Field rows may start with «●» and spaces, which are stripped before comparing with the
        ' field name. Selecting and focusing the row makes Enter act on it, and Enter goes without
        ' waiting because it opens the question window that Ответить then answers.
        Dim список = с.На(Function()
                              Dim сп = Элементы(окно).OfType(Of ListView)().First()
                              Dim строка = сп.Items.Cast(Of ListViewItem)().First(Function(и) и.Text.TrimStart("●"c, " "c) = поле)
                              строка.Selected = True : строка.Focused = True
                              Return сп
                          End Function)
        Нажать(список, Keys.Enter)
    End Sub

    ''' <summary>
    ''' Options items are matched by exact text. The tests treat a click as a toggle: they restore a
    ''' setting by clicking only when its value differs from the saved one.
    ''' </summary>
    Private Function ПунктОпций(текст As String) As ToolStripMenuItem
        Return с.Главное.ОпцииToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = текст)
    End Function

    ' Отчёт, когда в его списке появятся строки и условие о них выполнится.
    Private Function Отчёт(условие As Func(Of List(Of String), Boolean), Optional прежний As ОтчФорма = Nothing) As ОтчФорма
        ' Matches on the lines the report would export. прежний excludes the report that was open
        ' before, so the wait is for the rebuilt report, not the stale one.
        Return с.Окно(Of ОтчФорма)(Function(ф) ф IsNot прежний AndAlso Not ф.IsDisposed AndAlso условие(ф.СтрокиДляЭкспорта()))
    End Function

    ' Окно «Подключение к Серверу» из меню «Вход».
    Private Function ОткрытьВход() As Регистрация
        с.Главное.BeginInvoke(CType(Sub() с.Главное.ПодключКСерверуГлМеню.PerformClick(), MethodInvoker))
        ' The menu click is posted with BeginInvoke so that the login window cannot block the test
        ' thread. The window counts as ready only when it is visible and its Enter button is
        ' enabled.
        Return с.Окно(Of Регистрация)(Function(в) в.Visible AndAlso в.EnterButton.Enabled)
    End Function
#End Region

    <Fact>
    Public Sub ВходОбъясняетНеверныйПарольАВходДаётЗаголовокПериодИСтартовыйЗапрос()
        ' The Finally logs back in with the session's own login and password, so later tests keep
        ' running as that user even when an assertion here fails.
        Try
            ' Неверный пароль: E-03 с пояснением, окно входа остаётся открытым, пароль стёрт, сеанс прежний.
            Dim вход = ОткрытьВход()
            с.На(Sub()
                     вход.userNameTextBox.Text = "buh"
                     вход.pwdTextBox.Text = "7"
                 End Sub)
            ' Сообщение returns the text of the message that the click brings up; with password
            ' «7» the login is refused.
            Dim текст = с.Сообщение(Sub() вход.EnterButton.PerformClick())
            Assert.StartsWith("E-03 Неизвестное имя или пароль" & vbCrLf & vbCrLf & "Серверу неизвестно такое имя или пароль.", текст)
            Сеанс.Ждать(Function() с.На(Function() вход.Visible AndAlso вход.pwdTextBox.Text = "" AndAlso
                                                    вход.ToolStripStatusLabel.Text.EndsWith("Исправьте и войдите снова или нажмите «Отмена».")))
            ' A refused login leaves the previous session's login in ГлобДанные.
            Assert.Equal("ADMIN", ГлобДанные.Логин)

            ' Верный пароль: заголовок, год базы, период в метках и стартовый запрос BUH — оборотный баланс.
            с.На(Sub()
                     вход.pwdTextBox.Text = "2"
                     вход.EnterButton.PerformClick()
                 End Sub)
            Отчёт(Function(с1) с1.Any(Function(х) х.StartsWith("01    │Основные средства")))
            ' The title is any text without «;», then the base name, the user and the base year.
            Assert.Matches("^[^;]+; Демо-база; BUH; 2026 г\.", с.На(Function() с.Главное.Text))
            Assert.Equal(2026, ГлобДанные.НачальнаяДата.Year)
            ' The labels hold the dates of the new session after « с » and « по ». After a period
            ' change (see the period test) they begin «с  » and «по  », with two spaces.
            Assert.Equal({" с " & ГлобДанные.НачальнаяДата, " по " & ГлобДанные.КонечнаяДата},
                         с.На(Function() {с.Главное.НачПериодаПанельИнстрТекстПоле.Text, с.Главное.КонПериодаПанельИнстрТекстПоле.Text}))
            ' Right after logging in, only the user who logged in is selected.
            Assert.Equal({"BUH"}, ГлобДанные.ВыбранныеПользователи.Cast(Of String)())
        Finally
            ' Runs whether or not the checks above passed; the wait below ends only when the
            ' window has closed and the login has switched back.
            Dim вход = ОткрытьВход()    ' снова ADMIN, как вошёл сеанс
            с.На(Sub()
                     вход.userNameTextBox.Text = Сеанс.Логин
                     вход.pwdTextBox.Text = Сеанс.Пароль
                     вход.EnterButton.PerformClick()
                 End Sub)
            Сеанс.Ждать(Function() Not с.На(Function() вход.Visible) AndAlso ГлобДанные.Логин = Сеанс.Логин)
        End Try
    End Sub

    <Fact>
    Public Sub ЖурналПоказываетОперацииПериодаDelУдаляетCtrlZВозвращаетПробелПеречитывает()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        ' With no condition, the first journal that has its grid is taken, and its rows are read
        ' at once.
        Dim журнал1 = Журнал()
        Dim строки1 = Строки(журнал1)
        ' The row format is «code|sum|text|user», with the comment after a line break inside the
        ' text.
        Assert.Contains("KADM-001|15000.00|Касса Приход от покупателя  Документ: ПКО-1 ■5001 ■6201" & vbLf & "Оплата по счёту 12|ADMIN", строки1)
        Assert.Contains("LADM-002", Коды(журнал1))
        ' Every row belongs to the session user, since only that user is selected for the period.
        Assert.All(строки1, Sub(с1) Assert.EndsWith("|ADMIN", с1))   ' выбран в периоде только свой пользователь

        ' Del: вопрос, «Да» — строка уходит из журнала.
        Dim сетка1 = Выбрать(журнал1, "LADM-002")
        ' ПровестиКлавишу runs inside Сообщение, which answers the confirmation with Yes; the
        ' confirmation text names the code being deleted.
        Dim вопрос = с.Сообщение(Sub() ПровестиКлавишу(сетка1, Keys.Delete), ответ:=DialogResult.Yes)
        Assert.Contains("Код:   LADM-002", вопрос)
        Журнал(Function(с1) Not с1.Any(Function(х) х.StartsWith("LADM-002")))

        ' Ctrl+Z: окно возврата удалённой, Ctrl+Enter пишет её снова — с новым кодом.
        Нажать(сетка1, Keys.Control Or Keys.Z)
        ' Ctrl+Z opens a window for the deleted operation. After Ctrl+Enter the operation comes
        ' back under a new code, so the following wait looks for its sum and document rather than
        ' for LADM-002.
        Dim возврат = с.Окно(Of ОкноПолейОперации)(Function(о) о.Text = "Вернуть удалённую операцию LADM-002")
        Нажать(возврат, Keys.Control Or Keys.Enter)
        Журнал(Function(с1) с1.Any(Function(х) х.Contains("|12500.50|Касса Приход от покупателя  Документ: ПКО-2")))

        ' Пробел: журнал открывается заново и показывает то же.
        Нажать(сетка1, Keys.Space)
        Журнал(Function(с1) с1.Any(Function(х) х.Contains("|12500.50|Касса Приход от покупателя  Документ: ПКО-2")), журнал1)
        ' Space reopens the journal: the old form is disposed, and the new one, awaited with
        ' журнал1 as прежний, shows the restored row.
        Assert.True(с.На(Function() журнал1.IsDisposed))
    End Sub

    <Fact>
    Public Sub F6ПоказываетПроводкиАF4ПервичныйДокументХранимыйПоОпции()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        Dim журнал1 = Журнал()
        Dim сетка1 = Выбрать(журнал1, "KADM-001")

        Нажать(сетка1, Keys.F6)
        ' Проводки — во всплывающем списке под строкой (Mono держит все панели ToolStrip в ToolStripManager).
        Dim панели = CType(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        Dim проводки As ListBox = Nothing
        Сеанс.Ждать(Function()
                        проводки = с.На(Function() панели.Select(Function(п) TryCast(п.Target, ToolStripDropDown)).Where(Function(п) п IsNot Nothing AndAlso п.Visible).
                                            SelectMany(Function(п) п.Items.OfType(Of ToolStripControlHost)()).Select(Function(х) TryCast(х.Control, ListBox)).FirstOrDefault(Function(л) л IsNot Nothing))
                        Return проводки IsNot Nothing
                    End Function)
        ' One posting, debit 5001 and credit 6201, for the row's full sum.
        Assert.Equal({"Дт 5001 Касса основная  Кт 6201 ИП Петров  15000.00"}, с.На(Function() проводки.Items.Cast(Of Object)().Select(Function(п) CStr(п)).ToArray()))

        ' F4 — первичный документ; с «Хранить первичные документы» Сервер держит его в TXA каталога обмена.
        Dim хранить = Настройки.Default.ХранитьПервичные
        ' The setting is forced to False before the menu click, so the click starts from a known
        ' state. The Finally compares with the saved value and clicks again only if the two
        ' differ.
        Try
            Настройки.Default.ХранитьПервичные = False
            с.На(Sub() ПунктОпций("Хранить первичные документы").PerformClick())
            Нажать(сетка1, Keys.F4)
            Dim документ = Отчёт(Function(с1) с1.Count > 2)
            ' F4 opens a report whose query is «L» followed by the operation code.
            Assert.Equal("L KADM-001", документ.ЗапросДляОтчФормы)
            Assert.Contains(" Документ KADM-001 от 03.11.2026", с.На(Function() документ.СтрокиДляЭкспорта()))
            ' With the option on, the primary document is kept under TXA in the exchange
            ' directory, in a file named after the code.
            Assert.True(File.Exists(Path.Combine(с.Обмен, "TXA", "KADM-001.TXA")))
        Finally
            ' Опция — прежняя и в меню.
            If Настройки.Default.ХранитьПервичные <> хранить Then с.На(Sub() ПунктОпций("Хранить первичные документы").PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub ShiftEnterОткрываетПоляОперацииАCtrlEnterПерезаписываетЕё()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        ' Shift+Enter on KADM-003 opens the field window for that operation.
        Dim сетка1 = Выбрать(Журнал(), "KADM-003")
        Нажать(сетка1, Keys.Shift Or Keys.Enter)
        Dim поля = с.Окно(Of ОкноПолейОперации)(Function(о) о.Text = "Изменить операцию KADM-003")
        ИзменитьПоле(поля, "Комментарий")
        Ответить("Изменить операцию KADM-003: Комментарий", "Скидка 5%")
        Нажать(поля, Keys.Control Or Keys.Enter)
        Журнал(Function(с1) с1.Contains("KADM-003|48000.00|Товары Продажа ■6202 ■9001" & vbLf & "Скидка 5%|ADMIN"))
        ' After Ctrl+Enter the journal row shows the new comment under the same code, and the
        ' field window has closed.
        Assert.True(с.На(Function() поля.IsDisposed))
    End Sub

    <Fact>
    Public Sub InsКопируетОперациюАПовторЗаДесятьМинутСпрашиваетсяИНеПишется()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        Dim журнал1 = Журнал()
        ' These are the codes before the copy; the copy is the one code not among them.
        Dim прежние = Коды(журнал1)
        Dim сетка1 = Выбрать(журнал1, "LADM-001")
        Нажать(сетка1, Keys.Insert)
        Нажать(с.Окно(Of ОкноПолейОперации)(Function(о) о.Text = "Копировать или перенести операцию LADM-001"), Keys.Control Or Keys.Enter)
        Журнал(Function(с1) с1.Length = прежние.Length + 1)
        ' Single fails unless exactly one new code appeared.
        Dim код = Коды(журнал1).Except(прежние).Single()
        ' The copy keeps the sum, text and postings. Its comment is empty, so the text ends with a
        ' bare line break before «|ADMIN».
        Assert.Contains(код & "|20000.00|Зарплата Выплата ■7001 ■5001" & vbLf & "|ADMIN", Строки(журнал1))

        ' Та же операция снова, пока не прошло десяти минут: вопрос о повторе, «Нет» — не пишется.
        Выбрать(журнал1, код)
        Нажать(сетка1, Keys.Insert)
        Dim окно = с.Окно(Of ОкноПолейОперации)(Function(о) о.Text = "Копировать или перенести операцию " & код)
        ' Copying the copy again within ten minutes brings a repeat question. The answer is No, so
        ' the window stays open and no row is added.
        Dim вопрос = с.Сообщение(Sub() ПровестиКлавишу(окно, Keys.Control Or Keys.Enter), ответ:=DialogResult.No)
        Assert.StartsWith("Похоже на повтор: операция " & код, вопрос)
        Assert.True(с.На(Function() окно.Visible))
        Assert.Equal(прежние.Length + 1, Коды(журнал1).Length)
    End Sub

    <Fact>
    Public Sub EnterПерезаписываетОперациюЧерезДеревоВидовСПрежнимКодом()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        Dim сетка1 = Выбрать(Журнал(), "KADM-002")
        Нажать(сетка1, Keys.Enter)
        ' Enter without Shift opens the tree of kinds for a rewrite, and the title names the code
        ' that the rewrite keeps.
        Dim дерево = с.Окно(Of ДеревоВидов)(Function(д) д.Text = "Перезапись операции KADM-002")
        ' Дата → Enter → прежний путь: Банк → Оплата поставщику → вопрос; прежние значения подставлены.
        Нажать(с.На(Function() Элементы(дерево).OfType(Of DateTimePicker)().First()), Keys.Enter)
        ' The tree starts on the operation's previous path. Each step waits until the selected
        ' node's label ends with the expected text, then presses Enter.
        For Each шаг In {"Банк", "Оплата поставщику", "Счёт поставщика:"}
            Сеанс.Ждать(Function() с.На(Function() дерево.ДеревоTreeView.SelectedNode IsNot Nothing AndAlso дерево.ДеревоTreeView.SelectedNode.Text.EndsWith(шаг)))
            Нажать(дерево.ДеревоTreeView, Keys.Enter)
        Next
        Ответить("Шаг 1 из 1: Счёт поставщика:", "245")
        Ответить("Сумма операции", "31000")
        ВыбратьСчёт("R @51", "5101")
        ВыбратьСчёт("R @60", "6001")
        Ответить("Комментарий операции", "")
        Журнал(Function(с1) с1.Contains("KADM-002|31000.00|Банк Оплата поставщику  Счёт поставщика: 245 ■5101 ■6001" & vbLf & "|ADMIN"))
        ' The row keeps code KADM-002, now with the new sum, accounts 5101 and 6001 and an empty
        ' comment; the tree window closes after writing.
        Assert.True(с.На(Function() дерево.IsDisposed))
    End Sub

    <Fact>
    Public Sub ДеревоВидовПроводитМастерИЗаписываетОперациюВЖурнал()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        Журнал()
        с.На(Sub() с.Главное.ВидыОперацийToolStripMenuItem.PerformClick())
        ' The date is set to 04.12.2026 and the leaf «[ввод суммы]» under «Касса» → «Выдача под
        ' отчёт» is selected before Enter starts the wizard. Closing the first account form
        ' without a choice must clear ПутьTextBox; after that, the whole wizard is run again.
        Dim дерево = с.Окно(Of ДеревоВидов)()
        с.На(Sub()
                 Элементы(дерево).OfType(Of DateTimePicker)().First().Value = New Date(2026, 12, 4)
                 дерево.ДеревоTreeView.SelectedNode = Узел(дерево, "Касса", "Выдача под отчёт", "[ввод суммы]")
             End Sub)
        Нажать(дерево.ДеревоTreeView, Keys.Enter)
        Ответить("Сумма операции", "3000")
        ' Форма выбора счёта, закрытая без выбора, отменяет ввод операции; затем мастер проходится заново.
        Dim брошенная = с.Окно(Of ВыборСчета)(Function(в) в.ЗапросДляОтчФормы = "R @50")
        с.На(Sub() брошенная.Close())
        Сеанс.Ждать(Function() с.На(Function() дерево.ПутьTextBox.Text = ""))
        с.На(Sub() дерево.ДеревоTreeView.SelectedNode = Узел(дерево, "Касса", "Выдача под отчёт", "[ввод суммы]"))
        Нажать(дерево.ДеревоTreeView, Keys.Enter)
        Ответить("Сумма операции", "3000")
        ВыбратьСчёт("R @50", "5001")
        ВыбратьСчёт("R @71", "7101")
        Ответить("Комментарий операции", "Аванс на бумагу")

        Журнал(Function(с1) с1.Any(Function(х) х.EndsWith("|3000.00|Касса Выдача под отчёт ■5001 ■7101" & vbLf & "Аванс на бумагу|ADMIN")))
        ' The tree window closes once the operation is written. The server's журнал.txt in the
        ' data directory must then hold a line with month 12, day 4, the sum with two decimals,
        ' fields separated by «·», ten digits and an LADM code.
        Assert.True(с.На(Function() дерево.IsDisposed))
        ' Директива дошла до Сервера целиком: дата, место в дне, сумма, тело, комментарий.
        Assert.Contains(File.ReadAllLines(Path.Combine(с.Данные, "журнал.txt")),
                        Function(с1) Text.RegularExpressions.Regex.IsMatch(с1, "^O MC=12 DC=4 PD=0 3000\.00·Касса·Выдача под отчёт·■5001·■7101···Аванс на бумагу·ADMIN·\d{10}·LADM-\d{3}·$"))
    End Sub

    <Fact>
    Public Sub ОтказСервераОткрываетОкноИсправленияИИсправленнаяОперацияЗаписывается()
        с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
        Журнал()
        с.На(Sub() с.Главное.ВидыОперацийToolStripMenuItem.PerformClick())
        ' Same wizard, dated 05.12.2026, but the sum «1e5» passes the client's check and is
        ' refused by the server.
        Dim дерево = с.Окно(Of ДеревоВидов)()
        с.На(Sub()
                 Элементы(дерево).OfType(Of DateTimePicker)().First().Value = New Date(2026, 12, 5)
                 дерево.ДеревоTreeView.SelectedNode = Узел(дерево, "Касса", "Выдача под отчёт", "[ввод суммы]")
             End Sub)
        Нажать(дерево.ДеревоTreeView, Keys.Enter)
        Ответить("Сумма операции", "1e5")          ' клиент число принимает, Сервер — нет
        ВыбратьСчёт("R @50", "5002")
        ВыбратьСчёт("R @71", "7102")
        Ответить("Комментарий операции", "Командировка")

        ' The refusal window shows the server's reason, and its AcceptButton is «Исправить и
        ' отправить снова».
        Dim отказ = с.Окно(Of ОкноОтказаСервера)()
        Assert.Contains("Сумма - не число: 1e5", с.На(Function() String.Join(" ", Элементы(отказ).OfType(Of Label)().Select(Function(н) н.Text))))
        с.На(Sub() CType(отказ.AcceptButton, Button).PerformClick())     ' «Исправить и отправить снова»
        Сеанс.Ждать(Function() с.На(Function() дерево.ПутьTextBox.Text.StartsWith("ОТКЛОНЕНО")))
        ' ПутьTextBox then shows three lines: a heading, the rejected directive as sent (still
        ' carrying «1e5») and the server's answer.
        Assert.Equal("ОТКЛОНЕНО сервером:" & vbCrLf & "O PD=0 DC=5 MC=12 1e5 ·Касса·Выдача под отчёт·■5002·■7102···Командировка·" & vbCrLf &
                     "Ответ: E-04 Сумма - не число: 1e5", с.На(Function() дерево.ПутьTextBox.Text))

        ' Only the Сумма field is corrected in the correction window. Ctrl+Enter then writes the
        ' operation with sum 2500, keeping the same accounts and comment.
        Dim исправление = с.Окно(Of ОкноПолейОперации)(Function(о) о.Text = "Исправить отклонённую операцию")
        ИзменитьПоле(исправление, "Сумма")
        Ответить("Исправить отклонённую операцию: Сумма", "2500")
        Нажать(исправление, Keys.Control Or Keys.Enter)
        Журнал(Function(с1) с1.Any(Function(х) х.EndsWith("|2500.00|Касса Выдача под отчёт ■5002 ■7102" & vbLf & "Командировка|ADMIN")))
    End Sub

    <Fact>
    Public Sub ПериодПоказываетЧислоОперацийМеняетМеткиИПомечаетОткрытыеОкна()
        ' These globals are changed by the period window; the Finally puts them back so later
        ' tests see the original period and users.
        Dim начало = ГлобДанные.НачальнаяДата, конец = ГлобДанные.КонечнаяДата, выбранные = ГлобДанные.ВыбранныеПользователи
        ' Declared outside Try so the Finally can close the period window if a check failed while
        ' it was open.
        Dim период As ОтчПериод = Nothing
        Try
            с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
            ' A journal and a balance are opened first so the test can check that a period change
            ' marks both of them.
            Dim журнал1 = Журнал()
            с.На(Sub() с.Главное.ОборотныйБалансToolStripMenuItem.PerformClick())
            Dim баланс = Отчёт(Function(с1) с1.Count > 2)

            с.Главное.BeginInvoke(CType(Sub() с.Главное.ОтчетныйПериодToolStripMenuItem.PerformClick(), MethodInvoker))
            период = с.Окно(Of ОтчПериод)(Function(о) о.Visible AndAlso о.МесяцListBox.Items.Count = 12)
            с.На(Sub()
                     период.МесяцListBox.SelectedIndex = 10          ' ноябрь — месяцем целиком
                     период.БыстроМесяцButton.PerformClick()
                     ' SelectedIndex 10 is the eleventh month, November, and every user is
                     ' selected.
                     For i = 0 To период.ПользователиListBox.Items.Count - 1 : период.ПользователиListBox.SetSelected(i, True) : Next
                 End Sub)
            ' Щелчок по 10-му (ноябрь 2026 начинается воскресеньем: третий столбец, вторая строка) задаёт начало;
            ' повторный щелчок по ноябрю задаёт конец месяцем целиком, не трогая начала.
            с.На(Sub()
                     ' OnMouseDown and OnMouseUp are protected and are called through reflection.
                     ' The calendar press lands at x = 30 + 2 × 29 + 5 = 93 and y = 22 + 5 = 27.
                     ' Both mouse-ups land 2 pixels inside November's item in the month list.
                     Dim мышь = Sub(имя As String, элемент As Control, x As Integer, y As Integer) GetType(Control).GetMethod(имя, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(элемент, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
                     мышь("OnMouseDown", период.КалендарьДней, 30 + 2 * 29 + 5, 22 + 5)
                     мышь("OnMouseUp", период.МесяцListBox, 2, период.МесяцListBox.GetItemRectangle(10).Top + 2)
                     мышь("OnMouseUp", период.МесяцListBox, 2, период.МесяцListBox.GetItemRectangle(10).Top + 2)
                 End Sub)
            ' The start comes from the calendar and the end from the month: 10.11.2026 to
            ' 30.11.2026.
            Assert.Equal("10.11.2026 — 30.11.2026", с.На(Function() период.ПериодLabel.Text))
            с.На(Sub() период.БыстроМесяцButton.PerformClick())
            ' The quick-month button moves the start back to the 1st, and the window counts 7
            ' operations in November for all users.
            Assert.Equal({"01.11.2026 — 30.11.2026", "операций: 7"}, с.На(Function() {период.ПериодLabel.Text, период.ИтогОперацийLabel.Text}))
            с.На(Sub() период.ПодтвердитьButton.PerformClick())

            ' After confirmation, the period is November 2026 and both users are selected.
            Assert.Equal({New Date(2026, 11, 1), New Date(2026, 11, 30)}, {ГлобДанные.НачальнаяДата, ГлобДанные.КонечнаяДата})
            Assert.Equal({"ADMIN", "BUH"}, ГлобДанные.ВыбранныеПользователи.Cast(Of String)())
            ' The main labels now show the new dates, and the open journal and the balance both
            ' read «Период изменен».
            Assert.Equal({"с  " & New Date(2026, 11, 1), "по  " & New Date(2026, 11, 30), "Период изменен", "Период изменен"},
                         с.На(Function() {с.Главное.НачПериодаПанельИнстрТекстПоле.Text, с.Главное.КонПериодаПанельИнстрТекстПоле.Text,
                                          журнал1.ToolStripStatusLabel2.Text, баланс.Обновить.Text}))
            ' Новый журнал — за ноябрь, всех пользователей.
            с.На(Sub() с.Главное.ОперацииToolStripMenuItem.PerformClick())
            ' A BUH row proves that the new journal covers all users.
            Dim журнал2 = Журнал(Function(с1) с1.Any(Function(х) х.StartsWith("KBUH-001|")), журнал1)
            ' The journal's title starts with the query built from the new period and users.
            Assert.StartsWith("Журнал Операций:J O MC=11,11 1,30 ALL;", с.На(Function() журнал2.Text))
        Finally
            ' The period window may still be open if a check failed.
            If период IsNot Nothing Then с.На(Sub() период.Close())
            ГлобДанные.НачальнаяДата = начало : ГлобДанные.КонечнаяДата = конец : ГлобДанные.ВыбранныеПользователи = выбранные
        End Try
    End Sub

    <Fact>
    Public Sub ЧислаСЗапятымиИСКопейкамиПересчитываютОткрытыйОтчёт()
        ' Both number options are saved and forced to a known state; the Finally clicks a menu
        ' item only for an option whose value differs from the saved one.
        Dim запятые = Настройки.Default.ЧислаСЗапятыми, копейки = Настройки.Default.ЧислаСКопейками
        Try
            Настройки.Default.ЧислаСЗапятыми = False : Настройки.Default.ЧислаСКопейками = True
            с.На(Sub() с.Главное.ОборотныйБалансToolStripMenuItem.PerformClick())
            ' Without commas and with kopecks, the balance shows 750000.00 in its column.
            Dim баланс = Отчёт(Function(с1) с1.Any(Function(х) х.StartsWith("01    │Основные средства        │    750000.00│")))

            с.На(Sub() ПунктОпций("Числа с запятыми").PerformClick())
            ' Turning commas on rebuilds the report as a new form, disposing the old one, and the
            ' figure becomes 750,000.00.
            Dim баланс2 = Отчёт(Function(с1) с1.Any(Function(х) х.StartsWith("01    │Основные средства        │   750,000.00│")), баланс)
            Assert.True(с.На(Function() баланс.IsDisposed))

            с.На(Sub() ПунктОпций("Числа с копейками").PerformClick())
            Отчёт(Function(с1) с1.Any(Function(х) х.StartsWith("01    │Основные средства        │      750,000│")), баланс2)
        Finally
            If Настройки.Default.ЧислаСЗапятыми <> запятые Then с.На(Sub() ПунктОпций("Числа с запятыми").PerformClick())
            If Настройки.Default.ЧислаСКопейками <> копейки Then с.На(Sub() ПунктОпций("Числа с копейками").PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub ОперацииСвернутоСобираютСоставнуюОперациюВОднуСтроку()
        ' Saved here and restored in the Finally through УстановитьОперацииСвернуто, not through
        ' the menu.
        Dim было = Настройки.Default.ОперацииСвернуто
        Try
            с.На(Sub() с.Главное.УстановитьОперацииСвернуто(False))
            с.На(Sub() с.Главное.ОткрытьЖурналПоЗапросу("J O MC=11,11 30,30 ALL"))
            ' The journal for the query on 30 November, all users, is opened expanded.
            Dim журнал1 = Журнал()
            ' Expanded, a compound operation appears as a «{» row, its parts and a «}» row; the
            ' brace rows have zero sums.
            Assert.Equal({"KBUH-003|0.00|{" & vbLf & "|BUH",
                          "KBUH-004|40000.00|Зарплата Начисление  Месяц: 11 ■7001" & vbLf & "Иванов|BUH",
                          "KBUH-005|30000.00|Зарплата Начисление  Месяц: 11 ■7002" & vbLf & "Петрова|BUH",
                          "KBUH-006|0.00|}" & vbLf & "|BUH"}, Строки(журнал1))

            с.На(Sub() ПунктОпций("Операции свернуто").PerformClick())
            Журнал(Function(с1) с1.SequenceEqual({"KBUH-003…KBUH-006|70000.00|Зарплата Начисление  Месяц: 11 ■7001" & vbLf & "— Группа { 2 шт. }|BUH"}))
            ' У свёрнутой строки нет одиночного кода: проводок по F6 нет.
            Dim сетка1 = Выбрать(журнал1, "KBUH-003…KBUH-006")
            ' Collapsed, KBUH-003…KBUH-006 is a single row. Its sum is 40000 + 30000 = 70000, its
            ' text is the first part's and its comment counts the 2 parts. F6 on it is refused
            ' because the row has no single code.
            Assert.Contains("нет одиночного кода", с.Сообщение(Sub() ПровестиКлавишу(сетка1, Keys.F6)))
        Finally
            с.На(Sub() с.Главное.УстановитьОперацииСвернуто(было))
        End Try
    End Sub

    <Fact>
    Public Sub ИзменениеДанныхНаСервереОбновляетЖурналПомечаетОтчётАПерезапускСервераВиден()
        с.На(Sub() с.Главное.ОборотныйБалансToolStripMenuItem.PerformClick())
        ' A balance and the December journal are open while an operation is written as BUH
        ' straight through Запрос_Ответ, without the windows, and ответ(1) is read as the new
        ' row's code. Программа.Обработать rewrites UPTI after a change of data, and the client
        ' then refreshes the active journal by itself.
        Dim баланс = Отчёт(Function(с1) с1.Count > 2)
        с.На(Sub() с.Главное.ОткрытьЖурналПоЗапросу("J O MC=12,12 1,31 ALL"))
        Журнал()
        ' Другой пользователь записывает операцию — Сервер переписывает UPTI: активный журнал обновляется сам,
        ' отчёт за ним помечается.
        Dim ответ = МодульФункций.Запрос_Ответ("O PD=0 DC=20 MC=12 777 ·Касса·Выдача под отчёт·■5001·■7102·", True, "", "", "",
                                               New ПроверяемыйВход With {.Логин = "BUH", .Пароль = "2", .КатОбмена = ГлобДанные.КатОбмена})
        Журнал(Function(с1) с1.Contains(ответ(1) & "|777.00|Касса Выдача под отчёт ■5001 ■7102" & vbLf & "|BUH"))
        ' The balance's refresh button text shows that the balance was marked after the change.
        Assert.Equal("Возможно устарело", с.На(Function() баланс.Обновить.Text))

        ' Сервер перезапущен — другая вторая строка UPTI (переписана на месте, как это делает Сервер).
        Dim файлUpti = Path.Combine(с.Обмен, "UPTI")
        ' UPTI holds the two lines Программа.ЗаписатьUpti writes, the data stamp and the start
        ' stamp; both are saved so they can be restored.
        Dim строки = File.ReadAllLines(файлUpti)
        ' A second line that differs from the start stamp makes the client report a server
        ' restart. The Finally writes the original lines back in place, so later tests see the
        ' running server unchanged.
        Try
            ПереписатьНаМесте(файлUpti, строки(0) & vbCrLf & "0101000000" & vbCrLf)
            Сеанс.Ждать(Function() с.На(Function() баланс.Обновить.Text) = "Сервер был перезагружен. Перерегистрируйтесь.")
        Finally
            ПереписатьНаМесте(файлUpti, строки(0) & vbCrLf & строки(1) & vbCrLf)
        End Try
    End Sub
End Class
