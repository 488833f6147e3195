''' <summary>
''' Three toolbar button types that the menu renderer tells apart by type: a marker with no members,
''' a button with an optional fill colour, and a text-only toggle whose backing is (0,38,80) when
''' hovered or pressed, (0,70,140) when checked, and otherwise Nothing.
''' </summary>
Friend Class КнопкаМакроса : Inherits ToolStripButton
End Class

Friend Class КнопкаСостояния : Inherits ToolStripButton
    ''' <summary>Значение, отличное от <see cref="Nothing"/>, заменяет рассчитанный цвет фона.</summary>
    Public Заливка As Color?
End Class

Friend Class КнопкаПереключатель : Inherits ToolStripButton

    Public Shared ReadOnly ЦветВключена As Color = Color.FromArgb(0, 70, 140), ЦветПодКурсором As Color = Color.FromArgb(0, 38, 80)
    Public Sub New(текст As String)
        MyBase.New(текст)
        DisplayStyle = ToolStripItemDisplayStyle.Text
    End Sub
    ReadOnly Property ЦветПодложки As Color?
        Get
            If Selected OrElse Pressed Then
                Return ЦветПодКурсором
            ElseIf Checked Then
                Return ЦветВключена
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
