' Fetches the operations journal from the server with Запрос_Ответ on a BackgroundWorker, parses
' the response lines into a DataTable and shows it in a DataGridView that is built at run time.
' Load starts the worker. RunWorkerCompleted then calls ТаблицаЖурнала, which turns each record
' into a row through ДобавитьОперациюВТаблицу, optionally folds «{ … }» groups with
' СвернутьГруппы, and hands over to ЖурналОпераций to bind the grid, size the columns, restore the
' cursor and re-apply any filter. The fields _позКод/_позИндекс carry the cursor position across
' refreshes. _своёИзменение lets one refresh caused by this form's own delete skip the «possibly
' outdated» mark. The search panel works in two modes: «Выборка» filters the table's DefaultView
' with a LIKE RowFilter, and «Поиск» moves the cursor from match to match. Delete, edit, document
' and posting commands all work on the current row's operation code.
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' MDI child form that lists the operations returned for ЗапросДляЖурОпер over the global period
''' ГлобДанные.НачальнаяДата … КонечнаяДата.
''' </summary>
Public Class ЖурОпераций
#Region "Переменные"
    ''' <summary>
    ''' Query text sent to the server. It must be set before the form loads, because Load starts the
    ''' worker that sends it and also shows it in the title.
    ''' </summary>
    Public ЗапросДляЖурОпер As String
    Private Const РазмерШрифта As Integer = 8
    ''' <summary>
    ''' First response line split on ';'. Element 0 is the query as the server echoed it and element
    ''' 1 is the response file name, which is deleted from КатОбмена when the form closes.
    ''' </summary>
    Private _парамИсхЗапроса() As String
    ''' <summary>
    ''' Echoed query kept for the «no operations returned» warning.
    ''' </summary>
    Private _начСтрокаЗапроса As String
    Private _массивСтрокОтвета As New List(Of String)
    ''' <summary>
    ''' Created once in Load. Обновить reuses it and does nothing while a run is still in progress.
    ''' </summary>
    Private WithEvents _reqBackgrWorker As BackgroundWorker
    Private WithEvents _журналОперацийListView As ListView
    ''' <summary>
    ''' Created lazily by СоздатьСеткуЖурнала. It is removed, disposed and reset to Nothing when a
    ''' refresh returns no operations, so every use checks it for Nothing first.
    ''' </summary>
    Private WithEvents _журналОперацийDataGridView As DataGridView
    ''' <summary>
    ''' Rebuilt from scratch on every refresh. The grid binds to it, and search filters its
    ''' DefaultView.
    ''' </summary>
    Private WithEvents _журналОперацийDataTable As DataTable
    ''' <summary>
    ''' True combines the two search strings with AND, False with OR. The value is persisted under
    ''' «Связка поиска».
    ''' </summary>
    Private _связкаПоискаИ As Boolean = True
    ''' <summary>
    ''' Row index where the next downward search starts. It is one past the last hit and is reset to
    ''' 0 whenever the search criteria change.
    ''' </summary>
    Private _номерНайденнойСтроки As Integer = 0
    ''' <summary>
    ''' Labels added to the search panel by helper calls in Load. ОбновитьПодсказкуКлавиш rewrites
    ''' them when the mode changes.
    ''' </summary>
    Private _подсказкаКлавиш As Label
    Private _надписьПоиска As Label

    ''' <summary>
    ''' True when the computed column «СтрогаПоиска» was added successfully. It decides whether a
    ''' filter is one LIKE on that column or an OR across several columns.
    ''' </summary>
    Private _естьКолонкаСклейки As Boolean = False
    ''' <summary>
    ''' Raised while Load sets up the controls from saved settings, so that the CheckedChanged and
    ''' TextChanged handlers neither write settings back nor run a search.
    ''' </summary>
    Private _настройкаПоиска As Boolean = True
    ''' <summary>
    ''' Set just before a refresh started by this form's own change. The next UPTI1 notification
    ''' consumes it, so that change is not reported as outdated data.
    ''' </summary>
    Private _своёИзменение As Boolean = False
    ''' <summary>
    ''' Pending cursor position for the next ВосстановитьПозицию. The code is tried first, then the
    ''' index (-1 means none). Both are cleared once the position is restored.
    ''' </summary>
    Private _позКод As String = ""
    Private _позИндекс As Integer = -1
    ''' <summary>
    ''' Wraps ToolStripStatusLabel1. Once it exists, ПоказатьСтрокуЗапроса writes the query text
    ''' through it.
    ''' </summary>
    Private _строкаЗапросаСостояние As КопируемаяСтрокаСостояния = Nothing
    ''' <summary>
    ''' Column widths the user dragged, keyed by column name. They survive refreshes and take
    ''' priority over the widths computed from content.
    ''' </summary>
    Private ReadOnly _шириныКолонок As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Raised while code sets widths, so ШиринаКолонкиИзменена does not record them as user
    ''' choices.
    ''' </summary>
    Private _ширинаОтПрограммы As Boolean = False
    ''' <summary>
    ''' How many of the longest texts per column ШириныПоСодержимому keeps for pixel measurement.
    ''' </summary>
    Private Const КандидатовШирины As Integer = 8
    ''' <summary>
    ''' Pixels added to every computed column width.
    ''' </summary>
    Private Const ЗапасШирины As Integer = 14
    ''' <summary>
    ''' Set by an UPTI1 notification and cleared when a fresh response has been loaded. Exposed
    ''' read-only through ДанныеУстарели.
    ''' </summary>
    Private _данныеУстарели As Boolean = False
    ''' <summary>
    ''' Codes of all rows of each folded group, keyed by the summary row's КодОпер.
    ''' </summary>
    Private ReadOnly _кодыСвёрнутых As New Dictionary(Of String, List(Of String))

#End Region

#Region "Загрузка и запросы"

    ''' <summary>
    ''' Sizes the window, restores search settings and history, then shows the form and starts the
    ''' background query.
    ''' </summary>
    Private Sub ЖурОпер_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = ЗначкиОкон.ЗначокЖурнала
        _строкаЗапросаСостояние = New КопируемаяСтрокаСостояния(ToolStripStatusLabel1)

        ' Full-screen mode maximizes. Otherwise the default child size is used when other normal
        ' child windows exist, or when the МаксДочОкно setting is 0. In every remaining case the
        ' form is maximized.
        If Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized
        Else
            If Main.ЕстьНормальныеДочерние(Me) Then
                Me.Size = Main.РазмерДочернегоПоУмолчанию()
            Else
                If My.Settings.МаксДочОкно = 0 Then
                    Me.Size = Main.РазмерДочернегоПоУмолчанию()
                Else
                    Me.WindowState = FormWindowState.Maximized
                End If
            End If
        End If
        ' The journal font comes from settings, but the search panel gets a fixed 9 pt Segoe UI
        ' with charset 204 so that its layout stays stable.
        Me.Font = My.Settings.ШрифтЖурнала
        ПанельПоиска.Font = New Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point, 204)
        ПодогнатьПанельПоиска(ПанельПоиска)
        ' Both labels are created after ПодогнатьПанельПоиска has sized the panel.
        _надписьПоиска = ДобавитьНадписьПоиска(ПанельПоиска)
        _подсказкаКлавиш = ДобавитьПодсказкуПоиска(ПанельПоиска)

        ' Guard on: the assignments below fire CheckedChanged, and those handlers must not save
        ' the settings back or run a search.
        _настройкаПоиска = True
        ' Any stored value other than "0" selects search mode. "0" selects filter mode.
        If Settings.ReadSetting("Режим Поиска") <> "0" Then
            ПоискCheckBox.Text = "Поиск"
            ПоискCheckBox.CheckState = CheckState.Checked
        Else
            ПоискCheckBox.Text = "Выборка"
            ПоискCheckBox.CheckState = CheckState.Unchecked
        End If
        РегистрCheckBox.Checked = (Settings.ReadSetting("Учитывать регистр") = "1")
        ' Only the exact value "ИЛИ" selects OR. Anything else means AND.
        _связкаПоискаИ = (Settings.ReadSetting("Связка поиска") <> "ИЛИ")
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        _настройкаПоиска = False
        ОбновитьПодсказкуКлавиш()

        ' Both combo boxes share the application-wide search history.
        For i As Integer = 0 To ГлобДанные.СтрокиПоискаЖурнала.Count - 1
            ПоискComboBox.Items.Add(ГлобДанные.СтрокиПоискаЖурнала(i))
            ПоискComboBox2.Items.Add(ГлобДанные.СтрокиПоискаЖурнала(i))
        Next

        ПоискButton.BackColor =
            If(ЕстьСтрокаПоиска(), Color.Gold, Color.LightGray)

        ' Provisional title built from the requested query. RunWorkerCompleted replaces it with
        ' the query the server echoed.
        Me.Text = "Журнал операций:" & ЗапросДляЖурОпер & ";   с " & ГлобДанные.НачальнаяДата & " по " & ГлобДанные.КонечнаяДата
        ПоказатьСтрокуЗапроса("Запрос:" & ЗапросДляЖурОпер)
        ToolStripStatusLabel2.Text = "Обновляется ..."
        ToolStripStatusLabel2.BackColor = Color.Gold
        ' The form is shown before the worker starts, so the user sees the «Обновляется …» status
        ' while the query runs.
        Me.Show()

        ' Period changes only mark the status. The handler is removed again in FormClosed.
        AddHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело

        ' The worker has no progress or cancel support. DoWork fills _массивСтрокОтвета, and
        ' RunWorkerCompleted builds the table on the UI thread.
        _reqBackgrWorker = New BackgroundWorker()
        _reqBackgrWorker.RunWorkerAsync()

        ' Registered after the worker starts. Removed in FormClosed.
        AddHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился
    End Sub

    ''' <summary>
    ''' Re-runs the same query in the background and keeps the cursor on the same operation where
    ''' possible.
    ''' </summary>
    Public Sub Обновить()
        ' Does nothing before Load has created the worker or while a query is running, so
        ' overlapping refreshes are dropped rather than queued.
        If _reqBackgrWorker Is Nothing OrElse _reqBackgrWorker.IsBusy Then Exit Sub
        ' The current row is captured only when no position is pending yet. That way a position
        ' set by ОбновитьПослеСвоегоИзменения is not overwritten.
        If _позКод = "" AndAlso _позИндекс = -1 AndAlso
           _журналОперацийDataGridView IsNot Nothing AndAlso
           _журналОперацийDataGridView.CurrentRow IsNot Nothing Then
            ' Trimmed because ВосстановитьПозицию compares trimmed codes.
            _позКод = Convert.ToString(_журналОперацийDataGridView.CurrentRow.Cells("КодОпер").Value).Trim()
            _позИндекс = _журналОперацийDataGridView.CurrentRow.Index
        End If
        ToolStripStatusLabel2.Text = "Обновляется ..."
        ToolStripStatusLabel2.BackColor = Color.Gold
        _reqBackgrWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Refresh used after this form changes data itself, such as a delete. It restores the cursor
    ''' by code or by index and suppresses the next outdated-data mark.
    ''' </summary>
    Public Sub ОбновитьПослеСвоегоИзменения(Optional кодОперации As String = "",
                                            Optional индексСтроки As Integer = -1)
        ' A Nothing code becomes "", so only the index is used for restoring. Deletions pass just
        ' the index, because the deleted code will not be found.
        _позКод = If(кодОперации, "").Trim()
        _позИндекс = индексСтроки
        ' Consumed by the first Upti1_Изменился call that follows.
        _своёИзменение = True
        Обновить()
    End Sub

    ''' <summary>
    ''' Re-applies the journal font and the panel layout after appearance settings change, without
    ''' re-querying.
    ''' </summary>
    Public Sub ПрименитьОформление()
        Me.Font = My.Settings.ШрифтЖурнала
        If _журналОперацийDataGridView IsNot Nothing Then _журналОперацийDataGridView.Font = My.Settings.ШрифтЖурнала
        ПодогнатьПанельПоиска(ПанельПоиска)
    End Sub

    ''' <summary>
    ''' Runs off the UI thread and touches no controls. It only stores the server's response lines
    ''' for RunWorkerCompleted.
    ''' </summary>
    Private Sub ReqBackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles _reqBackgrWorker.DoWork
        _массивСтрокОтвета = Запрос_Ответ(ЗапросДляЖурОпер, False, "", "", "")
    End Sub

    ''' <summary>
    ''' Unsubscribes from the shared events so they no longer call into this closed form, and
    ''' deletes the response file named by the server. Any error during the delete is ignored.
    ''' </summary>
    Private Sub ЖурОпераций_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился
        RemoveHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело
        ' The delete happens only if a response arrived and named a file in element 1.
        If _парамИсхЗапроса IsNot Nothing AndAlso _парамИсхЗапроса.Length >= 2 AndAlso _парамИсхЗапроса(1) <> "" Then
            Try
                Dim путьОтвета As String = ГлобДанные.КатОбмена & _парамИсхЗапроса(1)
                If File.Exists(путьОтвета) Then File.Delete(путьОтвета)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork. It expects at least one response line whose header has
    ''' two ';'-separated fields (query and response file), then rebuilds the table.
    ''' </summary>
    Private Sub ReqBackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _reqBackgrWorker.RunWorkerCompleted
        ' Element 0 is the echoed query and element 1 is the response file name, which is used for
        ' the status line and for the delete on close.
        _парамИсхЗапроса = _массивСтрокОтвета.Item(0).Split(";"c)
        Me.Text = "Журнал Операций:" _
            & _парамИсхЗапроса(0) & ";  с " & ГлобДанные.НачальнаяДата & " по " & ГлобДанные.КонечнаяДата
        ПоказатьСтрокуЗапроса("Запрос:" & _парамИсхЗапроса(0) & ";   Файл ответа:" & _парамИсхЗапроса(1))
        _начСтрокаЗапроса = _парамИсхЗапроса(0)

        ToolStripStatusLabel2.Text = ""
        ToolStripStatusLabel2.BackColor = Color.LightGray
        ' Fresh data has arrived, so the outdated flag from earlier notifications is cleared
        ' before the table is rebuilt.
        _данныеУстарели = False
        ТаблицаЖурнала()
    End Sub

#End Region

#Region "Создание и наполнение таблиц"

    ''' <summary>
    ''' Turns the response lines into a new DataTable and shows it. Fewer than two lines closes the
    ''' form; exactly two shows a warning and leaves the current view as it was.
    ''' </summary>
    Private Sub ТаблицаЖурнала()

        ' Fewer than two lines means not even a caption came back. Close is posted with
        ' BeginInvoke so it runs after the worker's completion handler returns.
        If _массивСтрокОтвета Is Nothing OrElse _массивСтрокОтвета.Count < 2 Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
            Catch
            End Try
            Exit Sub
        End If

        ' Exactly two lines: header and caption with no record lines. The old table and grid stay
        ' as they were.
        If _массивСтрокОтвета.Count < 3 Then
            Dim строкаОтвета As String = If(_массивСтрокОтвета.Count > 1, _массивСтрокОтвета(1), "(пустой ответ)")
            MessageBox.Show("Сервер не вернул список операций." & Environment.NewLine &
                            "Запрос: " & _начСтрокаЗапроса & Environment.NewLine &
                            "Ответ: " & строкаОтвета,
                            "Журнал операций", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        '''''''''''''''     Создание Таблицы - DataTable   '''''''''''''''
        _журналОперацийDataTable = New DataTable()
        ' Column order matters. НастроитьКолонкиЖурнала addresses columns 0–7 by position, and the
        ' ItemArray in ДобавитьОперациюВТаблицу fills them in this order. Columns added with a
        ' name only are String columns, so numeric values are stored as text.
        _журналОперацийDataTable.Columns.Add("Мс")
        _журналОперацийDataTable.Columns.Add("Дн")
        _журналОперацийDataTable.Columns.Add("П")
        _журналОперацийDataTable.Columns.Add("Сумма")
        _журналОперацийDataTable.Columns.Add("ТекстОперации")
        _журналОперацийDataTable.Columns.Add("Польз")
        _журналОперацийDataTable.Columns.Add("ДатаВремя")
        _журналОперацийDataTable.Columns.Add("КодОпер")
        _журналОперацийDataTable.Columns.Add("ТелоСырое")
        _естьКолонкаСклейки = False
        Try
            ' Computed column that joins the visible fields, so one LIKE can search all of them.
            ' ISNULL stops a single null field from turning the whole string null. If the
            ' expression is rejected, the flag stays False and filters fall back to one LIKE per
            ' column.
            _журналОперацийDataTable.Columns.Add("СтрокаПоиска", GetType(String),
                "ISNULL([Мс],'') + ' ' + ISNULL([Дн],'') + ' ' + ISNULL([Сумма],'') + ' ' + " &
                "ISNULL([ТекстОперации],'') + ' ' + ISNULL([Польз],'') + ' ' + " &
                "ISNULL([ДатаВремя],'') + ' ' + ISNULL([КодОпер],'') + ' '")
            _естьКолонкаСклейки = True
        Catch
        End Try

        ' Accumulates one record that may span several response lines.
        Dim текущСтрока As String = ""

        ЗагЖурОперацийToolStripLabel.Text = _массивСтрокОтвета.Item(1)

        ' Records are parsed only when the first record line starts with "O ". Otherwise the table
        ' stays empty and ЖурналОпераций shows the empty state.
        If _массивСтрокОтвета.Item(2).StartsWith("O ") = True Then
            For номерСтроки As Integer = 2 To _массивСтрокОтвета.Count - 1

                ' Every "O " line after the first flushes the record collected so far and starts a
                ' new one. Other lines are trimmed and appended without a separator. For example,
                ' "O a", "b", "O c" produce the records "O ab" and "O c".
                If _массивСтрокОтвета.Item(номерСтроки).StartsWith("O ") = True And Not номерСтроки = 2 Then
                    ДобавитьОперациюВТаблицу(текущСтрока)
                    текущСтрока = _массивСтрокОтвета.Item(номерСтроки).Trim
                Else
                    текущСтрока = текущСтрока & _массивСтрокОтвета.Item(номерСтроки).Trim()
                End If
            Next
            ' Flushes the last record, which no later "O " line would trigger.
            If текущСтрока.StartsWith("O ") = True Then
                ДобавитьОперациюВТаблицу(текущСтрока)
            End If
        End If
        ' Folding happens before binding, so the grid never shows the members of a folded group.
        If My.Settings.ОперацииСвернуто Then СвернутьГруппы()
        ЖурналОпераций()
    End Sub

    ''' <summary>Сворачивает в таблице группы { … } в одну строку операции.
    ''' Строка «{» становится строкой сводки: сумма дочерних строк, текст —
    ''' первая строка текста первой дочерней с дописанным «— Группа { N шт. }».
    ''' Дочерние строки и строка «}» удаляются из таблицы.</summary>
    Private Sub СвернутьГруппы()
        ' The map is rebuilt together with the table, so its keys always match the current summary
        ' rows.
        _кодыСвёрнутых.Clear()
        Dim i As Integer = 0
        ' A manual index is used because rows after a summary row are removed during the loop.
        Do While i < _журналОперацийDataTable.Rows.Count
            If Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim() <> "{" Then
                i += 1
                Continue Do
            End If
            ' Pairs a «{» row with the first «}» below it. If no «}» follows, folding stops
            ' altogether and the remaining groups stay expanded.
            Dim iЗакрытие As Integer = -1
            For j As Integer = i + 1 To _журналОперацийDataTable.Rows.Count - 1
                If Convert.ToString(_журналОперацийDataTable.Rows(j)("ТелоСырое")).Trim() = "}" Then
                    iЗакрытие = j
                    Exit For
                End If
            Next
            ' An unclosed «{» ends the scan, so no later group is folded either.
            If iЗакрытие = -1 Then Exit Do

            ' Member amounts are parsed with the invariant culture, matching how
            ' ДобавитьОперациюВТаблицу stored them. For example, members 10.5 and -3 give 7.5.
            Dim сумма As Decimal = 0
            For j As Integer = i + 1 To iЗакрытие - 1
                сумма += Decimal.Parse(Convert.ToString(_журналОперацийDataTable.Rows(j)("Сумма")),
                                       CultureInfo.InvariantCulture)
            Next
            ' Number of member rows strictly between the brackets. For example, «{» at row 4 and
            ' «}» at row 7 give 2 members (rows 5 and 6).
            Dim число As Integer = iЗакрытие - i - 1
            Dim текст As String = ""
            ' The summary text is the first text line of the first member. An empty group gets
            ' only the «— Группа { 0 шт. }» suffix.
            If число > 0 Then
                текст = Convert.ToString(_журналОперацийDataTable.Rows(i + 1)("ТекстОперации"))
                Dim стоп As Integer = текст.IndexOf(ChrW(10))
                If стоп >= 0 Then текст = текст.Substring(0, стоп)
            End If
            текст = текст.Trim() & ChrW(10) & "— Группа { " & CStr(число) & " шт. }"

            ' Collects the codes of the bracket rows and all members, so a delete of the whole
            ' group can clear every TXA cache file.
            Dim кодыГруппы As New List(Of String)
            For j As Integer = i To iЗакрытие
                кодыГруппы.Add(Convert.ToString(_журналОперацийDataTable.Rows(j)("КодОпер")).Trim())
            Next
            ' The «{» row becomes the summary. Its КодОпер turns into "open…close", which
            ' УдалитьВыбраннуюОперацию splits on '…', and ТелоСырое becomes "{…}", the marker that
            ' the delete path checks for.
            Dim строка As DataRow = _журналОперацийDataTable.Rows(i)
            строка("Сумма") = сумма.ToString(CultureInfo.InvariantCulture)
            строка("ТекстОперации") = текст
            строка("КодОпер") = Convert.ToString(строка("КодОпер")).Trim() & "…" &
                                Convert.ToString(_журналОперацийDataTable.Rows(iЗакрытие)("КодОпер")).Trim()
            строка("ТелоСырое") = "{…}"
            ' Keyed by the combined code exactly as it is stored in the row, because the delete
            ' path looks it up with the untrimmed cell value.
            _кодыСвёрнутых(Convert.ToString(строка("КодОпер"))) = кодыГруппы

            ' Removes from «}» upward, so the indices of the rows still to be removed do not
            ' shift.
            For j As Integer = iЗакрытие To i + 1 Step -1
                _журналОперацийDataTable.Rows.RemoveAt(j)
            Next
            ' Moves past the summary row. The row that followed «}» is now at i+1.
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Parses one record into a table row. The tags MC= and DC= hold month and day, PD= the
    ''' transition flag; the amount is the last token before the first «·»; the body runs up to
    ''' «···»; the ·-separated fields after «···» give the description, user, date/time and code.
    ''' </summary>
    Private Sub ДобавитьОперациюВТаблицу(текстСтроки As String)
        ' Reads the two characters after the tag, trims them and converts them. For example, "MC=
        ' 3" gives 3.
        Dim мценять As Integer = CInt(текстСтроки.Substring(текстСтроки.IndexOf("MC=", StringComparison.Ordinal) + 3, 2).Trim)
        Dim днсценять As Integer = CInt(текстСтроки.Substring(текстСтроки.IndexOf("DC=", StringComparison.Ordinal) + 3, 2).Trim)

        ' PD=-1 becomes ↑ and PD=1 becomes ↓. Any other PD value is kept as text, and a missing PD
        ' becomes ↔. РедактироватьВыбраннуюОперацию maps the arrows back to -1, 1 and 0.
        Dim пНачПереходный As String = ""
        If текстСтроки.IndexOf("PD=", StringComparison.Ordinal) > -1 Then
            пНачПереходный = текстСтроки.Substring(текстСтроки.IndexOf("PD=", StringComparison.Ordinal) + 3, 2).Trim

            If пНачПереходный = "-1" Then
                пНачПереходный = ChrW(8593)
            ElseIf пНачПереходный = "1" Then
                пНачПереходный = ChrW(8595)
            End If
        Else
            пНачПереходный = ChrW(8596)
        End If

        ' The amount is the last space-separated token before the first «·». For example, "O …
        ' 125.50 ·…" gives "125.50".
        Dim суммасДвигом As String() = текстСтроки.Substring(0, текстСтроки.IndexOf("·", StringComparison.Ordinal)).Trim({" "c}).Split(" "c)
        Dim суммаДолларовDecimal As Decimal = Decimal.Parse(суммасДвигом(суммасДвигом.Count - 1), CultureInfo.InvariantCulture)
        Dim суммаДолларов As String = суммаДолларовDecimal.ToString(CultureInfo.InvariantCulture)

        ' The raw body lies between the first «·» and the first «···». It is stored unchanged as
        ' ТелоСырое for editing, group detection and export.
        Dim тексты As String = текстСтроки.Substring(текстСтроки.IndexOf("·", StringComparison.Ordinal) + 1)
        тексты = тексты.Substring(0, тексты.IndexOf("···", StringComparison.Ordinal))
        Dim теламКодОперации As String = тексты

        ' Fields after «···» separated by «·». At least four are expected.
        Dim списки As String() = текстСтроки.Substring(текстСтроки.IndexOf("···", StringComparison.Ordinal) + 3).Split("·"c)
        Dim списка0 As String = списки(0)

        ' Field 0 becomes the second line of the display text, after a line feed; later code reads
        ' everything after the first line feed as the description. Fields 1–3 fill Польз,
        ' ДатаВремя and КодОпер.
        Dim списка1 As String = списки(1)
        Dim списка2 As String = списки(2)
        Dim списка3 As String = списки(3)

        тексты = тексты & Chr(10) & списка0
        тексты = тексты.Replace("·", " ")

        '''''''''''''''  Заполнение Строки и добавление в Таблицу  '''''''''''''''
        Dim СтрокаТаблицы As DataRow
        СтрокаТаблицы = _журналОперацийDataTable.NewRow
        СтрокаТаблицы.ItemArray = New Object() {
            мценять,
            днсценять,
            пНачПереходный,
            суммаДолларов,
            тексты,
            списка1,
            списка2,
            списка3,
            теламКодОперации}
        ' The ItemArray follows the column order set in ТаблицаЖурнала. The computed СтрокаПоиска
        ' column is left out and fills itself.
        _журналОперацийDataTable.Rows.Add(СтрокаТаблицы)
    End Sub

#End Region

#Region "Создание и наполнение таблиц - Журнал Операций"

    ''' <summary>
    ''' Binds the freshly built table to the grid and restores the cursor and filter. An empty table
    ''' tears the grid down instead.
    ''' </summary>
    Private Sub ЖурналОпераций()

        ' Nothing to show: the grid is removed and disposed, and the pending position is dropped,
        ' since it cannot be restored.
        If _журналОперацийDataTable.Rows.Count = 0 Then
            If _журналОперацийDataGridView IsNot Nothing Then
                ГлавПанельЖурналаОпераций.Controls.Remove(_журналОперацийDataGridView)
                _журналОперацийDataGridView.Dispose()
                _журналОперацийDataGridView = Nothing
            End If
            Me.Text = "Пустая форма"
            _позКод = ""
            _позИндекс = -1
            ToolStripStatusLabel3.Text = "Операций не найдено"
            Me.Activate()
            Exit Sub
        End If

        ' A grid torn down by an earlier empty result is recreated here.
        If _журналОперацийDataGridView Is Nothing Then СоздатьСеткуЖурнала()
        _журналОперацийDataGridView.SuspendLayout()

        ' Binding a new table replaces the columns, so column settings must be applied again after
        ' every bind.
        _журналОперацийDataGridView.DataSource = _журналОперацийDataTable
        НастроитьКолонкиЖурнала()

        ' Colours are applied after layout resumes and before the cursor is placed.
        _журналОперацийDataGridView.ResumeLayout()
        Оформление.ПерекраситьТаблицу(_журналОперацийDataGridView)
        _журналОперацийDataGridView.Select()
        _журналОперацийDataGridView.Focus()
        ВосстановитьПозицию()
        ' A new table's DefaultView has no filter, so filter mode with search text re-applies it.
        ' Otherwise only the total count is shown.
        If ЕстьСтрокаПоиска() AndAlso (Not ПоискCheckBox.Checked) Then
            ПрименитьВыборку(False)
        Else
            ToolStripStatusLabel3.Text = "Всего операций: " & _журналОперацийDataTable.Rows.Count.ToString
        End If
    End Sub

    ''' <summary>
    ''' Builds a read-only, single-row-selection grid that fills the main panel, with a context menu
    ''' that mirrors the Enter, Del/F8 and F9 keys.
    ''' </summary>
    Private Sub СоздатьСеткуЖурнала()
        _журналОперацийDataGridView = New DataGridView
        ГлавПанельЖурналаОпераций.Controls.Add(_журналОперацийDataGridView)
        With _журналОперацийDataGridView
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowDrop = False
            .Dock = DockStyle.Fill
            .Location = New Point(0, 0)
            .Name = "Журнал Операций"
            .ReadOnly = True
            .TabIndex = 0
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' Only displayed rows are auto-sized, which keeps large journals with wrapped text
            ' responsive.
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            .Size = New Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            .CellBorderStyle = DataGridViewCellBorderStyle.None
            .AllowUserToResizeColumns = True
            .AllowUserToResizeRows = False
            .RowHeadersVisible = False
        End With
        ' Records widths the user drags so that they outlive refreshes.
        AddHandler _журналОперацийDataGridView.ColumnWidthChanged, AddressOf ШиринаКолонкиИзменена

        ' The menu items call the same methods as the grid's key handler.
        Dim менюЖО As New ContextMenuStrip
        Dim пункт1 As New ToolStripMenuItem("Перезаписать операцию    Enter")
        AddHandler пункт1.Click, Sub() РедактироватьВыбраннуюОперацию()
        менюЖО.Items.Add(пункт1)
        Dim пункт2 As New ToolStripMenuItem("Удалить операцию    Del / F8")
        AddHandler пункт2.Click, Sub() УдалитьВыбраннуюОперацию()
        менюЖО.Items.Add(пункт2)
        Dim пункт3 As New ToolStripMenuItem("Поиск / выборка    F9")
        AddHandler пункт3.Click, Sub() ФокусНаПоиск()
        менюЖО.Items.Add(пункт3)
        _журналОперацийDataGridView.ContextMenuStrip = менюЖО
    End Sub

    ''' <summary>
    ''' Hides the helper columns, aligns and locks columns by position, lets the text column fill
    ''' the rest, and sets every other visible column to its remembered or computed width.
    ''' </summary>
    Private Sub НастроитьКолонкиЖурнала()
        ' Guard on, so width changes made here are not saved as user widths.
        _ширинаОтПрограммы = True
        ' Row auto-sizing is switched off while widths change, so rows are not re-measured after
        ' every column. It is restored at the end.
        Dim режимВысоты As DataGridViewAutoSizeRowsMode = _журналОперацийDataGridView.AutoSizeRowsMode
        _журналОперацийDataGridView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        Dim сетка As DataGridView = _журналОперацийDataGridView
        сетка.Columns("ТелоСырое").Visible = False
        If сетка.Columns.Contains("СтрокаПоиска") Then сетка.Columns("СтрокаПоиска").Visible = False

        сетка.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopRight
        сетка.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
        сетка.Columns(1).SortMode = DataGridViewColumnSortMode.NotSortable
        сетка.Columns(2).SortMode = DataGridViewColumnSortMode.NotSortable
        сетка.Columns(3).SortMode = DataGridViewColumnSortMode.NotSortable
        сетка.Columns(4).SortMode = DataGridViewColumnSortMode.NotSortable

        ' Columns by position: 0 Мс, 1 Дн, 2 П, 3 Сумма, 4 ТекстОперации, 5 Польз, 6 ДатаВремя, 7
        ' КодОпер. Columns 1–4 cannot be sorted by clicking.
        Dim колТекст As DataGridViewColumn = сетка.Columns("ТекстОперации")
        колТекст.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        колТекст.MinimumWidth = 200
        колТекст.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        ' Все видимые колонки, кроме текстовой, ужимаем "По содержимому".
        Dim остальные As New List(Of DataGridViewColumn)
        ' Hidden columns (ТелоСырое, СтрокаПоиска) are excluded, so they get no width.
        For Each колонка As DataGridViewColumn In сетка.Columns
            If колонка.Visible AndAlso колонка IsNot колТекст Then
                колонка.DefaultCellStyle.WrapMode = DataGridViewTriState.False
                колонка.AutoSizeMode = DataGridViewAutoSizeColumnMode.None  ' отключаем авторесайз
                остальные.Add(колонка)
            End If
        Next

        ' Считаем всё здесь, по голым данным - без одного лишнего прохода отрисовки.
        Dim ширины = ШириныПоСодержимому(остальные)

        ' A width the user set for a column name wins over the computed one.
        For Each колонка As DataGridViewColumn In остальные
            Dim запомнено As Integer
            колонка.Width =
                If(_шириныКолонок.TryGetValue(колонка.Name, запомнено), запомнено, ширины(колонка.Name))
        Next

        сетка = Nothing
        ' Restores the row sizing mode saved before the width changes.
        _журналОперацийDataGridView.AutoSizeRowsMode = режимВысоты
        _ширинаОтПрограммы = False
    End Sub

    ''' <summary>
    ''' Computes a fitting width for each given column from the header text and the longest cell
    ''' texts, measuring only a few candidates per column instead of every cell.
    ''' </summary>
    Private Function ШириныПоСодержимому(колонки As List(Of DataGridViewColumn)) As Dictionary(Of String, Integer)
        Dim результат As New Dictionary(Of String, Integer)
        If колонки.Count() = 0 Then Return результат

        Dim количество As Integer = колонки.Count()
        Dim индексыВТаблице(количество - 1) As Integer
        Dim отборПоШирине(количество - 1)() As String

        ' Maps each grid column to its DataTable ordinal, so the rows can be read straight from
        ' ItemArray without binding lookups.
        For и As Integer = 0 To количество - 1
            индексыВТаблице(и) = _журналОперацийDataTable.Columns(колонки(и).Name).Ordinal
            отборПоШирине(и) = New String(КандидатовШирины - 1) {}
        Next

        ' Keeps, per column, the КандидатовШирины longest texts sorted by decreasing length.
        ' Length in characters only approximates pixel width, which is why several candidates are
        ' measured rather than one.
        For Each строкаДанных As DataRow In _журналОперацийDataTable.Rows
            Dim элементыСтроки As Object() = строкаДанных.ItemArray
            For и As Integer = 0 To количество - 1
                ' Null and empty cells cannot widen a column and are skipped.
                Dim текст As String = TryCast(элементыСтроки(индексыВТаблице(и)), String)
                If текст Is Nothing OrElse текст.Length = 0 Then Continue For

                Dim список As String() = отборПоШирине(и)
                ' A text no longer than the shortest kept candidate is skipped while the list is
                ' full.
                If список(КандидатовШирины - 1) IsNot Nothing AndAlso список(КандидатовШирины - 1).Length >= текст.Length Then Continue For

                ' Insertion step: shorter candidates shift down one slot. For example, lengths
                ' [9,7,5,…] with a new text of length 8 become [9,8,7,5,…], and the last one drops
                ' out.
                Dim у As Integer = КандидатовШирины - 1
                Do While у > 0 AndAlso (список(у - 1) Is Nothing OrElse список(у - 1).Length < текст.Length)
                    список(у) = список(у - 1)
                    у -= 1
                Loop
                список(у) = текст
            Next
        Next
        ' Each column's width is the maximum of its measured header and candidates, plus
        ' ЗапасШирины.
        For и As Integer = 0 To количество - 1
            Dim колонка As DataGridViewColumn = колонки(и)
            ' Font fallback chain: column style, then grid default style, then grid font.
            Dim шрифтЯчейки As Font = If(колонка.DefaultCellStyle.Font, If(_журналОперацийDataGridView.DefaultCellStyle.Font, _журналОперацийDataGridView.Font))

            ' Header width is measured with the cell font, because the header font is not looked
            ' up.
            Dim лучшаяШирина As Integer = TextRenderer.MeasureText(колонка.HeaderText, шрифтЯчейки).Width
            ' 20 px are added for the sort glyph on columns that can be sorted: Мс, Польз,
            ' ДатаВремя and КодОпер, since the other visible ones were set NotSortable.
            If колонка.SortMode <> DataGridViewColumnSortMode.NotSortable Then
                лучшаяШирина += 20
            End If

            ' Unfilled slots stay Nothing and are skipped.
            For Each претендент As String In отборПоШирине(и)
                If претендент IsNot Nothing Then лучшаяШирина = Math.Max(лучшаяШирина, TextRenderer.MeasureText(претендент, шрифтЯчейки).Width)
            Next

            результат(колонка.Name) = лучшаяШирина + ЗапасШирины
        Next
        Return результат
    End Function

    ''' <summary>
    ''' Only drags by the user reach the dictionary, because widths set by code happen while
    ''' _ширинаОтПрограммы is True.
    ''' </summary>
    Private Sub ШиринаКолонкиИзменена(sender As Object, e As DataGridViewColumnEventArgs)
        If _ширинаОтПрограммы Then Exit Sub
        _шириныКолонок(e.Column.Name) = e.Column.Width
    End Sub

#End Region

#Region "Обновление Журнала Операций"

    ''' <summary>
    ''' Puts the cursor back on the pending operation code, or else on the pending row index limited
    ''' to the last row, and then clears the pending position.
    ''' </summary>
    Private Sub ВосстановитьПозицию()
        If _журналОперацийDataGridView Is Nothing OrElse _журналОперацийDataGridView.Rows.Count = 0 Then
            _позКод = ""
            _позИндекс = -1
            Exit Sub
        End If

        Dim индекс As Integer = -1
        ' Linear scan over the grid rows comparing trimmed codes. For a folded group the code is
        ' the combined "open…close" value.
        If _позКод <> "" Then
            For i As Integer = 0 To _журналОперацийDataGridView.Rows.Count - 1
                If Convert.ToString(_журналОперацийDataGridView.Rows(i).Cells("КодОпер").Value).Trim() = _позКод Then
                    индекс = i
                    Exit For
                End If
            Next
        End If
        ' The index is a fallback, clamped to the last row. For example, index 12 with 10 rows
        ' gives row 9.
        If индекс = -1 AndAlso _позИндекс >= 0 Then
            индекс = Math.Min(_позИндекс, _журналОперацийDataGridView.Rows.Count - 1)
        End If

        If индекс >= 0 Then ПерейтиКСтрокеЖурнала(индекс)

        ' Cleared, so the next Обновить captures the current row again.
        _позКод = ""
        _позИндекс = -1
    End Sub

    ''' <summary>
    ''' A period change only marks the status. The period in the title and the data stay as they are
    ''' until the next refresh.
    ''' </summary>
    Private Sub ВозможноУстарело()
        ToolStripStatusLabel2.Text = "Период изменен"
        ToolStripStatusLabel2.BackColor = Color.Gold
    End Sub

    ''' <summary>
    ''' True after an UPTI1 notification that was not caused by this form and not skipped by
    ''' auto-refresh. It becomes False when a new response has loaded.
    ''' </summary>
    Public ReadOnly Property ДанныеУстарели As Boolean
        Get
            Return _данныеУстарели
        End Get
    End Property

    ''' <summary>
    ''' True only when this form is the active child of its MDI parent.
    ''' </summary>
    Private Function ЭтоПереднееОкно() As Boolean
        Return (Me.MdiParent IsNot Nothing) AndAlso (Me.MdiParent.ActiveMdiChild Is Me)
    End Function

    ''' <summary>
    ''' Reacts to a change of the shared UPTI1 value by marking the data as possibly outdated, with
    ''' two exceptions.
    ''' </summary>
    Private Sub Upti1_Изменился(Upti1 As String)
        ' Notifications can arrive while the form is being torn down.
        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub

        ' The first notification after this form's own change is expected and is consumed here.
        If _своёИзменение Then
            _своёИзменение = False
            Exit Sub
        End If

        ' In auto-refresh mode 1, the window in front is not marked outdated.
        If ГлобДанные.РежимАвтообновления = 1 AndAlso ЭтоПереднееОкно() Then
            Exit Sub
        End If

        ' Only the status and the flag change here. The data is refreshed only by Обновить.
        _данныеУстарели = True
        ToolStripStatusLabel2.Text = "Возможно устарело"
        ToolStripStatusLabel2.BackColor = Color.Gold
    End Sub

#End Region

#Region "Обработка клавиш"

    ''' <summary>
    ''' Handles keys before the focused control sees them, so the Ctrl+arrow, Ctrl+Del and Tab
    ''' bindings work from the grid and from the search combo boxes alike.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = (Keys.Control Or Keys.Down) OrElse
           keyData = (Keys.Control Or Keys.Up) Then
            If ПоискCheckBox.Checked AndAlso ЕстьСтрокаПоиска() AndAlso
               (ФокусВПанелиПоиска() OrElse (_журналОперацийDataGridView IsNot Nothing AndAlso _журналОперацийDataGridView.Focused)) Then
                ИскатьСтроку(keyData = (Keys.Control Or Keys.Down))
                Return True
            End If
        End If

        ' Ctrl+Del clears the search strings only when focus is in the search panel. In the grid,
        ' Del and F8 still delete.
        If keyData = (Keys.Control Or Keys.Delete) Then
            If ФокусВПанелиПоиска() Then
                ОчиститьСтрокиПоиска()
                Return True
            End If
        End If

        ' Tab cycles grid → first search box → second search box. Shift+Tab goes back the other
        ' way to the grid. From any other focus the default Tab handling applies.
        If keyData = Keys.Tab Then
            If _журналОперацийDataGridView IsNot Nothing AndAlso _журналОперацийDataGridView.Focused Then
                ПоискComboBox.Select()
                ПоискComboBox.Focus()
                Return True
            ElseIf ПоискComboBox.Focused Then
                ПоискComboBox2.Select()
                ПоискComboBox2.Focus()
                Return True
            End If
        End If

        ' Reverse of the Tab cycle above.
        If keyData = (Keys.Shift Or Keys.Tab) Then
            If ПоискComboBox2.Focused Then
                ПоискComboBox.Select()
                ПоискComboBox.Focus()
                Return True
            ElseIf ПоискComboBox.Focused Then
                ФокусНаСетку()
                Return True
            End If
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Esc in the search panel returns focus to the grid. Anywhere else it closes the form.
    ''' </summary>
    Private Sub ESC_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' The form stays open when Esc only leaves the search panel.
            If ФокусВПанелиПоиска() Then
                ФокусНаСетку()
                e.Handled = True
                Exit Sub
            End If
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' A right click on the list view closes the form.
    ''' </summary>
    Private Sub Right_MouseButton(sender As Object, e As MouseEventArgs) Handles _журналОперацийListView.MouseDown
        If e.Button = MouseButtons.Right Then Me.Close()
    End Sub

    ''' <summary>
    ''' Space reopens the journal through Main and closes this window. It is ignored in the search
    ''' panel, where it is typed as text.
    ''' </summary>
    Private Sub Space_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If ФокусВПанелиПоиска() Then Exit Sub

        If e.KeyCode = Keys.Space Then
            Main.ОткрытьЖурналОпераций()
            Me.Close()
        End If
    End Sub

    Private Sub МенюЖурналаОпераций_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)

    End Sub

    Private Sub ПользователиToolStripMenuItem1_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Grid command keys: Del/F8 delete, Enter edits, F7 opens entry of a new operation, F4 opens
    ''' the document, F6 shows postings, F9 focuses search, and Home/End jump to the first/last
    ''' shown row.
    ''' </summary>
    Private Sub ЖурналОпераций_KeyDown(sender As Object, e As KeyEventArgs) Handles _журналОперацийDataGridView.KeyDown
        ' Only an unmodified Del or F8 deletes.
        If (e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.F8) AndAlso e.Modifiers = Keys.None Then
            УдалитьВыбраннуюОперацию()
            e.Handled = True
            Exit Sub
        End If
        ' Handled, so the grid does not also move the cursor to the next row.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            РедактироватьВыбраннуюОперацию()
            e.Handled = True
            Exit Sub
        End If
        If e.KeyCode = Keys.F7 Then
            ОткрытьВводОперации()
            e.Handled = True
            Exit Sub
        End If
        ' SuppressKeyPress as well, so the grid does not get the F4 key press.
        If e.KeyCode = Keys.F4 Then
            ОткрытьДокументОперации()
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If
        If e.KeyCode = Keys.F6 Then
            ОткрытьПроводкиОперации()
            e.Handled = True
            Exit Sub
        End If
        If e.KeyCode = Keys.F9 Then
            ФокусНаПоиск()
            e.Handled = True
            Exit Sub
        End If
        ' Home and End use ПерейтиКСтрокеЖурнала, so the jump lands on the nearest visible row and
        ' the row is centred.
        If e.KeyCode = Keys.Home Then
            ПерейтиКСтрокеЖурнала(0)
            e.Handled = True
            Exit Sub
        End If
        If e.KeyCode = Keys.End Then
            ПерейтиКСтрокеЖурнала(_журналОперацийDataGridView.Rows.Count - 1)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the row at the given index, limited to the grid's range and moved to the nearest
    ''' visible row, keeps the current column where possible, and centres the row.
    ''' </summary>
    Private Sub ПерейтиКСтрокеЖурнала(ByVal индекс As Integer)
        If _журналОперацийDataGridView Is Nothing OrElse _журналОперацийDataGridView.Rows.Count = 0 Then Exit Sub
        индекс = Math.Max(0, Math.Min(индекс, _журналОперацийDataGridView.Rows.Count - 1))
        индекс = БлижайшаяПоказанная(_журналОперацийDataGridView, индекс)
        ' -1 means no visible row exists.
        If индекс < 0 Then Exit Sub
        Dim строка As DataGridViewRow = _журналОперацийDataGridView.Rows(индекс)
        If строка.Cells.Count = 0 Then Exit Sub

        _журналОперацийDataGridView.ClearSelection()
        строка.Selected = True
        ' Stays in the current column so moving between rows does not jump horizontally. The
        ' column index is limited to the row's cell count.
        Dim колонка As Integer = If(_журналОперацийDataGridView.CurrentCell IsNot Nothing,
                                 _журналОперацийDataGridView.CurrentCell.ColumnIndex, 0)
        Dim ячейка As DataGridViewCell = строка.Cells(Math.Min(колонка, строка.Cells.Count - 1))
        ' A DataGridView does not accept a hidden cell as the current cell, so the current cell is
        ' set only when the cell is visible.
        If ячейка.Visible Then _журналОперацийDataGridView.CurrentCell = ячейка

        ПоказатьСтрокуПоЦентру(индекс)
    End Sub

    ''' <summary>
    ''' Scrolls so the row sits near the middle of the visible area, then nudges down until a tall
    ''' wrapped row is shown in full.
    ''' </summary>
    Private Sub ПоказатьСтрокуПоЦентру(ByVal индекс As Integer)
        Dim сетка As DataGridView = _журналОперацийDataGridView
        If сетка Is Nothing OrElse сетка.Rows.Count = 0 Then Exit Sub

        ' Counts only fully displayed rows.
        Dim видимо As Integer = сетка.DisplayedRowCount(False)
        Dim верх As Integer = индекс
        ' Half a page above the target. For example, with 20 rows shown and index 50 the top
        ' becomes 40. With two or fewer rows shown the target itself goes on top.
        If видимо > 2 Then верх = индекс - видимо \ 2
        If верх < 0 Then верх = 0
        ' Moves up past hidden rows, because a hidden row cannot be the first displayed row.
        Do While верх > 0 AndAlso Not сетка.Rows(верх).Visible
            верх -= 1
        Loop

        ' Setting the scroll position can fail while the layout is in flux, so errors are
        ' swallowed and the grid keeps its current scroll.
        Try
            If сетка.Rows(верх).Visible Then
                сетка.FirstDisplayedScrollingRowIndex = верх
            End If
            ДосдвинутьКСтроке(сетка, индекс)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls down one visible row at a time until the target is fully on screen or becomes the
    ''' top row. The loop is bounded by the row count.
    ''' </summary>
    Private Shared Sub ДосдвинутьКСтроке(сетка As DataGridView, индекс As Integer)
        ' Update forces layout, so DisplayedRowCount and the row rectangles reflect the latest
        ' scroll.
        For попытка As Integer = 0 To сетка.Rows.Count
            сетка.Update()
            ' Stops if nothing is displayed, for example in a minimized window, or the row already
            ' fits.
            If сетка.DisplayedRowCount(False) = 0 OrElse СтрокаВиднаЦеликом(сетка, индекс) Then Exit Sub
            Dim верх As Integer = сетка.FirstDisplayedScrollingRowIndex
            ' The target is already at or above the top, so scrolling further down cannot help.
            If верх < 0 OrElse верх >= индекс Then Exit Sub

            ' Moves the top down by the next visible row, without passing the target.
            Dim нов As Integer = верх + 1
            Do While нов < индекс AndAlso Not сетка.Rows(нов).Visible
                нов += 1
            Loop
            сетка.FirstDisplayedScrollingRowIndex = нов
        Next
    End Sub

    ''' <summary>
    ''' Compares the row's full height with its visible part.
    ''' </summary>
    Private Shared Function СтрокаВиднаЦеликом(сетка As DataGridView, индекс As Integer) As Boolean
        ' With cutOverflow False the rectangle has the row's full height. Zero height means the
        ' row is not displayed at all.
        Dim прямоугольник As Rectangle = сетка.GetRowDisplayRectangle(индекс, False)
        If прямоугольник.Height = 0 Then Return False
        ' With cutOverflow True only the visible part is measured, so equal heights mean nothing
        ' is clipped.
        Return сетка.GetRowDisplayRectangle(индекс, True).Height >= прямоугольник.Height
    End Function

    ''' <summary>
    ''' Searches down only when no visible row exists above the index. It returns -1 when no row is
    ''' visible.
    ''' </summary>
    Private Shared Function БлижайшаяПоказанная(сетка As DataGridView, индекс As Integer) As Integer
        ' Ищет ближайшую видимую строку, предпочтительно вверх.
        If сетка.Rows(индекс).Visible Then Return индекс
        For i As Integer = индекс - 1 To 0 Step -1
            If сетка.Rows(i).Visible Then Return i
        Next
        For i As Integer = индекс + 1 To сетка.Rows.Count - 1
            If сетка.Rows(i).Visible Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Lets F9 and F7 work at form level as well, outside the search panel, where those keys are
    ''' not meant for typing.
    ''' </summary>
    Private Sub ЖурОпераций_F7(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F9 AndAlso Not ФокусВПанелиПоиска() Then
            ФокусНаПоиск()
            e.Handled = True
            Exit Sub
        End If
        If e.KeyCode = Keys.F7 AndAlso Not ФокусВПанелиПоиска() Then
            ОткрытьВводОперации()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' F7 opens the tree of operation kinds through Main, for entering a new operation.
    ''' </summary>
    Private Sub ОткрытьВводОперации()
        If Main IsNot Nothing Then Main.ОткрытьДеревоВидов()
    End Sub

    ''' <summary>
    ''' Only a single well-formed code can be queried, so folded groups and bracket-only rows are
    ''' refused with a message.
    ''' </summary>
    Private Sub ОткрытьПроводкиОперации()
        ' Запрашивает у сервера проводки выбранной операции
        ' и показывает их во всплывающем списке под строкой.
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim строка As DataGridViewRow = _журналОперацийDataGridView.CurrentRow
        If строка Is Nothing Then Exit Sub

        Dim код As String = ""
        If строка.Cells("КодОпер").Value IsNot Nothing Then код = строка.Cells("КодОпер").Value.ToString().Trim()
        ' A folded group's "open…close" code fails this check.
        If Not ЭтоКодОперации(код) Then
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — проводки показать нельзя.",
                            "Проводки операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim массивСтрок As List(Of String) = Запрос_Ответ("R " & ГлобДанные.Sys000 & " ·" & код & "·", True, "", "", "")
        If массивСтрок Is Nothing OrElse массивСтрок.Count < 2 Then Exit Sub
        If массивСтрок(1).StartsWith("E-") Then
            MessageBox.Show(массивСтрок(1), "Проводки операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The list width follows the widest measured line plus the scroll bar, capped at 800 px.
        ' The height fits every item, capped at 400 px.
        Dim список As New ListBox
        список.Font = _журналОперацийDataGridView.Font
        список.BackColor = Оформление.ЦветПоля
        список.ForeColor = Оформление.ЦветТекстаПоля
        список.IntegralHeight = False
        список.BorderStyle = BorderStyle.FixedSingle
        ' 60 px is the minimum list width.
        Dim ширинаТекста As Integer = 60
        ' Each reply line from index 1 on is added and measured with the list's own font.
        For i As Integer = 1 To массивСтрок.Count - 1
            список.Items.Add(массивСтрок(i))
            Dim ширина As Integer = TextRenderer.MeasureText(массивСтрок(i), список.Font).Width
            If ширина > ширинаТекста Then ширинаТекста = ширина
        Next
        список.Width = Math.Min(ширинаТекста + SystemInformation.VerticalScrollBarWidth + 8, 800)
        список.Height = Math.Min(список.ItemHeight * список.Items.Count + 6, 400)

        ' Hosted in a ToolStripDropDown, so the list pops over the grid and closes when the user
        ' clicks away.
        Dim выпадающее As New ToolStripDropDown()
        выпадающее.Padding = Padding.Empty
        выпадающее.Margin = Padding.Empty
        выпадающее.AutoSize = True
        Dim вставка As New ToolStripControlHost(список)
        вставка.Padding = Padding.Empty
        вставка.Margin = Padding.Empty
        вставка.AutoSize = False
        вставка.Size = список.Size
        выпадающее.Items.Add(вставка)
        ' On close, focus returns to the grid. The dropdown is disposed later through BeginInvoke,
        ' because it is still inside its own Closed event at this point.
        AddHandler выпадающее.Closed, Sub(источник As Object, аргументы As ToolStripDropDownClosedEventArgs)
                                          If _журналОперацийDataGridView IsNot Nothing Then _журналОперацийDataGridView.Focus()
                                          ' The handle check avoids posting to a form whose window
                                          ' no longer exists.
                                          If IsHandleCreated Then BeginInvoke(CType(Sub() выпадающее.Dispose(), Action))
                                      End Sub

        ' Shown just below the current row and 40 px in from its left edge.
        Dim строкаПрямоугольник As Rectangle = _журналОперацийDataGridView.GetRowDisplayRectangle(строка.Index, False)
        выпадающее.Show(_журналОперацийDataGridView, New Point(строкаПрямоугольник.Left + 40, строкаПрямоугольник.Bottom))
        список.Focus()
    End Sub

    ''' <summary>
    ''' A right click first makes the clicked row current, so the context menu acts on it and not on
    ''' the previous selection.
    ''' </summary>
    Private Sub ЖурналОпераций_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles _журналОперацийDataGridView.CellMouseDown
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            ' Math.Max maps a click on the row header column (-1) to the first column.
            _журналОперацийDataGridView.CurrentCell = _журналОперацийDataGridView.Rows(e.RowIndex).Cells(Math.Max(e.ColumnIndex, 0))
        End If
    End Sub

    ''' <summary>
    ''' Opens the primary document in a new report child window with the query "L &lt;code&gt;".
    ''' Rows without a single well-formed code are refused.
    ''' </summary>
    Private Sub ОткрытьДокументОперации()
        ' Открывает отчётное окно с первичным документом выбранной операции.
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim строка As DataGridViewRow = _журналОперацийDataGridView.CurrentRow
        If строка Is Nothing Then Exit Sub

        Dim код As String = ""
        If строка.Cells("КодОпер").Value IsNot Nothing Then код = строка.Cells("КодОпер").Value.ToString().Trim()
        If Not ЭтоКодОперации(код) Then
            MessageBox.Show("Операция не имеет уникального кода. Невозможно показать документ.",
                            "Первичный документ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The report form is given its query before Show, so the query is in place when the window
        ' opens.
        Dim окно As New ОтчФорма
        окно.ЗапросДляОтчФормы = "L " & код
        окно.MdiParent = Main
        окно.Text = "Документ: " & код
        окно.Show()
    End Sub

    ''' <summary>
    ''' Only well-formed codes are turned into file names, so other text never becomes part of the
    ''' cache path.
    ''' </summary>
    Private Sub УдалитьКэшTXA(код As String)
        'Удаляет файл кэша TXA операции
        If Not ЭтоКодОперации(код) Then Exit Sub
        Try
            ' Cache path: КатОбмена\TXA\<code>.TXA. Errors while deleting are ignored, so a locked
            ' file does not stop the delete flow.
            Dim путь As String = ГлобДанные.КатОбмена & "\TXA\" & код & ".TXA"
            If File.Exists(путь) Then File.Delete(путь)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exact match on uppercase Latin letters only. The first letter must be A–L. For example,
    ''' "ABCD-123" passes, while "MBCD-123" and "abcd-123" fail.
    ''' </summary>
    Private Function ЭтоКодОперации(код As String) As Boolean
        ' Одиночный код операции (UniCode) - 4 буквы, дефис, 3 цифры
        If код Is Nothing OrElse код.Length <> 8 Then Return False
        ' The length check before the regex rejects Nothing and most non-codes cheaply.
        Return System.Text.RegularExpressions.Regex.IsMatch(код, "^[A-L][A-Z][A-Z][A-Z]-[0-9][0-9][0-9]$")
    End Function

    ''' <summary>
    ''' Works on DataTable row indices, not grid indices; callers convert them with ИндексВТаблице.
    ''' For rows 3 «{», 4, 5, 6 «}»: index 5 gives open 3 and close 6. A bracket row itself is also
    ''' reported as inside, with open or close equal to the index.
    ''' </summary>
    Private Function ГраницыСоставной(индекс As Integer,
                                      ByRef открытие As Integer,
                                      ByRef закрытие As Integer) As Boolean
        ' Составная операция - серия строк, отмеченных в ТелоСырое "{" ... "}"
        ' Находит границы: 
        ' открытие — индекс строки с "{", закрытие — индекс строки с закрывающей скобкой.
        ' Если строка в составной - возвращает True.
        открытие = -1
        закрытие = -1
        If _журналОперацийDataTable Is Nothing Then Return False
        If индекс < 0 OrElse индекс > _журналОперацийDataTable.Rows.Count - 1 Then Return False

        ' Ищет "{" выше выбранной строки; встретив "}", строка вне составной
        For i As Integer = индекс To 0 Step -1
            ' Raw bodies are compared by their first character, so "{…}" summary rows also count
            ' as an opening bracket.
            Dim тело As String = Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim()
            ' Scanning up, the first «{» is the opening, which includes the selected row itself.
            If тело.StartsWith("{", StringComparison.Ordinal) Then
                открытие = i
                Exit For
            End If
            ' A «}» above the selected row closes an earlier group, so the row lies outside any
            ' group.
            If i <> индекс AndAlso тело.StartsWith("}", StringComparison.Ordinal) Then Return False
        Next
        ' No opening found above: the row lies outside any group.
        If открытие = -1 Then Return False

        ' Ищет "}" ниже выбранной строки; встретив новую "{", строка вне составной
        For i As Integer = индекс To _журналОперацийDataTable.Rows.Count - 1
            Dim тело As String = Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim()
            If тело.StartsWith("}", StringComparison.Ordinal) Then
                закрытие = i
                Exit For
            End If
            ' A new «{» below, before any «}», means the row is not between a matching pair.
            If i <> индекс AndAlso i > открытие AndAlso тело.StartsWith("{", StringComparison.Ordinal) Then Return False
        Next

        ' An opening without a closing «}» below does not count as a group.
        Return закрытие >= 0
    End Function

    ''' <summary>
    ''' Deletes the current operation on the server. A folded summary, a bracket row or a member row
    ''' of a group can be deleted as the whole group; a plain row, or a member the user chooses
    ''' alone, is deleted by its single code after confirmation.
    ''' </summary>
    Private Sub УдалитьВыбраннуюОперацию()
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim строка As DataGridViewRow = _журналОперацийDataGridView.CurrentRow
        If строка Is Nothing Then Exit Sub

        ' Удаление свёрнутой составной операции как "группы" - строка-свёртка,
        ' в ТелоСырое стоит "{…}" и в коде "начало…конец".
        If Convert.ToString(строка.Cells("ТелоСырое").Value).Trim() = "{…}" Then
            ' A summary row's code is "open…close". Both halves must be valid codes before the
            ' group delete is sent.
            Dim коды() As String = Convert.ToString(строка.Cells("КодОпер").Value).Split("…"c)
            ' Both halves are trimmed before the check, because the stored code was joined from
            ' trimmed parts.
            If коды.Length = 2 AndAlso ЭтоКодОперации(коды(0).Trim()) AndAlso ЭтоКодОперации(коды(1).Trim()) Then
                Dim текст As String = Convert.ToString(строка.Cells("ТекстОперации").Value).Replace(ChrW(10), " ")
                If MessageBox.Show("Удалить СОСТАВНУЮ операцию целиком?" & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) &
                                   "Коды:  " & коды(0).Trim() & " … " & коды(1).Trim() & ChrW(13) & ChrW(10) &
                                   "Сумма: " & Convert.ToString(строка.Cells("Сумма").Value) & ChrW(13) & ChrW(10) & текст,
                                   "Удаление составной операции",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim ответ As List(Of String) = Запрос_Ответ("d {" & коды(0).Trim() & " " & коды(1).Trim() & "}", True, "", "", "")
                    Dim строка2 As String = ""
                    If ответ IsNot Nothing AndAlso ответ.Count > 1 Then строка2 = ответ(1)
                    If строка2.StartsWith("E-") Then
                        MessageBox.Show("Сервер отказал в удалении:" & ChrW(13) & ChrW(10) & строка2,
                                        "Удаление составной операции", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    Dim кодыЧленов As List(Of String) = Nothing
                    ' Looked up by the untrimmed cell value, the same key СвернутьГруппы stored.
                    ' All member codes, brackets included, get their TXA cache cleared.
                    If _кодыСвёрнутых.TryGetValue(Convert.ToString(строка.Cells("КодОпер").Value), кодыЧленов) Then
                        For Each кодЧлена As String In кодыЧленов
                            УдалитьКэшTXA(кодЧлена)
                        Next
                    End If
                    ОбновитьПослеСвоегоИзменения(, строка.Index)
                    ' Handled: the summary row must not fall through to the single-code delete
                    ' below.
                    Exit Sub
                End If
                Exit Sub
            Else
                MessageBox.Show("У свёрнутой группы не читаются коды — удаление невозможно.",
                                "Удаление составной операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

        ' True means the single delete still needs its own confirmation. It becomes False when the
        ' user has already chosen «No — only this row» in the group dialog, so the question is not
        ' asked twice.
        Dim сложная As Boolean = True

        ' Group detection works on table rows, so the grid row is mapped to its DataTable index
        ' first.
        Dim индекс As Integer = ИндексВТаблице(строка)
        ' Если строка - часть составной - сообщает о составной и спрашивает,
        ' удалить составную целиком или только выбранную строку
        Dim открытие As Integer, закрытие As Integer
        ' A row between brackets, or a bracket row itself, belongs to a composite operation.
        If ГраницыСоставной(индекс, открытие, закрытие) Then
            ' A bracket row has no single meaning of its own, so selecting it deletes the whole
            ' group.
            If индекс = открытие OrElse индекс = закрытие Then
                УдалитьСоставнуюОперацию(открытие, закрытие)
                Exit Sub
            End If
            ' The count shown is the inner rows only: close − open − 1.
            Dim ответ As DialogResult =
                MessageBox.Show("Строка входит в СОСТАВНУЮ операцию (" & CStr(закрытие - открытие - 1) & " стр.)." &
                                ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) &
                                "Да — удалить ВСЮ составную операцию;" & ChrW(13) & ChrW(10) &
                                "Нет — удалить ТОЛЬКО выбранную строку;" & ChrW(13) & ChrW(10) &
                                "Отмена — не удалять.",
                                "Удаление операции",
                                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If ответ = DialogResult.Cancel Then Exit Sub
            If ответ = DialogResult.Yes Then
                УдалитьСоставнуюОперацию(открытие, закрытие)
                Exit Sub
            End If
            сложная = False
        End If


        Dim код As String = ""
        If строка.Cells("КодОпер").Value IsNot Nothing Then код = строка.Cells("КодОпер").Value.ToString.Trim()
        ' Checked after the group branch, so a member row is still refused if it has no valid
        ' code.
        If Not ЭтоКодОперации(код) Then
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — удаление невозможно.",
                            "Удаление операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim сумма As String = Convert.ToString(строка.Cells("Сумма").Value)
        Dim текстОп As String = Convert.ToString(строка.Cells("ТекстОперации").Value).Replace(ChrW(10), " ")
        Dim вопрос As String = "Удалить операцию?" & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) &
                "Код:   " & код & ChrW(13) & ChrW(10) &
                "Сумма: " & сумма & ChrW(13) & ChrW(10) & текстОп

        ' Skipped when the user already confirmed deleting this single member row.
        If сложная = True Then
            If MessageBox.Show(вопрос, "Удаление операции",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        End If
        ' Single delete request: "d <code>". The TXA cache is removed only after the server has
        ' not answered with an "E-" error.
        Dim ответ2 As List(Of String) = Запрос_Ответ("d " & код, True, "", "", "")
        Dim строка3 As String = ""
        If ответ2 IsNot Nothing AndAlso ответ2.Count > 1 Then строка3 = ответ2(1)
        ' The same "E-" error convention as the other requests.
        If строка3.StartsWith("E-") Then
            MessageBox.Show("Сервер отказал в удалении:" & ChrW(13) & ChrW(10) & строка3,
                            "Удаление операции", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        УдалитьКэшTXA(код)
        ОбновитьПослеСвоегоИзменения(, строка.Index)
    End Sub

    ''' <summary>
    ''' Confirms and deletes a whole composite given its DataTable bracket rows, clears the TXA
    ''' cache of every row in it, and refreshes with the cursor where the group started.
    ''' </summary>
    Private Sub УдалитьСоставнуюОперацию(открытие As Integer, закрытие As Integer)
        ' Удаление составной как единой операции
        Dim кодОткр As String = Convert.ToString(_журналОперацийDataTable.Rows(открытие)("КодОпер")).Trim()
        Dim кодЗакр As String = Convert.ToString(_журналОперацийDataTable.Rows(закрытие)("КодОпер")).Trim()
        If Not ЭтоКодОперации(кодОткр) OrElse Not ЭтоКодОперации(кодЗакр) Then
            MessageBox.Show("У составной операции не читаются коды открывающей/закрывающей строк — удаление невозможно.",
                            "Удаление составной операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Each inner row is listed in the confirmation as its amount and the first line of its
        ' text.
        Dim строки As New List(Of String)
        For j As Integer = открытие + 1 To закрытие - 1
            Dim текст As String = Convert.ToString(_журналОперацийDataTable.Rows(j)("ТекстОперации"))
            Dim стоп As Integer = текст.IndexOf(ChrW(10))
            If стоп >= 0 Then текст = текст.Substring(0, стоп)
            строки.Add("  " & Convert.ToString(_журналОперацийDataTable.Rows(j)("Сумма")) & "  " & текст.Trim())
        Next
        ' The confirmation shows the bracket codes and one line per inner row.
        If MessageBox.Show("Удалить СОСТАВНУЮ операцию целиком (" & строки.Count & " стр.)?" &
                           ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) &
                           "Коды: " & кодОткр & " … " & кодЗакр & ChrW(13) & ChrW(10) &
                           String.Join(ChrW(13) & ChrW(10), строки),
                           "Удаление составной операции",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' The same "d {open close}" request as the folded-group delete.
        Dim ответ As List(Of String) = Запрос_Ответ("d {" & кодОткр & " " & кодЗакр & "}", True, "", "", "")
        Dim строка As String = ""
        If ответ IsNot Nothing AndAlso ответ.Count > 1 Then строка = ответ(1)
        If строка.StartsWith("E-") Then
            MessageBox.Show("Сервер отказал в удалении:" & ChrW(13) & ChrW(10) & строка,
                            "Удаление составной операции", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Cache files are cleared for the bracket rows and every inner row.
        For i As Integer = открытие To закрытие
            УдалитьКэшTXA(Convert.ToString(_журналОперацийDataTable.Rows(i)("КодОпер")).Trim())
        Next

        ' Converts the «{» table index to a grid index through the current row's offset. For
        ' example, grid row 12 at table row 15 with «{» at 13 gives 12 − (15 − 13) = 10. The
        ' result is never below 0.
        Dim индекс As Integer = 0
        Dim строкаСейчас As DataGridViewRow = _журналОперацийDataGridView.CurrentRow
        ' With no current row the cursor goes back to row 0 after the refresh.
        If строкаСейчас IsNot Nothing Then индекс = Math.Max(0, строкаСейчас.Index - (ИндексВТаблице(строкаСейчас) - открытие))
        ОбновитьПослеСвоегоИзменения(, индекс)
    End Sub

    ''' <summary>
    ''' Gathers the current operation's data and hands it to Main's tree of kinds for rewriting.
    ''' Bracket rows and rows without a single well-formed code are refused.
    ''' </summary>
    Private Sub РедактироватьВыбраннуюОперацию()
        ' Открывает выбранную операцию для перезаписи в редакторе дерева видов.
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim строка As DataGridViewRow = _журналОперацийDataGridView.CurrentRow
        If строка Is Nothing Then Exit Sub
        ' Table index for group detection. Members of a group may be edited one by one.
        Dim индекс As Integer = ИндексВТаблице(строка)

        ' Рамочные строки «{»/«}» составной операции перезаписать нельзя
        Dim открытие As Integer, закрытие As Integer
        ' Only the bracket rows themselves are blocked. A member row goes on to the normal edit.
        If ГраницыСоставной(индекс, открытие, закрытие) Then
            If индекс = открытие OrElse индекс = закрытие Then
                MessageBox.Show("Это рамочная строка «{»/«}» составной операции — у неё нет вида, перезапись невозможна." &
                                ChrW(13) & ChrW(10) & "Перезаписывайте строки-компоненты группы по отдельности.",
                                "Перезапись операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' строка внутри составной перезаписывается как обычная
        End If
        ' Folded summaries end up here with their combined code and are refused.
        Dim код As String = ""
        If строка.Cells("КодОпер").Value IsNot Nothing Then код = строка.Cells("КодОпер").Value.ToString.Trim()
        If Not ЭтоКодОперации(код) Then
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — перезапись невозможна." &
                            ChrW(13) & ChrW(10) & "Групповые/составные операции пока не поддерживаются.",
                            "Перезапись операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Reverses the arrow mapping from ДобавитьОперациюВТаблицу. ↔ and any other text become
        ' "0".
        Dim признакПереходного As String = "0"
        Select Case Convert.ToString(строка.Cells("П").Value).Trim()
            Case ChrW(8593) : признакПереходного = "-1"
            Case ChrW(8595) : признакПереходного = "1"
            Case Else : признакПереходного = "0"
        End Select

        Dim суммаДолларов As String = Convert.ToString(строка.Cells("Сумма").Value)
        Dim текст As String = Convert.ToString(строка.Cells("ТекстОперации").Value)
        Dim описание As String = ""
        ' The description is everything after the first line feed of the display text. A text
        ' without a line feed gives an empty description.
        Dim отступПолн As Integer = текст.IndexOf(ChrW(10))
        If отступПолн >= 0 Then описание = текст.Substring(отступПолн + 1).Trim()

        ' The date takes its year from the start of the period and its month and day from the row.
        Dim мц As Integer = Convert.ToInt32(строка.Cells("Мс").Value)
        Dim дн As Integer = Convert.ToInt32(строка.Cells("Дн").Value)
        ' An impossible date, for example day 30 in month 2, falls back to the start date of the
        ' period.
        Dim дата As Date
        Try
            дата = New Date(ГлобДанные.НачальнаяДата.Year, мц, дн)
        Catch
            дата = ГлобДанные.НачальнаяДата
        End Try

        Dim телоСырое As String = Convert.ToString(строка.Cells("ТелоСырое").Value)
        ' The raw body supplies field values, and Main gets the body itself as well.
        Dim поляЗначения As Dictionary(Of String, String) = РазобратьЗначенияПолей(телоСырое)
        If Main IsNot Nothing Then Main.ОткрытьДеревоВидовДляПравки(код, дата, признакПереходного, суммаДолларов, описание, поляЗначения, телоСырое)
    End Sub

    ''' <summary>
    ''' Returns the row's index in the DataTable whatever the grid's sort or filter, or -1 when the
    ''' row has no bound DataRowView or no table exists.
    ''' </summary>
    Private Function ИндексВТаблице(строка As DataGridViewRow) As Integer
        Dim представление As DataRowView = TryCast(строка.DataBoundItem, DataRowView)
        If представление Is Nothing OrElse _журналОперацийDataTable Is Nothing Then Return -1
        ' IndexOf searches the table, which is linear in the number of rows.
        Return _журналОперацийDataTable.Rows.IndexOf(представление.Row)
    End Function

#End Region

#Region "Поиск в журнале"

    ''' <summary>
    ''' Selecting all lets a new search string replace the old one as soon as the user types.
    ''' </summary>
    Private Sub ФокусНаПоиск()
        If ПоискComboBox Is Nothing Then Exit Sub
        ПоискComboBox.Select()
        ПоискComboBox.Focus()
        ПоискComboBox.SelectAll()
    End Sub

    ''' <summary>Фокус в строках поиска или в строке состояния запроса</summary>
    Private Function ФокусВПанелиПоиска() As Boolean
        ' The status line holding the query counts as part of the panel too, so Esc, Space and
        ' Ctrl+Del there act as they do in the search boxes.
        If ПоискComboBox IsNot Nothing AndAlso ПоискComboBox.Focused Then Return True
        If ПоискComboBox2 IsNot Nothing AndAlso ПоискComboBox2.Focused Then Return True
        Return _строкаЗапросаСостояние IsNot Nothing AndAlso _строкаЗапросаСостояние.ВФокусе
    End Function

    ''' <summary>
    ''' Writes through the copyable status wrapper once Load has created it, and straight to the
    ''' label before that.
    ''' </summary>
    Private Sub ПоказатьСтрокуЗапроса(текст As String)
        If _строкаЗапросаСостояние IsNot Nothing Then
            _строкаЗапросаСостояние.Текст = текст
        Else
            ToolStripStatusLabel1.Text = текст
        End If
    End Sub

    Private Function ЕстьСтрокаПоиска() As Boolean
        ' Проверяет, есть ли непустая строка поиска
        Return ПоискComboBox.Text <> "" OrElse ПоискComboBox2.Text <> ""
    End Function

    ''' <summary>
    ''' Substring test used by step-by-step search. An empty pattern always matches, so in AND mode
    ''' an empty box has no effect.
    ''' </summary>
    Private Function СодержитПоиск(стр As String, что As String) As Boolean
        ' This rule makes AND with one empty box equal to searching with the other box alone.
        If что = "" Then Return True
        If стр Is Nothing Then Return False
        Dim сравнение As StringComparison = StringComparison.OrdinalIgnoreCase
        ' Ordinal comparison when «case sensitive» is checked, ordinal ignoring case otherwise.
        If РегистрCheckBox.Checked Then сравнение = StringComparison.Ordinal
        Return стр.IndexOf(что, сравнение) >= 0
    End Function

    ''' <summary>
    ''' Combines both search boxes for one row's text in the same way the filter combines them.
    ''' </summary>
    Private Function ПодходитПоиску(стр As String) As Boolean
        ' Проверяет соответствие строки строкам поиска с учётом связки И/ИЛИ.
        Dim новПоиск As String = ПоискComboBox.Text
        Dim новПоиск2 As String = ПоискComboBox2.Text
        ' With both boxes empty every row matches.
        If новПоиск = "" AndAlso новПоиск2 = "" Then Return True
        If _связкаПоискаИ Then
            Return СодержитПоиск(стр, новПоиск) AndAlso СодержитПоиск(стр, новПоиск2)
        End If
        ' In OR mode an empty box is left out, since an empty pattern would otherwise match every
        ' row. For example, "аренда" OR "" matches only rows containing "аренда".
        Return (новПоиск <> "" AndAlso СодержитПоиск(стр, новПоиск)) OrElse
               (новПоиск2 <> "" AndAlso СодержитПоиск(стр, новПоиск2))
    End Function

    ''' <summary>
    ''' Search mode drops any filter and moves the cursor to the next match. Filter mode re-applies
    ''' the RowFilter.
    ''' </summary>
    Private Sub ПрименитьПоискЖурнала()
        If _журналОперацийDataTable Is Nothing OrElse _журналОперацийDataGridView Is Nothing Then Exit Sub
        ' Search mode clears the filter first, so a search runs over all rows.
        If ПоискCheckBox.Checked Then
            ПрименитьВыборку(True)
            ИскатьСтроку(True)
        Else
            ПрименитьВыборку(False)
        End If
    End Sub

    ''' <summary>
    ''' Adds a non-empty string to the shared history and to both boxes, with no duplicates.
    ''' </summary>
    Private Sub ЗапомнитьСтрокуПоиска(что As String)
        If что = "" Then Exit Sub
        ' The list lives in ГлобДанные, so other journal windows opened later see the new entry.
        If Not ГлобДанные.СтрокиПоискаЖурнала.Contains(что) Then
            ГлобДанные.СтрокиПоискаЖурнала.Add(что)
        End If
        If Not ПоискComboBox.Items.Contains(что) Then
            ПоискComboBox.Items.Add(что)
        End If
        If Not ПоискComboBox2.Items.Contains(что) Then
            ПоискComboBox2.Items.Add(что)
        End If
    End Sub

    ''' <summary>
    ''' The button saves both strings to history, applies them and returns focus to the grid.
    ''' </summary>
    Private Sub ПоискButton_Click(sender As Object, e As EventArgs) Handles ПоискButton.Click
        ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
        ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
        ПрименитьПоискЖурнала()
        ФокусНаСетку()
    End Sub

    ''' <summary>
    ''' Toggles AND/OR, saves the choice and re-runs search or filter from the top.
    ''' </summary>
    Private Sub СвязкаButton_Click(sender As Object, e As EventArgs) Handles СвязкаButton.Click
        _связкаПоискаИ = Not _связкаПоискаИ
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        Settings.AddUpdateAppSettings("Связка поиска", If(_связкаПоискаИ, "И", "ИЛИ"))
        ' A changed combination starts the search from row 0 again.
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    ''' <summary>
    ''' Clearing both boxes and applying also removes any filter and resets the search start.
    ''' </summary>
    Private Sub ОчиститьСтрокиПоиска()
        ПоискComboBox.Text = ""
        ПоискComboBox2.Text = ""
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    Private Sub ОчиститьButton_Click(sender As Object, e As EventArgs) Handles ОчиститьButton.Click
        ОчиститьСтрокиПоиска()
        ФокусНаСетку()
    End Sub

    ''' <summary>
    ''' Saves the case option and re-applies search or filter, except while Load is still setting
    ''' the box.
    ''' </summary>
    Private Sub РегистрCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles РегистрCheckBox.CheckedChanged
        If _настройкаПоиска Then Exit Sub
        Settings.AddUpdateAppSettings("Учитывать регистр", If(РегистрCheckBox.Checked, "1", "0"))
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    ''' <summary>
    ''' The caption and the key hint change with the mode. Filter mode has no next/previous keys.
    ''' </summary>
    Private Sub ОбновитьПодсказкуКлавиш()
        ' Надпись и подсказка клавиш зависят от режима: поиск или выборка.
        If _надписьПоиска IsNot Nothing Then _надписьПоиска.Text = ПодписьРежимаПоиска(ПоискCheckBox.Checked)
        If _подсказкаКлавиш IsNot Nothing Then _подсказкаКлавиш.Text =
            If(ПоискCheckBox.Checked, "Ctrl+↓ — далее, Ctrl+↑ — назад, Ctrl+Del — очистить", "Ctrl+Del — очистить")
    End Sub

    ''' <summary>
    ''' The caption and hint follow the checkbox even during Load. Saving and re-searching are
    ''' skipped then.
    ''' </summary>
    Private Sub ПоискCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles ПоискCheckBox.CheckedChanged
        ПоискCheckBox.Text = If(ПоискCheckBox.Checked, "Поиск", "Выборка")
        ОбновитьПодсказкуКлавиш()
        If _настройкаПоиска Then Exit Sub
        ' The CheckState is stored as its numeric value, so Unchecked becomes "0" and Checked "1",
        ' matching what Load compares against.
        Settings.AddUpdateAppSettings("Режим Поиска", ПоискCheckBox.CheckState)
        _номерНайденнойСтроки = 0
        ОчиститьСтатусПоиска()
        ПрименитьПоискЖурнала()
    End Sub

    ''' <summary>
    ''' Enter in a search box saves both strings to history and returns focus to the grid.
    ''' SuppressKeyPress keeps the combo box from handling the key itself.
    ''' </summary>
    Private Sub ПоискComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ПоискComboBox.KeyDown, ПоискComboBox2.KeyDown
        If e.KeyCode = Keys.Enter Then
            ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
            ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
            ФокусНаСетку()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Every edit in either box re-applies search or filter live and highlights the button when any
    ''' text is present.
    ''' </summary>
    Private Sub ПоискComboBox_TextChanged(sender As Object, e As EventArgs) Handles ПоискComboBox.TextChanged, ПоискComboBox2.TextChanged
        If _настройкаПоиска Then Exit Sub
        ' New text means the search should start from the top again.
        _номерНайденнойСтроки = 0
        ПоискButton.BackColor = If(ЕстьСтрокаПоиска(), Color.Gold, Color.LightGray)
        ПрименитьПоискЖурнала()
    End Sub

    ''' <summary>
    ''' Does nothing while no grid exists, for example after an empty result.
    ''' </summary>
    Private Sub ФокусНаСетку()
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        _журналОперацийDataGridView.Select()
        _журналОперацийDataGridView.Focus()
    End Sub

    ''' <summary>
    ''' With снятьОтбор True, or with both boxes empty, the filter is removed and the total is
    ''' shown. Otherwise a LIKE RowFilter is built from both boxes and the shown count is reported.
    ''' </summary>
    Private Sub ПрименитьВыборку(снятьОтбор As Boolean)
        ' Оставляет в журнале только строки, соответствующие поиску.
        If _журналОперацийDataTable Is Nothing Then Exit Sub
        Dim вид As DataView = _журналОперацийDataTable.DefaultView

        ' Search mode passes True. It keeps the search status, because ИскатьСтроку sets it right
        ' afterwards.
        If снятьОтбор OrElse Not ЕстьСтрокаПоиска() Then
            вид.RowFilter = ""
            ПересчитатьВысотуСтрок()
            ToolStripStatusLabel3.Text = "Всего операций: " & _журналОперацийDataTable.Rows.Count.ToString
            ' Only filter mode with empty boxes clears the pink «not found» state here.
            If Not снятьОтбор Then
                ОчиститьСтатусПоиска()
            End If
            Exit Sub
        End If

        ' Чувствительность LIKE к регистру задаёт CaseSensitive таблицы
        _журналОперацийDataTable.CaseSensitive = РегистрCheckBox.Checked
        ' Each box becomes one condition, and an empty box gives "".
        Dim усл1 As String = УсловиеПоВсемКолонкам(ПоискComboBox.Text)
        Dim усл2 As String = УсловиеПоВсемКолонкам(ПоискComboBox2.Text)
        Dim связка As String = If(_связкаПоискаИ, " AND ", " OR ")
        ' A filter expression the DataView rejects is replaced by no filter, so all rows are shown
        ' and no exception reaches the user.
        Try
            If усл1 <> "" AndAlso усл2 <> "" Then
                вид.RowFilter = "(" & усл1 & ")" & связка & "(" & усл2 & ")"
            ElseIf усл1 <> "" Then
                вид.RowFilter = усл1
            Else
                вид.RowFilter = усл2
            End If
        Catch
            вид.RowFilter = ""
        End Try
        ПересчитатьВысотуСтрок()
        ' The count comes from the filtered view and the total from the whole table.
        ToolStripStatusLabel3.Text = "Показано операций: " & CStr(вид.Count) & " из " &
                                     _журналОперацийDataTable.Rows.Count
        ' The pink «not found» state shows when the filter hides every row.
        If вид.Count = 0 Then
            ПоказатьНеНайдено()
            Exit Sub
        End If
        ОчиститьСтатусПоиска()
    End Sub

    ''' <summary>
    ''' Row heights are recalculated after filtering, because visible rows change and wrapped text
    ''' needs new heights.
    ''' </summary>
    Private Sub ПересчитатьВысотуСтрок()
        Dim сетка As DataGridView = _журналОперацийDataGridView
        If сетка Is Nothing OrElse сетка.Rows.Count = 0 Then Exit Sub

        Try
            ' Auto-sizing is switched back on, in case an earlier run left the mode at None.
            If сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None Then
                сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            End If

            ' Above 500 rows only the displayed rows are resized, so large journals stay
            ' responsive.
            If сетка.Rows.Count > 500 Then
                сетка.AutoResizeRows(DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders)
                Exit Sub
            End If

            сетка.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders)

            ' Minimum row height is the font height plus 4 px. For example, a font height of 15
            ' gives 19.
            Dim минВысота As Integer = сетка.Font.Height + 4

            ' Manual heights are set only if some auto-sized row came out shorter than the
            ' minimum.
            Dim надоПравить As Boolean = False
            For Each строка As DataGridViewRow In сетка.Rows
                If строка.Height < минВысота Then
                    надоПравить = True
                    Exit For
                End If
            Next
            If Not надоПравить Then Exit Sub

            сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            ' With auto-sizing off, each row gets the larger of its preferred height and the
            ' minimum.
            For Each строка As DataGridViewRow In сетка.Rows
                Dim предпочтительная As Integer = _
                    строка.GetPreferredHeight(строка.Index, DataGridViewAutoSizeRowMode.AllCellsExceptHeader, True)
                строка.Height = Math.Max(минВысота, предпочтительная)
            Next
        Catch
            ' Неправильная раскладка в момент пересчёта - не вызывает вылет
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataView LIKE condition that matches the pattern anywhere, either in the computed
    ''' column or in any of seven columns joined with OR. П and ТелоСырое are not searched.
    ''' </summary>
    Private Function УсловиеПоВсемКолонкам(образец As String) As String
        If образец = "" Then Return ""
        Dim экран As String = ЭкранироватьLike(образец)

        ' One comparison on the computed column instead of seven.
        If _естьКолонкаСклейки Then
            Return "[СтрокаПоиска] LIKE '*" & экран & "*'"
        End If

        ' Fallback when the computed column could not be created.
        Dim колонки() As String = {"ТекстОперации", "Сумма", "Польз", "ДатаВремя", "КодОпер", "Мс", "Дн"}
        Dim части As New List(Of String)
        For Each колонка In колонки
            части.Add("[" & колонка & "] LIKE '*" & экран & "*'")
        Next
        Return String.Join(" OR ", части)
    End Function

    ''' <summary>
    ''' Wrapping %, * and [ in brackets turns them into literal characters in a DataColumn LIKE
    ''' pattern. For example, "50%" becomes "50[%]".
    ''' </summary>
    Private Shared Function ЭкранироватьLike(s As String) As String
        ' Экранирует спецсимволы шаблона LIKE и кавычки
        Dim строитель As New StringBuilder
        For Each знак As Char In s
            Select Case знак
                ' These characters have a wildcard meaning in a LIKE pattern.
                Case "%"c, "*"c, "["c
                    строитель.Append("["c).Append(знак).Append("]"c)
                ' A doubled quote keeps the pattern inside its quoted string literal. For example,
                ' "d'x" becomes "d''x".
                Case "'"c
                    строитель.Append("''")
                Case Else
                    строитель.Append(знак)
            End Select
        Next
        Return строитель.ToString()
    End Function

    ''' <summary>
    ''' Step-by-step search with wrap-around. Downward it continues from the row after the last hit,
    ''' whatever row the user has moved to since; upward it starts one row above the current row.
    ''' </summary>
    Private Sub ИскатьСтроку(Optional вниз As Boolean = True)
        ' Ищет следующее и предыдущее совпадение подстроки.
        ' Начинает с номера строки, следующей за найденной прежде (чтобы Ctrl+Down
        ' возвращал не ту же самую строку, а следующую).
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim всего As Integer = _журналОперацийDataGridView.Rows.Count
        If всего = 0 Then Exit Sub
        If Not ЕстьСтрокаПоиска() Then
            ОчиститьСтатусПоиска()
            Exit Sub
        End If

        ' The step is +1 downward and -1 upward.
        Dim шаг As Integer = If(вниз, 1, -1)
        Dim начало As Integer

        ' _номерНайденнойСтроки is already one past the previous hit. Values out of range restart
        ' at row 0.
        If вниз Then
            начало = _номерНайденнойСтроки
            If начало < 0 OrElse начало >= всего Then начало = 0
        Else
            начало = -1
            If _журналОперацийDataGridView.CurrentRow IsNot Nothing Then
                начало = _журналОперацийDataGridView.CurrentRow.Index - 1
            End If
            ' Above the first row the search wraps to the last row.
            If начало < 0 Then начало = всего - 1
        End If

        ' At most one full pass, so a search with no match ends.
        For d As Integer = 0 To всего - 1
            ' Modular wrap. For example, with 10 rows, start 8 and step 1, d = 0…9 visits 8, 9, 0
            ' … 7. With start 2 and step -1, d = 5 gives ((−3) mod 10 + 10) mod 10 = 7.
            Dim i As Integer = ((начало + шаг * d) Mod всего + всего) Mod всего
            If ПодходитПоиску(ТекстСтрокиЖурнала(_журналОперацийDataGridView.Rows(i))) Then
                ПерейтиКСтрокеЖурнала(i)
                ' The next downward search starts after this hit.
                _номерНайденнойСтроки = i + 1
                ОчиститьСтатусПоиска()
                Exit Sub
            End If
        Next
        ' After a failed pass the next downward search starts from row 0.
        _номерНайденнойСтроки = 0
        ПоказатьНеНайдено()
    End Sub

    ''' <summary>
    ''' Joins the row's searchable fields with spaces for ПодходитПоиску, reading the bound DataRow
    ''' so sorting does not matter.
    ''' </summary>
    Private Shared Function ТекстСтрокиЖурнала(строка As DataGridViewRow) As String
        Dim представление As DataRowView = TryCast(строка.DataBoundItem, DataRowView)
        If представление Is Nothing Then Return ""
        ' The same seven columns the filter uses when the computed column is missing.
        Dim колонки() As String = {"Мс", "Дн", "Сумма", "ТекстОперации", "Польз", "ДатаВремя", "КодОпер"}
        Dim строитель As New StringBuilder
        For Each колонка In колонки
            строитель.Append(Convert.ToString(представление.Row(колонка))).Append(" "c)
        Next
        Return строитель.ToString()
    End Function

    ''' <summary>
    ''' Only a box that has text turns pink.
    ''' </summary>
    Private Sub ПоказатьНеНайдено()
        СтатусПоискаToolStripStatusLabel.Text = "Строка не найдена"
        If ПоискComboBox.Text <> "" Then ПоискComboBox.BackColor = Color.LightPink
        If ПоискComboBox2.Text <> "" Then ПоискComboBox2.BackColor = Color.LightPink
    End Sub

    ''' <summary>
    ''' Resets both boxes to the theme's field colour, whatever state they were in.
    ''' </summary>
    Private Sub ОчиститьСтатусПоиска()
        СтатусПоискаToolStripStatusLabel.Text = ""
        ПоискComboBox.BackColor = Оформление.ЦветПоля
        ПоискComboBox2.BackColor = Оформление.ЦветПоля
    End Sub

#End Region

#Region "Экспорт Журнала Операций в текст - для сохранения отчёта"

    ''' <summary>
    ''' Reads named field values from a raw body. A field appears as an empty segment followed by
    ''' its name and value. For example, "x··A·1··B·2" splits into x, "", A, 1, "", B, 2 and gives
    ''' A=1, B=2.
    ''' </summary>
    Private Shared Function РазобратьЗначенияПолей(сыроеТело As String) As Dictionary(Of String, String)
        Dim поля As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If String.IsNullOrEmpty(сыроеТело) Then Return поля
        ' Splits on «·» only, so the «···» marker becomes empty segments.
        Dim сег() As String = сыроеТело.Split("·"c)
        ' Stops two segments before the end, so z+1 and z+2 always exist.
        For z As Integer = 0 To сег.Length - 3
            If сег(z) = "" Then
                Dim имяПоля As String = сег(z + 1)
                ' Names that begin with U+25A0 are skipped. A repeated name keeps its last value.
                If имяПоля <> "" AndAlso AscW(имяПоля(0)) <> &H25A0 Then
                    поля(имяПоля) = сег(z + 2)
                End If
            End If
        Next
        Return поля
    End Function

    ''' <summary>
    ''' Builds fixed-width text lines of at most 79 characters for saving the journal, two blocks
    ''' per operation: a header with day, month, amount and raw body segments, then the description
    ''' with user, date/time and code at the right edge.
    ''' </summary>
    Public Function СтрокиДляЭкспорта() As List(Of String)
        ' Строит список строк для сохранения в текстовый файл.
        Dim форматПоля As New String(" "c, 23)
        Dim строки As New List(Of String)
        If _журналОперацийDataTable Is Nothing Then Return строки
        ' Walks the DefaultView, so the current filter and sort decide which rows are exported and
        ' in what order.
        For Each pow As DataRowView In _журналОперацийDataTable.DefaultView
            Dim строка As DataRow = pow.Row

            ' 1. Начало отчета - день, месяц,  сумма, нач.коды
            Dim дн As String = Convert.ToString(строка("Дн")).Trim()
            Dim мс As String = Convert.ToString(строка("Мс")).Trim()
            Dim сумма As String = Convert.ToString(строка("Сумма")).Trim()
            Dim суммаЧисло As Decimal
            ' Zero or unparsable amounts print as blanks, for example on bracket rows.
            If Not Decimal.TryParse(сумма, NumberStyles.Number, CultureInfo.InvariantCulture, суммаЧисло) _
               OrElse суммаЧисло = Decimal.Zero Then сумма = ""
            ' The header is 22 characters wide: day and month padded to 2 and the amount
            ' right-aligned in 16.
            Dim пощада As String = дн.PadLeft(2) & " " & мс.PadLeft(2) & " " & сумма.PadLeft(16)

            ' The raw body's «·» segments are added one by one with spaces. A segment that would
            ' pass column 79 starts a new line indented 23 spaces. For example, a 22-character
            ' header plus a 50-character segment reaches 73 and stays on the same line.
            For Each сег As String In Convert.ToString(строка("ТелоСырое")).Split("·"c)
                сег = сег.Trim()
                If сег = "" Then Continue For
                ' Length is counted in characters, so the 79 limit applies to the text as written.
                If пощада.Length + 1 + сег.Length <= 79 Then
                    пощада = пощада & " " & сег
                Else
                    строки.Add(пощада)
                    пощада = форматПоля & сег
                End If
            Next
            строки.Add(пощада)

            ' 2. Текст операции - вторая и следующие строки. Пользователь и ДатаВремя
            Dim текстОперации As String = Convert.ToString(строка("ТекстОперации"))
            ' The description is the part of the display text after its first line feed, the same
            ' split the edit path uses.
            Dim описание As String = ""
            Dim разделитель As Integer = текстОперации.IndexOf(ChrW(10))
            If разделитель >= 0 Then описание = текстОперации.Substring(разделитель + 1).Trim()
            ' User, date/time and code go at the right edge of the second line.
            Dim пользДата As String = Convert.ToString(строка("Польз")).Trim() & " " &
                                      Convert.ToString(строка("ДатаВремя")).Trim() & " " &
                                      Convert.ToString(строка("КодОпер")).Trim()

            пощада = форматПоля & описание & " "
            ' Padding right-aligns user, date and code to end at column 79. For example, with a
            ' 30-character tail the description part is padded to 49. A longer description is not
            ' padded, and the tail follows it directly.
            If пощада.Length < 79 - пользДата.Length Then _
                пощада = пощада.PadRight(79 - пользДата.Length)
            строки.Add(пощада & пользДата)
        Next
        Return строки
    End Function
#End Region
End Class
