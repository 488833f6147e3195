Public Class Регистрация

    Private Sub ConnectToServ_load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ToolStripProgressBar.Value = 0

        If System.IO.File.Exists("CL.DIR") Then
            Using reader As New IO.StreamReader("CL.DIR", System.Text.Encoding.GetEncoding(866))
                BoxPathTextBox.Text = reader.ReadLine

            End Using
        ElseIf BoxPathFolderBrowserDialog.ShowDialog = DialogResult.OK Then
            BoxPathTextBox.Text = BoxPathFolderBrowserDialog.SelectedPath
        End If

        If Settings.ReadSetting("CheckUserName") = True Then
            UserNameCheckBox.CheckState = CheckState.Checked
            userNameTextBox.Text = Settings.ReadSetting("UserName")
        Else
            UserNameCheckBox.CheckState = CheckState.Unchecked
            userNameTextBox.Text = ""
        End If

        ПрименитьКаталогОбмена()

        userNameTextBox.Select()

    End Sub

    Private Sub ПрименитьКаталогОбмена()
        ' В текстовом окне новый каталог обмена.
        Dim каталог As String = BoxPathTextBox.Text.Trim()
        If каталог = "" Then
            СообщитьОКаталоге("", False)
            Return
        End If
        If Not каталог.EndsWith("\") Then каталог &= "\"
        ГлобДанные.КатОбмена = каталог

        ' Проверка: жив ли сервер (наличие и читаемость файла UPTI).
        Dim строкиUpti = ПрочитатьUpti(каталог)
        If строкиUpti Is Nothing OrElse строкиUpti.Length < 2 Then
            СообщитьОКаталоге("Сервер не работает или каталог обмена указан неверно: " & каталог, False)
            Return
        End If

        Upti.Upti1 = строкиUpti(0)
        Upti.Upti2 = строкиUpti(1)

        ' Каталог годен — запомнить в файле и обновить поля периода.
        ЗапомнитьКаталогОбмена(BoxPathTextBox.Text.Trim())
        Main.НачПериодаПанельИнстрТекстПоле.Text = " с " & ГлобДанные.НачальнаяДата
        Main.КонПериодаПанельИнстрТекстПоле.Text = " по " & ГлобДанные.КонечнаяДата

        СообщитьОКаталоге("", True)
    End Sub

    ''' <summary>Показывает статус применения каталога.</summary>
    ''' <param name="текст">Сообщение (пустое — очистить статус-строку).</param>
    ''' <param name="каталогГоден">True — разблокирует кнопку; False — блокирует.</param>
    Private Sub СообщитьОКаталоге(текст As String, каталогГоден As Boolean)
        ToolStripStatusLabel.Text = текст
        ToolStripProgressBar.Value = If(каталогГоден, 10, 0)
        EnterButton.Enabled = каталогГоден
    End Sub

    ' Читает строки файла UPTI в каталоге. Несколько попыток — на случай
    ' временной блокировки файла сервером.
    ' Возвращает Nothing, если файл отсутствует/не читается за 4 попытки.
    Private Shared Function ПрочитатьUpti(каталог As String) As String()
        Const файл = "UPTI"
        If Not System.IO.File.Exists(каталог & файл) Then Return Nothing
        For попытка = 1 To 4
            Try
                Return System.IO.File.ReadAllLines(каталог & файл)
            Catch ex As IO.IOException
                ' продолжаем перебор
            End Try
        Next
        Return Nothing
    End Function

    ' Сохраняем каталог обмена из текстового окна в файл настроек
    Private Shared Sub ЗапомнитьКаталогОбмена(путь As String)
        For попытка = 1 To 5
            Try
                Using writer As New IO.StreamWriter("CL.DIR", False, System.Text.Encoding.GetEncoding(866))
                    writer.WriteLine(путь)
                End Using
                Exit For
            Catch ex As IO.IOException
                ' пробуем еще
            End Try
        Next
    End Sub

    Private Sub BoxPathTextBox_Validated(sender As Object, e As EventArgs) _
        Handles BoxPathTextBox.Validated
        ПрименитьКаталогОбмена()
    End Sub

    Private Sub EnterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles EnterButton.Click

        ГлобДанные.Логин = userNameTextBox.Text
        ГлобДанные.Логин = ГлобДанные.Логин.ToUpper
        ГлобДанные.Пароль = pwdTextBox.Text

        Settings.AddUpdateAppSettings("UserName", ГлобДанные.Логин)

        ToolStripProgressBar.Value = 20

        ToolStripStatusLabel.Text = "Выпoлняется запрос I"

        Dim ГотовыйОтвет As List(Of String) = Запрос_Ответ("I", True, "", "", "")

        If ГотовыйОтвет.Count > 1 Then
            'проверяем ответ сервера на имя и пароль
            If ГотовыйОтвет(1) = "YES" Then 'имя и пароль указаны верно

                Dim Год = CStr(100 + ГотовыйОтвет(5)).Substring(1, 2)
                Dim ГодБазы = CStr(100 + ГотовыйОтвет(4)).Substring(1, 2)
                Dim ГодФайла As Integer
                If Not Integer.TryParse(ГотовыйОтвет(3).Trim(), ГодФайла) _
                   OrElse ГодФайла < 1900 OrElse ГодФайла > 2999 Then
                    ГодФайла = Date.Today.Year
                End If
                Dim ГодПоФайлам = ПрочитатьГодБазы(ГлобДанные.КатОбмена)
                If ГодПоФайлам > 0 Then ГодФайла = ГодПоФайлам
                ГлобДанные.ГодБазы = ГодФайла
                УстановитьПериодРегистрация()

                ГлобДанные.МеткаДанных = ГотовыйОтвет(2)

                'Вывести Заголовок
                Main.ОбновитьЗаголовок()
            Else
                MessageBox.Show(ГотовыйОтвет(1) & ". Серверу не известно такое имя или пароль", "Предупреждение")
                ToolStripProgressBar.Value = 0
                Me.Close()
                Exit Sub
            End If
        Else
            ToolStripProgressBar.Value = 0
            Me.Close()
            Exit Sub
        End If

        ToolStripProgressBar.Value = 30

        ToolStripStatusLabel.Text = "Выпoлняется запрос U"
        U_reqest()

        ToolStripStatusLabel.Text = "Выпoлняется запрос USERS"
        ToolStripProgressBar.Value = 40

        USERS_reqest()

        ToolStripStatusLabel.Text = "Выпoлняется запрос PROTO"
        ToolStripProgressBar.Value = 70
        PROTO_reqest()

        ToolStripStatusLabel.Text = "Выпoлняется запрос T"
        ToolStripProgressBar.Value = 80
        TREE_reqest()

        ToolStripProgressBar.Value = 100

        Main.ПерестроитьМакросы()

        Me.Close()
    End Sub

    Private Sub U_reqest()
        Dim ТекПункт As String = "ЗаписьИменПользователей"
        Dim ТекСтрока As String = ""

        Dim ГотовыйОтвет As List(Of String) = Запрос_Ответ("U:", True, "", "", "")

        For iКоличествоСтрок = 2 To ГотовыйОтвет.Count - 1

            ТекСтрока = ГотовыйОтвет(iКоличествоСтрок)

            If ТекСтрока.StartsWith(" ") Then ТекПункт = "ЗаписьКолОпераций"

            If ТекПункт = "ЗаписьИменПользователей" Then
                If ТекСтрока > " " Then
                    ГлобДанные.Пользователи.Add(ТекСтрока)
                End If
            ElseIf ТекПункт = "ЗаписьКолОпераций" Then
                ГлобДанные.КолОперацийМесяц.Add(ТекСтрока)
            End If
        Next

        ГлобДанные.ВыбранныеПользователи.Add(ГлобДанные.Логин)

    End Sub

    Private Sub USERS_reqest()

        Dim ТекСтрока As String

        Dim ГотовыйОтвет As List(Of String) = Запрос_Ответ("R USERS", True, "", "", "")

        For iКоличествоСтрок = 1 To ГотовыйОтвет.Count - 1

            Dim rawLine As String = ГотовыйОтвет(iКоличествоСтрок)
            ТекСтрока = rawLine.Trim()

            If ТекСтрока.Length = 0 Then Continue For

            'строки "N:" — стартовые запросы; запросы вида "NAME:" пропускаем.
            If ТекСтрока.StartsWith("N:", StringComparison.OrdinalIgnoreCase) Then
                Dim инфЗапрос As String = ТекСтрока.Substring(2).Trim()
                If Not инфЗапрос.StartsWith("NAME:", StringComparison.OrdinalIgnoreCase) Then
                    ГлобДанные.СтартовыеЗапросы.Add(инфЗапрос)
                End If
                Continue For
            End If

            Dim parts As Integer = ТекСтрока.IndexOf("="c)
            If parts < 1 OrElse parts = ТекСтрока.Length - 1 Then Continue For

            Select Case ТекСтрока.Substring(0, parts).Trim().ToUpper()
                Case "__SYS000" : ГлобДанные.Sys000 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS001" : ГлобДанные.Sys001 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS002" : ГлобДанные.Sys002 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS003" : ГлобДанные.Sys003 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS004" : ГлобДанные.Sys004 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS005" : ГлобДанные.Sys005 = ТекСтрока.Substring(parts + 1).Trim()
                Case "__SYS006" : ГлобДанные.Sys006 = ТекСтрока.Substring(parts + 1).Trim()
                Case "F" : ГлобДанные.ДиррФ = ТекСтрока.Substring(parts + 1).Trim()
                Case "T" : ГлобДанные.ДиррДерево = ТекСтрока.Substring(parts + 1).Trim()
            End Select
        Next
    End Sub

    Private Sub PROTO_reqest()
        ГлобДанные.Прото = Запрос_Ответ("R PROTO", True, "", "", "")
    End Sub

    Private Sub TREE_reqest()
        ГлобДанные.Дерево = Запрос_Ответ(ГлобДанные.ДиррДерево, True, "", "", "")
    End Sub

    Private Sub CancButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles CancButton.Click
        Me.Close()
    End Sub


    Private Sub KeyEnter_userNameTextBox(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles userNameTextBox.KeyDown
        Dim presKey As Keys = e.KeyData
        If presKey = Keys.Enter Then
            pwdTextBox.Select()
        End If
    End Sub

    Private Sub KeyEnter_BoxPathTextBox(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles BoxPathTextBox.KeyDown
        If e.KeyData = Keys.Enter Then
            e.SuppressKeyPress = True
            ПрименитьКаталогОбмена()
            userNameTextBox.Select()
        End If
    End Sub

    Private Sub KeyEnter_pwdTextBox(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles pwdTextBox.KeyDown
        Dim presKey As Keys = e.KeyData
        If presKey = Keys.Enter Then
            EnterButton.Select()
        End If
    End Sub

    Private Sub BoxPathOpenFileDialogButton_Click(sender As Object, e As EventArgs) Handles BoxPathOpenFileDialogButton.Click
        ' Открываем папку в диалоге от того, что уже введено вручную — это позволяет
        ' «доуточнить» подкаталог, не выходя из нужной области.
        Dim стартДиалога As String = BoxPathTextBox.Text.Trim()
        If стартДиалога <> "" AndAlso IO.Directory.Exists(стартДиалога) Then
            BoxPathFolderBrowserDialog.SelectedPath = стартДиалога
        End If

        If BoxPathFolderBrowserDialog.ShowDialog = DialogResult.OK Then
            BoxPathTextBox.Text = BoxPathFolderBrowserDialog.SelectedPath
            ПрименитьКаталогОбмена()
        End If
    End Sub

    Private Sub UserNameCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles UserNameCheckBox.CheckedChanged
        Settings.AddUpdateAppSettings("CheckUserName", UserNameCheckBox.CheckState)
    End Sub

    ' Границы периода регистрации в проекте только год базы (например, 01.01.2024 - 31.12.2024).
    Private Shared Sub УстановитьПериодРегистрация()
        Dim год = ГлобДанные.ГодБазы
        If год < 1900 OrElse год > 2999 Then год = Date.Today.Year
        Dim началоРегистрации = New Date(год, 1, 1)
        Dim конецРегистрации = New Date(год, 12, 31)

        If My.Settings.НачалоПериода.Year >= 1900 Then
            началоРегистрации = ПриведениеДатВПрограмме_вГодБазы(My.Settings.НачалоПериода, год)
        End If
        If My.Settings.КонецПериода.Year >= 1900 Then
            конецРегистрации = ПриведениеДатВПрограмме_вГодБазы(My.Settings.КонецПериода, год)
        End If
        If началоРегистрации > конецРегистрации Then
            началоРегистрации = New Date(год, 1, 1)
            конецРегистрации = New Date(год, 12, 31)
        End If

        ГлобДанные.НачальнаяДата = началоРегистрации
        ГлобДанные.КонечнаяДата = конецРегистрации
    End Sub

    ' Приводит пользовательскую дату к году базы, сохраняя месяц и день
    ' (29.02 в невисокосной базе → 28.02).
    Private Shared Function ПриведениеДатВПрограмме_вГодБазы(дата As Date, годБазы As Integer) As Date
        If дата.Year = годБазы Then Return дата.Date
        Dim ДеньВГоду = Math.Min(дата.Day, Date.DaysInMonth(годБазы, дата.Month))
        Return New Date(годБазы, дата.Month, ДеньВГоду)
    End Function

    Private Sub СервОК_Click(sender As Object, e As EventArgs)
        If Запрос_Ответ("I:", True, "", "", "")(0) > "" Then
            MessageBox.Show("Сервер работает")
            Return
        End If
        MessageBox.Show("Сервер НЕ работает")
    End Sub
End Class
