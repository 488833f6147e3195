' Builds and wires up the MDI main window when it loads. It shows a splash dialog, restores window
' geometry and layout, runs the server connection dialog, then adds Options submenus (server wait
' time, auto-update, display checkboxes, connection checking, idle lock, themes) and a clock on
' the menu bar. Each option follows one pattern: items carry their value in Tag, a Click handler
' stores it in global data and in My.Settings or the settings file, and a marking routine
' re-checks the item whose Tag matches. Three timers drive periodic work (clock, connection probe,
' idle check). The probe runs on a thread-pool task and posts its result back to the UI thread.
Imports System.IO

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' The order of steps matters. The menu renderer is set before any menu is built. The splash
    ''' dialog closes before the main window appears. Global wait time and auto-update mode are
    ''' loaded before the submenus that mark themselves from those values are built.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Оформление.ЗадатьРендерерМеню()

        ' ShowDialog blocks until the splash closes, and Using disposes it right after.
        Using splashForm As New Заставка()
            splashForm.ShowDialog()
        End Using

        Dim c As Control
        ' The MDI client area is a control of type MdiClient inside Controls. The first one found
        ' is kept in _mdiClient; if there is none, the field is left as it was.
        For Each c In Controls
            If TypeOf c Is MdiClient Then
                _mdiClient = CType(c, MdiClient)
                Exit For
            End If
        Next

        ' Manual placement makes the form use the Bounds assigned next instead of a default
        ' position chosen by Windows.
        StartPosition = FormStartPosition.Manual
        Bounds = МестоГлавногоОкна()

        ' A stored value of 2 means the window was maximized; any other value keeps the restored
        ' bounds.
        If My.Settings.МаксГлОкно = 2 Then
            WindowState = FormWindowState.Maximized
        End If

        ' Раскладка окон: читаем сохранённое значение, если оно уже было сохранено ранее. Если его нет
        ' в файле настроек — по умолчанию делаем окна на весь экран.
        If ФайлНастроек.Прочитать("РаскладкаОкон") IsNot Nothing Then
            ОтметитьРежимОкон(CType(My.Settings.РаскладкаОкон, РежимОкон))
        Else
            МнуВоВесьЭкранToolStripMenuItem.Checked = ФайлНастроек.Прочитать("МаксДочОкно") Is Nothing OrElse My.Settings.МаксДочОкно = 2
        End If

        ' The main window is shown before the connection dialog, so that modal dialog appears over
        ' an already visible main form.
        MyBase.Show()
        ' The messages returned here are held until the connection dialog closes and are only then
        ' shown as notifications.
        Dim изменения = ОбновлениеПрограммы.ЗавершитьЗапуск()

        ' No Using block wraps this dialog, so Dispose is called explicitly after the modal
        ' ShowDialog returns.
        Dim frm As New Регистрация With {.Text = "Подключение к Серверу"}
        Оформление.ПрименитьКОкну(frm)
        frm.ShowDialog()
        frm.Dispose()

        For Each сообщение In изменения
            Уведомления.Показать(сообщение, "Обновление программы", Уведомления.ВидУведомления.Сведение, ПаузаПропажиUPTIМс)
        Next

        ' The help page on changes opens only when the update logic reports the first start of a
        ' new version.
        If ОбновлениеПрограммы.ПерваяЗагрузкаНовойВерсии Then
            ПомощьОкно.Показать(Me, "changes", True)
        End If

        ГлобДанные.ОжиданСервера = My.Settings.ОжиданиеОтветаМс
        Dim режимАвто = My.Settings.РежимАвтообновления
        ' The auto-update submenu has only two items, with indexes 0 and 1. A stored value above 1
        ' is clamped to 1 and written back, so a stored 3 becomes 1 and «Да» is checked.
        If режимАвто > 1 Then   ' старые режимы выше 1 сведены к 1
            режимАвто = 1
            My.Settings.РежимАвтообновления = 1
            My.Settings.Save()
        End If
        ГлобДанные.РежимАвтообновления = режимАвто

        ПостроитьМенюВремяОжидания()
        ПостроитьМенюАвтообновление()
        ПостроитьГалочкиОпций()
        ПостроитьПунктОбновления()
        НачПериодаПанельИнстрТекстПоле.Text = " с " & ГлобДанные.НачальнаяДата
        КонПериодаПанельИнстрТекстПоле.Text = " по " & ГлобДанные.КонечнаяДата

        ОтчетныйПериодToolStripMenuItem.ShortcutKeys = Keys.O Or Keys.Control
        ОтчетныйПериодToolStripMenuItem.ShowShortcutKeys = True


        ОперацииToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F2"
        ОперацииToolStripMenuItem.ShowShortcutKeys = True
        ОборотныйБалансToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F3"
        ОборотныйБалансToolStripMenuItem.ShowShortcutKeys = True
        ФормыНаСервереГлМеню.ShortcutKeyDisplayString = "Alt+F4"
        ФормыНаСервереГлМеню.ShowShortcutKeys = True

        ПечатьToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F5"
        ПечатьToolStripMenuItem.ShowShortcutKeys = True
        ' «Печать с параметрами…» (Ctrl+Alt+F5) — пункт ставится сразу за «Печатью».
        _пунктПечатьСПараметрами = New ToolStripMenuItem("Печать с параметрами…") With {
            .ShortcutKeyDisplayString = "Ctrl+Alt+F5",
            .ShowShortcutKeys = True}
        ' The new item goes right after ПечатьToolStripMenuItem. If that item is not in the list,
        ' IndexOf returns -1 and the insert lands at position 0.
        AddHandler _пунктПечатьСПараметрами.Click, AddressOf ПечатьСПараметрами_Click
        ДокументыToolStripMenuItem.DropDownItems.Insert(
            ДокументыToolStripMenuItem.DropDownItems.IndexOf(ПечатьToolStripMenuItem) + 1, _пунктПечатьСПараметрами)

        ВидыОперацийToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F6"
        ВидыОперацийToolStripMenuItem.ShowShortcutKeys = True

        ФормыНаКлиентеToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F7"
        ФормыНаКлиентеToolStripMenuItem.ShowShortcutKeys = True
        ЗаписьВФайлToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F8"
        ЗаписьВФайлToolStripMenuItem.ShowShortcutKeys = True

        СписокЗапросовГлМеню.ShortcutKeyDisplayString = "Alt+F9"
        СписокЗапросовГлМеню.ShowShortcutKeys = True
        ' ShortcutKeyDisplayString, used for most items above, only changes the text shown beside
        ' an item and does not register a key. ShortcutKeys, used here and for the
        ' reporting-period item, makes the menu itself respond to the combination.
        ExitToolStripMenuItem.ShortcutKeys = Keys.X Or Keys.Alt
        ExitToolStripMenuItem.ShowShortcutKeys = True

        ' Наблюдение за файлами UPTI в каталоге обмена.
        Dim kat = ГлобДанные.КатОбмена
        ' Assigning a missing directory to FileSystemWatcher.Path throws, so the path is set only
        ' when the exchange directory exists. TrimEnd drops any trailing backslashes first.
        If Not String.IsNullOrEmpty(kat) AndAlso Directory.Exists(kat) Then
            UptiWatcher.Path = kat.TrimEnd("\"c)
            UptiWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite
        End If
        ' The UPTI change handlers are attached even when the watcher got no path.
        AddHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изм
        AddHandler Upti.ИзменилсяUPTI2, AddressOf Upti2_Изм

        ' The UPTI timer box starts hidden.
        UptiTimerToolStripTextBox.Visible = False

        ПостроитьЧасы()

        ПерестроитьМакросы()
        ПостроитьМенюИзбранного()
        ПостроитьПунктыСсылок()
        ЗакрепитьВысотуМеню()

        ' An explicit theme is applied only when the system appearance is not in use.
        If Not Оформление.Системная Then УстановитьТему(Оформление.Тема)
        ' Вновь открываемые окна оформляются в Idle, уже после их показа.
        AddHandler Application.Idle, AddressOf ОформитьВновьОткрытые

        ВыполнитьСтартовыеЗапросы()

        ' Отсчёт времени демо-версии.
        ДемоВерсия.ЗапуститьОтсчёт()

        ' Фоновая проверка наличия новой версии, чтобы узнать об обновлении сразу при запуске.
        ОбновлениеПрограммы.ПроверитьВФоне(
            Sub(состояние As ОбновлениеПрограммы.Состояние)
                ' The callback gets the check state, and a notification is shown only when
                ' Сообщение returns a text.
                Dim текст = состояние.Сообщение()
                If текст IsNot Nothing Then
                    Уведомления.Показать(текст, "Обновление программы", Уведомления.ВидУведомления.Сведение, ПаузаПропажиUPTIМс)
                End If
            End Sub)

    End Sub

    ''' <summary>
    ''' FormClosed fires after the main window has closed, so response files are cleaned up once no
    ''' window needs them.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' После закрытия главного окна подчищаем файлы ответов.
        ПочиститьОтветы()
    End Sub

#Region "Задержка по Сервере"
    ' Время ожидания ответа Сервера.
    Private Sub ПостроитьМенюВремяОжидания()
        Dim названияПунктов() As String = {"30 с", "1 мин", "2 мин", "3 мин", "4 мин", "5 мин", "Неограниченно"}
        ' This array runs parallel to the names above and must keep the same length. The last
        ' item's tag is Integer.MaxValue, a limit the capped elapsed time of a wait never passes.
        Dim вариантыВремениМС() As Integer = {30 * 1000, 60 * 1000, 120 * 1000, 180 * 1000, 240 * 1000, 300 * 1000, Integer.MaxValue}
        ' ReDim sizes the field to the number of names (seven), so ОтметитьВремяОжидания can walk
        ' every item.
        ReDim _пунктыВремяОжидания(названияПунктов.Length - 1)
        ' The submenu itself is a local. Only its items are kept in _пунктыВремяОжидания, because
        ' they are all that later marking needs.
        Dim _мнуВремяОжидания As New ToolStripMenuItem("Время ожидания ответа")
        For i = 0 To названияПунктов.Length - 1
            Dim пункт As New ToolStripMenuItem(названияПунктов(i))
            пункт.Tag = вариантыВремениМС(i)
            AddHandler пункт.Click, AddressOf ВремяОжидания_Click
            _пунктыВремяОжидания(i) = пункт
            _мнуВремяОжидания.DropDownItems.Add(пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(_мнуВремяОжидания)

        ОтметитьВремяОжидания()
    End Sub

    ''' <summary>
    ''' Checks only the item whose Tag equals the current wait. A stored value that matches no
    ''' option, such as 45000 ms, leaves every item unchecked.
    ''' </summary>
    Private Sub ОтметитьВремяОжидания()
        Dim вр = ГлобДанные.ОжиданСервера
        For Each пункт In _пунктыВремяОжидания
            пункт.Checked = CType(пункт.Tag, Integer) = вр
        Next
    End Sub

    ''' <summary>
    ''' The Tag holds the milliseconds set when the menu was built. The value goes to global data
    ''' and settings at once, then the check marks are redrawn.
    ''' </summary>
    Private Sub ВремяОжидания_Click(sender As Object, e As EventArgs)
        Dim время As Integer = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        ГлобДанные.ОжиданСервера = время
        My.Settings.ОжиданиеОтветаМс = время
        My.Settings.Save()
        ОтметитьВремяОжидания()
    End Sub
#End Region

    ' Выполнять ли при запросах перепроверку наличия новой версии программы.
    Private Sub ПостроитьМенюАвтообновление()
        Dim названияПунктов() As String = {"Нет", "Да"}
        ' The loop index becomes each item's Tag and is the mode value itself: 0 for «Нет», 1 for
        ' «Да».
        ReDim _пунктыАвтообновления(названияПунктов.Length - 1)
        Dim _автоОбновление As New ToolStripMenuItem("Автообновление")
        For i = 0 To названияПунктов.Length - 1
            Dim пункт As New ToolStripMenuItem(названияПунктов(i))
            пункт.Tag = i
            AddHandler пункт.Click, AddressOf Автообновление_Click
            _пунктыАвтообновления(i) = пункт
            _автоОбновление.DropDownItems.Add(пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(_автоОбновление)

        ОтметитьАвтообновление()
    End Sub

    ''' <summary>
    ''' The item whose index equals the current mode is checked, and the other is unchecked.
    ''' </summary>
    Private Sub ОтметитьАвтообновление()
        For i = 0 To _пунктыАвтообновления.Length - 1
            _пунктыАвтообновления(i).Checked = (i = ГлобДанные.РежимАвтообновления)
        Next
    End Sub

    ''' <summary>
    ''' The clicked item's index is stored as the mode, saved, and the marks are refreshed.
    ''' </summary>
    Private Sub Автообновление_Click(sender As Object, e As EventArgs)
        ГлобДанные.РежимАвтообновления = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        My.Settings.РежимАвтообновления = ГлобДанные.РежимАвтообновления
        My.Settings.Save()
        ОтметитьАвтообновление()
    End Sub
#Region "Часы"
    ' Текущие дата и время справа в главном меню.
    Private Sub ПостроитьЧасы()
        _часы = New ToolStripLabel With {
            .Alignment = ToolStripItemAlignment.Right,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Margin = New Padding(8, 0, 8, 0),
            .ToolTipText = "Текущая дата и время компьютера"
        }
        ГлавноеМеню.Items.Add(_часы)    ' Цепляем часы на панель меню.
        ' Each timer tick refreshes the label. The first call right after fills it in without
        ' waiting for a tick.
        AddHandler _таймерЧасов.Tick, Sub() ОбновитьЧасы()
        ОбновитьЧасы()
        _таймерЧасов.Start()
    End Sub

    Private Sub ОбновитьЧасы()
        ' The ru-RU culture gives Russian day abbreviations whatever the system culture is. The
        ' format is day name, day.month.year, two spaces, then 24-hour time with seconds.
        Dim текст = Date.Now.ToString("ddd dd.MM.yyyy  HH:mm:ss", Globalization.CultureInfo.GetCultureInfo("ru-RU"))
        ' Text is set only when it differs, so a second tick within the same second leaves the
        ' label untouched.
        If _часы.Text <> текст Then _часы.Text = текст
    End Sub
#End Region

#Region "Проверка связи с Сервером"
    ' Пункт «Проверка связи с Сервером» в Опциях включает и выключает пробные запросы к Серверу,
    ' кнопка-индикатор на панели инструментов показывает состояние связи.
    Private Sub ПостроитьПроверкуСвязи()
        ' The Click handler reads Checked and passes the opposite to ВключитьПроверкуСвязи. An
        ' automatic toggle from CheckOnClick would cancel that out.
        _пунктПроверкаСвязи = New ToolStripMenuItem("Проверка связи с Сервером") With {.CheckOnClick = False}
        AddHandler _пунктПроверкаСвязи.Click, Sub() ВключитьПроверкуСвязи(Not _пунктПроверкаСвязи.Checked)
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктПроверкаСвязи)
        ' Кнопка-индикатор ставится сразу за кнопкой периода.
        _кнопкаСвязи = New КнопкаСостояния With {
            .Text = "Сервер",
            .Alignment = ToolStripItemAlignment.Right,
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Visible = False,
            .AutoToolTip = False,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Margin = New Padding(4, 1, 4, 2),
            .Заливка = ЦветСвязьНеизвестна
            }
        AddHandler _кнопкаСвязи.Click, Sub() ПроверитьСвязьСейчас()
        ' The indicator is inserted after PeriodToolStripButton, or appended at the end if that
        ' button is absent.
        Dim i = ПанельИнструментов.Items.IndexOf(PeriodToolStripButton)
        ПанельИнструментов.Items.Insert(If(i >= 0, i + 1, ПанельИнструментов.Items.Count), _кнопкаСвязи)
        Оформление.ОбвестиРамкой(PeriodToolStripButton)
        ' The periodic tick and a click on the indicator both go through ПроверитьСвязьСейчас, so
        ' its guard applies to both.
        AddHandler _таймерСвязи.Tick, Sub() ПроверитьСвязьСейчас()
        ВключитьПроверкуСвязи(ФайлНастроек.Прочитать("ПроверкаСвязи") = "1", сохранить:=False)
    End Sub

    ''' <summary>
    ''' Sets the menu check and the indicator's visibility together. The setting is saved only when
    ''' the user changes it; at build time сохранить is False, so reading the file does not rewrite
    ''' it. Turning checking on also runs a probe at once instead of waiting for the first tick.
    ''' </summary>
    Private Sub ВключитьПроверкуСвязи(включить As Boolean, Optional сохранить As Boolean = True)
        _пунктПроверкаСвязи.Checked = включить
        _кнопкаСвязи.Visible = включить
        If сохранить Then
            ФайлНастроек.Записать("ПроверкаСвязи", If(включить, "1", "0"))
            ФайлНастроек.Сохранить()
        End If
        If включить Then
            _таймерСвязи.Start()
            ПроверитьСвязьСейчас()
        Else
            _таймерСвязи.Stop()
        End If
    End Sub

    Private Sub ПроверитьСвязьСейчас()
        ' Only one probe runs at a time. No probe starts while checking is off or the exchange
        ' directory is not set.
        If _пробаИдёт OrElse Not _пунктПроверкаСвязи.Checked OrElse String.IsNullOrEmpty(ГлобДанные.КатОбмена) Then Exit Sub
        _пробаИдёт = True
        ОбновитьПодсказкуСвязи("Идёт проверка…")
        ' ПробаСвязи runs on the thread pool with ТаймаутПробы, so a slow or missing answer does
        ' not freeze the UI.
        Dim f As Func(Of РезультатПробы) = Function() ПробаСвязи(ТаймаутПробы)
        Task.Run(f).ContinueWith(
            Sub(з)
                Try
                    ' The continuation runs off the UI thread. It skips a form that is gone and
                    ' posts the result through BeginInvoke; an exception raised while the form is
                    ' closing is discarded.
                    If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                    BeginInvoke(Sub() ПоказатьРезультатПробы(з.Result))
                Catch
                    ' Форма закрылась, пока шла проба — показывать нечего.
                End Try
            End Sub)
    End Sub

    Private Sub ПоказатьРезультатПробы(р As РезультатПробы)
        ' The busy flag is cleared first, so the next probe can start even if checking was
        ' switched off during this one.
        _пробаИдёт = False
        If Not _пунктПроверкаСвязи.Checked Then Exit Sub
        Dim время = Date.Now.ToString("HH:mm:ss")
        ' A result of Nothing means the probe itself failed, which is shown in the no-connection
        ' colour.
        If р Is Nothing Then
            ПоказатьСвязь(ЦветСвязиНет, $"Проверка не удалась ({время}).")
            Exit Sub
        End If
        ' Each state gets a colour and a tooltip text. A busy server gets the same colour as a
        ' responding one, since it was reached, while an unclaimed request or missing directory
        ' counts as no connection.
        Select Case р.Состояние
            Case СостояниеСвязи.Отвечает
                ПоказатьСвязь(ЦветСвязьЕсть, $"Сервер отвечает.{vbCrLf}Проверено в {время}, ответ за {р.Секунд:0.0} с.")
            Case СостояниеСвязи.ОтветилОшибкой
                ПоказатьСвязь(ЦветСвязьОшибка, $"Сервер ответил ошибкой ({время}):{vbCrLf}{р.Текст}")
            Case СостояниеСвязи.СерверЗанят
                ПоказатьСвязь(ЦветСвязьЕсть,
                              $"Сервер занят: выполняет другой запрос.{vbCrLf}Пробный запрос ждал в очереди {ТаймаутПробы} с и снят ({время}).")
            Case СостояниеСвязи.НеЗабран
                ПоказатьСвязь(ЦветСвязиНет, $"Нет связи: запрос не забран из каталога обмена за {ТаймаутПробы} с —{vbCrLf}" &
                              $"каталог никто не обслуживает ({время}).")
            Case СостояниеСвязи.НетОтвета
                ПоказатьСвязь(ЦветСвязиНет,
                              $"Нет связи: запрос забран, но Сервер не ответил за {ТаймаутПробы} с ({время}).")
            Case СостояниеСвязи.НетКаталога
                ПоказатьСвязь(ЦветСвязиНет, $"Нет связи: каталог обмена недоступен ({время}).{If(р.Текст = "", "", vbCrLf & р.Текст)}")
        End Select
    End Sub

    ' Обновляет состояние связи: цвет значка на кнопке-индикаторе и подробности — на её панели подсказки.
    Private Sub ПоказатьСвязь(цвет As Color, подробности As String)
        ' The new fill only shows after Invalidate makes the button repaint.
        _кнопкаСвязи.Заливка = цвет
        _подробностиСвязи = подробности
        ОбновитьПодсказкуСвязи("")
        _кнопкаСвязи.Invalidate()
    End Sub

    ''' <summary>
    ''' Builds the tooltip from the last stored details plus an optional progress line.
    ''' ПоказатьСвязь passes an empty string, which removes the «Идёт проверка…» line once a result
    ''' arrives.
    ''' </summary>
    Private Sub ОбновитьПодсказкуСвязи(идёт As String)
        _кнопкаСвязи.ToolTipText = "Связь с Сервером" & vbCrLf & vbCrLf & _подробностиСвязи &
            If(идёт = "", "", vbCrLf & идёт) & vbCrLf & vbCrLf &
            $"Проверка — запросом «E 1» раз в {СекундМеждуПробами} с. Щелчок — проверить сейчас.{vbCrLf}" &
            "Выключить: Опции → Проверка связи с Сервером."
    End Sub

#End Region

#Region "Блокировка при бездействии"
    ''' <summary>
    ''' One item is built per value in ВариантыБлокировки, with 0 shown as off. A message filter
    ''' records the time of any input, and a timer compares it with the chosen limit.
    ''' </summary>
    Private Sub ПостроитьБлокировку()
        Dim пункт As New ToolStripMenuItem("Блокировка при бездействии")
        For Each минут In ВариантыБлокировки
            Dim п As New ToolStripMenuItem(If(минут = 0, "Выключена", "Через " & минут & " мин")) With {.Tag = минут}
            ' The handler reads the minutes from the sender's Tag, so one lambda serves every
            ' item.
            AddHandler п.Click, Sub(i, a) ЗадатьБлокировку(CInt(CType(i, ToolStripMenuItem).Tag))
            _пунктыБлокировки.Add(п)
            пункт.DropDownItems.Add(п)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(пункт)
        ' Любой ввод в окнах клиента отмечает время последнего ввода.
        Application.AddMessageFilter(New УчётВвода(Sub() _последнийВвод = Date.Now))
        AddHandler _таймерБлокировки.Tick, Sub() ПроверитьБездействие()
        Dim минутЗаписано As Integer
        ' A missing or non-numeric entry parses to 0. A number that is not in ВариантыБлокировки
        ' also falls back to 0, so the lock then starts off.
        Integer.TryParse(ФайлНастроек.Прочитать("БлокировкаМинут"), минутЗаписано)
        ЗадатьБлокировку(If(Array.IndexOf(ВариантыБлокировки, минутЗаписано) >= 0, минутЗаписано, 0), сохранить:=False)
    End Sub

    ''' <summary>
    ''' The warning appears only when the user picks a positive limit (сохранить is True) and a
    ''' logged-in user has an empty password.
    ''' </summary>
    Private Sub ЗадатьБлокировку(минут As Integer, Optional сохранить As Boolean = True)
        ' Без пароля блокировка снимается клавишей Enter — она закрывает экран от случайного взгляда, но не защищает
        ' клиент. Об этом предупреждаем при включении.
        If сохранить AndAlso минут > 0 AndAlso String.IsNullOrEmpty(ГлобДанные.Пароль) AndAlso Not String.IsNullOrEmpty(ГлобДанные.Логин) Then
            MessageBox.Show(Me, "У пользователя " & ГлобДанные.Логин & " нет пароля, поэтому блокировка снимается клавишей Enter: " &
                            "она закроет экран от случайного взгляда, но не от доступа к клиенту." & vbCrLf & vbCrLf &
                            "Чтобы блокировка защищала, задайте пользователю пароль на Сервере.",
                            "Блокировка при бездействии", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        _минутБлокировки = минут
        For Each пункт In _пунктыБлокировки
            пункт.Checked = CType(пункт.Tag, Integer) = минут
        Next
        If сохранить Then
            ФайлНастроек.Записать("БлокировкаМинут", минут.ToString)
            ФайлНастроек.Сохранить()
        End If
        ' The idle countdown restarts from now, so a new limit is not reached at once because of
        ' earlier inactivity.
        _последнийВвод = Date.Now
        If минут > 0 Then
            _таймерБлокировки.Start()
        Else
            _таймерБлокировки.Stop()
        End If
    End Sub

    Private Sub ПроверитьБездействие()
        ' Без входа пользователя блокировать нечего.
        If _заблокирован OrElse _минутБлокировки <= 0 OrElse String.IsNullOrEmpty(ГлобДанные.Логин) Then Exit Sub
        ' With a 5-minute limit, an input 4.5 minutes ago exits here; at 5 minutes or more the
        ' lock window opens.
        If (Date.Now - _последнийВвод).TotalMinutes < _минутБлокировки Then Exit Sub
        ' Timer ticks keep arriving while the modal lock window runs its message loop. This flag
        ' stops a second lock window from opening.
        _заблокирован = True
        Try
            Using окно As New ОкноБлокировки(Me, _минутБлокировки)
                окно.ShowDialog(Me)
            End Using
        Finally
            ' Finally clears the flag and restarts the countdown even if the lock window throws.
            _заблокирован = False
            _последнийВвод = Date.Now   ' Отсчёт бездействия заново.
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Adds the checkbox items, then the connection and lock submenus, then loads the check states
    ''' from My.Settings. After that come the theme submenu and the dialog items, whose Click
    ''' handlers are attached at the end.
    ''' </summary>
    Private Sub ПостроитьГалочкиОпций()
        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        ' With CheckOnClick off, a click does not change Checked on its own; the initial state is
        ' read from My.Settings below.
        _пунктЧислаСЗапятыми = New ToolStripMenuItem("Числа с запятыми") With {.CheckOnClick = False}
        AddHandler _пунктЧислаСЗапятыми.Click, AddressOf ЧислаСЗапятыми_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктЧислаСЗапятыми)
        _пунктЧислаСКопейками = New ToolStripMenuItem("Числа с копейками") With {.CheckOnClick = False}
        AddHandler _пунктЧислаСКопейками.Click, AddressOf ЧислаСКопейками_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктЧислаСКопейками)
        _пунктХранитьПервичные = New ToolStripMenuItem("Хранить первичные документы") With {.CheckOnClick = False}
        AddHandler _пунктХранитьПервичные.Click, AddressOf ХранитьПервичные_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктХранитьПервичные)
        _пунктОперацииСвернуто = New ToolStripMenuItem("Операции свернуто") With {.CheckOnClick = False}
        AddHandler _пунктОперацииСвернуто.Click, AddressOf ОперацииСвернуто_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОперацииСвернуто)
        ПостроитьПроверкуСвязи()
        ПостроитьБлокировку()
        _пунктЧислаСЗапятыми.Checked = My.Settings.ЧислаСЗапятыми
        _пунктЧислаСКопейками.Checked = My.Settings.ЧислаСКопейками
        _пунктХранитьПервичные.Checked = My.Settings.ХранитьПервичные
        _пунктОперацииСвернуто.Checked = My.Settings.ОперацииСвернуто

        ' Тема оформления.
        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        Dim менюТемы As New ToolStripMenuItem("Тема")
        ' A separator goes before a dark palette only when the previous palette was light, or at
        ' the start. For light, light, dark, dark there is one separator before the first dark
        ' item; if the first palette is dark, the separator sits at the top.
        Dim тёмключена As Boolean = True
        For Each п In Оформление.ВсеПалитры()
            If п.Тёмная Then
                If тёмключена Then менюТемы.DropDownItems.Add(New ToolStripSeparator())
            End If
            тёмключена = Not п.Тёмная
            ' Each Click lambda captures its own имя, so every item applies its own palette.
            Dim имя = п.Имя
            Dim пункт As New ToolStripMenuItem(п.Заголовок) With {.Tag = имя}
            AddHandler пункт.Click, Sub(s, a) УстановитьТему(имя)
            менюТемы.DropDownItems.Add(пункт)
            _пунктыТем.Add(пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(менюТемы)
        ОтметитьТему()

        _пунктОформление = New ToolStripMenuItem("Оформление…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОформление)
        _пунктНастройкаПечати = New ToolStripMenuItem("Печать…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктНастройкаПечати)

        _пунктОпределенияКлавиш = New ToolStripMenuItem("Определения клавиш…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОпределенияКлавиш)
        _пунктАргументыФильтры = New ToolStripMenuItem("Аргументы и фильтры…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктАргументыФильтры)

        ' These items are kept only as locals, because nothing re-marks them later; their handlers
        ' are attached below.
        Dim _пунктГодБаз As New ToolStripMenuItem("Год базы…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктГодБаз)

        Dim _пунктЗабытьИсториюПолей = New ToolStripMenuItem("Забыть историю полей…")
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктЗабытьИсториюПолей)

        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        Dim _пунктКалькулятор As New ToolStripMenuItem("Калькулятор")
        _пунктКалькулятор.ShortcutKeyDisplayString = "Ctrl+F3"
        _пунктКалькулятор.ShowShortcutKeys = True
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктКалькулятор)
        AddHandler _пунктНастройкаПечати.Click, AddressOf НастройкаПечати_Click
        AddHandler _пунктОформление.Click, AddressOf Оформление_Click
        AddHandler _пунктОпределенияКлавиш.Click, AddressOf ОпределенияКлавиш_Click
        AddHandler _пунктАргументыФильтры.Click, AddressOf АргументыФильтры_Click
        AddHandler _пунктГодБаз.Click, AddressOf ГодБазы_Click
        AddHandler _пунктЗабытьИсториюПолей.Click, AddressOf ЗабытьИсториюПолей_Click
        AddHandler _пунктКалькулятор.Click, AddressOf Калькулятор_Click
    End Sub

    Private Sub Калькулятор_Click(sender As Object, e As EventArgs)
        ОткрытьКалькулятор()
    End Sub

    ''' <summary>
    ''' Friend so it can be called from outside this form. The found palette's name and dark flag
    ''' are saved, the marks are redrawn, the theme is applied to every window, and each open form
    ''' gets its extra editor styling. ToArray takes a snapshot first, so forms opening or closing
    ''' during the loop do not break the enumeration.
    ''' </summary>
    Friend Sub УстановитьТему(имя As String)
        Dim п = Оформление.НайтиПалитру(имя)
        My.Settings.Тема = п.Имя
        My.Settings.ТёмнаяТема = п.Тёмная
        My.Settings.Save()
        ОтметитьТему()
        Оформление.ПрименитьКоВсем()
        ' Дооформляем все открытые окна.
        For Each ф In Application.OpenForms.Cast(Of Form).ToArray()
            ДооформитьРедактор(ф)
        Next
    End Sub

    ''' <summary>
    ''' Tag and current theme name are compared exactly (ordinal, case-sensitive), so the names must
    ''' match character for character.
    ''' </summary>
    Private Sub ОтметитьТему()
        For Each пункт In _пунктыТем
            пункт.Checked = String.Equals(CStr(пункт.Tag), Оформление.Тема, StringComparison.Ordinal)
        Next
    End Sub

    ''' <summary>
    ''' A Nothing or disposed form is skipped, because styling it would touch controls that no
    ''' longer exist.
    ''' </summary>
    Private Sub ОформитьОкно(окно As Form)
        If окно Is Nothing OrElse окно.IsDisposed Then Exit Sub
        Оформление.ПрименитьКОкну(окно)
        ДооформитьРедактор(окно)
    End Sub

End Class
