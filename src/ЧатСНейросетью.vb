' A chat window sends bookkeeping questions to GigaChat and shows the answers, and a second dialog
' edits the access key and scope used for that. Each question goes into the window, the XML
' history file and the in-memory _диалог list. КлиентGigaChat.ОтобратьДляЗапроса picks which part
' of _диалог is sent, and a BackgroundWorker runs the request so the form stays responsive.
' _идётЗапрос, switched by УстановитьОжидание, blocks sending and clearing until the worker
' reports back. On load the history file rebuilds both the window and _диалог, clearing empties
' all three, and the settings dialog writes to My.Settings only when «Сохранить» is pressed.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Окно чата с нейросетью GigaChat: вопрос по бухгалтерскому учёту, ответ по делу.
''' Переписка хранится в файле в рабочем каталоге базы.
''' </summary>
Public Class ЧатСНейросетью
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Shown conversation; text enters it only through Добавить and leaves only through
    ''' Очистить_Click, which also uses its TextLength to decide whether there is anything to clear.
    ''' </summary>
    Private ReadOnly _история As New System.Windows.Forms.RichTextBox
    Private ReadOnly _ввод As New System.Windows.Forms.TextBox
    Private ReadOnly _кнОтправить As New System.Windows.Forms.Button
    Private ReadOnly _кнОчистить As New System.Windows.Forms.Button
    Private ReadOnly _кнНастроить As New System.Windows.Forms.Button
    Private ReadOnly _подсказки As New System.Windows.Forms.ToolTip
    Private ReadOnly _предупреждение As New System.Windows.Forms.Label
    Private ReadOnly _статус As New System.Windows.Forms.Label
    Private ReadOnly _панельНиз As New System.Windows.Forms.Panel

    ''' <summary>Диалог, как его понимает GigaChat: чередование user/assistant.</summary>
    Private ReadOnly _диалог As New List(Of СообщениеЧата)

    ''' <summary>Пока идёт запрос в сеть, кнопки и ввод закрыты.</summary>
    Private _идётЗапрос As Boolean = False

    ''' <summary>Заметка от последнего ответа: сколько сообщений переписки ушло нейросети. Показывается, пока окно свободно.</summary>
    Private _заметкаОПамяти As String = ""


    Public Sub New()
        Me.Text = "Чат с нейросетью (GigaChat)"
        Icon = ЗначкиОкон.ЗначокЧатаИИ()
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.ShowInTaskbar = True
        Me.KeyPreview = True
        ' The first matching branch wins: full-screen mode maximizes, other normal child windows
        ' or a МаксДочОкно setting of 0 give the default child size, and otherwise the window
        ' opens maximized.
        If Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            Me.WindowState = FormWindowState.Maximized
        End If

        '
        ' Предупреждение про передачу текста в сеть — на виду до первого вопроса:
        ' пользователь должен заранее понимать, куда уходят его слова.
        '
        _предупреждение.Dock = System.Windows.Forms.DockStyle.Top
        _предупреждение.AutoSize = False
        _предупреждение.Height = 40
        _предупреждение.BackColor = System.Drawing.Color.FromArgb(&HFF, &HF4, &HC8)
        _предупреждение.ForeColor = System.Drawing.Color.FromArgb(&H78, &H5A, &H0)
        _предупреждение.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        _предупреждение.Text = "Внимание: текст вопроса передаётся во внешний сервис GigaChat (ПАО Сбербанк) " &
            "через интернет. Не указывайте в вопросе конфиденциальные данные — ФИО, номера " &
            "счетов, суммы конкретных операций."
        Me.Controls.Add(Me._предупреждение)

        _история.Dock = System.Windows.Forms.DockStyle.Fill
        _история.ReadOnly = True
        _история.BackColor = System.Drawing.SystemColors.Window
        _история.Font = My.Settings.ШрифтОтчФормы
        _история.BorderStyle = System.Windows.Forms.BorderStyle.None
        _история.HideSelection = False
        Me.Controls.Add(Me._история)

        '
        ' Нижняя полоса: поле ввода и кнопки; расставляет их РасставитьНижнююПанель по Resize.
        '
        _панельНиз.Dock = System.Windows.Forms.DockStyle.Bottom
        ' 104 pixels fit the three 26-pixel buttons stacked at y 4, 34 and 64, the last ending at
        ' 90.
        _панельНиз.Height = 104
        Me.Controls.Add(Me._панельНиз)

        ' Position only; width and height are set later by РасставитьНижнююПанель.
        _ввод.Multiline = True
        _ввод.Font = My.Settings.ШрифтОтчФормы
        _ввод.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        _ввод.Location = New System.Drawing.Point(8, 4)
        _панельНиз.Controls.Add(Me._ввод)

        Me._кнОтправить.Text = "Отправить (Enter)"
        Me._кнОтправить.Size = New System.Drawing.Size(150, 26)
        ' Enter in the input box reaches the same handler through ProcessCmdKey.
        AddHandler Me._кнОтправить.Click, AddressOf Отправить_Click
        _панельНиз.Controls.Add(Me._кнОтправить)
        Me._кнОчистить.Text = "Очистить переписку"
        Me._кнОчистить.Size = New System.Drawing.Size(150, 26)
        AddHandler Me._кнОчистить.Click, AddressOf Очистить_Click
        _панельНиз.Controls.Add(Me._кнОчистить)
        Me._кнНастроить.Text = "Настроить доступ…"
        Me._кнНастроить.Size = New System.Drawing.Size(150, 26)
        AddHandler Me._кнНастроить.Click, AddressOf Настроить_Click
        _панельНиз.Controls.Add(Me._кнНастроить)

        '
        ' Подсказка к «Очистить» объясняет, зачем это нужно: нейросеть сама ничего не помнит,
        ' предыдущие вопросы к каждому новому прикладывает клиент.
        '
        Me._подсказки.AutoPopDelay = 20000
        Me._подсказки.SetToolTip(Me._кнОчистить,
            "Стереть всю переписку — и в окне, и в файле на диске." & vbCrLf &
            "Делать это стоит перед новой темой: нейросеть сама ничего не помнит," & vbCrLf &
            "предыдущие вопросы к каждому новому прикладывает Клиент.")
        Me._подсказки.SetToolTip(Me._кнНастроить,
            "Ключ доступа к GigaChat и тип доступа (физлицо / юрлицо).")
        _статус.AutoSize = True
        _статус.ForeColor = System.Drawing.SystemColors.GrayText
        _панельНиз.Controls.Add(Me._статус)
        ' Every panel resize re-runs the layout; the Shown handler runs it once more so the first
        ' layout matches the final window size.
        AddHandler _панельНиз.Resize, AddressOf РасставитьНижнююПанель

        AddHandler Me.Shown, AddressOf ЧатСНейросетью_Shown
    End Sub

    ''' <summary>
    ''' После показа окна — расставить нижнюю панель и поставить фокус в поле ввода.
    ''' </summary>
    Private Sub ЧатСНейросетью_Shown(sender As Object, e As System.EventArgs)
        РасставитьНижнююПанель(Nothing, Nothing)
        ' Focus goes here rather than in the constructor or Load, since a control can take focus
        ' only once the window is visible.
        _ввод.Focus()
    End Sub

    ''' <summary>
    ''' Кнопки внизу окна — правым краем, ввод тянется на всю оставшуюся ширину;
    ''' статус — в самом низу полосы слева, мелким серым, чтобы не трогал вёрстку кнопок.
    ''' </summary>
    Private Sub РасставитьНижнююПанель(sender As Object, e As System.EventArgs)
        Dim ш As Integer = _панельНиз.ClientSize.Width
        Dim в As Integer = _панельНиз.ClientSize.Height
        ' Buttons sit 158 pixels from the right edge: a 600-pixel panel puts them at x 442, ending
        ' at 592 with an 8-pixel margin; below a 166-pixel width the column is pinned at x 8.
        Dim кражеЗона As Integer = Math.Max(8, ш - 158)
        _кнОтправить.Location = New System.Drawing.Point(кражеЗона, 4)
        _кнОчистить.Location = New System.Drawing.Point(кражеЗона, 34)
        _кнНастроить.Location = New System.Drawing.Point(кражеЗона, 64)
        ' Input runs from x 8 to 16 pixels short of the button column: at width 600 it is 426
        ' wide, ending at 434, eight pixels before 442; it never shrinks below 40.
        _ввод.Width = Math.Max(40, ш - 174)
        ' At the default height of 104 the input is 76 high, leaving the bottom strip for the
        ' status line.
        _ввод.Height = Math.Max(24, в - 28)
        ' At height 104 the status sits at y 84, below the input box, which ends at 80.
        _статус.Location = New System.Drawing.Point(8, Math.Max(0, в - 20))
    End Sub


    Private Sub ЧатСНейросетью_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ЗагрузитьИсторию()
        ' Checked after the history load so the hint lands below old messages; it is shown only,
        ' never written to the history file.
        If Not КлиентGigaChat.КлючНастроен Then
            Добавить("Система", "Доступ к GigaChat ещё не настроен. Ключ выдаёт Сбер " &
                "бесплатно, каждому пользователю свой: нажмите «Настроить доступ…» — там " &
                "написано, где его взять. Подробнее — F1.")
        End If
    End Sub

    ''' <summary>
    ''' Enter в поле ввода — отправка; F1 — помощь по чату.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        ' Only a bare Enter matches; combinations such as Shift+Enter carry modifier bits in
        ' keyData and go to the base handler, and Enter during a request is not intercepted.
        If keyData = System.Windows.Forms.Keys.Enter AndAlso _ввод.ContainsFocus AndAlso Not _идётЗапрос Then
            Отправить_Click(Me, System.EventArgs.Empty)
            Return True
        ElseIf keyData = System.Windows.Forms.Keys.F1 Then
            ПомощьОкно.Показать(Me.MdiParent, "ai")
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Один вопрос — один ответ; запрос в сеть живёт отдельно, окно не замирает.</summary>
    Private Sub Отправить_Click(sender As Object, e As System.EventArgs)
        ' Guards the button path too, since the Enter path already checks _идётЗапрос itself.
        If _идётЗапрос Then Return
        Dim вопрос As String = _ввод.Text.Trim()
        If вопрос = "" Then Return

        ' Without a key the settings dialog opens first, and sending goes on only if a key exists
        ' once it closes.
        If Not КлиентGigaChat.КлючНастроен Then
            Настроить_Click(Me, System.EventArgs.Empty)
            If Not КлиентGigaChat.КлючНастроен Then
                Добавить("Система", "Вопрос не отправлен: доступ к GigaChat не настроен. " &
                    "Ключ выдаёт Сбер бесплатно — как его получить, написано в окне " &
                    "«Настроить доступ…» и в помощи (F1).")
                ' The question is put back so the user does not lose it after cancelling the
                ' settings.
                _ввод.Text = вопрос
                Return
            End If
        End If

        Добавить("", вопрос)
        СохранитьВИсторию("user", вопрос)
        ' The question joins _диалог before selection, so the request always has the new question
        ' in its candidate list.
        _диалог.Add(New СообщениеЧата("user", вопрос))
        _ввод.Clear()

        УстановитьОжидание(True)
        '
        ' Нейросети уходит не вся переписка, а то, что отберёт КлиентGigaChat.ОтобратьДляЗапроса.
        '
        Dim задающая As List(Of СообщениеЧата) = КлиентGigaChat.ОтобратьДляЗапроса(_диалог)
        _заметкаОПамяти = ""
        ' Worked example: with 30 messages in _диалог and 20 selected, the note reads "последние
        ' 20 сообщений из 30"; when everything is sent the note stays empty.
        If задающая.Count < _диалог.Count Then
            _заметкаОПамяти = "Нейросети отправлены последние " & задающая.Count &
                " сообщений из " & _диалог.Count & ": всю переписку в каждый вопрос не " &
                "вкладываем. В окне видно всё."
        End If

        '
        ' Запрос в сеть не должен замораживать окно: BackgroundWorker выполняет его в
        ' фоновом потоке. Ответ или ошибку возвращаем через e.Result.
        '
        Dim работник As New BackgroundWorker
        ' Any exception is caught and stored as Result, so the completion handler can tell failure
        ' from success by the type of Result instead of through the worker's Error property.
        AddHandler работник.DoWork, Sub(s, аргументы)
                                        Try
                                            аргументы.Result = КлиентGigaChat.ЗадатьВопрос(задающая)
                                        Catch ОшибкаЗапроса As Exception
                                            аргументы.Result = ОшибкаЗапроса
                                        End Try
                                    End Sub
        ' The worker is started from the UI thread, so this handler runs there and may touch
        ' controls directly.
        AddHandler работник.RunWorkerCompleted, Sub(s, аргументы)
                                                    ' A window closed during the request shows nothing.
                                                    If IsDisposed Then Return
                                                    УстановитьОжидание(False)
                                                    ' Only an Exception object counts as failure; then
                                                    ' no answer is added to _диалог or the file, and the
                                                    ' wait state is already lifted above.
                                                    Dim ошибка As Exception = TryCast(аргументы.Result, Exception)
                                                    If ошибка IsNot Nothing Then
                                                        Добавить("Система", "Не удалось получить ответ: " & ошибка.Message)
                                                        Return
                                                    End If
                                                    ' Convert.ToString turns a Nothing result into an
                                                    ' empty string rather than failing.
                                                    Dim ответ As String = Convert.ToString(аргументы.Result)
                                                    Добавить("", ответ)
                                                    СохранитьВИсторию("assistant", ответ)
                                                    _диалог.Add(New СообщениеЧата("assistant", ответ))
                                                End Sub
        работник.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Пока идёт запрос, кнопки и ввод закрыты; в строке состояния — ход запроса
    ''' или заметка о том, сколько переписки ушло нейросети. После ответа фокус — назад в ввод.
    ''' </summary>
    Private Sub УстановитьОжидание(ByVal идёт As Boolean)
        ' The «Настроить доступ…» button is deliberately left enabled; the flag is what
        ' ProcessCmdKey, Отправить_Click and Очистить_Click check.
        _идётЗапрос = идёт
        _кнОтправить.Enabled = Not идёт
        _кнОчистить.Enabled = Not идёт
        _ввод.Enabled = Not идёт
        ' While waiting the status shows progress; afterwards it shows _заметкаОПамяти, which
        ' callers must set before passing False.
        _статус.Text = If(идёт, "GigaChat отвечает…", _заметкаОПамяти)
        ' The IsDisposed check covers the case of the window closing while the request was
        ' running.
        If Not идёт AndAlso Not Me.IsDisposed Then _ввод.Focus()
    End Sub

    ''' <summary>
    ''' Стирает переписку в окне и файл истории на диске — после подтверждения.
    ''' </summary>
    Private Sub Очистить_Click(sender As Object, e As System.EventArgs)
        ' Clearing mid-request is refused because the completion handler would otherwise append an
        ' answer to the freshly emptied dialog.
        If _идётЗапрос Then
            System.Windows.Forms.MessageBox.Show("Идёт запрос к нейросети — " &
                "дождитесь ответа.", Text, System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Information)
            Return
        End If
        '
        ' «Пусто» — это если список в памяти пуст и окно чистое.
        '
        If _диалог.Count = 0 AndAlso _история.TextLength = 0 Then
            ' Non-empty if either the list or the window holds text, so a window showing only
            ' system messages still counts as non-empty.
            System.Windows.Forms.MessageBox.Show("Переписка и так пуста — очищать нечего.",
                Text, System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Information)
            Return
        End If
        ' В вопросе перечислено, что исчезнет, включая путь к файлу на диске.
        If System.Windows.Forms.MessageBox.Show("Стереть всю переписку с GigaChat?" & vbCrLf & vbCrLf &
            "Будет удалено:" & vbCrLf &
            "    • всё, что видно в этом окне;" & vbCrLf &
            "    • файл переписки на диске:" & vbCrLf &
            "      " & ПутьКИстории & vbCrLf & vbCrLf &
            "Зачем это нужно. Сама нейросеть ничего не запоминает: чтобы она понимала " &
            "уточнения («а если организация на УСН?»), Клиент прикладывает к каждому " &
            "вопросу предыдущие. Поэтому пока в переписке висит старая тема, ответы " &
            "цепляются за неё, а каждый вопрос обходится дороже. Перед новой темой " &
            "переписку стоит очищать." & vbCrLf & vbCrLf &
            "Восстановить очищенное нельзя.",
            "Очистить переписку",
            System.Windows.Forms.MessageBoxButtons.YesNo,
            System.Windows.Forms.MessageBoxIcon.Question,
            System.Windows.Forms.MessageBoxDefaultButton.Button2) _
            <> System.Windows.Forms.DialogResult.Yes Then Return

        ' Memory and window are cleared first, so the user gets a clean window even when deleting
        ' the file fails below.
        _диалог.Clear()
        _история.Clear()
        _заметкаОПамяти = ""
        УстановитьОжидание(False)
        ' An empty string means success; any other text is the exception message, which is quoted
        ' to the user because ЗагрузитьИсторию would reload the surviving file next time.
        Dim причина As String = УдалитьФайлИстории()
        If причина = "" Then
            Добавить("Система", "Переписка очищена — и в окне, и на диске. Следующий " &
                "вопрос уйдёт к нейросети сам по себе, без предыдущих.")
        Else
            Добавить("Система", "Переписка очищена в окне, но файл на диске удалить " &
                "не удалось: " & причина & " При следующем открытии окна старая " &
                "переписка вернётся.")
        End If
        _ввод.Focus()
    End Sub

    ''' <summary>Удаляет файл истории; пустая причина — успех, иначе текст ошибки.</summary>
    Private Function УдалитьФайлИстории() As String
        Try
            ' A missing file counts as success, so clearing an unsaved conversation reports no
            ' error.
            If IO.File.Exists(ПутьКИстории) Then IO.File.Delete(ПутьКИстории)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub Настроить_Click(sender As Object, e As System.EventArgs)
        ' Using disposes the modal dialog; only OK produces a message, and the text depends on
        ' whether a key exists after saving.
        Using form As New НастройкиНейросети
            If form.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                Добавить("Система", If(КлиентGigaChat.КлючНастроен,
                    "Доступ настроен. Можно задавать вопрос.",
                    "Ключ не задан — без него GigaChat отвечать не будет."))
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Переписка лежит в файле в рабочем каталоге базы.
    ''' </summary>
    Private Shared ReadOnly Property ПутьКИстории() As String
        Get
            ' Evaluated on every access from ФайлНастроек.РабочийКаталог, so load, save, delete
            ' and the confirmation text all use the same location.
            Return System.IO.Path.Combine(ФайлНастроек.РабочийКаталог,
                                          "PRIBEREX.ЧатИИ.История.xml")
        End Get
    End Property

    Private Sub ЗагрузитьИсторию()
        Try
            ' No file means a fresh conversation: window and _диалог stay empty.
            If Not System.IO.File.Exists(ПутьКИстории) Then Return
            Dim док As XDocument = XDocument.Load(ПутьКИстории)
            If док.Root Is Nothing Then Return
            For Each сообщение As XElement In док.Root.Elements("Сообщение")
                Dim атрРоль = сообщение.Attribute("роль")
                ' A message without a role attribute is treated as a user question.
                Dim роль As String = If(атрРоль IsNot Nothing, атрРоль.Value, "user")
                Dim текст As String = сообщение.Value
                ' Roles map to labels: user to «Вы», assistant to «GigaChat», anything else to
                ' «Система».
                Dim подпись As String = If(роль = "user", "Вы",
                    If(роль = "assistant", "GigaChat", "Система"))
                Добавить(подпись, текст)
                '
                ' В диалог для нейросети идут только вопросы и ответы, а не системные сообщения.
                '
                If роль = "user" OrElse роль = "assistant" Then
                    ' Only user and assistant messages rebuild _диалог, so the history file
                    ' restores the context that later requests draw on.
                    _диалог.Add(New СообщениеЧата(роль, текст))
                End If
            Next
        Catch
            '
            ' Испорченный файл истории — не повод не открыть окно.
            '
        End Try
    End Sub

    ''' <summary>
    ''' The whole file is loaded, extended by one element and rewritten on every message, so the
    ''' cost of each save grows with the length of the history.
    ''' </summary>
    Private Sub СохранитьВИсторию(ByVal роль As String, ByVal текст As String)
        Try
            Dim док As XDocument
            ' A file without a root element is replaced by a fresh root; a new file gets a UTF-8
            ' declaration.
            If System.IO.File.Exists(ПутьКИстории) Then
                док = XDocument.Load(ПутьКИстории)
                If док.Root Is Nothing Then
                    док = New XDocument(New XElement("ИсторияЧата"))
                End If
            Else
                док = New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                    New XElement("ИсторияЧата"))
            End If
            док.Root.Add(New XElement("Сообщение",
                New XAttribute("роль", роль),
                New XAttribute("время", DateTime.Now.ToString("s")),
                текст))
            док.Save(ПутьКИстории)
        Catch
            '
            ' Файл истории — удобство, а не часть запроса: не сохранилось — чат всё равно работает.
            '
        End Try
    End Sub

    ''' <summary>
    ''' Имя отправителя — жирным, текст сообщения под ним обычным шрифтом.
    ''' </summary>
    Private Sub Добавить(ByVal отПодписью As String, ByVal текст As String)
        ' Putting the caret at the end with an empty selection makes each SelectedText assignment
        ' append rather than replace.
        _история.SelectionStart = _история.TextLength
        _история.SelectionLength = 0
        ' The bold font applies only to the label line; the next assignment switches back to the
        ' box's regular font before the message text.
        _история.SelectionFont = New System.Drawing.Font(_история.Font, System.Drawing.FontStyle.Bold)
        _история.SelectedText = отПодписью & ":" & vbCrLf
        _история.SelectionFont = _история.Font
        _история.SelectedText = текст & vbCrLf & vbCrLf
        _история.SelectionStart = _история.TextLength
        ' Scrolling keeps the newest message in view after every append.
        _история.ScrollToCaret()
    End Sub

End Class

''' <summary>
''' Настройка доступа к нейросети: ключ авторизации GigaChat и тип доступа (scope).
''' </summary>
Public Class НастройкиНейросети
    Inherits System.Windows.Forms.Form


    ''' <summary>Личный кабинет Сбер API, где берут ключ.</summary>
    Private Const АдресКабинета As String = "https://developers.sber.ru/studio/workspaces"

    ''' <summary>
    ''' Controls are placed with fixed coordinates in the constructor; the dialog has a fixed
    ''' border, so no resize layout is needed.
    ''' </summary>
    Private ReadOnly _поясн As New System.Windows.Forms.Label
    Private ReadOnly _ссылка As New System.Windows.Forms.LinkLabel
    Private ReadOnly _меткаКлюча As New System.Windows.Forms.Label
    Private ReadOnly _ключ As New System.Windows.Forms.TextBox
    Private ReadOnly _меткаДоступа As New System.Windows.Forms.Label
    Private ReadOnly _доступ As New System.Windows.Forms.ComboBox
    Private ReadOnly _пояснДоступа As New System.Windows.Forms.Label
    Private ReadOnly _меткаФайла As New System.Windows.Forms.Label
    Private ReadOnly _кнОК As New System.Windows.Forms.Button
    Private ReadOnly _кнОтмена As New System.Windows.Forms.Button

    ''' <summary>Варианты доступа: вид — как его отображает кабинет, значение — точная строка scope.</summary>
    Private Shared ReadOnly ВариантыДоступа() As (Вид As String, Значение As String) = {
        ("Физическое лицо — для себя", "GIGACHAT_API_PERS"),
        ("Юридическое лицо / ИП", "GIGACHAT_API_B2B"),
        ("Корпоративный доступ", "GIGACHAT_API_CORP")}

    Public Sub New()
        Text = "Нейросеть GigaChat — настройка доступа"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        KeyPreview = True
        ClientSize = New System.Drawing.Size(620, 306)
        Font = New System.Drawing.Font("Segoe UI", 9.0!)

        _поясн.SetBounds(12, 12, 596, 62)
        _поясн.Text = "Ключ выдаёт Сбер — каждому пользователю свой, бесплатно, на developers.sber.ru." & vbCrLf &
            "Войдите по Сбер ID, создайте проект «GigaChat API», откройте «Настройки API» → " &
            "«Авторизационные данные» и нажмите «Сгенерировать новый Client Secret». " &
            "Скопируйте оттуда строку «Ключ авторизации» (Authorization key) целиком и вставьте её ниже."
        Controls.Add(_поясн)
        _ссылка.SetBounds(12, 76, 300, 18)
        _ссылка.Text = "Открыть личный кабинет developers.sber.ru"
        AddHandler _ссылка.LinkClicked, AddressOf Ссылка_Click
        Controls.Add(_ссылка)

        _меткаКлюча.SetBounds(12, 108, 596, 18)
        _меткаКлюча.Text = "Ключ авторизации (длинная строка Base64):"
        Controls.Add(_меткаКлюча)
        _ключ.SetBounds(12, 128, 596, 24)
        Controls.Add(_ключ)

        _меткаДоступа.SetBounds(12, 164, 160, 20)
        _меткаДоступа.Text = "Тип доступа (scope):"
        Controls.Add(_меткаДоступа)
        _доступ.SetBounds(176, 160, 250, 24)
        _доступ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        ' Items are added in array order, so a combo box index is also an index into
        ' ВариантыДоступа; Прочитать and ОК_Click depend on this.
        For Each в As (Вид As String, Значение As String) In ВариантыДоступа
            _доступ.Items.Add(в.Вид)
        Next
        Controls.Add(_доступ)
        _пояснДоступа.SetBounds(12, 192, 596, 32)
        _пояснДоступа.ForeColor = Оформление.ЦветПриглушённый
        _пояснДоступа.Text = "Должен совпадать с тем, на кого оформлен доступ в личном кабинете. " &
            "Если не совпадёт, Сбер не выдаст токен и чат сообщит об отказе."
        Controls.Add(_пояснДоступа)

        _меткаФайла.SetBounds(12, 236, 596, 32)
        _меткаФайла.ForeColor = Оформление.ЦветПриглушённый
        _меткаФайла.Text = "Настройки хранятся в файле рабочего каталога базы:" & vbCrLf & ФайлНастроек.Путь
        Controls.Add(_меткаФайла)

        _кнОК.SetBounds(428, 270, 90, 28)
        _кнОК.Text = "Сохранить"
        ' The button's DialogResult closes the dialog with OK after ОК_Click has saved, which is
        ' the result Настроить_Click checks.
        _кнОК.DialogResult = Windows.Forms.DialogResult.OK
        AddHandler _кнОК.Click, AddressOf ОК_Click
        Controls.Add(_кнОК)
        _кнОтмена.SetBounds(524, 270, 84, 28)
        _кнОтмена.Text = "Отмена"
        _кнОтмена.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.Add(_кнОтмена)
        ' Enter saves and Escape cancels from anywhere in the dialog.
        Me.AcceptButton = _кнОК
        Me.CancelButton = _кнОтмена

        Прочитать()
    End Sub

    Private Sub Прочитать()
        ' Unset settings come through as Nothing and are shown as empty text.
        _ключ.Text = If(My.Settings.GigaChatКлючАвторизации, "")
        Dim scope As String = If(My.Settings.GigaChatScope, "")
        ' An empty scope falls back to the first option, the personal-access value.
        If scope = "" Then scope = ВариантыДоступа(0).Значение
        _доступ.SelectedIndex = 0
        For i As Integer = 0 To ВариантыДоступа.Length - 1
            ' Matching ignores case; a stored value matching no option leaves index 0 selected, so
            ' saving would replace it with the first option.
            If String.Equals(ВариантыДоступа(i).Значение, scope, StringComparison.OrdinalIgnoreCase) Then
                _доступ.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Сохраняет ключ и тип доступа в настройки программы.
    ''' </summary>
    Private Sub ОК_Click(sender As Object, e As System.EventArgs)
        ' The key is trimmed before saving; an empty box stores an empty key, which the chat then
        ' reports as not set.
        My.Settings.GigaChatКлючАвторизации = _ключ.Text.Trim()
        ' Math.Max turns a missing selection (-1) into the first option, so the array is never
        ' indexed out of range.
        My.Settings.GigaChatScope = ВариантыДоступа(Math.Max(0, _доступ.SelectedIndex)).Значение
        ' Saving right away makes the new key and scope available to the next request without
        ' restarting.
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Открывает личный кабинет в браузере; если не вышло — показывает адрес.
    ''' </summary>
    Private Sub Ссылка_Click(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' Any failure to start the browser falls through to the message box, which shows the
            ' address so it can be copied by hand.
            System.Diagnostics.Process.Start(АдресКабинета)
            _ссылка.LinkVisited = True
        Catch
            Windows.Forms.MessageBox.Show("Не удалось открыть браузер. Адрес личного кабинета:" & vbCrLf &
                АдресКабинета, Me.Text, Windows.Forms.MessageBoxButtons.OK,
                Windows.Forms.MessageBoxIcon.Information)
        End Try
    End Sub

End Class
