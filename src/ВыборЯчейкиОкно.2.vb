' A modal picker that lists the given strings and preselects the first; Enter, the OK button or a
' double-click closes it with OK, and Esc cancels. After ShowDialog the caller reads the choice
' through Выбранное, which gives an empty string when nothing is selected, for example when the
' list was empty.
Partial Friend Class ВыборЯчейкиОкно
    Inherits Form

    Friend ReadOnly Property Выбранное() As String
        Get
            If _список.SelectedIndex < 0 Then Return ""
            Return Convert.ToString(_список.SelectedItem)
        End Get
    End Property

    Friend Sub New(заголовок As String, ячейки As List(Of String))
        Text = заголовок
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 254)

        _список.Bounds = New Rectangle(8, 8, 344, 196)
        _список.IntegralHeight = False
        For Each я In ячейки
            _список.Items.Add(я)
        Next
        ' Preselecting the first item lets Enter pick at once without touching the list.
        If _список.Items.Count > 0 Then _список.SelectedIndex = 0

        Dim кнОК As New Button() With {
            .Text = "Выбрать (Enter)", .Bounds = New Rectangle(116, 212, 120, 28), .DialogResult = DialogResult.OK
        }
        Dim кнОтмена As New Button() With {
            .Text = "Отмена (Esc)", .Bounds = New Rectangle(242, 212, 110, 28), .DialogResult = DialogResult.Cancel
        }
        Controls.Add(_список)
        Controls.Add(кнОК)
        Controls.Add(кнОтмена)
        AcceptButton = кнОК
        CancelButton = кнОтмена
        ' Setting DialogResult on a modal form closes it, so a double-click acts like the OK
        ' button.
        AddHandler _список.DoubleClick, Sub()
                                            DialogResult = DialogResult.OK
                                        End Sub
    End Sub

    ''' <summary>
    ''' The list gets focus once the dialog is shown, so the arrow keys move the selection straight
    ''' away.
    ''' </summary>
    Private Sub ВыборЯчейкиОкно_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        _список.Focus()
    End Sub
End Class
