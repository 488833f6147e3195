Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

' Тесты делят процесс, ГлобДанные и My.Settings: по очереди, не параллельно.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit creates one Сеанс for every test class in the "Программа" collection, shares it among
''' them, and disposes it after the last of them has run.
''' </summary>
<CollectionDefinition("Программа")>
Public Class КоллекцияПрограммы
    Implements ICollectionFixture(Of Сеанс)
End Class

''' <summary>
''' Программа, как её запускает пользователь: стенд-сервер на временном каталоге обмена с образцовыми данными
''' и главное окно на своём потоке окон, вошедшее через Регистрацию.
''' </summary>
Public Class Сеанс
    Implements IDisposable

    ''' <summary>
    ''' These are the name and password that ВойтиВРегистрации types into the login form.
    ''' </summary>
    Public Const Логин As String = "ADMIN", Пароль As String = "1"

    Public ReadOnly Корень As String
    Public ReadOnly Обмен As String
    Public ReadOnly Данные As String
    Private ReadOnly _сервер As Process
    ''' <summary>
    ''' This is set once, when the main form is first shown. The constructor blocks on it.
    ''' </summary>
    Private ReadOnly _готово As New ManualResetEventSlim
    Private _главное As Main
    ''' <summary>
    ''' The timer keeps ticking every 100 ms. This flag makes sure the login is filled in and
    ''' submitted only once.
    ''' </summary>
    Private _входНачат As Boolean

    ''' <summary>
    ''' The order matters: the directories are made, the server is started and its UPTI is awaited,
    ''' CL.DIR and the settings are written, and only then does the window thread start. The
    ''' constructor returns only after the main form is shown, or throws TimeoutException after 90
    ''' s.
    ''' </summary>
    Public Sub New()
        Корень = Path.Combine(Path.GetTempPath(), "priberex-" & Guid.NewGuid().ToString("N"))
        Обмен = Path.Combine(Корень, "обмен")
        Данные = Path.Combine(Корень, "данные")
        Directory.CreateDirectory(Обмен)
        ' The Данные directory is created inside ЗапуститьСервер, not here.
        _сервер = ЗапуститьСервер(Обмен, Данные)
        ' Writes the exchange path plus CRLF into CL.DIR in the current working directory, encoded
        ' in code page 866.
        File.WriteAllText("CL.DIR", Обмен & vbCrLf, Encoding.GetEncoding(866))
        ' Обновления ищутся только на этой машине.
        ФайлНастроек.Записать("АдресОбновлений", "http://127.0.0.1:1/")
        ФайлНастроек.Сохранить()

        ' The thread is a background thread so it does not keep the test process alive. It must be
        ' STA, because WinForms requires it.
        Dim поток As New Thread(AddressOf ЦиклОкон) With {.IsBackground = True}
        поток.SetApartmentState(ApartmentState.STA)
        поток.Start()
        If Not _готово.Wait(TimeSpan.FromSeconds(90)) Then Throw New TimeoutException("Главное окно не открылось.")
    End Sub

    ''' <summary>Стенд-сервер из stubs/Сервер на копии его образцовых данных; ждёт его UPTI.</summary>
    Public Shared Function ЗапуститьСервер(обмен As String, данные As String) As Process
        Dim сервер As String = Path.Combine(КореньПроекта(), "stubs", "Сервер")
        Directory.CreateDirectory(обмен)
        Directory.CreateDirectory(данные)
        For Each файл In Directory.GetFiles(Path.Combine(сервер, "данные"), "*", SearchOption.AllDirectories)
            ' For example, the source ".../stubs/Сервер/данные/a/b.txt" loses its prefix and
            ' separator and becomes "a/b.txt" under данные.
            Dim копия = Path.Combine(данные, файл.Substring(Path.Combine(сервер, "данные").Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(копия))
            File.Copy(файл, копия, True)
        Next
        Dim exe As String = Path.Combine(сервер, "bin", "Debug", "net48", "Сервер.exe")
        ' Runs the server under mono, passing the exchange and data directories as quoted
        ' arguments. Its redirected output is drained asynchronously, with no handler attached.
        Dim процесс = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" ""{обмен}"" ""{данные}""") With {
                                      .UseShellExecute = False, .RedirectStandardOutput = True})
        процесс.BeginOutputReadLine()
        Ждать(Function() File.Exists(Path.Combine(обмен, "UPTI")), 30)
        ' Ждать only lets execution reach this point after UPTI has appeared in the exchange
        ' directory. Otherwise it throws after 30 s.
        Return процесс
    End Function

    Public Shared Function КореньПроекта() As String
        ' First throws if the test assembly has no metadata entry with this key.
        Return GetType(Сеанс).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(а) а.Key = "КореньПроекта").Value
    End Function

    Private Sub ЦиклОкон()
        ' A WinForms timer ticks on this thread's message loop, so ВойтиВРегистрации runs on the
        ' window thread. It only starts ticking once Application.Run pumps messages.
        Dim таймер As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler таймер.Tick, AddressOf ВойтиВРегистрации
        таймер.Start()
        ' Reading the default instance creates the form here, so this thread owns it and every
        ' Invoke is marshalled to this thread.
        _главное = Global.PRIBEREX.My.MyProject.Forms.Main
        AddHandler _главное.Shown, Sub() _готово.Set()
        ' This call blocks until Dispose calls ExitThread on this thread.
        Application.Run(_главное)
    End Sub

    ' Отвечает окну входа, как пользователь: имя, пароль, «Регистрация».
    Private Sub ВойтиВРегистрации(sender As Object, e As EventArgs)
        Dim вход = Application.OpenForms.OfType(Of Регистрация).FirstOrDefault()
        ' Returns until a login form exists with its button enabled. Once the login has started,
        ' it always returns.
        If вход Is Nothing OrElse _входНачат OrElse Not вход.EnterButton.Enabled Then Return
        _входНачат = True
        вход.userNameTextBox.Text = Логин
        вход.pwdTextBox.Text = Пароль
        вход.EnterButton.PerformClick()
    End Sub

    Public ReadOnly Property Главное As Main
        Get
            Return _главное
        End Get
    End Property

    ''' <summary>Закрывает окна и диалоги, оставленные другим тестом (данные и настройки каждый тест возвращает сам).</summary>
    Public Sub Вернуть()
        На(Sub()
               ' Later windows close first. ToArray takes a snapshot, because closing a window
               ' changes OpenForms.
               For Each оставленное In Application.OpenForms.Cast(Of Form)().Where(Function(ф) ф IsNot _главное).Reverse().ToArray()
                   оставленное.Close()
               Next
           End Sub)
    End Sub

    ''' <summary>Выполняет действие на потоке окон и ждёт его конца.</summary>
    Public Function На(Of T)(действие As Func(Of T)) As T
        ' Invoke blocks until the delegate finishes on the window thread.
        Return CType(_главное.Invoke(действие), T)
    End Function

    Public Sub На(действие As Action)
        _главное.Invoke(действие)
    End Sub

    ''' <summary>Последнее открытое окно типа T, когда оно появится и условие о нём выполнится.</summary>
    Public Function Окно(Of T As Form)(Optional условие As Func(Of T, Boolean) = Nothing, Optional секунд As Integer = 20) As T
        ' The variable is assigned inside the window-thread callback and read here after the wait
        ' succeeds.
        Dim найдено As T = Nothing
        Ждать(Function() На(Function()
                                  найдено = Application.OpenForms.OfType(Of T)().LastOrDefault()
                                  ' The condition is checked again on every poll against the most
                                  ' recently opened form of type T.
                                  Return найдено IsNot Nothing AndAlso (условие Is Nothing OrElse условие(найдено))
                              End Function), секунд)
        Return найдено
    End Function

    ''' <summary>
    ''' Запускает действие, которое заканчивается окном сообщения, не дожидаясь его; возвращает текст сообщения
    ''' и закрывает его, как пользователь кнопкой (ответ: OK, Да, Нет…).
    ''' </summary>
    Public Function Сообщение(действие As Action, Optional секунд As Integer = 20, Optional ответ As DialogResult = DialogResult.OK) As String
        ' BeginInvoke is used because a message box blocks its caller until it closes, so Invoke
        ' would never return.
        _главное.BeginInvoke(действие)
        Dim окно As Form = Nothing
        Ждать(Function() На(Function()
                                  окно = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(ф) ф.GetType().Name = "MessageBoxForm")
                                  Return окно IsNot Nothing
                              End Function), секунд)
        Return На(Function()
                      Dim текст = CStr(окно.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(окно))
                      окно.DialogResult = ответ
                      окно.Close()
                      Return текст
                  End Function)
    End Function

    ''' <summary>
    ''' Polls every 50 ms on the calling thread. Since Окно and Сообщение call На inside it, they
    ''' must not run on the window thread.
    ''' </summary>
    Public Shared Sub Ждать(условие As Func(Of Boolean), Optional секунд As Integer = 20)
        Dim срок = Date.Now.AddSeconds(секунд)
        Do Until условие()
            If Date.Now > срок Then Throw New TimeoutException("Не дождались за " & секунд & " с.")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failure to stop the window loop still lets the server be
    ''' killed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _главное.BeginInvoke(Sub() Application.ExitThread())
        Catch
        End Try
        Try
            _сервер.Kill()
        Catch
        End Try
    End Sub
End Class
