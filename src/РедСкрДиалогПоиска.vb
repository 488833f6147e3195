''' <summary>
''' Диалог поиска в редакторе скриптов (F7): образец поиска, ENTER — найти, ESC — отмена.
''' </summary>
Friend Class РедСкрДиалогПоиска
    Inherits Form

    Private ReadOnly _поле As New TextBox()

    ''' <summary>Образец из поля; после OK — строка, которую ищет редактор.</summary>
    Public ReadOnly Property Образец As String
        Get
            Return _поле.Text
        End Get
    End Property

    Public Sub New(образец As String)
        Text = "Поиск"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 88)

        Dim подпись As New Label() With {
            .Text = "Найти:", .Left = 12, .Top = 12, .Width = 300, .Height = 18
        }
        ' The previous pattern is offered again.
        _поле.Left = 12 : _поле.Top = 32 : _поле.Width = 396
        _поле.Text = образец

        Dim кнНайти As New Button() With {
            .Text = "Найти", .Left = 236, .Top = 58, .Width = 84, .Height = 26,
            .DialogResult = DialogResult.OK
        }
        Dim кнОтмена As New Button() With {
            .Text = "Отмена", .Left = 326, .Top = 58, .Width = 82, .Height = 26,
            .DialogResult = DialogResult.Cancel
        }

        Controls.AddRange(New Control() {подпись, _поле, кнНайти, кнОтмена})
        AcceptButton = кнНайти
        CancelButton = кнОтмена
        Масштаб.ПрименитьКОкну(Me)
    End Sub
End Class
