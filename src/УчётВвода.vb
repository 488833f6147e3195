''' <summary>
''' Фильтр сообщений приложения для блокировки при бездействии (Main.ПостроитьБлокировку):
''' о каждом вводе пользователя — клавиатура и мышь — сообщает вызовом приВводе.
''' Сообщения не поглощает: они идут дальше своим окнам.
''' </summary>
Friend Class УчётВвода
    Implements IMessageFilter

    ' WM_KEYDOWN … WM_SYSDEADCHAR: клавиши, в том числе с Alt (WM_SYSKEYDOWN).
    Private Const WM_KEYFIRST As Integer = &H100
    Private Const WM_KEYLAST As Integer = &H109
    ' WM_MOUSEMOVE … WM_MOUSEHWHEEL: движение, кнопки, колесо.
    Private Const WM_MOUSEFIRST As Integer = &H200
    Private Const WM_MOUSELAST As Integer = &H20E

    Private ReadOnly _приВводе As Action

    Public Sub New(приВводе As Action)
        _приВводе = приВводе
    End Sub

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If (m.Msg >= WM_KEYFIRST AndAlso m.Msg <= WM_KEYLAST) OrElse (m.Msg >= WM_MOUSEFIRST AndAlso m.Msg <= WM_MOUSELAST) Then
            _приВводе()
        End If
        ' False lets the message through to its window.
        Return False
    End Function
End Class
