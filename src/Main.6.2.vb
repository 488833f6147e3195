' Two modal settings dialogs of the main MDI window, plus its Dispose override. The
' key-definitions dialog reads the current login's Alt+F macro rows from a tab- and
' line-feed-delimited user setting and shows eight of them in a grid. On OK it writes them back,
' keeping other logins' lines, then rebuilds macros. The arguments-and-filters dialog loads
' per-form argument and filter tables through АргументыФильтры and edits them through a Клик
' helper bound to its controls. It checks Shift+F clashes, saves through АргументыФильтры and
' makes open ОтчФорма children reapply the data. Both dialogs show the same form again in a loop
' so the user can go back and fix duplicate keys, and Cancel returns before anything is saved.
Imports System.ComponentModel

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each stored line holds login, Alt number, name and command separated by tabs. For example,
    ''' "user1", "3", "Report", "cmd" joined by tabs becomes a grid row bound to Alt+F3 when user1
    ''' is logged in.
    ''' </summary>
    Private Sub ПоказатьДиалогОпределенийКлавиш()
        ' A null login is treated as "", so lines stored with an empty login field then belong to
        ' it.
        Dim ТекЛог As String = If(ГлобДанные.Логин, "")

        ' Eight fixed slots are blanked first so that unused slots appear as empty grid rows.
        Dim Записи(7) As ЗаписьМакроса
        For Инд As Integer = 0 To 7
            Записи(Инд).Альт = 0 : Записи(Инд).Название = "" : Записи(Инд).Команда = ""
        Next

        Dim ЦелевыхСтрок As Integer = 0
        ' RemoveEmptyEntries drops blank lines, and a null setting yields no lines at all.
        For Each Стр As String In If(My.Settings.ОпределенияКлавиш, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim ЧастиСтроки As String() = Стр.Split(ControlChars.Tab)
            If ЧастиСтроки.Length < 4 Then Continue For
            ' The login match is ordinal and case-insensitive, so "USER1" and "user1" share the
            ' same rows.
            If String.Compare(ЧастиСтроки(0), ТекЛог, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
            ' Only the first eight matching lines are loaded, and later ones are not shown.
            If ЦелевыхСтрок >= 8 Then Exit For
            ' A non-numeric Alt field leaves а at 0, which the grid then shows as the empty
            ' choice.
            Dim а As Integer = 0 : Integer.TryParse(ЧастиСтроки(1), а) : Записи(ЦелевыхСтрок).Альт = а : Записи(ЦелевыхСтрок).Название = ЧастиСтроки(2) : Записи(ЦелевыхСтрок).Команда = ЧастиСтроки(3)
            ЦелевыхСтрок += 1
        Next

        Using Фрм As New Form()
            Фрм.Text = "Определения клавиш" : Фрм.FormBorderStyle = FormBorderStyle.FixedDialog : Фрм.MinimizeBox = False : Фрм.MaximizeBox = False : Фрм.ShowInTaskbar = False : Фрм.StartPosition = FormStartPosition.CenterParent : Фрм.ClientSize = New Size(560, 290)
            Dim Сетка As New DataGridView() With {.Left = 10, .Top = 10, .Width = 540, .Height = 220, .AllowUserToAddRows = False, .RowHeadersVisible = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .EditMode = DataGridViewEditMode.EditOnEnter, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None}
            ' The choices are "" and "1" to "9", and the empty entry means no Alt+F key.
            Dim АльтКол As New DataGridViewComboBoxColumn With {.HeaderText = "Alt+F", .Width = 70}
            АльтКол.Items.Add("") : For K As Integer = 1 To 9 : АльтКол.Items.Add(CStr(K)) : Next
            АльтКол.FlatStyle = FlatStyle.Flat : Сетка.Columns.Add(АльтКол)
            Dim НазКол As New DataGridViewTextBoxColumn() With {.HeaderText = "Название", .Width = 150, .MaxInputLength = 20}
            Сетка.Columns.Add(НазКол)
            Dim КомандКол As New DataGridViewTextBoxColumn() With {.HeaderText = "Командная строка", .Width = 310, .MaxInputLength = 41, .MinimumWidth = 200}
            Сетка.Columns.Add(КомандКол)
            For Инд As Integer = 0 To 7
                ' Alt 0 is displayed as "" so that it matches the combo's empty item.
                Dim зн As String = If(Записи(Инд).Альт > 0, CStr(Записи(Инд).Альт), "")
                Сетка.Rows.Add(зн, Записи(Инд).Название, Записи(Инд).Команда) : Сетка.Rows(Инд).Height = 26
            Next
            Фрм.Controls.Add(Сетка)

            Dim ОКБтн As New Button() With {.Text = "OK", .Left = 380, .Top = 248, .Width = 80, .Height = 28, .DialogResult = DialogResult.OK}
            Dim ОтмБтн As New Button() With {.Text = "Отмена", .Left = 470, .Top = 248, .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
            Фрм.Controls.AddRange({ОКБтн, ОтмБтн}) : Фрм.AcceptButton = ОКБтн : Фрм.CancelButton = ОтмБтн

            ' The OK click is also routed to Клик1 on a new Клик instance.
            Dim МойКлик As New Клик
            Dim РезультатЗаписи As New List(Of ЗаписьМакроса)
            AddHandler ОКБтн.Click, AddressOf МойКлик.Клик1

            ' Holds the positive Alt numbers of kept rows. When two rows both use 2, the count is
            ' 2 but the distinct count is 1, so a warning appears: No shows the dialog again and
            ' Yes saves the duplicates as they are.
            Dim Дубли As List(Of Integer)
            ' The same form is shown again on each pass, because ShowDialog hides it rather than
            ' disposing it, and Using disposes it once at the end.
            Do
                ' Cancel or closing the dialog exits without touching the settings.
                If Фрм.ShowDialog(Me) <> DialogResult.OK Then Return
                РезультатЗаписи.Clear() : Дубли = New List(Of Integer)
                For Строка As Integer = 0 To 7
                    ' Null cells read as "", and all other values are trimmed.
                    Dim ЗначенияСтроки As String = If(Сетка.Rows(Строка).Cells(0).Value IsNot Nothing, CStr(Сетка.Rows(Строка).Cells(0).Value).Trim(), "") : Dim Названиеами As String = If(Сетка.Rows(Строка).Cells(1).Value IsNot Nothing, CStr(Сетка.Rows(Строка).Cells(1).Value).Trim(), "") : Dim Команда As String = If(Сетка.Rows(Строка).Cells(2).Value IsNot Nothing, CStr(Сетка.Rows(Строка).Cells(2).Value).Trim(), "")
                    ' Rows with neither a name nor a command are dropped, even when an Alt key was
                    ' chosen.
                    If Названиеами.Length = 0 AndAlso Команда.Length = 0 Then
                    Else
                        ' An empty Alt cell fails TryParse and gives 0, which is saved but not
                        ' counted as a duplicate.
                        Dim Зн As Integer = 0 : Integer.TryParse(ЗначенияСтроки, Зн) : Dim зн1 As New ЗаписьМакроса() With {.Альт = Зн, .Название = Названиеами, .Команда = Команда}
                        РезультатЗаписи.Add(зн1) : If Зн > 0 Then Дубли.Add(Зн)
                    End If
                Next
            Loop While Дубли.Count <> Дубли.Distinct().Count() AndAlso MessageBox.Show("Одна Alt+F-клавиша назначена нескольким строкам." & Environment.NewLine & "Сохранить? (поздняя строка перекроет раннюю, как в CLW32)." & Environment.NewLine & "«Нет» — вернуться в диалог.", "Определения клавиш", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No

            ' Rebuilds the whole setting: lines of other logins are copied unchanged, then the
            ' current login's new rows are appended.
            Dim СтараяВерсия As String = If(My.Settings.ОпределенияКлавиш, "") : Dim ИтоговПоФорме As New Text.StringBuilder()
            For Each Стр As String In СтараяВерсия.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim ЧастиСтроки As String() = Стр.Split(ControlChars.Tab)
                If ЧастиСтроки.Length < 1 Then Continue For
                ' Every line of the current login is dropped here, including lines the loader
                ' skipped for having fewer than four fields or for coming after the eighth.
                If String.Compare(ЧастиСтроки(0), ТекЛог, StringComparison.OrdinalIgnoreCase) = 0 Then Continue For
                ИтоговПоФорме.Append(Стр).Append(ControlChars.Lf)
            Next
            ' Only kept rows are written, so clearing every row leaves the login with no lines at
            ' all.
            For Each зн As ЗаписьМакроса In РезультатЗаписи
                ИтоговПоФорме.Append(ТекЛог).Append(ControlChars.Tab) : ИтоговПоФорме.Append(зн.Альт).Append(ControlChars.Tab) : ИтоговПоФорме.Append(зн.Название).Append(ControlChars.Tab) : ИтоговПоФорме.Append(зн.Команда).Append(ControlChars.Lf)
            Next
            ' The setting is saved before the macro rebuild, so the change persists even if the
            ' rebuild throws.
            My.Settings.ОпределенияКлавиш = ИтоговПоФорме.ToString() : My.Settings.Save()
            ПерестроитьМакросы()
        End Using
    End Sub

    ''' <summary>
    ''' Shows eight form slots with argument and filter grids, and on OK checks Shift+F clashes per
    ''' form and then saves the data of all forms.
    ''' </summary>
    Private Sub ПоказатьДиалогАргументовФильтров()
        ' Загружаем данные
        Dim ТекЛог As String = ГлобДанные.Логин
        ' Maps each form name to its argument and filter arrays, and the code below indexes both
        ' arrays from 0 to 7, so each must hold at least eight entries.
        Dim Записи As Dictionary(Of String, (Аргументы As АргументыФильтры.ЗаписьАргФ(), Фильтры As АргументыФильтры.ЗаписьАргФ())) = АргументыФильтры.ЗагрузитьВсеЗаписи()

        ' Собираем имена форм в список
        Dim ИменаФорм(7) As String
        Dim ИндФор As Integer = 0
        ' Only the first eight keys, in the dictionary's enumeration order, get slots, and unused
        ' slots stay Nothing.
        For Each Клч As String In Записи.Keys
            If ИндФор >= 8 Then Exit For
            ИменаФорм(ИндФор) = Клч
            ИндФор += 1
        Next

        ' Индекс текущей записи
        Dim ТекИн As Integer = 0

        ' Основная форма диалога
        Dim Фрм As New Form()
        Фрм.Text = "Аргументы и фильтры"
        Фрм.FormBorderStyle = FormBorderStyle.FixedDialog
        Фрм.MinimizeBox = False
        Фрм.MaximizeBox = False
        Фрм.ShowInTaskbar = False
        Фрм.StartPosition = FormStartPosition.CenterParent
        Фрм.ClientSize = New Size(900, 460)

        ' ListBox со списком форм
        Dim СписокФорм As New ListBox()
        СписокФорм.Left = 10 : СписокФорм.Top = 50 : СписокФорм.Width = 160 : СписокФорм.Height = 220
        For Инд As Integer = 0 To 7
            ' Names are upper-cased both for display and for lookup, and a slot with no name shows
            ' "(не задано)".
            Dim ИмяФ As String = If(ИменаФорм(Инд), "").ToUpperInvariant()
            Dim ПоказатьИмя As String = If(ИмяФ <> "", ИмяФ, "(не задано)")
            ' Показываем наличие данных
            If ИмяФ <> "" AndAlso Записи.ContainsKey(ИмяФ) Then
                ' A row counts only if it has a name and at least one of Строка1 or Строка2. The
                ' suffix " А", " Ф" or both marks the forms that have such arguments or filters,
                ' for example "SALES А Ф".
                Dim ЕстьАрг As Boolean = False, ЕстьФил As Boolean = False
                For Стр As Integer = 0 To 7
                    Dim Аг = Записи(ИмяФ).Аргументы(Стр) : If Аг.Строка1 <> "" OrElse Аг.Строка2 <> "" Then If Аг.Название <> "" Then ЕстьАрг = True
                    Dim Фл = Записи(ИмяФ).Фильтры(Стр) : If Фл.Строка1 <> "" OrElse Фл.Строка2 <> "" Then If Фл.Название <> "" Then ЕстьФил = True
                Next
                Dim пост As String = ""
                If ЕстьАрг Then пост &= " А"
                If ЕстьФил Then пост &= " Ф"
                ПоказатьИмя &= пост
            End If
            СписокФорм.Items.Add(ПоказатьИмя)
        Next
        СписокФорм.SelectedIndex = 0

        ' Заголоки
        Dim InIm As New Label() With {.Text = "Имя формы:", .Left = 10, .Top = 10, .Width = 160, .AutoSize = True}

        ' TextBox для имени формы
        Dim ИмяПоле As New TextBox() With {.Left = 10, .Top = 28, .Width = 160, .MaxLength = 8, .CharacterCasing = CharacterCasing.Upper}

        Dim НадпАрг As New Label() With {.Text = "Аргументы:", .Left = 185, .Top = 10, .AutoSize = True}

        ' DataGridView для аргументов
        Dim СеткаАрг As New DataGridView() With {
            .Left = 185,
            .Top = 28,
            .Width = 700,
            .Height = 130,
            .AllowUserToAddRows = False,
            .RowHeadersVisible = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .EditMode = DataGridViewEditMode.EditOnEnter,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        }

        ' Колонка Shift
        Dim КолШифт As New DataGridViewComboBoxColumn() With {.HeaderText = "Shift", .Width = 55}
        КолШифт.Items.Add("")
        For K As Integer = 1 To 9 : КолШифт.Items.Add(CStr(K)) : Next
        КолШифт.FlatStyle = FlatStyle.Flat
        СеткаАрг.Columns.Add(КолШифт)

        ' Колонка Название
        СеткаАрг.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Название", .Width = 160, .MaxInputLength = 20})

        ' Колонка Строка1
        СеткаАрг.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Строка1", .Width = 130, .MaxInputLength = 12})

        ' Колонка Строка2
        СеткаАрг.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Строка2", .Width = 130, .MaxInputLength = 12})

        ' Колонка чекбокс
        СеткаАрг.Columns.Add(New DataGridViewCheckBoxColumn() With {.HeaderText = "По умолчанию", .Width = 110})

        ' Инициализируем 8 строк аргументов
        For Инд As Integer = 0 To 7
            СеткаАрг.Rows.Add("", "", "", "", False)
            СеткаАрг.Rows(Инд).Height = 22
        Next

        ' Заголовогок фильтров
        Dim НадпФил As New Label() With {.Text = "Фильтры:", .Left = 185, .Top = 165, .AutoSize = True}

        ' DataGridView для фильтров
        Dim СеткаФил As New DataGridView() With {
            .Left = 185,
            .Top = 183,
            .Width = 590,
            .Height = 130,
            .AllowUserToAddRows = False,
            .RowHeadersVisible = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .EditMode = DataGridViewEditMode.EditOnEnter,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        }

        ' Колонка Shift ComboBox
        Dim КолШифтФил As New DataGridViewComboBoxColumn() With {.HeaderText = "Shift", .Width = 55}
        КолШифтФил.Items.Add("")
        For Инд As Integer = 1 To 9 : КолШифтФил.Items.Add(CStr(Инд)) : Next
        КолШифтФил.FlatStyle = FlatStyle.Flat
        СеткаФил.Columns.Add(КолШифтФил)

        ' Колонка Название
        СеткаФил.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Название", .Width = 160, .MaxInputLength = 20})

        ' Колонка Строка1
        СеткаФил.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Строка1", .Width = 130, .MaxInputLength = 12})

        ' Колонка Строка2
        СеткаФил.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Строка2", .Width = 130, .MaxInputLength = 12})

        ' Инициализируем строки фильтров
        For Инд As Integer = 0 To 7
            СеткаФил.Rows.Add("", "", "", "")
            СеткаФил.Rows(Инд).Height = 22
        Next

        ' Кнопки диалога
        Dim ОКБтн As New Button() With {.Text = "OK", .Left = 720, .Top = 420, .Width = 80, .Height = 28, .DialogResult = DialogResult.OK}
        Dim ОтмБтн As New Button() With {.Text = "Отмена", .Left = 810, .Top = 420, .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
        Фрм.Controls.AddRange({InIm, ИмяПоле, СписокФорм, НадпАрг, СеткаАрг, НадпФил, СеткаФил, ОКБтн, ОтмБтн})
        Фрм.AcceptButton = ОКБтн : Фрм.CancelButton = ОтмБтн

        ' переключение формы и подстановка в поля нужных значений
        Dim Клик4 As New Клик(This:=Me, ИмяПоле:=ИмяПоле, СписокФорм:=СписокФорм, СетАрг:=СеткаАрг, СеткаФил:=СеткаФил, ИменаФрм:=ИменаФорм, Записи:=Записи, ТекИн2:=ТекИн) : Клик4.Клик4()

        ' Set by the check below, which stops at the first clash through Exit For, so each pass
        ' reports only one message.
        Dim ЕстьДубликат As Boolean
        Dim СообОшибке As String = ""
        ' Repeats while a clash is found and the user answers No, and answering Yes saves the data
        ' with the clash in place.
        Do
            ' Cancel disposes the form and returns before СохранитьВсеЗаписи runs, so nothing is
            ' saved.
            If Фрм.ShowDialog(Me) <> DialogResult.OK Then Фрм.Dispose() : Return
            Клик4.ПрименитьКЗаписи() ' сохраняем измененные данные в Записи для текущей формы

            ' Проверяем отсутствие дубликатов (Shift)
            ЕстьДубликат = False : СообОшибке = ""
            For Fr As Integer = 0 To 7
                ' Keys are trimmed here but not upper-cased, unlike the list display, and empty
                ' slots and names missing from Записи are skipped.
                Dim fr1 As String = If(ИменаФорм(Fr), "").Trim() : If fr1 = "" OrElse Not Записи.ContainsKey(fr1) Then Continue For
                Dim инфо As (Аргументы As АргументыФильтры.ЗаписьАргФ(), Фильтры As АргументыФильтры.ЗаписьАргФ()) = Записи(fr1)

                ' Проверяем Аргументы и Фильтры
                Dim ВсеШиф As New List(Of Integer)
                ' Arguments and filters share one Shift list per form, so Shift+F3 on both an
                ' argument and a filter of the same form is a clash, while different forms are
                ' never compared.
                For Снт As Integer = 0 To 7
                    Dim arg As АргументыФильтры.ЗаписьАргФ = инфо.Аргументы(Снт)
                    ' A Shift of 0 means the key is unassigned, so it is never compared.
                    If arg.Shift > 0 Then
                        If ВсеШиф.Contains(arg.Shift) Then
                            ЕстьДубликат = True : СообОшибке = $"Форма ""{fr1}"": Shift+F{arg.Shift} назначен нескольким аргументам." : Exit For
                        End If
                        ВсеШиф.Add(arg.Shift)
                    End If
                Next : If ЕстьДубликат Then Exit For
                For Снт As Integer = 0 To 7
                    Dim фил As АргументыФильтры.ЗаписьАргФ = инфо.Фильтры(Снт)
                    If фил.Shift > 0 Then
                        If ВсеШиф.Contains(фил.Shift) Then
                            ЕстьДубликат = True : СообОшибке = $"Форма ""{fr1}"": Shift+F{фил.Shift} назначен нескольким записям." : Exit For
                        End If
                        ВсеШиф.Add(фил.Shift)
                    End If
                Next : If ЕстьДубликат Then Exit For
            Next

        Loop While ЕстьДубликат AndAlso MessageBox.Show(СообОшибке & Environment.NewLine & "«Нет» — вернуться в диалог и исправить.", "Аргументы и фильтры", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No

        Фрм.Dispose()

        ' Сохраняем данные
        АргументыФильтры.СохранитьВсеЗаписи(Записи, ИменаФорм)
        ' Перерисовываем кнопки на всех открытых формах
        For Each Окно As Form In MdiChildren
            ' Only MDI children of type ОтчФорма are told to reapply the data, and other windows
            ' are left unchanged.
            If TypeOf Окно Is ОтчФорма Then DirectCast(Окно, ОтчФорма).ПрименитьАргФ()
        Next
    End Sub

    ''' <summary>
    ''' Designer-style disposal, in which the components container is released only when disposing
    ''' is True.
    ''' </summary>
    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so that the base form is disposed even if releasing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
