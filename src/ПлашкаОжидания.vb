'  Плашка «Запрос к Серверу» (ОжиданиеОбмена): маленькое немодальное окно, показывается без активации
'  Показывает, что запрос ещё выполняется (бегущая полоса + прошедшее время) и состояние каталога обмена;
'  когда сервер молчит дольше предела, полоса останавливается и появляется кнопка «Ждать ещё»
'  Клавиши (если доступны): Esc — прервать запрос, Enter/Пробел — ждать ещё
Friend Class ПлашкаОжидания
    Inherits Form
    Implements IMessageFilter

    '  пользователь прервал ожидание (Esc или кнопка «Прервать»)
    Friend ReadOnly Property Прервано As Boolean
        Get
            Return _прервано
        End Get
    End Property

    '  пользователь выбрал «Ждать ещё» — возвращает Истину один раз и сбрасывает признак
    Friend Function ВзятьЖдатьЕщё() As Boolean
        ' One-shot flag: the waiting code reads it once per request for more time.
        If Not _ждатьЕщё Then Return False
        _ждатьЕщё = False
        Return True
    End Function

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Private ReadOnly _надписьЗапроса As New Label
    Private ReadOnly _надписьВремени As New Label
    Private ReadOnly _полоса As New ProgressBar
    Private ReadOnly _кнопкаПрервать As New Button
    Private ReadOnly _кнопкаЖдатьЕщё As New Button
    Private _прервано As Boolean
    Private _ждатьЕщё As Boolean

    '  запрос только читает — другой текст при потерянном ответе
    Private ReadOnly _толькоЧтение As Boolean
    ''' <summary>
    ''' -1 never equals a real seconds count, so the first Обновить always writes the text.
    ''' </summary>
    Private _показанныеСекунды As Integer = -1
    Private _видИстекло As Boolean
    Private _видСостояние As ОжиданиеОбмена.СостояниеКаталога = ОжиданиеОбмена.СостояниеКаталога.Обычное
    Private ReadOnly _клавишиДоступны As Boolean
    Private _фильтрПоставлен As Boolean

    Friend Sub New(текстЗапроса As String, клавишиДоступны As Boolean)
        _клавишиДоступны = клавишиДоступны
        _толькоЧтение = ОжиданиеОбмена.ЗапросТолькоЧитает(текстЗапроса)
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
        _надписьВремени.ForeColor = If(Тревожное(_видСостояние), Color.Firebrick, SystemColors.GrayText)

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
        ' The click only sets a flag; the waiting code polls Прервано and decides what to do.
        AddHandler _кнопкаПрервать.Click, Sub() _прервано = True
        AddHandler _кнопкаЖдатьЕщё.Click, Sub() ЗапроситьЕщёВремя()

        Масштаб.ПрименитьКОкну(Me)
    End Sub

    '  Пользователь решил ждать ещё: прячем кнопку, снимаем признак молчания, снова запускаем полосу
    Private Sub ЗапроситьЕщёВремя()
        _ждатьЕщё = True
        _видИстекло = False
        _кнопкаЖдатьЕщё.Visible = False
        _надписьВремени.ForeColor = If(Тревожное(_видСостояние), Color.Firebrick, SystemColors.GrayText)
        _полоса.MarqueeAnimationSpeed = 30
    End Sub

    '  Показать без активации внизу справа, чтобы не отвлекать пользователя
    Friend Sub Показать(владелец As Form)
        Dim рабочаяОбласть As Rectangle
        If владелец IsNot Nothing AndAlso владелец.IsHandleCreated Then
            рабочаяОбласть = владелец.RectangleToScreen(владелец.ClientRectangle)
            Owner = владелец
        Else
            рабочаяОбласть = Screen.PrimaryScreen.WorkingArea
        End If
        ' Sits 16 px from the right and 32 px above the bottom. Math.Max keeps it from going off
        ' the left or top edge when the owner is smaller than the panel.
        Dim экран As Rectangle = Screen.FromRectangle(рабочаяОбласть).WorkingArea
        Location = New Point(Math.Max(экран.Left, рабочаяОбласть.Right - Width - 16),
                             Math.Max(экран.Top, рабочаяОбласть.Bottom - Height - 32))
        MyBase.Show()
        '  Встаём в очередь сообщений приложения, чтобы ловить Esc/Enter при фокусе в другом окне;
        '  только если клавиши доступны и фильтр ещё не поставлен
        If _клавишиДоступны AndAlso Not _фильтрПоставлен Then
            Application.AddMessageFilter(Me)
            _фильтрПоставлен = True
        End If
    End Sub

    '  Перехватчик клавиатуры: принимаем Esc (прервать) и, когда видна кнопка, Enter/Пробел (ждать ещё);
    '  все прочие — отдаём приложению
    Public Function PreFilterMessage(ByRef сообщение As Message) As Boolean _
            Implements IMessageFilter.PreFilterMessage
        ' These are the Windows key-down and system key-down message codes. System key-down covers
        ' keys pressed with Alt held.
        Const НАЖАЛИ = &H100
        Const НАЖАЛИ_СИСТ = &H104
        If сообщение.Msg <> НАЖАЛИ AndAlso сообщение.Msg <> НАЖАЛИ_СИСТ Then Return False
        ' A hidden or closing panel lets every key through.
        If IsDisposed OrElse Disposing OrElse Not Visible Then Return False
        ' The low 16 bits of WParam hold the virtual key code.
        Select Case CType(сообщение.WParam.ToInt32() And &HFFFF, Keys)
            Case Keys.Escape
                _прервано = True
                ' Returning True swallows the key, so the focused window never receives it.
                Return True
            Case Keys.Enter, Keys.Space
                ' Enter and Space pass through unless the button is showing, so they keep their
                ' usual meaning in other windows.
                If Not _кнопкаЖдатьЕщё.Visible Then Return False
                ЗапроситьЕщёВремя()
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Removes the filter on close; otherwise the application would keep calling a closed form for
    ''' every message.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If _фильтрПоставлен Then
            _фильтрПоставлен = False
            Application.RemoveMessageFilter(Me)
        End If
        MyBase.OnFormClosed(e)
    End Sub

    '    Обновляет надписи по прошедшему времени, признаку молчания сервера и состоянию каталога обмена
    '    (ОжиданиеОбмена.СостояниеКаталога: НеПринят/ВОчереди/ПринятПоздно/ОтветПотерян)
    Friend Sub Обновить(секунд As Integer, истекло As Boolean, пределСекунд As Integer,
                        состояние As ОжиданиеОбмена.СостояниеКаталога)
        If IsDisposed OrElse Disposing Then Return
        Dim дельта As String
        '  Состояние каталога изменилось — меняем надпись кнопки и сбрасываем показанные секунды,
        '  чтобы надпись обновилась сразу
        If состояние <> _видСостояние Then
            _видСостояние = состояние
            Dim ответНапасть = состояние = ОжиданиеОбмена.СостояниеКаталога.НеПринят _
                                 OrElse состояние = ОжиданиеОбмена.СостояниеКаталога.ВОчереди
            '  пока запрос не принят или стоит в очереди — его можно отозвать
            _кнопкаПрервать.Text = If(ответНапасть,
                                      If(_клавишиДоступны, "Отозвать (Esc)", "Отозвать"),
                                      If(_клавишиДоступны, "Прервать (Esc)", "Прервать"))
            _показанныеСекунды = -1
        End If
        ' Only the change to timed-out stops the bar here; ЗапроситьЕщёВремя restarts it and hides
        ' the button.
        If истекло <> _видИстекло Then
            _видИстекло = истекло
            ' Сервер молчит дольше предела: останавливаем полосу и показываем кнопку «Ждать ещё»
            If истекло Then
                _полоса.MarqueeAnimationSpeed = 0
                _кнопкаЖдатьЕщё.Visible = True
            End If
            _показанныеСекунды = -1
        End If
        ' The text is rewritten only when the whole-second count changes, so frequent calls with
        ' the same value cost nothing.
        If секунд = _показанныеСекунды Then Return
        _показанныеСекунды = секунд
        ' Red while the state is alarming or the server has been silent past the limit, grey
        ' otherwise.
        _надписьВремени.ForeColor = If(Тревожное(_видСостояние) OrElse _видИстекло, Color.Firebrick, SystemColors.GrayText)
        дельта = ВремяКратко(секунд)
        Select Case _видСостояние
            Case ОжиданиеОбмена.СостояниеКаталога.НеПринят
                _надписьВремени.Text = "Запрос не принят " & дельта & " — каталог обмена не обслуживается"
            Case ОжиданиеОбмена.СостояниеКаталога.ВОчереди
                _надписьВремени.Text = "Сервер занят, запрос в очереди: " & дельта
            Case ОжиданиеОбмена.СостояниеКаталога.ПринятПоздно
                _надписьВремени.Text = "Запрос принят с опозданием, ждём ответ: " & дельта
            Case ОжиданиеОбмена.СостояниеКаталога.ОтветПотерян
                _надписьВремени.Text = If(_толькоЧтение, "Ответ, видимо, потерян — прервите и откройте заново",
                                                        "Ответ, видимо, потерян — прервите и проверьте журнал")
            Case Else
                If истекло Then
                    _надписьВремени.Text = "Сервер молчит " & дельта & " (ожидание " & пределСекунд.ToString() & " с)"
                Else
                    _надписьВремени.Text = "Ожидание ответа: " & дельта
                End If
        End Select
    End Sub

    '  Состояние каталога, при котором надпись о прошедшем времени показывается в тревожном цвете:
    '  любое, кроме обычного и очереди
    Private Shared Function Тревожное(состояние As ОжиданиеОбмена.СостояниеКаталога) As Boolean
        ' The state with value 0 and ВОчереди stay grey.
        Return состояние <> 0 _
            AndAlso состояние <> ОжиданиеОбмена.СостояниеКаталога.ВОчереди
    End Function

    '  Прошедшее время без длинного хвоста секунд
    Private Shared Function ВремяКратко(секунд As Integer) As String
        ' Examples: 119 gives "119 с", 120 gives "2 мин", 7199 gives "119 мин", and 7260 gives "2
        ' ч 1 мин".
        If секунд < 120 Then Return секунд.ToString() & " с"
        If секунд < 7200 Then Return (секунд \ 60).ToString() & " мин"
        Return (секунд \ 3600).ToString() & " ч " & ((секунд Mod 3600) \ 60).ToString() & " мин"
    End Function

    Private Shared Function КороткоОЗапросе(текстЗапроса As String) As String
        ' A null or empty request shows the generic title.
        If String.IsNullOrEmpty(текстЗапроса) Then Return "Запрос к Серверу"
        Dim строки = текстЗапроса.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        If строки.Length = 0 Then Return "Запрос к Серверу"
        '  к сведению пользователя — первая непустая строка запроса
        Dim первая As String = строки(0).Trim()
        ' Cuts the line at 60 characters and adds an ellipsis.
        If первая.Length > 60 Then первая = первая.Substring(0, 60) & "…"
        Return "Запрос: " & первая
    End Function

End Class
