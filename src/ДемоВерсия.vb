''' <summary>
''' In demo builds, an unregistered copy gets a one-shot countdown; when it fires, the registration
''' form opens, and unless registration succeeds, answers are cleared and the process ends.
''' </summary>
Module ДемоВерсия
#Const Демо = True

#If Демо Then
    Public Const ЭтоДемоВерсия As Boolean = True
#End If

    Public Const МинутРаботы As Integer = 20

    Private _таймер As Timer

    Public Sub ЗапуститьОтсчёт()
#If Демо Then
        If Not Лицензия.Настроена Then Return

        ' Лицензия уже активирована
        If Лицензия.Зарегистрирована Then Return

        ' Таймер отсчёта времени
        _таймер = New Timer()
        ' 20 minutes × 60 × 1000 gives 1,200,000 milliseconds.
        _таймер.Interval = МинутРаботы * 60 * 1000
        AddHandler _таймер.Tick, AddressOf ВремяИстекло
        _таймер.Start()
#End If
    End Sub

    Private Sub ВремяИстекло(sender As Object, e As EventArgs)
        ' Stopping first keeps Tick from firing again while the modal form is open.
        _таймер.Stop()

        Using Форма As New РегистрацияПрограммы(True)
            Форма.ShowDialog()
        End Using

        If Лицензия.Зарегистрирована Then Return

        ' Errors while clearing are ignored so the exit still happens.
        Try
            ПочиститьОтветы()
        Catch
        End Try

        Environment.Exit(0)
    End Sub

End Module
