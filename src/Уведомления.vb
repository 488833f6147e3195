''' <summary>
''' Shows transient notification toasts stacked in the bottom-right corner of the main window's
''' client area. Показать hands the work to the main window's thread with BeginInvoke when called
''' from another thread. ПоказатьВПотокеОкон then drops disposed toasts, closes the oldest until
''' there is room, creates a ПлашкаУведомления and restacks the column. Each toast removes itself
''' from the shared _открытые list on FormClosed and triggers another restack. A toast counts down
''' its own lifetime on a timer, fades out near the end, pauses while hovered and closes on click.
''' </summary>
Module Уведомления

    Friend Enum ВидУведомления
        Успех
        Сведение
        Внимание
    End Enum

    Private Const ВремяПоказаМс As Integer = 4000
    Private Const МаксПлашек As Integer = 4

    Private ReadOnly _открытые As New List(Of ПлашкаУведомления)

    '  Показывает всплывающее уведомление в правом нижнем углу
    Friend Sub Показать(текст As String, Optional заголовок As String = "",
                        Optional вид As ВидУведомления = ВидУведомления.Успех,
                        Optional времяМс As Integer = ВремяПоказаМс)
        Dim главное = ОжиданиеОбмена.ГлавноеОкно()
        ' With no main window or no window handle yet, the notification is dropped, because
        ' InvokeRequired and BeginInvoke need a handle.
        If главное Is Nothing OrElse Not главное.IsHandleCreated Then Return
        Dim показ As MethodInvoker =
            Sub() ПоказатьВПотокеОкон(главное, текст, заголовок, вид, времяМс)
        ' Errors from marshalling, such as a window being torn down, are swallowed so that a
        ' notification never throws to its caller.
        Try
            If главное.InvokeRequired Then
                главное.BeginInvoke(показ)
            Else
                показ()
            End If
        Catch
        End Try
    End Sub

    Private Sub ПоказатьВПотокеОкон(главное As Form, текст As String, заголовок As String,
                                    вид As ВидУведомления, времяМс As Integer)
        Try
            ПодчиститьЗакрытые()
            '  лишние, оставшиеся в стопке — самые старые — закрываем
            While _открытые.Count >= МаксПлашек
                Dim старая = _открытые(0)
                ' The toast is removed before Close, so the FormClosed handler's own Remove finds
                ' nothing and does no harm.
                _открытые.RemoveAt(0)
                Try
                    старая.Close()
                Catch
                End Try
            End While
            Dim плашка As New ПлашкаУведомления(заголовок, текст, вид, времяМс)
            ' Removing and restacking on close lets the remaining toasts slide down into the freed
            ' gap.
            AddHandler плашка.FormClosed, Sub()
                                              _открытые.Remove(плашка)
                                              ПереставитьПлашки(главное)
                                          End Sub
            _открытые.Add(плашка)
            плашка.Показать(главное)
            ПереставитьПлашки(главное)
        Catch
        End Try
    End Sub

    '  Убираем из списка уже закрытые плашки
    Private Sub ПодчиститьЗакрытые()
        ' Walking backwards keeps RemoveAt from shifting indices that have not been checked yet.
        For i = _открытые.Count - 1 To 0 Step -1
            If _открытые(i).IsDisposed Then _открытые.RemoveAt(i)
        Next
    End Sub

    '  Выстраивает открытые плашки в столбик от нижнего правого угла вверх
    Private Sub ПереставитьПлашки(главное As Form)
        Dim рабочаяОбласть As Rectangle
        If главное IsNot Nothing AndAlso главное.IsHandleCreated Then
            рабочаяОбласть = главное.RectangleToScreen(главное.ClientRectangle)
        Else
            рабочаяОбласть = Screen.PrimaryScreen.WorkingArea
        End If
        ' The newest toast, last in the list, sits at the bottom and older ones go above it with a
        ' 6 px gap. For example, with bottom 1000 and 80 px toasts, the newest gets top 888 and
        ' the next gets 802.
        Dim снизу = рабочаяОбласть.Bottom - 32
        For i = _открытые.Count - 1 To 0 Step -1
            Dim плашка = _открытые(i)
            If плашка.IsDisposed Then Continue For
            Try
                плашка.Location = New Point(
                    Math.Max(0, рабочаяОбласть.Right - плашка.Width - 16),
                    Math.Max(0, снизу - плашка.Height))
            Catch
                ' A toast that fails to move is skipped and does not use up vertical space.
                Continue For
            End Try
            снизу -= (плашка.Height + 6)
        Next
    End Sub

End Module

'  Всплывающая плашка уведомления: заголовок, текст, цветная полоска сбоку
'  Сама закрывается через время; пока над ней курсор мыши — не закрывается
Friend Class ПлашкаУведомления
    Inherits Form

    Private Const ШагТаймераМс As Integer = 250
    Private Const УгасаниеМс As Integer = 750
    Private Const ШиринаТекста As Integer = 300

    Private ReadOnly _таймер As New Timer
    Private ReadOnly _надписьЗаголовок As New Label
    Private ReadOnly _надписьТекст As New Label
    Private ReadOnly _полоскаЦвета As New Panel
    Private _остатокМс As Integer

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Sub New(заголовок As String, текст As String, вид As ВидУведомления, времяМс As Integer)
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        ControlBox = False
        StartPosition = FormStartPosition.Manual

        Dim фон As Color, акцент As Color
        ' Успех and any value not listed fall into the green colour pair.
        Select Case вид
            Case ВидУведомления.Сведение
                фон = Color.FromArgb(232, 240, 254) : акцент = Color.FromArgb(21, 101, 192)
            Case ВидУведомления.Внимание
                фон = Color.FromArgb(255, 243, 224) : акцент = Color.FromArgb(230, 126, 0)
            Case Else
                фон = Color.FromArgb(232, 245, 233) : акцент = Color.FromArgb(46, 125, 50)
        End Select
        BackColor = фон

        _полоскаЦвета.BackColor = акцент
        _полоскаЦвета.Dock = DockStyle.Left
        _полоскаЦвета.Width = Масштаб.Пкс(4)

        _надписьЗаголовок.AutoSize = False
        _надписьЗаголовок.Font = New Font(Font, FontStyle.Bold)
        _надписьЗаголовок.ForeColor = акцент
        _надписьЗаголовок.Location = New Point(Масштаб.Пкс(14), Масштаб.Пкс(8))
        _надписьЗаголовок.Size = New Size(Масштаб.Пкс(ШиринаТекста), Масштаб.Пкс(18))
        _надписьЗаголовок.Text = If(String.IsNullOrEmpty(заголовок), "Готово", заголовок)
        _надписьЗаголовок.AutoEllipsis = True

        '  высота блока текста — по тексту, от 18 до 90 пикселей (в масштабе)
        Dim высотаТекста As Integer = Масштаб.Пкс(18)
        ' Text is measured with word wrap at the scaled 300 px width. If measuring fails, the
        ' block falls back to a single 18 px line.
        Try
            высотаТекста = TextRenderer.MeasureText(If(текст, ""), Font,
                New Size(Масштаб.Пкс(ШиринаТекста), 0), TextFormatFlags.WordBreak).Height
        Catch
            высотаТекста = Масштаб.Пкс(18)
        End Try
        высотаТекста = Math.Max(Масштаб.Пкс(18), Math.Min(высотаТекста, Масштаб.Пкс(90)))

        _надписьТекст.AutoSize = False
        _надписьТекст.Location = New Point(Масштаб.Пкс(14), Масштаб.Пкс(28))
        _надписьТекст.Size = New Size(Масштаб.Пкс(ШиринаТекста), высотаТекста)
        _надписьТекст.Text = If(текст, "")
        _надписьТекст.AutoEllipsis = True

        ' The extra 40 scaled pixels cover the title row at 8, the text starting at 28, and a
        ' bottom margin.
        ClientSize = New Size(Масштаб.Пкс(326),
                              высотаТекста + Масштаб.Пкс(40))

        Controls.Add(_надписьЗаголовок)
        Controls.Add(_надписьТекст)
        Controls.Add(_полоскаЦвета)

        '  клик по плашке закрывает её сразу
        For Each элемент As Control In New Control() {Me, _надписьЗаголовок, _надписьТекст, _полоскаЦвета}
            ' Child controls do not pass their clicks to the form, so each control gets its own
            ' handler.
            AddHandler элемент.Click, Sub() ЗакрытьСразу()
        Next

        ' The lifetime is at least one second and is counted down in 250 ms steps by Таймер_Тик.
        _остатокМс = Math.Max(1000, времяМс)
        _таймер.Interval = ШагТаймераМс
        AddHandler _таймер.Tick, AddressOf Таймер_Тик
    End Sub

    Friend Sub Показать(владелец As Form)
        If владелец IsNot Nothing AndAlso владелец.IsHandleCreated Then Owner = владелец
        MyBase.Show()
        ' The countdown starts only once the toast is on screen.
        _таймер.Start()
    End Sub

    Private Sub Таймер_Тик(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing Then Return
        '  курсор над плашкой — пока не считаем время ожидания
        If Bounds.Contains(Control.MousePosition) Then
            ' Hovering restores full opacity and keeps at least one second in reserve, so moving
            ' the mouse away leaves time to read before the fade.
            Opacity = 1
            _остатокМс = Math.Max(_остатокМс, 1000)
            Return
        End If
        ' With the default 4000 ms: at 750 the opacity is 1.0, at 500 it is 0.67, at 250 it is
        ' 0.33, and at 0 the toast closes.
        _остатокМс -= ШагТаймераМс
        If _остатокМс <= 0 Then
            ЗакрытьСразу()
        ElseIf _остатокМс <= УгасаниеМс Then
            Opacity = Math.Max(0.1, _остатокМс / CDbl(УгасаниеМс))
        End If
    End Sub

    Private Sub ЗакрытьСразу()
        Try
            _таймер.Stop()
            Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped and disposed on every close path, including trimming by the module, so
    ''' no tick arrives after the form is gone.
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
