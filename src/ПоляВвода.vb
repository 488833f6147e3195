' Adds input helpers to WinForms fields: a per-login history of typed values kept in
' My.Settings.ИсторияПолей, a drop-down menu of history or of a fixed list, a pop-up calendar for
' date fields, and evaluation of simple arithmetic typed into a field. Прикрепить or
' ПрикрепитьСписок registers a control in _поля, fills its autocomplete source and hooks KeyDown.
' On F4 or Ctrl/Alt+Down, KeyDown picks the fixed list, the calendar or the history menu. Values
' enter the history only through ЗапомнитьВвод or ЗапомнитьЗначение, and each read or write
' re-parses the whole setting. The expression parser keeps its position in module fields, so one
' evaluation must finish before another starts.
Imports System.Globalization
Imports System.Text

Public Module ПоляВвода

    ''' <summary>
    ''' Per-key limit on stored values for one login; ЗапомнитьЗначение drops the oldest values
    ''' beyond it.
    ''' </summary>
    Public Const МаксИстории As Integer = 15
    ''' <summary>
    ''' Limit on the total number of the current login's lines written back to the setting.
    ''' </summary>
    Private Const МаксСтрокНастройки As Integer = 400
    Private Const МаксДлинаЗначения As Integer = 200
    Private Const МаксДлинаКлюча As Integer = 60

    ''' <summary>
    ''' At most one history or list menu exists at a time; ПоказатьСписок disposes the previous one
    ''' before creating a new one.
    ''' </summary>
    Private _менюИстории As ContextMenuStrip

    ''' <summary>
    ''' Прикрепить fills the key, label and numeric flag, while ПрикрепитьСписок fills only Список.
    ''' A non-Nothing Список makes KeyDown show that list instead of the calendar or the history.
    ''' </summary>
    Private Class СведенияПоля
        Public Ключ As String = ""
        Public Метка As String = ""
        Public Числовое As Boolean
        Public Список As List(Of String)
    End Class

    ''' <summary>
    ''' An entry is removed when its control raises Disposed, so the dictionary does not keep
    ''' disposed controls.
    ''' </summary>
    Private ReadOnly _поля As New Dictionary(Of Control, СведенияПоля)
    ''' <summary>
    ''' Every format puts the day first; dot and slash also accept one-digit day and month, so
    ''' "05.03.2024" and "5.3.2024" both parse.
    ''' </summary>
    Private ReadOnly ФорматыДаты() As String = {
    "dd.MM.yyyy", "d.M.yyyy", "dd.MM.yy", "d.M.yy",
    "dd/MM/yyyy", "d/M/yyyy", "dd/MM/yy", "d/M/yy",
    "dd-MM-yyyy", "dd-MM-yy"}

    ''' <summary>
    ''' Calling this again for the same control replaces its settings and reloads its history, but
    ''' handlers are added only the first time, so one key press is never handled twice.
    ''' </summary>
    Public Sub Прикрепить(поле As Control, ключ As String, Optional метка As String = "", Optional числовое As Boolean = False)
        If поле Is Nothing Then Exit Sub
        Dim сведения As New СведенияПоля() With {.Ключ = НормализоватьКлюч(ключ), .Метка = If(метка, ""), .Числовое = числовое}
        Dim впервые As Boolean = Not _поля.ContainsKey(поле)
        _поля(поле) = сведения
        ПодставитьСписок(поле, ПрочитатьИсторию(сведения.Ключ))
        If впервые Then
            AddHandler поле.KeyDown, AddressOf Поле_KeyDown
            AddHandler поле.Disposed, AddressOf Поле_Disposed
        End If
    End Sub

    ''' <summary>
    ''' The field gets an empty key, so ЗапомнитьВвод stores nothing for it. A Nothing list becomes
    ''' empty, and an empty list leaves any autocomplete source already on the control unchanged.
    ''' </summary>
    Public Sub ПрикрепитьСписок(поле As Control, список As List(Of String))
        If поле Is Nothing Then Exit Sub
        Dim сведения As New СведенияПоля() With {.Список = If(список, New List(Of String))}
        Dim впервые As Boolean = Not _поля.ContainsKey(поле)
        _поля(поле) = сведения
        ПодставитьСписок(поле, сведения.Список)
        If впервые Then
            AddHandler поле.KeyDown, AddressOf Поле_KeyDown
            AddHandler поле.Disposed, AddressOf Поле_Disposed
        End If
    End Sub

    Private Sub Поле_Disposed(sender As Object, e As EventArgs)
        Dim поле As Control = TryCast(sender, Control)
        If поле Is Nothing Then Exit Sub
        RemoveHandler поле.KeyDown, AddressOf Поле_KeyDown
        RemoveHandler поле.Disposed, AddressOf Поле_Disposed
        If _поля.ContainsKey(поле) Then _поля.Remove(поле)
    End Sub

    Private Sub Поле_KeyDown(sender As Object, e As KeyEventArgs)
        Dim поле As Control = TryCast(sender, Control)
        If поле Is Nothing Then Exit Sub
        Dim сведения As СведенияПоля = Nothing
        If Not _поля.TryGetValue(поле, сведения) Then Exit Sub
        ' Example: F4 in a field labelled "Дата с" with empty text opens the calendar. For a field
        ' with a fixed list, that list is shown even if its text looks like a date.
        If e.KeyCode = Keys.F4 OrElse (e.KeyCode = Keys.Down AndAlso (e.Control OrElse e.Alt)) Then
            e.Handled = True
            ' Suppressing the key keeps it from reaching the control, so a combo box does not also
            ' open its own drop-down.
            e.SuppressKeyPress = True
            If сведения.Список Is Nothing AndAlso ЭтоПолеДаты(сведения.Метка, поле.Text) Then
                ПоказатьКалендарь(поле)
            ElseIf сведения.Список IsNot Nothing Then
                ПоказатьСписок(поле, сведения.Список)
            Else
                ПоказатьИсторию(поле, сведения.Ключ)
            End If
        End If
    End Sub

    ''' <summary>
    ''' True means Enter was consumed: either the text was replaced by its value, or a
    ''' division-by-zero message was shown and the text left as typed. False means the text is not
    ''' an expression the parser accepts, and the caller's own Enter handling can go on. Example:
    ''' "2+3*4" becomes "14" with the caret at the end.
    ''' </summary>
    Public Function РасчётПоEnter(поле As Control) As Boolean
        If поле Is Nothing Then Return False
        Dim текст As String = If(поле.Text, "").Trim()
        If текст.Length = 0 Then Return False
        If Not ПохожеНаВыражение(текст) Then Return False
        Dim значение As Double
        Select Case ВычислитьВыражение(текст, значение)
            Case РезультатРазбора.Успех
                поле.Text = ЧислоВСтроку(значение)
                Dim tb As TextBoxBase = TryCast(поле, TextBoxBase)
                If tb IsNot Nothing Then tb.SelectionStart = tb.Text.Length
                Return True
            Case РезультатРазбора.ДелениеНаНоль
                MessageBox.Show("Деление на ноль", "Расчёт", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A single leading minus is ignored, so a plain negative number such as "-5" is not treated as
    ''' an expression, while "-5+2" and "(7)" are. The check is loose: ВычислитьВыражение still
    ''' rejects any other characters.
    ''' </summary>
    Public Function ПохожеНаВыражение(текст As String) As Boolean
        Dim х As String = If(текст, "").Trim()
        If х.Length = 0 Then Return False
        If х.StartsWith("-") Then х = х.Substring(1).Trim()
        For Each ч As Char In х
            If "+-*/()".IndexOf(ч) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Lines are matched on login and key, both case-insensitively, and kept in stored order, which
    ''' ЗапомнитьЗначение keeps newest first. An empty key gives an empty list, and lines with fewer
    ''' than three tab-separated parts or an empty value are skipped.
    ''' </summary>
    Public Function ПрочитатьИсторию(ключ As String) As List(Of String)
        Dim список As New List(Of String)
        Dim к As String = НормализоватьКлюч(ключ)
        If к.Length = 0 Then Return список
        Dim логин As String = If(ГлобДанные.Логин, "")
        For Each строка As String In (If(My.Settings.ИсторияПолей, "")).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части() As String = строка.Split(ControlChars.Tab)
            If части.Length >= 3 AndAlso String.Compare(части(0), логин, StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(части(1), к, StringComparison.OrdinalIgnoreCase) = 0 AndAlso Not части(2) = "" Then
                список.Add(части(2))
            End If
        Next
        Return список
    End Function

    Public Sub ЗапомнитьВвод(поле As Control)
        If поле Is Nothing Then Exit Sub
        Dim сведения As СведенияПоля = Nothing
        If _поля.TryGetValue(поле, сведения) Then ЗапомнитьЗначение(сведения.Ключ, поле.Text)
    End Sub

    ''' <summary>
    ''' Rebuilds and saves the whole setting on every call.
    ''' </summary>
    Public Sub ЗапомнитьЗначение(ключ As String, значение As String)
        Dim к As String = НормализоватьКлюч(ключ)
        If к.Length = 0 OrElse значение Is Nothing Then Exit Sub
        Dim т As String = значение.Trim()
        ' Values that are too long or contain tab, LF or CR are rejected rather than trimmed,
        ' because those characters separate fields and lines in the stored format.
        If т.Length = 0 OrElse т.Length > МаксДлинаЗначения Then Exit Sub
        If т.IndexOf(ControlChars.Tab) >= 0 OrElse т.IndexOf(ControlChars.Lf) >= 0 OrElse т.IndexOf(ControlChars.Cr) >= 0 Then Exit Sub
        Dim логин As String = If(ГлобДанные.Логин, "")
        Dim строкиТекущегоЛогина As New List(Of String())
        Dim прочиеСтроки As New List(Of String)
        ' Other logins' lines are copied unchanged; lines with fewer than three parts are dropped
        ' from the rewritten setting.
        For Each строка As String In (If(My.Settings.ИсторияПолей, "")).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части() As String = строка.Split(ControlChars.Tab)
            If части.Length >= 3 Then
                If String.Compare(части(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    прочиеСтроки.Add(строка)
                Else
                    строкиТекущегоЛогина.Add(New String() {части(1), части(2)})
                End If
            End If
        Next
        ' Loops backwards so RemoveAt skips nothing. Removing an equal key and value,
        ' case-insensitively, and then inserting at index 0 moves a repeated value to the front
        ' instead of duplicating it.
        For i As Integer = строкиТекущегоЛогина.Count - 1 To 0 Step -1
            If String.Compare(строкиТекущегоЛогина(i)(0), к, StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(строкиТекущегоЛогина(i)(1), т, StringComparison.OrdinalIgnoreCase) = 0 Then
                строкиТекущегоЛогина.RemoveAt(i)
            End If
        Next
        строкиТекущегоЛогина.Insert(0, New String() {к, т})
        ' Keys are counted upper-cased, so keys differing only in case share the МаксИстории
        ' limit. Because the list is newest first, a 16th distinct value for one key pushes out
        ' that key's oldest value, and the loop stops at МаксСтрокНастройки kept lines.
        Dim количество As New Dictionary(Of String, Integer)
        Dim оставить As New List(Of String())
        For Each пара As String() In строкиТекущегоЛогина
            Dim ключПоля As String = пара(0).ToUpperInvariant()
            Dim уже As Integer = 0
            количество.TryGetValue(ключПоля, уже)
            If уже >= МаксИстории Then Continue For
            количество(ключПоля) = уже + 1
            оставить.Add(пара)
            If оставить.Count >= МаксСтрокНастройки Then Exit For
        Next
        ' Other logins' lines come first and the current login's follow in their kept order, which
        ' gives ПрочитатьИсторию its newest-first order.
        Dim результат As New StringBuilder()
        For Each строка As String In прочиеСтроки
            результат.Append(строка).Append(ControlChars.Lf)
        Next
        For Each пара As String() In оставить
            результат.Append(логин).Append(ControlChars.Tab).Append(пара(0)).Append(ControlChars.Tab).Append(пара(1)).Append(ControlChars.Lf)
        Next
        My.Settings.ИсторияПолей = результат.ToString()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Only lines whose first field differs from the current login, case-insensitively, are kept.
    ''' </summary>
    Public Sub ОчиститьИсторию()
        Dim логин As String = If(ГлобДанные.Логин, "")
        Dim прочие As New StringBuilder()
        For Each строка As String In (If(My.Settings.ИсторияПолей, "")).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim части() As String = строка.Split(ControlChars.Tab)
            If части.Length >= 1 AndAlso String.Compare(части(0), логин, StringComparison.OrdinalIgnoreCase) <> 0 Then
                прочие.Append(строка).Append(ControlChars.Lf)
            End If
        Next
        My.Settings.ИсторияПолей = прочие.ToString()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Tabs and line breaks become spaces so a key cannot break the stored line format. Keys are
    ''' cut to МаксДлинаКлюча and trimmed again, so two long keys with the same first 60 characters
    ''' share one history.
    ''' </summary>
    Private Function НормализоватьКлюч(ключ As String) As String
        Dim к As String = (If(ключ, "")).Replace(ControlChars.Tab, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Cr, " "c).Trim()
        If к.Length > МаксДлинаКлюча Then к = к.Substring(0, МаксДлинаКлюча).Trim()
        Return к
    End Function

    ''' <summary>
    ''' Builds a new collection on each call. A DropDownList combo box is skipped because it takes
    ''' no typed text, and other control types are left untouched.
    ''' </summary>
    Private Sub ПодставитьСписок(поле As Control, список As List(Of String))
        If список Is Nothing OrElse список.Count = 0 Then Exit Sub
        Dim коллекция As New AutoCompleteStringCollection()
        коллекция.AddRange(список.ToArray())
        Dim текстовоеПоле As TextBox = TryCast(поле, TextBox)
        If текстовоеПоле IsNot Nothing Then
            текстовоеПоле.AutoCompleteMode = AutoCompleteMode.Suggest
            текстовоеПоле.AutoCompleteSource = AutoCompleteSource.CustomSource
            текстовоеПоле.AutoCompleteCustomSource = коллекция
            Exit Sub
        End If
        Dim список2 As ComboBox = TryCast(поле, ComboBox)
        If список2 IsNot Nothing AndAlso список2.DropDownStyle <> ComboBoxStyle.DropDownList Then
            список2.AutoCompleteMode = AutoCompleteMode.Suggest
            список2.AutoCompleteSource = AutoCompleteSource.CustomSource
            список2.AutoCompleteCustomSource = коллекция
        End If
    End Sub

    Public Sub ПоказатьИсторию(поле As Control, ключ As String)
        ПоказатьСписок(поле, ПрочитатьИсторию(ключ))
    End Sub

    Private Sub ПоказатьСписок(поле As Control, список As List(Of String))
        If поле Is Nothing OrElse список Is Nothing OrElse список.Count = 0 Then Exit Sub
        If _менюИстории IsNot Nothing Then
            _менюИстории.Dispose()
            _менюИстории = Nothing
        End If
        Dim меню As New ContextMenuStrip()
        меню.Font = поле.Font
        меню.Tag = поле
        For Each значение As String In список
            ' Ampersands are doubled so they show literally instead of marking a mnemonic; Tag
            ' keeps the raw value that gets written into the field.
            Dim пункт As New ToolStripMenuItem(значение.Replace("&", "&&"))
            пункт.Tag = значение
            AddHandler пункт.Click, AddressOf ПунктИстории_Click
            меню.Items.Add(пункт)
        Next
        _менюИстории = меню
        меню.Show(поле, New Point(0, поле.Height))
    End Sub

    Private Sub ПунктИстории_Click(sender As Object, e As EventArgs)
        Dim пункт As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If пункт Is Nothing Then Exit Sub
        Dim меню As ContextMenuStrip = TryCast(пункт.Owner, ContextMenuStrip)
        If меню Is Nothing Then Exit Sub
        Dim поле As Control = TryCast(меню.Tag, Control)
        If поле Is Nothing Then Exit Sub
        поле.Text = CStr(пункт.Tag)
        Dim tb As TextBoxBase = TryCast(поле, TextBoxBase)
        ' Selecting everything lets the next typing replace the chosen value.
        If tb IsNot Nothing Then tb.SelectAll()
        поле.Focus()
    End Sub

    Public Function РазобратьДату(текст As String, ByRef результат As Date) As Boolean
        Dim х As String = (If(текст, "")).Trim()
        ' The shortest accepted form, such as "1.2.24", has six characters, so shorter text is
        ' rejected before parsing. Invariant culture keeps parsing independent of system settings.
        If х.Length < 6 Then Return False
        Return Date.TryParseExact(х, ФорматыДаты, CultureInfo.InvariantCulture, DateTimeStyles.None, результат)
    End Function

    ''' <summary>
    ''' Example: the label "Период" with empty text qualifies, and so does the label "Сумма" with
    ''' the text "12.05.2024".
    ''' </summary>
    Public Function ЭтоПолеДаты(метка As String, значение As String) As Boolean
        Dim дата As Date
        If РазобратьДату(значение, дата) Then Return True
        Dim м As String = (If(метка, "")).ToLowerInvariant()
        If м.Length = 0 Then Return False
        Return м.Contains("дат") OrElse м.Contains("период") OrElse м.Contains("с какого") OrElse м.Contains("по какое") OrElse м.Contains("на какое")
    End Function

    ''' <summary>
    ''' Reuses the separator and year width of the text already in the field. Only six digits, not
    ''' ending in a four-digit group, give a two-digit year: "01.02.24" gives yy, "1.2.24" and
    ''' "1.2.2024" give yyyy. With empty text the result is
    ''' "dd.MM.yyyy".
    ''' </summary>
    Public Function ФорматДаты(д As Date, образец As String) As String
        Dim о As String = (If(образец, "")).Trim()
        Dim число As Integer = 0
        Dim последняяГруппа As Integer = 0
        Dim разделитель As String = "."
        ' Counts all digits and the length of the digit run at the end. The separator is the last
        ' '/' or '-' seen, otherwise '.'. Example: "5-3-24" has four digits, so 5 March 2024
        ' becomes "05-03-2024".
        For Each сим As Char In о
            If Char.IsDigit(сим) Then
                число += 1
                последняяГруппа += 1
            Else
                последняяГруппа = 0
            End If
            If сим = "/"c Then разделитель = "/"
            If сим = "-"c Then разделитель = "-"
        Next
        Dim год As String = If(число = 6 AndAlso последняяГруппа <> 4, "yy", "yyyy")
        ' The backslash makes the separator literal, because an unescaped "/" in a format string
        ' stands for the culture's date separator.
        Return д.ToString("dd\" & разделитель & "MM\" & разделитель & год, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The calendar opens at the date in the field, or at today. Показать blocks until the pop-up
    ''' closes, and Using disposes the form each time. Focus returns to the field even when nothing
    ''' was chosen.
    ''' </summary>
    Public Sub ПоказатьКалендарь(поле As Control)
        If поле Is Nothing Then Exit Sub
        Dim текст As String = (If(поле.Text, "")).Trim()
        Dim начальная As Date = Date.Today
        Dim дата As Date
        If РазобратьДату(текст, дата) Then начальная = дата
        Using календарь As New ВыпадающийКалендарь(начальная)
            календарь.Показать(поле)
            If календарь.Выбрана Then
                поле.Text = ФорматДаты(календарь.Дата, текст)
                Dim tb As TextBoxBase = TryCast(поле, TextBoxBase)
                If tb IsNot Nothing Then tb.SelectAll()
            End If
        End Using
        поле.Focus()
    End Sub

    Public Function СоздатьКнопкуКалендаря(поле As Control) As Button
        ' The caller places the button; Tag links it back to its field, and TabStop False keeps
        ' Tab moving between the fields.
        Dim кнопка As New Button() With {.Text = "▼", .Width = 26, .TabStop = False, .Tag = поле}
        AddHandler кнопка.Click, AddressOf КнопкаКалендаря_Click
        Return кнопка
    End Function

    Private Sub КнопкаКалендаря_Click(sender As Object, e As EventArgs)
        Dim кнопка As Button = TryCast(sender, Button)
        If кнопка Is Nothing Then Exit Sub
        ПоказатьКалендарь(TryCast(кнопка.Tag, Control))
    End Sub

    ''' <summary>
    ''' Borderless modal pop-up. The form's BackColor shows as a one-pixel frame, because the
    ''' calendar sits at (1,1) and the client area is two pixels larger each way.
    ''' </summary>
    Private Class ВыпадающийКалендарь
        Inherits Form

        Private WithEvents _календарь As New MonthCalendar()
        Private _выбрана As Boolean = False
        Private _дата As Date = Date.Today
        Public ReadOnly Property Выбрана As Boolean
            Get
                Return _выбрана
            End Get
        End Property
        Public ReadOnly Property Дата As Date
            Get
                Return _дата
            End Get
        End Property

        Public Sub New(начальная As Date)
            FormBorderStyle = FormBorderStyle.None
            ControlBox = False
            ShowInTaskbar = False
            ShowIcon = False
            MinimizeBox = False
            MaximizeBox = False
            StartPosition = FormStartPosition.Manual
            ' KeyPreview lets the form see Escape and Enter before the calendar does.
            KeyPreview = True
            BackColor = Оформление.ЦветРамки
            _календарь.BackColor = Оформление.ЦветПоля
            _календарь.ForeColor = Оформление.ЦветТекстаПоля
            _календарь.TitleBackColor = Оформление.ЦветПанели
            _календарь.TitleForeColor = Оформление.ЦветТекста
            _календарь.TrailingForeColor = Оформление.ЦветПриглушённый
            _календарь.MaxSelectionCount = 1
            _календарь.Left = 1
            _календарь.Top = 1
            ' SetDate throws for a date outside the calendar's allowed range; the error is ignored
            ' and the calendar keeps its default date.
            Try
                _календарь.SetDate(начальная)
            Catch
            End Try
            Controls.Add(_календарь)
            ClientSize = New Size(_календарь.Width + 2, _календарь.Height + 2)
        End Sub

        ''' <summary>
        ''' Placed below the field and kept within the screen's working area. If there is no room
        ''' below, it opens above the field's top edge. ShowDialog blocks until the pop-up closes.
        ''' </summary>
        Public Sub Показать(поле As Control)
            Dim место As Point = поле.PointToScreen(New Point(0, поле.Height))
            Dim зона As Rectangle = Screen.FromControl(поле).WorkingArea
            If место.X + Me.Width > зона.Right Then место.X = зона.Right - Me.Width
            If место.X < зона.Left Then место.X = зона.Left
            If место.Y + Me.Height > зона.Bottom Then место.Y = поле.PointToScreen(Point.Empty).Y - Me.Height
            If место.Y < зона.Top Then место.Y = зона.Top

            Me.Location = место
            ShowDialog(поле)
        End Sub

        ''' <summary>
        ''' A click on a day raises DateSelected and accepts that day at once.
        ''' </summary>
        Private Sub Дата_Выбрана(sender As Object, e As DateRangeEventArgs) Handles _календарь.DateSelected
            _дата = e.Start.Date
            _выбрана = True
            Close()
        End Sub

        Private Sub Окно_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
            If e.KeyCode = Keys.Escape Then
                Close()
            ElseIf e.KeyCode = Keys.Enter Then
                ' Enter accepts the highlighted day, which the arrow keys may have moved.
                _дата = _календарь.SelectionStart.Date
                _выбрана = True
                Close()
            End If
        End Sub

        ''' <summary>
        ''' Clicking outside closes without a choice, because _выбрана stays False.
        ''' </summary>
        Private Sub Окно_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
            Close()
        End Sub
    End Class

#Region "Разбор выражений"
    ''' <summary>
    ''' Сложное covers any text the parser does not accept and makes РасчётПоEnter return False.
    ''' </summary>
    Public Enum РезультатРазбора
        Успех = 0
        ДелениеНаНоль = 1
        Сложное = 2
    End Enum

    ''' <summary>
    ''' State of one parse: the text, the current index and a flag set by any division by zero.
    ''' ВычислитьВыражение resets all three before parsing.
    ''' </summary>
    Private _разборТекст As String
    Private _разборПоз As Integer
    Private _разборДелениеНаНоль As Boolean

    ''' <summary>
    ''' Any other character gives Сложное without parsing. Malformed numbers such as "1.2.3", an
    ''' unclosed bracket, or leftover text such as "2 3" also give Сложное. Division by zero is
    ''' reported even when the rest parsed.
    ''' </summary>
    Public Function ВычислитьВыражение(текст As String, ByRef значение As Double) As РезультатРазбора
        Dim т As String = If(текст, "")

        For Each ч As Char In т
            If "0123456789.,+-*/() ".IndexOf(ч) < 0 Then Return РезультатРазбора.Сложное
        Next

        _разборТекст = т
        _разборПоз = 0
        _разборДелениеНаНоль = False
        Try
            значение = РазборСуммы()
            ПропуститьПробелы()
            If _разборПоз < _разборТекст.Length Then Return РезультатРазбора.Сложное
        Catch ex As Exception
            Return РезультатРазбора.Сложное
        End Try

        If _разборДелениеНаНоль Then Return РезультатРазбора.ДелениеНаНоль
        Return РезультатРазбора.Успех
    End Function

    Private Sub ПропуститьПробелы()
        While _разборПоз < _разборТекст.Length AndAlso _разборТекст(_разборПоз) = " "c
            _разборПоз += 1
        End While
    End Sub

    ''' <summary>
    ''' Recursive descent: sums call products, which call factors. So * and / bind tighter, and
    ''' equal-level operators go left to right: "8-2-1" gives 5 and "2+3*4" gives 14.
    ''' </summary>
    Private Function РазборСуммы() As Double
        Dim результат As Double = РазборПроизведения()
        Do
            ПропуститьПробелы()
            If _разборПоз >= _разборТекст.Length Then Exit Do
            Dim знак As Char = _разборТекст(_разборПоз)
            If знак = "+"c Then
                _разборПоз += 1
                результат += РазборПроизведения()
            ElseIf знак = "-"c Then
                _разборПоз += 1
                результат -= РазборПроизведения()
            Else
                Exit Do
            End If
        Loop
        Return результат
    End Function

    Private Function РазборПроизведения() As Double
        Dim результат As Double = РазборМножителя()
        Do
            ПропуститьПробелы()
            If _разборПоз >= _разборТекст.Length Then Exit Do
            Dim знак As Char = _разборТекст(_разборПоз)
            If знак = "*"c Then
                _разборПоз += 1
                результат *= РазборМножителя()
            ElseIf знак = "/"c Then
                _разборПоз += 1
                Dim делитель As Double = РазборМножителя()
                ' A zero divisor only sets the flag and leaves the running value unchanged, so
                ' parsing goes on. For "8/0+1" the value 9 is computed, but the result is
                ' ДелениеНаНоль and РасчётПоEnter discards it.
                If делитель = 0 Then
                    _разборДелениеНаНоль = True
                Else
                    результат /= делитель
                End If
            Else
                Exit Do
            End If
        Loop
        Return результат
    End Function

    Private Function РазборМножителя() As Double
        ПропуститьПробелы()
        If _разборПоз >= _разборТекст.Length Then Throw New FormatException()
        Dim сим As Char = _разборТекст(_разборПоз)
        ' Unary minus recurses, so "--3" gives 3. A bracket parses a full sum and needs a closing
        ' ")".
        If сим = "-"c Then
            _разборПоз += 1
            Return -РазборМножителя()
        ElseIf сим = "("c Then
            _разборПоз += 1
            Dim внутр As Double = РазборСуммы()
            ПропуститьПробелы()
            If _разборПоз >= _разборТекст.Length OrElse _разборТекст(_разборПоз) <> ")"c Then Throw New FormatException()
            _разборПоз += 1
            Return внутр
        End If

        Dim начало As Integer = _разборПоз
        ' Takes a run of digits, dots and commas, and commas become dots, so "2,5" and "2.5" are
        ' both 2.5. An empty run throws FormatException, which ends as Сложное.
        While _разборПоз < _разборТекст.Length AndAlso "0123456789.,".IndexOf(_разборТекст(_разборПоз)) >= 0
            _разборПоз += 1
        End While
        If _разборПоз = начало Then Throw New FormatException()
        Return Double.Parse(_разборТекст.Substring(начало, _разборПоз - начало).Replace(","c, "."c), NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Up to eight decimals with trailing zeros dropped, and '.' as separator: 1/3 gives
    ''' "0.33333333", 10/4 gives "2.5".
    ''' </summary>
    Public Function ЧислоВСтроку(x As Double) As String
        Return x.ToString("0.########", CultureInfo.InvariantCulture)
    End Function
#End Region

End Module
