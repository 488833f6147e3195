'''----G·РАЗДЕЛ·Неблокирующие·уведомления·(плашки·в·углу·основного·окна)----
''' <summary>Неблокирующие уведомления в правом нижнем углу основного окна:
''' цветная плашка, которая молча гаснет за несколько секунд (наведение на
''' неё приостанавливает угасание).</summary>
Friend Module Уведомления
    ''' <summary>
    ''' Default lifetime. ПлашкаУведомления raises anything below 1000 ms to 1000.
    ''' </summary>
    Private Const ВремяПоказаМс As Integer = 4000
    ''' <summary>
    ''' When a fifth notice arrives, the oldest open one is closed first.
    ''' </summary>
    Private Const МаксПлашек As Integer = 4
    ''' <summary>
    ''' Touched only on the main window's UI thread, because every path reaches it through
    ''' ПоказатьВПотокеОкон or a FormClosed handler.
    ''' </summary>
    Private ReadOnly _открытые As New List(Of ПлашкаУведомления)()

    Friend Enum ВидУведомления
        Успех      ' зелёная полоска
        Сведение   ' нейтральное информирование - синяя полоска
        Внимание   ' оранжевая полоска: предупреждение
    End Enum

    ''' <summary>Показывает уведомление: из любого потока через BeginInvoke на UI-поток
    ''' основного окна, из его потока - сразу. Сбой показа уведомления - сбой
    ''' интерфейса, не далее: проглатывается, чтобы не обрушить вызывающую работу.</summary>
    Friend Sub Показать(текст As String, Optional заголовок As String = "",
                        Optional вид As ВидУведомления = ВидУведомления.Успех,
                        Optional времяМс As Integer = ВремяПоказаМс)
        Dim главное = ОжиданиеОбмена.ГлавноеОкно()
        ' Without a main window or its handle the notice is dropped, since BeginInvoke needs a
        ' handle.
        If главное Is Nothing OrElse Not главное.IsHandleCreated Then Return
        Dim действие As New MethodInvoker(
            Sub() ПоказатьВПотокеОкон(главное, текст, заголовок, вид, времяМс))
        Try
            If главное.InvokeRequired Then
                главное.BeginInvoke(действие)
            Else
                действие()
            End If
        Catch
        End Try
    End Sub

    Private Sub ПоказатьВПотокеОкон(главное As Form, текст As String, заголовок As String,
                                    вид As ВидУведомления, времяМс As Integer)
        Try
            ПодчиститьЗакрытые()
            ' Лимит одновременных плашек - чтобы пачка уведомлений
            ' не накрывала рабочую область
            While _открытые.Count >= МаксПлашек
                ' Index 0 is always the oldest, because new notices are appended. It leaves
                ' the list before Close, so its FormClosed handler finds nothing to remove.
                Dim старая = _открытые(0)
                _открытые.RemoveAt(0)
                Try
                    старая.Close()
                Catch
                End Try
            End While
            Dim плашка As New ПлашкаУведомления(заголовок, текст, вид, времяМс)
            AddHandler плашка.FormClosed,
                Sub()
                    ' Closing any notice restacks the rest, so no gap is left where it was.
                    _открытые.Remove(плашка)
                    ПереставитьПлашки(главное)
                End Sub
            _открытые.Add(плашка)
            плашка.Показать(главное)
            ПереставитьПлашки(главное)
        Catch
        End Try
    End Sub

    Private Sub ПодчиститьЗакрытые()
        For Индекс = _открытые.Count - 1 To 0 Step -1
            If _открытые(Индекс).IsDisposed Then _открытые.RemoveAt(Индекс)
        Next
    End Sub

    Private Sub ПереставитьПлашки(главное As Form)
        Dim область As Rectangle
        If главное IsNot Nothing AndAlso главное.IsHandleCreated Then
            область = главное.RectangleToScreen(главное.ClientRectangle)
        Else
            область = Screen.PrimaryScreen.WorkingArea
        End If
        ' The newest notice sits lowest, 32 px above the client bottom, and older ones stack
        ' upward with 6 px gaps. Example: Bottom 700 and heights 80 give y = 588, then 502.
        Dim низ = область.Bottom - 32
        For Индекс = _открытые.Count - 1 To 0 Step -1
            Dim плашка = _открытые(Индекс)
            If плашка.IsDisposed Then
                Continue For
            End If
            Try
                плашка.Location = New Point(
                    Math.Max(0, область.Right - плашка.Width - 16),
                    Math.Max(0, низ - плашка.Height))
            Catch
                ' A notice that fails to move reserves no space in the stack.
                Continue For
            End Try
            низ -= плашка.Height + 6
        Next
    End Sub
End Module
'''----G~РАЗДЕЛ·Неблокирующие·уведомления·(плашки·в·углу·основного·окна)----
