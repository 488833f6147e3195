Partial Public Class ОкноВопроса
	Inherits System.Windows.Forms.Form

	' Нумерация по Enter - только для числовых полей (а не текстового типа 'T').
	''' <summary>
	''' When set, this takes precedence over placement relative to Owner.
	''' </summary>
	Public Property ТочкаПоказа As System.Nullable(Of System.Drawing.Point)

    Public ReadOnly Property Значение As String
        Get
            Return _значение
        End Get
    End Property

    ' true - пользователь нажал кнопку «Форма…»: после закрытия нужно запустить
    ' интерактивную форму, а не идти дальше по плану обмена.
    Public ReadOnly Property ВыполнитьФорму As Boolean
        Get
            Return _выполнитьФорму
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' Manual placement, because OnShown computes the position itself.
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        KeyPreview = True
        ClientSize = New System.Drawing.Size(420, 112)
        Font = New System.Drawing.Font("Segoe UI", 9.0F)

        _вопрос.Location = New System.Drawing.Point(12, 12)
        _вопрос.Size = New System.Drawing.Size(396, 18)
        _вопрос.Font = New System.Drawing.Font(Font, System.Drawing.FontStyle.Bold)
        Controls.Add(_вопрос)

        _панельВвода.Location = New System.Drawing.Point(12, 36)
        _панельВвода.Size = New System.Drawing.Size(396, 26)
        Controls.Add(_панельВвода)

        _кнФорма.Text = "Форма…"
        _кнФорма.Width = 80
        AddHandler _кнФорма.Click, AddressOf Форма_Click

        _кнДалее.Text = "Далее"
        _кнДалее.Size = New System.Drawing.Size(90, 30)
        _кнДалее.Location = New System.Drawing.Point(224, 70)
        ' The button's DialogResult closes the form only after Далее_Click has stored the value.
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
    End Sub

    ''' <summary>
    ''' тип "C" is a fixed list, "X" is history plus a form button, "N" is numeric, and anything
    ''' else is plain text. A максДлина of 0 means no limit.
    ''' </summary>
    Public Sub Настроить(заголовок As String, вопрос As String, тип As Char, варианты As List(Of String),
                         история As List(Of String), значение As String, лентаТекст As String,
                         Optional максДлина As Integer = 0)

        Text = заголовок
        _вопрос.Text = вопрос

        Select Case тип
            Case "C"c
			' Create a ComboBox for predefined options
            Dim combo As New System.Windows.Forms.ComboBox() With {
                .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            }
            If варианты IsNot Nothing Then
                For Each вариант In варианты
                    combo.Items.Add(вариант)
                Next
            End If
			' Ищем точное совпадение, иначе — по коду до первого пробела:
			' текст из <Data> («WV_07 Трасса…»), описание «МВГР 180102 Проходка Подготовительная…» или просто код
            Dim matchIndex As Integer = combo.FindStringExact(значение)
            If matchIndex < 0 AndAlso Not String.IsNullOrEmpty(значение) Then
                ' Example: for "WV_07 Трасса…" the code is "WV_07". It is compared
                ' case-insensitively with the first word of each item.
                Dim значКод As String = значение.Trim().Split(" "c)(0)
                If значКод <> "" Then
                    For i As Integer = 0 To combo.Items.Count - 1
                        Dim ивар As String = Convert.ToString(combo.Items(i)).Trim
                        ' Blank items give an empty code and never match, since значКод is
                        ' non-empty here.
                        Dim вкод As String = If(ивар = "", "", ивар.Split(" "c)(0))
                        If String.Equals(вкод, значКод, System.StringComparison.OrdinalIgnoreCase) Then
                            matchIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If
            ' With no match the first item is selected. An empty list leaves nothing selected.
            If matchIndex >= 0 Then
                combo.SelectedIndex = matchIndex
            ElseIf combo.Items.Count > 0 Then
                combo.SelectedIndex = 0
            End If
            _ввод = combo
            	Case "X"c
			Dim combo As New XComboBox() With {
				.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
			}
			' Populate with history items
			If история IsNot Nothing Then
				For Each item In история
					combo.Items.Add(item)
				Next
			End If
			' The text is set after the items and may be absent from the history.
			combo.Text = значение
            ' The arrow or a click runs the form instead of opening the history list.
            AddHandler combo.СтрелкаНажата, AddressOf XСтрелка_Нажата
			_ввод = combo
            Case Else
                Dim box As New System.Windows.Forms.TextBox With {.Text = значение}
                _ввод = box
                ' Числовая нумерация по Enter - только для 'N', не для текстового типа 'T'.
                _числовоеПоле = (тип = "N"c)
                ' Прикрепить ВСЕГДА
                ПоляВвода.Прикрепить(box, "", вопрос, _числовоеПоле)
                ' Пока для дат, но может не только
                If ПоляВвода.ЭтоПолеДаты(вопрос, значение) Then
                    _кнКалендарь = ПоляВвода.СоздатьКнопкуКалендаря(box)
                End If
            End Select

        ' Ограничение длины ввода из описания формата столбца полной строки
        If максДлина > 0 Then
            Dim текстовое = TryCast(_ввод, System.Windows.Forms.TextBox)
            If текстовое IsNot Nothing Then текстовое.MaxLength = максДлина
            Dim комбо2 = TryCast(_ввод, System.Windows.Forms.ComboBox)
            ' MaxLength is skipped for "C" because a DropDownList cannot be typed into.
            If комбо2 IsNot Nothing AndAlso тип <> "C"c Then комбо2.MaxLength = максДлина
        End If

        ' Ширина поля ввода по макс.длине строки: ровно по длине, не шире -
        ' кнопка календаря стоит справа и, при нехватке места, отнимает
        ' ширину у самого поля ввода.
        Dim шириночка As Integer = ВычислитьШиринуПоля(тип, максДлина, варианты)
        ' The calendar button takes its width plus 6 px from the field, and the field is never
        ' narrower than 40 px.
        If _кнКалендарь IsNot Nothing Then
            шириночка = Math.Max(40, Math.Min(шириночка, _панельВвода.ClientSize.Width - (_кнКалендарь.Width + 6)))
        End If

        ' Собираем дочерние контролы в точном порядке
        _панельВвода.Controls.Clear()
        If _кнКалендарь IsNot Nothing Then
            _ввод.SetBounds(0, 1, шириночка, 24)
            _кнКалендарь.SetBounds(шириночка + 6, 0, _кнКалендарь.Width, 24)
            _панельВвода.Controls.Add(_кнКалендарь)
            _панельВвода.Controls.Add(_ввод)
        ElseIf тип = "X"c Then
            _ввод.SetBounds(0, 1, шириночка, 24)
            _кнФорма.SetBounds(шириночка + 6, 0, _кнФорма.Width, 24)
            _панельВвода.Controls.Add(_кнФорма)
            _панельВвода.Controls.Add(_ввод)
        Else
            _ввод.SetBounds(0, 1, шириночка, 24)
            _панельВвода.Controls.Add(_ввод)
        End If

        ActiveControl = _ввод
    End Sub

    ' Ширина поля ввода по «Длина» и содержимому (для списков — плюс полоса
    ' прокрутки и запас).
    ' Правило ширины: (кол-во символов) * (ширина ЗНАКА «0» в шрифте поля).
    Private Function ВычислитьШиринуПоля(тип As Char, максДлина As Integer,
                                         варианты As List(Of String)) As Integer
        Dim полоса As Integer = SystemInformation.VerticalScrollBarWidth + 8
        Dim нужно As Integer
        If тип = "C"c Then
            ' The list width is at least six digits wide, or the widest item if wider, plus
            ' scrollbar room.
            Dim макс As Integer = TextRenderer.MeasureText("000000", Font).Width
            If варианты IsNot Nothing Then
                For Each s In варианты
                    макс = Math.Max(макс, TextRenderer.MeasureText(If(s, ""), Font).Width)
                Next
            End If
            нужно = макс + полоса
        Else
            ' With no length, 12 digits are assumed. For example, максДлина 5 gives the width of
            ' "00000" plus 8 px.
            Dim знаков As Integer = If(максДлина > 0, максДлина, 12)
            нужно = TextRenderer.MeasureText(New String("0"c, знаков), Font).Width + 8
            If тип = "X"c Then нужно += полоса
        End If
        Dim предел As Integer = _панельВвода.ClientSize.Width
        ' "X" reserves room for «Форма…»: the 396 px panel leaves at most 310 px for the field.
        If тип = "X"c Then предел -= (_кнФорма.Width + 6)
        Return Math.Max(40, Math.Min(нужно, предел))
    End Function

	
	Private Sub Далее_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The value is only read here or in ЗапуститьФорму. After Отмена it stays "".
        _значение = If(_ввод IsNot Nothing, _ввод.Text, "")
		' Запоминаем набранное / выбранное (целиком) для полей с историей.
		ПоляВвода.ЗапомнитьВвод(_ввод)
	End Sub

	' Enter всегда жмёт «Далее», кроме расчёта в числовом поле.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Enter в числовом поле сначала пробует расчёт; если он выполнен, «Далее» не жмётся.
        If keyData = Keys.Enter AndAlso _числовоеПоле AndAlso _ввод IsNot Nothing AndAlso _ввод.ContainsFocus AndAlso ПоляВвода.РасчётПоEnter(_ввод) Then Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Форма_Click(sender As Object, e As EventArgs)
        ЗапуститьФорму()
    End Sub

    Private Sub XСтрелка_Нажата(sender As Object, e As EventArgs)
        ' Вместо выпадающего списка запускаем форму, причём отложенно (BeginInvoke):
        ' модальное окно не открываем посреди обработки сообщения комбо.
        BeginInvoke(New MethodInvoker(AddressOf ЗапуститьФорму))
    End Sub

    ' Возвращает значение родителю и закрывается с сигналом «запустить форму».
    Private Sub ЗапуститьФорму()
        ' The result is OK just as with «Далее», so callers must check ВыполнитьФорму to tell the
        ' two apart. Input is not saved to history on this path.
        _выполнитьФорму = True
        _значение = If(_ввод IsNot Nothing, _ввод.Text, "")
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        'Поставить у строки операции
        ПоставитьУСтрокиОперации()
        ' (двукратно - на первом заходе фокус иногда не встаёт, если Shown уже отдан).
        ФокусВвода()
        ' A second focus attempt runs after the queued activation messages.
        BeginInvoke(New MethodInvoker(AddressOf ФокусВвода))
    End Sub

    Private Sub ПоставитьУСтрокиОперации()
        Try
            Dim px As Integer
            Dim py As Integer
            If ТочкаПоказа IsNot Nothing Then
                px = ТочкаПоказа.Value.X
                py = ТочкаПоказа.Value.Y
            ElseIf Owner IsNot Nothing AndAlso Owner.Visible Then
                ' The dialog is offset 24 and 64 px from the owner's top-left corner.
                px = Owner.Left + 24
                py = Owner.Top + 64
            Else
                ' Нет ни ТочкиПоказа, ни видимого Owner
                Dim рабочая = Screen.PrimaryScreen.WorkingArea
                ' The dialog is centred horizontally, 80 px below the top of the primary working
                ' area.
                px = рабочая.Left + (рабочая.Width - Width) \ 2
                py = рабочая.Top + 80
            End If
            ' Не дать выехать за край экрана.
            Dim границы = Screen.FromPoint(New Point(px, py)).WorkingArea
            ' Right and bottom are clamped before left and top, so a dialog larger than the screen
            ' sticks to the top-left.
            If px + Width > границы.Right Then px = границы.Right - Width
            If py + Height > границы.Bottom Then py = границы.Bottom - Height
            If px < границы.Left Then px = границы.Left
            If py < границы.Top Then py = границы.Top
            Location = New Point(px, py)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ФокусВвода()
    End Sub

    ' Фокус в поле ввода по повторному Select/Focus — иначе Activated/Shown
    ' иногда отрабатывается до OS активация, и фокус остаётся на кнопке «Далее».
    Private Sub ФокусВвода()
        If _ввод IsNot Nothing Then
            Try
                ActiveControl = _ввод
            Catch
            End Try
            _ввод.Select()
            _ввод.Focus()
            Dim текстовое = TryCast(_ввод, System.Windows.Forms.TextBox)
            If текстовое IsNot Nothing Then
                текстовое.SelectionStart = текстовое.TextLength
                текстовое.SelectionLength = 0
            End If
        End If
    End Sub

    Private Class XComboBox
		Inherits System.Windows.Forms.ComboBox

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203

        ' Клик мышью и стрелка вниз не открывают список, а поднимают СтрелкаНажата.
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' Any left click on the control, the text part included, raises the event and never
            ' opens the list.
            If m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK Then
                RaiseEvent СтрелкаНажата(Me, EventArgs.Empty)
                ' Не передаём в базу — дропа не будет.
            Else
                MyBase.WndProc(m)
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
			' Alt+Down also has KeyCode Down, so it is consumed here as well.
			If e.KeyCode = Keys.Down Then
				e.Handled         = True
				e.SuppressKeyPress = True
				RaiseEvent СтрелкаНажата(Me, EventArgs.Empty)
			Else
				MyBase.OnKeyDown(e)
			End If
		End Sub

        Public Event СтрелкаНажата As EventHandler

    End Class
End Class
