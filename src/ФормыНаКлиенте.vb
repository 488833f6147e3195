''' <summary>
''' Shows the .RPT form files from the program folder and the working folder in a child window, and
''' lets the user run, delete or edit the selected one. ФайлыФорм merges both folders by file name.
''' ЗагрузитьСписок builds the grouped list from that merge, and ПутьКФорме turns a chosen name back
''' into a path. File entries are ПунктФормы objects that carry the bare name, while group headers
''' are plain strings, so each action first extracts the name and stops on a header. Running a form
''' reads it as code page 866 text and passes its lines to ВыполнитьТекстФормы, which sends them
''' with a "G name" request and shows the answer in a new ОтчФорма.
''' </summary>
Public Class ФормыНаКлиенте
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The only control; it fills the window and holds both header strings and ПунктФормы items,
    ''' and every action reads its selection.
    ''' </summary>
    Private ReadOnly _список As New ListBox

    Public Sub New()
        Me.Text = "Формы на клиенте"
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.ShowInTaskbar = True
        ' The window is maximized when Main.РежимВоВесьЭкран is set. Otherwise it gets the default
        ' child size when Main.ЕстьНормальныеДочерние(Me) is true or My.Settings.МаксДочОкно is 0,
        ' and any other setting maximizes it.
        If Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
        _список.Font = My.Settings.ШрифтОтчФормы
        _список.Dock = DockStyle.Fill
        ' Without this, the list snaps its height to whole rows and can leave a gap under the
        ' docked control.
        _список.IntegralHeight = False
        Me.Controls.Add(_список)
        ' Lets the form's KeyDown see Escape before the list; Enter, Delete and F4 still reach the
        ' list's own handler.
        Me.KeyPreview = True
        AddHandler _список.DoubleClick, AddressOf _список_DoubleClick
        AddHandler _список.KeyDown, AddressOf _список_KeyDown
    End Sub

    Private Sub ФормыНаКлиенте_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = ЗначкиОкон.ЗначокФормНаКлиенте()
        ЗагрузитьСписок()
    End Sub

    ''' <summary>
    ''' Takes the first base-name match from the merged, name-sorted list. When nothing matches, it
    ''' still returns the working-folder path, so callers must check File.Exists.
    ''' </summary>
    Private Shared Function ПутьКФорме(имя As String) As String
        Dim вРабочем As String = System.IO.Path.Combine(ФайлНастроек.РабочийКаталог, имя & ".RPT")
        ' The file is found whatever the case of its name, the working folder first.
        For Each путь In ФайлыФорм("*.RPT")
            If String.Equals(System.IO.Path.GetFileNameWithoutExtension(путь), имя, StringComparison.OrdinalIgnoreCase) Then Return путь
        Next
        Return вРабочем
    End Function

    Private Shared Function ФайлыФорм(маска As String) As IEnumerable(Of String)
        Dim перечень As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The order matters: the working folder is scanned second, so its entry overwrites the
        ' program folder's for the same name. For example, A.RPT in the program folder and a.rpt
        ' in the working folder become one entry pointing at the working folder's file.
        Dim каталоги() As String = {Application.StartupPath, ФайлНастроек.РабочийКаталог}
        For Each каталог In каталоги
            If System.IO.Directory.Exists(каталог) Then
                ' The mask is matched without regard to case, as on Windows.
                For Each полныйПуть In System.IO.Directory.GetFiles(каталог).Where(Function(п) System.IO.Path.GetFileName(п).ToUpperInvariant() Like маска)
                    перечень(System.IO.Path.GetFileName(полныйПуть)) = полныйПуть
                Next
            End If
        Next
        ' The result is sorted by file name ignoring case, so the list order does not depend on
        ' which folder a file came from.
        Return перечень.OrderBy(Function(пара) пара.Key, StringComparer.OrdinalIgnoreCase).Select(Function(пара) пара.Value)
    End Function

    ''' <summary>
    ''' ToString supplies the text the ListBox displays, and Имя holds the bare upper-case name that
    ''' the actions use.
    ''' </summary>
    Private Class ПунктФормы
        Public ReadOnly Имя As String
        Private ReadOnly _текст As String

        Public Sub New(имя As String, текст As String)
            Me.Имя = имя
            _текст = текст
        End Sub

        Public Overrides Function ToString() As String
            Return _текст
        End Function
    End Class

    ''' <summary>
    ''' Rebuilds the whole list in a fixed order: NONAME, report forms, histories, then FIRST and
    ''' PROTO. Redraw is suspended between BeginUpdate and EndUpdate.
    ''' </summary>
    Private Sub ЗагрузитьСписок()
        _список.BeginUpdate()
        _список.Items.Clear()
        Dim кодировка As System.Text.Encoding = System.Text.Encoding.GetEncoding(866)
        Dim естьИстории As Boolean = False
        Dim естьОбщие As Boolean = False

        ' NONAME, if present in either folder, goes at the very top with no group header.
        Dim путьNonName As String = ПутьКФорме("NONAME")
        If System.IO.File.Exists(путьNonName) Then
            _список.Items.Add(СтрокаФормы("NONAME", путьNonName, кодировка))
        End If

        ' Группа 1: отчётные формы (всё, кроме служебных и истории).
        Dim отчётных As Boolean = False
        For Each путь In ФайлыФорм("*.RPT")
            Dim имяБезРасш As String = System.IO.Path.GetFileNameWithoutExtension(путь).ToUpperInvariant
            ' These three are skipped here because NONAME is already shown and FIRST and PROTO
            ' belong to the last group.
            If имяБезРасш = "NONAME" OrElse имяБезРасш = "FIRST" OrElse имяБезРасш = "PROTO" Then
                Continue For
            End If
            ' History files are only noted in this pass; the next block lists them.
            If имяБезРасш.StartsWith("H-", StringComparison.OrdinalIgnoreCase) Then
                естьИстории = True
            Else
                ' This header is added only when the first report form appears. With no report
                ' forms the group vanishes entirely, unlike the other two groups, which show
                ' "(нет)".
                If Not отчётных Then
                    _список.Items.Add("Отчётные формы:")
                    отчётных = True
                End If
                _список.Items.Add(СтрокаФормы(имяБезРасш, путь, кодировка))
            End If
        Next

        ' Группа 2: истории.
        If естьИстории Then
            _список.Items.Add("Истории:")
        Else
            _список.Items.Add("Истории: (нет)")
        End If
        If естьИстории Then
            ' Upper-case mask against upper-cased names, so this selects the same H- files the
            ' first pass noted.
            For Each путь In ФайлыФорм("H-*.RPT")
                Dim имяБезРасш As String = System.IO.Path.GetFileNameWithoutExtension(путь).ToUpperInvariant
                _список.Items.Add(СтрокаФормы(имяБезРасш, путь, кодировка))
            Next
        End If

        ' Группа 3: общие определения (FIRST, PROTO).
        Dim путьFIRST As String = ПутьКФорме("FIRST")
        Dim путьPROTO As String = ПутьКФорме("PROTO")
        ' The group header depends on either file existing in either folder; the files themselves
        ' are then added one by one.
        If System.IO.File.Exists(путьFIRST) OrElse System.IO.File.Exists(путьPROTO) Then естьОбщие = True
        If естьОбщие Then
            _список.Items.Add("Общие определения:")
        Else
            _список.Items.Add("Общие определения: (нет)")
        End If
        If System.IO.File.Exists(путьFIRST) Then
            _список.Items.Add(СтрокаФормы("FIRST", путьFIRST, кодировка))
        End If
        If System.IO.File.Exists(путьPROTO) Then
            _список.Items.Add(СтрокаФормы("PROTO", путьPROTO, кодировка))
        End If

        _список.EndUpdate()
    End Sub

    ''' <summary>
    ''' The displayed text is the name padded to 10 characters followed by the file's first line.
    ''' For example, FIRST with first line abc becomes "FIRST     abc". Longer names are not cut,
    ''' and an empty or unreadable file shows only the padded name.
    ''' </summary>
    Private Function СтрокаФормы(имяБезРасш As String, полныйПуть As String, кодировка As System.Text.Encoding) As ПунктФормы
        Dim имяФиксШирины As String = имяБезРасш.PadRight(10)
        Dim текст As String = ""
        Try
            Using читатель As New System.IO.StreamReader(полныйПуть, кодировка)
                Dim первая = читатель.ReadLine()
                If первая IsNot Nothing Then текст = первая
            End Using
        Catch
            ' Текст оставляем пустым, если прочитать не удалось.
        End Try
        Return New ПунктФормы(имяБезРасш, имяФиксШирины & текст)
    End Function

    ''' <summary>
    ''' Header strings are not ПунктФормы, so they give an empty name, which every action treats as
    ''' having nothing to act on.
    ''' </summary>
    Private Shared Function ИзвлечьИмяФормы(пункт As Object) As String
        Dim форма = TryCast(пункт, ПунктФормы)
        If форма IsNot Nothing Then Return форма.Имя
        Return ""
    End Function

    Private Sub _список_DoubleClick(sender As Object, e As EventArgs)
        ВыполнитьФорму()
    End Sub

    Private Sub _список_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter runs the selected form, Delete removes it, and F4 opens it in the editor; Handled
        ' stops further default handling.
        Select Case e.KeyCode
            Case Keys.Enter
                ВыполнитьФорму()
                e.Handled = True
            Case Keys.Delete
                УдалитьФорму()
                e.Handled = True
            Case Keys.F4
                ОткрытьВРедакторе()
                e.Handled = True
        End Select
    End Sub

    ' Esc закрывает окно.
    Private Sub ФормыНаКлиенте_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' SuppressKeyPress also keeps Escape from travelling on to the list.
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Me.Close()
        End If
    End Sub

    Private Sub ВыполнитьФорму()
        If _список.SelectedIndex < 0 Then Exit Sub
        Dim имя As String = ИзвлечьИмяФормы(_список.SelectedItem)
        If имя.Length = 0 Then Exit Sub

        ' Resolved through either folder, so a form found only in the program folder can still be
        ' run.
        Dim путь As String = ПутьКФорме(имя)
        If Not System.IO.File.Exists(путь) Then
            MessageBox.Show("Файл не найден: " & путь,
                            "Формы на клиенте",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim кодировка As System.Text.Encoding = System.Text.Encoding.GetEncoding(866)
        Dim строки() As String
        Try
            строки = System.IO.File.ReadAllLines(путь, кодировка)
        Catch ex As Exception
            MessageBox.Show("Ошибка чтения файла:" & Environment.NewLine & ex.Message,
                            "Формы на клиенте",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End Try

        ВыполнитьТекстФормы(имя, строки)
    End Sub

    ''' <summary>
    ''' Shared so it can run form text from any lines, not only from a file in this list; имя is
    ''' used in the request and in titles.
    ''' </summary>
    Friend Shared Sub ВыполнитьТекстФормы(имя As String, строки As IEnumerable(Of String))
        ' A copy of the lines is sent with the request and also kept as the new window's script
        ' body.
        Dim слViewing As New List(Of String)(строки)
        Dim ответ As List(Of String)
        Try
            ответ = МодульФункций.Запрос_Ответ_Многочастный("G " & имя, слViewing, "", "", "")
        Catch ex As Exception
            MessageBox.Show("Ошибка выполнения формы:" & Environment.NewLine & ex.Message,
                           "Выполнение формы " & имя,
                           MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End Try
        ' At least two answer lines are needed, because the second is checked for an error and the
        ' first supplies the request.
        If ответ Is Nothing OrElse ответ.Count < 2 Then
            MessageBox.Show("Нет ответа сервера.",
                           "Выполнение формы " & имя,
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim ответОтладки As String = ответ(1)
        ' A second line starting with "E-" is treated as a server error, and its text is shown
        ' through ТекстОшибкиСервера.
        If ответОтладки.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show(МодульФункций.ТекстОшибкиСервера(ответОтладки),
                           "Выполнение формы " & имя & " — ошибка сервера",
                           MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End If
        ' Only the part before the first semicolon is kept. For example, "abc;def" gives "abc",
        ' and a line with no semicolon is kept whole.
        Dim запросДляОтчФормы As String = ответ(0).Split(";"c)(0)
        ' The new window receives the full answer already fetched, and it opens as an MDI child of
        ' Main.
        Dim новаяФорма As New ОтчФорма With {
            .ЗапросДляОтчФормы = запросДляОтчФормы,
            .ГотовыйОтвет = ответ,
            .ТелоСкрипта = слViewing,
            .MdiParent = Main,
            .Text = "G " & имя
        }
        новаяФорма.Show()
    End Sub

    Private Sub УдалитьФорму()
        If _список.SelectedIndex < 0 Then Exit Sub
        Dim имя As String = ИзвлечьИмяФормы(_список.SelectedItem)
        If имя.Length = 0 Then Exit Sub

        ' Deletion looks only in the working folder, unlike running and editing, which go through
        ' ПутьКФорме and may reach the program folder.
        Dim путь As String = System.IO.Path.Combine(ФайлНастроек.РабочийКаталог, имя & ".RPT")
        If Not System.IO.File.Exists(путь) Then
            ' Файл лежит в каталоге программы (общий) или его нет
            ' ни там, ни тут: коротко сообщаем, удалять нельзя.
            MessageBox.Show("Форма " & имя & ".RPT лежит в каталоге программы" & Environment.NewLine & Application.StartupPath & Environment.NewLine & Environment.NewLine & "Она общая для всех баз, поэтому из этого окна не удаляется.",
                            "Формы на клиенте",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If MessageBox.Show("Удалить форму " & имя & ".RPT?" & Environment.NewLine &
                           "Файл будет перемещён в Корзину.",
                           "Формы на клиенте",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            ' The file goes to the Recycle Bin. A cancel in the shell's error dialog raises
            ' OperationCanceledException, which ends the action quietly.
            Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(путь,
                                              Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                              Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
        Catch ex As OperationCanceledException
            Exit Sub
        Catch ex As Exception
            MessageBox.Show("Ошибка удаления:" & Environment.NewLine & ex.Message,
                            "Формы на клиенте",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End Try

        ' Запомним индекс пункта, чтобы после перерисовки вернуть
        ' курсор на соседнюю строку.
        Dim индекс As Integer = _список.SelectedIndex
        ЗагрузитьСписок()
        ' Clamps the old index to the shorter list. For example, with 8 items and item 7 deleted,
        ' the reload gives 7 items, so the index becomes 6. A same-named file in the program
        ' folder reappears after the reload.
        If индекс >= _список.Items.Count Then
            индекс = _список.Items.Count - 1
        End If
        If индекс >= 0 Then _список.SelectedIndex = индекс
    End Sub

    Private Sub ОткрытьВРедакторе()
        If _список.SelectedIndex < 0 Then Exit Sub
        Dim имя As String = ИзвлечьИмяФормы(_список.SelectedItem)
        If имя.Length = 0 Then Exit Sub

        Dim путь As String = ПутьКФорме(имя)
        If Not System.IO.File.Exists(путь) Then
            MessageBox.Show("Файл не найден: " & путь,
                            "Формы на клиенте",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Opens the file that ПутьКФорме resolved, which may come from either folder.
        Main.ОткрытьФайлВРедакторе(путь, Nothing)
    End Sub
End Class
