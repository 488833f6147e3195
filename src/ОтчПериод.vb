' Window for choosing a reporting period inside a single base year, plus the users whose
' operations it covers. On load it reads the dates and users from ГлобДанные and the per-month
' operation totals from a Запрос_Ответ reply. The period lives in MF/DF and ML/DL, where day 0
' means the month's edge. The month list, the week-by-column day calendar and the keyboard
' handlers all edit that state through ЗадатьДеньПериода and УстановитьПериод, which repaint both
' views. Confirming writes the dates and users back to ГлобДанные, updates Main, and raises the
' shared Устарело event only when something changed.
Public Partial Class ОтчПериод

    ''' <summary>
    ''' Shared event, raised by Подтвердить only when the dates or the set of users differ from what
    ''' ГлобДанные held before.
    ''' </summary>
    Public Shared Event Устарело()

    ''' <summary>
    ''' First and last month of the period, 1..12. Callers keep MF &lt;= ML.
    ''' </summary>
    Private MF As Integer = 1
    Private ML As Integer = 12
    ''' <summary>
    ''' Boundary days. DF = 0 stands for the 1st and DL = 0 for the last day of ML, so a whole-month
    ''' edge survives a change of month length.
    ''' </summary>
    Private DF As Integer = 0
    Private DL As Integer = 0
    ''' <summary>
    ''' Highlighted day in the calendar for the month selected in МесяцListBox. It is clamped by
    ''' НормализоватьДень before use.
    ''' </summary>
    Private DayPos As Integer = 1
    ''' <summary>
    ''' True when the next chosen day sets the start of the period, False when it sets the end.
    ''' ЗадатьДеньПериода flips it after each assignment.
    ''' </summary>
    Private флагНачало As Boolean = True
    Private _годБазы As Integer
    ''' <summary>
    ''' Indexed by month 1..12. Slot 0 is never used.
    ''' </summary>
    Private _данныеЕсть(12) As Boolean
    Private _колОпераций(12) As String
    ''' <summary>
    ''' Suppresses the SelectedIndexChanged handlers while the code itself changes selections.
    ''' </summary>
    Private _идётУстановка As Boolean = False
    ''' <summary>
    ''' Set by every month selection change and cleared by keyboard and programmatic changes, so
    ''' МесяцListBox_MouseUp can tell a repeat click on the already selected month from a click that
    ''' picked a new one.
    ''' </summary>
    Private _месяцСменился As Boolean = False

    Private Const ШиринаИмениДня As Integer = 30
    Private Const ШиринаКлетки As Integer = 29
    Private Const ВысотаКлетки As Integer = 22

    Private Shared ReadOnly ИменаДней() As String = New String() {"Пн", "Вт", "Ср", "Чт", "Пт", "Сб", "Вс"}

    Private Sub ОтчПериод_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _идётУстановка = True

        _годБазы = ГодБазыОкна()
        ГодБазыLabel.Text = "Год " & _годБазы.ToString

        ' Every month starts with an empty string, not Nothing, because ЗагрузитьКолОпераций may
        ' return early and later code calls Replace on these strings and draws them.
        For месяц As Integer = 1 To 12
            _колОпераций(месяц) = ""
        Next

        ПрочитатьПериодИзГлобальных()
        ЗагрузитьКолОпераций()

        ' The period must already be read here, because the initial selection below uses MF.
        Dim месяцы As ArrayList = СписокМесяцев()
        For Z As Integer = 0 To 11
            МесяцListBox.Items.Add(месяцы(Z))
        Next
        МесяцListBox.SelectedIndex = MF - 1

        ЗаполнитьПользователей()
        ОперацииСвернутоCheckBox.Checked = My.Settings.ОперацииСвернуто

        УстановитьФлаг(True)

        ' Setting SelectedIndex above ran МесяцListBox_SelectedIndexChanged and set
        ' _месяцСменился. Clearing it lets the first click on the preselected month count as a
        ' repeat click.
        _идётУстановка = False
        _месяцСменился = False

        ПоказатьПериод()
        ПоказатьАктивнуюПанель()
        ПоказатьПодсказку()
        МесяцListBox.Select()   'с месяца ввод сразу через клавиатуру, без Tab
    End Sub

    'Год, в котором задаётся период: год базы, а если он не задан — текущий.
    Private Function ГодБазыОкна() As Integer
        Dim год As Integer = ГлобДанные.ГодБазы
        ' Any year outside 1900..2999, including an unset value, falls back to the current
        ' calendar year.
        If год < 1900 OrElse год > 2999 Then год = Date.Today.Year
        Return год
    End Function

    'Привести дату к году базы.
    Private Function ВГодБазы(дата As Date, годБазы As Integer) As Date
        ' Keeps month and day and only swaps the year. The day is clipped to the target month, so
        ' 29.02.2024 in base year 2023 becomes 28.02.2023.
        If дата.Year = годБазы Then Return дата.Date
        ' Dates before 1900, such as an unset Date, become 1 January of the base year.
        If дата.Year < 1900 Then Return New Date(годБазы, 1, 1)
        Dim день As Integer = Math.Min(дата.Day, Date.DaysInMonth(годБазы, дата.Month))
        Return New Date(годБазы, дата.Month, день)
    End Function

    Private Sub ПрочитатьПериодИзГлобальных()
        Dim д1 As Date = ВГодБазы(ГлобДанные.НачальнаяДата, _годБазы)
        Dim д2 As Date = ВГодБазы(ГлобДанные.КонечнаяДата, _годБазы)
        ' An end before the start collapses the period to the start day.
        If д2 < д1 Then д2 = д1
        MF = д1.Month : ML = д2.Month
        ' Edges are stored as 0 when they fall on the month's edge. For example, 01.03–31.05 gives
        ' DF = 0 and DL = 0, while 01.03–15.05 gives DF = 0 and DL = 15.
        DF = If(д1.Day = 1, 0, д1.Day)
        DL = If(д2.Day = Date.DaysInMonth(_годБазы, ML), 0, д2.Day)
        DayPos = If(DF = 0, 1, DF)
    End Sub

    'Помесячные итоги операций — последние 12 строк ответа.
    Private Sub ЗагрузитьКолОпераций()
        Dim блок As List(Of String)
        ' Any failure of the request leaves the totals empty, and the window still works.
        Try
            блок = Запрос_Ответ("U:", True, "", "", "")
        Catch
            Return      'без итогов окно работает как обычно
        End Try
        If блок Is Nothing Then Return

        'секция итогов идёт последней: после пустой строки (или в самом конце)
        Dim начало As Integer = -1
        ' Takes the last blank line that still has at least 12 lines after it, and the section
        ' starts right after it. With 20 lines, a blank at index 5 gives start 6, while a blank at
        ' index 10 has only 9 lines after it and is ignored.
        For стр = 0 To блок.Count - 1
            If блок(стр).Trim = "" AndAlso блок.Count - стр - 1 >= 12 Then начало = стр + 1
        Next
        ' With no such blank line, the last 12 lines are used. A reply of fewer than 12 lines
        ' leaves the totals empty.
        If начало < 0 Then
            If блок.Count < 12 Then Return
            начало = блок.Count - 12
        End If

        For месяц As Integer = 1 To 12
            Dim стр As String = блок(начало + месяц - 1)
            If стр.Length = 0 Then Continue For
            ' The first character of each month's line is a marker, and it is compared with
            ' ChrW(254) to decide the data flag. The rest of the line is the count.
            _данныеЕсть(месяц) = стр(0) = ChrW(254)
            Dim количество As String = стр.Substring(1).Trim
            ' A count of "0" is stored as empty, so the month list draws nothing for it and the
            ' period sum skips it.
            _колОпераций(месяц) = If(количество = "0", "", количество)
        Next
    End Sub

    'Список пользователей и отметка выбранных из глобальных данных.
    Private Sub ЗаполнитьПользователей()
        For Each область As String In ГлобДанные.Пользователи
            ПользователиListBox.Items.Add(область)
        Next
        ' Previously selected users missing from the current list are skipped. SetSelected fires
        ' the list's change handler, but during Load _идётУстановка makes it return, so the check
        ' box is updated once at the end.
        For Each область As Object In ГлобДанные.ВыбранныеПользователи
            Dim индекс As Integer = ПользователиListBox.Items.IndexOf(область)
            If индекс >= 0 Then ПользователиListBox.SetSelected(индекс, True)
        Next
        ОбновитьГалкуВсех()
    End Sub

    Private Function ТекущийМесяц() As Integer
        ' With no selection (index -1) this yields January, so it is always a valid month.
        Return Math.Max(1, МесяцListBox.SelectedIndex + 1)
    End Function

    Private Function ПоследнийДень(месяц As Integer) As Integer
        Return Date.DaysInMonth(_годБазы, месяц)
    End Function

    ''' <summary>
    ''' A DF beyond the month's length is clipped, so DF = 31 in a 30-day month gives the 30th.
    ''' </summary>
    Private Function ДатаНачала() As Date
        Dim день As Integer = If(DF = 0, 1, Math.Min(DF, ПоследнийДень(MF)))
        Return New Date(_годБазы, MF, день)
    End Function

    Private Function ДатаКонца() As Date
        Dim день As Integer = If(DL = 0, ПоследнийДень(ML), Math.Min(DL, ПоследнийДень(ML)))
        Return New Date(_годБазы, ML, день)
    End Function

    ''' <summary>
    ''' Stores the values as given, without checking their order. ЗадатьДеньПериода and the
    ''' quick-period callers keep start &lt;= end. The month list is repainted as well, because its
    ''' bracket shows the period.
    ''' </summary>
    Private Sub УстановитьПериод(д1 As Integer, м1 As Integer, д2 As Integer, м2 As Integer)
        DF = д1 : MF = м1 : DL = д2 : ML = м2
        МесяцListBox.Invalidate()   'подсветка пересчитана заново
        КалендарьДней.Invalidate()
        ПоказатьПериод()
    End Sub

    Private Sub ПоказатьПериод()
        ПериодЛabelText()
    End Sub

    Private Sub ПериодЛabelText()
        ПериодLabel.Text = ДатаНачала().ToString("dd.MM.yyyy") & " — " & ДатаКонца().ToString("dd.MM.yyyy")
        ПоказатьИтогОпераций()
    End Sub

    'Сумма операций за месяцы периода; если границы — не целые месяцы, подпись это оговаривает.
    'Считается по помесячным итогам из ответа.
    Private Sub ПоказатьИтогОпераций()
        Dim всего As Long = 0
        Dim есть As Boolean = False
        For месяц As Integer = MF To ML
            Dim количество As Integer
            ' Spaces are removed before parsing, so a count written with space group separators
            ' still parses. Empty months fail TryParse and are skipped.
            If Integer.TryParse(_колОпераций(месяц).Replace(" ", ""), количество) Then
                всего += количество
                есть = True
            End If
        Next
        ' Totals exist only per month. When either boundary is a day inside a month, the sum still
        ' covers those whole months, and the label wording says so.
        Dim круглые As Boolean = (DF = 0 AndAlso DL = 0)
        ИтогОперацийLabel.Text = If(Not есть, "",
            If(круглые, "операций: ", "операций в этих месяцах: ") & всего.ToString("N0"))
    End Sub

    Private Sub УстановитьФлаг(началоПериода As Boolean)
        флагНачало = началоПериода
        ФлагПериодаLabel.Text = If(флагНачало, "Начало периода   (F4)", "Конец периода   (F5)")
        ФлагПериодаLabel.BackColor = If(флагНачало,
            Color.FromArgb(219, 234, 254), Color.FromArgb(254, 234, 219))
    End Sub

    'Задать день границей периода по флагу. Первое число начала и последнее число конца
    'хранятся как 0 (месяц целиком).
    Private Sub ЗадатьДеньПериода(D As Integer)
        ' D is the chosen day of the selected month. D = 0, sent by a repeat click on a month,
        ' means the whole-month edge.
        Dim месяц As Integer = ТекущийМесяц

        If флагНачало Then
            ' A new start later than the end month pushes the end month up to it. When start and
            ' end share a month and the new start day passes a fixed end day, the end day moves to
            ' the start day. For example, end 10.05 with start set to 20.05 gives 20.05–20.05.
            Dim с As Integer = If(месяц > ML, месяц, ML)
            Dim д As Integer = If(месяц = с AndAlso D > DL AndAlso DL <> 0, D, DL)
            ' Day 1 as a start and the month's last day as an end are stored as 0, matching
            ' ПрочитатьПериодИзГлобальных.
            If D = 1 Then D = 0
            If д = ПоследнийДень(с) Then д = 0
            УстановитьПериод(D, месяц, д, с)
        Else
            ' Mirror of the start case. An end earlier than the start month pulls the start month
            ' down, and an end day before a fixed start day in the same month moves the start day
            ' to it.
            Dim с As Integer = If(месяц < MF, месяц, MF)
            Dim д As Integer = If(месяц = с AndAlso D <> 0 AndAlso D < DF, D, DF)
            If D = ПоследнийДень(месяц) Then D = 0
            If д = 1 Then д = 0
            УстановитьПериод(д, с, D, месяц)
        End If

        УстановитьФлаг(Not флагНачало)
    End Sub

    'Порядковый номер дня недели (пн = 1..вс = 7) первого числа месяца.
    Private Function ДеньНеделиПервого(месяц As Integer) As Integer
        ' DayOfWeek counts Sunday as 0. Adding 6 and taking mod 7 gives Monday 0..Sunday 6, so
        ' Monday becomes 1 and Sunday becomes 7.
        Return CInt((New Date(_годБазы, месяц, 1).DayOfWeek + 6) Mod 7) + 1
    End Function

    'Привести текущий день в границы месяца. Пустую границу — к нужному краю месяца.
    Private Sub НормализоватьДень()
        Dim последний As Integer = ПоследнийДень(ТекущийМесяц)
        ' A day beyond the month's end, such as 31 after switching to April, is clipped to the
        ' last day.
        If DayPos > последний Then DayPos = последний : Return
        ' A day of 0 (from typing digits) goes to the 1st when setting a start, and to the last
        ' day when setting an end.
        If DayPos < 1 Then DayPos = If(флагНачало, 1, последний)
    End Sub

    Private Sub ПереставитьКурсор(день As Integer)
        DayPos = день
        НормализоватьДень()
        КалендарьДней.Invalidate()
    End Sub

    'Сдвинуть подсвеченный день на шаг; при переходе за границу месяца переходим в тот месяц.
    Private Sub СдвинутьДень(шаг As Integer)
        Dim месяц As Integer = ТекущийМесяц
        ' The current day is clamped first, so a stale DayPos cannot produce an invalid date.
        Dim сейчас As Date = New Date(_годБазы, месяц, Math.Min(Math.Max(DayPos, 1), ПоследнийДень(месяц)))
        Dim сдвиг As Date = сейчас.AddDays(шаг)
        ' Steps past 1 January or 31 December are ignored, because the period cannot leave the
        ' base year.
        If сдвиг.Year <> _годБазы Then Return
        ' Crossing a month edge selects the new month. For example, Right on 28 January moves to 4
        ' February.
        If сдвиг.Month <> месяц Then ПоказатьМесяц(сдвиг.Month)
        ПереставитьКурсор(сдвиг.Day)
    End Sub

    Private Sub ПоказатьМесяц(месяц As Integer)
        ' Out-of-range months are ignored, so PgUp in January and PgDn in December do nothing.
        If месяц < 1 OrElse месяц > 12 Then Return
        МесяцListBox.SelectedIndex = месяц - 1
        ' A programmatic month change must not block the next mouse click on this month from
        ' counting as a repeat click.
        _месяцСменился = False
    End Sub

    Private Sub СменитьМесяц(шаг As Integer)
        ПоказатьМесяц(ТекущийМесяц + шаг)
    End Sub

    'Набор числа с клавиатуры: две цифры подряд дают одно число.
    Private Sub НабратьЦифру(цифра As Integer)
        Dim последний As Integer = ПоследнийДень(ТекущийМесяц)
        Dim день As Integer
        ' Typing builds a two-digit day when possible. From day 1, typing 5 gives 15. From day 15,
        ' typing 3 starts over at 3. From day 3 in a 31-day month, typing 5 gives 35, which is too
        ' large, so the result is 5. A resulting 0 is fixed by НормализоватьДень.
        If DayPos > 9 AndAlso цифра <> 0 Then
            день = цифра
        Else
            Dim число As Integer = DayPos * 10 + цифра
            день = If(число > последний, цифра, число)
        End If
        ПереставитьКурсор(день)
    End Sub

    ''' <summary>
    ''' Days are drawn with weeks as columns and weekdays as rows, under the day names on the left.
    ''' </summary>
    Private Sub КалендарьДней_Paint(sender As Object, e As PaintEventArgs) Handles КалендарьДней.Paint
        Dim г As Graphics = e.Graphics
        Dim месяц As Integer = ТекущийМесяц
        Dim позиция As Integer = ДеньНеделиПервого(месяц)
        Dim последний As Integer = ПоследнийДень(месяц)

        НормализоватьДень()

        г.Clear(Оформление.ЦветПоля)

        For З = 0 To 6
            TextRenderer.DrawText(г, ИменаДней(З), Font, New Rectangle(0, З * ВысотаКлетки, ШиринаИмениДня, ВысотаКлетки),
                Оформление.ЦветПриглушённый, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        Next

        'Границы периода
        Dim с As Date = ДатаНачала()
        Dim д2 As Date = ДатаКонца()

        'Заливка дней периода, отдельная заливка и рамка на его граничных днях.
        Using быДиапазон As SolidBrush = New SolidBrush(Оформление.ЦветЗаливкиДиапазона),
              быГраница As SolidBrush = New SolidBrush(Оформление.ЦветГраницыДиапазона),
              перо As Pen = New Pen(Оформление.ЦветРамкиДиапазона, 2)

            For день As Integer = 1 To последний
                ' The first day's weekday shifts the layout. If the 1st is a Wednesday (позиция
                ' 3), day 1 lands in column 0 row 2, and day 6 lands in column 1 row 0, a Monday.
                Dim столбец As Integer = (день + позиция - 2) \ 7
                Dim строка As Integer = (день + позиция - 2) Mod 7
                Dim клетка As Rectangle = New Rectangle(ШиринаИмениДня + столбец * ШиринаКлетки,
                    строка * ВысотаКлетки, ШиринаКлетки, ВысотаКлетки)

                Dim цифра As Color = Оформление.ЦветТекстаПоля
                Dim датаДня As Date = New Date(_годБазы, месяц, день)
                Dim граница As Boolean = (датаДня = с OrElse датаДня = д2)
                ' Layers are painted in order: range fill, then the boundary fill over it, then
                ' the cursor fill, then the text in a colour readable on the cursor. The boundary
                ' frame is drawn last, so it stays visible even on the cursor cell.
                If датаДня >= с AndAlso датаДня <= д2 Then г.FillRectangle(быДиапазон, клетка)
                If граница Then г.FillRectangle(быГраница, клетка)

                If день = DayPos Then
                    Dim цветФокуса As Color = If(КалендарьДней.Focused,
                        Оформление.ЦветВыделения, Оформление.ЦветРамки)
                    Using быФокус As SolidBrush = New SolidBrush(цветФокуса)
                        г.FillRectangle(быФокус, клетка)
                    End Using
                    цифра = Оформление.ЧитаемыйТекст(цветФокуса)
                End If

                TextRenderer.DrawText(г, день.ToString, Font, клетка, цифра, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)

                If граница Then
                    г.DrawRectangle(перо, клетка.Left + 1, клетка.Top + 1, клетка.Width - 2, клетка.Height - 2)
                End If
            Next
        End Using

        ControlPaint.DrawBorder(г, КалендарьДней.ClientRectangle, Оформление.ЦветРамки, ButtonBorderStyle.Solid)
    End Sub

    'Фокус переходит между панелями: их подписи выделяются жирным.
    Private Sub ФокусПереместился(sender As Object, e As EventArgs) Handles _
        МесяцListBox.Enter, МесяцListBox.Leave,
        КалендарьДней.Enter, КалендарьДней.Leave,
        ПользователиListBox.Enter, ПользователиListBox.Leave,
        ОперацииВсехCheckBox.Enter, ОперацииСвернутоCheckBox.Enter, БыстроМесяцButton.Enter,
        БыстроКварталButton.Enter, БыстроГодButton.Enter, БыстроСНачалаГодаButton.Enter,
        ПодтвердитьButton.Enter, ОтменитьButton.Enter

        МесяцListBox.Invalidate()
        КалендарьДней.Invalidate()  'блик на подсвеченном дне гаснет без фокуса
        ПоказатьАктивнуюПанель()
        ПоказатьПодсказку()
    End Sub

    'Подсказка в две строки для панели, в которой фокус.
    Private Sub ПоказатьПодсказку()
        If МесяцListBox.Focused Then
            ПодсказкаLabel.Text = "↑ ↓ — месяц      Enter — взять месяц целиком и закрыть      повторный щелчок мышью — месяц целиком" & vbCrLf &
                "F4 — подсвеченный день станет началом периода,   F5 — концом   ·   F6 — перейти: месяцы → числа → пользователи (Shift+F6 — назад)"
        ElseIf КалендарьДней.Focused Then
            ПодсказкаLabel.Text = "↑ ↓ — день,   ← → — неделя (недели идут столбцами),   цифры — число,   Home / End — 1-е и последнее" & vbCrLf &
                "F4 — этот день начало периода,   F5 — конец,   Enter — то же по флагу   ·   PgUp / PgDn — месяц   ·   Esc — к месяцам"
        ElseIf ПользователиListBox.Focused Then
            ПодсказкаLabel.Text = "Пробел или мышь — выбрать,   Ctrl и Shift — несколько,   «Операции всех» — сразу все" & vbCrLf &
                "F6 — перейти: месяцы → числа → пользователи (Shift+F6 — назад)   ·   F4 / F5 — подсвеченный день как начало / конец периода"
        Else
            ПодсказкаLabel.Text = "F6 — перейти: месяцы → числа → пользователи (Shift+F6 — назад)   ·   PgUp / PgDn — месяц" & vbCrLf &
                "F4 — начало периода,   F5 — конец   ·   Esc — отменить, ничего не меняя"
        End If
    End Sub

    Private Sub ПоказатьАктивнуюПанель()
        ВыделитьПодпись(МесяцLabel, МесяцListBox.Focused)
        ВыделитьПодпись(ЧислоLabel, КалендарьДней.Focused)
        ВыделитьПодпись(ПользователиLabel, ПользователиListBox.Focused)
    End Sub

    Private Sub ВыделитьПодпись(подпись As Label, активна As Boolean)
        Dim стиль As FontStyle = If(активна, FontStyle.Bold, FontStyle.Regular)
        If подпись.Font.Style <> стиль Then подпись.Font = New Font(подпись.Font, стиль)
    End Sub

    'F6 / Shift+F6 — по кругу между тремя панелями.
    Private Sub ПерейтиПоПанелям(шаг As Integer)
        ' If no panel has focus, позиция stays 0. F6 then goes to the calendar and Shift+F6 to the
        ' user list.
        Dim панели() As Control = {МесяцListBox, КалендарьДней, ПользователиListBox}
        Dim позиция As Integer = 0
        For З = 0 To панели.Length - 1
            If панели(З).Focused Then позиция = З
        Next
        панели((позиция + шаг + панели.Length) Mod панели.Length).Select()
    End Sub

    Private Sub КалендарьДней_KeyDown(sender As Object, e As KeyEventArgs) Handles КалендарьДней.KeyDown
        Select Case e.KeyCode
            ' Up and Down move by one day because weekdays are rows. Left and Right move by a week
            ' because weeks are columns.
            Case Keys.Up : СдвинутьДень(-1)
            Case Keys.Down : СдвинутьДень(1)
            Case Keys.Left : СдвинутьДень(-7)
            Case Keys.Right : СдвинутьДень(7)
            Case Keys.Home : ПереставитьКурсор(1)
            Case Keys.End : ПереставитьКурсор(ПоследнийДень(ТекущийМесяц))
            Case Keys.Enter
                НормализоватьДень()
                ЗадатьДеньПериода(DayPos)
                МесяцListBox.Select()   'границы периода заданы — назад к месяцам, а не к подтверждению
            Case Keys.Escape : МесяцListBox.Select()
            ' Digit keys are sequential codes, so subtracting the code of 0 gives the digit.
            Case Keys.D0 To Keys.D9 : НабратьЦифру(e.KeyCode - Keys.D0)
            Case Keys.NumPad0 To Keys.NumPad9 : НабратьЦифру(e.KeyCode - Keys.NumPad0)
            ' Keys not listed are left to the default handling. Handled keys below also suppress
            ' the KeyPress that would follow.
            Case Else : Return
        End Select
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    Private Sub КалендарьДней_MouseDown(sender As Object, e As MouseEventArgs) Handles КалендарьДней.MouseDown
        КалендарьДней.Select()
        If e.X < ШиринаИмениДня Then Return
        Dim месяц As Integer = ТекущийМесяц
        ' Inverse of the paint layout. With the 1st on a Wednesday (позиция 3), a click in column
        ' 1 row 0 gives 7 + 0 - 3 + 2 = 6. Cells before the 1st or after the last day are ignored.
        Dim столбец As Integer = (e.X - ШиринаИмениДня) \ ШиринаКлетки
        Dim строка As Integer = e.Y \ ВысотаКлетки
        Dim день As Integer = столбец * 7 + строка - ДеньНеделиПервого(месяц) + 2
        If день < 1 OrElse день > ПоследнийДень(месяц) Then Return
        ' A single click both moves the cursor and sets a boundary according to the flag.
        DayPos = день
        ЗадатьДеньПериода(день)
    End Sub

    Private Sub ФлагПериодаLabel_Click(sender As Object, e As EventArgs) Handles ФлагПериодаLabel.Click
        УстановитьФлаг(Not флагНачало)
        НормализоватьДень()
        КалендарьДней.Invalidate()
    End Sub

    Private Sub МесяцListBox_DrawItem(sender As Object, e As DrawItemEventArgs) Handles МесяцListBox.DrawItem
        If e.Index < 0 Then Return
        Dim месяц As Integer = e.Index + 1
        ' The item is drawn in four parts: the right-aligned count in a 46-pixel column, the data
        ' check mark at +54, the month name from +68, and the period bracket at the right edge.
        Dim выбран As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim активен As Boolean = МесяцListBox.Focused

        Dim цветФона As Color = Оформление.ЦветПоля
        Dim цветТекста As Color = Оформление.ЦветТекстаПоля
        If выбран Then
            цветФона = If(активен, Оформление.ЦветВыделения, Оформление.ЦветВыделенияБезФокуса)
            цветТекста = If(активен, Оформление.ЦветТекстаВыделения, Оформление.ЦветТекстаПоля)
        End If

        Using быФон As SolidBrush = New SolidBrush(цветФона)
            e.Graphics.FillRectangle(быФон, e.Bounds)
        End Using
        Dim строка As Rectangle = e.Bounds

        'Итог операций за месяц
        TextRenderer.DrawText(e.Graphics, _колОпераций(месяц), e.Font,
            New Rectangle(строка.Left + 2, строка.Top, 46, строка.Height),
            цветТекста, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)

        'Признак: по этому месяцу выгружались данные
        If _данныеЕсть(месяц) Then
            Using перо As Pen = New Pen(цветТекста, 2)
                Dim х As Integer = строка.Left + 54
                Dim y As Integer = строка.Top + строка.Height \ 2
                e.Graphics.DrawLines(перо, New Point() {New Point(х, y), New Point(х + 3, y + 4), New Point(х + 9, y - 5)})
            End Using
        End If

        TextRenderer.DrawText(e.Graphics, CStr(МесяцListBox.Items(e.Index)), e.Font,
            New Rectangle(строка.Left + 68, строка.Top, 74, строка.Height),
            цветТекста, TextFormatFlags.VerticalCenter)

        НарисоватьСкобкуПериода(e.Graphics, строка, месяц, цветТекста)
    End Sub

    'Справа у строки — скобка периода: сплошная черта от границы до границы; номера дней пишутся
    'только в граничных месяцах. Цвет — тот же, что у текста строки.
    Private Sub НарисоватьСкобкуПериода(g As Graphics, строка As Rectangle, месяц As Integer, цвет As Color)
        ' Inner months get only a full-height line. Boundary months get the day number, an arrow
        ' and a half line. Months outside the period get nothing.
        Dim х As Integer = строка.Right - 6               'Х вертикальной черты
        Dim y As Integer = строка.Top + строка.Height \ 2   'середина строки по высоте

        Using перо As Pen = New Pen(цвет)
            If месяц > MF AndAlso месяц < ML Then   'внутренний месяц периода - только сплошная черта
                g.DrawLine(перо, х, строка.Top, х, строка.Bottom)
                Return
            End If

            Dim текст As String = ""
            If месяц = MF Then  'границы периода
                текст = CStr(If(DF = 0, 1, DF))
            End If
            If месяц = ML Then
                Dim день As Integer = If(DL = 0, ПоследнийДень(ML), DL)
                ' A one-month period shows both days, such as "1..31". DF = 0 and DL = 0 are shown
                ' as the 1st and the month's last day.
                If MF = ML Then текст &= ".." & день.ToString Else текст = день.ToString
            End If

            If текст = "" Then Return

            Dim ширина As Integer = TextRenderer.MeasureText(текст, МесяцListBox.Font).Width
            Dim x2 As Integer = х - 4 - ширина     'слева от черты - выравнивание по правому краю
            TextRenderer.DrawText(g, текст, МесяцListBox.Font,
                New Rectangle(x2, строка.Top, ширина + 4, строка.Height), цвет,
                TextFormatFlags.VerticalCenter)

            'стрелка слева, указывающая на число
            g.DrawLine(перо, x2 - 4, y, x2 - 1, y)
            g.DrawLine(перо, x2 - 10, y - 4, x2 - 4, y)
            g.DrawLine(перо, x2 - 10, y + 4, x2 - 4, y)
            g.DrawLine(перо, x2 + ширина, y, х, y)   'от числа до черты

            ' The start month's line runs down to the next row and the end month's line runs up
            ' from the previous row, so the rows join into one bracket.
            If MF <> ML Then    'черта уходит вниз от начала периода или вверх к его концу
                If месяц = MF Then
                    g.DrawLine(перо, х, y, х, строка.Bottom)
                Else
                    g.DrawLine(перо, х, строка.Top, х, y)
                End If
            End If
        End Using
    End Sub

    Private Sub МесяцListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles МесяцListBox.SelectedIndexChanged
        _месяцСменился = True 'повторный щелчок по тому же месяцу отличается от выбора нового
        ' The flag is set before this check, so changes made during setup are still counted as
        ' month changes.
        If _идётУстановка Then Return
        Dim месяц As Integer = ТекущийМесяц
        'Месяц раньше начала периода — задаётся начало, позже конца — конец.
        If месяц < MF Then УстановитьФлаг(True)
        If месяц > ML Then УстановитьФлаг(False)
        НормализоватьДень()
        КалендарьДней.Invalidate()
    End Sub

    'Повторный щелчок по выбранному месяцу задаёт границу периода месяцем целиком.
    Private Sub МесяцListBox_MouseUp(sender As Object, e As MouseEventArgs) Handles МесяцListBox.MouseUp
        Dim месяцНеСменился As Boolean = Not _месяцСменился 'щелчок, сменивший месяц, не считается повторным
        _месяцСменился = False
        ' IndexFromPoint must match the selection, so a mouse-up outside the selected row does not
        ' count.
        If месяцНеСменился AndAlso МесяцListBox.IndexFromPoint(e.Location) = МесяцListBox.SelectedIndex Then
            ЗадатьДеньПериода(0)
        End If
    End Sub

    'Выбор месяца клавишами не считается щелчком.
    Private Sub МесяцListBox_KeyUp(sender As Object, e As KeyEventArgs) Handles МесяцListBox.KeyUp
        ' Keyboard selection set _месяцСменился through SelectedIndexChanged. Clearing it lets the
        ' next click on this month count as a repeat click.
        _месяцСменился = False
    End Sub

    Private Sub БыстроМесяцButton_Click(sender As Object, e As EventArgs) Handles БыстроМесяцButton.Click
        Dim месяц As Integer = ТекущийМесяц
        ЗадатьБыстрыйПериод(месяц, месяц)
    End Sub

    Private Sub БыстроКварталButton_Click(sender As Object, e As EventArgs) Handles БыстроКварталButton.Click
        ' Integer division gives the quarter. For example, May gives (5 - 1) \ 3 = 1, so the
        ' period is months 4..6.
        Dim квартал As Integer = (ТекущийМесяц - 1) \ 3
        ЗадатьБыстрыйПериод(квартал * 3 + 1, квартал * 3 + 3)
    End Sub

    Private Sub БыстроГодButton_Click(sender As Object, e As EventArgs) Handles БыстроГодButton.Click
        ЗадатьБыстрыйПериод(1, 12)
    End Sub

    Private Sub БыстроСНачалаГодаButton_Click(sender As Object, e As EventArgs) Handles БыстроСНачалаГодаButton.Click
        ЗадатьБыстрыйПериод(1, ТекущийМесяц)
    End Sub

    Private Sub ЗадатьБыстрыйПериод(первыйМесяц As Integer, последнийМесяц As Integer)
        УстановитьПериод(0, первыйМесяц, 0, последнийМесяц)
        УстановитьФлаг(True)
        МесяцListBox.Select()
    End Sub

    Private Sub ОперацииВсехCheckBox_Click(sender As Object, e As EventArgs) Handles ОперацииВсехCheckBox.Click
        ' Without this guard, each SetSelected would rerun ОбновитьГалкуВсех and uncheck the box
        ' partway through the loop. The loop reads Checked on every pass, so the remaining items
        ' would then be set wrong.
        _идётУстановка = True
        For З As Integer = 0 To ПользователиListBox.Items.Count - 1
            ПользователиListBox.SetSelected(З, ОперацииВсехCheckBox.Checked)
        Next
        _идётУстановка = False
    End Sub

    Private Sub ПользователиListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ПользователиListBox.SelectedIndexChanged
        If _идётУстановка Then Return
        ОбновитьГалкуВсех()
    End Sub

    'Отметка «Операции всех» стоит, когда выбраны все пользователи.
    Private Sub ОбновитьГалкуВсех()
        ОперацииВсехCheckBox.Checked = (ПользователиListBox.Items.Count > 0 AndAlso
            ПользователиListBox.SelectedItems.Count = ПользователиListBox.Items.Count)
    End Sub

    Private Sub ПодтвердитьButton_Click(sender As Object, e As EventArgs) Handles ПодтвердитьButton.Click
        Подтвердить()
    End Sub

    'Сохранить период и выбранных пользователей в глобальных данных и закрыть окно.
    Private Sub Подтвердить()
        Dim с As Date = ДатаНачала()
        Dim д2 As Date = ДатаКонца()
        Dim пользователи As New ArrayList
        For Each область As Object In ПользователиListBox.SelectedItems
            пользователи.Add(область)
        Next

        ' Compared before the globals are overwritten. The user check ignores order.
        Dim сменилисьДанные As Boolean =
            ГлобДанные.НачальнаяДата <> с OrElse ГлобДанные.КонечнаяДата <> д2 OrElse
            НеСовпадают(пользователи, ГлобДанные.ВыбранныеПользователи)

        ГлобДанные.НачальнаяДата = с
        ГлобДанные.КонечнаяДата = д2
        ГлобДанные.ВыбранныеПользователи = пользователи
        Main.НачПериодаПанельИнстрТекстПоле.Text = "с  " & ГлобДанные.НачальнаяДата
        Main.КонПериодаПанельИнстрТекстПоле.Text = "по  " & ГлобДанные.КонечнаяДата

        ' Main is called only when the setting differs from the saved one.
        If ОперацииСвернутоCheckBox.Checked <> My.Settings.ОперацииСвернуто Then
            Main.УстановитьОперацииСвернуто(ОперацииСвернутоCheckBox.Checked)
        End If

        If сменилисьДанные Then RaiseEvent Устарело()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    'Списки различаются по составу (порядок не важен).
    Private Function НеСовпадают(первый As ArrayList, второй As ArrayList) As Boolean
        ' Compares by count and membership only. With repeated items, [a, a, b] and [a, b, b]
        ' compare as equal.
        If первый.Count <> второй.Count Then Return True
        For Each область As Object In первый
            If Not второй.Contains(область) Then Return True
        Next
        Return False
    End Function

    Private Sub ЗадатьГраницуПериода(началоПериода As Boolean)
        УстановитьФлаг(началоПериода)
        НормализоватьДень()
        ЗадатьДеньПериода(DayPos)   'назначить границу и без мыши; календарь
        КалендарьДней.Select()          'принимает фокус, чтобы сразу был виден
    End Sub

    'Функциональные клавиши и листание месяцев обрабатываются раньше элементов управления
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' This runs before the focused control sees the key, so these keys work from every panel.
        ' A match returns True and the key goes no further.
        Select Case keyData
            Case Keys.F4
                ЗадатьГраницуПериода(True)
            Case Keys.F5
                ЗадатьГраницуПериода(False)
            Case Keys.PageUp
                СменитьМесяц(-1)
            Case Keys.PageDown
                СменитьМесяц(1)
            Case Keys.F6
                ПерейтиПоПанелям(1)
            ' keyData includes the modifiers, so Shift+F6 is a separate case from F6. Other
            ' modified keys go to the base handler.
            Case Keys.F6 Or Keys.Shift
                ПерейтиПоПанелям(-1)
            Case Keys.Enter
                ' Enter in the month list takes the selected month whole as the period and
                ' confirms at once. In other controls Enter goes on to them, so the calendar's
                ' KeyDown receives it.
                If МесяцListBox.Focused Then
                    Dim месяц As Integer = ТекущийМесяц
                    УстановитьПериод(0, месяц, 0, месяц)
                    Подтвердить()
                Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
                End If
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return True
    End Function

End Class
