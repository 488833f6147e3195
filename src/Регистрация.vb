Imports System.IO

Public Class Регистрация
    ''' <summary>
    ''' Имя настройки со списком недавних каталогов обмена (строки "путь|метка").
    ''' </summary>
    Private Const КлючНедавних As String = "НедавниеКаталогиОбмена"
    ''' <summary>Сколько недавних каталогов обмена помнит окно регистрации.</summary>
    Private Const НедавнихКаталогов As Integer = 10

    ''' <summary>Метка базы под полем каталога обмена: куда пользователь входил недавно.</summary>
    Private ReadOnly _меткаБазы As New Label() With {.AutoSize = False, .Height = Масштаб.Пкс(16), .ForeColor = SystemColors.GrayText}
    ''' <summary>Подсказки за полем пароля: раскладка клавиатуры и состояние Caps Lock.</summary>
    Private ReadOnly _клавиатура As New Label() With {.AutoSize = True}

    ''' <summary>Каталог обмена с Сервером, выбранный пользователем в форме.</summary>
    Private _каталог As String = ""
    ''' <summary>Строки файла UPTI выбранного каталога, считанные при выборе.</summary>
    Private _строкиUpti As String() = Nothing

    ''' <summary>Вход в Базу выполнен успешно (форма была закрыта кнопкой «Регистрация»).</summary>
    Private _входВыполнен As Boolean

    Private Sub ConnectToServ_load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ToolStripProgressBar.Value = 0

        ' Каталог обмена берём из файла CL.DIR; если его нет — предлагаем выбрать каталог.
        If File.Exists("CL.DIR") Then
            Using sr As New StreamReader("CL.DIR", System.Text.Encoding.GetEncoding(866))
                BoxPathTextBox.Text = sr.ReadLine()
            End Using
        Else
            If BoxPathFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                BoxPathTextBox.Text = BoxPathFolderBrowserDialog.SelectedPath
            End If
        End If

        'начальное заполнение UserName, TextBox
        If Settings.ReadSetting("CheckUserName") = True Then
            UserNameCheckBox.CheckState = CheckState.Checked
            userNameTextBox.Text = CStr(Settings.ReadSetting("UserName"))
        Else
            UserNameCheckBox.CheckState = CheckState.Unchecked
            userNameTextBox.Text = ""
        End If

        ПостроитьУдобства()
        ПрименитьКаталогОбмена()

        ' Курсор ставится в поле Логин и это должно быть последнее действие в форме!!!
        userNameTextBox.Select()
    End Sub

    ''' <summary>Недавние каталоги обмена из файла настроек: путь и метка Базы.</summary>
    Private Shared Function НедавниеКаталоги() As List(Of KeyValuePair(Of String, String))
        Dim список As New List(Of KeyValuePair(Of String, String))
        For Each строка As String In If(ФайлНастроек.Прочитать(КлючНедавних), "").Split(ChrW(10))
            Dim части As String() = строка.Trim().Split("|"c)
            If части(0).Trim() <> "" Then
                список.Add(New KeyValuePair(Of String, String)(части(0).Trim(), If(части.Length > 1, части(1).Trim(), "")))
            End If
        Next
        Return список
    End Function

    ''' <summary>Путь без пробелов по краям и с завершающей обратной косой чертой.</summary>
    Private Shared Function Нормпуть(ByVal путь As String) As String
        Dim п As String = If(путь, "").Trim()
        If Not п.EndsWith("\") Then
            Return п & "\"
        End If
        Return п
    End Function

    ''' <summary>Запоминает каталог обмена и метку Базы первыми в списке недавних.</summary>
    Private Shared Sub ЗапомнитьВход(ByVal путь As String, ByVal метка As String)
        Dim список = НедавниеКаталоги()
        список.RemoveAll(Function(п) String.Equals(Нормпуть(п.Key), Нормпуть(путь), StringComparison.OrdinalIgnoreCase))
        список.Insert(0, New KeyValuePair(Of String, String)(путь.Trim(), If(метка, "").Trim().Replace("|", " ")))
        If список.Count > НедавнихКаталогов Then
            список.RemoveRange(НедавнихКаталогов, список.Count - НедавнихКаталогов)
        End If
        ФайлНастроек.Записать(КлючНедавних, String.Join(vbLf, список.Select(Function(п) п.Key & "|" & п.Value)))
        ФайлНастроек.Сохранить()
    End Sub

    ''' <summary>
    ''' Удобства входа: метка Базы под полем каталога обмена, список недавних каталогов
    ''' в поле ввода и подсказки за полем пароля (раскладка, Caps Lock).
    ''' </summary>
    Private Sub ПостроитьУдобства()
        ' Место под метки подсказок: сдвигаем элементы входа вниз,
        ' расширяя клиентскую область формы.
        Dim сдвиг As Integer = Масштаб.Пкс(20)
        For Each эл As Control In {userNameTextBox, pwdTextBox, Label2, Label3,
                                   EnterButton, CancButton, UserNameCheckBox}
            эл.Top += сдвиг
        Next
        ClientSize = New Size(ClientSize.Width, ClientSize.Height + сдвиг)

        _меткаБазы.Location = New Point(BoxPathTextBox.Left, BoxPathTextBox.Bottom + Масштаб.Пкс(3))
        _меткаБазы.Width = BoxPathOpenFileDialogButton.Right - BoxPathTextBox.Left
        Controls.Add(_меткаБазы)

        _клавиатура.Location = New Point(pwdTextBox.Right + Масштаб.Пкс(12), pwdTextBox.Top + Масштаб.Пкс(3))
        Controls.Add(_клавиатура)

        ПоляВвода.ПрикрепитьСписок(BoxPathTextBox, НедавниеКаталоги().Select(Function(п) п.Key).ToList)

        KeyPreview = True
        AddHandler KeyUp, Sub() ОбновитьКлавиатуру()
        AddHandler InputLanguageChanged, Sub() ОбновитьКлавиатуру()
        AddHandler Activated, Sub() ОбновитьКлавиатуру()

        ОбновитьКлавиатуру()
    End Sub

    ''' <summary>Caps Lock включён.</summary>
    Private ReadOnly Property ВключёнCapsLock As Boolean
        Get
            Return Control.IsKeyLocked(Keys.CapsLock)
        End Get
    End Property

    ''' <summary>Раскладка клавиатуры: "EN", "RU" и т.п.</summary>
    Private ReadOnly Property Раскладка As String
        Get
            Try
                Return InputLanguage.CurrentInputLanguage.Culture.TwoLetterISOLanguageName.ToUpperInvariant
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>Подсказки за полем пароля: раскладка клавиатуры и состояние
    ''' Caps Lock. Перечитываются при нажатии клавиши, смене раскладки и активации окна.</summary>
    Private Sub ОбновитьКлавиатуру()
        If ВключёнCapsLock Then
            _клавиатура.Text = "Caps Lock включён · " & Раскладка
            _клавиатура.ForeColor = Color.Firebrick
            _клавиатура.Font = New Font(Font, FontStyle.Bold)
        Else
            _клавиатура.Text = "Раскладка: " & Раскладка
            _клавиатура.ForeColor = SystemColors.GrayText
            _клавиатура.Font = Font
        End If
    End Sub

    ''' <summary>В какую Базу входили в этом каталоге обмена недавно — подсказка,
    ''' чтобы пользователь не ошибся при нескольких Базах.</summary>
    Private Sub ПоказатьМеткуБазы(ByVal путь As String)
        If путь = "" Then
            _меткаБазы.Text = ""
            Exit Sub
        End If
        Dim базаПути = НедавниеКаталоги().FirstOrDefault(Function(п) String.Equals(Нормпуть(п.Key), путь, StringComparison.OrdinalIgnoreCase))
        If базаПути.Key IsNot Nothing AndAlso базаПути.Value <> "" Then
            _меткаБазы.Text = "База: " & базаПути.Value & "   (по прошлому входу)"
            _меткаБазы.ForeColor = Оформление.ЦветАкцента
        Else
            _меткаБазы.Text = "В этот каталог ещё не входили — метка базы появится после входа"
            _меткаБазы.ForeColor = SystemColors.GrayText
        End If
    End Sub

    ''' <summary>Строки файла UPTI каталога обмена; Nothing, если файла нет или его
    ''' не удалось прочитать за четыре попытки.</summary>
    Private Shared Function ПрочитатьUpti(ByVal каталог As String) As String()
        If Not File.Exists(каталог & "UPTI") Then
            Return Nothing ' первый запуск
        End If
        For попытка = 1 To 4
            Try
                Return File.ReadAllLines(каталог & "UPTI")
            Catch ex As IO.IOException
                ' файл может быть занят — пробуем ещё раз
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Записывает каталог обмена в файл CL.DIR; если файл занят,
    ''' делается до пяти попыток.</summary>
    Private Shared Sub ЗапомнитьКаталогОбмена(ByVal путь As String)
        ' Запись в файл CL.DIR
        For попытка = 1 To 5
            Try
                Using sw As New StreamWriter("CL.DIR", False, System.Text.Encoding.GetEncoding(866))
                    ' запись в файл
                    sw.WriteLine(путь)
                End Using
                Exit For
            Catch ex As IO.IOException
                ' файл может быть занят — пробуем ещё раз
            End Try
        Next
    End Sub


    ''' <summary>Проверка каталога обмена после ввода в поле.</summary>
    Private Sub BoxPathTextBox_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BoxPathTextBox.Validated
        ПрименитьКаталогОбмена()
    End Sub

    ''' <summary>Проверка каталога обмена по файлу UPTI: при успехе каталог запоминается
    ''' в форме и кнопка «Регистрация» становится доступной.</summary>
    Private Sub ПрименитьКаталогОбмена()
        _каталог = ""
        ПоказатьМеткуБазы("")

        Dim путь As String = BoxPathTextBox.Text.Trim()
        If путь = "" Then
            СообщитьОКаталоге("", False)
            Exit Sub
        End If
        If Not путь.EndsWith("\") Then путь &= "\"        ' для Нормализации пути
        Dim строки = ПрочитатьUpti(путь)
        If строки Is Nothing OrElse строки.Length < 2 Then
            СообщитьОКаталоге("Сервер не работает или каталог обмена указан неверно: " & путь, False)
            Exit Sub
        End If
        _каталог = путь
        _строкиUpti = строки
        ПоказатьМеткуБазы(путь)
        ' Без входа — значит, только ввод каталога, тогда сразу в ГлобДанные.
        If String.IsNullOrEmpty(ГлобДанные.Логин) Then ПрименитьКаталогКСеансу()
        СообщитьОКаталоге("", True)
    End Sub

    Private Sub ПрименитьКаталогКСеансу()
        ' При смене каталога обмена принятое из прежнего каталога сбрасывается.
        If Not String.Equals(If(ГлобДанные.КатОбмена, ""), _каталог, StringComparison.OrdinalIgnoreCase) Then
            Upti.СброситьПринятое()
        End If
        ГлобДанные.КатОбмена = _каталог
        Upti.Upti1 = _строкиUpti(0)
        Upti.Upti2 = _строкиUpti(1)
        ' Каталог обмена запоминается сразу, к следующему запуску.
        ЗапомнитьКаталогОбмена(BoxPathTextBox.Text.Trim())
    End Sub

    ''' <summary>Вход в Базу выполнен успешно - форма закрыта кнопкой «Регистрация».</summary>
    Public ReadOnly Property ВходВыполнен As Boolean
        Get
            Return _входВыполнен
        End Get
    End Property

    ''' <summary>Состояние каталога обмена в полосе состояния и доступность кнопки входа.</summary>
    Private Sub СообщитьОКаталоге(ByVal текст As String, ByVal каталогГоден As Boolean)
        ToolStripStatusLabel.Text = текст
        ToolStripProgressBar.Value = If(каталогГоден, НедавнихКаталогов, 0)
        EnterButton.Enabled = каталогГоден
    End Sub

    Private Sub EnterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnterButton.Click
        ' Каталог ещё не проверен — проверяем его сейчас.
        If _каталог = "" Then ПрименитьКаталогОбмена()
        If _каталог = "" Then Exit Sub

        Dim userName As String = userNameTextBox.Text.Trim.ToUpper
        If userName = "" Then
            ToolStripStatusLabel.Text = "Введите имя пользователя"
            userNameTextBox.Select()
            Exit Sub
        End If

        ' Данные входа для запроса I.
        Dim объектВхода = New ПроверяемыйВход With {.Логин = userName, .Пароль = pwdTextBox.Text, .КатОбмена = _каталог}

        ToolStripProgressBar.Value = 20
        ToolStripStatusLabel.Text = "Выпoлняется запрос I"

        Dim otv = МодульФункций.Запрос_Ответ("I", True, "", "", "", объектВхода)
        If otv.Count < 2 Then
            ОтказВоВходе("", False)
            Exit Sub
        End If

        ' Первый запрос — проверка имени и пароля на Сервере: отказ — в файле ответа стоит E-код ошибки.
        Dim ответ = otv(1).Trim
        If ответ.StartsWith("E-", StringComparison.Ordinal) Then
            Dim пояснение As String
            If ответ.StartsWith("E-03", StringComparison.Ordinal) Then
                пояснение = "Серверу неизвестно такое имя или пароль." &
                            If(ВключёнCapsLock, " Включён Caps Lock — пароль мог набраться заглавными буквами.", "") &
                            " Раскладка клавиатуры сейчас: " & Раскладка & "."
            Else
                пояснение = МодульФункций.ПодсказкаКОшибке(ответ)
                If пояснение = "" Then пояснение = "Время клиента не синхронизировано с Сервером."
            End If
            MessageBox.Show(ответ & vbCrLf & vbCrLf & пояснение, "Вход не выполнен",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ОтказВоВходе(пояснение & " Исправьте и войдите снова или нажмите «Отмена».", True)
            Exit Sub
        End If

        ' Вход подтверждён: логин и пароль — в данные сеанса.
        ГлобДанные.Логин = объектВхода.Логин
        ГлобДанные.Пароль = объектВхода.Пароль

        ' Каталог обмена уже проверен файлом UPTI при его выборе.
        ПрименитьКаталогКСеансу()
        Settings.AddUpdateAppSettings("UserName", If(UserNameCheckBox.Checked, userName, ""))

        ' Год Базы — из ответа на запрос I, иначе текущий год.
        Dim годБазы As Integer
        If otv.Count < 4 OrElse Not Integer.TryParse(otv(3).Trim, годБазы) OrElse
           годБазы < 1900 OrElse годБазы > 2999 Then
            годБазы = Date.Today.Year
        End If
        ' Год по файлу UPTI в Базе имеет приоритет.
        Dim годПоUPTI As Integer = МодульФункций.ПрочитатьГодБазы(ГлобДанные.КатОбмена)
        If годПоUPTI > 0 Then годБазы = годПоUPTI
        ГлобДанные.ГодБазы = годБазы
        _установитьПериодРегистрация()

        ' Метка данных Базы из ответа на запрос I.
        ГлобДанные.МеткаДанных = If(otv.Count > 2, otv(2), "")
        ЗапомнитьВход(BoxPathTextBox.Text, ГлобДанные.МеткаДанных)
        ' Переустановки дат.  
        Main.НачПериодаПанельИнстрТекстПоле.Text = " с " & CStr(ГлобДанные.НачальнаяДата)
        Main.КонПериодаПанельИнстрТекстПоле.Text = " по " & CStr(ГлобДанные.КонечнаяДата)
        Main.ОбновитьЗаголовок()
        ГлобДанные.СброситьДанныеВхода()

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

        _входВыполнен = True
        Close()
    End Sub

    ''' <summary>Вход не выполнен: показывает причину в полосе состояния, при
    ''' необходимости очищает пароль и ставит курсор в его поле.</summary>
    Private Sub ОтказВоВходе(ByVal текст As String, ByVal очиститьПароль As Boolean)
        ToolStripProgressBar.Value = НедавнихКаталогов
        ToolStripStatusLabel.Text = текст
        If очиститьПароль Then pwdTextBox.Clear()
        pwdTextBox.Select()
    End Sub

    Private Sub U_reqest()
        Dim otv = МодульФункций.Запрос_Ответ("U:", True, "", "", "", Nothing)
        Dim i As Integer = 0
        ' Сначала идут имена пользователей, после первой строки с пробелом в начале — количество операций.
        Dim Запись As String = "ЗаписьИменПользователей"
        Dim Строка As String = ""
        For i = 2 To otv.Count - 1
            Строка = otv(i)
            If Строка.StartsWith(" ") Then Запись = "ЗаписьКолОпераций"

            If Запись = "ЗаписьИменПользователей" Then
                If Строка > " " Then ГлобДанные.Пользователи.Add(Строка)
            ElseIf Запись = "ЗаписьКолОпераций" Then
                ГлобДанные.КолОперацийМесяц.Add(Строка)
            End If
        Next
        ГлобДанные.ВыбранныеПользователи.Add(ГлобДанные.Логин)
    End Sub

    ''' <summary>
    ''' Настройки пользователя с Сервера: стартовые запросы (строки "N:") и
    ''' значения служебных кодов (строки "код=значение").
    ''' </summary>
    Private Sub USERS_reqest()
        Dim otv = МодульФункций.Запрос_Ответ("R USERS", True, "", "", "", Nothing)
        For i As Integer = 1 To otv.Count - 1
            Dim стрОтв = otv(i).Trim
            If стрОтв.Length = 0 Then Continue For

            If стрОтв.StartsWith("N:", StringComparison.OrdinalIgnoreCase) Then
                ' Начальный запрос не имеет знака "=", разбирается отдельно.
                Dim начЗапрос = стрОтв.Substring(2).Trim
                If Not начЗапрос.StartsWith("NAME:", StringComparison.OrdinalIgnoreCase) Then
                    ГлобДанные.СтартовыеЗапросы.Add(начЗапрос)
                End If
                Continue For
            End If

            Dim вхождение As Integer = стрОтв.IndexOf("="c)
            If Not (вхождение >= 1 AndAlso вхождение <> стрОтв.Length - 1) Then Continue For ' нет "=", или в начале, или в конце
            Dim код = стрОтв.Substring(0, вхождение).Trim.ToUpper
            Dim рез = стрОтв.Substring(вхождение + 1).Trim
            If код = "" OrElse рез = "" Then Continue For
            Select Case код
                Case "__SYS000" : ГлобДанные.Sys000 = рез
                Case "__SYS001" : ГлобДанные.Sys001 = рез
                Case "__SYS002" : ГлобДанные.Sys002 = рез
                Case "__SYS003" : ГлобДанные.Sys003 = рез
                Case "__SYS004" : ГлобДанные.Sys004 = рез
                Case "__SYS005" : ГлобДанные.Sys005 = рез
                Case "__SYS006" : ГлобДанные.Sys006 = рез
                Case "F" : ГлобДанные.ДиррФ = рез
                Case "T" : ГлобДанные.ДиррДерево = рез
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Протокол запросов с пояснениями.
    ''' </summary>
    Private Sub PROTO_reqest()
        ГлобДанные.Прото = МодульФункций.Запрос_Ответ("R PROTO", True, "", "", "", Nothing)
    End Sub
    ''' <summary>
    ''' Дерево системы программ и задач.
    ''' </summary>
    Private Sub TREE_reqest()
        ГлобДанные.Дерево = МодульФункций.Запрос_Ответ(ГлобДанные.ДиррДерево, True, "", "", "", Nothing)
    End Sub

    Private Sub CancButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancButton.Click
        Close()
    End Sub

    Private Sub KeyEnter_userNameTextBox(ByVal sender As Object, ByVal e As KeyEventArgs) Handles userNameTextBox.KeyDown
        Select Case e.KeyData
            Case Keys.Enter : pwdTextBox.Select()
        End Select
    End Sub

    Private Sub KeyEnter_BoxPathTextBox(ByVal sender As Object, ByVal e As KeyEventArgs) Handles BoxPathTextBox.KeyDown
        If e.KeyData = Keys.Enter Then
            e.SuppressKeyPress = True
            ПрименитьКаталогОбмена()
            userNameTextBox.Select()
        End If
    End Sub

    Private Sub KeyEnter_pwdTextBox(ByVal sender As Object, ByVal e As KeyEventArgs) Handles pwdTextBox.KeyDown
        Select Case e.KeyData
            Case Keys.Enter : EnterButton.Select()
        End Select
    End Sub

    Private Sub BoxPathOpenFileDialogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BoxPathOpenFileDialogButton.Click
        'Вызов Обзора
        Dim текПуть As String = BoxPathTextBox.Text.Trim()
        If текПуть <> "" AndAlso IO.Directory.Exists(текПуть) Then BoxPathFolderBrowserDialog.SelectedPath = текПуть
        If BoxPathFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
            BoxPathTextBox.Text = BoxPathFolderBrowserDialog.SelectedPath
            ПрименитьКаталогОбмена()
        End If
    End Sub

    ' Запись в файл настроек: запоминать ли имя пользователя
    Private Sub UserNameCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UserNameCheckBox.CheckedChanged
        Settings.AddUpdateAppSettings("CheckUserName", CStr(UserNameCheckBox.CheckState))
    End Sub

    ''' <summary>Период регистрации из настроек, переведённый на год Базы; без
    ''' настроек или при повреждённых настройках — весь год Базы.</summary>
    Private Shared Sub _установитьПериодРегистрация()
        Dim годБазы As Integer = ГлобДанные.ГодБазы
        If годБазы < 1900 OrElse годБазы > 2999 Then годБазы = Date.Today.Year
        Dim началоДефолт = New Date(годБазы, 1, 1)
        Dim конецДефолт = New Date(годБазы, 12, 31)
        Dim начало = If(My.Settings.НачалоПериода.Year >= 1900,
                        _вГодБазы(My.Settings.НачалоПериода, годБазы), началоДефолт)
        Dim конец = If(My.Settings.КонецПериода.Year >= 1900,
                       _вГодБазы(My.Settings.КонецПериода, годБазы), конецДефолт)
        If начало > конец Then  ' повреждённые настройки — проще показать год целиком
            начало = началоДефолт : конец = конецДефолт
        End If

        ГлобДанные.НачальнаяДата = начало
        ГлобДанные.КонечнаяДата = конец
    End Sub

    ''' <summary>Дата из настроек, переведённая на год Базы; 29 февраля
    ''' не високосного года сдвигается на последний день февраля.</summary>
    Private Shared Function _вГодБазы(ByVal дата As Date, ByVal годБазы As Integer) As Date
        If дата.Year = годБазы Then Return дата.Date
        Dim день As Integer = Math.Min(дата.Day, Date.DaysInMonth(годБазы, дата.Month))
        Return New Date(годБазы, дата.Month, день)
    End Function

    'Проверка связи с Сервером
    Private Sub СервОК_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim istr As List(Of String) = МодульФункций.Запрос_Ответ("I:", True, "", "", "", Nothing)
        If istr(0) > "" Then MessageBox.Show("Сервер работает") Else MessageBox.Show("Сервер НЕ работает")
    End Sub

End Class
