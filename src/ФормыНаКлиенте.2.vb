' Lists the .RPT form files on disk in a list box, grouped under headers, and lets the user run,
' delete or edit the selected one. ЗагрузитьСписок builds each entry through ФайлыФорм and
' СтрокаФормы. The handlers turn the selected entry back into a name with ИзвлечьИмяФормы and into
' a file with ПутьКФорме. Running a form passes the file's lines to ВыполнитьТекстФормы, which
' sends them to the server and opens the reply in a new ОтчФорма child window.
Imports System.IO
Imports System.Text

Public Class ФормыНаКлиенте
    Inherits System.Windows.Forms.Form

    Private ReadOnly _список As New ListBox

    Public Sub New()
        Me.Text = "Формы на клиенте"
        Me.Icon = ЗначкиОкон.ЗначокФормНаКлиенте()
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.ShowInTaskbar = True

        ' Full-screen mode maximizes. Otherwise the default child size is used when
        ' Main.ЕстьНормальныеДочерние returns true or the МаксДочОкно setting is 0, and any other
        ' setting value maximizes.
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
        _список.IntegralHeight = False
        Me.Controls.Add(_список)
        ' KeyPreview lets the form's own KeyDown handler see Escape even while the list box has
        ' focus.
        Me.KeyPreview = True

        AddHandler _список.DoubleClick, AddressOf _список_DoubleClick
        AddHandler _список.KeyDown, AddressOf _список_KeyDown
    End Sub

    Private Sub ФормыНаКлиенте_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ЗагрузитьСписок()
    End Sub

    ''' <summary>
    ''' Checks the working directory first, then the application directory. When neither has the
    ''' file it still returns the working-directory path, so callers needing an existing file check
    ''' File.Exists.
    ''' </summary>
    Private Shared Function ПутьКФорме(имя As String) As String
        Dim базовый = Path.Combine(ФайлНастроек.РабочийКаталог, имя & ".RPT")
        If File.Exists(базовый) Then Return базовый

        Dim прилож = Path.Combine(Application.StartupPath, имя & ".RPT")
        If File.Exists(прилож) Then Return прилож

        Return базовый
    End Function

    Private Shared Function ФайлыФорм(маска As String) As IEnumerable(Of String)
        ' Keys ignore case. The application directory is scanned first and the working directory
        ' second, so a name present in both maps to the working-directory copy, matching
        ' ПутьКФорме.
        Dim найдено As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each каталог In {Application.StartupPath, ФайлНастроек.РабочийКаталог}
            If Not Directory.Exists(каталог) Then Continue For
            For Each файл In Directory.GetFiles(каталог, маска)
                найдено(Path.GetFileName(файл)) = файл
            Next
        Next

        Return найдено.OrderBy(Function(пара) пара.Key, StringComparer.OrdinalIgnoreCase).Select(Function(пара) пара.Value)
    End Function

    ''' <summary>
    ''' Fixed order: NONAME with no header, then report forms under a header shown only if one
    ''' exists, then the histories and shared-definitions headers. Both of those headers always
    ''' appear and read "(нет)" when empty.
    ''' </summary>
    Private Sub ЗагрузитьСписок()
        _список.BeginUpdate()
        _список.Items.Clear()

        ' Form files are read in code page 866, both here and when a form is run.
        Dim кодировка = Encoding.GetEncoding(866)
        Dim естьИстории As Boolean = False
        Dim естьОбщие As Boolean = False

        Dim пустышка = ПутьКФорме("NONAME")
        If File.Exists(пустышка) Then _список.Items.Add(СтрокаФормы("NONAME", пустышка, кодировка))

        ' 1. Отчётные формы (*.RPT, кроме служебных и H-*).
        Dim естьОтчётные As Boolean = False
        For Each путь In ФайлыФорм("*.RPT")
            Dim основное = Path.GetFileNameWithoutExtension(путь).ToUpperInvariant()
            ' The *.RPT mask also matches H-* files and the three service names, so they are
            ' skipped here. Seeing an H- file is what turns on the histories section.
            If основное = "NONAME" OrElse основное = "FIRST" OrElse основное = "PROTO" Then Continue For
            If основное.StartsWith("H-", StringComparison.OrdinalIgnoreCase) Then
                естьИстории = True
                Continue For
            End If

            If Not естьОтчётные Then
                _список.Items.Add("Отчётные формы:")
                естьОтчётные = True
            End If
            _список.Items.Add(СтрокаФормы(основное, путь, кодировка))
        Next

        If естьИстории Then
            _список.Items.Add("Истории:")
        Else
            _список.Items.Add("Истории: (нет)")
        End If

        ' 2. Истории (H-*.RPT).
        If естьИстории Then
            ' A second scan is needed because the first pass only recorded that histories exist.
            For Each путь In ФайлыФорм("H-*.RPT")
                Dim основное = Path.GetFileNameWithoutExtension(путь).ToUpperInvariant()
                _список.Items.Add(СтрокаФормы(основное, путь, кодировка))
            Next
        End If

        ' 3. Общие определения.
        Dim пFirst = ПутьКФорме("FIRST")
        Dim пProto = ПутьКФорме("PROTO")
        If File.Exists(пFirst) OrElse File.Exists(пProto) Then естьОбщие = True

        If естьОбщие Then
            _список.Items.Add("Общие определения:")
        Else
            _список.Items.Add("Общие определения: (нет)")
        End If
        If File.Exists(пFirst) Then _список.Items.Add(СтрокаФормы("FIRST", пFirst, кодировка))
        If File.Exists(пProto) Then _список.Items.Add(СтрокаФормы("PROTO", пProto, кодировка))

        _список.EndUpdate()
    End Sub

    Private Function СтрокаФормы(имяБезРасш As String, полныйПуть As String,
                                 кодировка As Encoding) As String
        ' The name plus one space is padded to 10 characters, so "FOO" becomes "FOO" and seven
        ' spaces, while names of 9 or more characters keep just the single space. ИзвлечьИмяФормы
        ' splits on that space.
        Dim префикс = (имяБезРасш & " ").PadRight(10)
        Dim hint = ""
        ' An unreadable file is still listed, with its name and an empty hint.
        Try
            Using поток = New StreamReader(полныйПуть, кодировка)
                Dim перваяСтрока = поток.ReadLine()
                If перваяСтрока IsNot Nothing Then hint = перваяСтрока
            End Using
        Catch
            ' Ошибки чтения первой строки не критичны.
        End Try
        Return префикс & hint
    End Function

    Private Function ИзвлечьИмяФормы(строкаСписка As String) As String
        ' Returns the first space-separated token, so "FOO       first line" gives "FOO".
        If строкаСписка Is Nothing OrElse строкаСписка.Length = 0 Then Return ""
        ' Header lines yield an empty name. Every caller treats an
        ' empty name as nothing selected.
        If строкаСписка = "Отчётные формы:" OrElse строкаСписка = "Истории:" OrElse строкаСписка = "Истории: (нет)" OrElse
           строкаСписка = "Общие определения:" OrElse строкаСписка = "Общие определения: (нет)" Then Return ""
        Dim части = строкаСписка.TrimStart().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If части.Length = 0 Then Return ""
        Return части(0)
    End Function

    Private Sub _список_DoubleClick(sender As Object, e As EventArgs)
        ВыполнитьФорму()
    End Sub

    ''' <summary>
    ''' Enter runs the form, Delete removes it and F4 opens it in the editor; each marks the key
    ''' handled.
    ''' </summary>
    Private Sub _список_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ВыполнитьФорму() : e.Handled = True
            Case Keys.Delete
                УдалитьФорму() : e.Handled = True
            Case Keys.F4
                ОткрытьВРедакторе() : e.Handled = True
        End Select
    End Sub

    Private Sub ФормыНаКлиенте_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Me.Close()
        End If
    End Sub

    Private Sub ВыполнитьФорму()
        If _список.SelectedIndex < 0 Then Return
        Dim имя = ИзвлечьИмяФормы(_список.SelectedItem.ToString())
        If имя.Length = 0 Then Return

        Dim путь = ПутьКФорме(имя)
        If Not File.Exists(путь) Then
            MessageBox.Show("Файл не найден: " & путь, "Формы на клиенте", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim кодировка = Encoding.GetEncoding(866)
        Dim строки() As String
        Try
            строки = File.ReadAllLines(путь, кодировка)
        Catch ex As Exception
            MessageBox.Show("Ошибка чтения файла:" & Environment.NewLine & ex.Message,
                            "Формы на клиенте", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ВыполнитьТекстФормы(имя, строки)
    End Sub

    ''' <summary>
    ''' Shared and Friend, so it can also run form text that did not come from a file. The reply
    ''' needs at least two lines, and a second line starting with "E-" is shown as a server error
    ''' instead of opening a window.
    ''' </summary>
    Friend Shared Sub ВыполнитьТекстФормы(имя As String, строки As IEnumerable(Of String))
        Dim тело As New List(Of String)(строки)
        Dim ответ As List(Of String)
        Try
            ответ = МодульФункций.Запрос_Ответ_Многочастный("G " & имя, тело, "", "", "")
        Catch ex As Exception
            MessageBox.Show("Ошибка выполнения формы:" & Environment.NewLine & ex.Message,
                            "Выполнение формы " & имя, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        If ответ Is Nothing OrElse ответ.Count < 2 Then
            MessageBox.Show("Нет ответа сервера.", "Выполнение формы " & имя, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim вторая = ответ(1)
        If вторая.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show(вторая, "Выполнение формы " & имя & " — ошибка сервера",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' The text of the first reply line before its first ";" becomes the request, so "ABC;12"
        ' gives "ABC"; with no ";" the whole line is used.
        Dim запросОтчФормы = ответ(0).Split(";"c)(0)
        ' Opens as an MDI child of Main, titled with the same "G <name>" that was sent.
        Dim форма As New ОтчФорма With {
            .ЗапросДляОтчФормы = запросОтчФормы,
            .ГотовыйОтвет = ответ,
            .ТелоСкрипта = тело,
            .MdiParent = Main,
            .Text = "G " & имя
        }
        форма.Show()
    End Sub

    ''' <summary>
    ''' Deletes the copy ПутьКФорме resolves to. If the other directory holds the same name, that
    ''' copy shows up after the reload.
    ''' </summary>
    Private Sub УдалитьФорму()
        If _список.SelectedIndex < 0 Then Return
        Dim имя = ИзвлечьИмяФормы(_список.SelectedItem.ToString())
        If имя.Length = 0 Then Return
        Dim путь = ПутьКФорме(имя)

        If MessageBox.Show("Удалить форму " & имя & ".RPT?", "Формы на клиенте",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            File.Delete(путь)
        Catch ex As Exception
            MessageBox.Show("Ошибка удаления:" & Environment.NewLine & ex.Message,
                            "Формы на клиенте", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The index is kept across the reload and clamped to the last item. With six entries and
        ' index 5 deleted, five remain and index 4 is selected.
        Dim подВыделение = _список.SelectedIndex
        ЗагрузитьСписок()
        If подВыделение >= _список.Items.Count Then подВыделение = _список.Items.Count - 1
        If подВыделение >= 0 Then _список.SelectedIndex = подВыделение
    End Sub

    Private Sub ОткрытьВРедакторе()
        If _список.SelectedIndex < 0 Then Return
        Dim имя = ИзвлечьИмяФормы(_список.SelectedItem.ToString())
        If имя.Length = 0 Then Return
        Dim путь = ПутьКФорме(имя)
        If Not File.Exists(путь) Then
            MessageBox.Show("Файл не найден: " & путь, "Формы на клиенте", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Main.ОткрытьФайлВРедакторе(путь, Nothing)
    End Sub

End Class
