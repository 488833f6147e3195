''' <summary>
'''   Окно полей операции — единое для изменения, копирования (переноса), возврата удалённой
'''   и исправления отклонённой Сервером. Таблица «Поле | Значение | Было»: строки
'''   изменённых полей выделены жирным, в колонке «Было» — прежнее значение.
'''   Клавиши: Enter — изменить поле, Ctrl+Enter — записать, Ctrl+Shift+Enter — перенести,
'''   Esc — закрыть.
''' </summary>
Public Class ОкноПолейОперации : Inherits Form

    ''' <summary>
    ''' Builds the window for one of four modes, picked by the arguments: edit (копия False), copy,
    ''' rejected-fix (отклонено set) and restore (вернуть set). The date keeps the year of
    ''' ГлобДанные.НачальнаяДата. If the month and day do not form a real day in that year, New Date
    ''' throws and the start date itself is used. The constructor captures current values and their
    ''' snapshots, lays out the labels, buttons and list, then fills the list.
    ''' </summary>
    Public Sub New(журнал As ЖурОпераций, код As String, месяц As Int32, день As Int32,
                   сумма As String, тело As String, коммент As String,
                   Optional копия As Boolean = False, Optional позиция As String = "0",
                   Optional отклонено As String = Nothing, Optional вернуть As Action = Nothing)
        _вернуть = вернуть
        _копия = копия : _отклонено = отклонено
        Try
            _дата = New Date(ГлобДанные.НачальнаяДата.Year, месяц, день)
        Catch
            _дата = ГлобДанные.НачальнаяДата
        End Try
        _исхДата = _дата
        ' Any position not in ПозицииPD falls back to "0", so the Array.IndexOf lookups into
        ' НазванияПозиций below never get -1.
        _позиция = If(Array.IndexOf(ПозицииPD, позиция) >= 0, позиция, "0")
        _исхПозиция = _позиция
        _журнал = журнал
        _код = код
        _месяц = месяц
        _день = день
        ' Only this call can give _используетСумму a value; elsewhere it is only read. A Nothing
        ' result counts as not True for the Сумма row, but as not False in Директива, so the sum
        ' still goes into the directive.
        _поля = ПолеОперации.РазобратьТело(тело, _используетСумму)
        ' The trimmed values and their snapshots start equal, so ЕстьИзменения is False until the
        ' user edits something.
        _сумма = If(сумма, "").Trim() : _исхСумма = _сумма
        _коммент = If(коммент, "").Trim() : _исхКоммент = _коммент

        Text = ЗаголовокОкна(копия, код, отклонено, вернуть IsNot Nothing)
        KeyPreview = True : MinimizeBox = False
        ' The wider 880-pixel size is used only in plain copy mode, where the extra «Заменить
        ' исходную» button is visible. Every other mode uses 720.
        Size = New Size(If(копия AndAlso отклонено Is Nothing AndAlso вернуть Is Nothing, 880, 720), 420)
        Font = My.Settings.ШрифтЖурнала
        Dim шапка As New Label With {
            .Dock = DockStyle.Top, .AutoSize = False, .Height = 30,
            .Padding = New Padding(6, 6, 6, 0),
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold),
            .Text = ЗаголовокОкна(копия, код, отклонено, вернуть IsNot Nothing)}
        Dim подШапка As New Label With {
            .Dock = DockStyle.Top, .AutoSize = False, .Height = 22,
            .Padding = New Padding(6, 2, 6, 0),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = Оформление.ЦветАкцента,
            .Text = _дата.ToString("dd.MM.yyyy") & " · " & String.Join(" ",
                _поля.Where(Function(п) п.Вид = ПолеОперации.Виды.Категория).Select(Function(п) п.Значение))}
        Dim шапкаДоп As New Label With {
            .Dock = DockStyle.Top, .AutoSize = False, .Height = 24,
            .Padding = New Padding(6, 0, 6, 4),
            .Text = If(вернуть IsNot Nothing,
                      "Операция запишется заново — с НОВЫМ кодом (прежний Сервер не вернёт); первичный документ не восстанавливается.",
                   If(отклонено IsNot Nothing,
                      "Сервер отклонил: " & отклонено & " — исправьте поле и нажмите «Отправить снова».",
                   If(копия,
                      "«Записать копию» — новая операция того же вида, исходная остаётся. " &
                      "«Заменить исходную» — перенос: копия и удаление исходной.",
                      "Код остаётся. Другую дату — Ins (копия), другой вид — Enter в журнале (мастер).")))}
        ' Rejected mode shows the Server's message in red above the table.
        If отклонено IsNot Nothing Then шапкаДоп.ForeColor = Color.Firebrick

        ' With RightToLeft flow, the first control added sits at the right edge. The AddRange
        ' order below therefore puts Закрыть rightmost and «Изменить поле» leftmost.
        _кнопки.Dock = DockStyle.Bottom : _кнопки.FlowDirection = FlowDirection.RightToLeft
        _кнопки.AutoSize = True : _кнопки.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _кнопки.Padding = New Padding(6, 4, 6, 6) : _кнопки.WrapContents = False
        ' None of the buttons take tab focus, so keyboard focus stays on the list where the
        ' shortcuts are used.
        Dim btnClose As New Button With {.Text = "Закрыть (Esc)", .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .TabStop = False}
        Dim btnWrite As New Button With {.Text = If(вернуть IsNot Nothing, "Вернуть (Ctrl+Enter)",
                              If(отклонено IsNot Nothing, "Отправить снова (Ctrl+Enter)",
                                 If(копия, "Записать копию (Ctrl+Enter)", "Записать (Ctrl+Enter)"))),
                                         .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .TabStop = False}
        Dim btnEdit As New Button With {.Text = "Изменить поле (Enter)", .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .TabStop = False}
        ' This button is visible under the same condition that ProcessCmdKey checks before running
        ' Ctrl+Shift+Enter.
        Dim btnMove As New Button With {.Text = "Заменить исходную (Ctrl+Shift+Enter)", .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .TabStop = False,
            .Visible = (копия AndAlso отклонено Is Nothing AndAlso вернуть Is Nothing)}
        AddHandler btnMove.Click, Sub() Записать(True)
        AddHandler btnClose.Click, Sub() Закрыть()
        AddHandler btnWrite.Click, Sub() Записать()
        ' Focus returns to the list after editing, so Enter and the arrow keys keep working
        ' without a mouse click.
        AddHandler btnEdit.Click, Sub()
                                      ИзменитьВыбранное()
                                      _список.Focus()
                                  End Sub
        _кнопки.Controls.AddRange(New Control() {btnClose, btnMove, btnWrite, btnEdit})

        _список.Dock = DockStyle.Fill : _список.View = View.Details
        _список.FullRowSelect = True : _список.HideSelection = False
        _список.MultiSelect = False : _список.HeaderStyle = ColumnHeaderStyle.Nonclickable
        ' Column widths go through Масштаб.Пкс so they follow the display scaling applied by
        ' Масштаб.ПрименитьКОкну.
        _список.Columns.Add("Поле", Масштаб.Пкс(200)) : _список.Columns.Add("Значение", Масштаб.Пкс(260))
        _список.Columns.Add("Было", Масштаб.Пкс(220))
        AddHandler _список.DoubleClick, Sub() ИзменитьВыбранное()
        ' DockStyle.Top укладывает дочерние элементы ВВЕРХ в обратном порядке добавления:
        ' последний добавленный оказывается самым верхним.
        Controls.Add(_список) : Controls.Add(_кнопки)
        Controls.Add(шапкаДоп) : Controls.Add(подШапка) : Controls.Add(шапка)
        Масштаб.ПрименитьКОкну(Me)    ' после масштабирования высоту подшапки и доп. подписи
        ' подгоняем под их текст сами
        подШапка.Height = System.Windows.Forms.TextRenderer.MeasureText(
            подШапка.Text, подШапка.Font, New Size(ClientSize.Width - 12, 0),
            System.Windows.Forms.TextFormatFlags.WordBreak).Height + 4
        шапкаДоп.Height = System.Windows.Forms.TextRenderer.MeasureText(
            шапкаДоп.Text, шапкаДоп.Font, New Size(ClientSize.Width - 12, 0),
            System.Windows.Forms.TextFormatFlags.WordBreak).Height + 6
        ЗаполнитьСписок()
    End Sub

    ''' <summary>
    ''' May be Nothing when the window was opened from a rejected directive. ОбновитьЖурнал then
    ''' refreshes every open journal instead.
    ''' </summary>
    Private ReadOnly _журнал As ЖурОпераций
    Private ReadOnly _код As String, _месяц As Int32, _день As Int32
    ''' <summary>
    ''' The parsed fields of the operation body. Editing assigns Значение in place. Each field's
    ''' Исходное and Изменено hold the comparison against its original value.
    ''' </summary>
    Private ReadOnly _поля As List(Of ПолеОперации)
    Private ReadOnly _используетСумму As Boolean?
    Private _сумма As String
    Private ReadOnly _исхСумма As String
    Private _коммент As String
    Private ReadOnly _исхКоммент As String
    ''' <summary>
    ''' Each row's Tag is either one of the marker strings below or the ПолеОперации it shows.
    ''' ИзменитьВыбранное picks the editor from it.
    ''' </summary>
    Private ReadOnly _список As New ListView
    ''' <summary>
    ''' Created on the first changed row and shared by all bold rows. Dispose releases it.
    ''' </summary>
    Private _жирный As Font
    Private ReadOnly _кнопки As New FlowLayoutPanel

    ''' <summary>
    ''' Declared WithEvents so that ФормаВыбрала receives СчетИзменился from whichever selection
    ''' form was opened last.
    ''' </summary>
    Private WithEvents _формаВыбора As ВыборСчета
    ''' <summary>
    ''' The field waiting for a value from the open selection form. It is cleared once a value
    ''' arrives, so later events from that form are ignored.
    ''' </summary>
    Private _полеВыбора As ПолеОперации
    ''' <summary>
    ''' These marker strings identify the rows that are not operation fields: sum, comment, date and
    ''' position.
    ''' </summary>
    Private Const СтрокаСуммы As String = "#сумма"
    Private Const СтрокаКоммент As String = "#коммент"
    Private Const СтрокаДаты As String = "#дата"
    Private Const СтрокаМеста As String = "#место"
    Private ReadOnly _копия As Boolean
    Private _дата As Date
    Private ReadOnly _исхДата As Date
    Private _позиция As String
    Private ReadOnly _исхПозиция As String
    ''' <summary>
    ''' Set anew on each Записать call: True only for a move, i.e. a copy followed by deleting the
    ''' original.
    ''' </summary>
    Private _удалитьИсходную As Boolean
    Private ReadOnly _отклонено As String
    ''' <summary>
    ''' Callback from the caller of a restore. It runs after the copy is written, and also when the
    ''' Server gives no answer, because the write may have gone through.
    ''' </summary>
    Private ReadOnly _вернуть As Action

    ''' <summary>
    ''' Parallel arrays matched by index: PD code "0" is «В общем порядке», "-1» is «В начале дня»,
    ''' "1" is «В конце дня».
    ''' </summary>
    Private Shared ReadOnly ПозицииPD() As String = {"0", "-1", "1"}
    Private Shared ReadOnly НазванияПозиций() As String = {"В общем порядке", "В начале дня", "В конце дня"}

    ''' <summary>
    ''' Rebuilds every row from the current values and keeps the selected row index. It is called
    ''' after each edit, so bold marks and the «Было» column stay in step with the data.
    ''' </summary>
    Private Sub ЗаполнитьСписок()
        ' With no selection, it starts from row 0.
        Dim выбр As Int32 = If(_список.SelectedIndices.Count > 0, _список.SelectedIndices(0), 0)
        _список.BeginUpdate() : _список.Items.Clear()
        ' Date and position rows appear only in copy mode. Edit mode keeps the code, and with it
        ' the date.
        If _копия Then
            ДобавитьСтроку("Дата", _дата.ToString("dd.MM.yyyy"), _исхДата.ToString("dd.MM.yyyy"), СтрокаДаты)
            ДобавитьСтроку("Место в дне", НазванияПозиций(Array.IndexOf(ПозицииPD, _позиция)),
                НазванияПозиций(Array.IndexOf(ПозицииPD, _исхПозиция)), СтрокаМеста)
        End If
        ' The Сумма row appears only when _используетСумму is exactly True.
        If _используетСумму = True Then ДобавитьСтроку("Сумма", _сумма, _исхСумма, СтрокаСуммы)
        ' Only fields of kind Поле or Субсчёт get rows. Category fields appear only in the
        ' sub-header text.
        For Each п As ПолеОперации In _поля
            If п.Вид = ПолеОперации.Виды.Поле Then
                ДобавитьСтроку(п.Метка.TrimEnd(":"c), п.Значение, п.Исходное, п)
            ElseIf п.Вид = ПолеОперации.Виды.Субсчёт Then
                ДобавитьСтроку("Субсчёт", п.Значение, п.Исходное, п)
            End If
        Next
        ДобавитьСтроку("Комментарий", _коммент, _исхКоммент, СтрокаКоммент)
        _список.EndUpdate()
        ' The old index is clamped to the new row count. If row 7 was selected and only 5 rows
        ' remain, row 4 is selected.
        If _список.Items.Count > 0 Then
            Dim i As Int32 = Math.Min(выбр, _список.Items.Count - 1)
            _список.Items(i).Selected = True : _список.Items(i).Focused = True
        End If
    End Sub

    ''' <summary>
    ''' Adds one row. It is marked as changed when value and old value differ by ordinal comparison,
    ''' so a case-only change counts too.
    ''' </summary>
    Private Sub ДобавитьСтроку(имя As String, значение As String, было As String, метка As Object)
        Dim изм As Boolean = Not String.Equals(значение, было, StringComparison.Ordinal)
        Dim стр As New ListViewItem((If(изм, "● ", "")) & имя)
        стр.SubItems.Add(значение)
        стр.SubItems.Add(If(изм, было, ""))    ' "Было" — только у изменённых
        стр.Tag = метка
        ' The bold font is derived from the list font, which comes from My.Settings.ШрифтЖурнала.
        If изм AndAlso _жирный Is Nothing Then _жирный = New Font(_список.Font, FontStyle.Bold)
        If изм Then стр.Font = _жирный    ' изменённые — жирным
        _список.Items.Add(стр)
    End Sub

    ''' <summary>
    ''' Изменена ли операция относительно исходной: сравнение со снимками при входе.
    ''' </summary>
    Private ReadOnly Property ЕстьИзменения As Boolean
        Get
            ' Used by Закрыть for the unsaved-changes prompt and by Записать to skip sending an
            ' unchanged edit.
            Return _сумма <> _исхСумма OrElse _коммент <> _исхКоммент OrElse
                _поля.Any(Function(п) п.Изменено) OrElse _дата <> _исхДата OrElse _позиция <> _исхПозиция
        End Get
    End Property

    ''' <summary>
    ''' Keys are caught at form level before the list handles them, so Enter edits the row instead
    ''' of being passed to the list.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Enter : ИзменитьВыбранное() : Return True
            ' Ctrl+Shift+Enter is always swallowed, but it moves the operation only in plain copy
            ' mode.
            Case Keys.Control Or Keys.Shift Or Keys.Enter
                If _копия AndAlso _отклонено Is Nothing AndAlso _вернуть Is Nothing Then Записать(True)
                Return True
            Case Keys.Control Or Keys.Enter : Записать() : Return True
            Case Keys.Escape : Закрыть() : Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' The prompt appears only when something changed. No is the default button, so a stray Enter
    ''' keeps the window open.
    ''' </summary>
    Private Sub Закрыть()
        If ЕстьИзменения AndAlso MessageBox.Show("Изменения не записаны. Закрыть окно без записи?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Close()
    End Sub

    ''' <summary>
    ''' Opens the editor that matches the selected row's Tag, then refreshes the list when a value
    ''' was accepted.
    ''' </summary>
    Private Sub ИзменитьВыбранное()
        If _список.SelectedItems.Count = 0 Then Return
        Dim метка As Object = _список.SelectedItems(0).Tag
        If TypeOf метка Is String Then
            If CStr(метка) = СтрокаСуммы Then
                ' Sum input is numeric with up to 21 characters. It has no field context, so
                ' ПроверитьЧисло gets an empty context.
                Dim зн = СпроситьЗначение("Сумма", "N"c, Nothing, _сумма, 21, Nothing)
                If зн IsNot Nothing Then _сумма = зн
            ElseIf CStr(метка) = СтрокаДаты Then
                СпроситьДату()
            ElseIf CStr(метка) = СтрокаМеста Then
                ' Position is chosen from the three names. The answer is mapped back by index into
                ' ПозицииPD.
                Using окно As New ОкноВопроса
                    окно.Настроить(Text & ": место в дне", "Место в дне", "C"c,
                        НазванияПозиций.ToList(), Nothing, НазванияПозиций(Array.IndexOf(ПозицииPD, _позиция)), "", 0)
                    If окно.ShowDialog(Me) = DialogResult.OK Then
                        ' A name that is not found gives -1 and leaves the position unchanged.
                        Dim код As Int32 = Array.IndexOf(НазванияПозиций, окно.Значение.Trim())
                        If код >= 0 Then _позиция = ПозицииPD(код)
                    End If
                End Using
            Else
                ' The comment length is 36 minus the login length, never below 1. A 6-character
                ' login allows 30 characters.
                Dim зн = СпроситьЗначение("Комментарий", "S"c, Nothing, _коммент,
                    Math.Max(1, 36 - If(ГлобДанные.Логин, "").Length), Nothing)
                If зн IsNot Nothing Then _коммент = зн
            End If
            ЗаполнитьСписок() : Return
        End If
        ' Any Tag that is not a marker string is an operation field.
        Dim п As ПолеОперации = CType(метка, ПолеОперации)
        ' Subaccounts and type R fields get no text entry; they are chosen only through the
        ' selection form.
        If п.Вид = ПолеОперации.Виды.Субсчёт OrElse п.Тип = "R"c Then
            ОткрытьФормуВыбора(п) : Return
        End If
        ' Without a context from the type tree there is no input rule, so the user is sent to the
        ' wizard instead.
        If п.Контекст Is Nothing Then
            MessageBox.Show("Вопрос «" & п.Метка & "» не найден в дереве видов — правило ввода неизвестно. " &
                "Измените операцию через мастер (Enter в журнале).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Type C offers the variants of its context. Other types get a free-text box limited to 12
        ' characters.
        Dim варианты As List(Of String) = If(п.Тип = "C"c, ДеревоВидов.ВариантыC(п.Контекст), Nothing)
        Dim нв = СпроситьЗначение(п.Метка, п.Тип, варианты, п.Значение, 12, п)
        If нв IsNot Nothing Then п.Значение = нв : ЗаполнитьСписок()
    End Sub

    ''' <summary>
    '''   Смена даты изнутри окна полей: дата остаётся в том же году, что и исходная.
    ''' </summary>
    Private Sub СпроситьДату()
        ' Repeats until a parsable day is entered or the dialog is cancelled. Each retry shows the
        ' last text typed.
        Dim текст As String = _дата.ToString("dd.MM.yyyy")
        Do
            Dim окно As New ОкноВопроса
            окно.Настроить(Text & ": дата", "Дата", "S"c, Nothing, Nothing, текст, "", 0)
            If окно.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            текст = окно.Значение.Trim()
            Dim д As Date
            ' Accepts full, two-digit-year or year-less forms.
            If Date.TryParseExact(текст, {"dd.MM.yyyy", "d.M.yyyy", "dd.MM.yy", "d.M.yy", "dd.MM", "d.M"},
                Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, д) Then
                Try
                    ' Any parsed year is discarded; the day is placed in the original operation's
                    ' year. A day that does not exist in that year makes New Date throw, and the
                    ' loop asks again.
                    _дата = New Date(_исхДата.Year, д.Month, д.Day)
                    Exit Do
                Catch
                End Try
            End If
            MessageBox.Show("Не понимаю дату «" & текст & "». Введите в виде ДД.ММ.ГГГГ.",
                "Проверьте значение", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Loop
    End Sub

    ''' <summary>
    '''   Ручной ввод значения поля — как на вопросах мастера; числа (N) проверяются
    '''   по контексту операции, при ошибке ввод повторяется.
    ''' </summary>
    Private Function СпроситьЗначение(метка As String, тип As Char, варианты As List(Of String),
                                     значение As String, длина As Int32, поле As ПолеОперации) As String
        ' Asks until an acceptable value is given. Cancel returns Nothing, and callers treat that
        ' as no change.
        Do
            Using окно As New ОкноВопроса
                окно.Настроить(Text & ": " & метка, метка, тип,
                    варианты, Nothing, значение, "", длина)
                If окно.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
                ' For type X the dialog can ask for the selection form instead. Nothing is
                ' returned, and the value arrives later through ФормаВыбрала.
                If тип = "X"c AndAlso окно.ВыполнитьФорму AndAlso поле IsNot Nothing Then
                    ОткрытьФормуВыбора(поле) : Return Nothing    ' X: выбор формой вместо ручного ввода
                End If
                Dim зн = ДеревоВидов.ЧистоеЗначение(окно.Значение)
                ' For type C only the first word of the chosen variant is kept.
                If тип = "C"c AndAlso зн <> "" Then зн = ДеревоВидов.ПервоеСлово(зн)
                ' A decimal comma becomes a dot, so "12,5" is checked and stored as "12.5".
                If тип = "N"c Then зн = зн.Replace(",", ".")
                ' Only non-empty numbers are checked; other types and empty input return at once.
                If тип <> "N"c OrElse зн = "" Then Return зн
                ' ПроверитьЧисло returns "" when the number is acceptable, otherwise a message.
                ' The field's context is used when there is a field.
                Dim ок As String = If(поле IsNot Nothing, ДеревоВидов.ПроверитьЧисло(зн, поле.Контекст, метка), ДеревоВидов.ПроверитьЧисло(зн, "", метка))
                If ок = "" Then Return зн
                ' After an error the dialog reopens prefilled with the cleaned text the user
                ' entered.
                MessageBox.Show(ок, "Проверьте значение", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                значение = зн
            End Using
        Loop
    End Function

    ''' <summary>
    ''' Opens the selection form as a non-modal MDI child of the main window. This method returns at
    ''' once; the result comes back through the СчетИзменился event.
    ''' </summary>
    Private Sub ОткрытьФормуВыбора(п As ПолеОперации)
        If String.IsNullOrEmpty(п.ЗапросВыбора) Then
            MessageBox.Show("Для этого поля в дереве видов нет формы выбора. " &
                "Измените операцию через мастер (Enter в журнале).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The target field is remembered here, because the event carries only the chosen value.
        _полеВыбора = п
        _формаВыбора = New ВыборСчета With {.ЗапросДляОтчФормы = п.ЗапросВыбора, .MdiParent = My.Forms.Main,
            .КонтекстОперации = КонтекстДо(п), .СчётПоУмолчанию = п.Значение}
        _формаВыбора.Text = (If(п.Вид = ПолеОперации.Виды.Субсчёт, "Выбор субсчёта", "Выбор: " & п.Метка)) &
            " — операция " & _код
        _формаВыбора.Show()
        ' Activate is wrapped in Try, so a failure here does not stop the edit.
        Try : _формаВыбора.Activate() : Catch : End Try
    End Sub

    ''' <summary>
    '''   Буфер операции ДО заполняемого поля — для форм выбора, чьи запросы зависят от
    '''   соседних полей: шапка MODOKEY с датой, затем заполненные поля — имя и значение
    '''   по 10 знаков.
    ''' </summary>
    Private Function КонтекстДо(текущее As ПолеОперации) As String
        ' Each entry is a name and a value, each cut or padded to 10 characters, so every entry is
        ' 20 characters. A 14-character value keeps only its first 10. Метка is used as is, unlike
        ' the list row, which trims the colon.
        Dim полеТД As Func(Of String, String, String) =
            Function(имя, значение) имя.PadRight(10) & (If(значение.Length > 10, значение.Substring(0, 10), значение)).PadRight(10)
        ' The header value is two-digit month, two-digit day and six dashes, exactly 10
        ' characters.
        Dim б As New System.Text.StringBuilder(полеТД("MODOKEY", _дата.Month.ToString("00") & _дата.Day.ToString("00") & "------"))
        For Each п As ПолеОперации In _поля
            ' Only fields before the current one count, and only filled fields of kind Поле.
            If п Is текущее Then Exit For
            If п.Вид = ПолеОперации.Виды.Поле AndAlso п.Значение <> "" Then б.Append(полеТД(п.Метка, ДеревоВидов.ЧистоеЗначение(п.Значение)))
        Next
        Return б.ToString()
    End Function

    ''' <summary>
    '''   Результат формы выбора — в поле.
    ''' </summary>
    Private Sub ФормаВыбрала(значение As String) Handles _формаВыбора.СчетИзменился
        ' Ignores events when no field is waiting or when this window is already disposed.
        If _полеВыбора Is Nothing OrElse IsDisposed Then Return
        Dim з As String = If(значение, "").Trim()
        ' For subaccounts only the first word of the chosen text is stored.
        If _полеВыбора.Вид = ПолеОперации.Виды.Субсчёт Then з = ДеревоВидов.ПервоеСлово(з)
        _полеВыбора.Значение = з
        _полеВыбора = Nothing
        ' Отложенно, через очередь сообщений.
        Dim ф As Form = Me
        ф.BeginInvoke(New MethodInvoker(Sub()
                                            ' The window may be closed before the queued call
                                            ' runs, so this is checked again.
                                            If Not ф.IsDisposed Then
                                                ЗаполнитьСписок()
                                                ф.Activate()
                                                _список.Focus()
                                            End If
                                        End Sub))
    End Sub

    ''' <summary>
    '''   Удаляет исходную операцию после успешной записи копии (перенос).
    ''' </summary>
    Private Sub УдалитьИсходную(новыйКод As String)
        ' Sends the delete directive for the original code. The second line of the reply is the
        ' Server's result.
        Dim ответ = МодульФункций.Запрос_Ответ("d " & _код, True, "", "", "", Nothing)
        Dim обр As String = If(ответ IsNot Nothing AndAlso ответ.Count > 1, ответ(1).Trim(), "")
        ' No sent request, or fewer than two reply lines, means the outcome is unknown. The user
        ' is told to check the journal.
        If МодульФункций.ЗапросНеОтправлен(ответ) OrElse ответ Is Nothing OrElse ответ.Count < 2 Then
            MessageBox.Show("Копия записана (код " & новыйКод & "), но ответа на удаление исходной " & _код &
                " нет — неизвестно, удалена ли она. Обновите журнал (Пробел): если исходная на месте, удалите её Del.",
                "Перенос операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf обр.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show("Копия записана (код " & новыйКод & "), но Сервер отказал в удалении исходной " & _код & ":" & vbCrLf &
                МодульФункций.ТекстОшибкиСервера(обр) & vbCrLf & vbCrLf &
                "В журнале теперь обе операции.", "Перенос операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Only on success is the journal's TXA cache entry for the old code dropped. The
            ' journal is refreshed to the new code in every case.
            If _журнал IsNot Nothing AndAlso Not _журнал.IsDisposed Then _журнал.УдалитьКэшTXA(_код)
            Уведомления.Показать("Операция перенесена на " & _дата.ToString("dd.MM") & ": " & _код & " → " & новыйКод,
                "Перенос операции", Уведомления.ВидУведомления.Успех, 4000)
        End If
        ОбновитьЖурнал(новыйКод)
    End Sub

    ''' <summary>
    '''   Окно исправления отклонённой операции — по директиве, которой она отправлялась;
    '''   Nothing, если директиву не разобрать.
    ''' </summary>
    Public Shared Function ИзОтклонённой(директива As String, ошибка As String, датаОперации As Date) As ОкноПолейОперации
        ' The directive must be a single line starting with "O ", with a "·" ending the header.
        ' Anything else returns Nothing.
        If String.IsNullOrEmpty(директива) OrElse директива.Contains(vbLf) Then Return Nothing
        Dim с As Char = "·"c, д As Int32 = директива.IndexOf(с)
        If д < 0 OrElse Not директива.StartsWith("O ", StringComparison.Ordinal) Then Return Nothing
        Dim кл As String = "", пп As String = "0", сум As String = "", док As Int32 = 0, мс As Int32 = 0
        ' Header tokens are split on spaces. KEY, PD, DC and MC are read by prefix, and any other
        ' token is taken as the sum, the last one winning.
        For Each ч As String In директива.Substring(2, д - 2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If ч.StartsWith("KEY=") Then
                кл = ч.Substring(4)
            ElseIf ч.StartsWith("PD=") Then
                пп = ч.Substring(3)
            ElseIf ч.StartsWith("DC=") Then
                ' A non-numeric DC or MC leaves 0, which the check below rejects unless a KEY is
                ' present.
                Int32.TryParse(ч.Substring(3), док)
            ElseIf ч.StartsWith("MC=") Then
                Int32.TryParse(ч.Substring(3), мс)
            Else
                сум = ч
            End If
        Next
        ' A directive needs either a key or both day and month. With a key, the day and month come
        ' from the operation date passed in.
        If кл = "" AndAlso (док = 0 OrElse мс = 0) Then Return Nothing
        If кл <> "" Then мс = датаОперации.Month : док = датаОперации.Day
        ' Тело и комментарий разделены тремя «·»
        Dim тело As String = директива.Substring(д + 1), док2 As String = тело, комм2 As String = ""
        ' The body ends at the first run of three "·". The comment after it loses its trailing
        ' "·". Without such a run the whole tail is body and the comment is empty.
        Dim з3 As Int32 = тело.IndexOf(New String(с, 3))
        If з3 >= 0 Then
            док2 = тело.Substring(0, з3)
            комм2 = тело.Substring(з3 + 3).TrimEnd(с)
        End If
        ' A key means an edit of that code; no key means a new write (copy mode). No journal and
        ' no restore callback are passed.
        Return New ОкноПолейОперации(Nothing, кл, мс, док, сум, док2, комм2, кл = "", пп, ошибка)
    End Function

    ' Журнал не обязателен (окно исправления отклонённой создаётся без него);
    ' за отсутствием журнала обновляются открытые журналы в MDI-окне.
    Private Sub ОбновитьЖурнал(Optional код As String = "")
        ' Refreshes either the owning journal or, when there is none, every open journal among the
        ' main window's MDI children. -1 is passed through unchanged.
        If _журнал IsNot Nothing Then
            If Not _журнал.IsDisposed Then _журнал.ОбновитьПослеСвоегоИзменения(код, -1)
        Else
            For Each ф As Form In My.Forms.Main.MdiChildren
                If (TryCast(ф, ЖурОпераций)) Is Nothing OrElse ф.IsDisposed Then Continue For
                CType(ф, ЖурОпераций).ОбновитьПослеСвоегоИзменения(код, -1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mode letter for the window icon. Restore takes precedence over rejected, then copy, then
    ''' edit. ЗаголовокОкна uses the same order.
    ''' </summary>
    Private Shared Function БукваРежима(копия As Boolean, отклонено As String, вернуть As Boolean) As Char    ' И/К/!/В
        If вернуть Then Return "В"c
        If отклонено IsNot Nothing Then Return "!"c
        Return If(копия, "К"c, "И"c)
    End Function

    ''' <summary>
    ''' The shared bold font belongs to this form, so it is released here with the form.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing AndAlso _жирный IsNot Nothing Then _жирный.Dispose() : _жирный = Nothing
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Icon = ЗначкиОкон.ЗначокПолейОперации(БукваРежима(_копия, _отклонено, _вернуть IsNot Nothing))
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' The rejected title adds the code only when there is one; a copy-mode rejection has an empty
    ''' key.
    ''' </summary>
    Private Shared Function ЗаголовокОкна(копия As Boolean, код As String, отклонено As String, вернуть As Boolean) As String
        If вернуть Then Return "Вернуть удалённую операцию " & код
        If отклонено IsNot Nothing Then Return "Исправить отклонённую операцию" & If(код <> "", " " & код, "")
        Return If(копия, "Копировать или перенести операцию ", "Изменить операцию ") & код
    End Function

    ' Директива O: у копии — место в дне и дата (PD/DC/MC), иначе ключ прежней операции;
    ' затем сумма, тело и комментарий.
    Private Function Директива() As String
        ' The sum is left out only when the body is known not to use it. Nothing still sends
        ' _сумма. A copy on day 9 of month 4 with position "-1" and sum 150 starts "O PD=-1 DC=9
        ' MC=4 150 ·".
        Dim суммаВДир As String = If(_используетСумму = False, "", _сумма)
        Dim ст As String = If(_копия,
            "O PD=" & _позиция & " DC=" & _дата.Day.ToString() & " MC=" & _дата.Month.ToString() & " ",
            "O KEY=" & _код & " ") & суммаВДир & " ·" & ПолеОперации.СобратьТело(_поля)
        ' An empty comment adds nothing. Otherwise it is wrapped as "··" comment "·", which
        ' ИзОтклонённой splits back off.
        If _коммент <> "" Then ст &= "··" & _коммент & "·"
        Return ст
    End Function

    ''' <summary>
    '''   Перенос — двумя операциями: новая операция с НОВЫМ кодом, а после её записи —
    '''   удаление исходной (d). Первичный документ исходной операции не переносится.
    ''' </summary>
    Private Sub Записать(Optional перенос As Boolean = False)
        ' Only copy mode can move, so a Ctrl+Shift+Enter outside it writes nothing.
        _удалитьИсходную = _копия AndAlso перенос
        ' An unchanged edit just closes without contacting the Server. Copy, restore and rejected
        ' modes always send.
        If Not _копия AndAlso Not ЕстьИзменения AndAlso _отклонено Is Nothing Then Close() : Return
        ' A move needs explicit confirmation, with No as the default button.
        If _копия AndAlso _удалитьИсходную AndAlso
                MessageBox.Show("Перенос операции " & _код & " на " & _дата.ToString("dd.MM.yyyy") & ":" & vbCrLf & vbCrLf &
                    "1. Записывается копия — у неё будет НОВЫЙ код (Сервер не меняет дату у операции с прежним кодом)." & vbCrLf &
                    "2. Только если копия записана, удаляется исходная " & _код & "." & vbCrLf & vbCrLf &
                    "Первичный документ исходной операции, если он был, не переносится." & vbCrLf & vbCrLf & "Перенести?",
                    "Перенос операции", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Every copy-mode write except a move first passes ЖурОпераций.МожноЗаписатьНовую, which
        ' can stop it.
        If _копия AndAlso Not _удалитьИсходную AndAlso Not ЖурОпераций.МожноЗаписатьНовую(Me, Директива()) Then Return
        Dim ответ = МодульФункций.Запрос_Ответ(Директива(), True, "", "", "", Nothing)
        ' When the request was not sent, the window stays open with its values.
        If МодульФункций.ЗапросНеОтправлен(ответ) Then Return
        Dim обр As String = If(ответ IsNot Nothing AndAlso ответ.Count > 1, ответ(1).Trim(), "")
        ' An empty or missing second reply line is treated as no answer.
        If ответ Is Nothing OrElse ответ.Count < 2 OrElse обр = "" Then
            If _копия Then    ' запись могла пройти: окно закрываем, чтобы не записать копию дважды
                MessageBox.Show("Ответа Сервера нет — неизвестно, записана ли " & If(_отклонено IsNot Nothing, "операция", "копия") &
                    ". Окно закрыто, чтобы не записать её дважды: обновите журнал (Пробел) и проверьте, появилась ли операция." &
                    If(_удалитьИсходную, " Исходная " & _код & " НЕ удалена.", ""),
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' The restore callback runs even here, since the operation may already be written.
                If _вернуть IsNot Nothing Then _вернуть.Invoke()
                ОбновитьЖурнал() : Close() : Return
            End If
            ' An edit rewrites the same key, so the window stays open and the user may simply send
            ' again.
            MessageBox.Show("Ответа Сервера нет — неизвестно, успел ли он перебить операцию. " &
                "Обновите журнал (Пробел) и посмотрите операцию " & _код & "; повторная запись безвредна.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' On a Server error the window stays open so the value can be corrected and sent again.
        If обр.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show(МодульФункций.ТекстОшибкиСервера(обр),
                If(_отклонено IsNot Nothing, "Сервер снова отклонил операцию", If(_копия, "Сервер отклонил копию", "Сервер отклонил изменение")),
                MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' In copy mode the reply line is the new operation's code. It goes into the notices and
        ' the journal refresh.
        If _копия AndAlso _удалитьИсходную Then
            УдалитьИсходную(обр)
        ElseIf _копия Then
            If _вернуть IsNot Nothing Then
                _вернуть.Invoke()
                Уведомления.Показать("Операция " & _код & " возвращена. Новый код: " & обр,
                    "Вернуть удалённую", Уведомления.ВидУведомления.Успех, 4000)
            ElseIf _отклонено IsNot Nothing Then
                Уведомления.Показать("Код: " & обр, "Операция записана", Уведомления.ВидУведомления.Успех, 4000)
            Else
                Уведомления.Показать("Копия операции " & _код & " записана. Код: " & обр,
                    "Копия операции", Уведомления.ВидУведомления.Успех, 4000)
            End If
            ОбновитьЖурнал(обр)
        Else
            Уведомления.Показать("Операция " & _код & " изменена.", "Поля операции", Уведомления.ВидУведомления.Успех, 4000)
            ОбновитьЖурнал(_код)
        End If
        ' Every successful path ends by closing the window.
        Close()
    End Sub
End Class
