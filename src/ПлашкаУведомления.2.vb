''' <summary>Одна плашка: появляется в углу без активации, остаётся заданное
''' время и плавно гаснет; наведение мыши останавливает угасание.
''' Клик тут же закрывает её.</summary>
Partial Friend Class ПлашкаУведомления
    Inherits Form

    ''' <summary>
    ''' Returning True lets the notice appear without taking focus away from the main window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Sub New(заголовок As String, текст As String, вид As Уведомления.ВидУведомления,
                   времяМс As Integer)
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        ControlBox = False
        StartPosition = FormStartPosition.Manual

        Dim цветФона As Color, цветПолоски As Color
        ' Any kind other than Сведение and Внимание, including Успех, gets the green colours.
        Select Case вид
            Case Уведомления.ВидУведомления.Сведение
                цветФона = Color.FromArgb(232, 240, 254)
                цветПолоски = Color.FromArgb(21, 101, 192)
            Case Уведомления.ВидУведомления.Внимание
                цветФона = Color.FromArgb(255, 243, 224)
                цветПолоски = Color.FromArgb(230, 126, 0)
            Case Else
                цветФона = Color.FromArgb(232, 245, 233)
                цветПолоски = Color.FromArgb(46, 125, 50)
        End Select
        BackColor = цветФона

        ' Полоска цвета - сбоку, чтобы вид сообщал о значении уведомления ещё до прочтения
        _полоскаЦвета.BackColor = цветПолоски
        _полоскаЦвета.Dock = DockStyle.Left
        _полоскаЦвета.Width = 4

        ' Заголовок - отдельной строкой, полужирным, цветом полоски
        _надписьЗаголовок.AutoSize = False
        _надписьЗаголовок.Font = New Font(Font, FontStyle.Bold)
        _надписьЗаголовок.ForeColor = цветПолоски
        _надписьЗаголовок.Location = New Point(14, 8)
        _надписьЗаголовок.Size = New Size(ШиринаТекста, 18)
        _надписьЗаголовок.Text = If(String.IsNullOrEmpty(заголовок), "Готово", заголовок)
        _надписьЗаголовок.AutoEllipsis = True

        ' Текст - ниже заголовка, с переносом; высота по тексту, от 18 до 90
        Dim высота = 18
        ' The text height is measured with word wrapping at ШиринаТекста; if measuring fails, one
        ' line of 18 is used. The clamp below turns a measured 130 into 90 and a measured 10 into
        ' 18.
        Try
            высота = TextRenderer.MeasureText(If(текст, ""), Font,
                New Size(ШиринаТекста, 0), TextFormatFlags.WordBreak).Height
        Catch
            высота = 18
        End Try
        высота = Math.Max(18, Math.Min(высота, 90))
        _надписьТекст.AutoSize = False
        _надписьТекст.Location = New Point(14, 28)
        _надписьТекст.Size = New Size(ШиринаТекста, высота)
        _надписьТекст.Text = If(текст, "")
        _надписьТекст.AutoEllipsis = True
        ' The width adds a 14 left margin and a 12 right margin to the text width. The height adds
        ' 40: the 28 above the text plus 12 below it. For example, a text height of 18 gives a
        ' client height of 58.
        ClientSize = New Size(14 + ШиринаТекста + 12, высота + 40)

        Controls.Add(_надписьЗаголовок)
        Controls.Add(_надписьТекст)
        Controls.Add(_полоскаЦвета)

        ' Клик по плашке или любому её элементу закрывает её
        For Each Элемент As Control In New Control() {Me, _надписьЗаголовок, _надписьТекст, _полоскаЦвета}
            AddHandler Элемент.Click, Sub() ЗакрытьСразу()
        Next

        ' Very short or non-positive durations are raised to one second, so 0 or -5 both become
        ' 1000.
        _остатокМс = Math.Max(1000, времяМс)
        _таймер.Interval = ШагТаймераМс
        AddHandler _таймер.Tick, AddressOf Таймер_Тик
    End Sub

    ''' <summary>Показывает неактивирующим и запускает отсчёт угасания.</summary>
    Friend Sub Показать(владелец As Form)
        If владелец IsNot Nothing AndAlso владелец.IsHandleCreated Then Me.Owner = владелец
        MyBase.Show()
        ' The countdown starts only after the form is shown, so the full time is spent on screen.
        _таймер.Start()
    End Sub

    Private Sub Таймер_Тик(sender As Object, e As EventArgs)
        If Me.IsDisposed OrElse Me.Disposing Then Return
        ' Both Bounds and MousePosition are in screen coordinates, so this checks whether the
        ' cursor is over the notice.
        If Me.Bounds.Contains(MousePosition) Then
            ' Под курсором уведомление не угасает; после ухода мыши
            ' остаётся на экране не меньше секунды
            Opacity = 1
            _остатокМс = Math.Max(_остатокМс, 1000)
            Return
        End If
        ' Each tick subtracts one step. During the last УгасаниеМс the opacity is proportional to
        ' the time left, never below 0.1. For example, with half of УгасаниеМс left the opacity is
        ' 0.5.
        _остатокМс -= ШагТаймераМс
        If _остатокМс <= 0 Then
            ЗакрытьСразу()
        ElseIf _остатокМс <= УгасаниеМс Then
            Opacity = Math.Max(0.1, _остатокМс / CDbl(УгасаниеМс))
        End If
    End Sub

    ''' <summary>
    ''' Any failure from stopping or closing is swallowed, so a repeated click or tick cannot raise
    ''' an error.
    ''' </summary>
    Private Sub ЗакрытьСразу()
        Try
            _таймер.Stop()
            Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped and disposed when the form closes. The IsDisposed check in Таймер_Тик
    ''' covers a tick that is already queued.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            _таймер.Stop()
            _таймер.Dispose()
        Catch
        End Try
        MyBase.OnFormClosed(e)
    End Sub
End Class
