''' <summary>Форма выбора ячейки: список ListBox со стрелками, Enter, Esc и
''' двойным щелчком. Возвращает выбранную строку.</summary>
Partial Friend Class ВыборЯчейкиОкно

    Friend ReadOnly Property Выбранное As String
        Get
            If _список.SelectedIndex < 0 Then Return ""
            Return Convert.ToString(_список.SelectedItem)
        End Get
    End Property

    ''' <summary>
    ''' Builds the list from the given strings in their original order.
    ''' </summary>
    Friend Sub New(заголовок As String, ячейки As List(Of String))
        Text = заголовок
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
        ClientSize = New Size(360, 254)
        _список.Bounds = New Rectangle(8, 8, 344, 196)
        _список.IntegralHeight = False
        For Each я In ячейки : _список.Items.Add(я) : Next
        ' Preselecting the first item lets Enter confirm at once. An empty list keeps index -1, so
        ' Выбранное returns an empty string rather than Nothing.
        If _список.Items.Count > 0 Then _список.SelectedIndex = 0
        Dim ок As New Button With {.Text = "Выбрать (Enter)", .Bounds = New Rectangle(116, 212, 120, 28), .DialogResult = DialogResult.OK}
        Dim отмена As New Button With {.Text = "Отмена (Esc)", .Bounds = New Rectangle(242, 212, 110, 28), .DialogResult = DialogResult.Cancel}
        Controls.Add(_список) : Controls.Add(ок) : Controls.Add(отмена)
        AcceptButton = ок
        CancelButton = отмена
        ' A double-click sets DialogResult to OK, which closes the modal dialog the same way the
        ' OK button does.
        AddHandler _список.DoubleClick, Sub() DialogResult = DialogResult.OK
    End Sub

    Private Sub ВыборЯчейкиОкно_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Focus goes to the list when the form is shown, so the arrow keys move the selection
        ' right away.
        _список.Focus()
    End Sub
End Class
