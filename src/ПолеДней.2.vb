' A focusable, self-painted Windows Forms control that keeps Enter, Escape, Home, End and arrow
' keys as input instead of letting the form handle them as dialog keys.
Imports System.Windows.Forms

Friend Class ПолеДней
    Inherits Control

    Public Sub New()
        Me.SetStyle(ControlStyles.Selectable Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Me.TabStop = True
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Masking with KeyCode drops modifier bits, so Shift+Left or Ctrl+Home are claimed too.
        Select Case keyData And Keys.KeyCode
            Case Keys.Enter, Keys.Escape, Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

End Class
