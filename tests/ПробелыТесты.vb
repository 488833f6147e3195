Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel

''' <summary>Экспорт отчёта в Excel, блокировка при бездействии и «Аргументы и фильтры»: проверка клавиш Shift+F и запись новой формы.</summary>
<Collection("Программа")>
Public Class ПробелыТесты
    Private ReadOnly _сеанс As Сеанс

    ''' <summary>
    ''' xUnit creates a new instance for each test, so Вернуть runs on the shared session before
    ''' every test in this class.
    ''' </summary>
    Public Sub New(сеанс As Сеанс)
        _сеанс = сеанс
        _сеанс.Вернуть()
    End Sub

    ''' <summary>
    ''' Looks only among the direct ToolStripMenuItem children of the options menu and matches the
    ''' caption exactly, including the trailing ellipsis; First throws when nothing matches, so a
    ''' renamed item fails the test at once.
    ''' </summary>
    Private Function ПунктОпций(текст As String) As ToolStripMenuItem
        Return _сеанс.Главное.ОпцииToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = текст)
    End Function

    <Fact>
    Public Sub ЭкспортВExcelПишетКолонкиОтчётаВЯчейки()
        ' The workbook is named after the login in the working directory, and a leftover from an
        ' earlier run is deleted first so that the read below can only see what this export wrote.
        Dim путь = Path.Combine(ФайлНастроек.РабочийКаталог, "ТЕСТ_" & Сеанс.Логин & ".xlsx")
        File.Delete(путь)
        ' Five response lines: the query header, a column header, two data rows split by │ and a
        ' total; the wait below expects 4 exportable rows, so the header line "R ТЕСТ;" is not
        ' exported.
        Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Название     │  Сумма",
                                               "│10│Касса банка  │ 100.00│", "│51│             │ -20.00│", "Итого      80.00"}
        _сеанс.На(Sub()
                      Dim отчёт As New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}
                      отчёт.Show()
                  End Sub)
        ' Blocks until an open ОтчФорма has split the response into its four exportable rows, so
        ' the export never runs on a form that is still loading.
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 4)
        _сеанс.На(Sub()
                      форма.Activate()
                      ' Как пользователь: «Документы» → «Экспорт в Excel».
                      _сеанс.Главное.ДокументыToolStripMenuItem.ShowDropDown()
                      _сеанс.Главное.ЭкспортExcelToolStripMenuItem.PerformClick()
                      ' Closing the drop-down after the click leaves the menu as the user would
                      ' see it, so later tests do not start with an open menu.
                      _сеанс.Главное.ДокументыToolStripMenuItem.HideDropDown()
                  End Sub)
        Try
            ' The file is opened right after the menu action, so this assumes the export is
            ' written before PerformClick returns.
            Using книга As New XLWorkbook(путь)
                Dim лист = книга.Worksheet(1)
                ' Reads rows 1–4 and columns 1–3 as text joined with "|". For example, row 3 gives
                ' "51||-20": the empty name cell stays an empty field, and "-20.00" reads back as
                ' "-20" because the cell holds a number.
                Dim строки = Enumerable.Range(1, 4).Select(Function(н) String.Join("|", Enumerable.Range(1, 3).Select(Function(к) лист.Cell(н, к).GetString()))).ToArray()
                Assert.Equal({"Счёт|Название|Сумма", "10|Касса банка|100", "51||-20", "Итого|80|"}, строки)
                ' Суммы — числа, которые Excel складывает; код счёта остаётся текстом.
                Assert.Equal({XLDataType.Number, XLDataType.Text}, {лист.Cell(3, 3).DataType, лист.Cell(3, 1).DataType})
            End Using
        Finally
            ' Removes the workbook even when an assertion fails.
            File.Delete(путь)
        End Try
    End Sub

    <Fact>
    Public Sub БлокировкаПриБездействииСнимаетсяТолькоПаролем()
        ' Время последнего ввода — закрытое поле главного окна: ждать минуты тест не может.
        Dim последнийВвод = GetType(Main).GetField("_последнийВвод", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim блокировка = ПунктОпций("Блокировка при бездействии")
        ' Selects the five-minute timeout; the Finally switches back to "Выключена" so that no
        ' later test is locked out.
        _сеанс.На(Sub() блокировка.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = "Через 5 мин").PerformClick())
        Try
            ' Нажатие клавиши проходит через фильтры сообщений приложения, как в цикле сообщений.
            Dim отсчёт = _сеанс.На(Function()
                                       последнийВвод.SetValue(_сеанс.Главное, Date.Now.AddMinutes(-10))
                                       ' Builds a key-down message (0x100) for the A key,
                                       ' addressed to the main window. FilterMessage sends it
                                       ' through the application's message filters without a real
                                       ' keystroke, and the field is then read back.
                                       Dim нажатие = Message.Create(_сеанс.Главное.Handle, &H100, New IntPtr(Keys.A), IntPtr.Zero)
                                       Application.FilterMessage(нажатие)
                                       Return CDate(последнийВвод.GetValue(_сеанс.Главное))
                                   End Function)
            ' The field was pushed ten minutes into the past; if the filter counted the key press,
            ' it now holds about the current time, so a gap under 5 s shows that input resets the
            ' idle clock.
            Assert.True(Date.Now - отсчёт < TimeSpan.FromSeconds(5))

            ' A last input exactly five minutes ago reaches the chosen timeout, so the lock window
            ' must appear within the 15-second wait.
            _сеанс.На(Sub() последнийВвод.SetValue(_сеанс.Главное, Date.Now.AddMinutes(-5)))
            Dim окно = _сеанс.Окно(Of ОкноБлокировки)(секунд:=15)
            ' Single requires exactly one TextBox inside the lock window's first child container.
            Dim пароль = _сеанс.На(Function() окно.Controls(0).Controls.OfType(Of TextBox)().Single())
            _сеанс.На(Sub()
                          пароль.Text = "неверный"
                          CType(окно.AcceptButton, Button).PerformClick()
                      End Sub)
            ' A wrong password must leave the lock window showing; only the session password below
            ' disposes it.
            Assert.True(_сеанс.На(Function() окно.Visible))
            _сеанс.На(Sub()
                          пароль.Text = Сеанс.Пароль
                          CType(окно.AcceptButton, Button).PerformClick()
                      End Sub)
            Сеанс.Ждать(Function() _сеанс.На(Function() окно.IsDisposed))
        Finally
            _сеанс.На(Sub() блокировка.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = "Выключена").PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub АргументыИФильтрыСообщаютОПовтореShiftFИСохраняютНовуюФорму()
        ' The previous setting is kept so the Finally can restore and save it. The two records
        ' below both put key 3 on REP1, one as argument А and one as filter Ф.
        Dim прежние = Настройки.Default.АргументыФильтры
        ' У формы REP1 аргумент и фильтр на одной клавише Shift+F3.
        Настройки.Default.АргументыФильтры = Сеанс.Логин & vbTab & "REP1" & vbTab & "А" & vbTab & "0" & vbTab & "3" & vbTab & "Касса" & vbTab & "50" & vbTab & vbTab & "0" & vbLf &
                                            Сеанс.Логин & vbTab & "REP1" & vbTab & "Ф" & vbTab & "0" & vbTab & "3" & vbTab & "Банк" & vbTab & "51" & vbTab & vbTab & "0" & vbLf
        Try
            Dim пункт = ПунктОпций("Аргументы и фильтры…")
            ' The click is posted with BeginInvoke, so this thread does not run it and can go on
            ' to wait for the dialog.
            _сеанс.Главное.BeginInvoke(New MethodInvoker(Sub() пункт.PerformClick()))
            Dim диалог = _сеанс.Окно(Of Form)(Function(ф) ф.Text = "Аргументы и фильтры")
            ' Сообщение runs the OK click and returns the text of the message box it raises; the
            ' expected text names the clashing Shift+F3 and both names.
            Dim текст = _сеанс.Сообщение(Sub() CType(диалог.AcceptButton, Button).PerformClick())
            Assert.Equal("Форма ""REP1"": Shift+F3 назначен дважды: аргумент «Касса» и фильтр «Банк».", текст)
            ' The dialog may already be gone after the message, so it is closed only if it still
            ' exists.
            _сеанс.На(Sub() If Not диалог.IsDisposed Then диалог.Close())

            ' Снова: фильтр REP1 на Shift+F4, затем во втором слоте новая форма — её имя, аргумент и фильтр; OK.
            Dim первый = диалог
            ' The wait for the reopened dialog skips the first instance, since that form object
            ' may still match by caption.
            _сеанс.Главное.BeginInvoke(New MethodInvoker(Sub() пункт.PerformClick()))
            диалог = _сеанс.Окно(Of Form)(Function(ф) ф IsNot первый AndAlso ф.Text = "Аргументы и фильтры")
            ' Row 0, column 0 of the second grid is set to "4", moving REP1's filter off key 3.
            ' List index 1 picks the second slot, named ДЕМО, and both its rows get key 2, so OK
            ' must report Shift+F2.
            _сеанс.На(Sub()
                          Dim сетки = диалог.Controls.OfType(Of DataGridView)().ToArray()
                          сетки(1).CurrentCell = сетки(1).Rows(7).Cells(1)
                          сетки(1).Rows(0).Cells(0).Value = "4"
                          диалог.Controls.OfType(Of ListBox)().Single().SelectedIndex = 1
                          диалог.Controls.OfType(Of TextBox)().Single().Text = "ДЕМО"
                          сетки(0).CurrentCell = сетки(0).Rows(7).Cells(1)
                          сетки(0).Rows(0).SetValues("2", "aaa", "bbb")
                          сетки(1).Rows(0).SetValues("2", "Касса", "5001")
                      End Sub)
            ' Фильтр ДЕМО на клавише аргумента: OK сообщает о повторе в сетках, диалог остаётся с правками, фильтр — на Shift+F3.
            Assert.Equal("Форма ""ДЕМО"": Shift+F2 назначен дважды: аргумент «aaa» и фильтр «Касса».", _сеанс.Сообщение(Sub() CType(диалог.AcceptButton, Button).PerformClick()))
            ' Setting the ДЕМО filter to key 3 while its argument stays on 2 removes the clash, so
            ' the next OK closes the dialog without a message.
            _сеанс.На(Sub()
                          Assert.True(диалог.Visible)
                          диалог.Controls.OfType(Of DataGridView)().ToArray()(1).Rows(0).Cells(0).Value = "3"
                      End Sub)
            ' Без ожидания: забытая правка REP1 или прежний повтор открыли бы сообщение.
            _сеанс.Главное.BeginInvoke(New MethodInvoker(Sub() CType(диалог.AcceptButton, Button).PerformClick()))
            Сеанс.Ждать(Function() _сеанс.На(Function() диалог.IsDisposed))
            ' Rebuilds one stored record as login, form, А or Ф, "0", key number, name, value, an
            ' empty field and "0", joined by tabs and ended with a line feed. For example,
            ' строка("REP1", "Ф", 4, "Банк", "51") is the REP1 filter moved from key 3 to key 4.
            Dim строка = Function(форма As String, вид As String, шифт As Integer, название As String, строка1 As String) String.Join(vbTab, {Сеанс.Логин, форма, вид, "0", CStr(шифт), название, строка1, "", "0"}) & vbLf
            Assert.Equal(строка("REP1", "А", 3, "Касса", "50") & строка("REP1", "Ф", 4, "Банк", "51") &
                         строка("ДЕМО", "А", 2, "aaa", "bbb") & строка("ДЕМО", "Ф", 3, "Касса", "5001"), Настройки.Default.АргументыФильтры)
        Finally
            Настройки.Default.АргументыФильтры = прежние
            Настройки.Default.Save()
        End Try
    End Sub
End Class
