' Dialog that shows the installed version, the base code, the update source and the log path, then
' checks for an update. A check runs when the form first appears and again whenever the user
' presses "Проверить". The result comes back through a callback and is posted to the UI thread,
' where ПоказатьИтог turns it into status text. When there is something to install, the restart
' button becomes available; it closes the dialog with РезультатПерезапуск so the caller can tell
' restart apart from a plain close.
Partial Public Class ОкноОбновления

    ''' <summary>
    ''' Retry is distinct from the Cancel result of "Закрыть" and from Esc, so the caller can check
    ''' it after ShowDialog.
    ''' </summary>
    Public Shared ReadOnly РезультатПерезапуск As DialogResult = DialogResult.Retry

    Public Sub New()
        Text = "Обновление программы"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(520, 236)
        Font = New Font("Segoe UI", 9)

        ' z is the running top of the next label. It grows 12 → 38 → 72 → 106 (status) → 162
        ' (log), above the buttons at the fixed row 194.
        Dim z = 12
        Controls.Add(Строка($"Установлена версия {ОбновлениеПрограммы.ТекстВерсии(ОбновлениеПрограммы.ТекущаяВерсия)} от {ОбновлениеПрограммы.ДатаВерсии}.", z, True)) : z += 26
        Dim код = ОбновлениеПрограммы.КодБазы
        Controls.Add(Строка(If(код = "", "Код базы не задан — формы и шаблоны этой базы не обновляются (ключ КодБазы в PRIBEREX.настройки.xml).", $"Код базы: {код}."), z, False)) : z += 34
        Dim адрес = ОбновлениеПрограммы.Адрес
        Controls.Add(Строка(If(адрес = "", "Адрес сервера обновлений не задан; проверяется только каталог «Обновление» базы.", $"Источник: {адрес}"), z, False)) : z += 34

        _состояние = New Label With {.Location = New Point(12, z), .Size = New Size(496, 54), .Font = New Font(Font, FontStyle.Bold)}
        Controls.Add(_состояние) : z += 56
        Dim журнал = Строка($"Журнал: {ОбновлениеПрограммы.ПутьЖурнала}", z, False)
        журнал.Tag = "приглушённый"
        Controls.Add(журнал)

        _кнПроверить = New Button With {.Text = "Проверить", .Size = New Size(110, 30), .Location = New Point(12, 194)}
        AddHandler _кнПроверить.Click, Sub() ЗапуститьПроверку()
        Controls.Add(_кнПроверить)
        _кнПерезапуск = New Button With {.Text = "Перезапустить сейчас", .Size = New Size(170, 30), .Location = New Point(244, 194), .Enabled = False}
        AddHandler _кнПерезапуск.Click, AddressOf Перезапуск_Click
        Controls.Add(_кнПерезапуск)
        _кнЗакрыть = New Button With {.Text = "Закрыть", .Size = New Size(90, 30), .Location = New Point(418, 194), .DialogResult = DialogResult.Cancel}
        Controls.Add(_кнЗакрыть)
        AcceptButton = _кнПроверить : CancelButton = _кнЗакрыть

        Масштаб.ПрименитьКОкну(Me)
    End Sub

    ''' <summary>
    ''' Bold labels are 20 pixels high, enough for one line. Others are 32 pixels with AutoSize off,
    ''' so longer text wraps onto a second line.
    ''' </summary>
    Private Function Строка(текст As String, y As Integer, жирная As Boolean) As Label
        Return New Label With {.Text = текст, .Location = New Point(12, y), .Size = New Size(496, If(жирная, 20, 32)),
            .AutoSize = False, .Font = If(жирная, New Font(Font, FontStyle.Bold), Font)}
    End Function

    ''' <summary>
    ''' The base handler runs first, so Shown subscribers fire before the automatic check starts.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ЗапуститьПроверку()
    End Sub

    Private Sub ЗапуститьПроверку()
        ' The check button stays disabled until a result is shown, so a second request cannot be
        ' started while one is pending.
        _кнПроверить.Enabled = False
        _состояние.Text = "Проверяю…"
        ОбновлениеПрограммы.ПроверитьВФоне(Sub(состояние)
                                               Try
                                                   ' The callback can arrive after the form is closed.
                                                   ' The IsDisposed test and the empty Catch stop a
                                                   ' late result from throwing when BeginInvoke has no
                                                   ' handle.
                                                   If IsDisposed Then Return
                                                   BeginInvoke(CType(Sub() ПоказатьИтог(состояние), MethodInvoker))
                                               Catch
                                               End Try
                                           End Sub)
    End Sub

    Private Sub ПоказатьИтог(состояние As ОбновлениеПрограммы.Состояние)
        ' The form may be disposed between BeginInvoke posting the result and this method running.
        If IsDisposed Then Return
        _кнПроверить.Enabled = True
        ' When another check is already running, no other field is examined.
        If состояние.СейчасПроверяется Then _состояние.Text = "Проверка уже идёт (запущена после входа) — повторите через несколько секунд." : Return
        Dim сообщение As String = состояние.Сообщение()
        ' A non-Nothing message takes precedence over a network error and enables and focuses the
        ' restart button.
        If сообщение IsNot Nothing Then
            _состояние.Text = сообщение
            _кнПерезапуск.Enabled = True
            _кнПерезапуск.Focus()
            Return
        End If
        If состояние.ОшибкаСети IsNot Nothing Then
            _состояние.Text = $"Сервер обновлений недоступен: {состояние.ОшибкаСети}"
            Return
        End If
        ' Reached only when no check is running, there is no message and there is no network
        ' error.
        _состояние.Text = "Установлена последняя версия."
    End Sub

    Private Sub Перезапуск_Click(sender As Object, e As EventArgs)
        ОбновлениеПрограммы.Перезапустить()
        ' Setting DialogResult before Close makes ShowDialog return Retry instead of Cancel.
        DialogResult = РезультатПерезапуск
        Close()
    End Sub
End Class
