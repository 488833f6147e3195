Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>
''' Обмен с Сервером через временный каталог обмена без главного окна: запрос и ответ, ответ, который не пришёл,
''' запрос без каталога, проба связи. Ответы пишет сам тест, как Сервер: IN → ANS → OUT.
''' </summary>
Public Class ОбменТесты
    Implements IDisposable

    ''' <summary>
    ''' A fresh directory for each test instance; the trailing separator lets the tests add file
    ''' names with plain "&amp;".
    ''' </summary>
    Private ReadOnly _каталог As String = Path.Combine(Path.GetTempPath(), "обмен-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Request lines taken by the fake server; the server writes them from a pool thread, so they
    ''' are guarded by SyncLock.
    ''' </summary>
    Private ReadOnly _взятые As New List(Of String())
    Private ReadOnly _стоп As New CancellationTokenSource
    ''' <summary>
    ''' Field initializers run before the constructor body, so these are the values from before the
    ''' constructor overwrites them; Dispose puts them back.
    ''' </summary>
    Private ReadOnly _прежние As String() = {ГлобДанные.КатОбмена, ГлобДанные.Логин, ГлобДанные.Пароль}

    Public Sub New()
        Directory.CreateDirectory(_каталог)
        ГлобДанные.КатОбмена = _каталог : ГлобДанные.Логин = "ADMIN" : ГлобДанные.Пароль = "1"
    End Sub

    ' Сервер: забирает IN переименованием в ANS, пишет ответ в ANS и переименовывает его в OUT.
    Private Sub Обслуживать(ответ As Func(Of String(), String()))
        Dim cp866 = Encoding.GetEncoding(866)
        ' Polls every 20 ms on a pool thread until Dispose cancels _стоп.
        Task.Run(Sub()
                     Do Until _стоп.IsCancellationRequested
                         For Each запрос In Directory.GetFiles(_каталог, "*.IN")
                             Try
                                 Dim ans = Path.ChangeExtension(запрос, "ANS")
                                 ' Renaming IN to ANS takes the request first; the reply appears
                                 ' under OUT only after it is fully written.
                                 File.Move(запрос, ans)
                                 Dim строки = File.ReadAllLines(ans, cp866)
                                 SyncLock _взятые : _взятые.Add(строки) : End SyncLock
                                 File.WriteAllLines(ans, ответ(строки), cp866)
                                 File.Move(ans, Path.ChangeExtension(запрос, "OUT"))
                             Catch
                             End Try
                         Next
                         Thread.Sleep(20)
                     Loop
                 End Sub)
    End Sub

    <Fact>
    Public Sub ЗапросУходитФайломINАОтветПриходитЗаЗаголовком()
        Обслуживать(Function(з) If(з(0).EndsWith("d AAAA-001"), {"E-02 Нет операции AAAA-001"}, {"Заголовок", "строка " & ChrW(17)}))

        Dim ответ = Запрос_Ответ("R X ·1·", False, "MODOKEY   0305------", "а1", "")
        ' The server's first line is the request prefix followed by the command.
        Assert.Equal(Префикс.ПрефиксЗапр() & "R X ·1·", _взятые.Single()(0))
        ' The header is the command, ";" and the OUT file name; the reply lines follow it.
        Assert.Matches("^R X ·1·;GT\d{4}\.OUT$", ответ(0))
        ' The test expects ChrW(17) in the server reply to come back as "◄".
        Assert.Equal({"Заголовок", "строка ◄"}, ответ.Skip(1))
        Assert.False(ЗапросНеОтправлен(ответ))
        Dim имяOUT = ответ(0).Split(";"c)(1)
        Assert.True(File.Exists(_каталог & имяOUT))            ' флаг False: OUT остаётся окну

        Dim отказ = Запрос_Ответ("d AAAA-001", True)
        ' The server line "E-02 text" is turned into "text (E-02)".
        Assert.Equal("Нет операции AAAA-001 (E-02)", ТекстОшибкиСервера(отказ(1)))
        Assert.False(File.Exists(_каталог & отказ(0).Split(";"c)(1)))   ' флаг True: OUT стёрт
        ПочиститьОтветы()
        Assert.False(File.Exists(_каталог & имяOUT))
    End Sub

    <Fact>
    Public Sub БезОтветаЗаголовокНесётИмяOUTАБезКаталогаЗапросНеОтправлен()
        ' The old timeout is saved and put back in Finally so other tests keep it.
        Dim прежнее = ГлобДанные.ОжиданСервера
        ГлобДанные.ОжиданСервера = 1000
        ' Без главного окна истёкшее ожидание сообщает окном сообщения, а вложенное — молча; тест ждёт как вложенное.
        Dim идётОжидание = GetType(ОжиданиеОбмена).GetField("_идётОжидание", BindingFlags.NonPublic Or BindingFlags.Static)
        идётОжидание.SetValue(Nothing, True)
        Try
            ' No server is running, so the wait runs out and only the header comes back.
            Dim ответ = Запрос_Ответ("J O", True)
            Assert.Single(ответ)
            Assert.False(ЗапросНеОтправлен(ответ))
            ' Запрос лежит в каталоге: по имени OUT из заголовка можно дождаться позднего ответа.
            Assert.True(File.Exists(_каталог & Path.ChangeExtension(ответ(0).Split(";"c)(1), "IN")))
        Finally
            идётОжидание.SetValue(Nothing, False)
            ГлобДанные.ОжиданСервера = прежнее
        End Try

        ГлобДанные.КатОбмена = _каталог & "нет" & Path.DirectorySeparatorChar
        Dim неотправлен = Запрос_Ответ("J O", True)
        ' With no directory the header has an empty OUT name, and ЗапросНеОтправлен recognises
        ' this.
        Assert.Equal({"J O;"}, неотправлен)
        Assert.True(ЗапросНеОтправлен(неотправлен))
    End Sub

    <Fact>
    Public Sub ПробаСвязиОтличаетОтветОшибкуНезабранныйЗапросИНетКаталога()
        ' With no server, the probe's request is never taken.
        Assert.Equal(СостояниеСвязи.НеЗабран, ПробаСвязи(1).Состояние)
        Assert.Empty(Directory.GetFiles(_каталог))             ' не забранный запрос снят

        ' The lambda captures ошибка, so switching it changes the reply to the next probe: "1"
        ' gives Отвечает and "E-03" gives ОтветилОшибкой.
        Dim ошибка As Boolean = False
        Обслуживать(Function(з) If(ошибка, {"E-03"}, {"1"}))
        Assert.Equal(СостояниеСвязи.Отвечает, ПробаСвязи(5).Состояние)
        ошибка = True
        Assert.Equal(СостояниеСвязи.ОтветилОшибкой, ПробаСвязи(5).Состояние)

        ГлобДанные.КатОбмена = _каталог & "нет" & Path.DirectorySeparatorChar
        Assert.Equal(СостояниеСвязи.НетКаталога, ПробаСвязи(1).Состояние)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loop checks the token only between passes, so it may still be touching files,
        ' which is why the Delete below swallows errors.
        _стоп.Cancel()
        ГлобДанные.КатОбмена = _прежние(0) : ГлобДанные.Логин = _прежние(1) : ГлобДанные.Пароль = _прежние(2)
        Try
            Directory.Delete(_каталог, True)
        Catch
        End Try
    End Sub
End Class
