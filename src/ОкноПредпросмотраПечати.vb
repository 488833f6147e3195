''' <summary>
''' Диалог предпросмотра печати: клавиши «F5», «Enter» и «Ctrl+P» закрывают его
''' с флагом <see cref="НадоПечатать"/>, «Esc» — просто закрывает.
''' </summary>
Friend Class ОкноПредпросмотраПечати
    Inherits PrintPreviewDialog

    Friend Const ПодсказкаКлавиш As String = "F5 или Enter — печать     Esc — закрыть"

    Private _НадоПечатать As Boolean

    ''' <summary>
    ''' Запрошена печать (F5/Enter/Ctrl+P в момент показа диалога).
    ''' </summary>
    Friend ReadOnly Property НадоПечатать As Boolean
        Get
            ' Stays False when the dialog is closed with Esc or any other way than the print keys.
            Return _НадоПечатать
        End Get
    End Property

    Protected Overrides Sub OnShown(е As EventArgs)
        MyBase.OnShown(е)

        ' подсказка по клавишам на панели инструментов
        For Each элемент As Control In Controls
            Dim строка = TryCast(элемент, ToolStrip)
            If строка IsNot Nothing Then
                строка.Items.Add(New ToolStripSeparator())
                строка.Items.Add(New ToolStripLabel(ПодсказкаКлавиш))
                ' Only the first ToolStrip gets the hint.
                Exit For
            End If
        Next

        ' фокус — на область предпросмотра
        For Each элемент As Control In Controls
            If TypeOf элемент Is PrintPreviewControl Then
                элемент.Select()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returning True here keeps the key from the focused control and the base dialog.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef сообщение As Message, клавиши As Keys) _
            As Boolean
        If ОбработатьКлавишу(клавиши) Then Return True
        Return MyBase.ProcessCmdKey(сообщение, клавиши)
    End Function

    Protected Overrides Function ProcessDialogKey(клавиши As Keys) As Boolean
        If ОбработатьКлавишу(клавиши) Then Return True
        Return MyBase.ProcessDialogKey(клавиши)
    End Function

    Private Function ОбработатьКлавишу(клавиши As Keys) As Boolean
        ' Keys includes modifiers, so only exact combinations match: Shift+F5 or Ctrl+Enter fall
        ' through to the base handling.
        Select Case клавиши
            Case Keys.Escape
                Close()
                Return True
            Case Keys.F5, Keys.Enter, Keys.Control Or Keys.P
                ' Enter / F5 / Ctrl+P — «печать» из диалога:
                ' запоминаем, что надо именно печать, а не только предпросмотр
                _НадоПечатать = True
                Close()
                Return True
        End Select

        ' False passes the key on to the base handling.
        Return False
    End Function
End Class
