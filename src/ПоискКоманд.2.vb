''' <summary>
''' Поиск/фильтрация всех команд приложения: пункты меню (рекурсивно), записи
''' «Избранного» и недавние отчёты. Вывод — по пути (например "Журнал → Создать запись"),
''' чтобы точно найти нужный пункт. Символ-мнемоника «&amp;» из подписей убирается.
''' При Enter возвращает выбранный элемент (<see cref="Выбранное"/>), форма сама его не выполняет.
''' </summary>
Partial Public Class ПоискКоманд

    ''' <summary>Один найденный элемент: подпись-путь + пункт меню или команда напрямую.</summary>
    Public Class ЭлементКоманды
        ''' <summary>
        ''' Shown in the list and matched by the filter; menu leaves fill ПунктМеню, favourites and
        ''' recent entries fill Команда instead.
        ''' </summary>
        Public Property Подпись As String
        Public Property ПунктМеню As ToolStripMenuItem
        Public Property Команда As String

        ''' <summary>
        ''' The ListBox displays items through ToString, so a missing caption shows as an empty row.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Подпись, "")
        End Function
    End Class

    ''' <summary>Выбранный пользователем элемент после закрытия формы (OK).</summary>
    Public ReadOnly Property Выбранное As ЭлементКоманды
        Get
            ' Set only by ПринятьВыбор; after Esc or Cancel it stays Nothing.
            Return _выбранное
        End Get
    End Property

    Public Sub New()
        Text = "Найти команду"
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 400)
        MinimumSize = New Size(420, 260)

        _поле.Left = 10 : _поле.Top = 10 : _поле.Width = 540
        _поле.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        _список.Left = 10 : _список.Top = 40 : _список.Width = 540 : _список.Height = 310
        _список.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Without this the list would snap its height to whole rows and not follow the anchors
        ' exactly.
        _список.IntegralHeight = False

        Dim подпись As New Label() With {.Text = "ENTER — выполнить, ESC — закрыть; стрелки ↑↓ работают из строки ввода.",
            .Left = 12, .Top = 360, .Width = 420, .Height = 20, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Dim кнОтмена As New Button() With {.Text = "Отмена", .Left = 470, .Top = 356, .Width = 80, .Height = 28,
            .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange(New Control() {_поле, _список, подпись, кнОтмена})
        ' No AcceptButton is set because Enter is handled in the key handlers of both the field
        ' and the list.
        CancelButton = кнОтмена

        AddHandler _поле.TextChanged, AddressOf Поле_TextChanged
        AddHandler _поле.KeyDown, AddressOf Поле_KeyDown
        AddHandler _список.DoubleClick, AddressOf Список_DoubleClick
        AddHandler _список.KeyDown, AddressOf Список_KeyDown
    End Sub

    ''' <summary>Собирает все команды из «Избранного», меню окна и недавних.</summary>
    Public Sub ЗаполнитьИсточники(меню As MenuStrip, избранное As List(Of ИзбранноеКоманд.ЗаписьИзбранного),
                                  недавние As List(Of String))
        ' Each call rebuilds from scratch; the order favourites, menu, recent is the display
        ' order, and the first match gets preselected.
        _все.Clear()

        If избранное IsNot Nothing Then
            For Each з In избранное
                Dim команда As String = (If(з.Команда, "")).Trim()
                If команда.Length = 0 Then Continue For
                ' Name "Отчёт" with command "x" gives "Отчёт  (x)"; a blank name leaves just the
                ' command.
                Dim подпись As String = If(з.Название IsNot Nothing AndAlso з.Название.Trim().Length > 0,
                                           з.Название.Trim() & "  (" & команда & ")", команда)
                _все.Add(New ЭлементКоманды With {.Подпись = "Избранное: " & подпись, .Команда = команда})
            Next
        End If

        If меню IsNot Nothing Then
            For Each пункт As ToolStripItem In меню.Items
                Dim вершина As ToolStripMenuItem = TryCast(пункт, ToolStripMenuItem)
                If вершина Is Nothing Then Continue For
                If ПропуститьВетку(вершина, меню) Then Continue For
                СобратьПункты(вершина, "")
            Next
        End If

        If недавние IsNot Nothing Then
            For Each п In недавние
                Dim t As String = (If(п, "")).Trim()
                If t.Length = 0 Then Continue For
                _все.Add(New ЭлементКоманды With {.Подпись = "Недавние: " & t, .Команда = t})
            Next
        End If

        ПрименитьФильтр()
    End Sub

    ' Пропускаем системные/самоуправляющие ветки, которые засоряют поиск (Окно — авто-список окон,
    ' Избранное — уже собрано из списка избранного).
    Private Function ПропуститьВетку(пункт As ToolStripMenuItem, меню As MenuStrip) As Boolean
        If меню.MdiWindowListItem IsNot Nothing AndAlso пункт Is меню.MdiWindowListItem Then Return True
        ' The item held in Main.windowMenu is skipped the same way.
        If пункт Is Main.windowMenu Then Return True
        ' The caption is compared after removing mnemonics, so "&Избранное" is skipped too.
        Return String.Compare(ОчиститьПодпись(пункт.Text), "Избранное", StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ' Рекурсивно собирает доступные пункты-листья (без вложенных пунктов).
    Private Sub СобратьПункты(пункт As ToolStripMenuItem, путь As String)
        Dim подпись As String = ОчиститьПодпись(пункт.Text)
        ' Top "&Журнал" with leaf "Создать запись" gives "Журнал → Создать запись".
        Dim полныйПуть As String = If(путь.Length = 0, подпись, путь & " → " & подпись)

        ' Only leaves are listed; an item with a submenu is never offered itself, and separators
        ' or other non-menu items are dropped by the TryCast.
        If пункт.HasDropDownItems Then
            For Each вложенный As ToolStripItem In пункт.DropDownItems
                Dim vmi As ToolStripMenuItem = TryCast(вложенный, ToolStripMenuItem)
                If vmi IsNot Nothing Then СобратьПункты(vmi, полныйПуть)
            Next
        ElseIf подпись.Length <> 0 AndAlso пункт.Enabled Then
            _все.Add(New ЭлементКоманды With {.Подпись = "Меню: " & полныйПуть, .ПунктМеню = пункт})
        End If
    End Sub

    Private Function ОчиститьПодпись(текст As String) As String
        If текст Is Nothing Then Return ""
        ' Escaped "&&" is parked as ChrW(1) so the single-& strip can't eat it: "A&&B &Save"
        ' becomes "A&B Save".
        Return текст.Replace("&&", ChrW(1)).Replace("&", "").Replace(ChrW(1), "&").Trim()
    End Function

    Private Sub ПрименитьФильтр()
        ' Splits on spaces and drops empties: "  жур  созд " becomes two words.
        Dim слова() As String = (If(_поле.Text, "")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        _список.BeginUpdate()
        _список.Items.Clear()
        For Each эл In _все
            If Подходит(эл.Подпись, слова) Then _список.Items.Add(эл)
        Next
        _список.EndUpdate()
        ' Preselecting the first match lets Enter work at once; with no matches nothing is
        ' selected and ПринятьВыбор does nothing.
        If _список.Items.Count > 0 Then _список.SelectedIndex = 0
    End Sub

    ' Все искомые слова должны встретиться в подписи (без учёта регистра).
    Private Function Подходит(подпись As String, слова() As String) As Boolean
        ' An empty query matches every element.
        If слова Is Nothing OrElse слова.Length = 0 Then Return True
        Dim s As String = If(подпись, "")
        For Each w In слова
            ' Words may appear anywhere and in any order, and the "Меню:"/"Недавние:" prefixes are
            ' searchable, so "созд жур" finds "Меню: Журнал → Создать запись".
            If s.IndexOf(w, StringComparison.CurrentCultureIgnoreCase) < 0 Then Return False
        Next
        Return True
    End Function

    Private Sub Поле_TextChanged(sender As Object, e As EventArgs)
        ПрименитьФильтр()
    End Sub

    ' Стрелки и листание в строке ввода двигают выбор в списке, не перенося фокус в ListBox.
    Private Sub Поле_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Up
                СместитьВыбор(-1) : e.Handled = True : e.SuppressKeyPress = True
            Case Keys.Down
                СместитьВыбор(1) : e.Handled = True : e.SuppressKeyPress = True
            Case Keys.PageUp
                СместитьВыбор(-10) : e.Handled = True : e.SuppressKeyPress = True
            Case Keys.PageDown
                СместитьВыбор(10) : e.Handled = True : e.SuppressKeyPress = True
            Case Keys.Enter
                ПринятьВыбор() : e.Handled = True : e.SuppressKeyPress = True
        End Select
    End Sub

    Private Sub Список_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ПринятьВыбор()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub Список_DoubleClick(sender As Object, e As EventArgs)
        ПринятьВыбор()
    End Sub

    ' Сдвиг подсветки в списке, зажимая в границах: от 0 до последнего элемента.
    Private Sub СместитьВыбор(шаг As Integer)
        If _список.Items.Count = 0 Then Return
        ' With no selection the index is −1, so Down lands on 0.
        Dim индекс As Integer = _список.SelectedIndex + шаг
        If индекс < 0 Then индекс = 0
        ' Example: 5 items, selection 2, PageDown gives 12, which is clamped to 4.
        If индекс > _список.Items.Count - 1 Then индекс = _список.Items.Count - 1
        _список.SelectedIndex = индекс
    End Sub

    Private Sub ПринятьВыбор()
        ' Nothing when the list has no selection, so the dialog stays open.
        Dim выбор As ЭлементКоманды = TryCast(_список.SelectedItem, ЭлементКоманды)
        If выбор IsNot Nothing Then
            _выбранное = выбор
            ' Setting DialogResult on a modal form closes it with OK.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub
End Class
