Imports System.Windows.Forms

''' <summary>
''' Окно одного вопроса «Вопрос и ответ»: подпись + поле ввода подходящего типа
''' (текст/число/дата — с кнопкой-календарём, C — список, X — комбо с историей
''' выбора и кнопкой формы) и кнопки Далее/Отмена. Масштаб экрана —
''' Масштаб.ПрименитьКОкну.
''' </summary>
Public Class ОкноВопроса
    Inherits Form

    Private ReadOnly _вопрос As New Label()
    Private ReadOnly _панельВвода As New Panel()
    Private ReadOnly _кнДалее As New Button()
    Private ReadOnly _кнОтмена As New Button()
    Private ReadOnly _кнФорма As New Button()

    ' Конкретный контрол ввода (TextBox / XComboBox / ComboBox) — создаётся в Настроить.
    Private _ввод As Control
    Private _значение As String = ""
    Private _выполнитьФорму As Boolean = False
    Private _кнКалендарь As Button
    Private _числовоеПоле As Boolean = False

    ' Где показывать (в экранных координатах). Nothing — со смещением от окна-владельца
    ' либо по центру — см. OnShown.
    Public Property ТочкаПоказа As System.Drawing.Point?

    Public ReadOnly Property Значение As String
        Get
            Return _значение
        End Get
    End Property

    ''' <summary>Пользователь нажал кнопку выполнения формы — её надо выполнить.</summary>
    Public ReadOnly Property ВыполнитьФорму As Boolean
        Get
            Return _выполнитьФорму
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        ' Manual so the framework does not place the window; the actual place is set in OnShown.
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' KeyPreview lets the form see keys before the focused input does.
        KeyPreview = True
        ClientSize = New System.Drawing.Size(420, 112)
        Font = New System.Drawing.Font("Segoe UI", 9.0!)

        ' подпись вопроса
        _вопрос.Location = New System.Drawing.Point(12, 12)
        _вопрос.Size = New System.Drawing.Size(396, 18)
        _вопрос.Font = New System.Drawing.Font(Font, System.Drawing.FontStyle.Bold)
        Controls.Add(_вопрос)

        ' панель под поле ввода: Dock=None, чтобы задаваемый размер поля ввода не
        ' растягивал её (на панели появляется кнопка формы справа от поля)
        _панельВвода.Location = New System.Drawing.Point(12, 36)
        _панельВвода.Size = New System.Drawing.Size(396, 26)
        Controls.Add(_панельВвода)

        ' кнопка выполнения формы (для диалога X — выбор/ввод из набора);
        ' на панель ставится только для диалога X
        _кнФорма.Text = "Форма…"
        _кнФорма.Width = Масштаб.Пкс(80)
        AddHandler _кнФорма.Click, AddressOf Форма_Click

        ' кнопки Далее (OK) / Отмена
        _кнДалее.Text = "Далее"
        _кнДалее.Size = New System.Drawing.Size(90, 30)
        _кнДалее.Location = New System.Drawing.Point(224, 70)
        ' Clicking closes the dialog with OK; Далее_Click runs first and captures the value. On
        ' Cancel, Значение stays "".
        _кнДалее.DialogResult = System.Windows.Forms.DialogResult.OK
        AddHandler _кнДалее.Click, AddressOf Далее_Click
        Controls.Add(_кнДалее)
        _кнОтмена.Text = "Отмена"
        _кнОтмена.Size = New System.Drawing.Size(90, 30)
        _кнОтмена.Location = New System.Drawing.Point(318, 70)
        _кнОтмена.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Controls.Add(_кнОтмена)

        AcceptButton = _кнДалее
        CancelButton = _кнОтмена

        Масштаб.ПрименитьКОкну(Me)
    End Sub

    ''' <summary>Настраивает вопрос, тип висячего ответа, варианты (для C),
    ''' историю выбора (для X), значение по умолчанию, ленту окна, максимальную
    ''' длину ввода (0 — без ограничения).</summary>
    Public Sub Настроить(заголовок As String, вопрос As String, тип As Char,
        варианты As List(Of String), история As List(Of String), значение As String,
        лентаТекст As String, Optional максДлина As Integer = 0)

        Text = заголовок
        _вопрос.Text = вопрос
        _кнКалендарь = Nothing
        _числовоеПоле = False

        Select Case тип
            Case "C"c
                ' выбор из заданного набора
                Dim кб = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
                If варианты IsNot Nothing Then
                    For Each v In варианты
                        кб.Items.Add(v)
                    Next
                End If
                ' точное совпадение, иначе по коду (первое слово) — переменные
                ' выводим кодом, а висячие ответы хранят код и подпись через пробел
                Dim iВыбор = кб.FindStringExact(значение)
                If iВыбор < 0 AndAlso Not String.IsNullOrEmpty(значение) Then
                    ' Example: value "A1 old label" has no exact item, so code "A1" is compared
                    ' case-insensitively with the first word of each item, and "a1 new label" is
                    ' chosen. With no match, the first item is selected, or nothing if the list is
                    ' empty.
                    Dim код = значение.Trim().Split(" "c)(0)
                    If код <> "" Then
                        For iК = 0 To кб.Items.Count - 1
                            Dim вар = Convert.ToString(кб.Items(iК)).Trim()
                            ' Empty items give an empty code and never match, because код is not
                            ' empty here.
                            Dim кВ = If(вар = "", "", вар.Split(" "c)(0))
                            If String.Equals(кВ, код, StringComparison.OrdinalIgnoreCase) Then
                                iВыбор = iК
                                Exit For
                            End If
                        Next
                    End If
                End If
                If iВыбор >= 0 Then
                    кб.SelectedIndex = iВыбор
                ElseIf кб.Items.Count > 0 Then
                    кб.SelectedIndex = 0
                End If
                _ввод = кб

            Case "X"c
                ' выбор с прямым вводом (комбо по истории + кнопка формы)
                Dim кб = New XComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
                If история IsNot Nothing Then
                    For Each в As String In история
                        кб.Items.Add(в)
                    Next
                End If
                кб.Text = значение
                AddHandler кб.СтрелкаНажата, AddressOf XСтрелка_Нажата
                _ввод = кб

            Case Else
                ' текст / число / дата: поле ввода, для даты — с кнопкой-календарём
                Dim тф As TextBox = New TextBox() With {.Text = значение}
                _ввод = тф

                ' числовое поле: Enter делает расчёт формулы
                _числовоеПоле = (тип = "N"c)

                ПоляВвода.Прикрепить(тф, "", вопрос, _числовоеПоле)

                ' поле даты — с кнопкой-календарём
                If ПоляВвода.ЭтоПолеДаты(вопрос, значение) Then
                    _кнКалендарь = ПоляВвода.СоздатьКнопкуКалендаря(тф)
                End If
        End Select

        ' ограничение длины ввода (для условий диапазона)
        If максДлина > 0 Then
            Dim тф = TryCast(_ввод, TextBox)
            If тф IsNot Nothing Then тф.MaxLength = максДлина
            Dim кб = TryCast(_ввод, ComboBox)
            ' C is excluded because its DropDownList text is picked, not typed.
            If кб IsNot Nothing AndAlso тип <> "C"c Then кб.MaxLength = максДлина
        End If

        ' габариты: ширина поля ввода — по размеру его содержимого (варианты списка,
        ' символы предельной длины, увеличенный шрифт / масштаб)
        Dim ширинаПоля = ВычислитьШиринуПоля(тип, максДлина, варианты)
        ' Example: panel 396 and a 30 px button give at most 396 - 36 = 360 px unscaled. The field
        ' is never narrower than Пкс(40).
        If _кнКалендарь IsNot Nothing Then
            ' календарь справа от поля — поле ужимается, но не короче минимума
            ширинаПоля = Math.Max(Масштаб.Пкс(40), Math.Min(ширинаПоля,
                _панельВвода.ClientSize.Width - (_кнКалендарь.Width + Масштаб.Пкс(6))))
        End If

        ' Настроить can run again on the same window: the panel is emptied before the new input is
        ' added.
        _панельВвода.Controls.Clear()
        If _кнКалендарь IsNot Nothing Then
            ' календарь справа от поля ввода (поле даты)
            _ввод.SetBounds(0, Масштаб.Пкс(1), ширинаПоля, Масштаб.Пкс(24))
            _кнКалендарь.SetBounds(ширинаПоля + Масштаб.Пкс(6), 0, _кнКалендарь.Width, Масштаб.Пкс(24))
            _панельВвода.Controls.Add(_кнКалендарь)
            _панельВвода.Controls.Add(_ввод)
        ElseIf тип = "X"c Then
            ' поле ввода + справа кнопка формы (выполнить форму для диалога X)
            _ввод.SetBounds(0, Масштаб.Пкс(1), ширинаПоля, Масштаб.Пкс(24))
            _кнФорма.SetBounds(ширинаПоля + Масштаб.Пкс(6), 0, _кнФорма.Width, Масштаб.Пкс(24))
            _панельВвода.Controls.Add(_кнФорма)
            _панельВвода.Controls.Add(_ввод)
        Else
            _ввод.SetBounds(0, Масштаб.Пкс(1), ширинаПоля, Масштаб.Пкс(24))
            _панельВвода.Controls.Add(_ввод)
        End If

        ' окончательно фокус и курсор в конец ставятся в OnShown
        Me.ActiveControl = _ввод
    End Sub

    ''' <summary>Габаритная ширина поля ввода по содержимому: варианты списка,
    ''' символы предельной длины, увеличенный шрифт/масштаб; не шире панели ввода.</summary>
    Private Function ВычислитьШиринуПоля(тип As Char, максДлина As Integer,
        варианты As List(Of String)) As Integer
        ' комбо: учесть ширину линейки прокрутки (она тратит клиентскую ширину),
        ' иначе последний символ самого длинного пункта обрезается стрелкой
        Dim отступыКомбо = SystemInformation.VerticalScrollBarWidth + 8
        Dim ширина As Integer
        If тип = "C"c Then
            ' The six-digit sample sets a minimum width even for short or missing variants.
            Dim ширинаШаблона = TextRenderer.MeasureText("000000", Me.Font).Width
            If варианты IsNot Nothing Then
                For Each вх In варианты
                    ширинаШаблона = Math.Max(ширинаШаблона, TextRenderer.MeasureText(If(вх, ""), Me.Font).Width)
                Next
            End If
            ширина = ширинаШаблона + отступыКомбо
        Else
            ' текстовое поле: ширина предельной (или типичной) длины плюс запас на рамку
            Dim символов = If(максДлина > 0, максДлина, 12)
            ширина = TextRenderer.MeasureText(New String("0"c, символов), Me.Font).Width + 8
            If тип = "X"c Then ширина += отступыКомбо  ' место под стрелку комбо
        End If
        ' не шире панели ввода (с учётом места под кнопку формы у диалога X)
        Dim доступно = _панельВвода.ClientSize.Width
        If тип = "X"c Then доступно -= (_кнФорма.Width + 6)
        ' The result is clamped between 40 and the width left in the panel.
        Return Math.Max(40, Math.Min(ширина, доступно))
    End Function

    Private Sub Далее_Click(sender As Object, e As EventArgs)
        ' The value is captured before ЗапомнитьВвод and before the dialog closes.
        _значение = If(_ввод IsNot Nothing, _ввод.Text, "")
        ПоляВвода.ЗапомнитьВвод(_ввод)
    End Sub

    ''' <summary>Enter в числовом поле — расчёт формулы; иначе — как
    ''' у обычного диалога (Enter = «Далее»).</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' The key is swallowed only when РасчётПоEnter reports it handled. Otherwise Enter falls
        ' through to AcceptButton (Далее).
        If keyData = Keys.Enter AndAlso _числовоеПоле AndAlso _ввод IsNot Nothing AndAlso
                _ввод.ContainsFocus AndAlso ПоляВвода.РасчётПоEnter(_ввод) Then
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Форма_Click(sender As Object, e As EventArgs)
        ЗапуститьФорму()
    End Sub

    ' стрелка комбо диалога X нажата: та же точка выполнения формы
    Private Sub XСтрелка_Нажата(sender As Object, e As EventArgs)
        ' Deferred with BeginInvoke so the form closes only after the combo has finished handling
        ' the current mouse or key message.
        BeginInvoke(New MethodInvoker(AddressOf ЗапуститьФорму))
    End Sub

    Private Sub ЗапуститьФорму()
        ' Closes with OK just like Далее, so the caller must check ВыполнитьФорму to tell "run the
        ' form" from "next". The text typed so far is kept in Значение.
        _выполнитьФорму = True
        _значение = If(_ввод IsNot Nothing, _ввод.Text, "")
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>После показа — поставить окно у строки операции и отдать фокус
    ''' полю ввода.</summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ПоставитьУСтрокиОперации()
        ' фокус в поле ввода: ставим после появления окна и повторно через BeginInvoke
        ' (предыдущее диалоговое окно могло увести фокус при закрытии)
        ФокусВвода()
        ' A second attempt after pending messages, in case focus was taken away during showing.
        BeginInvoke(New MethodInvoker(AddressOf ФокусВвода))
    End Sub

    ''' <summary>Ставит окно в точку ТочкаПоказа либо, без неё, со смещением от
    ''' окна-владельца, а без владельца — по центру рабочей области выше середины.
    ''' Не уезжает за пределы рабочей области показываемого экрана.</summary>
    Private Sub ПоставитьУСтрокиОперации()
        ' Any failure here leaves the window where it already is.
        Try
            Dim х As Integer
            Dim y As Integer
            If ТочкаПоказа.HasValue Then
                ' конкретная точка (например — над элементом, откуда пошёл запуск формулы)
                х = ТочкаПоказа.Value.X
                y = ТочкаПоказа.Value.Y
            ElseIf Owner IsNot Nothing AndAlso Owner.Visible Then
                ' смещение от левого верхнего угла окна-владельца
                х = Owner.Left + 24
                ' Fixed offset from the owner's corner; used only when no ТочкаПоказа is given and
                ' the owner is visible.
                y = Owner.Top + 64
            Else
                ' без владельца — по центру, но выше середины
                Dim рабочая = Screen.PrimaryScreen.WorkingArea
                х = рабочая.Left + (рабочая.Width - Width) \ 2
                y = рабочая.Top + 80
            End If
            ' не уезжаем за край показываемого экрана
            Dim экран = Screen.FromPoint(New System.Drawing.Point(х, y)).WorkingArea
            ' Right/bottom are clamped first and left/top last, so a window larger than the screen
            ' keeps its top-left corner visible.
            If х + Width > экран.Right Then х = экран.Right - Width
            If y + Height > экран.Bottom Then y = экран.Bottom - Height
            If х < экран.Left Then х = экран.Left
            If y < экран.Top Then y = экран.Top
            Location = New System.Drawing.Point(х, y)
        Catch
            ' расчёт позиции некритичен — окно остаётся там, где есть
        End Try
    End Sub

    ''' <summary>При активации (переключение на окно) — снова туда фокус/курсор.</summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ФокусВвода()
    End Sub

    ''' <summary>Ставит фокус и курсор в конец поля — повтор безопасен.</summary>
    Private Sub ФокусВвода()
        ' OnActivated can come before Настроить, when there is no input yet.
        If _ввод Is Nothing Then Return
        Try
            Me.ActiveControl = _ввод
        Catch
            ' некритично
        End Try
        _ввод.Select()
        _ввод.Focus()
        Dim тф = TryCast(_ввод, TextBox)
        If тф IsNot Nothing Then
            ' ввод начнётся сразу за текстом, а не затрёт его
            тф.SelectionStart = тф.TextLength
            тф.SelectionLength = 0
        End If
    End Sub

    ''' <summary>Комбо: щелчок левой кнопкой мыши по комбо и стрелку вниз считаем
    ''' «выполняем форму (диалог выбора)», а не открытием выпадающего списка.</summary>
    Private Class XComboBox
        Inherits ComboBox

        Public Event СтрелкаНажата As EventHandler

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' Every left click or double click anywhere on this combo, including its text part, is
            ' swallowed and raised as СтрелкаНажата. The base ComboBox never sees it, so the list
            ' never drops down by mouse. Typed text still reaches the box.
            If m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK Then
                RaiseEvent СтрелкаНажата(Me, EventArgs.Empty)
                Return
            End If
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Down Then
                e.Handled = True
                e.SuppressKeyPress = True
                RaiseEvent СтрелкаНажата(Me, EventArgs.Empty)
                Return
            End If
            MyBase.OnKeyDown(e)
        End Sub
    End Class
End Class
