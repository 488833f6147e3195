' A focusable, self-painted control that keeps navigation, Enter and Escape keys for its own key
' handling instead of letting the form use them.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D

Friend Class ПолеДней : Inherits Control

    Public Sub New()
        ' Painting only in WM_PAINT with double buffering avoids flicker; Selectable plus TabStop
        ' lets the control take focus.
        Me.SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.Selectable Or
            ControlStyles.UserPaint, True)
        Me.TabStop = True
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Masking with KeyCode drops the modifiers, so Shift+Left matches Left and is claimed too.
        Select Case keyData And Keys.KeyCode
            Case Keys.End, Keys.Home, Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Enter, Keys.Escape
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function
End Class
