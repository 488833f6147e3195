''' <summary>
''' Borderless, topmost splash window, centred on screen, showing the application icon plus title,
''' version and credit labels in colours that follow the current light or dark theme. The
''' parameterless constructor builds the whole layout. The Boolean constructor chains to it and,
''' when passed True, keeps the window open until the user acts. Once shown, a 2.5-second timer
''' closes it unless auto-close is suppressed; a click on the form or any child, or any key, closes
''' it sooner. Closing stops and disposes the timer, and OnPaint draws a one-pixel frame.
''' </summary>
Public Class Заставка
    Inherits Form

    Private WithEvents _таймер As New Timer()
    Private Const ДлительностьМс As Integer = 2500
    Private Const ДатаВерсии As String = "31.08.2026 г."

    ' Если задано, заставка не закрывается по таймеру.
    Private _безТаймера As Boolean

    Public Sub New(оПрограмме As Boolean)
        ' The full layout is built first. The flag can be set afterwards because it is read only
        ' when the form is shown.
        Me.New()
        _безТаймера = оПрограмме
    End Sub

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(460, 250)
        BackColor = Оформление.ЦветПоля
        ShowInTaskbar = False
        TopMost = True
        ' Key presses reach the form's KeyDown handler first, even when a child control holds
        ' focus, so any key closes the window.
        KeyPreview = True

        Dim лого = New PictureBox With {
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent,
            .Bounds = New Rectangle(16, 16, 48, 48)
        }
        Dim knimg = ЗначокПриложения()
        ' If no icon is found, the picture box stays empty and the rest of the layout is
        ' unchanged.
        If knimg IsNot Nothing Then лого.Image = knimg.ToBitmap()

        Dim название = New Label With {
            .Text = "Финансы без проблем",
            .Font = New Font("Segoe UI", 21.0!, FontStyle.Bold),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(210, 220, 245),
                                          Color.FromArgb(40, 40, 70)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 42, 440, 44)
        }
        Dim подзаголовок = New Label With {
            .Text = "Клиент для Windows — PRIBEREX",
            .Font = New Font("Segoe UI", 10.0!),
            .ForeColor = If(Оформление.Тёмная, Оформление.ЦветПриглушённый,
                                          Color.FromArgb(110, 110, 120)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 88, 440, 20)
        }

        Dim черта = New Panel With {
            .BackColor = Color.FromArgb(70, 110, 160),
            .Bounds = New Rectangle(150, 118, 160, 2)
        }

        ' Minor is padded to two digits, so version 3.5 reads "3.05".
        Dim версия = $"{My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor:00}"
        Dim подверсии = New Label With {
            .Text = $"Версия {версия} от {ДатаВерсии}",
            .Font = New Font("Segoe UI", 9.0!),
            .ForeColor = If(Оформление.Тёмная, Оформление.ЦветПриглушённый,
                                          Color.FromArgb(110, 110, 120)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 132, 440, 18)
        }
        Dim автор = New Label With {
            .Text = "Автор — Александр Weltaren",
            .Font = New Font("Segoe UI", 10.5!),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(205, 205, 215),
                                          Color.FromArgb(60, 60, 80)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 168, 440, 22)
        }
        Dim подпись = New Label With {
            .Text = $"© Александр Weltaren, 2013–{DateTime.Today.Year}.  Все права защищены.",
            .Font = New Font("Segoe UI", 8.25!),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(120, 120, 128),
                                          Color.FromArgb(150, 150, 155)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 220, 440, 16)
        }

        Controls.AddRange(New Control() {
            лого, название, подзаголовок, черта, подверсии, автор, подпись})

        ' This must follow AddRange. Controls added later would not close the window on click.
        AddHandler Click, AddressOf ЗакрытьДосрочно
        For Each c As Control In Controls
            AddHandler c.Click, AddressOf ЗакрытьДосрочно
        Next
    End Sub

    ''' <summary>
    ''' Tries the icon associated with the running executable first. If that throws or yields
    ''' nothing, it falls back to the icon of any open Main form. Errors are swallowed, so the
    ''' result is Nothing rather than an exception.
    ''' </summary>
    Private Shared Function ЗначокПриложения() As Icon
        Try
            Dim ик = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If ик IsNot Nothing Then Return ик
        Catch
        End Try
        Try
            For Each ф As Form In Application.OpenForms
                If TypeOf ф Is Main Then Return ф.Icon
            Next
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub Заставка_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' With the flag set, the timer never starts, so only a click or key press closes the
        ' window.
        If _безТаймера Then Return
        _таймер.Interval = ДлительностьМс
        _таймер.Start()
    End Sub

    Private Sub Таймер_Tick(sender As Object, e As EventArgs) Handles _таймер.Tick
        Close()
    End Sub

    Private Sub Заставка_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ЗакрытьДосрочно(Nothing, Nothing)
    End Sub

    Private Sub ЗакрытьДосрочно(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub Заставка_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        _таймер.Stop()
        ' The form owns the timer. Disposing it here covers every way of closing: timer tick,
        ' click or key.
        _таймер.Dispose()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using ручка = New Pen(Оформление.ЦветРамки)
            ' The right and bottom edges are reduced by one because the outline covers width+1
            ' pixels. On a 460-wide form it spans columns 0 to 459.
            e.Graphics.DrawRectangle(ручка, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class
