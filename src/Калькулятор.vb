Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

Public Class Калькулятор
    'Встроенный в программу калькулятор выражений - чтобы не запускать системный.
    'Держится открытым, пока нужен, чтобы можно было считать несколько чисел подряд и
    'переносить результаты в поля; при закрытии выражение из поля запоминается,
    'результат доступен как «итог». Вычисления идут через ПоляВвода.ВычислитьВыражение;
    'если локально выражение не разобрано, оно уходит на сервер для расчёта. НДС считается по
    'настраиваемой ставке.

    Public ЦельПереноса As Control 'поле, в которое будет перенесён результат
    Private _резТочный As String = ""  'Точный результат, как выдало вычисление / сервер.
    Private _резКопейки As String = "" 'Результат, округлённый до копеек, - запасной вариант.
    ''' <summary>
    ''' False by default, so the kopeks value is shown first.
    ''' </summary>
    Private _точныйОсновной As Boolean = False 'какое число сейчас в поле результата, - переключается кнопкой.
    Private _основаНДС As Double? = Nothing 'Сумма, на которой сейчас применён один из расчётов НДС.
    Private _выражениеОсновы As String = "" 'Выражение, по которому последний раз считалась основа НДС.

    '=== Поля для запоминания последнего выражения и истории вычислений ===
    Private Shared _выражениеПрошлое As String = "" 'Последнее выражение, оставшееся в поле - возвращаем его при открытии заново.
    ''' <summary>
    ''' Shared fields live for the whole process and are not saved between runs.
    ''' </summary>
    Private Shared _итог As String = "" 'Результат прошлого вычисления - на него ссылается выражение «итог».
    Private Shared ReadOnly _историяВыражений As New List(Of String) 'Прошлые выражения, для обратного переноса в поле ввода.
    ''' <summary>
    ''' Kept parallel to _историяВыражений: same order, same length.
    ''' </summary>
    Private Shared ReadOnly _историяСтрок As New List(Of String) 'Те же прошлые выражения вместе с результатами - строка для показа в списке.

    ''' <summary>
    ''' The layout is built in code. The history list is refilled from the Shared history, so
    ''' earlier entries survive reopening.
    ''' </summary>
    Public Sub New()
        '=== Настройка самого окна (конструктор формы "Калькулятор") ===
        Me.Text = "Калькулятор"
        Me.Icon = ЗначкиОкон.ЗначокКалькулятора
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(584, 434)
        ' Lets the form's KeyDown see F10 and Esc even while a child control has focus.
        Me.KeyPreview = True

        ' One font object is shared by the input, result and history controls.
        Dim шрифт As New Font("Consolas", 10)

        '=== Верхняя панель «Выражение» ===
        Me.Controls.Add(New Label With {.Text = "Выражение (Enter — вычислить; «итог» — прошлый результат):", .AutoSize = True, .Location = New Point(10, 10)})
        With _ввод
            .Font = шрифт
            .Location = New Point(10, 30)
            .Width = 470
            .Text = _выражениеПрошлое
        End With
        Me.Controls.Add(_ввод)
        With _кнопкаФункции
            .Text = "Функции…"
            .Bounds = New Rectangle(488, 28, 86, 26)
        End With
        Me.Controls.Add(_кнопкаФункции)
        ПостроитьМенюФункций()

        '=== Панель «Результат» ===
        '_результат - для копирования и показа, _копейки - второе число, _кнопкаПоменять меняет взгляд: главное число в
        'поле результата одно, _кнопкаПоменять переключает, какое считать главным. Копируется и переносится всегда то, что
        'сейчас в поле результата (см. ПеренестиРезультат, КопироватьРезультат).
        Me.Controls.Add(New Label With {.Text = "Результат:", .AutoSize = True, .Location = New Point(10, 66)})
        With _результат
            .Font = шрифт
            .ReadOnly = True
            .Location = New Point(85, 63)
            .Width = 300
        End With
        Me.Controls.Add(_результат)
        With _кнопкаПоменять
            .Text = "⇄" 'меняет местами точный и округлённый до копеек результат
            .Bounds = New Rectangle(391, 61, 30, 24)
        End With
        Me.Controls.Add(_кнопкаПоменять)
        With _копейки
            .AutoSize = True
            .Location = New Point(428, 66)
            .ForeColor = Color.FromArgb(110, 110, 120)
        End With
        Me.Controls.Add(_копейки)

        '=== Групповая панель «НДС»: ставка и применение; основа берётся из текущего результата ===
        Dim группаНДС As New GroupBox With {.Text = "НДС", .Bounds = New Rectangle(10, 94, 564, 56)}
        группаНДС.Controls.Add(New Label With {.Text = "Ставка, %", .AutoSize = True, .Location = New Point(10, 24)})
        With _ставка
            .Bounds = New Rectangle(78, 21, 58, 22)
            .Minimum = 0D
            ' This limit matches the range check in ЗагрузитьСтавку.
            .Maximum = 99D
            .DecimalPlaces = 1
            .Value = ЗагрузитьСтавку()
        End With
        группаНДС.Controls.Add(_ставка)
        With _кнопкаПлюсНДС
            .Text = "+ НДС"
            .Bounds = New Rectangle(160, 19, 80, 26)
        End With
        группаНДС.Controls.Add(_кнопкаПлюсНДС)
        With _кнопкаМинусНДС
            .Text = "− НДС"
            .Bounds = New Rectangle(250, 19, 80, 26)
        End With
        группаНДС.Controls.Add(_кнопкаМинусНДС)
        With _кнопкаНДСвСумме
            .Text = "Выделить НДС"
            .Bounds = New Rectangle(340, 19, 110, 26)
        End With
        группаНДС.Controls.Add(_кнопкаНДСвСумме)
        Me.Controls.Add(группаНДС)
        With New ToolTip
            .SetToolTip(_кнопкаПоменять, "Поменять местами результат до копеек и точный (что в поле — то копируется и переносится)")
            .SetToolTip(_кнопкаПлюсНДС, "Начислить НДС на сумму без НДС: 100 → 120")
            .SetToolTip(_кнопкаМинусНДС, "Очистить сумму с НДС от НДС: 120 → 100")
            .SetToolTip(_кнопкаНДСвСумме, "НДС, содержащийся в сумме с НДС: 120 → 20")
        End With

        '=== История вычислений ===
        Me.Controls.Add(New Label With {.Text = "История (двойной клик или Enter — вернуть выражение):", .AutoSize = True, .Location = New Point(10, 158)})
        With _кнопкаОчиститьИсторию
            .Text = "Очистить"
            .Bounds = New Rectangle(494, 152, 80, 23)
        End With
        Me.Controls.Add(_кнопкаОчиститьИсторию)
        With _списокИстории
            .Font = шрифт
            .Bounds = New Rectangle(10, 178, 564, 200)
            .IntegralHeight = False
        End With
        Me.Controls.Add(_списокИстории)
        For Each строка As String In _историяСтрок
            _списокИстории.Items.Add(строка)
        Next

        '=== Нижние кнопки переноса, копирования и закрытия ===
        With _кнопкаПеренести
            .Text = "Перенести   F10"
            .Bounds = New Rectangle(10, 392, 130, 30)
        End With
        Me.Controls.Add(_кнопкаПеренести)
        With _кнопкаКопировать
            .Text = "Копировать"
            .Bounds = New Rectangle(150, 392, 100, 30)
        End With
        Me.Controls.Add(_кнопкаКопировать)
        With _кнопкаЗакрыть
            .Text = "Закрыть   Esc"
            .Bounds = New Rectangle(474, 392, 100, 30)
        End With
        Me.Controls.Add(_кнопкаЗакрыть)
    End Sub

    Private Sub Ввод_KeyDown(sender As Object, e As KeyEventArgs) Handles _ввод.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Stops the Enter key from reaching the single-line TextBox, which would otherwise
            ' beep.
            e.SuppressKeyPress = True
            Вычислить()
        End If
    End Sub

    ''' <summary>
    ''' Local parsing comes first. The server is asked only when the local result is neither success
    ''' nor division by zero. _итог is only ever set from a numeric result, so «итог»/«ans» always
    ''' expands to a number; \b keeps longer words such as «итоги» untouched.
    ''' </summary>
    Private Sub Вычислить()
        Dim выражение As String = _ввод.Text.Trim
        If выражение = "" Then Exit Sub
        'Слово «итог» разворачивается в результат прошлого вычисления; если его ещё нет - 0.
        Dim текст As String = Regex.Replace(выражение, "\bитог\b|\bans\b", If(_итог = "", "0", _итог), RegexOptions.IgnoreCase)
        ' The "?" placeholder stays if evaluation fails or is rejected. ПеренестиРезультат and
        ' КопироватьРезультат both skip "?", so a failed result is never passed on or copied.
        _результат.Text = "?"
        _копейки.Text = ""
        _резТочный = ""
        ' The VAT base is dropped before evaluating. If evaluation fails, ПрименитьНДС sees no
        ' base and refuses, instead of applying VAT to the previous number.
        _основаНДС = Nothing
        Dim число As Double
        'Сначала локальный разбор выражения без обращения к серверу.
        Select Case ЛокальноеЗначение(текст, число)
            Case ПоляВвода.РезультатРазбора.Успех
                ПоказатьРезультат(выражение, ЧислоВСтроку(число))
                Exit Sub
            Case ПоляВвода.РезультатРазбора.ДелениеНаНоль
                MessageBox.Show("Деление на ноль", "Калькулятор", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
        End Select
        'Иначе выражение вычисляется на сервере 1С.
        Dim ответ As List(Of String) = Запрос_Ответ("E " & текст, True, "", "", "")
        If ответ Is Nothing OrElse ответ.Count < 2 Then
            MessageBox.Show("Сервер не вернул ответ на выражение", "Калькулятор", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim результат As String = ответ(1).Trim
        ' A result starting with "E-" is server error text and is shown as it is.
        If результат.StartsWith("E-") Then
            MessageBox.Show(результат, "Калькулятор", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf результат.EndsWith(".") AndAlso результат.Length <= 21 Then
            'Число с точкой в конце - точка отбрасывается, если без неё остаётся число.
            Dim целое As Double
            ' A trailing dot is removed only if the rest still parses: "120." → "120".
            If Double.TryParse(результат.Substring(0, результат.Length - 1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, целое) Then
                результат = результат.Substring(0, результат.Length - 1)
            End If
        ElseIf результат.Length >= 2 AndAlso результат.StartsWith("'") AndAlso результат.EndsWith("'") Then
            результат = результат.Substring(1, результат.Length - 2).Trim
        End If
        ПоказатьРезультат(выражение, результат)
    End Sub

    Private Sub ПоказатьЧисло()
        'В поле результата - то из двух чисел, которое выбрано как главное кнопкой _кнопкаПоменять; второе - рядом для сравнения.
        If _точныйОсновной Then
            _результат.Text = _резТочный
            _копейки.Text = "до копеек: " & _резКопейки
        Else
            _результат.Text = _резКопейки
            _копейки.Text = "точно: " & _резТочный
        End If
    End Sub

    Private Sub КнопкаПоменять_Click(sender As Object, e As EventArgs) Handles _кнопкаПоменять.Click
        ' Toggling does nothing until a numeric result exists.
        If _резТочный = "" Then Exit Sub
        _точныйОсновной = Not _точныйОсновной
        ПоказатьЧисло()
    End Sub

    Private Sub ПоказатьЧисловойРезультат(точный As String, ч As Double)
        'Числовой результат кладётся в оба поля: сверху - то, что главное сейчас (по выбору пользователя), снизу - второе,
        'чтобы можно было быстро переключить его кнопкой, не пересчитывая выражение.
        _резТочный = точный
        ' Invariant culture with "0.00" always gives a dot and two decimals: 12.3456 → "12.35", 7
        ' → "7.00".
        _резКопейки = Math.Round(ч, 2, MidpointRounding.AwayFromZero).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        ПоказатьЧисло()
        ' _итог is Shared, so «итог» still refers to this result after the window is closed and
        ' reopened. It stores the exact text, not the kopeks value.
        _итог = точный 'чтобы следующее выражение могло сослаться на этот результат через слово «итог»
    End Sub

    Private Sub ПоказатьРезультат(выражение As String, результат As String)
        'Общая служебка всех вычислителей: показать результат, если это число - класть в оба поля, иначе как текст без копеек и
        'без НДС. В историю строка попадает только после того, как показ уже выполнен.
        Dim число As Double
        ' Only text that parses in invariant form counts as a number. Strings from the server,
        ' such as account names, take the text branch and leave no VAT base.
        If Double.TryParse(результат, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, число) Then
            ПоказатьЧисловойРезультат(результат, число)
            _основаНДС = число
            _выражениеОсновы = выражение
        Else
            _результат.Text = результат
            _копейки.Text = ""
            _основаНДС = Nothing
        End If
        ДобавитьВИсторию(выражение, _результат.Text)
    End Sub

    Private Sub ДобавитьВИсторию(выражение As String, результат As String)
        Dim строка As String = выражение & "  =  " & результат
        'Подряд одинаковые вычисления в историю не добавляем - чтобы не засорять.
        If _историяСтрок.Count > 0 AndAlso _историяСтрок(0) = строка Then Exit Sub
        _историяВыражений.Insert(0, выражение)
        _историяСтрок.Insert(0, строка)
        _списокИстории.Items.Insert(0, строка)
    End Sub

    Private Function ЛокальноеЗначение(текст As String, ByRef значение As Double) As ПоляВвода.РезультатРазбора
        'Локальное вычисление выражения без обращения к серверу.
        Return ПоляВвода.ВычислитьВыражение(текст, значение)
    End Function

    Private Function ЧислоВСтроку(x As Double) As String
        Return ПоляВвода.ЧислоВСтроку(x)
    End Function

    '=== Начисление и выделение НДС по настраиваемой ставке ===
    Private Sub ПлюсНДС_Click(sender As Object, e As EventArgs) Handles _кнопкаПлюсНДС.Click
        ПрименитьНДС("+")
    End Sub

    Private Sub МинусНДС_Click(sender As Object, e As EventArgs) Handles _кнопкаМинусНДС.Click
        ПрименитьНДС("-")
    End Sub

    Private Sub НДСвСумме_Click(sender As Object, e As EventArgs) Handles _кнопкаНДСвСумме.Click
        ПрименитьНДС("в")
    End Sub

    Private Sub ПрименитьНДС(режим As String)
        'Основой берётся текущий результат; если он не посчитан по текущему выражению - пересчитываем.
        Dim текст As String = _ввод.Text.Trim
        ' Recalculates when there is no base or the field now holds a different expression. An
        ' empty field keeps the last base.
        If Not _основаНДС.HasValue OrElse (текст <> "" AndAlso текст <> _выражениеОсновы) Then Вычислить()
        If Not _основаНДС.HasValue Then
            MessageBox.Show("Для НДС нужен числовой результат", "Калькулятор", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim основа As Double = _основаНДС.Value
        Dim ставка As Double = CDbl(_ставка.Value)
        Dim результат As Double
        Dim метка As String
        Select Case режим
            ' At 20%: 100 * 1.2 = 120. At 0% all modes return the base, except "в", which returns
            ' 0.
            Case "+" 'начисление НДС на сумму без НДС
                результат = основа * (1 + ставка / 100)
                метка = " + НДС "
            ' At 20%: 120 / 1.2 = 100. The rate is limited to 0..99, so the divisor is never zero.
            Case "-" 'очистка от НДС суммы с НДС
                результат = основа / (1 + ставка / 100)
                метка = " − НДС "
            ' At 20%: 120 * 20 / 120 = 20.
            Case Else 'НДС, содержащийся в сумме с НДС
                результат = основа * ставка / (100 + ставка)
                метка = " → в т.ч. НДС "
        End Select
        ПоказатьЧисловойРезультат(ЧислоВСтроку(Math.Round(результат, 8)), результат)
        ДобавитьВИсторию(ЧислоВСтроку(основа) & метка & _ставка.Value.ToString(Globalization.CultureInfo.InvariantCulture) & "%", _результат.Text)
    End Sub

    Private Function ЗагрузитьСтавку() As Decimal
        'Ставка сохраняется в настройках программы.
        Dim ставка As Decimal
        ' A missing setting falls back to "20". An unparsable or out-of-range value also becomes
        ' 20, because setting NumericUpDown.Value outside 0..99 throws.
        If Not Decimal.TryParse(If(My.Settings.СтавкаНДС, "20"), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, ставка) Then ставка = 20
        If ставка < 0 OrElse ставка > 99 Then ставка = 20
        Return ставка
    End Function

    Private Sub Ставка_ValueChanged(sender As Object, e As EventArgs) Handles _ставка.ValueChanged
        ' Saved on every change. This also happens when the constructor sets a loaded rate other
        ' than 0, since the handler is already attached.
        My.Settings.СтавкаНДС = _ставка.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        My.Settings.Save()
    End Sub

    '=== Меню «Функции…» - готовые встроенные функции и переменная «итог» ===
    Private Sub ПостроитьМенюФункций()
        Dim функции(,) As String = {
            {"[EA 51]", "остаток счёта со знаком на конец периода"},
            {"[BA 51]", "остаток счёта со знаком на начало периода"},
            {"[ED 60]", "развёрнутый остаток по дебету на конец"},
            {"[EK 60]", "развёрнутый остаток по кредиту на конец"},
            {"[OD 70]", "оборот по дебету за период"},
            {"[OK 70]", "оборот по кредиту за период"},
            {"[OD 70,1,3]", "оборот по дебету за месяцы 1–3"},
            {"[AD 70]", "оборот по дебету с начала года"},
            {"[AK 70]", "оборот по кредиту с начала года"},
            {"[MD 70]", "оборот по дебету за последний месяц"},
            {"[MK 70]", "оборот по кредиту за последний месяц"},
            {"[N1 70]", "обозначение счёта (строка)"},
            {"[N2 70]", "наименование счёта (строка)"},
            {"[NA 70]", "обозначение и наименование (строка)"},
            {"[sed i,5]", "присвоить переменной i значение 5"}}
        For i As Integer = 0 To функции.GetUpperBound(0)
            ' PadRight(14) lines up descriptions in the monospaced font; the longest tag, "[OD
            ' 70,1,3]", has 11 characters.
            Dim пункт As New ToolStripMenuItem(функции(i, 0).PadRight(14) & функции(i, 1))
            пункт.Font = New Font("Consolas", 9)
            пункт.Tag = функции(i, 0)
            AddHandler пункт.Click, AddressOf ФункцияВыбрана
            _менюФункций.Items.Add(пункт)
        Next
        _менюФункций.Items.Add(New ToolStripSeparator) 'отделяет «итог», который подставляется на клиенте
        _менюФункций.Items.Add(New ToolStripMenuItem("итог — результат прошлого вычисления") With {.Tag = "итог"})
        ' The handler is attached through the last item, because the «итог» item is created inline
        ' without a variable.
        AddHandler CType(_менюФункций.Items(_менюФункций.Items.Count - 1), ToolStripMenuItem).Click, AddressOf ФункцияВыбрана
    End Sub

    Private Sub КнопкаФункции_Click(sender As Object, e As EventArgs) Handles _кнопкаФункции.Click
        _менюФункций.Show(_кнопкаФункции, New Point(0, _кнопкаФункции.Height)) 'меню раскрывается под кнопкой
    End Sub

    Private Sub ФункцияВыбрана(sender As Object, e As EventArgs)
        'Текст функции вставляется в поле ввода в позицию каретки.
        Dim текст As String = CStr(CType(sender, ToolStripMenuItem).Tag)
        Dim место As Integer = _ввод.SelectionStart
        ' Inserts at the caret start. Selected text is not replaced.
        _ввод.Text = _ввод.Text.Insert(место, текст)
        _ввод.SelectionStart = место + текст.Length
        _ввод.Focus()
    End Sub

    '=== История: дважды кликнуть или Enter - вернуть выражение обратно в поле ввода для корректировки ===
    Private Sub История_DoubleClick(sender As Object, e As EventArgs) Handles _списокИстории.DoubleClick
        ВернутьИзИстории()
    End Sub

    Private Sub История_KeyDown(sender As Object, e As KeyEventArgs) Handles _списокИстории.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Stops the Enter key from going on to the list box after the expression is returned.
            e.SuppressKeyPress = True
            ВернутьИзИстории()
        End If
    End Sub

    Private Sub ОчиститьИсторию_Click(sender As Object, e As EventArgs) Handles _кнопкаОчиститьИсторию.Click
        _историяВыражений.Clear()
        _историяСтрок.Clear()
        _списокИстории.Items.Clear()
    End Sub

    Private Sub ВернутьИзИстории()
        Dim индекс As Integer = _списокИстории.SelectedIndex
        ' Guards against an empty selection and against the list box and the expression list
        ' differing in length.
        If индекс < 0 OrElse индекс >= _историяВыражений.Count Then Exit Sub
        _ввод.Text = _историяВыражений(индекс)
        _ввод.SelectionStart = _ввод.Text.Length
        _ввод.Focus()
    End Sub

    '=== Завершение работы с калькулятором - по Esc или F10 (F10 - с переносом результата) ===
    Private Sub Калькулятор_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F10 Then
            ' Keeps F10 from also reaching the focused control.
            e.SuppressKeyPress = True
            ПеренестиРезультат()
            Me.Close()
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub КнопкаПеренести_Click(sender As Object, e As EventArgs) Handles _кнопкаПеренести.Click
        ПеренестиРезультат()
        Me.Close()
    End Sub

    Private Sub КнопкаКопировать_Click(sender As Object, e As EventArgs) Handles _кнопкаКопировать.Click
        КопироватьРезультат()
    End Sub

    Private Sub КнопкаЗакрыть_Click(sender As Object, e As EventArgs) Handles _кнопкаЗакрыть.Click
        Me.Close()
    End Sub

    '=== Вычисленный результат передают в поле, из которого вызван калькулятор; если это невозможно - в буфер обмена ===
    Private Sub ПеренестиРезультат()
        Dim текст As String = _результат.Text
        If текст = "" OrElse текст = "?" Then Exit Sub
        ' The target field may have been closed since the calculator opened. Only a writable
        ' TextBox or an editable ComboBox takes the text; anything else goes to the clipboard.
        If ЦельПереноса IsNot Nothing AndAlso Not ЦельПереноса.IsDisposed Then
            If TypeOf ЦельПереноса Is TextBox AndAlso Not CType(ЦельПереноса, TextBox).ReadOnly Then
                ЦельПереноса.Text = текст
                Exit Sub
            ElseIf TypeOf ЦельПереноса Is ComboBox AndAlso CType(ЦельПереноса, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList Then
                ЦельПереноса.Text = текст
                Exit Sub
            End If
        End If
        КопироватьРезультат()
    End Sub

    Private Sub КопироватьРезультат()
        Dim текст As String = _результат.Text
        If текст = "" OrElse текст = "?" Then Exit Sub
        Try
            ' The text here is never empty, which Clipboard.SetText would reject. A busy clipboard
            ' exception is swallowed, and nothing is reported.
            Clipboard.SetText(текст)
        Catch ex As Exception 'буфер обмена может быть занят другой программой в этот момент.
        End Try
    End Sub

    Private Sub Калькулятор_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stores the raw field text, evaluated or not. It is Shared, so it is restored into the
        ' field the next time the window opens.
        _выражениеПрошлое = _ввод.Text
    End Sub

End Class
