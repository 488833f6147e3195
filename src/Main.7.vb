' Shows a modal dialog that edits, for up to eight named forms, eight argument records and eight
' filter records each, and saves them when the user confirms. The records are loaded once into a
' dictionary keyed by form name. The list, name box and two grids work on that dictionary and on
' an eight-slot name array through closures, so switching the selected slot first writes the grids
' back into the dictionary and then refills them. On OK, the closing handler writes back the
' visible grids and refuses to close while any form has one Shift key on two records. Only after a
' clean close are all records saved and open report windows told to reapply them.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub ПоказатьДиалогАргументовФильтров()
        Dim логин = ГлобДанные.Логин

        ' Maps each form name to a pair: the argument array (Item1) and the filter array (Item2).
        ' Every edit in the dialog changes this object, and it reaches storage only after OK.
        Dim записи = АргументыФильтры.ЗагрузитьВсеЗаписи()
        ' Eight name slots take the first eight keys in the dictionary's enumeration order. Any
        ' further keys get no slot, and unused slots stay Nothing.
        Dim формы(7) As String : Dim ф As Integer
        For Each k In записи.Keys
            If ф >= 8 Then Exit For
            формы(ф) = k : ф += 1
        Next
        ' Index of the slot whose records the grids currently show; the save on switching slots
        ' and the save on OK both use it.
        Dim текИндФормы As Integer = 0

        ' The dialog is built in code, and every control below is local to this call and captured
        ' by the closures that follow.
        Dim форма As New Form()
        форма.Text = "Аргументы и фильтры"
        форма.FormBorderStyle = FormBorderStyle.FixedDialog
        форма.MinimizeBox = False : форма.MaximizeBox = False
        форма.ShowInTaskbar = False
        форма.StartPosition = FormStartPosition.CenterParent
        форма.ClientSize = New Size(900, 460)

        ' Список форм для выбора
        Dim лбФормы As New ListBox()
        лбФормы.Left = 10 : лбФормы.Top = 50 : лбФормы.Width = 160 : лбФормы.Height = 220
        For ф = 0 To 7
            Dim ф8 As String = If(формы(ф), "").ToUpperInvariant()
            ' An empty slot is listed as (не задано) so the user can still select it and type a
            ' name.
            Dim отображение As String = If(ф8 <> "", ф8, "(не задано)")
            If ф8 <> "" AndAlso записи.ContainsKey(ф8) Then
                Dim фА = записи(ф8).Item1 : Dim фФ = записи(ф8).Item2
                Dim естьАрг As Boolean = False : Dim естьФил As Boolean = False
                ' A marker is added when at least one of the first eight records has a name and
                ' either string; for example, slot ОТЧ with one such argument and one such filter
                ' is listed as "ОТЧ А Ф".
                For y = 0 To 7
                    Dim зА = фА(y)
                    If зА.Строка1 <> "" OrElse зА.Строка2 <> "" Then If зА.Название <> "" Then естьАрг = True
                    Dim зФ = фФ(y)
                    If зФ.Строка1 <> "" OrElse зФ.Строка2 <> "" Then If зФ.Название <> "" Then естьФил = True
                Next
                Dim пом As String = ""
                If естьАрг Then пом &= " А"
                If естьФил Then пом &= " Ф"
                отображение &= пом
            End If
            лбФормы.Items.Add(отображение)
        Next
        лбФормы.SelectedIndex = 0

        ' Текстбокс для изменения имени выбранной формы
        Dim lbИмя As New Label With {.Text = "Имя формы:", .Left = 10, .Top = 10, .Width = 160, .AutoSize = True}
        Dim txtИмяФормы As New TextBox()
        txtИмяФормы.Left = 10 : txtИмяФормы.Top = 28 : txtИмяФормы.Width = 160
        ' Typing is limited to eight characters and forced to upper case, matching the trimmed,
        ' upper-cased names that ЗаполнитьСетки puts into this box.
        txtИмяФормы.MaxLength = 8 : txtИмяФормы.CharacterCasing = CharacterCasing.Upper

        ' 8 аргументов
        Dim lbАргументы As New Label With {.Text = "Аргументы:", .Left = 185, .Top = 10, .AutoSize = True}
        Dim гАргументы As New DataGridView()
        гАргументы.Left = 185 : гАргументы.Top = 28 : гАргументы.Width = 700 : гАргументы.Height = 130
        гАргументы.AllowUserToAddRows = False : гАргументы.RowHeadersVisible = False
        гАргументы.MultiSelect = False : гАргументы.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        гАргументы.EditMode = DataGridViewEditMode.EditOnEnter
        гАргументы.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        ' Shift choices are blank (no key) or 1 to 9; a blank cell is read back as 0 when saving.
        Dim аргShift = New DataGridViewComboBoxColumn With {.HeaderText = "Shift", .Width = 55}
        аргShift.Items.Add("")
        For ш = 1 To 9 : аргShift.Items.Add(CStr(ш)) : Next
        аргShift.FlatStyle = FlatStyle.Flat
        гАргументы.Columns.Add(аргShift)
        гАргументы.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Название", .Width = 160, .MaxInputLength = 20})
        гАргументы.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Строка1", .Width = 130, .MaxInputLength = 12})
        гАргументы.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Строка2", .Width = 130, .MaxInputLength = 12})
        гАргументы.Columns.Add(New DataGridViewCheckBoxColumn With {.HeaderText = "По умолчанию", .Width = 110})

        ' Exactly eight fixed rows that users cannot add to; the fill and save closures address
        ' them by row index.
        For х = 0 To 7 : гАргументы.Rows.Add("", "", "", "", False) : гАргументы.Rows(х).Height = 22 : Next

        ' 8 фильтров
        Dim lbФильтры As New Label With {.Text = "Фильтры:", .Left = 185, .Top = 165, .AutoSize = True}
        Dim гФильтры As New DataGridView()
        гФильтры.Left = 185 : гФильтры.Top = 183 : гФильтры.Width = 590 : гФильтры.Height = 130
        гФильтры.AllowUserToAddRows = False : гФильтры.RowHeadersVisible = False
        гФильтры.MultiSelect = False : гФильтры.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        гФильтры.EditMode = DataGridViewEditMode.EditOnEnter
        гФильтры.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        Dim фильтрShift = New DataGridViewComboBoxColumn With {.HeaderText = "Shift", .Width = 55}
        фильтрShift.Items.Add("")
        For ш = 1 To 9 : фильтрShift.Items.Add(CStr(ш)) : Next
        фильтрShift.FlatStyle = FlatStyle.Flat
        гФильтры.Columns.Add(фильтрShift)
        гФильтры.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Название", .Width = 160, .MaxInputLength = 20})
        гФильтры.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Строка1", .Width = 130, .MaxInputLength = 12})
        гФильтры.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Строка2", .Width = 130, .MaxInputLength = 12})

        For х = 0 To 7 : гФильтры.Rows.Add("", "", "", "") : гФильтры.Rows(х).Height = 22 : Next

        ' Кнопки
        Dim кнОК As New Button With {.Text = "OK", .Left = 720, .Top = 420, .Width = 80, .Height = 28, .DialogResult = System.Windows.Forms.DialogResult.OK}
        ' DialogResult on the buttons closes the dialog with that result, which is how the
        ' FormClosing handler tells OK from cancel.
        Dim кнОтм As New Button With {.Text = "Отмена", .Left = 810, .Top = 420, .Width = 80, .Height = 28, .DialogResult = System.Windows.Forms.DialogResult.Cancel}

        форма.Controls.AddRange(New Control() {lbИмя, txtИмяФормы, лбФормы, lbАргументы, гАргументы, lbФильтры, гФильтры, кнОК, кнОтм})
        форма.AcceptButton = кнОК
        форма.CancelButton = кнОтм

        ' Shows the records of the given slot. A slot that is empty or has no dictionary entry
        ' gets default records, so the grids are cleared instead of keeping the previous form's
        ' values. Setting the name box also raises its TextChanged handler below.
        Dim ЗаполнитьСетки As Action(Of Integer) =
        Sub(индФормы)
            Dim ф8 As String = If(формы(индФормы), "").Trim().ToUpperInvariant()
            txtИмяФормы.Text = ф8
            гАргументы.EndEdit() : гФильтры.EndEdit()
            For у = 0 To АргументыФильтры.КолАргументов - 1
                Dim з As New АргументыФильтры.ЗаписьАргФ()
                ' Item1 holds the arguments; one record is read for each grid row up to
                ' КолАргументов.
                If ф8 <> "" AndAlso записи.ContainsKey(ф8) Then з = записи(ф8).Item1(у)
                гАргументы.Rows(у).Cells(0).Value = If(з.Shift > 0, CStr(з.Shift), "")
                гАргументы.Rows(у).Cells(1).Value = з.Название
                гАргументы.Rows(у).Cells(2).Value = з.Строка1
                гАргументы.Rows(у).Cells(3).Value = з.Строка2
                гАргументы.Rows(у).Cells(4).Value = з.ПоУмолчанию
            Next
            For у = 0 To АргументыФильтры.КолФильтров - 1
                Dim з As New АргументыФильтры.ЗаписьАргФ()
                ' Item2 holds the filters, read the same way up to КолФильтров.
                If ф8 <> "" AndAlso записи.ContainsKey(ф8) Then з = записи(ф8).Item2(у)
                гФильтры.Rows(у).Cells(0).Value = If(з.Shift > 0, CStr(з.Shift), "")
                гФильтры.Rows(у).Cells(1).Value = з.Название
                гФильтры.Rows(у).Cells(2).Value = з.Строка1
                гФильтры.Rows(у).Cells(3).Value = з.Строка2
            Next
        End Sub

        ' Reads both grids into new arrays and stores them under the slot's trimmed, upper-cased
        ' name, adding an entry for a newly typed name or replacing the existing one. An empty
        ' slot stores nothing, so its grid edits are lost. EndEdit first commits a cell that is
        ' still being edited, which would otherwise not yet be in Value.
        Dim СохранитьЗаписиФормы As Action(Of Integer) =
        Sub(старыйИнд)
            Dim имяТек As String = If(формы(старыйИнд), "").Trim().ToUpperInvariant()
            If имяТек = "" Then Return

            гАргументы.EndEdit() : гФильтры.EndEdit()

            Dim аргументы(АргументыФильтры.КолАргументов - 1) As АргументыФильтры.ЗаписьАргФ
            For у = 0 To АргументыФильтры.КолАргументов - 1
                Dim шифт = 0 : Dim шт = CStr(If(гАргументы.Rows(у).Cells(0).Value, "")).Trim()
                ' When the text is not a number, TryParse leaves 0, which is the same as a blank
                ' cell meaning no Shift key.
                If шт <> "" Then Integer.TryParse(шт, шифт)
                ' The checkbox value is a Boolean that CStr turns into True or False text; an
                ' empty cell fails to parse and gives False.
                Dim зн As Boolean : Boolean.TryParse(CStr(If(гАргументы.Rows(у).Cells(4).Value, "")), зн)
                аргументы(у) = New АргументыФильтры.ЗаписьАргФ() With {.Shift = шифт, .Название = CStr(If(гАргументы.Rows(у).Cells(1).Value, "")), .Строка1 = CStr(If(гАргументы.Rows(у).Cells(2).Value, "")), .Строка2 = CStr(If(гАргументы.Rows(у).Cells(3).Value, "")), .ПоУмолчанию = зн, .Тип = 0}
            Next

            Dim фильтры(АргументыФильтры.КолФильтров - 1) As АргументыФильтры.ЗаписьАргФ
            For у = 0 To АргументыФильтры.КолФильтров - 1
                Dim шифт = 0 : Dim шт = CStr(If(гФильтры.Rows(у).Cells(0).Value, "")).Trim()
                ' Filters have no default column, so ПоУмолчанию is False for every filter, and
                ' Тип is not assigned here.
                If шт <> "" Then Integer.TryParse(шт, шифт)
                фильтры(у) = New АргументыФильтры.ЗаписьАргФ() With {.Shift = шифт, .Название = CStr(If(гФильтры.Rows(у).Cells(1).Value, "")), .Строка1 = CStr(If(гФильтры.Rows(у).Cells(2).Value, "")), .Строка2 = CStr(If(гФильтры.Rows(у).Cells(3).Value, "")), .ПоУмолчанию = False}
            Next

            записи(имяТек) = (аргументы, фильтры)
        End Sub

        ЗаполнитьСетки(0)

        AddHandler форма.FormClosing, Sub(s, ev_)
                                         ' OK checks what the grids show now. Cancelling the close keeps the dialog
                                         ' open with the edits (under Mono, DialogResult None set in the OK button's
                                         ' Click comes after the close).
                                         If форма.DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
                                         СохранитьЗаписиФормы(текИндФормы)
                                         ' The check shows its own message box, so only the close
                                         ' is cancelled here. The dictionary already holds the
                                         ' grid values, and the user can fix the duplicate and
                                         ' press OK again.
                                         If НайтиКонфликтыShiftФ(записи, формы) IsNot Nothing Then
                                             ev_.Cancel = True
                                         End If
                                     End Sub

        ' The typed name is the name of the selected slot and of its list item.
        AddHandler txtИмяФормы.TextChanged, Sub(s, ev_)
                                                ' Returning when the text already equals the slot
                                                ' keeps the refill in ЗаполнитьСетки from changing
                                                ' the slot. A real edit renames the slot and its
                                                ' list item, and the item then loses any А/Ф marker.
                                                If txtИмяФормы.Text = If(формы(лбФормы.SelectedIndex), "") Then Return
                                                формы(лбФормы.SelectedIndex) = txtИмяФормы.Text
                                                лбФормы.Items(лбФормы.SelectedIndex) = If(txtИмяФормы.Text <> "", txtИмяФормы.Text, "(не задано)")
                                            End Sub

        AddHandler лбФормы.SelectedIndexChanged, Sub(s, ev_)
                                                      ' The grids of the form left are kept before they
                                                      ' are refilled. Records the index after filling, so
                                                      ' the save after OK writes to the form whose records
                                                      ' the grids show.
                                                      If лбФормы.SelectedIndex >= 0 Then СохранитьЗаписиФормы(текИндФормы) : ЗаполнитьСетки(лбФормы.SelectedIndex) : текИндФормы = лбФормы.SelectedIndex
                                                 End Sub

        Масштаб.ПрименитьКОкну(форма)
        ' Cancel returns before anything is saved. OK closes only without conflicts (FormClosing
        ' above has stored the grids and checked them).
        If форма.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then форма.Dispose() : Return
        форма.Dispose()
        АргументыФильтры.СохранитьВсеЗаписи(записи, формы)

        ' Only after the save does each open MDI child that is an ОтчФорма reapply its arguments
        ' and filters; other child windows are left alone.
        For Each mdi In MdiChildren
            If TypeOf mdi Is ОтчФорма Then CType(mdi, ОтчФорма).ПрименитьАргФ()
        Next
    End Sub

    ''' <summary>
    ''' Проверка перед OK в «Аргументах и фильтрах»: одна клавиша Shift+F назначена двум записям
    ''' формы (аргументы и фильтры формы — вместе). О первом повторе сообщает и возвращает текст
    ''' сообщения; без повторов — Nothing.
    ''' </summary>
    Private Function НайтиКонфликтыShiftФ(записи As Dictionary(Of String, (АргументыФильтры.ЗаписьАргФ(), АргументыФильтры.ЗаписьАргФ())), формы As String()) As String
        For Each имя In формы
            ' The name is only trimmed, and it must match the dictionary key exactly. Each form has
            ' its own keys, so two forms may use the same Shift+F.
            Dim имяФ As String = If(имя, "").Trim()
            If имяФ = "" OrElse Not записи.ContainsKey(имяФ) Then Continue For
            ' Shift numbers already used in this form, each with the label of the record holding
            ' it. Arguments are walked before filters, so the message names the earlier record
            ' first.
            Dim занятые As New Dictionary(Of Integer, String)()
            For Each вид In {(записи(имяФ).Item1, "аргумент"), (записи(имяФ).Item2, "фильтр")}
                For Each з In вид.Item1
                    ' Shift 0 or below means no key, so such records may repeat freely.
                    If з.Shift <= 0 Then Continue For
                    Dim запись As String = вид.Item2 & " «" & з.Название & "»"
                    If занятые.ContainsKey(з.Shift) Then
                        ' For example, an argument «Дата» and a filter «Склад» both on Shift 3 in
                        ' form ОТЧ give: Форма "ОТЧ": Shift+F3 назначен дважды: аргумент «Дата» и
                        ' фильтр «Склад».
                        Dim сообщ As String = "Форма """ & имяФ & """: Shift+F" & CStr(з.Shift) & " назначен дважды: " &
                                              занятые(з.Shift) & " и " & запись & "."
                        MessageBox.Show(сообщ, "Аргументы и фильтры", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        ' Stops at the first duplicate, so any further conflict is reported only
                        ' on the next OK.
                        Return сообщ
                    End If
                    занятые(з.Shift) = запись
                Next
            Next
        Next
        ' Nothing tells the caller that every form passed and the dialog may close.
        Return Nothing
    End Function

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer-created components are disposed only on an explicit dispose. The Finally
            ' makes sure the base form is disposed even if disposing them throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
