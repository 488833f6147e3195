''' <summary>
''' Ячейка строки состояния с копируемым текстом: заменяет надпись полем только для чтения, ширина которого подгоняется по тексту и свободному месту строки.
''' </summary>
Friend Class КопируемаяСтрокаСостояния
    Private ReadOnly _надпись As ToolStripStatusLabel
    Private ReadOnly _поле As TextBox = Nothing 'Nothing, если надпись не на строке состояния
    Private ReadOnly _держатель As ToolStripControlHost = Nothing
    Private ReadOnly _панель As StatusStrip = Nothing
    Private Const МинимальнаяШирина As Integer = 120
    Private Const ЗапасДляОстальныхЯчеек As Integer = 300 'приблизительная ширина остальных ячеек панели

    Sub New(надпись As ToolStripStatusLabel)
        _надпись = надпись
        If надпись Is Nothing Then Return
        _панель = TryCast(надпись.Owner, StatusStrip)
        If _панель Is Nothing Then Return 'без панели ячейка не действует как задумано

        ' ShortcutsEnabled keeps Ctrl+C working, and the strip's back colour with no border makes
        ' the field look like the label it replaces.
        _поле = New TextBox With {.ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = _панель.BackColor, .ForeColor = надпись.ForeColor, .Font = надпись.Font, .Text = надпись.Text, .TabStop = False, .ShortcutsEnabled = True}
        ' The label's name moves to the host so lookups by name still find it; AutoSize is off
        ' because ПодогнатьШирину sets the width.
        _держатель = New ToolStripControlHost(_поле) With {.Name = надпись.Name, .Margin = надпись.Margin, .AutoSize = False, .Size = New Size(Math.Max(надпись.Width, МинимальнаяШирина), _поле.PreferredHeight)}
        Dim позиция = _панель.Items.IndexOf(надпись)
        ' Insert needs a non-negative index, so if the label is not found the host goes first.
        If позиция < 0 Then позиция = 0
        _панель.Items.Remove(надпись)
        _панель.Items.Insert(позиция, _держатель)
        ' The width is refitted whenever the strip is resized, since the free space changes with
        ' it.
        AddHandler _панель.SizeChanged, Sub() ПодогнатьШирину()
        ПодогнатьШирину()
    End Sub

    ReadOnly Property ВФокусе As Boolean
        Get
            Return _поле IsNot Nothing AndAlso _поле.Focused
        End Get
    End Property

    Property Текст As String
        Get
            If _поле IsNot Nothing Then Return _поле.Text
            If _надпись IsNot Nothing Then Return _надпись.Text
            Return ""
        End Get
        Set
            If _поле IsNot Nothing Then 'активна: меняем текст поля
                _поле.Text = Value
                ' Clears any earlier selection so no highlight stays over the new text.
                _поле.SelectionLength = 0
                ПодогнатьШирину()
            ElseIf _надпись IsNot Nothing Then 'неактивна: меняем текст надписи, поля нет
                _надпись.Text = Value
            End If
        End Set
    End Property

    '''<summary>
    '''Подгоняет ширину поля по его тексту и по месту, оставшемуся от других видимых ячеек строки.
    '''</summary>
    Private Sub ПодогнатьШирину()
        If _держатель Is Nothing OrElse _поле Is Nothing OrElse _панель Is Nothing Then Return
        Dim размерТекста = TextRenderer.MeasureText(_поле.Text, _поле.Font)
        Dim ширинаОсновная = размерТекста.Width + 10
        Dim ширинаОстальныхЯчеек As Integer = 0
        For Each ячейка As ToolStripItem In _панель.Items
            If ячейка IsNot _держатель AndAlso ячейка.Available Then
                размерТекста = ячейка.GetPreferredSize(Size.Empty)
                ширинаОстальныхЯчеек += размерТекста.Width + ячейка.Margin.Horizontal
            End If
        Next
        ' At factor 1, with a strip 800 wide and other cells 200 wide, левО = max(300, 224) = 300
        ' and the room is 500; text 150 wide gets 160, and text 600 wide is cut to 500.
        Dim левО = Math.Max(Пкс(ЗапасДляОстальныхЯчеек), ширинаОстальныхЯчеек + Пкс(24)) 'не меньше запаса
        Dim ширинаИдеальная = Math.Max(Пкс(МинимальнаяШирина), _панель.Width - левО)
        _держатель.Size = New Size(Math.Max(МинимальнаяШирина, Math.Min(ширинаОсновная, ширинаИдеальная)), _поле.PreferredHeight)
    End Sub

End Class
