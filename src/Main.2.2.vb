' Runs the main MDI window's startup sequence and builds the Options menu in code. Load shows the
' splash and connection dialogs modally, restores window placement, clamps the stored auto-update
' mode, and builds menus whose items keep their value in Tag; each click saves to My.Settings and
' re-checks the items from that state. Load also hooks Application.Idle, so each newly opened form
' is themed once and, in full-screen mode, maximized, with repeated attempts on later idle ticks.
' The base-year handlers move the reporting period into the chosen year and refresh the panel
' texts and the caption.
Imports System.IO


Partial Public Class Main
    Inherits Form

    ' Объект для расстановки дочерних окон


    ' Пункты меню настройки


    ' Пункты меню тем оформления; по одному на тему.

    ' Дочерние окна, которым оформление уже применено.

    ' Дочерние окна, которые попросили развернуть, а они ещё не развернулись.
    ' Число оставшихся попыток ограничено, чтобы не пытаться разворачивать бесконечно.

    ' Запомненный размер обычного, не развёрнутого и не свёрнутого дочернего окна.


    ' Калькулятор, который открывается из меню «Опции»; один экземпляр на главное окно.

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Оформление.ЗадатьРендерерМеню()
        ' Показываем заставку
        Using Z As New Заставка
            ' ShowDialog blocks, so the rest of the load runs only after the splash window closes.
            Z.ShowDialog()
        End Using
        ' Takes the first MdiClient among the form's controls. If none is found, _mdiClient stays
        ' Nothing and the MDI-area helpers below fall back to the screen point and the form's own
        ' ClientSize.
        For Each I As Control In Controls
            If TypeOf I Is MdiClient Then
                _mdiClient = CType(I, MdiClient)
                Exit For
            End If
        Next
        ' Manual start position is required, or the form ignores the Bounds restored on the next
        ' line and uses its default placement.
        StartPosition = Windows.Forms.FormStartPosition.Manual
        Bounds = МестоГлавногоОкна()
        ' A stored value of 2 means the window was maximized; any other value keeps the restored
        ' bounds.
        If My.Settings.МаксГлОкно = 2 Then WindowState = FormWindowState.Maximized
        ' When the layout key exists, the saved layout mode is restored. Otherwise the full-screen
        ' item is checked when the older key is absent or equals 2, so a settings file without
        ' either key starts in full-screen mode.
        If ФайлНастроек.Прочитать("РаскладкаОкон") IsNot Nothing Then
            ОтметитьРежимОкон(CType(My.Settings.РаскладкаОкон, Main.РежимОкон))
        Else
            МнуВоВесьЭкранToolStripMenuItem.Checked = ФайлНастроек.Прочитать("МаксДочОкно") Is Nothing _
                OrElse My.Settings.МаксДочОкно = 2
        End If
        ' The main window is shown before the connection dialog, so that dialog opens over the
        ' visible main window.
        Show()
        ' Показываем окно регистрации
        Dim Р As New Регистрация With {.Text = "Подключение к Серверу"}
        Оформление.ПрименитьКОкну(Р)
        Р.ShowDialog()
        Р.Dispose()
        ГлобДанные.ОжиданСервера = My.Settings.ОжиданиеОтветаМс
        ' The auto-update menu has only items 0 and 1 and is checked by index, so a larger stored
        ' mode is cut to 1 and saved at once. For example, a stored 3 becomes 1.
        Dim Режим As Integer = My.Settings.РежимАвтообновления
        If Режим > 1 Then
            Режим = 1
            My.Settings.РежимАвтообновления = Режим
            My.Settings.Save()
        End If
        ГлобДанные.РежимАвтообновления = Режим
        ПостроитьМенюВремяОжидания()
        ПостроитьМенюАвтообновление()
        ПостроитьГалочкиОпций()

        НачПериодаПанельИнстрТекстПоле.Text = " с " & ГлобДанные.НачальнаяДата
        КонПериодаПанельИнстрТекстПоле.Text = " по " & ГлобДанные.КонечнаяДата


        ОтчетныйПериодToolStripMenuItem.ShortcutKeys = Keys.Control Or Keys.O
        ОтчетныйПериодToolStripMenuItem.ShowShortcutKeys = True

        ОперацииToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F2"
        ОперацииToolStripMenuItem.ShowShortcutKeys = True

        ОборотныйБалансToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F3"
        ОборотныйБалансToolStripMenuItem.ShowShortcutKeys = True

        ФормыНаСервереГлМеню.ShortcutKeyDisplayString = "Alt+F4"
        ФормыНаСервереГлМеню.ShowShortcutKeys = True

        ПечатьToolStripMenuItem.ShortcutKeyDisplayString = "Alt+F5"
        ПечатьToolStripMenuItem.ShowShortcutKeys = True

        ' The item is inserted right after the print item. If that item were not in the list,
        ' IndexOf would return -1 and the insert would go to position 0.
        _пунктПечатьСПараметрами = New ToolStripMenuItem("Печать с параметрами…") With {
            .ShortcutKeyDisplayString = "Ctrl+Alt+F5", .ShowShortcutKeys = True}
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
        ' Only this item and the reporting-period item get real ShortcutKeys. The Alt+F lines
        ' above set display text only and bind no key.
        ExitToolStripMenuItem.ShortcutKeys = Keys.X Or Keys.Alt
        ExitToolStripMenuItem.ShowShortcutKeys = True

        ' The watcher watches the exchange directory for writes and file-name changes. The two
        ' Upti events are routed to their own handlers.
        UptiWatcher.Path = ГлобДанные.КатОбмена
        UptiWatcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.FileName
        AddHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изм
        AddHandler Upti.ИзменилсяUPTI2, AddressOf Upti2_Изм
        ' Shows the timer interval, in milliseconds, as editable text.
        UptiTimerToolStripTextBox.Text = UptiTimer.Interval
        ПерестроитьМакросы()
        ПостроитьМенюИзбранного()
        ПостроитьПунктыСсылок()
        ПостроитьМенюНейросетей()
        ЗакрепитьВысотуМеню()
        ' A custom theme is applied only when the system look is not chosen. УстановитьТему also
        ' writes the theme back to the settings.
        If Not Оформление.Системная Then УстановитьТему(Оформление.Тема)
        ' Idle fires each time the message queue empties, so forms opened from anywhere are caught
        ' without every opener having to apply the theme itself.
        AddHandler Windows.Forms.Application.Idle, AddressOf ОформитьВновьОткрытые

        ' Запускаем запросы по списку стартовых запросов
        For Each ИмяОтчёта As String In ГлобДанные.СтартовыеЗапросы
            ЗапросыКСерверуФорма.ЗапросОтвет(ИмяОтчёта, "")
        Next
        ГлобДанные.СтартовыеЗапросы.Clear()

        ' Запускаем демо-таймер, если идёт демо-версия
        ДемоВерсия.ЗапуститьОтсчёт()

    End Sub

    ''' <summary>
    ''' Clears stored answers when the main window closes.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ПочиститьОтветы()
    End Sub

    ' Строим пункты меню с ожиданиями ответа Сервера
    Private Sub ПостроитьМенюВремяОжидания()

        ' Parallel arrays: the name at each index matches the timeout at the same index, e.g. "2
        ' мин" gives 120000 ms. "Неограниченно" maps to Integer.MaxValue.
        Dim ИменаПунктов() As String = {"30 с", "1 мин", "2 мин", "3 мин", "4 мин", "5 мин", "Неограниченно"}
        Dim ОжиданияМс() As Integer = {30000, 60000, 2 * 60000, 3 * 60000, 4 * 60000, 5 * 60000, Integer.MaxValue}
        ' Sizes the field array to match the names, so ОтметитьВремяОжидания can walk exactly
        ' these items.
        ReDim _пунктыВремяОжидания(ИменаПунктов.Length - 1)
        Dim ПунктОжиданияОтвета As New ToolStripMenuItem("Время ожидания ответа")
        For I As Integer = 0 To ИменаПунктов.Length - 1
            Dim Пункт As New ToolStripMenuItem(ИменаПунктов(I))
            Пункт.Tag = ОжиданияМс(I)
            AddHandler Пункт.Click, AddressOf ВремяОжидания_Click
            _пунктыВремяОжидания(I) = Пункт
            ПунктОжиданияОтвета.DropDownItems.Add(Пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(ПунктОжиданияОтвета)
        ОтметитьВремяОжидания()
    End Sub

    ' Отмечаем пункт ожидания ответа Сервера
    Private Sub ОтметитьВремяОжидания()
        ' Matching is exact, so a stored timeout that is none of the seven values (for example
        ' 45000) leaves no item checked.
        Dim ОжиданиеМс As Integer = ГлобДанные.ОжиданСервера
        For Each Пункт As ToolStripMenuItem In _пунктыВремяОжидания
            Пункт.Checked = CType(Пункт.Tag, Integer) = ОжиданиеМс
        Next
    End Sub

    ' Выбрали новое время ожидания ответа
    Private Sub ВремяОжидания_Click(sender As Object, e As EventArgs)
        ' Tag holds the boxed millisecond value set when the menu was built.
        Dim ОжиданиеМс As Integer = CInt(CType(sender, ToolStripMenuItem).Tag)
        ГлобДанные.ОжиданСервера = ОжиданиеМс
        My.Settings.ОжиданиеОтветаМс = ОжиданиеМс
        My.Settings.Save()
        ОтметитьВремяОжидания()
    End Sub

    ' Строим пункты меню автообновления
    Private Sub ПостроитьМенюАвтообновление()
        ' Tag is the item's index, so "Нет" stands for mode 0 and "Да" for mode 1.
        Dim ИменаПунктов() As String = {"Нет", "Да"}
        ReDim _пунктыАвтообновления(ИменаПунктов.Length - 1)
        Dim ПунктАвтообновления As New ToolStripMenuItem("Автообновление")
        For I As Integer = 0 To ИменаПунктов.Length - 1
            Dim Пункт As New ToolStripMenuItem(ИменаПунктов(I))
            Пункт.Tag = I
            AddHandler Пункт.Click, AddressOf Автообновление_Click
            _пунктыАвтообновления(I) = Пункт
            ПунктАвтообновления.DropDownItems.Add(Пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(ПунктАвтообновления)
        ОтметитьАвтообновление()
    End Sub

    ' Отмечаем пункт с установленным режимом автообновления
    Private Sub ОтметитьАвтообновление()
        For I As Integer = 0 To _пунктыАвтообновления.Length - 1
            ' Checks only the item whose index equals the current mode. A mode outside 0..1 leaves
            ' both items unchecked.
            _пунктыАвтообновления(I).Checked = I = ГлобДанные.РежимАвтообновления
        Next
    End Sub

    ' Выбрали режим автообновления
    Private Sub Автообновление_Click(sender As Object, e As EventArgs)
        ГлобДанные.РежимАвтообновления = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        My.Settings.РежимАвтообновления = ГлобДанные.РежимАвтообновления
        My.Settings.Save()
        ОтметитьАвтообновление()
    End Sub

    ' Строим меню-галочки
    Private Sub ПостроитьГалочкиОпций()
        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator)
        ' CheckOnClick is off, so the click handler sets Checked from the toggled setting and the
        ' menu always shows the saved value.
        _пунктЧислаСЗапятыми = New ToolStripMenuItem("Числа с запятыми")
        _пунктЧислаСЗапятыми.CheckOnClick = False
        AddHandler _пунктЧислаСЗапятыми.Click, AddressOf ЧислаСЗапятыми_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктЧислаСЗапятыми)


        _пунктЧислаСКопейками = New ToolStripMenuItem("Числа с копейками")
        _пунктЧислаСКопейками.CheckOnClick = False
        AddHandler _пунктЧислаСКопейками.Click, AddressOf ЧислаСКопейками_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктЧислаСКопейками)

        _пунктХранитьПервичные = New ToolStripMenuItem("Хранить первичные документы")
        _пунктХранитьПервичные.CheckOnClick = False
        AddHandler _пунктХранитьПервичные.Click, AddressOf ХранитьПервичные_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктХранитьПервичные)

        _пунктОперацииСвернуто = New ToolStripMenuItem("Операции свернуто")
        _пунктОперацииСвернуто.CheckOnClick = False
        AddHandler _пунктОперацииСвернуто.Click, AddressOf ОперацииСвернуто_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОперацииСвернуто)

        ' Initial check marks come from the saved settings.
        _пунктЧислаСЗапятыми.Checked = My.Settings.ЧислаСЗапятыми
        _пунктЧислаСКопейками.Checked = My.Settings.ЧислаСКопейками
        _пунктХранитьПервичные.Checked = My.Settings.ХранитьПервичные
        _пунктОперацииСвернуто.Checked = My.Settings.ОперацииСвернуто

        ' Меню тем
        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator)
        Dim МенюТем As New ToolStripMenuItem("Тема")
        ' A separator is placed before each dark palette that directly follows a light one or
        ' starts the list. For the order light, light, dark, dark, only one separator appears,
        ' before the first dark palette.
        Dim СветлаяЕщёНеОтмечена As Boolean = True
        For Each П As Оформление.Палитра In Оформление.ВсеПалитры()
            If П.Тёмная AndAlso СветлаяЕщёНеОтмечена Then
                МенюТем.DropDownItems.Add(New ToolStripSeparator)
            End If
            СветлаяЕщёНеОтмечена = Not П.Тёмная
            Dim Имя As String = П.Имя
            ' Tag holds the palette name. ОтметитьТему compares it ordinally with the current
            ' theme.
            Dim Пункт As New ToolStripMenuItem(П.Заголовок) With {.Tag = Имя}
            ' Имя is declared inside the loop, so each lambda captures its own palette name rather
            ' than the last one.
            AddHandler Пункт.Click, Sub() УстановитьТему(Имя)
            МенюТем.DropDownItems.Add(Пункт)
            _пунктыТем.Add(Пункт)
        Next
        ОпцииToolStripMenuItem.DropDownItems.Add(МенюТем)
        ОтметитьТему()

        _пунктОформление = New ToolStripMenuItem("Оформление…")
        AddHandler _пунктОформление.Click, AddressOf Оформление_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОформление)

        _пунктНастройкаПечати = New ToolStripMenuItem("Печать…")
        AddHandler _пунктНастройкаПечати.Click, AddressOf НастройкаПечати_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктНастройкаПечати)

        _пунктОпределенияКлавиш = New ToolStripMenuItem("Определения клавиш…")
        AddHandler _пунктОпределенияКлавиш.Click, AddressOf ОпределенияКлавиш_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктОпределенияКлавиш)

        _пунктАргументыФильтры = New ToolStripMenuItem("Аргументы и фильтры…")
        AddHandler _пунктАргументыФильтры.Click, AddressOf АргументыФильтры_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(_пунктАргументыФильтры)

        ' These two items are not kept in fields, because nothing updates them after creation.
        Dim ПунктГодБазы As New ToolStripMenuItem("Год базы…")
        AddHandler ПунктГодБазы.Click, AddressOf ГодБазы_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(ПунктГодБазы)

        Dim ПунктЗабытьПолей As New ToolStripMenuItem("Забыть историю полей…")
        AddHandler ПунктЗабытьПолей.Click, AddressOf ЗабытьИсториюПолей_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(ПунктЗабытьПолей)

        ОпцииToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator)
        Dim ПунктКалькулятор As New ToolStripMenuItem("Калькулятор")
        ПунктКалькулятор.ShortcutKeyDisplayString = "Ctrl+F3"
        ПунктКалькулятор.ShowShortcutKeys = True
        AddHandler ПунктКалькулятор.Click, AddressOf Калькулятор_Click
        ОпцииToolStripMenuItem.DropDownItems.Add(ПунктКалькулятор)
    End Sub

    ' Открываем калькулятор по меню
    Private Sub Калькулятор_Click(sender As Object, e As EventArgs)
        ОткрытьКалькулятор()
    End Sub

    ' Устанавливаем тему оформления и запоминаем её в настройках.
    Friend Sub УстановитьТему(имя As String)
        ' The settings store the found palette's own name and dark flag, not the raw argument.
        Dim П As Оформление.Палитра = Оформление.НайтиПалитру(имя)
        My.Settings.Тема = П.Имя
        My.Settings.ТёмнаяТема = П.Тёмная
        ' Редактор скриптов наследует ту же тёмную тему, что и остальные окна.
        My.Settings.ТёмнаяТемаРедактора = П.Тёмная
        My.Settings.Save()
        ОтметитьТему()
        ' Перерисовываем всё и дооформляем открытые окна.
        Оформление.ПрименитьКоВсем()
        ' ToArray takes a snapshot, so forms that open or close during theming do not break the
        ' enumeration.
        For Each Окно As Form In Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray
            ДооформитьРедактор(Окно)
        Next
    End Sub

    ' Отмечаем пункты меню по текущей теме
    Private Sub ОтметитьТему()
        ' An item is checked only when its stored name equals the current theme exactly, case
        ' included.
        For Each Пункт As ToolStripMenuItem In _пунктыТем
            Пункт.Checked = String.Equals(CStr(Пункт.Tag), Оформление.Тема, StringComparison.Ordinal)
        Next
    End Sub

    ' Оформляем окно по текущей теме.
    Private Sub ОформитьОкно(окно As Form)
        ' Skips null or already disposed forms, which can occur when a form closes between the
        ' snapshot and this call.
        If окно IsNot Nothing AndAlso Not окно.IsDisposed Then
            Оформление.ПрименитьКОкну(окно)
            ДооформитьРедактор(окно)
        End If
    End Sub

    ' Следим за вновь открытыми окнами: подписываемся на их события,
    ' разворачиваем в полноэкранном режиме и оформляем.
    Private Sub ОформитьВновьОткрытые(отправитель As Object, аргументы As EventArgs)
        ' HashSet.Add returns False for a form already in the set, so each form is subscribed and
        ' themed only once across all idle ticks.
        For Each Окно As Form In Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray
            If Окно.IsDisposed OrElse Not _оформленныеОкна.Add(Окно) Then Continue For ' Уже видели.
            ' Removing the form on close keeps the set from growing with closed forms.
            AddHandler Окно.FormClosed, Sub(s, a) _оформленныеОкна.Remove(Окно)
            AddHandler Окно.SizeChanged, AddressOf ДочернееИзменилоРазмер
            ПодтвердитьПолноэкранныйРежим(Окно)
            ' With the system look chosen, new forms get no theme; they are still tracked and
            ' maximized.
            If Not Оформление.Системная Then ОформитьОкно(Окно)
        Next
        ДовернутьРазворот()
    End Sub

    ' Повторяем разворот окон, ещё не попавших в полноэкранный режим.
    Private Sub ДовернутьРазворот()
        ' Cheap early exit, because this runs on every idle tick.
        If _ждутРазворота.Count = 0 Then Return
        ' Keys are copied first, since entries are removed or changed inside the loop.
        For Each Окно As Form In _ждутРазворота.Keys.ToArray
            ' An entry is dropped when its form is gone, no longer a child of this window, already
            ' maximized, or out of attempts.
            If Окно.IsDisposed OrElse Окно.MdiParent IsNot Me _
            OrElse Окно.WindowState = FormWindowState.Maximized OrElse _ждутРазворота(Окно) <= 0 Then
                _ждутРазворота.Remove(Окно) ' Закрыли, перешли в полноэкранный, или попробовали максимум раз.
            Else
                ' Each idle tick spends one attempt. A form entered with ПопытокРазворота = N gets
                ' up to N more maximize calls before it is dropped.
                _ждутРазворота(Окно) -= 1
                Окно.WindowState = FormWindowState.Maximized
            End If
        Next
    End Sub

    ' В полноэкранном режиме разворачиваем дочернее окно на всю область документов;
    ' если сразу не вышло, окно попадает в список ждущих разворота.
    Private Sub ПодтвердитьПолноэкранныйРежим(окно As Form)
        ' Only MDI children of this window are maximized, only in full-screen mode, and selection
        ' dialogs are excluded.
        If Not РежимВоВесьЭкран OrElse окно.MdiParent IsNot Me OrElse ЭтоДиалогВыбора(окно) Then
            Return
        End If
        If окно.WindowState <> FormWindowState.Maximized Then
            ' Распахиваем.
            окно.WindowState = FormWindowState.Maximized
            ' Queues the form for retries, because setting Maximized may not take effect right
            ' away; ДовернутьРазворот keeps trying on later idle ticks.
            _ждутРазворота(окно) = ПопытокРазворота
        End If
    End Sub

    ' Запоминаем размер дочернего окна в обычном (не свёрнутом и не развёрнутом) состоянии.
    Private Sub ДочернееИзменилоРазмер(отправитель As Object, аргументы As EventArgs)
        Dim Д As Form = TryCast(отправитель, Form)
        ' Only a positively sized child of this window in Normal state counts, so minimize and
        ' maximize never overwrite the stored normal size.
        If Д Is Nothing OrElse Д.IsDisposed OrElse Д.MdiParent IsNot Me _
        OrElse ЭтоДиалогВыбора(Д) OrElse Д.WindowState <> FormWindowState.Normal _
        OrElse Д.Width <= 0 OrElse Д.Height <= 0 Then Return
        ' One shared field: the last child resized in Normal state sets the value.
        _размерДочернего = Д.Size
    End Sub

    ' Применяем тему к окнам, которые оформляют себя сами.
    Private Shared Sub ДооформитьРедактор(окно As Form)
        ' Each type check is independent. A form that is none of the three types is left as it is.
        Dim ДВ As ДеревоВидов = TryCast(окно, ДеревоВидов)
        If ДВ IsNot Nothing Then ДВ.ПрименитьТему()
        Dim РС As РедакторСкриптов = TryCast(окно, РедакторСкриптов)
        ' The script editor gets the dark flag from the settings, which УстановитьТему has already
        ' updated.
        If РС IsNot Nothing Then РС.ПрименитьТему(My.Settings.ТёмнаяТема, False)
        Dim П As ПомощьОкно = TryCast(окно, ПомощьОкно)
        If П IsNot Nothing Then П.ПрименитьТему()
    End Sub

    ' ----- Область MDI-клиента -----

    ' Переводим точку из экранных координат в координаты клиента MDI-окна.
    Friend Function ТочкаВОбластиMDI(экранная As Point) As Point
        ' Without an MDI client, the screen point is returned unchanged.
        If _mdiClient Is Nothing Then
            Return экранная
        Else
            Return _mdiClient.PointToClient(экранная)
        End If
    End Function

    ' Размер клиентской области MDI
    Friend ReadOnly Property РазмерОбластиMDI() As Size
        Get
            ' Falls back to the form's own client area when no MDI client was found at load.
            If _mdiClient IsNot Nothing Then
                Return _mdiClient.ClientSize
            Else
                Return ClientSize
            End If
        End Get
    End Property

    Private Sub ГодБазы_Click(sender As Object, e As EventArgs)
        ' Просим пользователя ввести год. Сервер отдаёт только свой системный год,
        ' а база может относиться к прошлому году; поэтому пользователь указывает
        ' год базы сам, и программа запоминает его.
        Dim Ввод As String = InputBox("Год, к которому относятся данные на Сервере." & vbCrLf &
                                      "Сервер сообщает только свой системный год, поэтому " &
                                      "для базы прошлых лет год указывается здесь.", "Год базы",
                                      CStr(ГлобДанные.ГодБазы))
        ' Cancel and blank input both leave the year unchanged.
        If Ввод Is Nothing OrElse Ввод.Trim.Length = 0 Then Return ' Отмена
        Dim Год As Integer
        ' Non-numbers and years outside 1900–2999 are rejected; for example, "abc" and "1899" both
        ' show the warning.
        If Not Integer.TryParse(Ввод.Trim, Год) OrElse Год < 1900 OrElse Год > 2999 Then
            MessageBox.Show("Год должен быть числом от 1900 до 2999.", "Год базы", MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If
        ПрименитьГодБазы(Год)
        ЗапомнитьГодБазы(ГлобДанные.КатОбмена, Год)
    End Sub

    ' Применяем указанный год базы к отчётному периоду и заголовку.
    Public Sub ПрименитьГодБазы(год As Integer)
        ' When the year is unchanged, the period dates and the caption are not rewritten.
        If год = ГлобДанные.ГодБазы Then Return
        ГлобДанные.ГодБазы = год
        ГлобДанные.НачальнаяДата = ПеренестиВГод(ГлобДанные.НачальнаяДата, год)
        ГлобДанные.КонечнаяДата = ПеренестиВГод(ГлобДанные.КонечнаяДата, год)
        НачПериодаПанельИнстрТекстПоле.Text = " с " & ГлобДанные.НачальнаяДата
        КонПериодаПанельИнстрТекстПоле.Text = " по " & ГлобДанные.КонечнаяДата
        ОбновитьЗаголовок()
    End Sub

    ' Переносим дату в указанный год; месяц остаётся, а день, не существующий в этом
    ' месяце нового года, заменяется последним днём месяца. Время отбрасывается.
    ' Даты ранее 1900 года становятся 1 января указанного года.
    Private Function ПеренестиВГод(дата As Date, год As Integer) As Date
        ' A date already in the target year keeps its day and loses only its time part.
        If дата.Year = год Then Return дата.Date
        If дата.Year < 1900 Then Return New Date(год, 1, 1)
        ' Clamps the day to the target month's length. For example, 29 Feb 2024 moved to 2023
        ' gives DaysInMonth(2023, 2) = 28, so the result is 28 Feb 2023.
        Dim Число As Integer = Math.Min(дата.Day, Date.DaysInMonth(год, дата.Month))
        Return New Date(год, дата.Month, Число)
    End Function

    ' Заголовок главного окна: метка данных, логин и год базы.
    Public Sub ОбновитьЗаголовок()
        ' The caption is rebuilt from global data, so it must be called again after the data
        ' label, login or year changes.
        Text = "Финансы без проблем; " & ГлобДанные.МеткаДанных & "; " & ГлобДанные.Логин &
               "; " & ГлобДанные.ГодБазы & " г."
    End Sub

    Private Sub ЗабытьИсториюПолей_Click(sender As Object, e As EventArgs)
        ' History is cleared only on an explicit Yes.
        If MessageBox.Show("Забыть всё, что вводилось в поля вопросов и в строку запроса?",
                           "История полей", MessageBoxButtons.YesNo, MessageBoxIcon.Question) =
           Windows.Forms.DialogResult.Yes Then
            ПоляВвода.ОчиститьИсторию()
        End If
    End Sub

    ' Показываем калькулятор, указывая главное окно владельцем.
    Public Sub ОткрытьКалькулятор()
        ' Запоминаем активное поле активного дочернего окна перед открытием
        ' калькулятора: калькулятор переносит значение в это поле.
        Dim Поле As Control = Nothing
        ' Descends through nested container controls to the innermost focused control. With no
        ' active child window, the target stays Nothing.
        If ActiveMdiChild IsNot Nothing Then
            Поле = ActiveMdiChild.ActiveControl
            Do While TypeOf Поле Is ContainerControl AndAlso
                    CType(Поле, ContainerControl).ActiveControl IsNot Nothing
                Поле = CType(Поле, ContainerControl).ActiveControl
            Loop
        End If
        ' One calculator is reused, and a new one is made only after the old one has been
        ' disposed.
        If _калькулятор Is Nothing OrElse _калькулятор.IsDisposed Then
            _калькулятор = New Калькулятор
        End If
        ' The target field is updated on every call, including when the calculator is already
        ' open.
        _калькулятор.ЦельПереноса = Поле
        ' An open calculator is only activated. Otherwise Show(Me) makes the main window its
        ' owner, so it stays above it.
        If _калькулятор.Visible Then
            _калькулятор.Activate()
        Else
            _калькулятор.Show(Me)
        End If
    End Sub

    Private Sub ЧислаСЗапятыми_Click(sender As Object, e As EventArgs)
        ' Toggles the setting, mirrors it in the check mark, saves, and redraws children so
        ' numbers use the new format.
        My.Settings.ЧислаСЗапятыми = Not My.Settings.ЧислаСЗапятыми
        _пунктЧислаСЗапятыми.Checked = My.Settings.ЧислаСЗапятыми
        My.Settings.Save()
        ОбновитьВсеДочерние()
    End Sub

    Private Sub ЧислаСКопейками_Click(sender As Object, e As EventArgs)
        My.Settings.ЧислаСКопейками = Not My.Settings.ЧислаСКопейками
        _пунктЧислаСКопейками.Checked = My.Settings.ЧислаСКопейками
        My.Settings.Save()
        ОбновитьВсеДочерние()
    End Sub

    ''' <summary>
    ''' Unlike the number formats, this toggle does not refresh open windows.
    ''' </summary>
    Private Sub ХранитьПервичные_Click(sender As Object, e As EventArgs)
        My.Settings.ХранитьПервичные = Not My.Settings.ХранитьПервичные
        _пунктХранитьПервичные.Checked = My.Settings.ХранитьПервичные
        My.Settings.Save()
    End Sub

    Private Sub ОперацииСвернуто_Click(sender As Object, e As EventArgs)
        УстановитьОперацииСвернуто(Not My.Settings.ОперацииСвернуто)
    End Sub

    ' Устанавливаем режим свёрнутого просмотра операций; показываем состояние
    ' в меню-галочке и обновляем открытые журналы операций.
    Friend Sub УстановитьОперацииСвернуто(значение As Boolean)
        ' An unchanged value returns early, which skips the save and the journal refresh.
        If My.Settings.ОперацииСвернуто = значение Then Return
        My.Settings.ОперацииСвернуто = значение
        _пунктОперацииСвернуто.Checked = значение
        My.Settings.Save()
        ' Only open ЖурОпераций children are refreshed; other child windows are not touched.
        For Each Окно As Form In MdiChildren
            If TypeOf Окно Is ЖурОпераций Then CType(Окно, ЖурОпераций).Обновить()
        Next
    End Sub


    ''' <summary>
    ''' Opens the appearance dialog from the Options menu.
    ''' </summary>
    Private Sub Оформление_Click(sender As Object, e As EventArgs)
        ПоказатьДиалогОформления()
    End Sub

    ''' <summary>
    ''' Passes True to the print settings dialog.
    ''' </summary>
    Private Sub НастройкаПечати_Click(sender As Object, e As EventArgs)
        ПоказатьДиалогПечати(True)
    End Sub


End Class
