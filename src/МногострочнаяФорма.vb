''' <summary>Форма ввода нескольких строк в табличной сетке. Слева — «Содержание (субсчёт)»
''' (только чтение), справа — редактируемые колонки. Пользователь заполняет
''' значения напротив нужных позиций, остальные оставляет пустыми.
''' Управление: Enter / F2 — подтвердить, Esc — отменить.</summary>
Public Class МногострочнаяФорма
    Inherits ОтчФорма

    ''' <summary>
    ''' Raised once when the form closes, after both confirmation and cancel, so handlers should
    ''' check Подтверждено and read Результат.
    ''' </summary>
    Public Event ВводЗавершён()

    ''' <summary>Заголовки редактируемых колонок (Поле 1, Поле 2, ...).</summary>
    Public ReadOnly ЗаголовкиКолонок As New List(Of String)
    ''' <summary>Типы колонок (символ типа; "N" — число), параллельно ЗаголовкиКолонок.</summary>
    Public ReadOnly ТипыКолонок As New List(Of Char)

    ''' <summary>Результат ввода: заполненные строки (только со значением
    ''' хотя бы в одной колонке).</summary>
    Public ReadOnly Результат As New List(Of СтрокаРезультата)

    ''' <summary>Истинно, если пользователь нажал «Готово» с непустыми строками.</summary>
    Public Подтверждено As Boolean = False

    Private _сетка As DataGridView
    ''' <summary>Защищает от повторного построения сетки при повторном вызове ПриПоказеСписка.</summary>
    Private _сеткаПостроена As Boolean = False
    ''' <summary>
    ''' Set on the first FormClosed so that ВводЗавершён is not raised a second time.
    ''' </summary>
    Private _послано As Boolean = False
    ''' <summary>Количество фиксированных колонок слева (колонка счёта).</summary>
    Private ReadOnly _разделСтолбец As Integer = 1

    ''' <summary>Событие ВводЗавершён посылается один раз при закрытии формы.</summary>
    Private Sub МногострочнаяФорма_FormClosed(sender As Object, e As FormClosedEventArgs) _
        Handles Me.FormClosed
        If Not _послано Then
            _послано = True
            RaiseEvent ВводЗавершён()
        End If
    End Sub

    ''' <summary>
    ''' Builds the grid from the list box items only on the first call that finds items; an empty or
    ''' missing list returns before the flag is set, so a later call can still build it.
    ''' </summary>
    Protected Overrides Sub ПриПоказеСписка()
        If _сеткаПостроена OrElse ОтчФормаListBox Is Nothing OrElse
           ОтчФормаListBox.Items.Count = 0 Then Return
        _сеткаПостроена = True

        Text = "Многострочный выбор"

        ' Строка кнопок сверху
        Dim панБтн As New Panel With {.Dock = DockStyle.Fill, .Height = 32}
        Dim кнГотово As New Button With {.Text = "Готово (Enter)", .Left = 4, .Top = 3, .Width = 120}
        Dim кнОтмена As New Button With {.Text = "Отмена (Esc)", .Left = 130, .Top = 3, .Width = 120}
        AddHandler кнГотово.Click, Sub() Завершить()
        AddHandler кнОтмена.Click, Sub() Close()
        панБтн.Controls.Add(кнГотово)
        панБтн.Controls.Add(кнОтмена)

        Dim метка As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft,
                                     .Text = "Заполните значения напротив нужных позиций, затем «Готово» (Enter). Отмена — Esc."}

        ' Сетка
        _сетка = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .ColumnHeadersVisible = True, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .EditMode = DataGridViewEditMode.EditOnEnter,
            .Font = New Drawing.Font("Courier New", 9.0F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(204, Byte))}
        ' Grid-level keys: F2 confirms and Esc closes. Enter and Esc are also caught form-wide in
        ' ProcessCmdKey.
        AddHandler _сетка.KeyDown, AddressOf Сетка_KeyDown

        ' Колонка счёта (только чтение)
        Dim сч As New DataGridViewTextBoxColumn With {
            .HeaderText = "Содержание (субсчёт)", .ReadOnly = True, .MinimumWidth = 200,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .DefaultCellStyle = New DataGridViewCellStyle With {.Font = _сетка.Font}
        }
        _сетка.Columns.Add(сч)

        ' Редактируемые колонки
        For k = 0 To ЗаголовкиКолонок.Count - 1
            ' A column with no matching type entry gets code 83, which is not 78, so it is treated
            ' as non-numeric.
            Dim тип As Integer = If(k >= ТипыКолонок.Count, 83, AscW(ТипыКолонок(k)))
            ' Appending "" turns a Nothing header into "" before Trim. A blank header falls back
            ' to a one-based label, so k = 2 becomes "Поле 3".
            Dim заголовок0 As String = (ЗаголовкиКолонок(k) & "").Trim()
            If заголовок0 = "" Then заголовок0 = "Поле " & (k + 1)
            Dim сл As New DataGridViewTextBoxColumn With {
                .HeaderText = заголовок0,
                .Width = 100
            }
            ' Type code 78 right-aligns the column; Завершить tests the same code to normalise
            ' decimal commas.
            If тип = 78 Then
                сл.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            _сетка.Columns.Add(сл)
        Next

        ' Заполнение строк
        ЗаполнитьСеткуИзСписка()

        ' Прячем нижний список
        ОтчФормаListBox.Visible = False
        ' The list box is hidden, not removed, because ЗаполнитьСеткуИзСписка and this method keep
        ' reading its Items.
        If ОтчФормаListBoxHead IsNot Nothing Then ОтчФормаListBoxHead.Visible = False

        ' Добавляем кнопки, сетку и подсказку
        Dim тлп As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        тлп.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        тлп.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        тлп.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        тлп.Controls.Add(панБтн, 0, 0)
        тлп.Controls.Add(_сетка, 0, 1)
        тлп.Controls.Add(метка, 0, 2)
        ' The layout goes into the list box's container, or the form itself if there is none.
        ' BringToFront puts it above the docked controls already there.
        Dim ро As Control = ОтчФормаListBox.Parent
        If ро Is Nothing Then ро = Me
        ро.Controls.Add(тлп)
        тлп.BringToFront()

        _сетка.Focus()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message,
                                               keyData As Keys) As Boolean
        ' Before the grid exists, Enter and Escape go to the base form's handling. Only the exact
        ' key is matched, so Shift+Enter is not intercepted.
        If _сеткаПостроена Then
            If keyData = Keys.Enter Then
                Завершить() : Return True
            ElseIf keyData = Keys.Escape Then
                Close() : Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Each list item becomes one row. Cell 0 holds the full text, and Tag holds the account parsed
    ''' from it.
    ''' </summary>
    Private Sub ЗаполнитьСеткуИзСписка()
        _сетка.SuspendLayout()
        For Each обрВид In ОтчФормаListBox.Items
            Dim стр As String = Convert.ToString(обрВид)
            If стр Is Nothing Then Continue For
            Dim счётStr As String = ПарсСчёт(стр)
            Dim вхr As Integer = _сетка.Rows.Add()
            With _сетка.Rows(вхr)
                .Cells(0).Value = стр
                .Tag = счётStr
                ' Rows with no account, such as tree headers, are locked and greyed, and Завершить
                ' skips them because their Tag is empty.
                If счётStr = "" Then
                    .ReadOnly = True
                    .DefaultCellStyle.BackColor = Drawing.Color.Gainsboro
                End If
            End With
        Next
        _сетка.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Takes the text before the first space and strips one leading Unicode box-drawing or block
    ''' character (U+2500–U+259F). For example, "├60.01│x y" gives "60.01". A token that is only
    ''' "│", or one that begins with two such characters like "├─Группа", gives "".
    ''' </summary>
    Private Shared Function ПарсСчёт(строка As String) As String
        ' Дерево/заголовки строк и пустые — им проводки не нужны.
        If строка Is Nothing Then Return ""
        ' Счёт — начало строки до первого пробела.
        Dim счёт As String = строка.Split(" "c)(0)
        If счёт = "" Then Return ""
        If счёт(0) >= ChrW(&H2500) AndAlso счёт(0) <= ChrW(&H259F) Then
            счёт = счёт.Substring(1)
            ' Cuts a trailing "│" and anything after it from the account token.
            If счёт.IndexOf("│"c) > -1 Then счёт = счёт.Split("│"c)(0)
            If счёт <> "" AndAlso счёт(0) >= ChrW(&H2500) AndAlso
               счёт(0) <= ChrW(&H259F) Then Return ""
        End If
        Return счёт.Trim()
    End Function

    Private Sub Сетка_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F2 Then
            e.Handled = True : Завершить() : Return
        End If
        If e.KeyCode = Keys.Escape Then
            e.Handled = True : Me.Close() : Return
        End If
    End Sub

    ''' <summary>
    ''' Collects filled rows into Результат and closes only if at least one row has a value, so the
    ''' FormClosed handler then raises ВводЗавершён.
    ''' </summary>
    Private Sub Завершить()
        If _сетка Is Nothing Then Return
        ' Commits the cell being edited; without this, the value the user is still typing would be
        ' missed.
        _сетка.EndEdit()
        Результат.Clear()
        For Each вхr As DataGridViewRow In _сетка.Rows
            Dim книСч As String = TryCast(вхr.Tag, String)
            If String.IsNullOrEmpty(книСч) Then Continue For
            Dim значения As New List(Of String)()
            Dim естьЗначение As Boolean = False
            For k = 0 To ЗаголовкиКолонок.Count - 1
                ' Editable column k sits after the fixed account column, so k = 0 reads cell 1.
                Dim v As String = Convert.ToString(вхr.Cells(_разделСтолбец + k).Value)
                v = (v & "").Trim()
                Dim тип As Integer = If(k >= ТипыКолонок.Count, 83, AscW(ТипыКолонок(k)))
                ' Numeric columns switch a decimal comma to a dot, so "12,5" becomes "12.5".
                If тип = 78 Then v = v.Replace(","c, "."c)
                If v <> "" Then естьЗначение = True
                значения.Add(v)
            Next
            ' A row is kept only if at least one column is non-blank. Blank cells stay as "" so
            ' each value list keeps one entry per column.
            If естьЗначение Then
                Результат.Add(New СтрокаРезультата With {.Счёт = книСч, .Значения = значения})
            End If
        Next
        ' With nothing filled, the form stays open and Подтверждено stays False.
        If Результат.Count = 0 Then
            ' Форму не закрываем: пользователь мог забыть заполнить значения.
            MessageBox.Show(
                "Не заполнено ни одной строки. Введите значения напротив нужных позиций или нажмите «Отмена».",
                "Многострочный выбор", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Подтверждено = True
        Close()
    End Sub

End Class

''' <summary>Одна заполненная строка: счёт и значения по колонкам.</summary>
Public Class СтрокаРезультата
    Public Счёт As String = ""
    ''' <summary>
    ''' Holds one trimmed string per editable column, in column order.
    ''' </summary>
    Public Значения As New List(Of String)()
End Class
