Imports System.Windows.Forms

''' <summary>
''' Копируемая строка состояния: в неё можно поставить курсор и скопировать
''' сообщение. Заменяет существующую надпись формы текстовым полем без рамки
''' только для чтения; держатель подгоняется под ширину текста, но оставляет
''' место остальным ячейкам строки состояния.
''' </summary>
Friend Class КопируемаяСтрокаСостояния

    Private ReadOnly _надпись As ToolStripStatusLabel
    ''' <summary>
    ''' These stay Nothing when there is no label or it is not on a StatusStrip. Every member then
    ''' falls back to the label.
    ''' </summary>
    Private ReadOnly _поле As TextBox = Nothing
    Private ReadOnly _держатель As ToolStripControlHost = Nothing
    Private ReadOnly _панель As StatusStrip = Nothing

    Private Const МинимальнаяШирина = 120
    ' запас по ширине панели для остальных ячеек строки состояния
    Private Const ЗапасДляОстальныхЯчеек = 300

    Public Sub New(надпись As ToolStripStatusLabel)
        _надпись = надпись
        If надпись Is Nothing Then Exit Sub
        _панель = TryCast(надпись.Owner, StatusStrip)
        If _панель Is Nothing Then Exit Sub
        _поле = New TextBox With {
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = _панель.BackColor,
            .ForeColor = надпись.ForeColor,
            .Font = надпись.Font,
            .Text = надпись.Text,
            .TabStop = False,
            .ShortcutsEnabled = True
        }
        ' The name is copied so lookups by name in Items still find the cell. AutoSize is off so
        ' the strip keeps the width set by ПодогнатьШирину.
        _держатель = New ToolStripControlHost(_поле) With {
            .Name = надпись.Name,
            .Margin = надпись.Margin,
            .AutoSize = False,
            .Size = New Size(Math.Max(надпись.Width, МинимальнаяШирина), _поле.PreferredHeight)
        }
        Dim индекс = _панель.Items.IndexOf(надпись)
        ' A label missing from Items gives -1. The field then goes first.
        If индекс < 0 Then индекс = 0
        _панель.Items.Remove(надпись)
        _панель.Items.Insert(индекс, _держатель)
        AddHandler _панель.SizeChanged, Sub() ПодогнатьШирину()
        ПодогнатьШирину()
    End Sub

    Public ReadOnly Property ВФокусе As Boolean
        Get
            Return _поле IsNot Nothing AndAlso _поле.Focused
        End Get
    End Property

    Public Property Текст As String
        Get
            If _поле IsNot Nothing Then Return _поле.Text
            If _надпись IsNot Nothing Then Return _надпись.Text
            Return ""
        End Get
        Set(значение As String)
            If _поле IsNot Nothing Then
                _поле.Text = значение
                ' Clears any selection so a new message is not shown highlighted.
                _поле.SelectionLength = 0
                ПодогнатьШирину()
            ElseIf _надпись IsNot Nothing Then
                _надпись.Text = значение
            End If
        End Set
    End Property

    ''' <summary>
    ''' Подгоняет ширину держателя под текст с запасом под курсор, но не даёт
    ''' сожрать остальные ячейки — текст вместо этого обрезается.
    ''' </summary>
    Private Sub ПодогнатьШирину()
        If _держатель Is Nothing OrElse _поле Is Nothing OrElse _панель Is Nothing Then Exit Sub
        ' The 10 px leaves room for the caret. Text measuring 200 px gives 210.
        Dim нужная = TextRenderer.MeasureText(_поле.Text, _поле.Font).Width + 10
        ' On an 800 px panel the limit is 500. On a 350 px panel it would be 50, so it rises to
        ' 120 and may crowd other cells.
        Dim допустимая = Math.Max(МинимальнаяШирина, _панель.Width - ЗапасДляОстальныхЯчеек)
        _держатель.Size = New Size(Math.Max(МинимальнаяШирина,
                                            Math.Min(нужная, допустимая)), _поле.PreferredHeight)
    End Sub
End Class
