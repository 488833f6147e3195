' A resizable search dialog that lists commands from favourites, leaf items of the main menu and
' recent entries, filtered live by the words typed in the field. ЗаполнитьИсточники fills _все;
' until it runs, the list stays empty. Every text change reruns ПрименитьФильтр, which rebuilds
' the list box from _все and selects the first match. Arrow and page keys in the field move that
' selection. Enter or a double-click stores the chosen ЭлементКоманды in Выбранное and closes with
' OK. Each element carries either a Команда string or a ПунктМеню for the caller to run.
Public Partial Class ПоискКоманд
    ''' <summary>
    ''' Holds every candidate in source order: favourites, then menu items, then recent entries. The
    ''' list box shows a filtered subset of it.
    ''' </summary>
    Private ReadOnly _все As New List(Of ЭлементКоманды)
    ''' <summary>
    ''' Set only by ПринятьВыбор, so it stays Nothing when the dialog is cancelled.
    ''' </summary>
    Private _выбранное As ЭлементКоманды

    Public ReadOnly Property Выбранное As ЭлементКоманды
        Get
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
        ' With IntegralHeight off, the anchored list can stretch to any height instead of snapping
        ' to whole rows.
        _список.IntegralHeight = False

        Dim подсказка As New Label() With {
            .Text = "ENTER — выполнить, ESC — закрыть; стрелки ↑↓ работают из строки ввода.",
            .Left = 12, .Top = 360, .Width = 420, .Height = 20,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        Dim кнОтмена As New Button() With {
            .Text = "Отмена", .Left = 470, .Top = 356, .Width = 80, .Height = 28,
            .DialogResult = DialogResult.Cancel,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }

        Controls.AddRange(New Control() {_поле, _список, подсказка, кнОтмена})
        ' There is no AcceptButton; the KeyDown handlers below take Enter and accept the list
        ' selection.
        CancelButton = кнОтмена

        AddHandler _поле.TextChanged, AddressOf Поле_TextChanged
        AddHandler _поле.KeyDown, AddressOf Поле_KeyDown
        AddHandler _список.DoubleClick, AddressOf Список_DoubleClick
        AddHandler _список.KeyDown, AddressOf Список_KeyDown
        Масштаб.ПрименитьКОкну(Me)
    End Sub

    ''' <summary>Собирает весь перечень команд: избранное, пункты меню и недавние запуски.</summary>
    Public Sub ЗаполнитьИсточники(меню As MenuStrip,
                                  избранное As List(Of ИзбранноеКоманд.ЗаписьИзбранного),
                                  недавние As List(Of String))
        ' Clearing first makes a repeated call replace the candidates instead of appending to
        ' them.
        _все.Clear()

        ' Избранное — пользовательские команды.
        If избранное IsNot Nothing Then
            For Each з In избранное
                ' Favourites with a blank command are skipped. A non-blank name shows the command
                ' in parentheses: name "abc" with command "x" becomes "Избранное: abc  (x)".
                Dim команда As String = If(з.Команда, "").Trim()
                If команда.Length = 0 Then Continue For
                Dim подпись As String = If(з.Название IsNot Nothing AndAlso з.Название.Trim().Length > 0,
                                           з.Название.Trim() & "  (" & команда & ")",
                                           команда)
                _все.Add(New ЭлементКоманды() With {.Подпись = "Избранное: " & подпись, .Команда = команда})
            Next
        End If

        ' Пункты главного меню, которые сработают на Enter (листовые, с включённым статусом).
        If меню IsNot Nothing Then
            ' Only top-level ToolStripMenuItem entries are walked; separators and other item kinds
            ' at the top are ignored.
            For Each пункт As ToolStripItem In меню.Items
                Dim верхний = TryCast(пункт, ToolStripMenuItem)
                If верхний Is Nothing Then Continue For
                If ПропуститьВетку(верхний, меню) Then Continue For
                СобратьПункты(верхний, "")
            Next
        End If

        If недавние IsNot Nothing Then
            ' Recent strings become commands as they are, trimmed, with blanks dropped. Nothing
            ' removes duplicates across sources.
            For Each страница In недавние
                Dim текст As String = If(страница, "").Trim()
                If текст.Length = 0 Then Continue For
                _все.Add(New ЭлементКоманды() With {.Подпись = "Недавние: " & текст, .Команда = текст})
            Next
        End If

        ПрименитьФильтр()
    End Sub

    ' Список окон и меню «Избранное» в поиск команд не попадают.
    Private Function ПропуститьВетку(пункт As ToolStripMenuItem, меню As MenuStrip) As Boolean
        ' A branch is skipped when it is the strip's MDI window list, Main.windowMenu, or a top
        ' item whose cleaned caption equals Избранное, ignoring case.
        If меню.MdiWindowListItem IsNot Nothing AndAlso пункт Is меню.MdiWindowListItem Then Return True
        If пункт Is Main.windowMenu Then Return True
        If String.Compare(ОчиститьПодпись(пункт.Text), "Избранное", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Recurses through submenus and builds a path joined by →. A disabled parent is still entered;
    ''' only a leaf's own Enabled, as it stands at fill time, is checked. File holding Open gives
    ''' "Меню: File → Open".
    ''' </summary>
    Private Sub СобратьПункты(пункт As ToolStripMenuItem, путь As String)
        Dim подпись As String = ОчиститьПодпись(пункт.Text)
        Dim путьПодменю As String = If(путь.Length = 0, подпись, путь & " → " & подпись)
        If пункт.HasDropDownItems Then
            For Each под As ToolStripItem In пункт.DropDownItems
                Dim подПункт = TryCast(под, ToolStripMenuItem)
                If подПункт IsNot Nothing Then СобратьПункты(подПункт, путьПодменю)
            Next
        ElseIf подпись.Length <> 0 AndAlso пункт.Enabled Then
            _все.Add(New ЭлементКоманды() With {.Подпись = "Меню: " & путьПодменю, .ПунктМеню = пункт})
        End If
    End Sub

    Private Function ОчиститьПодпись(текст As String) As String
        If текст Is Nothing Then Return ""
        ' Drops mnemonic ampersands but keeps escaped ones: && is parked as ChrW(1), single &
        ' removed, then restored, so "&Save && Exit" becomes "Save & Exit".
        Return текст.Replace("&&", ChrW(1)).Replace("&", "").Replace(ChrW(1), "&").Trim()
    End Function

    Private Sub ПрименитьФильтр()
        ' An item matches when every space-separated word occurs in its caption, in any order,
        ' ignoring case under the current culture; "open fi" matches "Меню: File → Open".
        Dim слова As String() = If(_поле.Text, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        _список.BeginUpdate()
        _список.Items.Clear()
        For Each э In _все
            If Подходит(э.Подпись, слова) Then _список.Items.Add(э)
        Next
        _список.EndUpdate()
        ' After Clear the index is -1, so with no matches nothing is selected and ПринятьВыбор
        ' does nothing.
        If _список.Items.Count > 0 Then _список.SelectedIndex = 0
    End Sub

    Private Function Подходит(подпись As String, слова As String()) As Boolean
        ' No words means everything matches, so an empty field lists all candidates.
        If слова Is Nothing OrElse слова.Length = 0 Then Return True
        Dim проверяемая As String = If(подпись, "")
        For Each слово In слова
            If проверяемая.IndexOf(слово, StringComparison.CurrentCultureIgnoreCase) < 0 Then Return False
        Next
        Return True
    End Function

    Private Sub Поле_TextChanged(sender As Object, e As EventArgs)
        ПрименитьФильтр()
    End Sub

    Private Sub Поле_KeyDown(sender As Object, e As KeyEventArgs)
        ' These keys are consumed in the text box, so the caret stays put and the list selection
        ' moves instead.
        Select Case e.KeyCode
            Case Keys.Down
                СместитьВыбор(1)
                e.Handled = True : e.SuppressKeyPress = True
            Case Keys.Up
                СместитьВыбор(-1)
                e.Handled = True : e.SuppressKeyPress = True
            Case Keys.PageDown
                СместитьВыбор(10)
                e.Handled = True : e.SuppressKeyPress = True
            Case Keys.PageUp
                СместитьВыбор(-10)
                e.Handled = True : e.SuppressKeyPress = True
            Case Keys.Enter
                ПринятьВыбор()
                e.Handled = True : e.SuppressKeyPress = True
        End Select
    End Sub

    Private Sub Список_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ПринятьВыбор()
            e.Handled = True : e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub Список_DoubleClick(sender As Object, e As EventArgs)
        ПринятьВыбор()
    End Sub

    Private Sub СместитьВыбор(шаг As Integer)
        If _список.Items.Count = 0 Then Return
        ' The index is clamped to the list: with 5 items at index 3, PageDown gives 13, clamped to
        ' 4. From -1, Up gives -2, clamped to 0.
        Dim номер As Integer = _список.SelectedIndex + шаг
        If номер < 0 Then номер = 0
        If номер > _список.Items.Count - 1 Then номер = _список.Items.Count - 1
        _список.SelectedIndex = номер
    End Sub

    Private Sub ПринятьВыбор()
        Dim элемент = TryCast(_список.SelectedItem, ЭлементКоманды)
        If элемент Is Nothing Then Return
        ' The choice is stored before closing, so the caller can read it once the dialog returns
        ' OK.
        _выбранное = элемент
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>Один элемент списка: подпись для показа плюс команда или пункт меню.</summary>
    Public Class ЭлементКоманды
        Public Property Подпись As String
        Public Property ПунктМеню As ToolStripMenuItem
        Public Property Команда As String
        ''' <summary>
        ''' The list box shows items through ToString, so the caption is what appears, and Nothing
        ''' shows as empty.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Подпись, "")
        End Function
    End Class
End Class
