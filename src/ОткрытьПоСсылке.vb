' A fixed dialog that asks for a query string and prefills it on Load with the first non-empty
' line of clipboard text. Открыть, or Enter through AcceptButton, runs КнОткрыть_Click, which
' classifies the string with РазобратьСсылку. Safe strings are copied into Ссылка and the dialog
' closes with OK. Forbidden ones show an error and keep the dialog open. Doubtful ones close it
' only after an explicit Yes. Ссылка stays empty unless that handler accepted the text, so it is
' meaningful only after an OK result.
Public Partial Class ОткрытьПоСсылке
    ''' <summary>
    ''' Assigned only when the text passes every check in КнОткрыть_Click.
    ''' </summary>
    Private _ссылка As String = ""

    Public ReadOnly Property Ссылка As String
        Get
            Return _ссылка
        End Get
    End Property

    Public Sub New()
        Text = "Открыть по ссылке"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 116)

        Dim подпись As New Label() With {
            .Text = "Строка запроса (ссылка на форму):",
            .Left = 12, .Top = 12, .Width = 300, .Height = 18
        }

        _поле.Left = 12 : _поле.Top = 34 : _поле.Width = 496
        _поле.Font = New Font("Consolas", 9.0!)

        Dim подсказка As New Label() With {
            .Text = "Подставлено из буфера обмена. " &
                    "ENTER — открыть, ESC — отмена.",
            .Left = 12, .Top = 62, .Width = 400, .Height = 18,
            .ForeColor = SystemColors.GrayText
        }

        Dim кнОткрыть As New Button() With {
            .Text = "Открыть", .Left = 336, .Top = 84, .Width = 84, .Height = 26,
            .DialogResult = DialogResult.OK
        }
        Dim кнОтмена As New Button() With {
            .Text = "Отмена", .Left = 426, .Top = 84, .Width = 82, .Height = 26,
            .DialogResult = DialogResult.Cancel
        }

        Controls.AddRange(New Control() {подпись, _поле, подсказка, кнОткрыть, кнОтмена})
        ' AcceptButton makes Enter in the field act as a click on Открыть, so both paths run the
        ' same checks. CancelButton maps Esc to closing with Cancel.
        AcceptButton = кнОткрыть
        CancelButton = кнОтмена
        AddHandler кнОткрыть.Click, AddressOf КнОткрыть_Click
        AddHandler Load, AddressOf Окно_Load
        Масштаб.ПрименитьКОкну(Me)
    End Sub

    ''' <summary>Предзаполняет поле строкой из буфера обмена.</summary>
    Private Sub Окно_Load(sender As Object, e As EventArgs)
        ' A failure from the clipboard is swallowed and the field keeps its text. Selection and
        ' focus are set either way.
        Try
            If Clipboard.ContainsText() Then
                ' Ссылка всегда в одну строку; при нескольких строках в буфере берём первую непустую.
                For Each строка In Clipboard.GetText().Split(New Char() {ChrW(13), ChrW(10)})
                    ' Splitting CR and LF separately leaves empty entries between them in CRLF
                    ' text. The trimmed-length test skips those and any whitespace-only lines: "
                    ' ", CRLF, " x " yields "x".
                    If строка.Trim().Length > 0 Then
                        _поле.Text = строка.Trim()
                        Exit For
                    End If
                Next
            End If
        Catch
            ' Буфер может быть недоступен — просто откроем пустое поле.
        End Try
        ' Selecting the whole prefilled text lets typing replace it at once.
        _поле.SelectAll()
        _поле.Focus()
    End Sub

    ''' <summary>Подтверждение ссылки. Запрещённые и сомнительные строки здесь не проходят.</summary>
    Private Sub КнОткрыть_Click(sender As Object, e As EventArgs)
        ' An empty field is refused silently, with no message, and the dialog stays open.
        Dim строка As String = _поле.Text.Trim()
        If строка.Length = 0 Then
            ОстатьсяВОкне()
            Return
        End If

        Dim пояснение As String = ""
        ' A safe result matches no branch and falls through to the assignment below, after which
        ' the button's OK result closes the dialog.
        Select Case РазобратьСсылку(строка, пояснение)
            Case ВидСсылки.Запрещённая
                MessageBox.Show(Me, пояснение, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ОстатьсяВОкне()
                Return
            Case ВидСсылки.СПодтверждением
                ' No is the default button, so pressing Enter in the warning declines.
                If MessageBox.Show(Me, пояснение, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    ОстатьсяВОкне()
                    Return
                End If
        End Select

        _ссылка = строка
    End Sub

    ''' <summary>Возвращает диалог в обычное состояние, чтобы кнопка сработала ещё раз.</summary>
    Private Sub ОстатьсяВОкне()
        ' The button sets the form's DialogResult to OK before its Click handler runs. Resetting
        ' it to None cancels the pending close, so the user can edit and press Открыть again.
        DialogResult = DialogResult.None
        _поле.Focus()
    End Sub

    ''' <summary>
    '''   Решает, чему верить, по первой букве строки: известные команды открытия форм
    '''   безопасны, остальное — другие действия на Сервере. Запускать программы по
    '''   ссылке нельзя совсем: её могли прислать кому угодно. Запрещённое не
    '''   открывается, сомнительное — только после подтверждения.
    ''' </summary>
    Friend Shared Function РазобратьСсылку(строка As String, ByRef пояснение As String) As ВидСсылки
        пояснение = ""
        ' A null or blank string is Безопасная with an empty explanation. Otherwise only the first
        ' character decides, upper-cased with the invariant culture, so "d…" is treated like "D…".
        Dim ссылка As String = If(строка, "").Trim()
        If ссылка.Length = 0 Then Return ВидСсылки.Безопасная

        ' В пояснении ссылка выделяется пустыми строками и отступом.
        Dim рамка As String = vbCrLf & vbCrLf & "    " & ссылка & vbCrLf & vbCrLf
        Select Case Char.ToUpperInvariant(ссылка(0))
            ' These five first letters are accepted with no prompt.
            Case "F"c, "J"c, "L"c, "R"c, "T"c
                Return ВидСсылки.Безопасная

            ' A leading ">" is the only refusal, whatever follows it.
            Case ">"c
                пояснение = "Строка запускает программу на этом компьютере:" & рамка &
                            "По ссылке программы не запускаются: ссылку может прислать кто угодно. " &
                            "Если запуск действительно нужен, наберите команду сами в окне «Список запросов» (Alt+F9)."
                Return ВидСсылки.Запрещённая

            ' D, O and A get specific wording. Any other first character, digits and punctuation
            ' included, gets a generic prompt that names it. All of them return СПодтверждением.
            Case "D"c
                пояснение = "Это не ссылка на форму: строка УДАЛИТ операцию на Сервере:" & рамка & "Удалить?"
            Case "O"c
                пояснение = "Это не ссылка на форму: строка ЗАПИШЕТ операцию на Сервере:" & рамка & "Записать?"
            Case "A"c
                пояснение = "Это не ссылка на форму: строка ЗАВЕДЁТ субсчёт на Сервере:" & рамка & "Завести?"
            Case Else
                пояснение = "Это не ссылка на форму, а директива Серверу «" & ссылка(0) & "»:" & рамка &
                            "Что она сделает, по ссылке не видно. Выполнить её?"
        End Select
        Return ВидСсылки.СПодтверждением
    End Function

    ''' <summary>
    ''' The three outcomes that КнОткрыть_Click acts on: accept, ask first, refuse.
    ''' </summary>
    Friend Enum ВидСсылки
        Безопасная
        СПодтверждением
        Запрещённая
    End Enum
End Class
