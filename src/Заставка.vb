''' <summary>
''' Простое окно-заставка (сплеш) с названием типовой конфигурации
''' и версией программы. Закрывается через таймер или по нажатию.
''' </summary>
Public Class Заставка
    Inherits Form

    Private WithEvents _таймер As New Timer

    ' Сколько миллисекунд показывать заставку
    Private Const ДлительностьМс As Integer = 2500

    ' Если True – заставка открыта нажатием кнопки «О программе»,
    ' счёт закрытия через таймер отключён, закрыть можно щелчком/клавишей
    Private _безТаймера As Boolean

    Public Sub New(оПрограмме As Boolean)
        ' The layout is built first and the flag is set afterwards. This is safe because the flag
        ' is read only in Shown.
        Me.New()
        _безТаймера = оПрограмме
    End Sub

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(460, 250)

        ' Фон заставки совпадает с фоном остального окна программы
        BackColor = Оформление.ЦветПоля

        ShowInTaskbar = False
        TopMost       = True
        ' This lets any key press reach the form's KeyDown even when a child control has focus.
        KeyPreview    = True

        Dim pic As New PictureBox With {
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent,
            .Bounds = New Rectangle(16, 16, 48, 48)}
        Dim ico = ЗначокПриложения()
        If ico IsNot Nothing Then pic.Image = ico.ToBitmap()

        Dim lblArticle As New Label With {
            .Text = "Финансы без проблем",
            .Font = New Font("Segoe UI", 21, FontStyle.Bold),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(210, 220, 245),
                Color.FromArgb(40, 40, 70)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 42, 440, 44)}

        Dim lblSubtitle As New Label With {
            .Text = "Клиент для Windows — PRIBEREX",
            .Font = New Font("Segoe UI", 10),
            .ForeColor = If(Оформление.Тёмная, Оформление.ЦветПриглушённый,
                Color.FromArgb(110, 110, 120)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 88, 440, 20)}

        Dim line As New Panel With {
            .BackColor = Color.FromArgb(70, 110, 160),
            .Bounds = New Rectangle(150, 118, 160, 2)}

        Dim lblVersion As New Label With {
            .Text = "Версия " & ОбновлениеПрограммы.ТекстВерсии(ОбновлениеПрограммы.ТекущаяВерсия) & " от " & ОбновлениеПрограммы.ДатаВерсии & " г.",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = If(Оформление.Тёмная, Оформление.ЦветПриглушённый,
                Color.FromArgb(110, 110, 120)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 132, 440, 18)}

        Dim lblAuthor As New Label With {
            .Text = "Автор — Иван Петров",
            .Font = New Font("Segoe UI", 10.5),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(205, 205, 215),
                Color.FromArgb(60, 60, 80)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 168, 440, 22)}

        ' The end year comes from the system clock.
        Dim lblCopyright As New Label With {
            .Text = "© Иван Петров, 2013–" & Date.Today.Year & ".  Все права защищены.",
            .Font = New Font("Segoe UI", 8.25),
            .ForeColor = If(Оформление.Тёмная, Color.FromArgb(120, 120, 128),
                Color.FromArgb(150, 150, 155)),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(10, 220, 440, 16)}

        Controls.AddRange(New Control() {pic, lblArticle, lblSubtitle, line, lblVersion, lblAuthor, lblCopyright})
        AddHandler Click, AddressOf ЗакрытьДосрочно
        ' Each child gets its own handler because a click on a label or the picture does not raise
        ' the form's Click. Only the seven controls added above are covered.
        For Each ctrl As Control In Controls
            AddHandler ctrl.Click, AddressOf ЗакрытьДосрочно
        Next

        ' Применить пользовательский масштаб сразу после того как
        ' все расположенные на форме элементы добавлены
        Масштаб.ПрименитьКОкну(Me)
    End Sub

    ' Получает значок приложения: сначала пробует достать иконку из собственного
    ' файла исполняемого, затем – из главной формы клиента, если она открыта.
    ' Возвращает Nothing, если ни один вариант не сработал.
    Private Shared Function ЗначокПриложения() As Icon
        ' Any failure here is ignored, and the search falls through to the main form's icon.
        Try
            Dim ико = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If ико IsNot Nothing Then Return ико
        Catch
        End Try
        Try
            For Each f As Form In Application.OpenForms
                If TypeOf f Is Main Then Return f.Icon
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ' Запускает таймер закрытия, когда форма появилась на экране
    Private Sub Заставка_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The timer starts here rather than in the constructor, so the 2500 ms count begins once
        ' the form is on screen. In "about" mode it never starts, and only a click or key closes
        ' the form.
        If Not _безТаймера Then
            _таймер.Interval = ДлительностьМс
            _таймер.Start()
        End If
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

    ''' <summary>
    ''' Stopping the timer here means Tick cannot call Close on a closed form. This is harmless when
    ''' the timer never started.
    ''' </summary>
    Private Sub Заставка_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        _таймер.Stop()
        _таймер.Dispose()
    End Sub

    'Рисует тонкую рамку по краю формы, чтобы граница заставки
    'была заметна на фоне окна
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Drawing.Pen(Оформление.ЦветРамки)
            ' The width and height are reduced by one because DrawRectangle also paints the right
            ' and bottom edge pixels. On a 460×250 form the outline covers pixels 0–459 by 0–249
            ' and stays fully visible.
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class
