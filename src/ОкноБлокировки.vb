''' <summary>
''' A borderless lock screen that covers the main form after a period of inactivity and keeps the
''' main form's windows in place behind it. It closes with OK only when the typed text matches the
''' stored password. The exit button closes with Abort and then closes the main form. OnFormClosing
''' cancels any other close by the user. While the lock screen is open, handlers on the main form's
''' Move and Resize copy its bounds onto this form, and OnFormClosed detaches them again.
''' </summary>
Friend NotInheritable Class ОкноБлокировки
    Inherits Form

    Private ReadOnly _главное As Form
    Private ReadOnly _пароль As New TextBox() With {.UseSystemPasswordChar = True, .Width = Масштаб.Пкс(220)}
    Private ReadOnly _сообщение As New Label() With {.AutoSize = True, .ForeColor = Color.Firebrick}

    Public Sub New(главное As Form, минут As Integer)
        _главное = главное
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        KeyPreview = True
        BackColor = Оформление.ЦветРабочейОбласти
        ' This form starts with exactly the main window's area so that it hides the window, and
        ' ЗаГлавным keeps the two matched afterwards.
        Bounds = главное.Bounds

        Dim панель = New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 1, .Padding = New Padding(24), .BackColor = Оформление.ЦветПанели}
        Dim заголовок = New Label() With {.AutoSize = True,
                                          .Font = New Font("Segoe UI", 14, FontStyle.Bold),
                                          .ForeColor = Оформление.ЦветАкцента,
                                          .Text = "Клиент заблокирован",
                                          .Margin = New Padding(0, 0, 0, 8)}
        ' When the password is empty, pressing Enter unlocks, because empty input equals the empty
        ' password in Разблокировать.
        Dim пояснение = New Label() With {.AutoSize = True, .ForeColor = Оформление.ЧитаемыйТекст(Оформление.ЦветПанели),
                                          .Text = "Не было работы " & минут & " мин. Пользователь " & ГлобДанные.Логин &
                                                  If(String.IsNullOrEmpty(ГлобДанные.МеткаДанных), "", ", база " & ГлобДанные.МеткаДанных.Trim()) & "." & vbCrLf &
                                                  If(Not String.IsNullOrEmpty(ГлобДанные.Пароль),
                                                     "Окна и набранное в них сохранены. Введите пароль, чтобы продолжить.",
                                                     "Окна и набранное в них сохранены. Пароль у пользователя не задан — нажмите Enter."),
                                          .Margin = New Padding(0, 0, 0, 12)}

        Dim кнопки = New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 12, 0, 0)}
        Dim разблокировать = New Button() With {.Text = "Разблокировать (Enter)", .AutoSize = True}
        Dim выйти = New Button() With {.Text = "Выйти из программы", .AutoSize = True}
        AddHandler разблокировать.Click, Sub() Me.Разблокировать()
        'Закрываем блокировку и главное окно.
        AddHandler выйти.Click, Sub()
                                    ' Abort must be set before Close, or OnFormClosing would treat
                                    ' this close as a user close and cancel it.
                                    DialogResult = DialogResult.Abort
                                    Close()
                                    'Закрываем главное отложенно — свой Close ещё внутри обработки текущего.
                                    _главное.BeginInvoke(New MethodInvoker(Sub() _главное.Close()))
                                End Sub
        кнопки.Controls.AddRange(New Control() {разблокировать, выйти})

        панель.Controls.Add(заголовок)
        панель.Controls.Add(пояснение)
        панель.Controls.Add(_пароль)
        панель.Controls.Add(_сообщение)
        панель.Controls.Add(кнопки)
        Controls.Add(панель)
        ' With this AcceptButton, Enter in the password box runs Разблокировать, as the button
        ' caption says.
        AcceptButton = разблокировать

        ' The theme is applied after the form is shown. The panel is then centred horizontally and
        ' placed a third of the way down. For example, a 900×600 client area and a 300×200 panel
        ' give the point (300, 133). Math.Max pins the panel at 0 when it is larger than the form.
        AddHandler Shown, Sub()
                              Оформление.ПрименитьКОкну(Me)
                              панель.BackColor = Оформление.ЦветПанели
                              For Each подпись In панель.Controls.OfType(Of Label)()
                                  подпись.BackColor = панель.BackColor
                              Next
                              панель.Location = New Point(Math.Max(0, (ClientSize.Width - панель.Width) \ 2),
                                                          Math.Max(0, (ClientSize.Height - панель.Height) \ 3))
                              _пароль.Select()
                          End Sub
        AddHandler главное.Move, AddressOf ЗаГлавным
        AddHandler главное.Resize, AddressOf ЗаГлавным
    End Sub

    Private Sub ЗаГлавным(s As Object, e As EventArgs)
        ' The IsDisposed check stops a move of the main window from setting bounds on a lock form
        ' that has already been disposed.
        If Not IsDisposed Then Bounds = _главное.Bounds
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Detaching here means the main form no longer calls into this lock form, or holds a
        ' reference to it, after it closes.
        RemoveHandler _главное.Move, AddressOf ЗаГлавным
        RemoveHandler _главное.Resize, AddressOf ЗаГлавным
        MyBase.OnFormClosed(e)
    End Sub

    'Блокировку нельзя закрыть крестиком/Alt+F4; выход — только кнопкой «Выйти из программы».
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only user closes are cancelled. Closes for other reasons, such as system shutdown, pass
        ' through.
        If DialogResult <> DialogResult.OK AndAlso DialogResult <> DialogResult.Abort AndAlso
           e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub Разблокировать()
        ' A Nothing password counts as empty. The comparison is ordinal, so case and every
        ' character must match exactly.
        If String.Equals(_пароль.Text, If(ГлобДанные.Пароль, ""), StringComparison.Ordinal) Then
            DialogResult = DialogResult.OK
            Close()
        Else
            _пароль.Clear()
            ' The message adds a Caps Lock warning and the two-letter code of the current input
            ' language, for example "RU", to explain likely typing errors.
            _сообщение.Text = "Неверный пароль." & If(IsKeyLocked(Keys.CapsLock), " Включён Caps Lock.", "") &
                              " Раскладка: " & InputLanguage.CurrentInputLanguage.Culture.TwoLetterISOLanguageName.ToUpperInvariant() & "."
            _пароль.Select()
        End If
    End Sub
End Class
