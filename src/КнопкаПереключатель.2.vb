''' <summary>
''' Кнопка-переключатель: включается и выключается, а не просто запускает макрос.
''' </summary>
Friend Class КнопкаПереключатель
    Inherits ToolStripButton

    ' подложка включённой кнопки
    Public Shared ReadOnly ЦветВключена As Color = Color.FromArgb(0, 70, 140)

    ' подложка кнопки под курсором или нажатой
    Public Shared ReadOnly ЦветПодКурсором As Color = Color.FromArgb(0, 38, 80)

    Public Sub New(текст As String)
        MyBase.New(текст)
        DisplayStyle = ToolStripItemDisplayStyle.Text
    End Sub

    Public ReadOnly Property ЦветПодложки() As Color?
        Get
            ' Hover or press outranks the checked state, so a checked button under the cursor
            ' shows ЦветПодКурсором.
            If Selected OrElse Pressed Then Return ЦветПодКурсором
            If Checked Then Return ЦветВключена
            ' Nothing when neither state applies.
            Return Nothing
        End Get
    End Property

End Class
