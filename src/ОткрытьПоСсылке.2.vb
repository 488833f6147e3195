''' <summary>
''' Диалог «Открыть по ссылке»: пользователь вставляет строку запроса открытия формы.
''' Введённое значение доступно через <see cref="Ссылка"/> после OK.
''' </summary>
Partial Public Class ОткрытьПоСсылке

    ''' <summary>
    ''' Stays "" unless Open is accepted with non-blank text. Cancel or Esc leave it untouched.
    ''' </summary>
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

        Dim подпись As New Label() With {.Text = "Строка запроса (ссылка на форму):", .Left = 12, .Top = 12, .Width = 300, .Height = 18}
        _поле.Left = 12 : _поле.Top = 34 : _поле.Width = 496
        _поле.Font = New Font("Consolas", 9.0F)
        Dim подсказка As New Label() With {.Text = "Подставлено из буфера обмена. ENTER — открыть, ESC — отмена.", .Left = 12, .Top = 62, .Width = 400, .Height = 18, .ForeColor = SystemColors.GrayText}
        Dim кнОткрыть As New Button() With {.Text = "Открыть", .Left = 336, .Top = 84, .Width = 84, .Height = 26, .DialogResult = DialogResult.OK}
        Dim кнОтмена As New Button() With {.Text = "Отмена", .Left = 426, .Top = 84, .Width = 82, .Height = 26, .DialogResult = DialogResult.Cancel}

        Controls.AddRange(New Control() {подпись, _поле, подсказка, кнОткрыть, кнОтмена})
        ' Enter in the field runs the same Click handler, including the blank check.
        AcceptButton = кнОткрыть
        CancelButton = кнОтмена

        AddHandler кнОткрыть.Click, AddressOf КнОткрыть_Click
        AddHandler Load, AddressOf Окно_Load
    End Sub

    Private Sub Окно_Load(sender As Object, e As EventArgs)
        ' В буфере часто лежит ссылка именно туда, куда пользователь хочет переходить.
        ' Берём первую непустую строку, чтобы многострочный буфер не испортил значение.
        Try
            If Clipboard.ContainsText() Then
                ' CR and LF are split separately, so a CRLF leaves empty entries between them. The
                ' blank check below skips those.
                Dim строки() As String = Clipboard.GetText().Split(New Char() {ControlChars.Cr, ControlChars.Lf})
                For Each с As String In строки
                    If с.Trim().Length > 0 Then
                        _поле.Text = с.Trim()
                        Exit For
                    End If
                Next
            End If
        Catch
            ' Буфер может быть занят; без этого обойдёмся, пользователь вставит сам.
        End Try
        ' Selecting everything lets a paste or typing replace the prefilled value.
        _поле.SelectAll()
        _поле.Focus()
    End Sub

    Private Sub КнОткрыть_Click(sender As Object, e As EventArgs)
        Dim t As String = _поле.Text.Trim()
        If t.Length = 0 Then
            ' The button's DialogResult has already been set to OK. Resetting it to None keeps the
            ' dialog open instead of returning an empty link.
            DialogResult = DialogResult.None
            _поле.Focus()
            Return
        End If
        _ссылка = t
    End Sub
End Class
