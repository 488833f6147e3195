Imports System.Drawing
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' The journal window. Its server request is normalised on Load, then fetched on a background
''' worker and parsed into _журналОперацийDataTable.
''' </summary>
Public Class ЖурОпераций
    ''' <summary>
    ''' Set before the window is shown. Load normalises it, and DoWork reads it on the worker
    ''' thread.
    ''' </summary>
    Public ЗапросДляЖурОпер As String

    ''' <summary>
    ''' Приводит запрос журнала операций к единому виду:
    ''' - пустой запрос заменяется общим запросом " J O";
    ''' - отдельные маркеры « {», « }» убираются;
    ''' - если в запросе нет маркера « O», он вставляется после первой буквы.
    ''' </summary>
    Public Shared Function ЗапросЖурнала(ByVal запрос As String) As String
        Dim res As String = If(запрос, "").Trim()
        If res = "" Then Return "J O"  ' вход в окно без запроса — общий список операций
        ' A standalone "{" or "}" is removed together with the whitespace before it. The
        ' whitespace after it stays, so "J 5 { X" becomes "J 5 X".
        res = Regex.Replace(res, "\s[{}](?=\s|$)", "")    ' маркеры « {»/« }» убираем
        ' " O" counts only as its own token, in either case, so "J OX" does not count.
        If Not Regex.IsMatch(res, "\sO(\s|$)", RegexOptions.IgnoreCase) Then
            ' The marker goes after the first character, so "J 5" becomes "J O 5". res is not
            ' empty here, so Substring(0, 1) is valid.
            res = res.Substring(0, 1) & " O" & res.Substring(1)  ' добавляем маркер « O»
        End If

        Return res
    End Function

    ''' <summary>
    ''' Перехват случайного повтора операции при вводе одной строки «O ».
    ''' Перед записью ищет в открытых журналах операцию с той же датой (MC/DC),
    ''' той же суммой и тем же телом, записанную не позже десяти минут назад.
    ''' Если такая есть — спрашивает пользователя. Возвращает True — записывать
    ''' (похожих нет или пользователь решил записать ещё одну).
    ''' </summary>
    Public Shared Function МожноЗаписатьНовую(ByVal владелец As IWin32Window, ByVal директива As String) As Boolean
        Dim похожая = ПохожаяОперация(директива)
        If похожая Is Nothing Then Return True
        ' The default button is "No", so a stray Enter on the question does not write the repeat.
        Return MessageBox.Show(владелец,
            "Похоже на повтор: операция " & похожая & " — та же дата, сумма и счета." &
            vbCrLf & vbCrLf & "Записать ещё одну?",
            "Возможен повтор операции", MessageBoxButtons.YesNo,
            MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Поиск уже записанной похожей операции в открытых журналах: код и время той,
    ''' что с той же датой (MC/DC), той же суммой и телом (блок до первого «···»)
    ''' записана не позже десяти минут назад; иначе Nothing.
    ''' </summary>
    Friend Shared Function ПохожаяОперация(ByVal директива As String) As String
        ' Multi-line directives and anything not starting with "O " are never checked. They count
        ' as no match, so the caller writes them.
        If String.IsNullOrEmpty(директива) OrElse директива.Contains(vbLf) _
            OrElse Not директива.StartsWith("O ", StringComparison.Ordinal) Then Return Nothing
        Dim sep As Char = "·"c
        Dim iHdr = директива.IndexOf(sep)
        If iHdr < 0 Then Return Nothing
        Dim mc As Integer = 0, dc As Integer = 0, sum As Decimal = 0
        ' These are the header tokens between "O " and the first "·". The text starts with "O ",
        ' so the first "·" cannot sit before index 2 and the length is never negative.
        For Each part In директива.Substring(2, iHdr - 2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If part.StartsWith("KEY=") Then Return Nothing       ' директива с KEY= на повтор не проверяется
            If part.StartsWith("DC=") Then
                Integer.TryParse(part.Substring(3), dc)
            ElseIf part.StartsWith("MC=") Then
                Integer.TryParse(part.Substring(3), mc)
            ElseIf Not part.Contains("=") Then              ' токен шапки без «=» — сумма
                ' Every token without "=" is read as the sum, and the last one wins. A failed
                ' parse sets sum to 0.
                Decimal.TryParse(part, NumberStyles.Any, CultureInfo.InvariantCulture, sum)
            End If
        Next
        ' Integer.TryParse leaves 0 on failure, so a header without a readable month or day is
        ' never matched.
        If mc = 0 OrElse dc = 0 Then Return Nothing
        Dim rest = директива.Substring(iHdr + 1)
        Dim iSer = rest.IndexOf(New String(sep, 3))
        ' Only the body before the first "···" is compared. Comment, user, stamp and code after it
        ' are ignored.
        Dim body = НормТело(If(iSer >= 0, rest.Substring(0, iSer), rest))  ' всё после первого «···» в сравнение не берётся
        Dim now = DateTime.Now
        ' Only open journal windows with a loaded table are searched. A repeat is found only if
        ' one of them lists it.
        For Each f As Form In Main.MdiChildren
            Dim жо As ЖурОпераций = TryCast(f, ЖурОпераций)
            If жо Is Nothing OrElse жо.IsDisposed OrElse жо._журналОперацийDataTable Is Nothing Then Continue For
            For Each dr As DataRow In жо._журналОперацийDataTable.Rows
                ' Мс and Дн are stored as text, so the comparison uses the ToString form of mc and
                ' dc. A header "MC=03" matches a row holding "3".
                If Convert.ToString(dr("Мс")).Trim = mc.ToString() AndAlso
                   Convert.ToString(dr("Дн")).Trim = dc.ToString() Then
                    Dim drSum As Decimal = 0
                    Decimal.TryParse(Convert.ToString(dr("Сумма")), NumberStyles.Any, CultureInfo.InvariantCulture, drSum)
                    If drSum = sum AndAlso НормТело(Convert.ToString(dr("ТелоСырое"))) = body Then
                        Dim written As DateTime
                        ' The stamp carries no year, so the current year is assumed. A stamp from
                        ' the previous year then reads as a date in this one and falls outside the
                        ' window.
                        If ВремяШтампа(Convert.ToString(dr("ДатаВремя")), now.Year, written) Then
                            Dim gap = (now - written).TotalMinutes
                            ' A gap down to -1 minute still counts, which allows a stamp slightly
                            ' ahead of the local clock. The upper bound includes МинутПовтора
                            ' itself. The first match found is returned.
                            If gap >= -1 AndAlso gap <= МинутПовтора Then Return Convert.ToString(dr("КодОпер")).Trim() & ", записана в " & written.ToString("HH:mm")
                        End If
                    End If
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Тело операции в виде для сравнения: блоки через «·», у блоков вида
    ''' («■…») остаётся только первое слово.
    ''' </summary>
    Private Shared Function НормТело(ByVal тело As String) As String
        Dim sep As Char = "·"c
        ' Trailing separators are removed before splitting, so "a·b·" and "a·b" compare equal.
        Dim blocks = (If(тело, "").Trim().TrimEnd(sep)).Split(sep)
        For i = 0 To blocks.Length - 1
            ' A block that is just "■" (length 1) is kept as it is.
            If blocks(i).Length > 1 AndAlso blocks(i)(0) = ChrW(9632) Then blocks(i) = ChrW(9632) & ДеревоВидов.ПервоеСлово(blocks(i).Substring(1).Trim())
        Next

        Return String.Join(CStr(sep), blocks)
    End Function

    ''' <summary>
    ''' Время штампа «ddMMHHmmss» в привязке к году. Возвращает False,
    ''' если штамп укороченный или не разбирается.
    ''' </summary>
    Private Shared Function ВремяШтампа(ByVal штамп As String, ByVal год As Integer, ByRef когда As DateTime) As Boolean
        Dim stamp As String = If(штамп, "").Trim()
        ' Anything after the tenth character is ignored. Because the year is supplied from
        ' outside, a 29 February stamp fails in a non-leap year and its row is skipped.
        If stamp.Length < 10 Then Return False

        Return DateTime.TryParseExact(stamp.Substring(0, 10) & год.ToString("0000"), "ddMMHHmmssyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, когда)
    End Function

#Region "Работа с запросом Журнала Операций"

    Private Const МинутПовтора As Integer = 10 ' окно перехвата случайного повтора

#End Region

    Private Const РазмерШрифта As Integer = 8
    'Переменные-поля
    Private _парамИсхЗапроса As String()
    Private _начСтрокаЗапроса As String
    ''' <summary>
    ''' Filled on the worker thread and read in RunWorkerCompleted. It is Nothing after a failed
    ''' load.
    ''' </summary>
    Private _массивСтрокОтвета As New List(Of String)

    Private WithEvents _reqBackgrWorker As BackgroundWorker

#Region "Работа с таблицами и элементами на форме "

    Private WithEvents _журналОперацийListView As ListView
    Private WithEvents _журналОперацийDataGridView As DataGridView
    Private WithEvents _журналОперацийDataTable As DataTable  ' таблица Журнала операций

    Private _связкаПоискаИ As Boolean = True ' строки поиска соединены связкой И (иначе ИЛИ)
    Private _номерНайденнойСтроки As Integer = 0 ' с какой строки Сетки искать следующую

    Private _подсказкаКлавиш As Label 'подсказка по клавишам поиска (Ctrl+↓/↑)
    Private _надписьПоиска As Label   ' текущий режим панели поиска/выборки

    Private _естьКолонкаСклейки As Boolean = False ' «СтрокаПоиска» в таблице есть
    ''' <summary>
    ''' Starts True so that the designer's Checked = True and the restore in Load neither write
    ''' settings nor run a search. Load clears it.
    ''' </summary>
    Private _настройкаПоиска As Boolean = True ' идёт программная настройка чекбоксов, их CheckedChanged молчит
    Private _своёИзменение As Boolean = False ' список операций меняем сами — реакция на собственное изменение не нужна
    Private _позКод As String = "" ' куда вернуться после обновления: код выбранной операции...
    Private _позИндекс As Integer = -1 '...или индекс строки, если операции с таким кодом уже нет

    Private _строкаЗапросаСостояние As КопируемаяСтрокаСостояния = Nothing

    Private ReadOnly _шириныКолонок As New Dictionary(Of String, Integer) 'ручные ширины пользователя (имя колонки → ширина)
    Private ReadOnly _кодыСвёрнутых As New Dictionary(Of String, List(Of String)) 'коды всех строк свёрнутой группы по коду её строки
    Private _ширинаОтПрограммы As Boolean = False 'идёт расстановка ширин, ColumnWidthChanged сейчас — от программы
    Private Const КандидатовШирины As Integer = 8 'сколько самых длинных значений смотрим на колонку
    Private Const ЗапасШирины As Integer = 14 'запас к расчёту ширины по длине

#End Region

#Region "перебивка, удаление, возврат"

    Private Const ПомнитьУдалённых As Integer = 20 ' сколько удалённых операций «Вернуть» помнит в этом сеансе

    ''' <summary>Снимок строки операции перед удалением — для возвращения через окно полей операции.</summary>
    Friend NotInheritable Class УдалённаяОперация
        Public Код, Сумма, Тело, Коммент As String
        Public Месяц, День As Integer
        Public Позиция As String
    End Class

    ''' <summary>
    ''' Shared, so Ctrl+Z in any journal window returns the latest deletion made in any of them.
    ''' </summary>
    Private Shared ReadOnly _удалённые As New List(Of УдалённаяОперация) ' удалённые в этом сеансе; общие для всех журналов

    Public Const ПодсказкаДействийЖурнала As String = "Enter-перебить · Shift+Enter-изм поля · Ins-копия · Del-удалить · Ctrl+Z-вернуть удал · F6-проводки · F4-док · F7-новая"

#End Region

    Private _данныеУстарели As Boolean

    ''' <summary>
    ''' форма Журнала Операций
    ''' </summary>
    Public Sub New()
        ' Этот вызов требуется конструктору форм Windows Forms.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
    End Sub

    Private Sub ЖурОпер_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ЗапросДляЖурОпер = ЗапросЖурнала(ЗапросДляЖурОпер)
        Icon = ЗначкиОкон.ЗначокЖурнала()

        ' Created before ПоказатьСтрокуЗапроса, so the request text goes through it.
        _строкаЗапросаСостояние = New КопируемаяСтрокаСостояния(ToolStripStatusLabel1)

        If Main.РежимВоВесьЭкран Then ' в режиме полного экрана все дочерние во весь экран
            WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then 'уже есть обычные дочерние окна — стандартный размер
            Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then 'развёртывание дочерних окон выключено — стандартный размер
            Size = Main.РазмерДочернегоПоУмолчанию()
        Else      'иначе — новое окно на весь экран
            WindowState = FormWindowState.Maximized
        End If

        Font = My.Settings.ШрифтЖурнала ' шрифт окна Журнала — из настроек

        ПанельПоиска.Font = New Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point, CType(204, Byte))

        МодульФункций.ПодогнатьПанельПоиска(ПанельПоиска)

        _надписьПоиска = МодульФункций.ДобавитьНадписьПоиска(ПанельПоиска)

        _подсказкаКлавиш = МодульФункций.ДобавитьПодсказкуПоиска(ПанельПоиска)
        ДобавитьПодсказкуДействий()

        _настройкаПоиска = True
        ' A missing or empty setting counts as search mode. ПоискCheckBox_CheckedChanged stores
        ' CheckState as "1" or "0".
        If Settings.ReadSetting("Режим Поиска") <> "0" Then ' последний режим поиска берём из настроек
            ПоискCheckBox.Text = "Поиск"
            ПоискCheckBox.CheckState = CheckState.Checked
        Else
            ПоискCheckBox.Text = "Выборка"
            ПоискCheckBox.CheckState = CheckState.Unchecked
        End If
        РегистрCheckBox.Checked = Settings.ReadSetting("Учитывать регистр") = "1"
        ' Any value other than "ИЛИ" gives the AND link.
        _связкаПоискаИ = Settings.ReadSetting("Связка поиска") <> "ИЛИ"
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        _настройкаПоиска = False
        ОбновитьПодсказкуКлавиш()

        ' Заполнение списков ранее введёнными строками поиска
        For i = 0 To ГлобДанные.СтрокиПоискаЖурнала.Count - 1
            ПоискComboBox.Items.Add(ГлобДанные.СтрокиПоискаЖурнала(i))
            ПоискComboBox2.Items.Add(ГлобДанные.СтрокиПоискаЖурнала(i))
        Next
        ПоискButton.BackColor = If(ЕстьСтрокаПоиска(), Color.Gold, Color.LightGray)

        Text = "Журнал операций:" & ЗапросДляЖурОпер & ";   с " & ГлобДанные.НачальнаяДата & " по " & ГлобДанные.КонечнаяДата
        ПоказатьСтрокуЗапроса("Запрос:" & ЗапросДляЖурОпер)
        ToolStripStatusLabel2.Text = "Обновляется ..."
        ToolStripStatusLabel2.BackColor = Color.Gold

        ' Shown before the worker starts, so the window is visible while the server answers.
        Me.Show()
        AddHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело
        ' The worker exists only from here on. Обновить returns while it is Nothing.
        _reqBackgrWorker = New BackgroundWorker()
        _reqBackgrWorker.RunWorkerAsync() ' Это вызовет событие dowork
        ' Both handlers are removed again in FormClosed.
        AddHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился ' при изменении Upti1 в строке статуса появится сообщение
    End Sub

    Public Sub Обновить()
        ' A refresh asked for while one is running is dropped, not queued.
        If _reqBackgrWorker Is Nothing OrElse _reqBackgrWorker.IsBusy Then Return
        ' A position already set by ОбновитьПослеСвоегоИзменения is kept. Only otherwise is the
        ' current row taken.
        If _позКод = "" AndAlso _позИндекс = -1 AndAlso _журналОперацийDataGridView IsNot Nothing AndAlso
           _журналОперацийDataGridView.CurrentRow IsNot Nothing Then
            _позКод = Convert.ToString(_журналОперацийDataGridView.CurrentRow.Cells("КодОпер").Value).Trim()
            _позИндекс = _журналОперацийDataGridView.CurrentRow.Index
        End If

        ToolStripStatusLabel2.Text = "Обновляется ..."
        ToolStripStatusLabel2.BackColor = Color.Gold
        _reqBackgrWorker.RunWorkerAsync() ' Это вызовет событие dowork
    End Sub

    ' обновление после своего изменения списка с возвращением на изменённую строку
    Public Sub ОбновитьПослеСвоегоИзменения(Optional ByVal кодОперации As String = "", Optional ByVal индексСтроки As Integer = -1)
        _позКод = If(кодОперации, "").Trim()
        _позИндекс = индексСтроки
        ' The flag is consumed by the next Upti1_Изменился call, whichever change that call
        ' reports.
        _своёИзменение = True  ' своё же изменение отслеживать не надо
        Обновить()
    End Sub

    Public Sub ПрименитьОформление()
        Font = My.Settings.ШрифтЖурнала
        If _журналОперацийDataGridView IsNot Nothing Then
            _журналОперацийDataGridView.Font = My.Settings.ШрифтЖурнала
            ' Mono takes the cell font from the cell styles, not from the grid's Font.
            _журналОперацийDataGridView.DefaultCellStyle.Font = My.Settings.ШрифтЖурнала
            _журналОперацийDataGridView.ColumnHeadersDefaultCellStyle.Font = My.Settings.ШрифтЖурнала
            ' The widths were measured in the old font.
            НастроитьКолонкиЖурнала()
        End If
        МодульФункций.ПодогнатьПанельПоиска(ПанельПоиска)
    End Sub

    Private Sub ReqBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles _reqBackgrWorker.DoWork
        ' Runs on the worker thread and must not touch controls. An exception lands in e.Error of
        ' RunWorkerCompleted.
        _массивСтрокОтвета = Запрос_Ответ(ЗапросДляЖурОпер, False, "", "", "", Nothing)
    End Sub

    Private Sub ЖурОпераций_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        RemoveHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился
        RemoveHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело

        ' Only runs when the first answer line named a file. Delete failures are ignored.
        If _парамИсхЗапроса IsNot Nothing AndAlso _парамИсхЗапроса.Length >= 2 AndAlso _парамИсхЗапроса(1) <> "" Then
            Try
                Dim ФайлОтвета As String = ГлобДанные.КатОбмена & _парамИсхЗапроса(1)
                If IO.File.Exists(ФайлОтвета) Then IO.File.Delete(ФайлОтвета)
            Catch
            End Try
        End If
    End Sub

    Private Sub ReqBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles _reqBackgrWorker.RunWorkerCompleted
        ' On an error or an empty answer, ТаблицаЖурнала gets Nothing and closes the window.
        If e.Error IsNot Nothing OrElse _массивСтрокОтвета Is Nothing OrElse _массивСтрокОтвета.Count = 0 Then
            If e.Error IsNot Nothing Then Уведомления.Показать("Журнал не получен: " & e.Error.Message, "Журнал операций", Уведомления.ВидУведомления.Внимание, 10000)
            _массивСтрокОтвета = Nothing
            ТаблицаЖурнала()
            Return
        End If
        ' разбор ответа
        _парамИсхЗапроса = _массивСтрокОтвета(0).Split(";"c)
        Text = "Журнал Операций:" & _парамИсхЗапроса(0) & ";  с " & ГлобДанные.НачальнаяДата & " по " & ГлобДанные.КонечнаяДата
        ПоказатьСтрокуЗапроса("Запрос:" & _парамИсхЗапроса(0) & ";   Файл ответа:" & _парамИсхЗапроса(1))
        _начСтрокаЗапроса = _парамИсхЗапроса(0)

        ToolStripStatusLabel2.Text = ""
        ToolStripStatusLabel2.BackColor = Color.LightGray
        ' The stale flag is cleared only after a successful answer.
        _данныеУстарели = False
        ТаблицаЖурнала()
    End Sub

    ''' <summary>
    ''' Формирование таблицы с данными для отображения в Журнале операций
    ''' </summary>
    Private Sub ТаблицаЖурнала()

        If _массивСтрокОтвета Is Nothing OrElse _массивСтрокОтвета.Count < 2 Then
            ' Отчет пуст - нет данных - закрываем форму
            Try
                ' Close is deferred until the current handler has returned. BeginInvoke throws
                ' once the handle is gone, hence the empty Catch.
                BeginInvoke(CType(Sub() Me.Close(), MethodInvoker)) ' закрываем окно после выхода из обработчика
            Catch
            End Try
            Exit Sub
        End If

        ' Если вторая строка ответа начинается с «O », строки журнала идут с неё;
        ' иначе вторая строка — заголовок, а строки журнала идут с третьей.
        Dim одна = _массивСтрокОтвета.Count > 1 AndAlso _массивСтрокОтвета(1).StartsWith("O ")
        Dim nStart = If(одна, 1, 2)
        ' Reached only when the second line is a title and nothing follows it.
        If _массивСтрокОтвета.Count <= nStart Then
            ' Сервер не прислал строк журнала — показываем его ответ
            Dim omsg = If(_массивСтрокОтвета.Count > 1, _массивСтрокОтвета(1), "(пустой ответ)")
            MessageBox.Show("Сервер не вернул список операций." & Environment.NewLine &
                "Запрос: " & _начСтрокаЗапроса & Environment.NewLine &
                "Ответ: " & ТекстОшибкиСервера(omsg), "Журнал операций", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Формируем таблицу для отображения Журнала Операций
        _журналОперацийDataTable = New DataTable
        ' Columns are added untyped, so every value is stored as text.
        _журналОперацийDataTable.Columns.Add("Мс")
        _журналОперацийDataTable.Columns.Add("Дн")
        _журналОперацийDataTable.Columns.Add("П")
        _журналОперацийDataTable.Columns.Add("Сумма")
        _журналОперацийDataTable.Columns.Add("ТекстОперации") ' Текст Операции
        _журналОперацийDataTable.Columns.Add("Польз")
        _журналОперацийDataTable.Columns.Add("ДатаВремя")
        _журналОперацийDataTable.Columns.Add("КодОпер")
        _журналОперацийDataTable.Columns.Add("ТелоСырое")
        _журналОперацийDataTable.Columns.Add("КомментСырой") 'исходный комментарий для окна полей операции
        ' Вычисляемая колонка-склейка для поиска; если её добавить не удалось,
        ' выборка строится по отдельным колонкам
        _естьКолонкаСклейки = False
        Try
            ' The expression lists the same columns in the same order as ТекстСтрокиЖурнала, so
            ' selection and search see the same text. П, ТелоСырое and КомментСырой are not
            ' searched. The column is added last, so it does not move ordinals 0 to 9.
            _журналОперацийDataTable.Columns.Add("СтрокаПоиска", GetType(String),
            "ISNULL([Мс],'') + ' ' + ISNULL([Дн],'') + ' ' + ISNULL([Сумма],'') + ' ' + ISNULL([ТекстОперации],'') + " &
            "' ' + ISNULL([Польз],'') + ' ' + ISNULL([ДатаВремя],'') + ' ' + ISNULL([КодОпер],'') + ' '")
            _естьКолонкаСклейки = True
        Catch
            ' колонка не критична — без неё выборка идёт по отдельным колонкам
        End Try

        Dim СтрокаИзТелКомм As String = ""

        'заголовок журнала
        ЗагЖурОперацийToolStripLabel.Text = If(одна,
            "Операция по запросу " & ЗапросДляЖурОпер,
            _массивСтрокОтвета(1))

        ' If the first line is not an operation, the table stays empty and the window shows
        ' "Пустая форма".
        If _массивСтрокОтвета(nStart).StartsWith("O ") Then
            ' Only a line starting with "O " opens an operation. Any other line is glued on after
            ' Trim with no separator. The first line reaches the Else branch because i equals
            ' nStart, and it seeds the buffer.
            For i = nStart To _массивСтрокОтвета.Count - 1
                If _массивСтрокОтвета(i).StartsWith("O ") And i <> nStart Then
                    ДобавитьОперациюВТаблицу(СтрокаИзТелКомм) ' передаем собранную строку в таблицу
                    СтрокаИзТелКомм = _массивСтрокОтвета(i).Trim()
                Else
                    СтрокаИзТелКомм &= _массивСтрокОтвета(i).Trim()
                End If
            Next
            ' The "O " check means an empty buffer is never parsed.
            If СтрокаИзТелКомм.StartsWith("O ") Then ДобавитьОперациюВТаблицу(СтрокаИзТелКомм) ' последняя операция
        End If

        ' Collapsing runs before binding, so search and selection see only the collapsed rows.
        If My.Settings.ОперацииСвернуто Then СвернутьГруппы() ' свёрнутые группы собираем в одну строку до показа

        ЖурналОпераций() ' Формируем и отображаем Журнал Операций

    End Sub

    ''' <summary>
    ''' Свёртывание групповых операций в таблице до одной строки каждая:
    ''' сумма строк группы, текст первой строки, коды первой…последней.
    ''' Строки группы удаляются из таблицы ещё до показа в сетке,
    ''' так что поиск и выборка видят уже свёрнутый вид.
    ''' </summary>
    Private Sub СвернутьГруппы()
        _кодыСвёрнутых.Clear()
        Dim i = 0
        ' Rows.Count is re-read on every pass because each collapsed group removes rows.
        While i < _журналОперацийDataTable.Rows.Count
            If Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim() = "{" Then
                Dim k = -1
                For j = i + 1 To _журналОперацийDataTable.Rows.Count - 1
                    ' The first "}" after the opening row closes the group. An inner "{" is not
                    ' counted.
                    If Convert.ToString(_журналОперацийDataTable.Rows(j)("ТелоСырое")).Trim() = "}" Then
                        k = j
                        Exit For
                    End If
                Next
                ' Without a closing "}" the whole pass stops, so this group and every later one
                ' stay expanded.
                If k = -1 Then Exit While ' закрывающей строки нет — не трогаем
                Dim сумма As Decimal = 0
                For j = i + 1 To k - 1
                    сумма += Decimal.Parse(Convert.ToString(_журналОперацийDataTable.Rows(j)("Сумма")), CultureInfo.InvariantCulture)
                Next
                ' Example: "{" at row 4 and "}" at row 8 give nIn = 3 inner rows. These are summed
                ' and then removed together with the closing row.
                Dim nIn = k - i - 1
                Dim текст As String = ""
                ' With nIn = 0 the text is only the group line, preceded by an empty first line.
                If nIn > 0 Then
                    текст = Convert.ToString(_журналОперацийDataTable.Rows(i + 1)("ТекстОперации"))
                    Dim nl = текст.IndexOf(Chr(10))
                    If nl >= 0 Then текст = текст.Substring(0, nl)
                End If
                текст = текст.Trim() & vbLf & "— Группа { " & nIn & " шт. }"
                Dim dr = _журналОперацийDataTable.Rows(i)
                dr("Сумма") = сумма.ToString(CultureInfo.InvariantCulture)
                dr("ТекстОперации") = текст
                ' "first…last", joined by the single "…" character, is what
                ' УдалитьВыбраннуюОперацию splits on to delete the whole group.
                dr("КодОпер") = Convert.ToString(dr("КодОпер")).Trim() & "…" & Convert.ToString(_журналОперацийDataTable.Rows(k)("КодОпер")).Trim()
                ' "{…}" marks a collapsed row. Deletion, field editing and СнимокОперации all
                ' check for this exact text.
                dr("ТелоСырое") = "{…}"
                _кодыСвёрнутых(Convert.ToString(dr("КодОпер"))) = Enumerable.Range(i, k - i + 1).Select(Function(j) Convert.ToString(_журналОперацийDataTable.Rows(j)("КодОпер")).Trim()).ToList()
                ' Rows are removed from the closing row back up to the first inner row, so no
                ' removal shifts a row still to be removed. Row i stays and becomes the collapsed
                ' row.
                For j = k To i + 1 Step -1
                    _журналОперацийDataTable.Rows.RemoveAt(j)
                Next
            End If
            ' After a collapse, i + 1 is the row that followed the old closing row.
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Разбор строки операции и добавление её в таблицу _журналОперацийDataTable
    ''' </summary>
    ''' <param name="текстСтроки"></param>
    ''' <remarks>Из строки берутся месяц, день, знак суммы, сумма, тело,
    ''' комментарий, пользователь, дата-время и код операции</remarks>
    Private Sub ДобавитьОперациюВТаблицу(ByVal текстСтроки As String)
        ' The value is the two characters after "MC=", trimmed: "MC=3 DC=…" gives "3 " and then 3,
        ' and "MC=12" gives 12. A missing MC= or DC= throws here.
        Dim Мес As Integer = CInt(текстСтроки.Substring(текстСтроки.IndexOf("MC=", StringComparison.Ordinal) + 3, (2)).Trim())
        Dim Ден As Integer = CInt(текстСтроки.Substring(текстСтроки.IndexOf("DC=", StringComparison.Ordinal) + 3, (2)).Trim())
        Dim сим As String = ""
        ' PD=-1 shows "↑", PD=1 shows "↓", and a missing PD= shows "↔". Any other value is shown
        ' as its raw two characters. The edit and snapshot code map the arrows back and treat
        ' everything else as "0".
        If Not текстСтроки.IndexOf("PD=", StringComparison.Ordinal) = -1 Then
            сим = текстСтроки.Substring(текстСтроки.IndexOf("PD=", StringComparison.Ordinal) + 3, (2)).Trim() 'знак суммы
            If сим = "-1" Then
                сим = "↑"
            ElseIf сим = "1" Then
                сим = "↓"
            End If
        Else
            сим = "↔" 'знак суммы - ноль
        End If
        ' Trim(" "c) drops the space before "·", so the last token is the sum and not an empty
        ' string.
        Dim массив = текстСтроки.Substring(0, текстСтроки.IndexOf("·", StringComparison.Ordinal)).Trim(" "c).Split(" "c) 'в этом массиве сумма всегда последний элемент
        Dim sum As Decimal = Decimal.Parse(массив(массив.Count - 1), CultureInfo.InvariantCulture)
        ' Printing again with InvariantCulture drops group separators but keeps the scale, so
        ' "1,250.50" becomes "1250.50". ПохожаяОперация and СвернутьГруппы parse this text back
        ' with InvariantCulture.
        Dim СуммаДецимал As String = sum.ToString(CultureInfo.InvariantCulture)
        Dim СтрТекст As String = текстСтроки.Substring(текстСтроки.IndexOf("·", StringComparison.Ordinal) + 1)
        СтрТекст = СтрТекст.Substring(0, СтрТекст.IndexOf("···", StringComparison.Ordinal)) ' тело операции до «···»
        Dim СырТело = СтрТекст
        Dim КомментСырой As String = текстСтроки.Substring(текстСтроки.IndexOf("···", StringComparison.Ordinal) + 3)

        Dim Подбор As New List(Of String)(КомментСырой.Split("·"c)) ' остаток делим по «·»
        ' удаляем конечные пустые блоки
        While Подбор.Count > 0 AndAlso Подбор(Подбор.Count - 1).Trim() = "" : Подбор.RemoveAt(Подбор.Count - 1) : End While
        ' дополняем до четырёх блоков
        While Подбор.Count < 4 : Подбор.Add("") : End While
        ' последние три блока: пользователь, дата-время, код
        Dim ix = Подбор.Count
        Dim Код = Подбор(ix - 1).Trim()
        Dim ДатаВремя = Подбор(ix - 2)
        Dim Пользоватлеь = Подбор(ix - 3)
        Dim Коммент As String = String.Join("·", Подбор.GetRange(0, ix - 3)) ' всё до них — комментарий
        СтрТекст = СтрТекст & vbLf & Коммент ' добавляем текст комментария с новой строки
        СтрТекст = СтрТекст.Replace("·", " ") ' заменяем в тексте операции все разделители · на пробел

        'Добавляем новую строку
        _журналОперацийDataTable.Rows.Add(Мес, Ден, сим, СуммаДецимал, СтрТекст, Пользоватлеь, ДатаВремя, Код, СырТело, Коммент)
    End Sub

    ''' <summary>
    ''' Формирование и отображение Журнала Операций
    ''' </summary>
    Private Sub ЖурналОпераций()
        ' The grid is disposed but the table stays, so ПохожаяОперация still sees an empty table.
        If _журналОперацийDataTable.Rows.Count = 0 Then ' Пустой журнал
            If _журналОперацийDataGridView IsNot Nothing Then
                ГлавПанельЖурналаОпераций.Controls.Remove(_журналОперацийDataGridView)
                _журналОперацийDataGridView.Dispose()
                _журналОперацийDataGridView = Nothing
            End If
            Text = "Пустая форма"
            _позКод = "" : _позИндекс = -1
            ToolStripStatusLabel3.Text = "Операций не найдено"
            Activate() : Exit Sub
        End If

        If _журналОперацийDataGridView Is Nothing Then СоздатьСеткуЖурнала()
        _журналОперацийDataGridView.SuspendLayout() 'чтобы не мигало
        ' Binding a new table regenerates the columns, so НастроитьКолонкиЖурнала must run after
        ' every binding.
        _журналОперацийDataGridView.DataSource = _журналОперацийDataTable

        НастроитьКолонкиЖурнала()
        _журналОперацийDataGridView.ResumeLayout()
        Оформление.ПерекраситьТаблицу(_журналОперацийDataGridView)

        _журналОперацийDataGridView.Select() ' фокус сетке
        _журналОперацийDataGridView.Focus()

        ВосстановитьПозицию() ' вернуться к операции, с которой ушли
        If ЕстьСтрокаПоиска() AndAlso Not ПоискCheckBox.Checked Then ' Строка поиска не пустая и режим выборки - отфильтруем журнал сразу
            ПрименитьВыборку(False)
            ' ПрименитьВыборку writes the status count itself.
            Return
        End If
        ToolStripStatusLabel3.Text = "Всего операций: " & _журналОперацийDataTable.Rows.Count.ToString()
    End Sub

    ''' <summary>
    ''' создаем сетку таблицы Журнала Операций и её контекстное меню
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
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            .Size = New Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
            ' Mono takes the cell font from the cell styles, set once when the grid is made.
            .DefaultCellStyle.Font = My.Settings.ШрифтЖурнала
            .ColumnHeadersDefaultCellStyle.Font = My.Settings.ШрифтЖурнала

            ' One full row at a time; every action works on CurrentRow.
            _журналОперацийDataGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            .CellBorderStyle = DataGridViewCellBorderStyle.None

            .AllowUserToResizeColumns = True
            .AllowUserToResizeRows = False
            .RowHeadersVisible = False ' заголовки строк убраны
        End With
        AddHandler _журналОперацийDataGridView.ColumnWidthChanged, AddressOf ШиринаКолонкиИзменена
        ' ----------------------------------------- меню правой кнопки ----------------
        Dim контекстноеМеню = New ContextMenuStrip
        ' Key names in the menu texts are labels only. The keys themselves are handled in
        ' ЖурналОпераций_KeyDown.
        Dim itemПеребить As New ToolStripMenuItem("Перебить операцию    Enter")
        AddHandler itemПеребить.Click, AddressOf РедактироватьВыбраннуюОперацию
        контекстноеМеню.Items.Add(itemПеребить)

        Dim itemИзмПоля As New ToolStripMenuItem("Изменить поля    Shift+Enter")
        AddHandler itemИзмПоля.Click, Sub() ИзменитьПоляОперации(False)
        контекстноеМеню.Items.Add(itemИзмПоля)

        Dim itemКопия As New ToolStripMenuItem("Копировать операцию    Ins")
        AddHandler itemКопия.Click, Sub() ИзменитьПоляОперации(True)
        контекстноеМеню.Items.Add(itemКопия)

        Dim itemУдалитьОперацию As New ToolStripMenuItem("Удалить операцию    Del / F8")
        AddHandler itemУдалитьОперацию.Click, AddressOf УдалитьВыбраннуюОперацию
        контекстноеМеню.Items.Add(itemУдалитьОперацию)

        Dim itemПроводки As New ToolStripMenuItem("Проводки операции    F6")
        AddHandler itemПроводки.Click, AddressOf ОткрытьПроводкиОперации
        контекстноеМеню.Items.Add(itemПроводки)

        Dim itemДокумент As New ToolStripMenuItem("Первичный документ    F4")
        AddHandler itemДокумент.Click, AddressOf ОткрытьДокументОперации
        контекстноеМеню.Items.Add(itemДокумент)

        Dim itemНоваяОперация As New ToolStripMenuItem("Новая операция    F7")
        AddHandler itemНоваяОперация.Click, AddressOf ОткрытьВводОперации
        контекстноеМеню.Items.Add(itemНоваяОперация)

        контекстноеМеню.Items.Add(New ToolStripSeparator)
        Dim itemВернутьУдалённую As New ToolStripMenuItem("Вернуть удалённую    Ctrl+Z")
        AddHandler itemВернутьУдалённую.Click, AddressOf ВернутьУдалённую
        контекстноеМеню.Items.Add(itemВернутьУдалённую)

        Dim itemПоискВыборка As New ToolStripMenuItem("Поиск / выборка    F9")
        AddHandler itemПоискВыборка.Click, AddressOf ФокусНаПоиск
        контекстноеМеню.Items.Add(itemПоискВыборка)

        _журналОперацийDataGridView.ContextMenuStrip = контекстноеМеню

    End Sub

    ''' <summary>
    ''' Расстановка колонок таблицы Журнала Операций: вспомогательные
    ''' поля скрываются, текст операции переносится по словам и заполняет
    ''' остаток ширины, остальные колонки получают ширину по самым длинным
    ''' значениям в _журналОперацийDataTable. Ручные ширины пользователя
    ''' берутся из словаря _шириныКолонок.
    ''' </summary>
    Private Sub НастроитьКолонкиЖурнала()
        ' While the flag is set, widths assigned below do not reach _шириныКолонок as manual
        ' widths.
        _ширинаОтПрограммы = True
        Dim режимВысоты = _журналОперацийDataGridView.AutoSizeRowsMode
        ' Row auto-height is off while widths change, so rows are not re-measured after each
        ' column. The mode is restored at the end.
        _журналОперацийDataGridView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        With _журналОперацийDataGridView
            .Columns("ТелоСырое").Visible = False
            .Columns("КомментСырой").Visible = False
            If .Columns.Contains("СтрокаПоиска") Then .Columns("СтрокаПоиска").Visible = False ' техническая колонка для поиска
            ' Columns are addressed by position: 0 Мс, 1 Дн, 2 П, 3 Сумма, 4 ТекстОперации, 5
            ' Польз, 6 ДатаВремя, 7 КодОпер. This depends on the column order in ТаблицаЖурнала.
            .Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            .Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            .Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            .Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopRight
            .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
            ' запрет сортировки столбцов 1–4
            .Columns(1).SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns(2).SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns(3).SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns(4).SortMode = DataGridViewColumnSortMode.NotSortable
            ' Текст Операции: перенос по словам, заполняет оставшуюся ширину
            With .Columns("ТекстОперации")
                .DefaultCellStyle.WrapMode = DataGridViewTriState.True
                .MinimumWidth = 200
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End With

            ' остальные видимые колонки — без переноса, ширина по самому длинному значению
            ' или ручная ширина пользователя из словаря _шириныКолонок
            Dim прижаты As New List(Of DataGridViewColumn)
            For Each column As DataGridViewColumn In .Columns
                If column.Visible AndAlso column IsNot .Columns("ТекстОперации") Then
                    column.DefaultCellStyle.WrapMode = DataGridViewTriState.False
                    column.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    прижаты.Add(column)
                End If
            Next
            Dim причетные = ШириныПоСодержимому(прижаты)
            For Each column In прижаты
                Dim ручная As Integer
                ' A width the user set by hand wins over the computed one.
                column.Width = If(_шириныКолонок.TryGetValue(column.Name, ручная), ручная, причетные(column.Name))
            Next
        End With

        _журналОперацийDataGridView.AutoSizeRowsMode = режимВысоты
        _ширинаОтПрограммы = False
    End Sub

    ''' <summary>
    ''' ширина колонок по самым длинным значениям в строках _журналОперацийDataTable
    ''' </summary>
    Private Function ШириныПоСодержимому(ByVal колонки As List(Of DataGridViewColumn)) As Dictionary(Of String, Integer)
        Dim шириныКолонок As New Dictionary(Of String, Integer)
        If колонки.Count = 0 Then Return шириныКолонок

        ' на колонку несколько кандидатов (КандидатовШирины) — самые длинные по числу знаков значения; ширину меряем по ним
        Dim nК = колонки.Count
        Dim индексИстории(nК - 1) As Integer
        Dim кандидаты(nК - 1)() As String
        For iК = 0 To nК - 1
            индексИстории(iК) = _журналОперацийDataTable.Columns(колонки(iК).Name).Ordinal
            ReDim кандидаты(iК)(КандидатовШирины - 1)
        Next
        ' All table rows are scanned, including rows outside the current filter, so widths do not
        ' change with the selection.
        For Each Строка As DataRow In _журналОперацийDataTable.Rows
            Dim данныеСтроки = Строка.ItemArray
            For iК = 0 To nК - 1
                ' DBNull comes back as Nothing and is skipped, like an empty string.
                Dim значение = TryCast(данныеСтроки(индексИстории(iК)), String)
                If значение Is Nothing OrElse значение.Length = 0 Then Continue For
                Dim списокК = кандидаты(iК)
                ' Keeps the КандидатовШирины longest values per column, in descending length. A
                ' value no longer than the shortest kept one is skipped, so on a tie the earlier
                ' row stays. Example with two slots: lengths 3, 9, 5 leave 9 and 5.
                If списокК(КандидатовШирины - 1) Is Nothing OrElse списокК(КандидатовШирины - 1).Length < значение.Length Then
                    Dim позК = КандидатовШирины - 1
                    Do While позК > 0 AndAlso (списокК(позК - 1) Is Nothing OrElse списокК(позК - 1).Length < значение.Length)
                        списокК(позК) = списокК(позК - 1) : позК -= 1
                    Loop
                    списокК(позК) = значение
                End If
            Next
        Next

        For iК = 0 To nК - 1
            Dim колонка = колонки(iК)
            Dim шрифт = If(колонка.DefaultCellStyle.Font, If(_журналОперацийDataGridView.DefaultCellStyle.Font, _журналОперацийDataGridView.Font))
            Dim ширина = TextRenderer.MeasureText(колонка.HeaderText, шрифт).Width
            ' Sortable columns get 20 extra pixels for the sort glyph in the header.
            If колонка.SortMode <> DataGridViewColumnSortMode.NotSortable Then ширина += 20 ' место под значок сортировки
            For Each значение In кандидаты(iК)
                If значение IsNot Nothing Then ширина = Math.Max(ширина, TextRenderer.MeasureText(значение, шрифт).Width)
            Next
            шириныКолонок(колонка.Name) = ширина + ЗапасШирины
        Next

        Return шириныКолонок
    End Function

    ''' <summary>
    ''' Запоминаем ширину колонки, изменённую пользователем; изменения от программы не запоминаем.
    ''' </summary>
    Private Sub ШиринаКолонкиИзменена(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)
        If _ширинаОтПрограммы Then Return
        ' The dictionary lives as long as the window, so manual widths survive refreshes but not a
        ' new window.
        _шириныКолонок(e.Column.Name) = e.Column.Width
    End Sub

    ''' <summary>
    ''' Возвращение курсора после обновления: на операцию с кодом _позКод,
    ''' а если её уже нет — на строку с индексом _позИндекс.
    ''' </summary>
    Private Sub ВосстановитьПозицию()
        If _журналОперацийDataGridView Is Nothing OrElse _журналОперацийDataGridView.Rows.Count = 0 Then
            _позКод = "" : _позИндекс = -1
            Return
        End If
        Dim индекс As Integer = -1
        If _позКод <> "" Then
            For i = 0 To _журналОперацийDataGridView.Rows.Count - 1
                If Convert.ToString(_журналОперацийDataGridView.Rows(i).Cells("КодОпер").Value).Trim() = _позКод Then
                    индекс = i : Exit For
                End If
            Next
        End If
        ' The fallback index is clamped: going back to row 40 after the last of 40 rows was
        ' deleted lands on row 39.
        If индекс = -1 AndAlso _позИндекс >= 0 Then индекс = Math.Min(_позИндекс, _журналОперацийDataGridView.Rows.Count - 1)
        If индекс >= 0 Then ПерейтиКСтрокеЖурнала(индекс)
        ' The saved position is used once and then cleared.
        _позКод = "" : _позИндекс = -1
    End Sub

    ''' <summary>
    ''' Only the label changes; ДанныеУстарели stays as it was.
    ''' </summary>
    Private Sub ВозможноУстарело()
        ToolStripStatusLabel2.Text = "Период изменен"
        ToolStripStatusLabel2.BackColor = Color.Gold
    End Sub

    ''' <summary>Данные журнала могли устареть после чужого изменения.</summary>
    Public ReadOnly Property ДанныеУстарели As Boolean
        Get
            Return _данныеУстарели
        End Get
    End Property

    Private Function ЭтоПереднееОкно() As Boolean
        Return MdiParent IsNot Nothing AndAlso MdiParent.ActiveMdiChild Is Me
    End Function

    Private Sub Upti1_Изменился(ByVal Upti1 As String)
        If IsDisposed OrElse Disposing OrElse Not Upti.ДанныеИзменились Then Return
        ' Only the first notification after an own change is ignored.
        If _своёИзменение Then _своёИзменение = False : Return
        ' In auto-refresh mode 1, the front window is not marked stale.
        If ГлобДанные.РежимАвтообновления = 1 AndAlso ЭтоПереднееОкно() Then Return
        _данныеУстарели = True
        ToolStripStatusLabel2.Text = "Возможно устарело"
        ToolStripStatusLabel2.BackColor = Color.Gold
    End Sub

#Region "Работа с контекстным меню и клавишами в Журнале Операций"
    ' отработка Ctrl+↓/↑, Ctrl+Del и Tab на уровне окна, чтобы всегда работали
    ' переопределяем метод ProcessCmdKey
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' ProcessCmdKey sees these keys before the focused combo box or grid does. Ctrl+↓/↑ is
        ' taken only in search mode, with a search string and focus in the panel or grid;
        ' otherwise it passes on.
        If keyData = (Keys.Control Or Keys.Down) OrElse keyData = (Keys.Control Or Keys.Up) Then
            If ПоискCheckBox.Checked AndAlso ЕстьСтрокаПоиска() AndAlso
               (ФокусВПанелиПоиска() OrElse
                (_журналОперацийDataGridView IsNot Nothing AndAlso _журналОперацийDataGridView.Focused)) Then
                ИскатьСтроку(keyData = (Keys.Control Or Keys.Down)) ' Ctrl+↓ вниз, Ctrl+↑ назад
                Return True
            End If
        End If
        If keyData = (Keys.Control Or Keys.Delete) AndAlso ФокусВПанелиПоиска() Then
            ОчиститьСтрокиПоиска() ' Ctrl+Del в панели поиска очищает строки
            Return True
        End If
        ' Tab cycles grid → first box → second box, and Shift+Tab goes back the same way. Tab in
        ' the second box falls through to the default.
        If keyData = Keys.Tab AndAlso _журналОперацийDataGridView IsNot Nothing AndAlso _журналОперацийDataGridView.Focused Then
            ПоискComboBox.Select() : ПоискComboBox.Focus()
            Return True
        ElseIf keyData = Keys.Tab AndAlso ПоискComboBox.Focused Then
            ПоискComboBox2.Select() : ПоискComboBox2.Focus()
            Return True
        ElseIf keyData = (Keys.Shift Or Keys.Tab) AndAlso ПоискComboBox2.Focused Then
            ПоискComboBox.Select() : ПоискComboBox.Focus()
            Return True
        ElseIf keyData = (Keys.Shift Or Keys.Tab) AndAlso ПоискComboBox.Focused Then
            ФокусНаСетку()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub ESC_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview is on, so the form sees Escape before the focused control.
        If e.KeyCode = Keys.Escape Then
            If ФокусВПанелиПоиска() Then
                ФокусНаСетку() 'Escape в панели поиска — на сетку, второй Escape закрывает
                e.Handled = True
                Return
            End If
            Me.Close()
        End If
    End Sub
    Private Sub Right_MouseButton(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _журналОперацийListView.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then Me.Close()
    End Sub

    Private Sub Space_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        'Пробел в Списке операций — открыть журнал заново (обновить)
        If Not ФокусВПанелиПоиска() AndAlso e.KeyCode = Keys.Space Then
            Main.ОткрытьЖурналОпераций()
            Me.Close()
        End If
    End Sub

    Private Sub МенюЖурналаОпераций_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
        ' Не обрабатываем ничего
    End Sub
    ' Меню Пользователи
    Private Sub ПользователиToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

#Region "Действия над записью в Журнале Операций"
    ''' <summary>
    ''' Обрабатываем клавиши в таблице Журнала Операций:
    ''' перезапись операции — Enter;
    ''' изменить поля операции — Shift+Enter;
    ''' копия выбранной операции — Insert;
    ''' удаление операции — Del или F8;
    ''' вернуть удалённую в этом сеансе — Ctrl+Z;
    ''' проводки операции — F6;
    ''' первичный документ — F4;
    ''' новая операция — F7; переход в начало/конец списка — Home/End;
    ''' поиск и выборка — F9, фокус в поле поиска.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ЖурналОпераций_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _журналОперацийDataGridView.KeyDown
        If e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.F8 Then
            ' Only without modifiers, so Ctrl+Del or Shift+Del in the grid deletes nothing.
            If e.Modifiers = 0 Then
                УдалитьВыбраннуюОперацию()
                e.Handled = True : Exit Sub
            End If
        End If
        If e.KeyCode = Keys.Z AndAlso e.Modifiers = Keys.Control Then
            ВернутьУдалённую()
            e.Handled = True : e.SuppressKeyPress = True : Exit Sub
        End If
        If e.KeyCode = Keys.Insert AndAlso e.Modifiers = 0 Then
            ИзменитьПоляОперации(True)
            e.Handled = True : Exit Sub
        End If
        ' Shift+Enter must be tested before plain Enter, because the Enter branch below takes any
        ' modifier.
        If e.KeyCode = Keys.Enter AndAlso e.Modifiers = Keys.Shift Then
            ИзменитьПоляОперации()
            e.Handled = True : Exit Sub
        End If
        If e.KeyCode = Keys.Enter Then
            РедактироватьВыбраннуюОперацию() ' перезапись операции - Enter
            e.Handled = True : Exit Sub
        End If
        If e.KeyCode = Keys.F7 Then
            ОткрытьВводОперации() ' открываем окно ввода новой операции
            e.Handled = True : Exit Sub
        End If
        If e.KeyCode = Keys.F4 Then
            ОткрытьДокументОперации() ' показать первичный документ
            e.Handled = True : e.SuppressKeyPress = True : Exit Sub
        End If
        If e.KeyCode = Keys.F6 Then
            ОткрытьПроводкиОперации() ' проводки выбранной операции
            e.Handled = True : Exit Sub
        End If
        If e.KeyCode = Keys.F9 Then
            ФокусНаПоиск()
            e.Handled = True : Exit Sub
        End If
        ' Home and End go through ПерейтиКСтрокеЖурнала, which settles on the nearest shown row.
        If e.KeyCode = Keys.Home Then ПерейтиКСтрокеЖурнала(0) : e.Handled = True : Exit Sub
        If e.KeyCode = Keys.End Then ПерейтиКСтрокеЖурнала(_журналОперацийDataGridView.Rows.Count - 1) : e.Handled = True
    End Sub

    ''' <summary>
    ''' снять выделение, выделить строку с индексом, поставить на неё курсор
    ''' и прокрутить её в видимую часть сетки
    ''' </summary>
    Private Sub ПерейтиКСтрокеЖурнала(ByVal индекс As Integer)
        If _журналОперацийDataGridView Is Nothing OrElse _журналОперацийDataGridView.Rows.Count = 0 Then Return
        ' Clamped into range: -1 becomes 0, and 100 on 40 rows becomes 39.
        Dim новыйИндекс = Math.Max(0, Math.Min(индекс, _журналОперацийDataGridView.Rows.Count - 1))
        новыйИндекс = БлижайшаяПоказанная(_журналОперацийDataGridView, новыйИндекс) : If новыйИндекс < 0 Then Return ' строки, скрытые выборкой, курсор не получают
        Dim строка = _журналОперацийDataGridView.Rows(новыйИндекс)
        If строка.Cells.Count = 0 Then Return
        _журналОперацийDataGridView.ClearSelection() ' снимаем выделение, если оно есть
        строка.Selected = True ' выделяем только эту строку
        Dim визКолонка = If(_журналОперацийDataGridView.CurrentCell IsNot Nothing, _журналОперацийDataGridView.CurrentCell.ColumnIndex, 0) ' колонка текущей ячейки
        Dim ячейка = строка.Cells(Math.Min(визКолонка, строка.Cells.Count - 1))
        ' The current column is kept. CurrentCell is set only on a visible cell, because
        ' DataGridView refuses a hidden one.
        If ячейка.Visible Then _журналОперацийDataGridView.CurrentCell = ячейка
        ПоказатьСтрокуПоЦентру(новыйИндекс) ' строка примерно в середине экрана
    End Sub

    ''' <summary>
    ''' прокручиваем сетку так, чтобы строка индекс стала примерно в центре видимой части
    ''' </summary>
    ''' <param name="индекс"></param>
    Private Sub ПоказатьСтрокуПоЦентру(ByVal индекс As Integer)
        Dim сетка = _журналОперацийDataGridView
        If сетка Is Nothing OrElse сетка.Rows.Count = 0 Then Return
        Dim видимых = сетка.DisplayedRowCount(False) ' полностью видимые строки
        Dim первая = индекс
        ' Example: with 20 rows visible and target row 50, the top row becomes 40. With two or
        ' fewer visible rows, the target goes to the top.
        If видимых > 2 Then первая = индекс - видимых \ 2 ' верхняя строка так, чтобы нужная была в середине
        If первая < 0 Then первая = 0
        While первая > 0 AndAlso Not сетка.Rows(первая).Visible : первая -= 1 : End While ' скрытая выборкой строка верхней быть не может
        Try
            If сетка.Rows(первая).Visible Then сетка.FirstDisplayedScrollingRowIndex = первая
            ДосдвинутьКСтроке(сетка, индекс) ' досдвигаем, чтобы строка была видна целиком
        Catch
            ' Строку уже убрали фильтром/удалением — оставляем как есть
        End Try
    End Sub

    ''' <summary>
    ''' прокрутка до тех пор, пока строка индекс не окажется на экране целиком
    ''' </summary>
    Private Shared Sub ДосдвинутьКСтроке(ByVal сетка As DataGridView, ByVal индекс As Integer)
        ' Bounded by the row count, so the loop ends even if scrolling makes no progress.
        For i = 0 To сетка.Rows.Count
            сетка.Update()
            If сетка.DisplayedRowCount(False) = 0 OrElse СтрокаВиднаЦеликом(сетка, индекс) Then Exit For
            Dim сверху = сетка.FirstDisplayedScrollingRowIndex
            ' Once the top row is at or past the target, scrolling further down cannot help.
            If сверху < 0 OrElse сверху >= индекс Then Exit For
            Dim следующая = сверху + 1
            While следующая < индекс AndAlso Not сетка.Rows(следующая).Visible : следующая += 1 : End While ' следующая показанная строка
            сетка.FirstDisplayedScrollingRowIndex = следующая
        Next
    End Sub

    ''' <summary>
    ''' строка с индексом видна на экране целиком, без обрезки
    ''' </summary>
    Private Shared Function СтрокаВиднаЦеликом(ByVal сетка As DataGridView, ByVal индекс As Integer) As Boolean
        Dim прямоугольник = сетка.GetRowDisplayRectangle(индекс, False)
        If прямоугольник.Height = 0 Then Return False ' строка вне видимой области
        ' With cutOverflow True the rectangle is clipped to the visible area, so equal heights
        ' mean the row is not cut.
        Return сетка.GetRowDisplayRectangle(индекс, True).Height >= прямоугольник.Height
    End Function

    ''' <summary>
    ''' индекс показанной строки, ближайшей к заданному; -1, если показанных нет
    ''' </summary>
    Private Shared Function БлижайшаяПоказанная(ByVal сетка As DataGridView, ByVal индекс As Integer) As Integer
        ' Prefers the nearest shown row above, then below. The index must be in range.
        If сетка.Rows(индекс).Visible Then Return индекс
        For i = индекс - 1 To 0 Step -1
            If сетка.Rows(i).Visible Then Return i
        Next
        For i = индекс + 1 To сетка.Rows.Count - 1
            If сетка.Rows(i).Visible Then Return i
        Next
        Return -1
    End Function
#End Region

#Region "Открытие форм для Журнала Операций"
    ''' <summary>
    ''' F7 — окно ввода новой операции, F9 — фокус в поиск
    ''' </summary>
    Private Sub ЖурОпераций_F7(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Form-level, so F7 and F9 work wherever focus is except in the search fields.
        If e.KeyCode = Keys.F9 AndAlso Not ФокусВПанелиПоиска() Then ФокусНаПоиск() : e.Handled = True
        If e.KeyCode = Keys.F7 AndAlso Not ФокусВПанелиПоиска() Then ОткрытьВводОперации() : e.Handled = True
    End Sub

    Private Sub ОткрытьВводОперации()
        If My.Forms.m_Main IsNot Nothing Then Main.ОткрытьДеревоВидов()
    End Sub
    ''' <summary>
    ''' показ проводок выбранной операции во всплывающем списке (F6)
    ''' </summary>
    Private Sub ОткрытьПроводкиОперации()
        If _журналОперацийDataGridView Is Nothing Then Return
        Dim strRow = _журналОперацийDataGridView.CurrentRow
        If strRow Is Nothing Then Return

        Dim КодОперации = ""
        If strRow.Cells("КодОпер").Value IsNot Nothing Then КодОперации = strRow.Cells("КодОпер").Value.ToString.Trim
        ' Collapsed rows ("first…last") and rows without a code are refused.
        If Not ЭтоКодОперации(КодОперации) Then ' без одиночного кода проводки не запросить
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — проводки показать нельзя.",
                            "Проводки операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim Запрос = "R " & ГлобДанные.Sys000 & " ·" & КодОперации & "·" ' запрос проводок операции

        ' Called directly on the UI thread, so the window waits for the answer.
        Dim ответ = Запрос_Ответ(Запрос, True, "", "", "", Nothing)

        ' An answer with no line after the header shows nothing.
        If ответ Is Nothing OrElse ответ.Count < 2 Then Return
        If ответ(1).StartsWith("E-") Then ' отказ Сервера
            MessageBox.Show(ТекстОшибкиСервера(ответ(1)), "Проводки операции",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim проводкиБокс = New ListBox()
        проводкиБокс.Font = _журналОперацийDataGridView.Font
        проводкиБокс.BackColor = Оформление.ЦветПоля
        проводкиБокс.ForeColor = Оформление.ЦветТекстаПоля
        проводкиБокс.IntegralHeight = False ' высота задаётся точно, а не кратно высоте строки
        проводкиБокс.BorderStyle = BorderStyle.FixedSingle ' рамка, чтобы видеть границу списка
        ' The list is never narrower than 60. Example: a 500-pixel widest line with a 17-pixel
        ' scroll bar gives 500 + 17 + 8 = 525, within the 800 cap.
        Dim maxWidth As Integer = 60
        For i = 1 To ответ.Count - 1
            проводкиБокс.Items.Add(ответ(i)) 'добавляем проводку
            Dim itemWidth As Integer = TextRenderer.MeasureText(ответ(i), проводкиБокс.Font).Width ' ширина строки проводки
            If itemWidth > maxWidth Then maxWidth = itemWidth
        Next

        ' ширина и высота списка проводок
        проводкиБокс.Width = Math.Min(maxWidth + SystemInformation.VerticalScrollBarWidth + 8, 800) ' по самой длинной строке + 8 точек, но не более 800 точек
        проводкиБокс.Height = Math.Min(проводкиБокс.ItemHeight * проводкиБокс.Items.Count + 6, 400) ' по числу строк + 6 точек, но не более 400 точек

        Dim локDD = New ToolStripDropDown() ' всплывающая панель
        локDD.Padding = Padding.Empty
        локDD.Margin = Padding.Empty
        локDD.AutoSize = True
        Dim хостDD = New ToolStripControlHost(проводкиБокс) ' хост списка проводок

        хостDD.Padding = Padding.Empty
        хостDD.Margin = Padding.Empty
        хостDD.AutoSize = False
        хостDD.Size = проводкиБокс.Size
        локDD.Items.Add(хостDD) ' добавляем список в панель
        AddHandler локDD.Closed, Sub(s, e)
                                    If _журналОперацийDataGridView IsNot Nothing Then _журналОперацийDataGridView.Focus() ' фокус обратно в Журнал
                                    ' Dispose is posted instead of being called inside the
                                    ' dropdown's own Closed handler. BeginInvoke needs the form's
                                    ' handle.
                                    If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf локDD.Dispose)) ' освобождаем панель после закрытия
                                End Sub

        ' A row scrolled out of view gives an empty rectangle, and the list then opens at the top
        ' of the grid.
        With _журналОперацийDataGridView.GetRowDisplayRectangle(strRow.Index, False) ' прямоугольник видимой строки Сетки
            локDD.Show(_журналОперацийDataGridView, New Point(.Left + 40, .Bottom)) ' под выбранной строкой со сдвигом 40 точек
        End With
        проводкиБокс.Focus() 'фокус в проводки операции
    End Sub

    ''' <summary>
    ''' Правый щелчок по ячейке делает её строку текущей — контекстное меню работает с CurrentRow
    ''' </summary>
    Private Sub ЖурналОпераций_CellMouseDown(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles _журналОперацийDataGridView.CellMouseDown
        ' Math.Max keeps the column index at 0 or above.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso e.RowIndex >= 0 Then _журналОперацийDataGridView.CurrentCell = _журналОперацийDataGridView.Rows(e.RowIndex).Cells(Math.Max(e.ColumnIndex, 0))
    End Sub

    Private Sub ОткрытьДокументОперации()
        'Формируем Запрос «L <код операции>»
        If _журналОперацийDataGridView Is Nothing Then Exit Sub
        Dim strRow = _журналОперацийDataGridView.CurrentRow
        If strRow Is Nothing Then Exit Sub

        Dim КодОперации = ""
        If strRow.Cells("КодОпер").Value IsNot Nothing Then КодОперации = strRow.Cells("КодОпер").Value.ToString.Trim
        If Not ЭтоКодОперации(КодОперации) Then ' без одиночного кода документ не запросить
            MessageBox.Show("Операция не имеет уникального кода. Невозможно показать документ.",
                            "Первичный документ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim frm = New ОтчФорма With {
            .ЗапросДляОтчФормы = "L " & КодОперации,
            .MdiParent = Main,
            .Text = "Документ: " & КодОперации}
        frm.Show()

    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Удаление файла кэша TXA для кода операции.
    ''' </summary>
    Friend Sub УдалитьКэшTXA(ByVal код As String)
        If Not ЭтоКодОперации(код) Then Exit Sub
        Try
            ' Only codes passing ЭтоКодОперации reach this path, so the file name is always eight
            ' characters of capitals, a hyphen and digits.
            Dim ФайлКэша = ГлобДанные.КатОбмена & "\TXA\" & код & ".TXA"
            If File.Exists(ФайлКэша) Then File.Delete(ФайлКэша)
        Catch
            ' ошибку удаления файла пропускаем
        End Try
    End Sub

    ''' <summary>
    ''' одиночный код операции вида «ABCD-123»
    ''' </summary>
    Private Function ЭтоКодОперации(ByVal код As String) As Boolean
        ' The length check keeps "$" from matching before a trailing line break. The rule is:
        ' first letter A to L, then three capitals, a hyphen and three digits, case-sensitive.
        ' "ABCD-123" passes; "MBCD-123" and "abcd-123" do not.
        If код Is Nothing OrElse код.Length <> 8 Then Return False
        Return Regex.IsMatch(код, "^[A-L][A-Z][A-Z][A-Z]-[0-9][0-9][0-9]$")
    End Function

    ''' <summary>
    ''' Границы составной операции, в которую входит строка таблицы журнала.
    ''' </summary>
    ''' <param name="индекс">строка таблицы журнала</param>
    ''' <param name="открытие">строка с открывающим элементом «{» составной операции
    ''' </param>
    ''' <param name="закрытие">строка с закрывающим элементом «}» составной операции
    ''' </param>
    ''' <remarks>Возвращает True, если строка лежит внутри группы «{ … }».</remarks>
    Private Function ГраницыСоставной(ByVal индекс As Integer, ByRef открытие As Integer, ByRef закрытие As Integer) As Boolean
        открытие = -1 : закрытие = -1
        If _журналОперацийDataTable Is Nothing Then Return False
        If индекс < 0 OrElse индекс > _журналОперацийDataTable.Rows.Count - 1 Then Return False
        ' верхний край группы
        For i = индекс To 0 Step -1

            Dim Тело = Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim()
            If Тело.StartsWith("{", StringComparison.Ordinal) Then ' начало найдено
                открытие = i
                Exit For
            End If
            ' The row itself may be "}", which is why its own index is skipped in this check.
            If i <> индекс AndAlso Тело.StartsWith("}", StringComparison.Ordinal) Then Return False ' выше строки закрытие другой группы: строка не в составной
        Next

        If открытие = -1 Then Return False
        ' нижний край группы
        For i = индекс To _журналОперацийDataTable.Rows.Count - 1
            Dim тело = Convert.ToString(_журналОперацийDataTable.Rows(i)("ТелоСырое")).Trim()
            If Тело.StartsWith("}", StringComparison.Ordinal) Then ' находим закрытие
                закрытие = i
                Exit For
            End If
            ' A "{" after the opening row but before any "}" belongs to another group, so the row
            ' is not treated as inside this one.
            If i <> индекс AndAlso i > открытие AndAlso тело.StartsWith("{", StringComparison.Ordinal) Then Return False ' новое открытие раньше закрытия
        Next

        Return закрытие >= 0
    End Function

    ''' <summary>
    ''' Удаление одиночной операции или всей составной целиком.
    ''' Свёрнутая группа и рамочные строки «{»/«}» удаляют составную операцию
    ''' целиком; для строки внутри группы пользователь выбирает — вся группа
    ''' или только эта строка.
    ''' </summary>
    Private Sub УдалитьВыбраннуюОперацию()
        If _журналОперацийDataGridView Is Nothing Then Return
        Dim strRow = _журналОперацийDataGridView.CurrentRow
        If strRow Is Nothing Then Return
        ' A collapsed row has no inner rows left in the table, so it is deleted as a whole by its
        ' first and last code.
        If Convert.ToString(strRow.Cells("ТелоСырое").Value).Trim() = "{…}" Then ' свёрнутая группа
            Dim части = Convert.ToString(strRow.Cells("КодОпер").Value).Split("…"c)

            If части.Length = 2 AndAlso ЭтоКодОперации(части(0).Trim()) AndAlso ЭтоКодОперации(части(1).Trim()) Then
                Dim текст = Convert.ToString(strRow.Cells("ТекстОперации").Value).
                    Replace(vbLf, " ")
                If MessageBox.Show("Удалить СОСТАВНУЮ операцию целиком?" & vbCrLf & vbCrLf &
                        "Коды:  " & части(0).Trim() & " … " & части(1).Trim() & vbCrLf &
                        "Сумма: " & Convert.ToString(strRow.Cells("Сумма").Value) & vbCrLf & текст,
                        "Удаление составной операции", MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim ответУда = Запрос_Ответ("d {" & части(0).Trim() & " " & части(1).Trim() & "}", True, "", "", "", Nothing)
                    Dim кодыГруппы As List(Of String) = Nothing
                    If Not _кодыСвёрнутых.TryGetValue(Convert.ToString(strRow.Cells("КодОпер").Value), кодыГруппы) Then кодыГруппы = New List(Of String)
                    ' Fewer than two lines means no answer came, and the first line is handed on
                    ' to wait for one, with the codes of all the group's rows for the TXA list. No
                    ' snapshot is taken, so Ctrl+Z cannot return a group.
                    If ответУда Is Nothing OrElse ответУда.Count < 2 Then
                        ЖдатьРезультатаУдаления(If(ответУда IsNot Nothing AndAlso ответУда.Count > 0, ответУда(0), ""), части(0).Trim() & " … " & части(1).Trim(), кодыГруппы)
                        Return
                    End If
                    Dim сервер = If(ответУда IsNot Nothing AndAlso ответУда.Count > 1, ответУда(1), "")
                    If сервер.StartsWith("E-") Then
                        MessageBox.Show("Сервер отказал в удалении:" & vbCrLf & ТекстОшибкиСервера(сервер), "Удаление составной операции",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                    For Each кодЧлена In кодыГруппы : УдалитьКэшTXA(кодЧлена) : Next
                    ОбновитьПослеСвоегоИзменения(, strRow.Index)
                End If
            Else
                MessageBox.Show("У свёрнутой группы не читаются коды — удаление невозможно.", "Удаление составной операции",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Return
        End If

        ' Becomes False once the user chose "Нет" (only this row), so the second confirmation is
        ' skipped.
        Dim проверятьОдиночную = True
        Dim строкаИндекс = ИндексВТаблице(strRow)
        Dim открытие As Integer, закрытие As Integer
        If ГраницыСоставной(строкаИндекс, открытие, закрытие) Then
            ' A frame row "{" or "}" always deletes the whole group, which asks its own
            ' confirmation.
            If строкаИндекс = открытие OrElse строкаИндекс = закрытие Then
                УдалитьСоставнуюОперацию(открытие, закрытие)
                Return
            End If
            Dim выбор = MessageBox.Show("Строка входит в СОСТАВНУЮ операцию (" & (закрытие - открытие - 1) & " стр.)." & vbCrLf & vbCrLf &
            "Да — удалить ВСЮ составную операцию;" & vbCrLf &
            "Нет — удалить ТОЛЬКО выбранную строку;" & vbCrLf &
            "Отмена — не удалять.", "Удаление операции", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If выбор = DialogResult.Cancel Then Return
            If выбор = DialogResult.Yes Then
                УдалитьСоставнуюОперацию(открытие, закрытие)
                Return
            End If
            проверятьОдиночную = False
        End If

        Dim Код As String = ""
        If strRow.Cells("КодОпер").Value IsNot Nothing Then Код = strRow.Cells("КодОпер").Value.ToString.Trim

        If Not ЭтоКодОперации(Код) Then ' одиночную операцию удаляем только по коду
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — удаление невозможно.",
                            "Удаление операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim сумма As String = Convert.ToString(strRow.Cells("Сумма").Value)
        Dim текстОп As String = Convert.ToString(strRow.Cells("ТекстОперации").Value).Replace(Chr(10), " ")
        Dim вопрос = "Удалить операцию?" & vbCrLf & vbCrLf &
            "Код:   " & Код & vbCrLf &
            "Сумма: " & сумма & vbCrLf & текстОп

        If проверятьОдиночную AndAlso
            MessageBox.Show(вопрос, "Удаление операции", MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Taken before the request because the refresh replaces the row.
        Dim снимок = СнимокОперации(strRow) ' снимок до удаления, для возврата
        Dim ответ = Запрос_Ответ("d " & Код, True, "", "", "", Nothing)
        If ответ Is Nothing OrElse ответ.Count < 2 Then
            ЖдатьРезультатаУдаления(If(ответ IsNot Nothing AndAlso ответ.Count > 0, ответ(0), ""), Код, New List(Of String)({Код}), снимок) ' ответ не получен — ждём его
            Return
        End If
        Dim ответТелоУда = If(ответ IsNot Nothing AndAlso ответ.Count > 1, ответ(1), "")
        If ответТелоУда.StartsWith("E-") Then
            MessageBox.Show("Сервер отказал в удалении:" & vbCrLf & ТекстОшибкиСервера(ответТелоУда), "Удаление операции",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        УдалитьКэшTXA(Код)
        ЗапомнитьУдалённую(снимок)
        ОбновитьПослеСвоегоИзменения(, strRow.Index)

    End Sub

#Region "Составная операция как единое целое"
    ''' <summary>
    ''' Удаление составной операции целиком одним запросом по кодам
    ''' открывающей и закрывающей строк.
    ''' </summary>
    ''' <param name="открытие">строка с «{».</param>
    ''' <param name="закрытие">строка с «}».</param>
    Private Sub УдалитьСоставнуюОперацию(ByVal открытие As Integer, ByVal закрытие As Integer)
        Dim первый = Convert.ToString(_журналОперацийDataTable.Rows(открытие)("КодОпер")).Trim()
        Dim последний = Convert.ToString(_журналОперацийDataTable.Rows(закрытие)("КодОпер")).Trim()
        If Not ЭтоКодОперации(первый) OrElse Not ЭтоКодОперации(последний) Then
            MessageBox.Show("У составной операции не читаются коды открывающей/закрывающей строк — удаление невозможно.",
                "Удаление составной операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim состав As New List(Of String)
        For i = открытие + 1 To закрытие - 1 ' состав группы для вопроса пользователю
            Dim строка As String = Convert.ToString(_журналОперацийDataTable.Rows(i)("ТекстОперации"))
            Dim край = строка.IndexOf(ChrW(10))
            If край >= 0 Then строка = строка.Substring(0, край)
            состав.Add("  " & Convert.ToString(_журналОперацийDataTable.Rows(i)("Сумма")) & "  " & строка.Trim())
        Next
        If MessageBox.Show("Удалить СОСТАВНУЮ операцию целиком (" & состав.Count & " стр.)?" & vbCrLf & vbCrLf &
                "Коды: " & первый & " … " & последний & vbCrLf & String.Join(vbCrLf, состав),
            "Удаление составной операции", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim ответ = Запрос_Ответ("d {" & первый & " " & последний & "}", True, "", "", "", Nothing)
        If ответ Is Nothing OrElse ответ.Count < 2 Then
            ' When no answer came, the TXA list covers the frame rows as well as the inner ones.
            Dim КодыTXA = New List(Of String)
            For k = открытие To закрытие
                КодыTXA.Add(Convert.ToString(_журналОперацийDataTable.Rows(k)("КодОпер")).Trim())
            Next
            ЖдатьРезультатаУдаления(If(ответ IsNot Nothing AndAlso ответ.Count > 0, ответ(0), ""), первый & " … " & последний, КодыTXA)
            Return
        End If
        Dim ответСостав = If(ответ IsNot Nothing AndAlso ответ.Count > 1, ответ(1), "")
        If ответСостав.StartsWith("E-") Then
            MessageBox.Show("Сервер отказал в удалении:" & vbCrLf & ТекстОшибкиСервера(ответСостав), "Удаление составной операции",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' Codes are read from the current table, so this loop must run while the table still holds
        ' the deleted rows.
        For k = открытие To закрытие
            УдалитьКэшTXA(Convert.ToString(_журналОперацийDataTable.Rows(k)("КодОпер")).Trim())
        Next
        Dim позНач As Integer = 0 ' после обновления — на место удалённой группы
        Dim тек = _журналОперацийDataGridView.CurrentRow
        ' Grid index of the opening row: the current grid row minus its table distance from the
        ' opening row. Example: grid row 12 at table row 10, with the opening at table row 7,
        ' gives 9. This holds only while grid order follows table order. The result is clamped at
        ' 0.
        If тек IsNot Nothing Then позНач = Math.Max(0, тек.Index - (ИндексВТаблице(тек) - открытие))
        ОбновитьПослеСвоегоИзменения(, позНач)
    End Sub

    ''' <summary>
    ''' Ответ Сервера на удаление не пришёл вовремя: если запрос отправлен,
    ''' клиент дожидается ответа сам, сообщает результат и перечитывает журнал.
    ''' </summary>
    Private Sub ЖдатьРезультатаУдаления(ByVal заголовок As String, ByVal чтоУдаляли As String, ByVal кодыTXA As List(Of String), Optional ByVal снимок As УдалённаяОперация = Nothing)
        If ЗапросНеОтправлен(New List(Of String)({заголовок})) Then
            MessageBox.Show("Операция " & чтоУдаляли & " НЕ удалена: каталог обмена недоступен.",
                            "Удаление операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        MessageBox.Show("Ответ Сервера на удаление операции " & чтоУдаляли & " не получен — неизвестно, удалена ли она." &
            vbCrLf & vbCrLf & "Клиент дождётся ответа сам, сообщит результат и перечитает журнал.",
            "Результат удаления неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ОжиданиеОбмена.ЖдатьРезультатПрерванного(заголовок, Sub(строки) ПришёлРезультатУдаления(строки, чтоУдаляли, кодыTXA, снимок))
    End Sub

    Private Sub ПришёлРезультатУдаления(ByVal строки As List(Of String), ByVal чтоУдаляли As String, ByVal кодыTXA As List(Of String), Optional ByVal снимок As УдалённаяОперация = Nothing)
        If строки Is Nothing Then
            MessageBox.Show("Ответ Сервера на удаление операции " & чтоУдаляли & " так и не пришёл." &
                vbCrLf & vbCrLf & "Удалена ли она — видно в журнале после обновления (Пробел).",
                "Результат удаления неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim сервер = If(строки.Count > 0, строки(0), "")
        If сервер.StartsWith("E-") Then
            MessageBox.Show("Сервер отказал в удалении операции " & чтоУдаляли & ":" & vbCrLf & ТекстОшибкиСервера(сервер),
                "Удаление операции", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        For Each код In кодыTXA : УдалитьКэшTXA(код) : Next
        ЗапомнитьУдалённую(снимок, False)
        Уведомления.Показать("Операция " & чтоУдаляли & " удалена.", "Прерванное удаление выполнено", Уведомления.ВидУведомления.Успех, 10000)
        ' The result can arrive after the window has closed. Cache removal and remembering still
        ' happen; only the refresh is skipped.
        If Not IsDisposed Then ОбновитьПослеСвоегоИзменения()
    End Sub

    Private Sub РедактироватьВыбраннуюОперацию()
        If _журналОперацийDataGridView Is Nothing Then Return
        Dim strRow = _журналОперацийDataGridView.CurrentRow
        If strRow Is Nothing Then Return
        Dim строк = ИндексВТаблице(strRow)
        Dim открытие As Integer, закрытие As Integer
        If ГраницыСоставной(строк, открытие, закрытие) Then
            ' Inner rows of a group pass this check and are edited like single operations. Only
            ' the frame rows are refused.
            If строк = открытие OrElse строк = закрытие Then
                MessageBox.Show("Это рамочная строка «{»/«}» составной операции — у неё нет вида, перезапись невозможна." & vbCrLf &
                                "Перезаписывайте строки-компоненты группы по отдельности.",
                                "Перезапись операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

        End If

        Dim Код As String = ""
        If strRow.Cells("КодОпер").Value IsNot Nothing Then Код = strRow.Cells("КодОпер").Value.ToString.Trim

        If Not ЭтоКодОперации(Код) Then ' перезапись возможна только по одиночному коду
            MessageBox.Show("У выбранной операции нет одиночного кода (UniCode) — перезапись невозможна." & vbCrLf &
                            "Групповые/составные операции пока не поддерживаются.",
                            "Перезапись операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim поз = "0", знПоз = Convert.ToString(strRow.Cells("П").Value).Trim()

        If знПоз = "↑" Then
            поз = "-1"
        ElseIf знПоз = "↓" Then
            поз = "1"
        Else
            поз = "0"
        End If
        Dim сумма As String = Convert.ToString(strRow.Cells("Сумма").Value)
        Dim текстОперации = Convert.ToString(strRow.Cells("ТекстОперации").Value)
        Dim коммент = ""
        Dim nl = текстОперации.IndexOf(ChrW(10))
        ' This is the display form of the comment, taken after the first line break, with
        ' separators already turned into spaces. ИзменитьПоляОперации passes the raw КомментСырой
        ' instead.
        If nl >= 0 Then коммент = текстОперации.Substring(nl + 1).Trim()
        Dim проведМес = Convert.ToInt32(strRow.Cells("Мс").Value)
        Dim проведДн = Convert.ToInt32(strRow.Cells("Дн").Value)
        Dim датаПерезаписи As Date
        ' The year comes from the period start. A month and day that do not form a date in that
        ' year, such as 30 February, fall back to the period start itself.
        Try : датаПерезаписи = New Date(ГлобДанные.НачальнаяДата.Year, проведМес, проведДн)
        Catch : датаПерезаписи = ГлобДанные.НачальнаяДата : End Try
        Dim телоСырое = Convert.ToString(strRow.Cells("ТелоСырое").Value)
        Dim ЗначенияПолей = РазобратьЗначенияПолей(телоСырое)

        If My.Forms.m_Main IsNot Nothing Then Main.ОткрытьДеревоВидовДляПравки(Код, датаПерезаписи, поз, сумма, коммент, ЗначенияПолей, телоСырое) ' открываем выбранную операцию для перезаписи
    End Sub

    ''' <summary>
    ''' Снимок строки перед удалением — чтобы удалённую операцию можно было вернуть.
    ''' </summary>
    Private Function СнимокОперации(ByVal строка As DataGridViewRow) As УдалённаяОперация
        If строка Is Nothing Then Return Nothing
        Dim телоСырое As String = Convert.ToString(строка.Cells("ТелоСырое").Value)
        ' Frame, collapsed and empty rows give no snapshot. ЗапомнитьУдалённую ignores Nothing, so
        ' these rows cannot be returned with Ctrl+Z.
        If телоСырое.Trim() = "" OrElse телоСырое.Trim() = "{" OrElse телоСырое.Trim() = "}" OrElse телоСырое.Trim() = "{…}" Then Return Nothing
        Dim поз As String = "0"
        Select Case Convert.ToString(строка.Cells("П").Value).Trim()
            Case "↑" : поз = "-1"
            Case "↓" : поз = "1"
        End Select
        Return New УдалённаяОперация With {
            .Код = Convert.ToString(строка.Cells("КодОпер").Value).Trim(),
            .Месяц = Convert.ToInt32(строка.Cells("Мс").Value),
            .День = Convert.ToInt32(строка.Cells("Дн").Value),
            .Позиция = поз,
            .Сумма = Convert.ToString(строка.Cells("Сумма").Value),
            .Тело = телоСырое,
            .Коммент = Convert.ToString(строка.Cells("КомментСырой").Value)}
    End Function

    ' запоминаем удалённую операцию для возврата и сообщаем об удалении
    Private Shared Sub ЗапомнитьУдалённую(ByVal снимок As УдалённаяОперация, Optional ByVal показать As Boolean = True)
        If снимок Is Nothing Then Return
        _удалённые.Add(снимок)
        ' Beyond ПомнитьУдалённых the oldest entry is dropped, so the 20 latest stay.
        If _удалённые.Count > ПомнитьУдалённых Then _удалённые.RemoveAt(0)
        If показать Then Уведомления.Показать("Операция " & снимок.Код & " удалена. Ctrl+Z в журнале — вернуть её.", "Удаление операции", Уведомления.ВидУведомления.Успех, 4000)
    End Sub

    ''' <summary>
    ''' Возвращаем последнюю удалённую в этом сеансе операцию через окно полей операции.
    ''' </summary>
    Private Sub ВернутьУдалённую()
        If _удалённые.Count = 0 Then
            Уведомления.Показать("В этом сеансе удалённых операций нет.", "Вернуть удалённую", Уведомления.ВидУведомления.Успех, 4000)
            Return
        End If
        ' The last deleted operation comes back first. The snapshot leaves the list only when the
        ' window's callback runs, so until then Ctrl+Z opens the same operation again.
        Dim снимок = _удалённые(_удалённые.Count - 1)
        Dim окно As New ОкноПолейОперации(Me, снимок.Код, снимок.Месяц, снимок.День, снимок.Сумма, снимок.Тело, снимок.Коммент, True, снимок.Позиция,
            Nothing, Sub() _удалённые.Remove(снимок))         ' возвращённую убираем из списка
        окно.MdiParent = Main : окно.Show()
    End Sub

    ''' <summary>
    ''' Изменить поля выбранной одиночной операции или записать её копию.
    ''' </summary>
    ''' <param name="копия">True — записать копию операции, False — изменить её поля</param>
    Private Sub ИзменитьПоляОперации(Optional ByVal копия As Boolean = False)
        If _журналОперацийDataGridView Is Nothing Then Return
        Dim strRow = _журналОперацийDataGridView.CurrentRow
        If strRow Is Nothing Then Return
        Dim Код As String = Convert.ToString(strRow.Cells("КодОпер").Value).Trim()
        Dim тело As String = Convert.ToString(strRow.Cells("ТелоСырое").Value)
        If Not ЭтоКодОперации(Код) OrElse тело.Trim() = "" OrElse тело.Trim() = "{" OrElse тело.Trim() = "}" OrElse тело.Trim() = "{…}" Then
            MessageBox.Show("У этой строки нет одиночной операции с кодом — поля менять нечего." & vbCrLf &
                            "Составные операции правятся по строкам-компонентам.",
                            "Поля операции", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim поз = "0", знПоз = Convert.ToString(strRow.Cells("П").Value).Trim()
        If знПоз = "↑" Then
            поз = "-1"
        ElseIf знПоз = "↓" Then
            поз = "1"
        Else
            поз = "0"
        End If
        Dim окно As New ОкноПолейОперации(Me, Код, Convert.ToInt32(strRow.Cells("Мс").Value), Convert.ToInt32(strRow.Cells("Дн").Value),
            Convert.ToString(strRow.Cells("Сумма").Value), тело, Convert.ToString(strRow.Cells("КомментСырой").Value), копия, поз, Nothing, Nothing)
        окно.MdiParent = Main : окно.Show()
    End Sub

    Private Function ИндексВТаблице(ByVal строка As DataGridViewRow) As Integer
        Dim dataRowView = TryCast(строка.DataBoundItem, DataRowView)
        If dataRowView Is Nothing OrElse _журналОперацийDataTable Is Nothing Then Return -1
        ' This is the table index, which differs from the grid index once the grid is sorted or
        ' filtered. An unbound row gives -1.
        Return _журналОперацийDataTable.Rows.IndexOf(dataRowView.Row)
    End Function
#End Region

#Region "Поиск и выборка строк в Журнале Операций"
    Private Sub ФокусНаПоиск()
        ' The text is selected so that typing replaces the old search string.
        If ПоискComboBox IsNot Nothing Then ПоискComboBox.Select() : ПоискComboBox.Focus() : ПоискComboBox.SelectAll() ' строку поиска выделяем
    End Sub

    Private Function ФокусВПанелиПоиска() As Boolean
        Return (ПоискComboBox IsNot Nothing AndAlso ПоискComboBox.Focused) _
            OrElse (ПоискComboBox2 IsNot Nothing AndAlso ПоискComboBox2.Focused) _
            OrElse (_строкаЗапросаСостояние IsNot Nothing AndAlso _строкаЗапросаСостояние.ВФокусе) ' фокус в строке запроса тоже считается панелью поиска
    End Function

    Private Sub ПоказатьСтрокуЗапроса(ByVal текст As String)
        If _строкаЗапросаСостояние IsNot Nothing Then _строкаЗапросаСостояние.Текст = текст : Return
        ToolStripStatusLabel1.Text = текст
    End Sub

    Private Function ЕстьСтрокаПоиска() As Boolean
        ' A string of spaces counts as a search string.
        Return (ПоискComboBox.Text <> "") OrElse (ПоискComboBox2.Text <> "")
    End Function

    ''' <summary>
    ''' поиск подстроки с учетом или без учета регистра
    ''' </summary>
    ''' <param name="стр"></param>
    ''' <param name="что"></param>
    ''' <returns>True, если подстрока найдена (пустая подстрока найдена всегда)</returns>
    Private Function СодержитПоиск(ByVal стр As String, ByVal что As String) As Boolean
        ' An empty pattern matches everything, so the AND branch below reduces to the non-empty
        ' pattern.
        If что = "" Then Return True
        If стр Is Nothing Then Return False
        Dim сравнение = StringComparison.OrdinalIgnoreCase ' по умолчанию без учета регистра
        If РегистрCheckBox.Checked Then сравнение = StringComparison.Ordinal
        Return стр.IndexOf(что, сравнение) >= 0
    End Function


    Private Function ПодходитПоиску(ByVal стр As String) As Boolean
        ' если обе строки поиска пусты — подходит любая строка;
        ' связка И — должны найтись все непустые, ИЛИ — хотя бы одна непустая
        Dim обр1 = ПоискComboBox.Text
        Dim обр2 = ПоискComboBox2.Text
        If обр1 = "" AndAlso обр2 = "" Then Return True
        If _связкаПоискаИ Then
            Return СодержитПоиск(стр, обр1) AndAlso
                   СодержитПоиск(стр, обр2)
        Else
            ' Empty patterns are left out of OR, because they would match every row. Example:
            ' "abc" OR "" matches only rows containing "abc".
            Return (обр1 <> "" AndAlso СодержитПоиск(стр, обр1)) OrElse
                   (обр2 <> "" AndAlso СодержитПоиск(стр, обр2))
        End If
    End Function

    ''' <summary>
    ''' Применяет режим выборки/поиска после изменения строк
    ''' </summary>
    Private Sub ПрименитьПоискЖурнала()
        If _журналОперацийDataTable Is Nothing OrElse _журналОперацийDataGridView Is Nothing Then Return
        ' In search mode the filter is removed and the cursor jumps to the next match.
        If ПоискCheckBox.Checked Then
            ПрименитьВыборку(True) 'в режиме поиска отбор снимаем
            ИскатьСтроку(True) ' переход на найденную строку
        Else
            ПрименитьВыборку(False) ' режим выборки - фильтруем таблицу
        End If
    End Sub

    Private Sub ЗапомнитьСтрокуПоиска(ByVal что As String)
        If что = "" Then Exit Sub
        ' The history list is shared through ГлобДанные, but only this window's boxes get the new
        ' entry now; other windows see it when they load. Duplicates are checked case-sensitively.
        If Not ГлобДанные.СтрокиПоискаЖурнала.Contains(что) Then
            ГлобДанные.СтрокиПоискаЖурнала.Add(что)
        End If
        If Not ПоискComboBox.Items.Contains(что) Then ПоискComboBox.Items.Add(что)
        If Not ПоискComboBox2.Items.Contains(что) Then ПоискComboBox2.Items.Add(что)
    End Sub

    Private Sub ПоискButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ПоискButton.Click
        ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
        ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
        ПрименитьПоискЖурнала()
        ФокусНаСетку()
    End Sub

    Private Sub СвязкаButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles СвязкаButton.Click
        _связкаПоискаИ = Not _связкаПоискаИ ' переключатель И/ИЛИ
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        Settings.AddUpdateAppSettings("Связка поиска", If(_связкаПоискаИ, "И", "ИЛИ")) ' запоминаем последний режим
        ' After a change of link, case or mode, the search starts again from the first row.
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    Private Sub ОчиститьСтрокиПоиска()
        ПоискComboBox.Text = ""
        ПоискComboBox2.Text = ""
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    Private Sub ОчиститьButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ОчиститьButton.Click
        ОчиститьСтрокиПоиска()
        ФокусНаСетку()
    End Sub

    Private Sub РегистрCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles РегистрCheckBox.CheckedChanged
        If _настройкаПоиска Then Return
        Settings.AddUpdateAppSettings("Учитывать регистр", If(РегистрCheckBox.Checked, "1", "0"))
        _номерНайденнойСтроки = 0
        ПрименитьПоискЖурнала()
    End Sub

    Private Sub ДобавитьПодсказкуДействий()
        Dim подсказка As New ToolStripStatusLabel(ПодсказкаДействийЖурнала) With {
            .Spring = True, .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = SystemColors.GrayText}
        StatusStrip1.Items.Add(подсказка)
    End Sub

    Private Sub ОбновитьПодсказкуКлавиш()
        If _надписьПоиска IsNot Nothing Then _надписьПоиска.Text = МодульФункций.ПодписьРежимаПоиска(ПоискCheckBox.Checked)
        If _подсказкаКлавиш IsNot Nothing Then _подсказкаКлавиш.Text = If(ПоискCheckBox.Checked, "Ctrl+↓ — далее, Ctrl+↑ — назад, Ctrl+Del — очистить", "Ctrl+Del — очистить")
    End Sub
    Private Sub ПоискCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ПоискCheckBox.CheckedChanged
        ПоискCheckBox.Text = If(ПоискCheckBox.Checked, "Поиск", "Выборка")
        ОбновитьПодсказкуКлавиш()
        If _настройкаПоиска Then Return
        ' CheckState is stored as "1" (search) or "0" (selection), which Load reads back.
        Settings.AddUpdateAppSettings("Режим Поиска", CStr(ПоискCheckBox.CheckState))
        _номерНайденнойСтроки = 0
        ОчиститьСтатусПоиска()
        ПрименитьПоискЖурнала()
    End Sub
    ''' <summary>
    ''' Enter в строках поиска: запомнить строки и перейти в сетку
    ''' </summary>
    Private Sub ПоискComboBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ПоискComboBox.KeyDown, ПоискComboBox2.KeyDown
        ' Enter only remembers the strings and moves focus; the search itself already ran from
        ' TextChanged.
        If e.KeyCode = Keys.Enter Then
            ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
            ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
            ФокусНаСетку()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub ПоискComboBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ПоискComboBox.TextChanged, ПоискComboBox2.TextChanged
        If _настройкаПоиска Then Return
        ' Every keystroke applies the search again. In search mode it jumps to the first match
        ' from the top.
        _номерНайденнойСтроки = 0  ' строка поиска изменилась — ищем сначала
        ПоискButton.BackColor = If(ЕстьСтрокаПоиска(), Color.Gold, Color.LightGray) ' кнопка поиска золотая, когда есть строка для поиска
        ПрименитьПоискЖурнала()
    End Sub

    Private Sub ФокусНаСетку()
        If _журналОперацийDataGridView IsNot Nothing Then _журналОперацийDataGridView.Select() : _журналОперацийDataGridView.Focus()
    End Sub
    ''' <summary>
    ''' Применение строк поиска как фильтра к таблице журнала
    ''' </summary>
    Private Sub ПрименитьВыборку(ByVal снятьОтбор As Boolean)
        If _журналОперацийDataTable Is Nothing Then Return

        Dim viewTbl = _журналОперацийDataTable.DefaultView ' фильтрация по всем колонкам
        ' RowFilter on the bound view removes non-matching rows from the grid, so later row counts
        ' and searches see only the shown rows.
        If снятьОтбор OrElse Not ЕстьСтрокаПоиска() Then
            viewTbl.RowFilter = "" ' снимаем отбор
            ПересчитатьВысотуСтрок()
            ToolStripStatusLabel3.Text = "Всего операций: " & _журналОперацийDataTable.Rows.Count.ToString() ' без фильтра
            ' When called from search mode, the search status is left to ИскатьСтроку.
            If Not снятьОтбор Then ОчиститьСтатусПоиска()
            Return
        End If
        ' CaseSensitive on the table controls LIKE in RowFilter, so the filter follows the case
        ' option.
        _журналОперацийDataTable.CaseSensitive = РегистрCheckBox.Checked
        ' составляем фильтр из строк поиска
        Dim условие1 = УсловиеПоВсемКолонкам(ПоискComboBox.Text)
        Dim условие2 = УсловиеПоВсемКолонкам(ПоискComboBox2.Text)
        Dim связка = If(_связкаПоискаИ, " AND ", " OR ")
        Try
            ' Same link rule as ПодходитПоиску: empty conditions are left out.
            If условие1 <> "" AndAlso условие2 <> "" Then
                viewTbl.RowFilter = "(" & условие1 & ")" & связка & "(" & условие2 & ")" ' фильтр по обеим строкам
            ElseIf условие1 <> "" Then
                viewTbl.RowFilter = условие1 ' фильтр по первой строке
            Else
                viewTbl.RowFilter = условие2 ' фильтр по второй строке
            End If
        Catch
            ' When the filter fails to parse, all rows are shown and the status counts all of
            ' them.
            viewTbl.RowFilter = "" ' строка поиска с неожиданными знаками — показываем всё
        End Try
        ПересчитатьВысотуСтрок()
        ToolStripStatusLabel3.Text = "Показано операций: " & viewTbl.Count & " из " & _журналОперацийDataTable.Rows.Count.ToString() ' после фильтрации
        If viewTbl.Count = 0 Then
            ПоказатьНеНайдено() ' ничего не нашлось
        Else
            ОчиститьСтатусПоиска()
        End If
    End Sub

    ''' <summary>
    ''' пересчёт высоты строк сетки после изменения фильтра
    ''' </summary>
    Private Sub ПересчитатьВысотуСтрок()
        Dim сетка = _журналОперацийDataGridView
        If сетка Is Nothing OrElse сетка.Rows.Count = 0 Then Return
        Try
            ' A previous call may have switched auto-height off, so it is turned back on first.
            If сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None Then
                сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            End If
            ' Above 500 rows, only the displayed rows are measured again.
            If сетка.Rows.Count > 500 Then ' на больших журналах пересчитываем только видимые строки
                сетка.AutoResizeRows(DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders)
                Return
            End If
            сетка.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders) ' пересчёт всех строк
            ' Example: a 13-pixel font gives a 17-pixel minimum row.
            Dim высотаТипичной As Integer = сетка.Font.Height + 4
            Dim почтиПустые As Boolean = False
            For Each строка As DataGridViewRow In сетка.Rows
                If строка.Height < высотаТипичной Then
                    почтиПустые = True
                    Exit For
                End If
            Next
            If Not почтиПустые Then Return ' слишком низких строк нет
            сетка.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            For Each строка As DataGridViewRow In сетка.Rows
                Dim высота As Integer = строка.GetPreferredHeight(строка.Index, DataGridViewAutoSizeRowMode.AllCellsExceptHeader, True)
                строка.Height = Math.Max(высотаТипичной, высота)
            Next
        Catch
            ' сетку могли пересоздать — следующее применение всё поправит
        End Try
    End Sub

    ''' <summary>
    ''' Условие фильтра LIKE для образца по колонке-склейке или по всем колонкам
    ''' </summary>
    Private Function УсловиеПоВсемКолонкам(ByVal образец As String) As String
        If образец = "" Then Return ""
        Dim опасный = ЭкранироватьLike(образец)
        ' "*x*" is a contains test. Example: "a'b*" becomes [СтрокаПоиска] LIKE '*a''b[*]*'.
        If _естьКолонкаСклейки Then Return "[СтрокаПоиска] LIKE '*" & опасный & "*'" ' по тем же колонкам, что и в выражении колонки-склейки
        Dim колонки = New String() {"ТекстОперации", "Сумма", "Польз", "ДатаВремя",
            "КодОпер", "Мс", "Дн"}
        Dim списокУсловий As New List(Of String)
        For Each колонка In колонки
            списокУсловий.Add("[" & колонка & "] LIKE '*" & опасный & "*'")
        Next
        Return String.Join(" OR ", списокУсловий)
    End Function

    ''' <summary>
    ''' Экранирование образца для LIKE: «%», «*» и «[» берутся в квадратные скобки,
    ''' апостроф удваивается.
    ''' </summary>
    Private Shared Function ЭкранироватьLike(ByVal s As String) As String
        Dim res As New System.Text.StringBuilder()
        For Each ch As Char In s
            Select Case ch
                ' Inside a LIKE pattern, "*" and "%" are wildcards and "[" opens a bracket; inside
                ' brackets all three are literal. "]" is left as it is.
                Case "%"c, "*"c, "["c : res.Append("[").Append(ch).Append("]")
                ' The doubled apostrophe keeps the quoted pattern closed.
                Case "'"c : res.Append("''")
                Case Else : res.Append(ch)
            End Select
        Next
        Return res.ToString()
    End Function

    Private Sub ИскатьСтроку(Optional ByVal вниз As Boolean = True)
        If _журналОперацийDataGridView Is Nothing Then Return
        Dim count = _журналОперацийDataGridView.Rows.Count
        If count = 0 Then Exit Sub ' искать негде
        If Not ЕстьСтрокаПоиска() Then ОчиститьСтатусПоиска() : Return

        Dim шаг = If(вниз, 1, -1)
        Dim старт As Integer
        If вниз Then
            старт = _номерНайденнойСтроки ' со строки после найденной
            If старт < 0 OrElse старт >= count Then старт = 0
        Else
            старт = -1
            ' Backward search starts one row above the cursor and wraps to the last row at the
            ' top.
            If _журналОперацийDataGridView.CurrentRow IsNot Nothing Then старт = _журналОперацийDataGridView.CurrentRow.Index - 1 ' со строки выше текущей
            If старт < 0 Then старт = count - 1
        End If

        For i = 0 To count - 1
            ' Adding count before the second Mod keeps the index non-negative when moving up.
            ' Example: start 2, step -1, i 5, count 10 gives (-3 + 10) Mod 10 = 7. Each row is
            ' tried at most once.
            Dim idx = ((старт + шаг * i) Mod count + count) Mod count ' обход по кругу
            If ПодходитПоиску(ТекстСтрокиЖурнала(_журналОперацийDataGridView.Rows(idx))) Then
                ПерейтиКСтрокеЖурнала(idx)
                ' idx + 1 may equal count; the range check above then restarts from row 0.
                _номерНайденнойСтроки = idx + 1 ' следующий поиск — со следующей строки
                ОчиститьСтатусПоиска()
                Return
            End If
        Next
        _номерНайденнойСтроки = 0 ' ничего не нашлось
        ПоказатьНеНайдено()
    End Sub

    Private Shared Function ТекстСтрокиЖурнала(ByVal строка As DataGridViewRow) As String
        Dim dataRowView = TryCast(строка.DataBoundItem, DataRowView) ' строка таблицы данных за строкой сетки
        If dataRowView Is Nothing Then Return ""
        Dim колонки = New String() {"Мс", "Дн", "Сумма", "ТекстОперации", "Польз",
            "ДатаВремя", "КодОпер"}
        Dim собрано As New System.Text.StringBuilder()
        For Each колонка In колонки
            собрано.Append(Convert.ToString(dataRowView.Row(колонка))).Append(" "c) ' значение колонки через пробел

        Next
        Return собрано.ToString()
    End Function

    Private Sub ПоказатьНеНайдено()
        СтатусПоискаToolStripStatusLabel.Text = "Строка не найдена"
        If ПоискComboBox.Text <> "" Then ПоискComboBox.BackColor = Color.LightPink
        If ПоискComboBox2.Text <> "" Then ПоискComboBox2.BackColor = Color.LightPink
    End Sub

    Private Sub ОчиститьСтатусПоиска()
        СтатусПоискаToolStripStatusLabel.Text = ""
        ПоискComboBox.BackColor = Оформление.ЦветПоля
        ПоискComboBox2.BackColor = Оформление.ЦветПоля
    End Sub

    ''' <summary>
    ''' Значения полей операции по именам из ТелоСырое: после пустого сегмента
    ''' идут имя поля и его значение («·Имя·Значение»); блоки вида («■…») пропускаются.
    ''' </summary>
    Private Shared Function РазобратьЗначенияПолей(ByVal сыроеТело As String) As Dictionary(Of String, String)
        Dim значенияПолей As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If String.IsNullOrEmpty(сыроеТело) Then Return значенияПолей
        Dim сегменты = сыроеТело.Split("·"c)
        ' The loop stops at Length - 3 so that k + 2 stays in range. Example: "a··N1·V1·■x··N2·V2"
        ' gives N1 = V1 and N2 = V2. A later equal name overwrites the earlier one.
        For k = 0 To сегменты.Length - 3
            If сегменты(k) <> "" Then Continue For
            Dim имя = сегменты(k + 1)
            If имя <> "" AndAlso имя.Chars(0) <> ChrW(9632) Then значенияПолей(имя) = сегменты(k + 2)
        Next

        Return значенияПолей
    End Function

#End Region

    ''' <summary>
    ''' Строки журнала для экспорта в текст шириной до 79 знаков: первая строка —
    ''' день, месяц, сумма и блоки тела (с переносом), вторая — комментарий,
    ''' пользователь, дата-время и код операции по правому краю.
    ''' </summary>
    Public Function СтрокиДляЭкспорта() As List(Of String)
        Dim пробелныйПочтиКонец As String = New String(" "c, 23)
        Dim результат As New List(Of String)
        If _журналОперацийDataTable Is Nothing Then Return результат

        ' DefaultView gives only the rows passing the current selection filter, in the grid's sort
        ' order.
        For Each Строка As DataRowView In _журналОперацийDataTable.DefaultView
            Dim row = Строка.Row
            Dim Денъ As String = Convert.ToString(row("Дн")).Trim()
            Dim Мсс As String = Convert.ToString(row("Мс")).Trim()
            Dim сума As String = Convert.ToString(row("Сумма")).Trim()
            Dim сумDecimal As Decimal
            ' A zero or unreadable sum prints as blanks, not as 0.
            If Not Decimal.TryParse(сума, NumberStyles.Number, CultureInfo.InvariantCulture, сумDecimal) OrElse сумDecimal = 0 Then сума = ""
            ' Day, month and sum take 2 + 1 + 2 + 1 + 16 = 22 characters. The 23-space indent of
            ' continuation lines lines up with the first body block, which follows one space.
            Dim строка1 As String = Денъ.PadLeft(2) & " " & Мсс.PadLeft(2) & " " & сума.PadLeft(16)

            For Each lText As String In Convert.ToString(row("ТелоСырое")).Split("·"c)
                Dim part = lText.Trim()
                If part = "" Then Continue For
                ' A block moves to a new line when the line would pass 79 characters. A block
                ' longer than 56 characters still stands alone on a line past 79.
                If строка1.Length + 1 + part.Length <= 79 Then
                    строка1 &= " " & part
                Else
                    результат.Add(строка1)
                    строка1 = пробелныйПочтиКонец & part
                End If
            Next
            результат.Add(строка1)

            Dim текст As String = Convert.ToString(row("ТекстОперации"))
            Dim второйТекст As String = ""
            Dim nnl As Integer = текст.IndexOf(ChrW(10))
            If nnl >= 0 Then второйТекст = текст.Substring(nnl + 1).Trim()
            Dim строка2 As String = Convert.ToString(row("Польз")).Trim() & " " & Convert.ToString(row("ДатаВремя")).Trim() & " " & Convert.ToString(row("КодОпер")).Trim()
            строка1 = пробелныйПочтиКонец & второйТекст & " "
            ' Pads the left part so that the right part ends at column 79: with a 20-character
            ' right part, the left is padded to 59. A longer left part gets no padding, and the
            ' line runs past 79.
            If строка1.Length < 79 - строка2.Length Then строка1 = строка1.PadRight(79 - строка2.Length)
            результат.Add(строка1 & строка2)

        Next

        Return результат

    End Function

End Class
