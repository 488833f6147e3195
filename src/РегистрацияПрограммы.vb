''' <summary>
''' Collects a registration key for this machine: on load it fills the number and name fields from
''' ОтпечатокКомпьютера.Номер and Environment.MachineName, and the key field from
''' Лицензия.Прочитать. The key can be typed, pasted, read from a chosen file or dropped onto the
''' form as a file, and the copy button puts the number and name on the clipboard. The register
''' button passes the key text to Лицензия.Применить, and only the result Лицензия.Состояние.Годен
''' refreshes the status, shows a confirmation and closes the form with DialogResult.OK. Each status
''' message goes through Сообщить, which colours it dark green or dark red.
''' </summary>
Public Class РегистрацияПрограммы

    ''' <summary>Форма открыта после истечения пробного времени — от неё нельзя просто уйти: либо зарегистрировать, либо выйти.</summary>
    Private ReadOnly _послеИстеченияВремени As Boolean

    ''' <summary>
    ''' The flag is fixed at construction; when True, Load relabels the close button and replaces
    ''' the explanation text.
    ''' </summary>
    Public Sub New(Optional послеИстеченияВремени As Boolean = False)
        InitializeComponent()
        _послеИстеченияВремени = послеИстеченияВремени
    End Sub

    Private Sub РегистрацияПрограммы_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        НомерПоле.Text = ОтпечатокКомпьютера.Номер
        ИмяПоле.Text = Environment.MachineName
        КлючПоле.Text = Лицензия.Прочитать()

        If _послеИстеченияВремени Then
            ЗакрытьКнопка.Text = "Выйти из программы"
            ПояснениеПодпись.Text = "Время работы незарегистрированной копии истекло. Отправьте разработчику номер " &
                                    "и имя этого компьютера (кнопка «Копировать») и введите полученный регистрационный " &
                                    "ключ — работу можно будет продолжить, не перезапуская программу."
        End If

        ПоказатьСостояние()
        КлючПоле.Select()
    End Sub

    ''' <Summary>Показывает текущее состояние лицензии в строке состояния.</Summary>
    Private Sub ПоказатьСостояние()
        ' When Лицензия.Настроена is False the status line is cleared and registration is not
        ' checked.
        If Not Лицензия.Настроена Then
            Сообщить("", удача:=True) ' лицензия не используется — сообщать нечего
            Exit Sub
        End If
        If Лицензия.Зарегистрирована Then
            Dim текст = "Программа зарегистрирована на этом компьютере."
            ' The expiry date is appended only when ГоденДо has a value, formatted as
            ' day.month.year.
            If Лицензия.ГоденДо IsNot Nothing Then
                текст &= $" Регистрационный ключ действует до {Лицензия.ГоденДо.Value:dd.MM.yyyy}."
            End If
            Сообщить(текст, удача:=True)
        Else
            Сообщить("", удача:=False)
        End If
    End Sub

    Private Sub Сообщить(текст As String, удача As Boolean)
        СостояниеПодпись.Text = текст
        СостояниеПодпись.ForeColor = If(удача, Color.FromArgb(0, 110, 0), Color.FromArgb(160, 0, 0))
    End Sub

    Private Sub ЗарегистрироватьКнопка_Click(sender As Object, e As EventArgs) Handles ЗарегистрироватьКнопка.Click
        ' Any result gets its text from Лицензия.Пояснение, shown green only for Годен and red
        ' otherwise.
        Dim результат = Лицензия.Применить(КлючПоле.Text)
        Сообщить(Лицензия.Пояснение(результат), удача:=результат = Лицензия.Состояние.Годен)
        If результат = Лицензия.Состояние.Годен Then
            ПоказатьСостояние()
            ' The status is refreshed before the message box, so the form already shows the
            ' registered state while the box is open.
            MessageBox.Show(Me, "Программа зарегистрирована. Ограничение времени работы снято.",
                            "Регистрация", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub КопироватьКнопка_Click(sender As Object, e As EventArgs) Handles КопироватьКнопка.Click
        ' Clipboard calls can throw, for example while another process holds the clipboard; the
        ' error goes to the status line instead of leaving the handler.
        Try
            Clipboard.SetText("Номер компьютера: " & НомерПоле.Text & vbCrLf &
                              "Имя компьютера: " & ИмяПоле.Text)
            Сообщить("", True)
        Catch ex As Exception
            Сообщить("Не удалось скопировать: " & ex.Message, False)
        End Try
    End Sub

    Private Sub ВставитьКнопка_Click(sender As Object, e As EventArgs) Handles ВставитьКнопка.Click
        Try
            ' The line continuation makes this a single-line If/Else: the key is replaced only
            ' when the clipboard holds text, otherwise the status line is cleared in red.
            If Clipboard.ContainsText() Then КлючПоле.Text = Clipboard.GetText() _
            Else Сообщить("", False)
        Catch ex As Exception
            Сообщить("Не удалось прочитать буфер обмена: " & ex.Message, False)
        End Try
    End Sub

    Private Sub ИзФайлаКнопка_Click(sender As Object, e As EventArgs) Handles ИзФайлаКнопка.Click
        If ФайлКлючаДиалог.ShowDialog(Me) = DialogResult.OK Then ПрочитатьФайл(ФайлКлючаДиалог.FileName)
    End Sub

    Private Sub ПрочитатьФайл(путь As String)
        ' Surrounding whitespace and trailing newlines are trimmed before the text replaces the
        ' key; on a read error the key field keeps its old text.
        Try
            КлючПоле.Text = IO.File.ReadAllText(путь).Trim()
        Catch ex As Exception
            Сообщить("Не удалось прочитать файл: " & ex.Message, False)
        End Try
    End Sub

    ' Файл с ключом можно перетащить на форму
    Private Sub РегистрацияПрограммы_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' Only file drops are accepted; any other data shows the no-drop cursor.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub
    Private Sub РегистрацияПрограммы_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        Dim файлы = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        ' Only the first dropped file is read; any others are ignored.
        If файлы IsNot Nothing AndAlso файлы.Length > 0 Then ПрочитатьФайл(файлы(0))
    End Sub

End Class
