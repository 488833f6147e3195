Imports Microsoft.Win32

Public Class ПомощьОкно
    Inherits System.Windows.Forms.Form

    ' ---------------------------------------------------------------------------
    '  Окно помощи: показывает HTML-файл помощи во встроенном WebBrowser.
    '  Есть полоса поиска, как в браузере (Ctrl+F, Enter, F3), копирование
    '  выделенного (Ctrl+C) и выделение всей страницы (Ctrl+A).

    Private Shared _открытое As ПомощьОкно

    ''' <summary>
    ''' The single browser control. Every page operation here (theme, selection, search, scrolling)
    ''' goes through its current Document, which changes on each navigation.
    ''' </summary>
    Private ReadOnly _браузер As New WebBrowser

    ' Полоса поиска: поле, кнопка очистки, кнопки «Далее» и «Назад» и метка
    ' со счётчиком.
    Private ReadOnly _полеПоиска As New TextBox
    Private ReadOnly _кнопкаОчистить As New Button
    Private ReadOnly _кнопкаДалее As New Button
    Private ReadOnly _кнопкаНазад As New Button
    ''' <summary>
    ''' This label serves both as the idle key hint and as the status line for search and copy
    ''' results; ПоказатьСостояние decides its text and colour.
    ''' </summary>
    Private ReadOnly _подсказкаПоиска As New Label

    Private _файлПомощи As String = ""

    ' Срабатывает один раз: если вместо помощи показана страница ошибки
    ' res://, файл открывается внешней программой, а окно закрывается.
    Private _страховкаСработала As Boolean

    ''' <summary>
    ''' The temp copy always gets this fixed name, so every launch from a non-ASCII folder reuses
    ''' and refreshes the same temp file rather than creating new ones.
    ''' </summary>
    Private Const ИмяКопииПомощи As String = "PRIBEREX_Help.html"
    Private Const ИмяФайлаПомощи As String = "PRIBEREX_help.html"

    ' Выставляется один раз за время работы: ключ FEATURE_BROWSER_EMULATION в
    ' HKCU, чтобы WebBrowser показывал страницу современным движком.
    Private Shared _режимБраузераВыставлен As Boolean

    ' Тёмное оформление страницы помощи; подкладывается отдельным
    ' style-элементом, сам файл не меняется.
    Private Const ТёмныеСтилиПомощи As String = "html,body{background:#1e1e1e !important;color:#dcdcdc !important;}#nav{background:#252526 !important;border-right-color:#46464a !important;}#nav h2{color:#9aa3ad !important;}#nav a{color:#7dbeff !important;}#nav .kw{color:#8a939e !important;}.toc a{color:#7dbeff !important;}.toc p{border-left-color:#46464a !important;}.toc .kw{color:#9aa3ad !important;}h1,h2,h3{color:#9dc4ff !important;}h2{border-bottom-color:#46464a !important;}h4,p,li,td,.sub{color:#dcdcdc !important;}.sub,.foot{color:#9aa3ad !important;}.foot{border-top-color:#46464a !important;}code,pre{background:#2d2d30 !important;border-color:#46464a !important;color:#dcdcdc !important;}.key{background:#3a3a3d !important;border-color:#6a6a70 !important;color:#cfe3ff !important;}th,td{border-color:#46464a !important;}th{background:#2d2d30 !important;color:#9dc4ff !important;}tr.nrow td{background:#26332a !important;}.note,.newbox,.warn{background:#2d2d30 !important;}"

    ' id этого style-элемента: следующий проход находит его и переписывает,
    ' а не добавляет новый.
    Private Const ИмяСтиляТемы As String = "clwpТема"

    ' Сценарии: текст выделения и выделение всей страницы; при ошибке оба
    ' возвращают пустую строку.
    Private Const ВыражениеВыделения As String = "(function(){try{if(window.getSelection){return String(window.getSelection());}if(document.selection&&document.selection.type=='Text'){return document.selection.createRange().text;}}catch(e){}return '';})()"
    Private Const ВыражениеВыделитьВсё As String = "(function(){try{if(window.getSelection&&document.createRange){var r=document.createRange();r.selectNodeContents(document.body);var s=window.getSelection();s.removeAllRanges();s.addRange(r);return 'ok';}}catch(e){}return '';})()"

    ' Состояние поиска, как в браузере.  `_найденные` — список совпадений по
    ' порядку документа, `_образецСписка` — текст, по которому он собран,
    ' `_текущееСовпадение` — номер показанного совпадения;
    ' `_подсвеченный` и его родной стиль нужны затем, чтобы снять подсветку,
    ' как только мы от него переходим.
    Private _найденные As List(Of HtmlElement)
    Private _образецСписка As String = ""
    Private _текущееСовпадение As Integer = -1
    Private _подсвеченный As HtmlElement
    Private _прежнийСтиль As String = ""

    ' Фон подсветки; добавляется к стилю элемента, не затирая его.
    Private Const ЦветПодсветкиПоиска As String = "background-color: #ffe27a"

    ' Шаг прокрутки стрелками и запас при прокрутке на страницу (PageUp,
    ' PageDown).
    Private Const ШагСтрелки As Integer = 48
    Private Const ЗапасСтраницы As Integer = 40

    Public Sub New()
        Text = "Помощь"
        Icon = ЗначкиОкон.ЗначокПомощи()
        MinimizeBox = True
        MaximizeBox = True
        ShowInTaskbar = True

        ' Размер — как у других дочерних окон.
        If Main.РежимВоВесьЭкран Then
            WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then
            Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            WindowState = FormWindowState.Maximized
        End If

        _браузер.Dock = DockStyle.Fill
        _браузер.AllowWebBrowserDrop = False
        ' The browser's own context menu is off; the ContextMenuStrip set below replaces it with
        ' copy and select-all items that use this form's methods.
        _браузер.IsWebBrowserContextMenuEnabled = False
        ' Page shortcuts stay enabled, but ProcessCmdKey and Документ_КлавишаНажата intercept the
        ' keys this form handles before the page sees them.
        _браузер.WebBrowserShortcutsEnabled = True
        _браузер.ScriptErrorsSuppressed = True
        _браузер.ContextMenuStrip = СоздатьМенюКопирования()

        Controls.Add(_браузер)
        ' The top-docked panel is added after the Fill-docked browser, so it claims the top strip
        ' first and the browser fills only the remaining area.
        Controls.Add(СобратьПанельПоиска())

        ' KeyPreview lets the form's KeyDown handler see Esc even when a child control such as the
        ' search field has focus.
        KeyPreview = True
        AddHandler _браузер.PreviewKeyDown, AddressOf Браузер_PreviewKeyDown
        AddHandler _браузер.DocumentCompleted, AddressOf Браузер_ДокументГотов
    End Sub

    ''' <summary>
    ''' Entry point for showing help. It checks that the file exists, sets the browser mode, then
    ''' creates or reuses the single window and navigates it to the file and optional anchor.
    ''' </summary>
    Public Shared Sub Показать(родитель As Form, Optional якорь As String = "", Optional новаяВерсия As Boolean = False)
        Dim путь As String = НайтиФайлПомощи()
        If путь = "" Then
            MessageBox.Show(
                "Файл помощи «" & ИмяФайлаПомощи &
                "» не найден." & vbCrLf &
                "Он должен лежать рядом с программой, в каталоге:" & vbCrLf &
                Application.StartupPath,
                "Помощь", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        РазрешитьСовременныйРежимБраузера()

        ' Повторный вызов возвращает уже открытое окно и переходит в нём.
        If _открытое Is Nothing OrElse _открытое.IsDisposed Then
            ' MdiParent must be set before Show, so the window opens as a child of the caller's
            ' form rather than as a top-level window.
            _открытое = New ПомощьОкно
            _открытое.MdiParent = родитель
            _открытое.Show()
        Else
            If _открытое.WindowState = FormWindowState.Minimized Then
                _открытое.WindowState = FormWindowState.Normal
            End If
            _открытое.Activate()
        End If
        ' Navigation runs in both branches, so calling again with a different anchor jumps within
        ' an already open window.
        _открытое.Перейти(путь, якорь)
    End Sub

    Private Sub Перейти(файл As String, якорь As String)
        _файлПомощи = файл
        ' Путь с не-ASCII знаками заменяется копией во временном каталоге
        ' (см. ПутьДляБраузера).
        Dim адрес As String = New Uri(ПутьДляБраузера(файл)).AbsoluteUri
        If якорь <> "" Then
            адрес &= "#" & якорь
        End If
        _браузер.Navigate(адрес)
    End Sub

    ''' <summary>
    ''' Runs after every load, including anchor jumps and the error page. Search state from the
    ''' previous page is dropped, then key hooks and theme are applied to the new body.
    ''' </summary>
    Private Sub Браузер_ДокументГотов(sender As Object, e As WebBrowserDocumentCompletedEventArgs)
        ' Новая страница: прежние подсветка и поиск к ней не относятся.
        СброситьРазборДокумента()
        ПодключитьКлавишиДокумента()

        ПрименитьТему()

        ' The fallback can fire only once per window, and never before Перейти has stored a file
        ' path.
        If _страховкаСработала OrElse _файлПомощи = "" Then Return

        Dim url As Uri = e.Url
        ' Страница ошибки res:// вместо файла помощи: открываем файл внешне.
        If url IsNot Nothing AndAlso url.Scheme.Equals("res", StringComparison.OrdinalIgnoreCase) Then
            _страховкаСработала = True
            Try
                ' The original file, not the temp copy, is opened with its associated program. Any
                ' failure is ignored because the window is closing anyway.
                Process.Start(_файлПомощи)
            Catch
            End Try
            ' Close is posted rather than called directly, so the form is not disposed while the
            ' browser is still raising this event.
            Me.BeginInvoke(DirectCast(AddressOf Close, MethodInvoker))
        End If
    End Sub

    ''' <summary>
    ''' Returns a path the browser can load. An ASCII-only path is used as is; otherwise the file is
    ''' copied to the temp folder. The copy is refreshed only when it is missing or its last-write
    ''' time differs from the source. For example, C:\Программы\help.html becomes
    ''' &lt;temp&gt;\copy.html. Any IO failure returns the original path.
    ''' </summary>
    Private Shared Function ПутьДляБраузера(файл As String) As String
        If ТолькоASCII(файл) Then Return файл
        Try
            Dim копия As String = IO.Path.Combine(IO.Path.GetTempPath(), ИмяКопииПомощи)
            ' If the temp folder path itself contains non-ASCII characters, a copy there would not
            ' help, so the original path is kept.
            If Not ТолькоASCII(копия) Then Return файл
            If Not IO.File.Exists(копия) OrElse
               IO.File.GetLastWriteTimeUtc(копия) <> IO.File.GetLastWriteTimeUtc(файл) Then
                IO.File.Copy(файл, копия, True)
                ' Clearing attributes keeps a read-only source from producing a read-only copy,
                ' which would make the next overwrite fail.
                IO.File.SetAttributes(копия, IO.FileAttributes.Normal)
            End If
            Return копия
        Catch
            Return файл
        End Try
    End Function

    Private Shared Function ТолькоASCII(строка As String) As Boolean
        For Each c As Char In строка
            ' Any character above '~' (code 126) counts as non-ASCII, while control characters
            ' below the space still pass. For example, "C:\Программы\PRIBEREX_help.html" fails and
            ' "C:\PRIBEREX\PRIBEREX_help.html" passes.
            If c > "~"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Looks only in the program's startup folder; an empty string signals "not found" to Показать.
    ''' </summary>
    Private Shared Function НайтиФайлПомощи() As String
        Dim путь As String = IO.Path.Combine(Application.StartupPath, ИмяФайлаПомощи)
        If IO.File.Exists(путь) Then Return путь
        Return ""
    End Function

    Private Shared Sub РазрешитьСовременныйРежимБраузера()
        If _режимБраузераВыставлен Then Return
        ' The flag is set before the attempt, so a failed registry write is not retried on later
        ' calls.
        _режимБраузераВыставлен = True
        Try
            ' The value name is the executable's file name alone, which is how this
            ' feature-control key identifies the process.
            Dim имя = IO.Path.GetFileName(Application.ExecutablePath)
            Using ключ = Registry.CurrentUser.CreateSubKey(
                "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
                If ключ IsNot Nothing Then
                    ' 11001 — режим IE 11.
                    ключ.SetValue(имя, 11001, RegistryValueKind.DWord)
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Injects the dark stylesheet into the current page, or empties it in the light theme, so dark
    ''' overrides disappear without a reload. The style element is looked up by id and reused, so
    ''' repeated calls never stack elements. Friend lets other code reapply the theme when it
    ''' changes.
    ''' </summary>
    Friend Sub ПрименитьТему()
        Dim doc As HtmlDocument = _браузер.Document
        If doc Is Nothing OrElse doc.Body Is Nothing Then Return

        Dim стиль As String = If(Оформление.Тёмная, ТёмныеСтилиПомощи, "")
        Dim сценарий As String =
            "(function(){try{" &
            "var s=document.getElementById('" & ИмяСтиляТемы & "');" &
            "if(!s){s=document.createElement('style');s.id='" & ИмяСтиляТемы & "';s.type='text/css';" &
            "(document.getElementsByTagName('head')[0]||document.body).appendChild(s);}" &
            "var c='" & стиль & "';" &
            "if(s.styleSheet){s.styleSheet.cssText=c;}else{s.innerHTML=c;}" &
            "return 'ok';}catch(e){return '';}})()"
        Try
            ' Script failures are swallowed; the page then simply keeps its own colours.
            doc.InvokeScript("eval", New Object() {сценарий})
        Catch
        End Try
    End Sub

    Private Function СоздатьМенюКопирования() As ContextMenuStrip
        Dim м As New ContextMenuStrip()
        Dim копировать As New ToolStripMenuItem("Копировать") With {.ShortcutKeyDisplayString = "Ctrl+C"}
        Dim всё As New ToolStripMenuItem("Выделить всё") With {.ShortcutKeyDisplayString = "Ctrl+A"}
        AddHandler копировать.Click, AddressOf КопироватьВыделенное
        AddHandler всё.Click, AddressOf ВыделитьВсё
        м.Items.Add(копировать)
        м.Items.Add(всё)
        Return м
    End Function

    ' Копирование выделенного: сначала текст выделения через сценарий; если
    ' его нет или буфер обмена недоступен — ExecCommand("Copy") самой страницы.
    Private Sub КопироватьВыделенное()
        ' Holds the selected text, not a type, despite the variable's name. It stays empty if the
        ' script and DOM fallback both find nothing or throw.
        Dim тип As String = ""
        Try
            тип = ТекстВыделения()
        Catch
        End Try

        If тип <> "" Then
            Try
                ' The data is kept after the program exits (True), and setting the clipboard is
                ' retried 5 times, 100 ms apart, when another process holds it.
                Clipboard.SetDataObject(тип, True, 5, 100)
                ПоказатьСостояние("скопировано, знаков: " & тип.Length)
            Catch
                ' A clipboard failure jumps to the page's own Copy command. Because the text was
                ' non-empty in this case, that path sets no status message.
                GoTo browserCopy
            End Try
            Return
        End If

browserCopy:
        Try
            If _браузер.Document IsNot Nothing Then
                _браузер.Document.ExecCommand("Copy", False, Nothing)
                ' An empty selection still runs the page's Copy command, then tells the user to
                ' select text first.
                If тип = "" Then ПоказатьСостояние("нечего копировать: выделите текст мышью")
                Return
            End If
        Catch
        End Try
        ПоказатьСостояние("скопировать не удалось")
    End Sub

    ' Текст выделения на странице: через сценарий, а если не вышло — через
    ' document.selection.
    Private Function ТекстВыделения() As String
        If _браузер.Document Is Nothing Then Return ""

        Try
            Dim вернулось As Object = _браузер.Document.InvokeScript("eval", New Object() {ВыражениеВыделения})
            If вернулось IsNot Nothing Then
                Dim текст As String = Convert.ToString(вернулось)
                If текст <> "" Then Return текст
            End If
        Catch
        End Try

        ' Late-bound access to the native document; it reads the legacy selection object for pages
        ' where getSelection is absent. Only a "Text" selection yields a result; a control
        ' selection gives an empty string.
        Dim с As Object = _браузер.Document.DomDocument
        If с Is Nothing Then Return ""
        Dim выделение As Object = с.selection
        If выделение Is Nothing Then Return ""
        If Not String.Equals(CStr(выделение.type), "Text", StringComparison.OrdinalIgnoreCase) Then Return ""
        Dim диапазон As Object = выделение.createRange
        If диапазон Is Nothing Then Return ""
        Return CStr(диапазон.text)
    End Function

    ''' <summary>
    ''' The script returns "ok" only after it has actually replaced the selection. An empty or null
    ''' result falls back to the page's SelectAll command.
    ''' </summary>
    Private Sub ВыделитьВсё()
        If _браузер.Document Is Nothing Then Return
        Try
            Dim результат As Object = _браузер.Document.InvokeScript("eval", New Object() {ВыражениеВыделитьВсё})
            If результат IsNot Nothing AndAlso Convert.ToString(результат) <> "" Then Return
        Catch
        End Try
        Try
            _браузер.Document.ExecCommand("SelectAll", False, Nothing)
        Catch
        End Try
    End Sub

    Private Function СобратьПанельПоиска() As Panel
        ' Controls are laid out at fixed pixel positions in a 32-pixel strip. The status label
        ' starts at x=502, right after the Назад button, which ends at 494.
        Dim панель As New Panel With {.Dock = DockStyle.Top, .Height = 32}

        Dim метка As New Label With {
            .Text = "Найти:",
            .AutoSize = True,
            .Location = New Point(6, 9)
        }
        _полеПоиска.Location = New Point(52, 5)
        _полеПоиска.Width = 240
        _полеПоиска.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        _кнопкаОчистить.Text = "✕"
        _кнопкаОчистить.Location = New Point(296, 4)
        _кнопкаОчистить.Size = New Size(24, 23)
        ' Buttons are taken out of the tab order, so Tab does not move focus off the search field
        ' onto them.
        _кнопкаОчистить.TabStop = False
        _кнопкаДалее.Text = "Далее"
        _кнопкаДалее.Location = New Point(328, 4)
        _кнопкаДалее.Size = New Size(80, 23)
        _кнопкаДалее.TabStop = False
        _кнопкаНазад.Text = "Назад"
        _кнопкаНазад.Location = New Point(414, 4)
        _кнопкаНазад.Size = New Size(80, 23)
        _кнопкаНазад.TabStop = False

        With _подсказкаПоиска
            .AutoSize = True
            .Location = New Point(502, 9)
            .ForeColor = Оформление.ЦветПриглушённый
        End With

        Dim подсказка As New ToolTip
        подсказка.SetToolTip(_кнопкаОчистить, "Очистить строку поиска и снять подсветку (Ctrl+Del)")

        панель.Controls.Add(метка)
        панель.Controls.Add(_полеПоиска)
        панель.Controls.Add(_кнопкаОчистить)
        панель.Controls.Add(_кнопкаДалее)
        панель.Controls.Add(_кнопкаНазад)
        панель.Controls.Add(_подсказкаПоиска)

        AddHandler _кнопкаОчистить.Click, AddressOf ОчиститьПоиск
        AddHandler _кнопкаДалее.Click, Sub() НайтиДалее(вперёд:=True)
        AddHandler _кнопкаНазад.Click, Sub() НайтиДалее(вперёд:=False)
        AddHandler _полеПоиска.KeyDown, AddressOf ПолеПоиска_KeyDown
        ' Any edit to the pattern drops the match list and highlight. The next search then
        ' rebuilds the list from the new text.
        AddHandler _полеПоиска.TextChanged, AddressOf СброситьПоиск

        ПоказатьСостояние("")
        Return панель
    End Function

    ' Enter — далее, Shift+Enter — назад.
    Private Sub ПолеПоиска_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            НайтиДалее(Not e.Shift)
            e.Handled = True
            ' SuppressKeyPress keeps Enter from reaching the TextBox, which would otherwise beep
            ' on a single-line field.
            e.SuppressKeyPress = True
        End If
    End Sub

    ' Очистка строки поиска и снятие подсветки.
    Private Sub ОчиститьПоиск()
        ' Clear raises TextChanged, which already runs СброситьПоиск. An empty field raises no
        ' event, so the reset is called directly.
        If _полеПоиска.Text <> "" Then
            _полеПоиска.Clear()
        Else
            СброситьПоиск()
        End If
        _полеПоиска.Focus()
    End Sub

    ''' <summary>
    ''' Unlike СброситьРазборДокумента, this restores the highlighted element's style on the live
    ''' page and resets the status line to the hint.
    ''' </summary>
    Private Sub СброситьПоиск()
        СнятьПодсветку()
        _найденные = Nothing
        _образецСписка = ""
        _текущееСовпадение = -1
        ПоказатьСостояние("")
    End Sub

    ' Чистка состояния подсветки и поиска после навигации: прежние элементы
    ' к новой странице не относятся.
    Private Sub СброситьРазборДокумента()
        ' The old elements belong to the unloaded page, so references are only dropped and no
        ' style is restored on them.
        _подсвеченный = Nothing
        _прежнийСтиль = ""
        _найденные = Nothing
        _образецСписка = ""
        _текущееСовпадение = -1
    End Sub

    ''' <summary>
    ''' Steps to the next or previous match and wraps at both ends. With 3 matches: a first forward
    ''' search shows index 0 as "1 из 3", and a first backward search shows index 2 as "3 из 3".
    ''' Going forward from index 2 wraps to 0 and reports "поиск продолжен с начала: 1 из 3".
    ''' </summary>
    Private Sub НайтиДалее(вперёд As Boolean)
        Dim образец As String = _полеПоиска.Text
        If образец.Length = 0 Then
            _полеПоиска.Focus()
            Return
        End If

        If _браузер.Document Is Nothing OrElse _браузер.Document.Body Is Nothing Then
            ПоказатьСостояние("поиск недоступен")
            Return
        End If

        ' Список совпадений собирается заново, если образец изменился.
        If _найденные Is Nothing OrElse Not String.Equals(_образецСписка, образец, StringComparison.Ordinal) Then
            СнятьПодсветку()
            Try
                _найденные = СобратьСовпадения(образец)
            Catch ex As Exception
                _найденные = Nothing
                ПоказатьСостояние("поиск недоступен: " & КороткоОбОшибке(ex))
                Return
            End Try
            _образецСписка = образец
            _текущееСовпадение = -1
        End If

        If _найденные.Count = 0 Then
            ПоказатьСостояние("совпадений нет")
            Return
        End If

        Dim ушлиВСтарта As Boolean = False
        Dim номер As Integer
        If _текущееСовпадение < 0 Then
            номер = If(вперёд, 0, _найденные.Count - 1)
        Else
            номер = _текущееСовпадение + If(вперёд, 1, -1)
            If номер > _найденные.Count - 1 Then
                номер = 0
                ушлиВСтарта = True
            ElseIf номер < 0 Then
                номер = _найденные.Count - 1
                ушлиВСтарта = True
            End If
        End If

        Try
            ПодсветитьЭлемент(_найденные(номер))
        Catch ex As Exception
            ПоказатьСостояние("поиск недоступен: " & КороткоОбОшибке(ex))
            Return
        End Try

        ' The position is stored only after the highlight succeeded, so a failed step leaves the
        ' previous index in place for the next attempt.
        _текущееСовпадение = номер
        Dim отчёт As String = (номер + 1) & " из " & _найденные.Count
        ПоказатьСостояние(If(ушлиВСтарта, "поиск продолжен с " & If(вперёд, "начала", "конца") & ": " & отчёт, отчёт))
    End Sub

    ''' <summary>
    ''' Flattens the message onto one line and cuts it to 70 characters plus an ellipsis, so it fits
    ''' in the status label beside the buttons.
    ''' </summary>
    Private Shared Function КороткоОбОшибке(ex As Exception) As String
        Dim текст As String = ex.Message.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")
        If текст.Length > 70 Then текст = текст.Substring(0, 70) & "…"
        Return текст
    End Function

    ' Совпадение — самый глубокий элемент, чей текст содержит образец:
    ' элемент не берётся, если образец есть в тексте одного из его дочерних.
    ' Содержимое SCRIPT, STYLE и NOSCRIPT пропускается.
    Private Function СобратьСовпадения(образец As String) As List(Of HtmlElement)
        Dim совпадения As New List(Of HtmlElement)
        Dim тело As HtmlElement = _браузер.Document.Body
        If тело Is Nothing Then Return совпадения

        For Each элемент As HtmlElement In тело.All
            Dim тег = элемент.TagName
            If тег IsNot Nothing Then
                тег = тег.ToUpperInvariant()
                If тег = "SCRIPT" OrElse тег = "STYLE" OrElse тег = "NOSCRIPT" Then Continue For
            End If
            Dim текст As String = элемент.InnerText
            If String.IsNullOrEmpty(текст) Then Continue For
            ' Case is ignored under the current culture, so "Поиск" matches "поиск".
            If текст.IndexOf(образец, StringComparison.CurrentCultureIgnoreCase) < 0 Then Continue For
            Dim дитятко As Boolean = False
            For Each в As HtmlElement In элемент.Children
                Dim дитятко_текст As String = в.InnerText
                If String.IsNullOrEmpty(дитятко_текст) Then Continue For
                If дитятко_текст.IndexOf(образец, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    дитятко = True
                    Exit For
                End If
            Next
            If Not дитятко Then совпадения.Add(элемент)
        Next
        Return совпадения
    End Function

    ' Подсветка добавляется к стилю элемента; родной стиль сохраняется, чтобы
    ' потом его вернуть.
    Private Sub ПодсветитьЭлемент(элемент As HtmlElement)
        СнятьПодсветку()
        If элемент Is Nothing Then Return
        _прежнийСтиль = элемент.Style
        If _прежнийСтиль Is Nothing Then _прежнийСтиль = ""

        Dim новый As String = ЦветПодсветкиПоиска
        If _прежнийСтиль <> "" Then
            новый = _прежнийСтиль.TrimEnd(";"c) & "; " & ЦветПодсветкиПоиска
        End If
        элемент.Style = новый
        _подсвеченный = элемент
        элемент.ScrollIntoView(True)
    End Sub

    Private Sub СнятьПодсветку()
        If _подсвеченный Is Nothing Then Return
        ' Setting the style may throw if the element's page has gone away. The references are
        ' cleared either way.
        Try
            _подсвеченный.Style = _прежнийСтиль
        Catch
        End Try
        _подсвеченный = Nothing
        _прежнийСтиль = ""
    End Sub

    ''' <summary>
    ''' An empty text shows the key hint. Otherwise the colour is chosen by matching the message
    ''' text: any new error message must equal or begin with one of these strings to appear in red.
    ''' </summary>
    Private Sub ПоказатьСостояние(текст As String)
        If текст = "" Then
            _подсказкаПоиска.Text = "Ctrl+↓ — далее, Ctrl+↑ — назад, Ctrl+Del — очистить"
            _подсказкаПоиска.ForeColor = Оформление.ЦветПриглушённый
        Else
            _подсказкаПоиска.Text = текст
            Dim сбой As Boolean = (текст = "совпадений нет") OrElse
                              текст.StartsWith("поиск недоступен") OrElse
                              текст.StartsWith("нечего копировать") OrElse
                              текст.StartsWith("скопировать не удалось")
            _подсказкаПоиска.ForeColor = If(сбой, Color.Firebrick, Оформление.ЦветПриглушённый)
        End If
    End Sub

    ''' <summary>
    ''' Thanks to KeyPreview, this sees Esc from the search field and buttons, not only from the
    ''' form itself.
    ''' </summary>
    Private Sub ПомощьОкно_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Order matters. Search navigation, Ctrl+F and Ctrl+Del work everywhere, even in the search
    ''' field. Ctrl+A and Ctrl+C act on the field when it is focused and on the page otherwise.
    ''' Scroll keys are taken only when the field is not focused, so arrows and Home/End still edit
    ''' text there.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.F3 OrElse keyData = (Keys.Control Or Keys.Down) Then
            НайтиДалее(вперёд:=True)
            Return True
        ElseIf keyData = (Keys.Shift Or Keys.F3) OrElse keyData = (Keys.Control Or Keys.Up) Then
            НайтиДалее(вперёд:=False)
            Return True
        ElseIf keyData = (Keys.Control Or Keys.F) Then
            _полеПоиска.Focus()
            _полеПоиска.SelectAll()
            Return True
        ElseIf keyData = (Keys.Control Or Keys.Delete) Then
            ОчиститьПоиск()
            Return True
        End If

        ' Ctrl+A и Ctrl+C в полосе поиска относятся к её полю.
        If _полеПоиска.Focused Then
            If keyData = (Keys.Control Or Keys.A) Then
                _полеПоиска.SelectAll()
                Return True
            ElseIf keyData = (Keys.Control Or Keys.C) OrElse keyData = (Keys.Control Or Keys.Insert) Then
                If _полеПоиска.SelectionLength > 0 Then
                    ' Only a non-empty selection is copied, but the key is consumed either way, so
                    ' it never reaches the page.
                    Clipboard.SetText(_полеПоиска.SelectedText)
                End If
                Return True
            End If
        End If

        If keyData = (Keys.Control Or Keys.C) OrElse keyData = (Keys.Control Or Keys.Insert) Then
            КопироватьВыделенное()
            Return True
        ElseIf keyData = (Keys.Control Or Keys.A) Then
            ВыделитьВсё()
            Return True
        ElseIf Not _полеПоиска.Focused AndAlso ПрокрутитьПоКлавише(keyData) Then
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' Прокрутка страницы клавишами Home, End, PageUp, PageDown и стрелками.
    Private Function ПрокрутитьПоКлавише(keyData As Keys) As Boolean
        ' The listed keys fall through to scrolling; the empty Case body is intentional. Any other
        ' key returns False, so ProcessCmdKey passes it to the base class.
        Select Case keyData
            Case Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown, Keys.Up, Keys.Down,
                 Keys.Home Or Keys.Control, Keys.End Or Keys.Control
            Case Else
                Return False
        End Select

        Try
            Dim элемент As HtmlElement = ПрокручиваемыйЭлемент()
            If элемент Is Nothing Then Return False
            ' A zero client height falls back to the browser control's height, so the page step is
            ' never built from 0.
            Dim высотаВыделения As Integer = элемент.ClientRectangle.Height
            If высотаВыделения <= 0 Then высотаВыделения = _браузер.Height
            ' With a scroll height of 3000 and a client height of 600, the maximum is 2400 and a
            ' page step is 560. PageDown from 2300 would reach 2860 and is clamped to 2400.
            Dim крайний As Integer = Math.Max(0, элемент.ScrollRectangle.Height - высотаВыделения)
            Dim страница As Integer = Math.Max(1, высотаВыделения - ЗапасСтраницы)
            Dim было As Integer = элемент.ScrollTop
            Dim стало As Integer = было
            Select Case keyData
                Case Keys.Home, Keys.Home Or Keys.Control
                    стало = 0
                Case Keys.End, Keys.End Or Keys.Control
                    стало = крайний
                Case Keys.PageDown
                    стало = было + страница
                Case Keys.PageUp
                    стало = было - страница
                Case Keys.Down
                    стало = было + ШагСтрелки
                Case Keys.Up
                    стало = было - ШагСтрелки
            End Select
            If стало < 0 Then стало = 0
            If стало > крайний Then стало = крайний
            If стало <> было Then элемент.ScrollTop = стало
        Catch
        End Try
        ' True is returned even when the scroll threw, so the key is still consumed and not passed
        ' on.
        Return True
    End Function

    ' Прокручивается элемент HTML, если он выше видимой области, иначе body.
    Private Function ПрокручиваемыйЭлемент() As HtmlElement
        ' Which element carries the page's scroll depends on the document mode. The html element
        ' is chosen when its content exceeds its client height by more than 1 pixel, which
        ' tolerates rounding; otherwise body is used.
        If _браузер.Document Is Nothing Then Return Nothing
        Dim обвивы As HtmlElementCollection = _браузер.Document.GetElementsByTagName("HTML")
        If обвивы IsNot Nothing AndAlso обвивы.Count > 0 Then
            Dim вебразмет As HtmlElement = обвивы(0)
            If вебразмет IsNot Nothing AndAlso вебразмет.ScrollRectangle.Height > вебразмет.ClientRectangle.Height + 1 Then
                Return вебразмет
            End If
        End If
        Return _браузер.Document.Body
    End Function

    Private Sub Браузер_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        ' Esc is caught here as well, because key input inside the browser may not reach the
        ' form's KeyDown.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    ' Обработчик снимается перед подключением, чтобы не подключить его дважды.
    Private Sub ПодключитьКлавишиДокумента()
        ' Runs on every load, because each navigation brings a new body element that needs its own
        ' handler.
        Dim doc As HtmlDocument = _браузер.Document
        If doc Is Nothing OrElse doc.Body Is Nothing Then Return
        RemoveHandler doc.Body.KeyDown, AddressOf Документ_КлавишаНажата
        AddHandler doc.Body.KeyDown, AddressOf Документ_КлавишаНажата
    End Sub

    ' Клавиши, нажатые, когда фокус в документе: Ctrl+C/Insert, Ctrl+A,
    ' Ctrl+F, Ctrl+Del, Ctrl+↓/↑; Ctrl+N/O/P гасятся; F3, F5, Esc.
    Private Sub Документ_КлавишаНажата(sender As Object, e As HtmlElementEventArgs)
        ' Ctrl combinations outside the list pass through untouched. Every Ctrl press returns
        ' before the plain-key checks, so Ctrl+F3 is never treated as F3. ReturnValue = False
        ' cancels the browser's default action for the key.
        If e.CtrlKeyPressed Then
            Select Case e.KeyPressedCode
                Case 67, 45, 65, 70, 46, 40, 38, 78, 79, 80
                    If e.KeyPressedCode = 67 OrElse e.KeyPressedCode = 45 Then
                        КопироватьВыделенное()
                    ElseIf e.KeyPressedCode = 65 Then
                        ВыделитьВсё()
                    ElseIf e.KeyPressedCode = 70 Then
                        _полеПоиска.Focus()
                        _полеПоиска.SelectAll()
                    ElseIf e.KeyPressedCode = 46 Then
                        ОчиститьПоиск()
                    ElseIf e.KeyPressedCode = 40 Then
                        НайтиДалее(вперёд:=True)
                    ElseIf e.KeyPressedCode = 38 Then
                        НайтиДалее(вперёд:=False)
                    End If
                    ' For Ctrl+N, Ctrl+O and Ctrl+P no branch runs; this line alone cancels them.
                    e.ReturnValue = False
            End Select
            Return
        End If

        Select Case e.KeyPressedCode
            Case 114 ' F3 — далее, Shift+F3 — назад
                НайтиДалее(Not e.ShiftKeyPressed)
                e.ReturnValue = False
            Case 116 ' F5 страницу не обновляет
                e.ReturnValue = False
            Case 27 ' Esc
                e.ReturnValue = False
                ' The close is posted, and disposal is checked when it runs, because the form may
                ' already be closing by then, for example through Браузер_PreviewKeyDown on the
                ' same Esc.
                Me.BeginInvoke(DirectCast(
                    Sub()
                        If Not Me.IsDisposed Then Close()
                    End Sub, MethodInvoker))
        End Select
    End Sub

    Private Sub ПомощьОкно_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The identity check keeps a closing instance from clearing a newer one. Once cleared, the
        ' next Показать creates a fresh window.
        If _открытое Is Me Then _открытое = Nothing
    End Sub

End Class
