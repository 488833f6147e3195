Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel

''' <summary>Экспорт отчёта в Excel, блокировка при бездействии и проверка клавиш Shift+F в «Аргументах и фильтрах».</summary>
<Collection("Программа")>
Public Class ПробелыТесты
    Private ReadOnly _сеанс As Сеанс

    Public Sub New(сеанс As Сеанс)
        _сеанс = сеанс
        _сеанс.Вернуть()
    End Sub

    Private Function ПунктОпций(текст As String) As ToolStripMenuItem
        Return _сеанс.Главное.ОпцииToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = текст)
    End Function

    <Fact>
    Public Sub ЭкспортВExcelПишетКолонкиОтчётаВЯчейки()
        Dim путь = Path.Combine(ФайлНастроек.РабочийКаталог, "ТЕСТ_" & Сеанс.Логин & ".xlsx")
        File.Delete(путь)
        Dim ответ As New List(Of String) From {"R ТЕСТ;", " Счёт│Название     │  Сумма",
                                               "│10│Касса банка  │ 100.00│", "│51│             │  20.00│", "Итого      120.00"}
        _сеанс.На(Sub()
                      Dim отчёт As New ОтчФорма With {.ЗапросДляОтчФормы = "R ТЕСТ", .ГотовыйОтвет = ответ, .MdiParent = _сеанс.Главное}
                      отчёт.Show()
                  End Sub)
        Dim форма = _сеанс.Окно(Of ОтчФорма)(Function(ф) ф.СтрокиДляЭкспорта().Count = 4)
        _сеанс.На(Sub()
                      форма.Activate()
                      ' Как пользователь: «Документы» → «Экспорт в Excel».
                      _сеанс.Главное.ДокументыToolStripMenuItem.ShowDropDown()
                      _сеанс.Главное.ЭкспортExcelToolStripMenuItem.PerformClick()
                      _сеанс.Главное.ДокументыToolStripMenuItem.HideDropDown()
                  End Sub)
        Try
            Using книга As New XLWorkbook(путь)
                Dim лист = книга.Worksheet(1)
                Dim строки = Enumerable.Range(1, 4).Select(Function(н) String.Join("|", Enumerable.Range(1, 3).Select(Function(к) лист.Cell(н, к).GetString()))).ToArray()
                Assert.Equal({"Счёт|Название|Сумма", "10|Касса банка|100.00", "51||20.00", "Итого|120.00|"}, строки)
            End Using
        Finally
            File.Delete(путь)
        End Try
    End Sub

    <Fact>
    Public Sub БлокировкаПриБездействииСнимаетсяТолькоПаролем()
        ' Время последнего ввода — закрытое поле главного окна: ждать минуты тест не может.
        Dim последнийВвод = GetType(Main).GetField("_последнийВвод", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim блокировка = ПунктОпций("Блокировка при бездействии")
        _сеанс.На(Sub() блокировка.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(п) п.Text = "Через 5 мин").PerformClick())
        Try
            ' Нажатие клавиши проходит через фильтры сообщений приложения, как в цикле сообщений.
            Dim отсчёт = _сеанс.На(Function()
                                       последнийВвод.SetValue(_сеанс.Главное, Date.Now.AddMinutes(-10))
                                       Dim нажатие = Message.Create(_сеанс.Главное.Handle, &H100, New IntPtr(Keys.A), IntPtr.Zero)
                                       Application.FilterMessage(нажатие)
                                       Return CDate(последнийВвод.GetValue(_сеанс.Главное))
                                   End Function)
            Assert.True(Date.Now - отсчёт < TimeSpan.FromSeconds(5))

            _сеанс.На(Sub() последнийВвод.SetValue(_сеанс.Главное, Date.Now.AddMinutes(-5)))
            Dim окно = _сеанс.Окно(Of ОкноБлокировки)(секунд:=15)
            Dim пароль = _сеанс.На(Function() окно.Controls(0).Controls.OfType(Of TextBox)().Single())
            _сеанс.На(Sub()
                          пароль.Text = "неверный"
                          CType(окно.AcceptButton, Button).PerformClick()
                      End Sub)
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
    Public Sub АргументыИФильтрыСообщаютОПовтореShiftF()
        Dim прежние = Настройки.Default.АргументыФильтры
        ' У формы REP1 аргумент и фильтр на одной клавише Shift+F3.
        Настройки.Default.АргументыФильтры = Сеанс.Логин & vbTab & "REP1" & vbTab & "А" & vbTab & "0" & vbTab & "3" & vbTab & "Касса" & vbTab & "50" & vbTab & vbTab & "0" & vbLf &
                                            Сеанс.Логин & vbTab & "REP1" & vbTab & "Ф" & vbTab & "0" & vbTab & "3" & vbTab & "Банк" & vbTab & "51" & vbTab & vbTab & "0" & vbLf
        Try
            Dim пункт = ПунктОпций("Аргументы и фильтры…")
            _сеанс.Главное.BeginInvoke(New MethodInvoker(Sub() пункт.PerformClick()))
            Dim диалог = _сеанс.Окно(Of Form)(Function(ф) ф.Text = "Аргументы и фильтры")
            Dim текст = _сеанс.Сообщение(Sub() CType(диалог.AcceptButton, Button).PerformClick())
            Assert.Equal("Форма ""REP1"": Shift+F3 назначен дважды: аргумент «Касса» и фильтр «Банк».", текст)
            _сеанс.На(Sub() If Not диалог.IsDisposed Then диалог.Close())
        Finally
            Настройки.Default.АргументыФильтры = прежние
            Настройки.Default.Save()
        End Try
    End Sub
End Class
