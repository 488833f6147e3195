Imports System.Reflection
Imports System.Text

''' <summary>Регистрация программы: отказы в регистрационном ключе и отсчёт демо-времени без регистрации.</summary>
<Collection("Программа")>
Public Class ЛицензияТесты
    Private ReadOnly с As Сеанс

    ''' <summary>
    ''' xUnit builds a new instance for each test and passes in the shared fixture of the
    ''' "Программа" collection; Вернуть is called on it before each test body runs.
    ''' </summary>
    Public Sub New(сеанс As Сеанс)
        с = сеанс
        с.Вернуть()
    End Sub

    ' Ключ нужного вида с заданным номером и сроком, но с пустой (неверной) подписью.
    Private Shared Function Ключ(номер As String, срок As String) As String
        ' The number and date are joined by "|", Base64-encoded and followed by a dot and a second
        ' Base64 part, so the key has the expected shape and is refused by a later check rather
        ' than as malformed.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(номер & "|" & срок)) & "." & Convert.ToBase64String(New Byte(255) {})
    End Function

    <Fact>
    Public Sub ОкноРегистрацииОтказываетВКлючеИОбъясняетОтказ()
        Dim номер = ОтпечатокКомпьютера.Номер
        ' Each case is built to fail for one reason: plain text gives Испорчен, another computer's
        ' number gives ДругойКомпьютер, a past date gives СрокИстёк, and this computer with a
        ' future date gives ПодписьНеверна.
        Dim случаи = {("не ключ", Лицензия.Состояние.Испорчен),
                      (Ключ("0000-0000-0000-0000-0000", "2099-12-31"), Лицензия.Состояние.ДругойКомпьютер),
                      (Ключ(номер, "2000-01-01"), Лицензия.Состояние.СрокИстёк),
                      (Ключ(номер, "2099-12-31"), Лицензия.Состояние.ПодписьНеверна)}
        с.На(Sub()
               Using окно As New РегистрацияПрограммы()
                   окно.Show()
                   ' The window must show this computer's number, the same value the keys above
                   ' are built from.
                   Assert.Equal(номер, окно.НомерПоле.Text)
                   For Each случай In случаи
                       окно.КлючПоле.Text = случай.Item1
                       окно.ЗарегистрироватьКнопка.PerformClick()
                       ' The status label must show exactly the explanation text for the expected
                       ' state, so changing the wording in Лицензия.Пояснение does not break the
                       ' test.
                       Assert.Equal(Лицензия.Пояснение(случай.Item2), окно.СостояниеПодпись.Text)
                       ' A refused key leaves the window open for another try.
                       Assert.True(окно.Visible)
                   Next
               End Using
           End Sub)
        ' After four refusals nothing may count as registered, and Прочитать must return an empty
        ' string.
        Assert.False(Лицензия.Зарегистрирована)
        Assert.Equal("", Лицензия.Прочитать())
    End Sub

    <Fact>
    Public Sub БезРегистрацииВходЗапускаетОтсчётДемоВремени()
        ' Отсчёт запустил вход сеанса (MainForm_Load → ДемоВерсия.ЗапуститьОтсчёт).
        ' Он остаётся в силе: весь прогон тестов много короче демо-времени.
        Dim таймер = CType(GetType(ДемоВерсия).GetField("_таймер", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Timer)
        ' Enabled is read inside с.На, and the result is returned to the test thread.
        Assert.True(с.На(Function() таймер.Enabled))
        ' Interval is in milliseconds, so МинутРаботы = 30 would give 30 * 60 * 1000 = 1 800 000.
        Assert.Equal(ДемоВерсия.МинутРаботы * 60 * 1000, таймер.Interval)
    End Sub
End Class
