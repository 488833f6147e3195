'''----G·РАЗДЕЛ·Плашка·ожидания·ответа·Сервера----
''' <summary>Компактная неактивирующая плашка «ждём ответа Сервера»: счётчик
''' прошедшего времени, кнопка «Прервать» и кнопка «Ждать ещё» (видна только
''' когда лимит сработал). Окно не забирает фокус у основной работы пользователя
''' и не показывает отдельной кнопки на панели задач.</summary>
Partial Friend Class ПлашкаОжидания
    Inherits Form
    Implements IMessageFilter

    ''' <summary>Нажата кнопка «Прервать» (пользователь хочет оборвать ожидание).</summary>
    Friend ReadOnly Property Прервано As Boolean
        Get
            Return _прервано
        End Get
    End Property

    ''' <summary>Выдаёт флаг «ждать ещё» и сбрасывает его (UI-поток).</summary>
    Friend Function ВзятьЖдатьЕщё() As Boolean
        ' Read-and-clear: each "keep waiting" request is reported once, and later calls return
        ' False until the user asks again.
        If Not _ждатьЕщё Then Return False
        _ждатьЕщё = False
        Return True
    End Function

    ''' <summary>
    ''' The panel never takes focus from the owner form when shown, which is why its keys are
    ''' caught by the message filter rather than by the form.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Sub New(текстЗапроса As String, клавишиДоступны As Boolean)
        _клавишиДоступны = клавишиДоступны
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Text = "Запрос к Серверу"
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        ControlBox = False
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(360, 96)

        _надписьЗапроса.Text = КороткоОЗапросе(текстЗапроса)
        _надписьЗапроса.Location = New Point(10, 8)
        _надписьЗапроса.Size = New Size(340, 16)
        _надписьЗапроса.AutoEllipsis = True

        _полоса.Location = New Point(10, 28)
        _полоса.Size = New Size(340, 12)
        _полоса.Style = ProgressBarStyle.Marquee
        _полоса.MarqueeAnimationSpeed = 30

        _надписьВремени.Location = New Point(10, 48)
        _надписьВремени.Size = New Size(340, 16)
        _надписьВремени.AutoEllipsis = True
        _надписьВремени.ForeColor = SystemColors.GrayText

        ' Кнопки - без фокуса (TabStop=False), чтобы не отнимать его у основной работы
        _кнопкаПрервать.Text = If(клавишиДоступны, "Прервать (Esc)", "Прервать")
        _кнопкаПрервать.Size = New Size(110, 24)
        _кнопкаПрервать.Location = New Point(240, 66)
        _кнопкаПрервать.TabStop = False

        _кнопкаЖдатьЕщё.Text = If(клавишиДоступны, "Ждать ещё (Enter)", "Ждать ещё")
        _кнопкаЖдатьЕщё.Size = New Size(120, 24)
        _кнопкаЖдатьЕщё.Location = New Point(114, 66)
        _кнопкаЖдатьЕщё.TabStop = False
        _кнопкаЖдатьЕщё.Visible = False

        Controls.Add(_надписьЗапроса)
        Controls.Add(_полоса)
        Controls.Add(_надписьВремени)
        Controls.Add(_кнопкаЖдатьЕщё)
        Controls.Add(_кнопкаПрервать)

        AddHandler _кнопкаПрервать.Click, Sub() _прервано = True
        AddHandler _кнопкаЖдатьЕщё.Click, Sub() ЗапроситьЕщёВремя()
    End Sub

    ''' <summary>Пользователь решил подождать ещё: плашка возвращается к обычному виду ожидания.</summary>
    Private Sub ЗапроситьЕщёВремя()
        _ждатьЕщё = True
        ' Clearing this lets the next Обновить with истекло = True bring back the expired look
        ' and the button.
        _видИстекло = False
        _кнопкаЖдатьЕщё.Visible = False
        _надписьВремени.ForeColor = SystemColors.GrayText
        _полоса.MarqueeAnimationSpeed = 30
    End Sub

    ''' <summary>Показывает плашку в правом нижнем углу рабочей области окна-владельца.</summary>
    Friend Sub Показать(владелец As Form)
        Dim область As Rectangle
        If владелец IsNot Nothing AndAlso владелец.IsHandleCreated Then
            область = владелец.RectangleToScreen(владелец.ClientRectangle)
            ' The panel is owned only when the owner has a handle. Otherwise it is placed on
            ' the primary screen's working area without an owner.
            Me.Owner = владелец
        Else
            область = Screen.PrimaryScreen.WorkingArea
        End If
        ' Example: owner client area Right 1000, Bottom 700, panel 376×130 gives (608, 538).
        ' Max(0, …) keeps the panel on screen when the owner is smaller than it.
        Location = New Point(
            Math.Max(0, область.Right - Width - 16),
            Math.Max(0, область.Bottom - Height - 32))
        MyBase.Show()
        ' Фильтр клавиш ставится один раз и только когда клавиши доступны
        If _клавишиДоступны AndAlso Not _фильтрПоставлен Then
            Application.AddMessageFilter(Me)
            _фильтрПоставлен = True
        End If
    End Sub

    ''' <summary>Esc, Enter или пробел перехватываются до того, как нажатие уйдёт
    ''' в основную форму: окно неактивирующее, клавиатурный фокус остаётся у основной
    ''' работы, а ожидание всё равно реагирует на клавиши.</summary>
    Public Function PreFilterMessage(ByRef сообщение As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Only key-down and system-key-down messages count (WM_KEYDOWN, WM_SYSKEYDOWN). Key-up
        ' and everything else pass through. The filter sees messages for every window on this
        ' UI thread.
        If сообщение.Msg <> &H100 AndAlso сообщение.Msg <> &H104 Then Return False
        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.Visible Then Return False
        ' The low 16 bits of WParam hold the virtual key code.
        Dim клавиша = CType(сообщение.WParam.ToInt32() And &HFFFF, Keys)
        If клавиша = Keys.Escape Then
            _прервано = True
            ' Returning True swallows Esc so the main form never receives it.
            Return True
        End If
        If клавиша = Keys.Enter OrElse клавиша = Keys.Space Then
            ' Enter и пробел перехватываются, только пока видна кнопка «Ждать ещё»
            If Not _кнопкаЖдатьЕщё.Visible Then Return False
            ЗапроситьЕщёВремя()
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The application's filter list keeps a reference to this form. Removing it on close
        ' stops keys from being intercepted once the panel is gone.
        If _фильтрПоставлен Then
            _фильтрПоставлен = False
            Application.RemoveMessageFilter(Me)
        End If
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>UI-поток. <paramref name="секунд"/> - прошедшее время; если
    ''' <paramref name="истекло"/>, показывает про сработавший лимит и кнопку
    ''' «Ждать ещё». Полоска движущаяся, пока лимит не сработал,
    ''' и статическая - когда вопрос к пользователю активен.</summary>
    Friend Sub Обновить(секунд As Integer, истекло As Boolean, пределСекунд As Integer)
        ' May be called after the panel has closed; it then does nothing.
        If Me.IsDisposed OrElse Me.Disposing Then Return
        If истекло <> _видИстекло Then
            _видИстекло = истекло
            If истекло Then
                _надписьВремени.ForeColor = Color.Firebrick
                _полоса.MarqueeAnimationSpeed = 0
                _кнопкаЖдатьЕщё.Visible = True
            End If
            _показанныеСекунды = -1
        End If
        ' Repeated calls within the same second leave the label untouched.
        If секунд = _показанныеСекунды Then Return
        _показанныеСекунды = секунд
        If истекло Then
            ' Example: секунд 45, пределСекунд 30 gives "Сервер молчит 45 с (ожидание 30 с)".
            _надписьВремени.Text = "Сервер молчит " & секунд.ToString() & " с" &
                                   " (ожидание " & пределСекунд.ToString() & " с)"
        Else
            _надписьВремени.Text = "Ожидание ответа: " & секунд.ToString() & " с"
        End If
    End Sub

    Private Shared Function КороткоОЗапросе(текстЗапроса As String) As String
        If String.IsNullOrEmpty(текстЗапроса) Then Return "Запрос к Серверу"
        ' Only the first non-empty line is kept, trimmed. A 100-character line becomes its
        ' first 60 characters plus "…".
        Dim строки = текстЗапроса.Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
        If строки.Length = 0 Then Return "Запрос к Серверу"
        Dim строка = строки(0).Trim()
        If строка.Length > 60 Then строка = строка.Substring(0, 60) & "…"
        Return "Запрос: " & строка
    End Function
End Class
'''----G~РАЗДЕЛ·Плашка·ожидания·ответа·Сервера----
