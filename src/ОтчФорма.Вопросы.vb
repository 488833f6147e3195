Partial Public Class ОтчФорма
    '...Элементы панели вопросов формы
    Private WithEvents _новComboBox As ComboBox
    ''' <summary>
    ''' Holds every label, small panel and input of the questions, in creation order.
    ''' ПанельПовторныхЗапросов rebuilds the panel from it using the first five characters of each
    ''' Name ("Panel", "Label", "Combo", "TextB", "Digit", "ДаНет", "КодСч"), so these name prefixes
    ''' must stay.
    ''' </summary>
    Private WithEvents _листControls As List(Of Control)
    Private WithEvents _вводСтроки As TextBox
    Private WithEvents _вводЧисла As TextBox
    Private WithEvents _даНетComboBox As ComboBox
    Private WithEvents _iaComboBox As ComboBox
    Private WithEvents _вводПунктаМенюКнопкаОк As Button
    Private WithEvents _вводСтрокиКнопкаОк As Button
    Private WithEvents _вводЧислаКнопкаОк As Button
    Private WithEvents _вводДаНетКнопкаОк As Button
    Private WithEvents _кнопОкComboBox As Button
    Private WithEvents _кнопОкTextBox As Button
    Private WithEvents _кнопОкDigitBox As Button
    Private WithEvents _кнопОкДаНетComboBox As Button
    Private WithEvents _кнопОкiaComboBox As Button
    Private WithEvents _iaComboBoxКнопкаОк As Button
    Private WithEvents _панельВопросов As FlowLayoutPanel
    Private WithEvents _малПанельВопросов As Panel
    Private WithEvents _выбранComboBox As ComboBox
    Private WithEvents _выбранTextBox As TextBox
    Private WithEvents _выбранDigitBox As TextBox
    Private WithEvents _выбранДаНетComboBox As ComboBox
    Private WithEvents _выбранiaComboBox As ComboBox

    ''' <summary>
    ''' Example: "-M·Три·Два·Один·Выберите·" gives the question "Выберите" and the items "Один",
    ''' "Два", "Три". Fields 1 to Count − 3 are read backwards, and the last field is not used.
    ''' </summary>
    Private Sub МенюВопросов(составСтрокиОтвета() As String, пунктМеню As Integer)
        Dim парамВопроса() As String
        'Помещаем перечисление в массив
        парамВопроса = составСтрокиОтвета(1).Split("·")
        ' Count − 3 items, because one kind field, the question and the final field are not items.
        Dim начС As Integer = парамВопроса.Count - 3   'счетчик цикла
        Dim вопросМеню As String = парамВопроса(начС + 1)    'вопрос меню 
        Dim парамМенюОтчФормы(начС - 1) As String
        Dim макДл As Integer = 0      'максимальная длинна нашего вопроса
        'Заполняем ответами массив
        For i = начС To 1 Step -1
            парамМенюОтчФормы(начС - i) = парамВопроса(i)
            If макДл < парамВопроса(i).Length Then макДл = парамВопроса(i).Length
        Next
        МалаяПанельВопросов()
        ВопросLabel(вопросМеню)
        _новComboBox = New ComboBox
        With _новComboBox
            .Visible = True
            .FormattingEnabled = True
            .Location = New Point(10, 30)
            .Name = "ComboBox" & _индексЭлУправления
            .Font = New Font("Arial", 8.0!)
            .MinimumSize = New System.Drawing.Size(100, 21)
            ' 11 pixels per character of the longest item, at least 100; for example, 15
            ' characters give 165.
            .Size = New Size(макДл * 11, 21)
            ' TabIndex is the 0-based question number, which the re-edit handlers turn into
            ' номерРежима. _индексЭлУправления grows only with inputs, not with labels or panels.
            .TabIndex = _индексЭлУправления
            .Items.AddRange(парамМенюОтчФормы)
            ' Called with 0, so the first item is preselected.
            .SelectedIndex = пунктМеню
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        _листControls.Add(_новComboBox)
        _индексЭлУправления += 1
        _длинаСтрокиВопросов += 20 + _новComboBox.Size.Width

        '...Добавляем в ReportPanel Кнопку ОК Нового ComboBox и комбобокс панели вопросов
        _вводПунктаМенюКнопкаОк = New Button()
        КнопкаОк(_вводПунктаМенюКнопкаОк)
        ReportPanel.Controls.Add(_вводПунктаМенюКнопкаОк)
        _малПанельВопросов.Controls.Add(_новComboBox)
        _новComboBox.Select()

        AddHandler _вводПунктаМенюКнопкаОк.Click, AddressOf _кнопкаОК_Click
    End Sub
    'Обновление ответов на Вопрос ОтчетнаяФорма
    Private Sub newComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _новComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            '...Очищаем ReportPanel
            ReportPanel.Controls.Remove(_вводПунктаМенюКнопкаОк)
            ' The answer is the 1-based item number, not its text.
            _следЗапросФормы(CStr(_новComboBox.SelectedIndex + 1))
        End If
    End Sub

    Private Sub _кнопкаОК_Click(sender As Object, e As EventArgs)
        '...Очищаем кнопку ReportPanel
        ReportPanel.Controls.Remove(_вводПунктаМенюКнопкаОк)
        _следЗапросФормы(CStr(_новComboBox.SelectedIndex + 1))
    End Sub

    Private Sub ВводСтроки(вопросВводаСтроки As String, строкаПоУмолчанию As String, максКолЗнаковСтроки As Integer)
        МалаяПанельВопросов()
        ВопросLabel(вопросВводаСтроки)
        _вводСтроки = New TextBox
        With _вводСтроки
            .Visible = True
            .Location = New Point(10, 30)
            .Name = "TextBox" & _индексЭлУправления
            .MaxLength = максКолЗнаковСтроки
            .MinimumSize = New System.Drawing.Size(100, 21)
            ' 10 pixels per allowed character, at least 100: 8 characters give 100, and 20 give
            ' 200.
            .Size = New Size(максКолЗнаковСтроки * 10, 21)
            .TabIndex = _индексЭлУправления
            .Text = строкаПоУмолчанию
        End With
        _малПанельВопросов.Controls.Add(_вводСтроки)
        _листControls.Add(_вводСтроки)
        _индексЭлУправления += 1
        _длинаСтрокиВопросов += 20 + вопросВводаСтроки.Length * 15

        ПоляВвода.Прикрепить(_вводСтроки, вопросВводаСтроки, вопросВводаСтроки, False)
        _вводСтроки.SelectAll()   'выделяем Строку запроса
        _вводСтроки.Focus()
        '...Добавляем в ReportPanel Кнопку ОК строки ввода
        _вводСтрокиКнопкаОк = New Button()
        КнопкаОк(_вводСтрокиКнопкаОк)
        ReportPanel.Controls.Add(_вводСтрокиКнопкаОк)
        AddHandler _вводСтрокиКнопкаОк.Click, AddressOf _вводСтрокиОК_Click
    End Sub

    Private Sub _вводСтроки_KeyDown(sender As Object, e As KeyEventArgs) Handles _вводСтроки.KeyDown
        ' Enter and the OK button do the same thing: remember the input, remove the button and
        ' send the text.
        If e.KeyCode = Keys.Enter Then
            ПоляВвода.ЗапомнитьВвод(_вводСтроки)
            ReportPanel.Controls.Remove(_вводСтрокиКнопкаОк)
            _следЗапросФормы(_вводСтроки.Text)
        End If
    End Sub

    Private Sub _вводСтрокиОК_Click(sender As Object, e As EventArgs)
        ПоляВвода.ЗапомнитьВвод(_вводСтроки)
        ReportPanel.Controls.Remove(_вводСтрокиКнопкаОк)
        _следЗапросФормы(_вводСтроки.Text)
    End Sub

    Private Sub ВводЧисла(вопросВводаЧисла As String, числоПоУмолчанию As String, знаковПослеЗап As Integer)
        МалаяПанельВопросов()
        ВопросLabel(вопросВводаЧисла)
        _вводЧисла = New TextBox
        With _вводЧисла
            .Visible = True
            .Location = New Point(10, 30)
            .Name = "DigitBox" & _индексЭлУправления
            .AutoSize = True
            .TabIndex = _индексЭлУправления
            .Text = числоПоУмолчанию
        End With
        _малПанельВопросов.Controls.Add(_вводЧисла)
        _листControls.Add(_вводЧисла)
        _индексЭлУправления += 1
        _длинаСтрокиВопросов += 20 + вопросВводаЧисла.Length * 15

        ПоляВвода.Прикрепить(_вводЧисла, вопросВводаЧисла, вопросВводаЧисла, True)
        _вводЧисла.SelectAll()   'выделяем Строку запроса
        _вводЧисла.Focus()
        '...Добавляем в ReportPanel Кнопку ОК строки ввода
        _вводЧислаКнопкаОк = New Button()
        КнопкаОк(_вводЧислаКнопкаОк)
        ReportPanel.Controls.Add(_вводЧислаКнопкаОк)
        AddHandler _вводЧислаКнопкаОк.Click, AddressOf _вводЧислаКнопкаОК_Click
    End Sub
    Private Sub _вводЧисла_KeyDown(sender As Object, e As KeyEventArgs) Handles _вводЧисла.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Расчёт выражения по Enter — перехватываем Enter
            If ПоляВвода.РасчётПоEnter(_вводЧисла) Then
                ' РасчётПоEnter returned True, so the key is consumed and nothing is sent; a later
                ' Enter or OK sends the answer.
                e.Handled = True : e.SuppressKeyPress = True : Exit Sub
            End If
            Dim текст = _вводЧисла.Text
            ПоляВвода.ЗапомнитьВвод(_вводЧисла)
            ReportPanel.Controls.Remove(_вводЧислаКнопкаОк)
            _следЗапросФормы(текст)
        End If
    End Sub

    Private Sub _вводЧислаКнопкаОК_Click(sender As Object, e As EventArgs)
        ' OK follows the same rule as Enter.
        If Not ПоляВвода.РасчётПоEnter(_вводЧисла) Then
            Dim текст = _вводЧисла.Text
            ПоляВвода.ЗапомнитьВвод(_вводЧисла)
            ReportPanel.Controls.Remove(_вводЧислаКнопкаОк)
            _следЗапросФормы(текст)
        End If
    End Sub

    '...Обработка ввода только цифр в строке ввода числа. Допускаем арифметические знаки выражения
    Private Sub _вводЧисла_KeyPress(sender As Object, e As KeyPressEventArgs) Handles _вводЧисла.KeyPress
        If Not (Char.IsDigit(e.KeyChar)) AndAlso e.KeyChar <> Convert.ToChar(Keys.Back) AndAlso
           "+-*/(), .".IndexOf(e.KeyChar) < 0 Then
            e.Handled = True
        End If
    End Sub


    Private Sub ВводДаНет(вопросДаНет As String)
        МалаяПанельВопросов()
        ВопросLabel(вопросДаНет)
        _даНетComboBox = New ComboBox
        With _даНетComboBox
            .Visible = True
            .FormattingEnabled = True
            .Location = New Point(10, 30)
            .Name = "ДаНетComboBox" & _индексЭлУправления
            .Font = New Font("Arial", 8.0!)
            .AutoSize = True
            .TabIndex = _индексЭлУправления
            .Items.Add("Да")
            .Items.Add("Нет")
            ' Item 0 is "Да". The answer sent is inverted: "Да" → "1", "Нет" → "0".
            .SelectedIndex = 0
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        _листControls.Add(_даНетComboBox)
        _индексЭлУправления += 1
        _длинаСтрокиВопросов += 20 + _даНетComboBox.Size.Width
        '...Добавляем в ReportPanel Кнопку ОК Нового ComboBox и комбобокс панели вопросов
        _вводДаНетКнопкаОк = New Button()
        КнопкаОк(_вводДаНетКнопкаОк)
        ReportPanel.Controls.Add(_вводДаНетКнопкаОк)
        _малПанельВопросов.Controls.Add(_даНетComboBox)
        _даНетComboBox.Select()
        AddHandler _вводДаНетКнопкаОк.Click, AddressOf _вводДаНетКнопкаОк_Click
    End Sub
    'Обновление по клавише "Enter" пользователь нажимает "Да" или "Нет". 
    '...Callback на изменение ComboBox ДаНет клавиатурой
    Private Sub _даНетComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _даНетComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            Dim растет As Integer = _даНетComboBox.SelectedIndex
            ReportPanel.Controls.Remove(_вводДаНетКнопкаОк)   'Очищаем ReportPanel
            If растет = 0 Then 'тут разворачиваем ComboBox на 1-Да 0-Нет
                растет = 1
            ElseIf растет = 1 Then
                растет = 0
            End If
            _следЗапросФормы(CStr(растет))
        End If
    End Sub

    '...Callback на нажатие Кнопки ДаНет ComboBox
    Private Sub _вводДаНетКнопкаОк_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_вводДаНетКнопкаОк)   'Очищаем ReportPanel
        Dim растет As Integer = _даНетComboBox.SelectedIndex
        If растет = 0 Then
            растет = 1
        ElseIf растет = 1 Then
            растет = 0
        End If
        _следЗапросФормы(CStr(растет))
    End Sub

    ''' <summary>
    ''' Asks the server for the account name synchronously on the UI thread and overwrites
    ''' _массивСтрокОтвета. The label shows the code, followed by the name when one came back.
    ''' </summary>
    Private Sub ВводСчета(счет As String)
        '...счет для открытия ВыборСчета
        _кодСчета = счет
        '...наименование счета для Вопроса
        _массивСтрокОтвета = Запрос_Ответ($"E [n2 {счет}]", True)
        Dim текСчет As String = ""  ' Пустая строка, если наименование счета не получено
        If _массивСтрокОтвета IsNot Nothing AndAlso _массивСтрокОтвета.Count > 1 Then
            текСчет = " " & _массивСтрокОтвета(1)
        End If
        МалаяПанельВопросов()
        ВопросLabel(счет & текСчет)
        _iaComboBox = New ComboBox
        With _iaComboBox
            .Visible = True
            .FormattingEnabled = True
            .Location = New Point(10, 30)
            .Name = "КодСчета" & _индексЭлУправления
            .Font = New Font("Arial", 8.0!)
            .AutoSize = True
            .TabIndex = _индексЭлУправления
        End With
        _листControls.Add(_iaComboBox)
        _индексЭлУправления += 1
        _длинаСтрокиВопросов += 20 + _iaComboBox.Size.Width
        _малПанельВопросов.Controls.Add(_iaComboBox)
        _iaComboBox.Select()
        '...Добавляем в ReportPanel Кнопку ОК 
        _iaComboBoxКнопкаОк = New Button()
        КнопкаОк(_iaComboBoxКнопкаОк)
        ReportPanel.Controls.Add(_iaComboBoxКнопкаОк)
        AddHandler _iaComboBoxКнопкаОк.Click, AddressOf _iaComboBoxКнопкаОк_Click
    End Sub

    Private Sub _iaComboBoxКнопкаОк_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_iaComboBoxКнопкаОк)   'Очищаем ReportPanel
        _следЗапросФормы(If(_iaComboBox.Text.Trim = "", " ", _iaComboBox.Text))  'пустой ответ передаётся пробелом
    End Sub

    Private Sub _iaComboBoxКнопкаОк_KeyDown(sender As Object, e As KeyEventArgs) Handles _iaComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            If _iaComboBox.Text.Trim = "" Then
                ReportPanel.Controls.Remove(_iaComboBoxКнопкаОк)
                _следЗапросФормы(" ")  'пустой ответ передаётся пробелом
            Else
                ReportPanel.Controls.Remove(_iaComboBoxКнопкаОк)
                _следЗапросФормы(_iaComboBox.Text)
            End If
        End If
    End Sub
    '...Раскрытие списка Выбор Счета по стрелке
    Private Sub _iaComboBox_DropDown(sender As Object, e As EventArgs) Handles _iaComboBox.DropDown
        ' Opening the list, like Down in _iaComboBox_KeyDown, opens a ВыборСчета form for "R " &
        ' code, and the choice returns through СчетИзменился into ПередатьСчет. Assigning the
        ' WithEvents field moves that handler to the newest chooser, so only the last one opened
        ' reports back.
        Dim счет As String = _кодСчета
        счет = счет.Trim
        счет = "R " & счет
        _iaОтчФорма = New ВыборСчета With {.ЗапросДляОтчФормы = счет, .КонтекстОперации = КонтекстОперации}
        _iaОтчФорма.MdiParent = Main
        _iaОтчФорма.Text = "Выбор счета"
        ' In the normal state, the chooser opens over this form's bounds.
        If Me.WindowState = FormWindowState.Normal Then _iaОтчФорма.ГраницыДоПоказа = Me.Bounds
        _iaОтчФорма.Show()
    End Sub

    Private Sub _iaComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _iaComboBox.KeyDown
        If e.KeyCode = Keys.Down Then
            Dim счет As String = _кодСчета
            счет = счет.Trim
            счет = "R " & счет
            _iaОтчФорма = New ВыборСчета With {.ЗапросДляОтчФормы = счет, .КонтекстОперации = КонтекстОперации}
            _iaОтчФорма.MdiParent = Main
            _iaОтчФорма.Text = "Выбор счета"
            If Me.WindowState = FormWindowState.Normal Then _iaОтчФорма.ГраницыДоПоказа = Me.Bounds
            _iaОтчФорма.Show()
        End If
    End Sub

    '...Callback при выборе счета из Формы ВыборСчета 
    Protected Sub ПередатьСчет(счет As String) Handles _iaОтчФорма.СчетИзменился
        _iaComboBox.Text = счет
    End Sub
    Private Sub ПанельВопросов()
        ' Created once per form. Every later question adds its small panel to the same flow panel
        ' and its controls to the same _листControls.
        If _колПанелейВопросов = 0 Then
            _панельВопросов = New FlowLayoutPanel
            With _панельВопросов
                .Visible = True
                .Dock = DockStyle.Left
                .Name = "ПанельВопросов"
                .AutoSize = True
                .BackColor = System.Drawing.Color.DarkGray
                .WrapContents = True
                .AutoScroll = True
            End With
            ГлавПанельОтчФормы.Controls.Add(_панельВопросов)
            _колПанелейВопросов += 1
            '...Если первая панель Вопросов то создаем лист
            _листControls = New List(Of Control)
        End If
    End Sub
    '...Малая панель одного вопроса
    Private Sub МалаяПанельВопросов()
        _малПанельВопросов = New Panel
        With _малПанельВопросов
            .Visible = True
            .AutoSize = True
            ' Example: index 3 gives "Panel3". The name shares its index with the input created
            ' next.
            .Name = "Panel" & CStr(CDbl(_индексЭлУправления))
        End With
        _листControls.Add(_малПанельВопросов)
        _панельВопросов.Controls.Add(_малПанельВопросов)
    End Sub
    '...Обработчик создания Кнопки ОК во всех вопросах
    Private Sub КнопкаОк(control As Object)
        With control
            .Visible = True
            .Anchor = AnchorStyles.Right
            .Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
            ' Sits left of the ВопрФормы button: with the designer sizes, 945 − 33 − 78 = 834.
            ' Anchor Right keeps it there when the panel widens.
            .Location = New System.Drawing.Point(ReportPanel.Size.Width - ВопрФормы.Width - 78, 0)
            .Size = New System.Drawing.Size(78, 29)
            .Name = "_вводОК"
            .Text = "OK"
            .TabStop = True
        End With
    End Sub
    '...Обработчик вставки Вопроса перед полем ввода данных
    Private Sub ВопросLabel(текстВопроса As String)
        Dim лаб As New Label
        With лаб
            .Visible = True
            .Location = New Point(10, 10)
            .AutoSize = True
            .Text = текстВопроса
            .Name = "Label" & _индексЭлУправления
        End With
        _листControls.Add(лаб)
        _малПанельВопросов.Controls.Add(лаб)
    End Sub

    '...Панель повторных ответов на вопросы Отчётной Формы
    Private Sub ПанельПовторныхЗапросов()

        ' Works only after at least one question was asked. Every call builds another flow panel
        ' and re-parents the stored controls into it, adding a fresh OK button and handlers for
        ' each input.
        If _листControls IsNot Nothing Then
            HelpLabel.Text = "Выбирайте поле для корректировки"
            '...Создаем новую панель
            _панельВопросов = New FlowLayoutPanel
            With _панельВопросов
                .Visible = True
                .Dock = DockStyle.Left
                .Name = "ПанельВопросовПовторно"
                .AutoSize = True
                .BackColor = System.Drawing.Color.DarkGray
                .WrapContents = True
                .AutoScroll = True
            End With
            ГлавПанельОтчФормы.Controls.Add(_панельВопросов)
            Dim номерМалойПанели As Integer = 0
            '...Заполняем новую панель Вопросов из List
            For i = 0 To _листControls.Count - 1
                ' Requires every Name to have at least five characters.
                Dim контрол As String = _листControls(i).Name.Substring(0, 5)
                Select Case контрол
                    Case "Panel"
                        _панельВопросов.Controls.Add(_листControls(i))
                        номерМалойПанели = i
                    Case Else
                        ' Controls go into the last small panel seen; МалаяПанельВопросов always
                        ' stores its panel before the question's label and input.
                        _листControls(номерМалойПанели).Controls.Add(_листControls(i))
                        ' Each WithEvents field keeps the last control of its kind, and the
                        ' KeyDown handlers follow that assignment.
                        If контрол = "Combo" Then
                            _выбранComboBox = CType(_листControls(i), ComboBox)
                            AddHandler _выбранComboBox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
                            '...Добавляем в ReportPanel Кнопку ОК Изменившегося  ComboBox
                            _кнопОкComboBox = New Button()
                            КнопкаОк(_кнопОкComboBox)
                            ReportPanel.Controls.Add(_кнопОкComboBox)
                            AddHandler _кнопОкComboBox.Click, AddressOf _кнопОкComboBox_Click
                        ElseIf контрол = "TextB" Then
                            _выбранTextBox = CType(_листControls(i), TextBox)
                            AddHandler _выбранTextBox.TextChanged, AddressOf TextBox_TextChanged
                            '...Добавляем в ReportPanel Кнопку ОК ВЫбранной строки
                            _кнопОкTextBox = New Button()
                            КнопкаОк(_кнопОкTextBox)
                            ReportPanel.Controls.Add(_кнопОкTextBox)
                            AddHandler _кнопОкTextBox.Click, AddressOf _кнопОкTextBox_Click
                        ElseIf контрол = "Digit" Then
                            _выбранDigitBox = CType(_листControls(i), TextBox)
                            AddHandler _выбранDigitBox.TextChanged, AddressOf DigitBox_TextChanged
                            '...Добавляем в ReportPanel Кнопку ОК выбранного числа
                            _кнопОкDigitBox = New Button()
                            КнопкаОк(_кнопОкDigitBox)
                            ReportPanel.Controls.Add(_кнопОкDigitBox)
                            AddHandler _кнопОкDigitBox.Click, AddressOf _кнопОкDigitBox_Click
                        ElseIf контрол = "ДаНет" Then
                            _выбранДаНетComboBox = CType(_листControls(i), ComboBox)
                            AddHandler _выбранДаНетComboBox.SelectedIndexChanged, AddressOf _выбранДаНетComboBox_SelectedIndexChanged
                            '...Добавляем в ReportPanel Кнопку ОК Изменившегося ComboBox
                            _кнопОкДаНетComboBox = New Button()
                            КнопкаОк(_кнопОкДаНетComboBox)
                            ReportPanel.Controls.Add(_кнопОкДаНетComboBox)
                            AddHandler _кнопОкДаНетComboBox.Click, AddressOf _кнопОкДаНетComboBox_Click
                        ElseIf контрол = "КодСч" Then
                            _выбранiaComboBox = CType(_листControls(i), ComboBox)
                            AddHandler _выбранiaComboBox.SelectedIndexChanged, AddressOf _выбранiaComboBox_SelectedIndexChanged
                            '...Добавляем в ReportPanel Кнопку ОК Изменившегося ComboBox
                            _кнопОкiaComboBox = New Button()
                            КнопкаОк(_кнопОкiaComboBox)
                            ReportPanel.Controls.Add(_кнопОкiaComboBox)
                            AddHandler _кнопОкiaComboBox.Click, AddressOf _кнопОкiaComboBox_Click

                        End If
                End Select
            Next
        End If
    End Sub
    '...Обработка ответов Пользователя на Дозапросы Отчетной Формы
    Private Sub _следЗапросФормы(ответНаВопросФормы As String)
        Dim прежнийЗапрос As String = ЗапросДляОтчФормы
        '...Разделитель перед ответом Отчетной Формы
        If ЗапросДляОтчФормы.Substring(ЗапросДляОтчФормы.Length - 1, 1) <> "·" Then ЗапросДляОтчФормы += " ·"
        '...Вставка Ответа в строку запроса Отчетной Формы
        ЗапросДляОтчФормы += (ответНаВопросФормы & "·")
        '...Повторный запрос формы с ответом
        If ТелоСкрипта IsNot Nothing Then
            'Если телоСкрипта заполнено то используем его при создании Отчетной Формы
            _массивСтрокОтвета = Запрос_Ответ_Многочастный(ЗапросДляОтчФормы, ТелоСкрипта, КонтекстОперации)
        Else
            ' By now the request carries the answer. Example: "R 5" with answers "2" then "1"
            ' becomes "R 5 ·2·", then "R 5 ·2·1·". ЗапросДляОтчФормы must not be empty here, and
            ' this request runs on the UI thread, unlike the first one.
            _массивСтрокОтвета = Запрос_Ответ(ЗапросДляОтчФормы, True, КонтекстОперации)
        End If

        ' When the server does not reply, ЗапросДляОтчФормы is restored to its value before the answer.
        If _массивСтрокОтвета Is Nothing OrElse _массивСтрокОтвета.Count < 2 Then
            MessageBox.Show($"Нет ответа сервера на дозапрос формы.{Environment.NewLine}{ЗапросДляОтчФормы}",
                            "Отчётная форма", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ЗапросДляОтчФормы = прежнийЗапрос
            Exit Sub
        End If
        АнализОтвета(_массивСтрокОтвета(0), _массивСтрокОтвета(1))
    End Sub

    '...Формирование Ответа с учетом Измененного Вопроса Формы
    Private Function ЗапросПоИзмененВопросу(номерРежимаФормы As Integer) As String
        ' Rebuilds the request up to the changed question from _парамЗапроса(0), the latest echo.
        ' The count of leading fields comes from _начСтрокаЗапроса, the echo of the first answer.
        ' Example: first echo "R 5", latest "R 5·2·7", question 2 changed → "R 5 ·2·", and the
        ' caller appends the new answer. Answers after the changed question are dropped and asked
        ' again.
        Dim строкаОбъявляющаяОтветы As String = ""  'строка в которую передаем ответы Формы
        Dim парамСтр() As String = _парамЗапроса(0).Split("·")
        Dim количествоПараметров = _начСтрокаЗапроса.Split("·").GetLength(0)
        Dim счетчик As Integer
        'Если количество параметров 1, то в начальной строке запроса нет ответов
        If количествоПараметров = 1 Then
            счетчик = 0
        Else
            '-2 нужны т.к. на -1 стоит Вопрос с его номером ответа на 1 меньше чем номер вопроса
            счетчик = количествоПараметров - 2
        End If
        For i = 0 To (счетчик + номерРежимаФормы - 1)
            If i = 0 Then
                'Если первый параметр то не забываем прибавить пробел
                строкаОбъявляющаяОтветы += парамСтр(i) & " ·"
            Else
                строкаОбъявляющаяОтветы += парамСтр(i) & "·"
            End If
        Next
        Return строкаОбъявляющаяОтветы
    End Function

    '...Обработчик Измененного ComboBox Формы
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        '...Перебираем все контролы и ищем их
        For Each control In _листControls
            ' Gives focus to the changed control, which makes it the current one.
            If sender.Equals(control) Then
                _выбранComboBox = CType(control, ComboBox)
                _выбранComboBox.Focus()
            End If
        Next
    End Sub
    '...Обработчик Измененного TextBox Формы
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs)
        '...Перебираем все контролы и ищем их
        For Each control In _листControls
            If sender.Equals(control) Then
                _выбранTextBox = CType(control, TextBox)
                _выбранTextBox.Focus()
            End If
        Next
    End Sub
    '...Обработчик Измененного DigitBox Формы
    Private Sub DigitBox_TextChanged(sender As Object, e As EventArgs)
        '...Перебираем все контролы и ищем их
        For Each control In _листControls
            If sender.Equals(control) Then
                _выбранDigitBox = CType(control, TextBox)
                _выбранDigitBox.Focus()
            End If
        Next
    End Sub

    Private Sub _выбранДаНетComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        '...Перебираем все контролы и ищем их
        For Each control In _листControls
            If sender.Equals(control) Then
                _выбранДаНетComboBox = CType(control, ComboBox)
                _выбранДаНетComboBox.Focus()
            End If
        Next
    End Sub
    Private Sub _выбранiaComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        '...Перебираем все контролы и ищем их
        For Each control In _листControls
            If sender.Equals(control) Then
                _выбранiaComboBox = CType(control, ComboBox)
                _выбранiaComboBox.Focus()
            End If
        Next
    End Sub

    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub _выбранComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _выбранComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ReportPanel.Controls.Remove(_кнопОкComboBox)      'Очищаем ReportPanel
            ' TabIndex is the 0-based question number, so номерРежима is 1-based.
            Dim номерРежима As Integer = _выбранComboBox.TabIndex + 1
            Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
            строкаОбъявляющаяОтветы += _выбранComboBox.SelectedIndex + 1 & "·"     'Прибавляем номер ответа на единицу больше номера строки
            ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
            ' The corrected request goes out through ЗапросОтвет, and this form closes.
            Me.Close()
        End If
    End Sub
    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub _кнопОкComboBox_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_кнопОкComboBox)      'Очищаем ReportPanel
        Dim номерРежима As Integer = _выбранComboBox.TabIndex + 1
        Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
        строкаОбъявляющаяОтветы += _выбранComboBox.SelectedIndex + 1 & "·"     'Прибавляем номер ответа на единицу больше номера строки
        ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
        Me.Close()
    End Sub

    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub выбранTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _выбранTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ReportPanel.Controls.Remove(_кнопОкTextBox)      'Очищаем ReportPanel
            Dim номерРежима As Integer = _выбранTextBox.TabIndex + 1
            Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
            строкаОбъявляющаяОтветы += _выбранTextBox.Text & "·"     'Прибавляем введённую строку
            ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
            Me.Close()
        End If
    End Sub
    '...Обработка нажатия кнопки дозаполнения строки ОтчФормы
    Private Sub _кнопОкTextBox_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_кнопОкTextBox)      'Очищаем ReportPanel
        Dim номерРежима As Integer = _выбранTextBox.TabIndex + 1
        Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
        строкаОбъявляющаяОтветы += _выбранTextBox.Text & "·"     'Прибавляем введённую строку
        ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
        Me.Close()
    End Sub

    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub выбранDigitBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _выбранDigitBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ReportPanel.Controls.Remove(_кнопОкDigitBox)      'Очищаем ReportPanel
            Dim номерРежима As Integer = _выбранDigitBox.TabIndex + 1
            Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
            строкаОбъявляющаяОтветы += _выбранDigitBox.Text & "·"     'Прибавляем введённое число
            ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
            Me.Close()
        End If
    End Sub

    '...Обработка нажатия кнопки ОК выбранного Числа
    Private Sub _кнопОкDigitBox_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_кнопОкDigitBox)      'Очищаем ReportPanel
        Dim номерРежима As Integer = _выбранDigitBox.TabIndex + 1
        Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
        строкаОбъявляющаяОтветы += _выбранDigitBox.Text & "·"     'Прибавляем введённое число
        ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
        Me.Close()
    End Sub

    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub _выбранДаНетComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _выбранДаНетComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ReportPanel.Controls.Remove(_кнопОкДаНетComboBox)      'Очищаем ReportPanel
            Dim номерРежима As Integer = _выбранДаНетComboBox.TabIndex + 1
            Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
            Dim растет As Integer = _выбранДаНетComboBox.SelectedIndex
            If растет = 0 Then 'тут разворачиваем ComboBox на 1-Да 0-Нет
                растет = 1
            ElseIf растет = 1 Then
                растет = 0
            End If
            строкаОбъявляющаяОтветы += растет & "·"     'Прибавляем ответ Да/Нет
            ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
            Me.Close()
        End If
    End Sub
    '...Обработка нажатия кнопки дозаполнения ДаНет ОтчФормы
    Private Sub _кнопОкДаНетComboBox_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_кнопОкДаНетComboBox)      'Очищаем ReportPanel
        Dim номерРежима As Integer = _выбранДаНетComboBox.TabIndex + 1
        Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
        Dim растет As Integer = _выбранДаНетComboBox.SelectedIndex
        If растет = 0 Then 'тут разворачиваем ComboBox на 1-Да 0-Нет
            растет = 1
        ElseIf растет = 1 Then
            растет = 0
        End If
        строкаОбъявляющаяОтветы += растет & "·"     'Прибавляем ответ Да/Нет
        ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
        Me.Close()
    End Sub

    '...Обработка изменения элемента ДозаполненияФормы
    Private Sub _выбранiaComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles _выбранiaComboBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ReportPanel.Controls.Remove(_кнопОкiaComboBox)      'Очищаем ReportPanel
            ' A blank account is sent as a single space, as with the first answer given by Enter.
            Dim номерРежима As Integer = _выбранiaComboBox.TabIndex + 1
            Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
            строкаОбъявляющаяОтветы += If(_выбранiaComboBox.Text.Trim = "", " ", _выбранiaComboBox.Text) & "·"
            ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
            Me.Close()
        End If
    End Sub
    '...Обработка нажатия кнопки дозаполнения счета ОтчФормы
    Private Sub _кнопОкiaComboBox_Click(sender As Object, e As EventArgs)
        ReportPanel.Controls.Remove(_кнопОкiaComboBox)      'Очищаем ReportPanel
        Dim номерРежима As Integer = _выбранiaComboBox.TabIndex + 1
        Dim строкаОбъявляющаяОтветы = ЗапросПоИзмененВопросу(номерРежима)
        строкаОбъявляющаяОтветы += If(_выбранiaComboBox.Text.Trim = "", " ", _выбранiaComboBox.Text) & "·"
        ЗапросыКСерверуФорма.ЗапросОтвет(строкаОбъявляющаяОтветы, "")
        Me.Close()
    End Sub

    '...Обработчик запроса на режим дозаполнения Формы пользователем
    Private Sub ВопрФормы_Click(sender As Object, e As EventArgs) Handles ВопрФормы.Click
        ПанельПовторныхЗапросов()
    End Sub

    '...Режим исправления Вопроса Отчетной Формы (Q в списке формы; в поле ответа это буква)
    Private Sub Q_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Q AndAlso ОтчФормаListBox.Focused Then
            ПанельПовторныхЗапросов()
        End If
    End Sub


    '...Исполнение голых N-запросов и автоматических запросов после заполнения формы
    Private Sub ВыполнитьЗагрузочныеNЗапросы()
        ' Bare N-queries run after every parse; AUTO ones run only after the first.
        If _голыеNЗапросы.Count > 0 Then ВыполнитьЦепочкуЗапросов(_голыеNЗапросы, False)
        If _автоNЗапросы.Count > 0 AndAlso Not _автоВыполнен Then
            _автоВыполнен = True
            ВыполнитьЦепочкуЗапросов(_автоNЗапросы, False)

        End If
    End Sub

    '...Обработка цепочки запросов к серверу
    Private Sub ВыполнитьЦепочкуЗапросов(запросы As List(Of String), сПодстановкой As Boolean)
        ' Накопительные команды O/A/D собираются в аккумулятор и уходят в конце одним пакетом,
        ' остальные запросы отправляются сразу.
        Dim цепАккум As New List(Of String)
        ' Other queries go out one by one as they are met. O, A and D queries are collected with
        ' their first letter upper-cased and sent together after the loop, even when #NULL stopped
        ' it. Example: "o x", "R 5", "a y", "#CLOSE" sends "R 5", then the batch "O x", "A y", and
        ' the form closes afterwards.
        For i = 0 To запросы.Count - 1
            Dim запрос = запросы(i)
            If сПодстановкой Then
                ' подстановка переменных выбранной строки (#N)
                запрос = АнализЗапроса(запрос)
            End If
            ' An empty first query (for example, when #0 could not be filled) stops the chain;
            ' later empty ones are skipped.
            If запрос = "" Then
                If i <> 0 Then Continue For
                Exit For
            End If
            ' "#" directives other than #NULL and #CLOSE are ignored.
            If String.Equals(запрос, "#NULL", StringComparison.OrdinalIgnoreCase) Then
                '...#NULL в любом месте цепочки прерывает её без продолжения
                Exit For
            ElseIf запрос.StartsWith("#") Then
                ' Клиентская директива формы — сервер её не знает, обрабатывается здесь
                If запрос.ToUpper.StartsWith("#CLOSE") Then ОтложенноЗакрытьФорму()
            ElseIf ЭтоНакопительнаяДиректива(запрос) Then
                ' Накопительная команда — в аккумулятор, уйдёт в конце
                цепАккум.Add(Char.ToUpperInvariant(запрос(0)) & запрос.Substring(1))
            Else
                ЗапросыКСерверуФорма.ЗапросОтвет(запрос, КонтекстОперации)
            End If
        Next
        ЗапросыКСерверуФорма.ЗапросПакетом(цепАккум, КонтекстОперации)
    End Sub

    ' Накопительная команда цепочки по первой букве: O, A, D
    Private Shared Function ЭтоНакопительнаяДиректива(запрос As String) As Boolean
        ' Callers pass non-empty queries only.
        Dim k = Char.ToUpperInvariant(запрос(0))
        Return k = "O"c OrElse k = "A"c OrElse k = "D"c
    End Function

    ' Отложенное закрытие формы — вне цепочки, через BeginInvoke на UI-поток
    Private Sub ОтложенноЗакрытьФорму()
        Try
            ' BeginInvoke lets the chain and the key handling finish before Close runs. A failure
            ' when the handle is gone is ignored.
            Me.BeginInvoke(CType(Sub() Me.Close(), MethodInvoker))
        Catch
        End Try
    End Sub

    '=========================Клавишные упрстроки выбранной строки списка================================
    ' Выполняет упрстроки выбранной строки, назначенные на клавишу.
    ' Возвращает True если найдены соответствующие строки и они выполнены.
    Private Function ОбработатьКлавишуУпрСтрок(имяКлавиши As String) As Boolean
        Dim индекс As Integer = ОтчФормаListBox.SelectedIndex
        If индекс < 0 Then Return False
        '...Контент строки — массив где [0] это строка, а остальные упрстроки
        If _a(индекс).GetUpperBound(0) = 0 Then Return False
        ' Names are compared canonically, so "Return" matches lines keyed ENTER, CR or RETURN; for
        ' example, "N:CR: R 5" runs on Enter.
        Dim canonKey = имяКлавиши.Trim.ToUpper
        Dim цепочка As New List(Of String)
        For j = 1 To _a(индекс).GetUpperBound(0)
            If КанонКлавишиУпрСтроки(_a(индекс)(j)) = canonKey Then
                ' Алиасы одной клавиши (ENTER/CR/RETURN) перетирают друг друга на этапе заполнения _a
                Dim запрос = ЗапросУпрСтроки(_a(индекс)(j))
                If запрос <> "" Then цепочка.Add(запрос)
            End If
        Next

        ' With nothing to run, the caller lets the key through.
        If цепочка.Count = 0 Then Return False  ' нет исполняемых команд
        ВыполнитьЦепочкуЗапросов(цепочка, True)
        Return True
    End Function

    '...Есть ли клавишная упрстрока у текущей строки формы
    Public Function ЕстьКлавишнаяСтрока(имяКлавиши As String) As Boolean
        ' Uses the same match as ОбработатьКлавишуUprСтрок, without running anything.
        Dim индекс As Integer = ОтчФормаListBox.SelectedIndex
        If индекс < 0 Then Return False
        '...Контент строки — массив где [0] это строка, а остальные упрстроки
        If _a(индекс).GetUpperBound(0) = 0 Then Return False
        Dim canonKey = имяКлавиши.Trim.ToUpper
        For j = 1 To _a(индекс).GetUpperBound(0)
            If КанонКлавишиУпрСтроки(_a(индекс)(j)) = canonKey Then Return True
        Next
        Return False
    End Function

    '...Клавиши списка: упрстроки по имени клавиши (с Shift для F1..F12 — SHIFTFn)
    Private Sub ОтчФормаListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ОтчФормаListBox.KeyDown
        Dim имяКлавиши As String = e.KeyCode.ToString()
        ' Names come from Keys: "F5" stays "F5", and Shift+F5 becomes "SHIFTF5". Names are
        ' upper-cased when compared.
        If e.Shift AndAlso e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F12 Then
            имяКлавиши = "SHIFT" & имяКлавиши
        End If
        ' ОтчФормаListBoxEnter_KeyDown skips keys already marked handled.
        If ОбработатьКлавишуУпрСтрок(имяКлавиши) Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    '...Перенос строк формы в Редактор скриптов
    Friend Sub ПеренестиВРедактор()
        Dim редактор As New РедакторСкриптов With {.MdiParent = Main}
        редактор.ЗагрузитьТекстФормы(СтрокиДляЭкспорта(), Me.Text)
        редактор.Show()
    End Sub

    '...Экспорт строк формы в Excel; имя файла — из имени запроса, активного фильтра и логина
    Friend Sub ЭкспортВExcel()
        Dim имяЗапроса As String = ""
        Dim имяФайла As String, логин As String
        If Not String.IsNullOrEmpty(ЗапросДляОтчФормы) Then
            Dim стр As String = ЗапросДляОтчФормы
            ' The file name comes from the first line of the request, up to ":" and after the
            ' first space. Example: request "R ОБОРОТЫ:10", active filter "Касса" and login
            ' "kassir" give "ОБОРОТЫ·Касса_kassir". Without a space, the title is used instead.
            Dim конецСтроки As Integer = стр.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            If конецСтроки >= 0 Then стр = стр.Substring(0, конецСтроки)
            Dim двоеточие As Integer = стр.IndexOf(":"c)
            If двоеточие >= 0 Then стр = стр.Substring(0, двоеточие)
            стр = стр.Trim()
            Dim пробел As Integer = стр.IndexOf(" "c)
            If пробел >= 0 Then имяЗапроса = стр.Substring(пробел + 1).Trim()
        End If
        If имяЗапроса.Length = 0 Then имяЗапроса = Me.Text
        имяФайла = имяЗапроса
        If _фильтры IsNot Nothing AndAlso АктивныйФильтр >= 0 AndAlso АктивныйФильтр < _фильтры.Count Then
            Dim фильтр As String = If(_фильтры(АктивныйФильтр).Название, "").Trim()
            If фильтр.Length > 0 Then имяФайла = имяФайла & "·" & фильтр
        End If
        логин = If(ГлобДанные.Логин, "").Trim()
        If логин.Length > 0 Then имяФайла = имяФайла & "_" & логин
        МодульЭкспортаExcel.ЭкспортОтчётаВExcel(СтрокиДляЭкспорта(), Me.Text, имяФайла)
    End Sub

    ' Имя клавиши упрстроки — всё после префикса «N:» до следующего «:».
    ' Распознаются только известные клавиши, иначе пустая строка:
    Private Shared Function ИмяКлавишиУпрСтроки(упрСтрока As String) As String
        ' Callers pass lines starting with "N:" or "n:", so there are at least two characters.
        ' Examples: "N:F5: R 10" → "F5"; "N:shiftf2:x" → "SHIFTF2"; "N:SHIFTF10:x" and "N: R 10" →
        ' "".
        Dim charPos As Integer = 2  ' отбрасываем первые 2 символа («N:»)
        Dim имяКлавиши As String = упрСтрока.Substring(charPos)
        Dim posColon As Integer = имяКлавиши.IndexOf(":"c)
        ' A colon right after the prefix ("N::...") also gives "".
        If posColon <= 0 Then Return ""
        Dim key As String = имяКлавиши.Substring(0, posColon).Trim.ToUpper
        Select Case key
            Case "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12" : Return key
            Case "SHIFTF1", "SHIFTF2", "SHIFTF3", "SHIFTF4", "SHIFTF5", "SHIFTF6", "SHIFTF7", "SHIFTF8", "SHIFTF9" : Return key
            Case "ENTER", "RETURN", "CR", "AUTO", "NAME" : Return key
            Case Else : Return ""
        End Select
    End Function

    ' Каноническое имя клавиши упрстроки.
    ' Все псевдонимы одной клавиши (ENTER, CR, RETURN) сводятся к одному имени,
    ' чтобы регистрация и поиск упрстрок не расходились.
    Private Shared Function КанонКлавишиУпрСтроки(упрСтрока As String) As String
        Dim key As String = ИмяКлавишиУпрСтроки(упрСтрока)
        If key = "ENTER" OrElse key = "CR" Then Return "RETURN"
        Return key
    End Function

    ' Запрос упрстроки — всё после «клавиша:», с обрезкой пробелов.
    Private Shared Function ЗапросУпрСтроки(упрСтрока As String) As String
        Dim charPos As Integer = 2
        Dim rest As String = упрСтрока.Substring(charPos)
        ' Unknown keys stay in the query: "N:F5: R 10" → "R 10", but "N:XYZ:R 10" → "XYZ:R 10".
        If ИмяКлавишиУпрСтроки(упрСтрока) = "" Then
            Return rest.Trim
        Else
            Return rest.Substring(rest.IndexOf(":"c) + 1).Trim
        End If
    End Function

    '...Подстановка переменных выбранной строки в запрос (#N)
    Private Function АнализЗапроса(запросСерверу As String) As String
        'Проверка наличия знаков подстановки
        If InStr(1, запросСерверу, "#") = 0 Then Return запросСерверу
        Dim переменноеПодстановки As String()

        '...Разбираем выбранную строку на переменные подстановки
        Dim списокПеременныхПодстановки As New List(Of String)
        ' Only "│" splits the row by columns; otherwise single spaces separate the variables.
        ' Empty pieces are dropped and the rest are trimmed.
        If InStr(1, ОтчФормаListBox.Text, "│") > 0 Then
            переменноеПодстановки = ОтчФормаListBox.Text.Split("│")
            For n = 0 To переменноеПодстановки.Count - 1
                If переменноеПодстановки(n) <> "" Then списокПеременныхПодстановки.Add(переменноеПодстановки(n).Trim)
            Next
        Else
            переменноеПодстановки = ОтчФормаListBox.Text.Split(" ")
            For n As Integer = 0 To переменноеПодстановки.Count - 1
                If переменноеПодстановки(n) <> "" Then
                    списокПеременныхПодстановки.Add(переменноеПодстановки(n).Trim)
                End If
            Next
        End If

        '...Собираем запрос за один проход (#N — N-я переменная, #0 — первая переменная)
        Dim стр As New System.Text.StringBuilder()
        ' Example: row "│ 10 │ Касса │" with query "R #2 ##1" gives "R Касса #1". Only one digit
        ' is read, so "#12" is variable 1 followed by "2". A "#" at the very end stays as it is.
        Dim i As Integer = 0
        Dim длина As Integer = запросСерверу.Length
        Do While i < длина
            Dim curCh = запросСерверу(i)
            If curCh = "#"c AndAlso i + 1 < длина Then
                Dim curNext = запросСерверу(i + 1)
                If curNext = "#"c Then
                    '...Двойной # — буквальный знак
                    стр.Append("#"c)
                    i += 2
                Continue Do
                ElseIf Char.IsDigit(curNext) Then
                    '...знак и за ним цифра: 0 — первая переменная (строка не должна начинаться с пробела), иначе переменная №n
                    Dim num As Integer = AscW(curNext) - AscW("0"c)
                    If num = 0 Then
                        Dim str As String = ОтчФормаListBox.Text
                        ' #0 empties the whole result when the row is empty, starts with a space,
                        ' or has no variables, which stops or skips the query in
                        ' ВыполнитьЦепочкуЗапросов. A #n beyond the variable count inserts
                        ' nothing.
                        If str.Length = 0 OrElse str(0) = " "c OrElse списокПеременныхПодстановки.Count = 0 Then
                            Return ""
                        End If
                        стр.Append(списокПеременныхПодстановки(0))
                    ElseIf списокПеременныхПодстановки.Count >= num Then
                        стр.Append(списокПеременныхПодстановки(num - 1))
                    End If
                    i += 2
                    Continue Do
                End If
            End If
            стр.Append(curCh)
            i += 1
        Loop
        Return стр.ToString.Trim
    End Function
End Class
