Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.ГлавноеМеню = New System.Windows.Forms.MenuStrip()
        Me.ПодключКСерверуГлМеню = New System.Windows.Forms.ToolStripMenuItem()
        Me.ДокументыToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ОперацииToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ВидыОперацийToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ОборотныйБалансToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ФормыНаСервереГлМеню = New System.Windows.Forms.ToolStripMenuItem()
        Me.ФормыНаКлиентеToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.СписокЗапросовГлМеню = New System.Windows.Forms.ToolStripMenuItem()
        Me.ЭкспортExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ОтчетныйПериодToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ЗаписьВФайлToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПечатьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедакторСкриптовToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедакторToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедНовыйToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедОткрытьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедПереносToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедСохранитьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедСохранитьКакToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедРазд1ToolStripMenuItem = New System.Windows.Forms.ToolStripSeparator()
        Me.РедКомпилироватьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедВыполнитьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедШаблоныToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедНайтиToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедРазд2ToolStripMenuItem = New System.Windows.Forms.ToolStripSeparator()
        Me.РедСинтаксисToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.РедЛинииToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ОпцииToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.МнуВоВесьЭкранToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCascadeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuTileVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuTileHToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПомощьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПомощьСодержаниеToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПомощьКлавишиToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПомощьОПрограммеToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ПомощьРегистрацияToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UptiTimerToolStripTextBox = New System.Windows.Forms.ToolStripTextBox()
        Me.ПанельИнструментов = New System.Windows.Forms.ToolStrip()
        Me.Опер_ToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.КонПериодаПанельИнстрТекстПоле = New System.Windows.Forms.ToolStripLabel()
        Me.НачПериодаПанельИнстрТекстПоле = New System.Windows.Forms.ToolStripLabel()
        Me.ФормыНаСервToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.__sys001ToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.PeriodToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ЗапросыСерверуКнопкаМенюИнстр = New System.Windows.Forms.ToolStripButton()
        Me.UptiWatcher = New System.IO.FileSystemWatcher()
        Me.UptiTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ГлавноеМеню.SuspendLayout()
        Me.ПанельИнструментов.SuspendLayout()
        CType(Me.UptiWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ГлавноеМеню
        '
        Me.ГлавноеМеню.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ГлавноеМеню.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ПодключКСерверуГлМеню, Me.ДокументыToolStripMenuItem, Me.ОпцииToolStripMenuItem, Me.РедакторToolStripMenuItem, Me.windowMenu, Me.ПомощьToolStripMenuItem, Me.ExitToolStripMenuItem, Me.UptiTimerToolStripTextBox})
        Me.ГлавноеМеню.Location = New System.Drawing.Point(0, 0)
        Me.ГлавноеМеню.Name = "ГлавноеМеню"
        Me.ГлавноеМеню.Padding = New System.Windows.Forms.Padding(5, 3, 0, 3)
        Me.ГлавноеМеню.Size = New System.Drawing.Size(819, 29)
        Me.ГлавноеМеню.TabIndex = 2
        Me.ГлавноеМеню.Text = "MenuStrip"
        '
        'ПодключКСерверуГлМеню
        '
        Me.ПодключКСерверуГлМеню.Name = "ПодключКСерверуГлМеню"
        Me.ПодключКСерверуГлМеню.Size = New System.Drawing.Size(45, 23)
        Me.ПодключКСерверуГлМеню.Text = "Вход"
        '
        'ДокументыToolStripMenuItem
        '
        Me.ДокументыToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ОперацииToolStripMenuItem, Me.ОборотныйБалансToolStripMenuItem, Me.ФормыНаСервереГлМеню, Me.ПечатьToolStripMenuItem, Me.ВидыОперацийToolStripMenuItem, Me.ФормыНаКлиентеToolStripMenuItem, Me.ЗаписьВФайлToolStripMenuItem, Me.СписокЗапросовГлМеню, Me.ЭкспортExcelToolStripMenuItem, Me.ОтчетныйПериодToolStripMenuItem})
        Me.ДокументыToolStripMenuItem.Name = "ДокументыToolStripMenuItem"
        Me.ДокументыToolStripMenuItem.Size = New System.Drawing.Size(82, 23)
        Me.ДокументыToolStripMenuItem.Text = "Документы"
        '
        'ОперацииToolStripMenuItem
        '
        Me.ОперацииToolStripMenuItem.Name = "ОперацииToolStripMenuItem"
        Me.ОперацииToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ОперацииToolStripMenuItem.Text = "Операции"
        '
        'ВидыОперацийToolStripMenuItem
        '
        Me.ВидыОперацийToolStripMenuItem.Name = "ВидыОперацийToolStripMenuItem"
        Me.ВидыОперацийToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ВидыОперацийToolStripMenuItem.Text = "Виды операций"
        '
        'ОборотныйБалансToolStripMenuItem
        '
        Me.ОборотныйБалансToolStripMenuItem.Name = "ОборотныйБалансToolStripMenuItem"
        Me.ОборотныйБалансToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ОборотныйБалансToolStripMenuItem.Text = "Оборотный баланс"
        '
        'ФормыНаСервереГлМеню
        '
        Me.ФормыНаСервереГлМеню.Name = "ФормыНаСервереГлМеню"
        Me.ФормыНаСервереГлМеню.Size = New System.Drawing.Size(180, 22)
        Me.ФормыНаСервереГлМеню.Text = "Формы на Сервере"
        '
        'ФормыНаКлиентеToolStripMenuItem
        '
        Me.ФормыНаКлиентеToolStripMenuItem.Name = "ФормыНаКлиентеToolStripMenuItem"
        Me.ФормыНаКлиентеToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ФормыНаКлиентеToolStripMenuItem.Text = "Формы на Клиенте"
        '
        'СписокЗапросовГлМеню
        '
        Me.СписокЗапросовГлМеню.Name = "СписокЗапросовГлМеню"
        Me.СписокЗапросовГлМеню.Size = New System.Drawing.Size(180, 22)
        Me.СписокЗапросовГлМеню.Text = "Список Запросов"
        '
        'ЭкспортExcelToolStripMenuItem
        '
        Me.ЭкспортExcelToolStripMenuItem.Name = "ЭкспортExcelToolStripMenuItem"
        Me.ЭкспортExcelToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ЭкспортExcelToolStripMenuItem.Text = "Экспорт в Excel"
        Me.ЭкспортExcelToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl+E"
        '
        'ОтчетныйПериодToolStripMenuItem
        '
        Me.ОтчетныйПериодToolStripMenuItem.Name = "ОтчетныйПериодToolStripMenuItem"
        Me.ОтчетныйПериодToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ОтчетныйПериодToolStripMenuItem.Text = "Отчетный Период"
        '
        'ЗаписьВФайлToolStripMenuItem
        '
        Me.ЗаписьВФайлToolStripMenuItem.Name = "ЗаписьВФайлToolStripMenuItem"
        Me.ЗаписьВФайлToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ЗаписьВФайлToolStripMenuItem.Text = "Запись в файл"
        '
        'ПечатьToolStripMenuItem
        '
        Me.ПечатьToolStripMenuItem.Name = "ПечатьToolStripMenuItem"
        Me.ПечатьToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ПечатьToolStripMenuItem.Text = "Печать"
        '
        'РедакторСкриптовToolStripMenuItem
        '
        Me.РедакторСкриптовToolStripMenuItem.Name = "РедакторСкриптовToolStripMenuItem"
        Me.РедакторСкриптовToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.РедакторСкриптовToolStripMenuItem.Text = "Редактор скриптов..."
        Me.РедакторСкриптовToolStripMenuItem.Visible = False
        '
        'РедакторToolStripMenuItem
        '
        Me.РедакторToolStripMenuItem.Name = "РедакторToolStripMenuItem"
        Me.РедакторToolStripMenuItem.Size = New System.Drawing.Size(67, 23)
        Me.РедакторToolStripMenuItem.Text = "Редактор"
        Me.РедакторToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.РедНовыйToolStripMenuItem, Me.РедОткрытьToolStripMenuItem, Me.РедПереносToolStripMenuItem, Me.РедСохранитьToolStripMenuItem, Me.РедСохранитьКакToolStripMenuItem, Me.РедРазд1ToolStripMenuItem, Me.РедКомпилироватьToolStripMenuItem, Me.РедВыполнитьToolStripMenuItem, Me.РедШаблоныToolStripMenuItem, Me.РедНайтиToolStripMenuItem, Me.РедРазд2ToolStripMenuItem, Me.РедСинтаксисToolStripMenuItem, Me.РедЛинииToolStripMenuItem})
        '
        'РедНовыйToolStripMenuItem
        '
        Me.РедНовыйToolStripMenuItem.Name = "РедНовыйToolStripMenuItem"
        Me.РедНовыйToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедНовыйToolStripMenuItem.Text = "Новый"
        '
        'РедОткрытьToolStripMenuItem
        '
        Me.РедОткрытьToolStripMenuItem.Name = "РедОткрытьToolStripMenuItem"
        Me.РедОткрытьToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедОткрытьToolStripMenuItem.Text = "Открыть файл..."
        Me.РедОткрытьToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl+F7"
        '
        'РедПереносToolStripMenuItem
        '
        Me.РедПереносToolStripMenuItem.Name = "РедПереносToolStripMenuItem"
        Me.РедПереносToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедПереносToolStripMenuItem.Text = "Перенос в редактор"
        Me.РедПереносToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl+F4"
        '
        'РедСохранитьToolStripMenuItem
        '
        Me.РедСохранитьToolStripMenuItem.Name = "РедСохранитьToolStripMenuItem"
        Me.РедСохранитьToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедСохранитьToolStripMenuItem.Text = "Сохранить"
        Me.РедСохранитьToolStripMenuItem.ShortcutKeyDisplayString = "F2"
        '
        'РедСохранитьКакToolStripMenuItem
        '
        Me.РедСохранитьКакToolStripMenuItem.Name = "РедСохранитьКакToolStripMenuItem"
        Me.РедСохранитьКакToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедСохранитьКакToolStripMenuItem.Text = "Сохранить как..."
        '
        'РедРазд1ToolStripMenuItem
        '
        Me.РедРазд1ToolStripMenuItem.Name = "РедРазд1ToolStripMenuItem"
        Me.РедРазд1ToolStripMenuItem.Size = New System.Drawing.Size(197, 6)
        '
        'РедКомпилироватьToolStripMenuItem
        '
        Me.РедКомпилироватьToolStripMenuItem.Name = "РедКомпилироватьToolStripMenuItem"
        Me.РедКомпилироватьToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедКомпилироватьToolStripMenuItem.Text = "Компилировать"
        Me.РедКомпилироватьToolStripMenuItem.ShortcutKeyDisplayString = "F6"
        '
        'РедВыполнитьToolStripMenuItem
        '
        Me.РедВыполнитьToolStripMenuItem.Name = "РедВыполнитьToolStripMenuItem"
        Me.РедВыполнитьToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедВыполнитьToolStripMenuItem.Text = "Выполнить"
        Me.РедВыполнитьToolStripMenuItem.ShortcutKeyDisplayString = "F8"
        '
        'РедШаблоныToolStripMenuItem
        '
        Me.РедШаблоныToolStripMenuItem.Name = "РедШаблоныToolStripMenuItem"
        Me.РедШаблоныToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедШаблоныToolStripMenuItem.Text = "Шаблоны"
        '
        'РедНайтиToolStripMenuItem
        '
        Me.РедНайтиToolStripMenuItem.Name = "РедНайтиToolStripMenuItem"
        Me.РедНайтиToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедНайтиToolStripMenuItem.Text = "Найти..."
        Me.РедНайтиToolStripMenuItem.ShortcutKeyDisplayString = "F7"
        '
        'РедРазд2ToolStripMenuItem
        '
        Me.РедРазд2ToolStripMenuItem.Name = "РедРазд2ToolStripMenuItem"
        Me.РедРазд2ToolStripMenuItem.Size = New System.Drawing.Size(197, 6)
        '
        'РедСинтаксисToolStripMenuItem
        '
        Me.РедСинтаксисToolStripMenuItem.Name = "РедСинтаксисToolStripMenuItem"
        Me.РедСинтаксисToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедСинтаксисToolStripMenuItem.Text = "Синтаксис"
        Me.РедСинтаксисToolStripMenuItem.CheckOnClick = True
        '
        'РедЛинииToolStripMenuItem
        '
        Me.РедЛинииToolStripMenuItem.Name = "РедЛинииToolStripMenuItem"
        Me.РедЛинииToolStripMenuItem.Size = New System.Drawing.Size(200, 22)
        Me.РедЛинииToolStripMenuItem.Text = "Линии"
        Me.РедЛинииToolStripMenuItem.ShortcutKeyDisplayString = "F9"
        Me.РедЛинииToolStripMenuItem.CheckOnClick = True
        '
        'ОпцииToolStripMenuItem
        '
        Me.ОпцииToolStripMenuItem.Name = "ОпцииToolStripMenuItem"
        Me.ОпцииToolStripMenuItem.Size = New System.Drawing.Size(56, 23)
        Me.ОпцииToolStripMenuItem.Text = "Опции"
        '
        'windowMenu
        '
        Me.windowMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.МнуВоВесьЭкранToolStripMenuItem, Me.MnuCascadeToolStripMenuItem, Me.MnuTileVToolStripMenuItem, Me.MnuTileHToolStripMenuItem})
        Me.windowMenu.Name = "windowMenu"
        Me.windowMenu.Size = New System.Drawing.Size(48, 23)
        Me.windowMenu.Text = "Окно"
        '
        'МнуВоВесьЭкранToolStripMenuItem
        '
        Me.МнуВоВесьЭкранToolStripMenuItem.Name = "МнуВоВесьЭкранToolStripMenuItem"
        Me.МнуВоВесьЭкранToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.МнуВоВесьЭкранToolStripMenuItem.Text = "Во весь экран"
        Me.МнуВоВесьЭкранToolStripMenuItem.Checked = True
        '
        'MnuCascadeToolStripMenuItem
        '
        Me.MnuCascadeToolStripMenuItem.Name = "MnuCascadeToolStripMenuItem"
        Me.MnuCascadeToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.MnuCascadeToolStripMenuItem.Text = "Каскад"
        '
        'MnuTileVToolStripMenuItem
        '
        Me.MnuTileVToolStripMenuItem.Name = "MnuTileVToolStripMenuItem"
        Me.MnuTileVToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.MnuTileVToolStripMenuItem.Text = "Плитка Вертикальная"
        '
        'MnuTileHToolStripMenuItem
        '
        Me.MnuTileHToolStripMenuItem.Name = "MnuTileHToolStripMenuItem"
        Me.MnuTileHToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.MnuTileHToolStripMenuItem.Text = "Плитка Горизонтальная"
        '
        'ПомощьToolStripMenuItem
        '
        Me.ПомощьToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ПомощьСодержаниеToolStripMenuItem, Me.ПомощьКлавишиToolStripMenuItem, Me.ПомощьОПрограммеToolStripMenuItem, Me.ПомощьРегистрацияToolStripMenuItem})
        Me.ПомощьToolStripMenuItem.Name = "ПомощьToolStripMenuItem"
        Me.ПомощьToolStripMenuItem.Size = New System.Drawing.Size(63, 23)
        Me.ПомощьToolStripMenuItem.Text = "Помощь"
        '
        'ПомощьСодержаниеToolStripMenuItem
        '
        Me.ПомощьСодержаниеToolStripMenuItem.Name = "ПомощьСодержаниеToolStripMenuItem"
        Me.ПомощьСодержаниеToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ПомощьСодержаниеToolStripMenuItem.Text = "Содержание"
        Me.ПомощьСодержаниеToolStripMenuItem.ShortcutKeyDisplayString = "F1"
        Me.ПомощьСодержаниеToolStripMenuItem.ShowShortcutKeys = True
        '
        'ПомощьКлавишиToolStripMenuItem
        '
        Me.ПомощьКлавишиToolStripMenuItem.Name = "ПомощьКлавишиToolStripMenuItem"
        Me.ПомощьКлавишиToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ПомощьКлавишиToolStripMenuItem.Text = "Горячие клавиши"
        '
        'ПомощьОПрограммеToolStripMenuItem
        '
        Me.ПомощьОПрограммеToolStripMenuItem.Name = "ПомощьОПрограммеToolStripMenuItem"
        Me.ПомощьОПрограммеToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ПомощьОПрограммеToolStripMenuItem.Text = "О программе"
        '
        'ПомощьРегистрацияToolStripMenuItem
        '
        Me.ПомощьРегистрацияToolStripMenuItem.Name = "ПомощьРегистрацияToolStripMenuItem"
        Me.ПомощьРегистрацияToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ПомощьРегистрацияToolStripMenuItem.Text = "Регистрация программы…"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(54, 23)
        Me.ExitToolStripMenuItem.Text = "Выход"
        '
        'UptiTimerToolStripTextBox
        '
        Me.UptiTimerToolStripTextBox.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.UptiTimerToolStripTextBox.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.UptiTimerToolStripTextBox.Name = "UptiTimerToolStripTextBox"
        Me.UptiTimerToolStripTextBox.Size = New System.Drawing.Size(30, 23)
        '
        'ПанельИнструментов
        '
        Me.ПанельИнструментов.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ПанельИнструментов.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ПанельИнструментов.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.КонПериодаПанельИнстрТекстПоле, Me.НачПериодаПанельИнстрТекстПоле, Me.PeriodToolStripButton})
        Me.ПанельИнструментов.Location = New System.Drawing.Point(0, 29)
        Me.ПанельИнструментов.Name = "ПанельИнструментов"
        Me.ПанельИнструментов.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.ПанельИнструментов.Size = New System.Drawing.Size(819, ТаймаутПробы)
        Me.ПанельИнструментов.TabIndex = 16
        Me.ПанельИнструментов.Text = "ToolStrip1"
        '
        'Опер_ToolStripButton
        '
        Me.Опер_ToolStripButton.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Опер_ToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Опер_ToolStripButton.Image = CType(resources.GetObject("Опер_ToolStripButton.Image"), System.Drawing.Image)
        Me.Опер_ToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Опер_ToolStripButton.Margin = New System.Windows.Forms.Padding(1)
        Me.Опер_ToolStripButton.Name = "Опер_ToolStripButton"
        Me.Опер_ToolStripButton.Size = New System.Drawing.Size(92, 23)
        Me.Опер_ToolStripButton.Text = "ОперацииВсех"
        '
        'КонПериодаПанельИнстрТекстПоле
        '
        Me.КонПериодаПанельИнстрТекстПоле.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.КонПериодаПанельИнстрТекстПоле.Name = "КонПериодаПанельИнстрТекстПоле"
        Me.КонПериодаПанельИнстрТекстПоле.Size = New System.Drawing.Size(57, 22)
        Me.КонПериодаПанельИнстрТекстПоле.Text = "__________"
        '
        'НачПериодаПанельИнстрТекстПоле
        '
        Me.НачПериодаПанельИнстрТекстПоле.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.НачПериодаПанельИнстрТекстПоле.Name = "НачПериодаПанельИнстрТекстПоле"
        Me.НачПериодаПанельИнстрТекстПоле.Size = New System.Drawing.Size(57, 22)
        Me.НачПериодаПанельИнстрТекстПоле.Text = "__________"
        Me.НачПериодаПанельИнстрТекстПоле.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ФормыНаСервToolStripButton
        '
        Me.ФормыНаСервToolStripButton.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ФормыНаСервToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ФормыНаСервToolStripButton.Image = CType(resources.GetObject("ФормыНаСервToolStripButton.Image"), System.Drawing.Image)
        Me.ФормыНаСервToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ФормыНаСервToolStripButton.Name = "ФормыНаСервToolStripButton"
        Me.ФормыНаСервToolStripButton.Size = New System.Drawing.Size(52, 22)
        Me.ФормыНаСервToolStripButton.Text = "Формы"
        Me.ФормыНаСервToolStripButton.ToolTipText = "Формы"
        '
        '__sys001ToolStripButton
        '
        Me.__sys001ToolStripButton.BackColor = System.Drawing.SystemColors.ControlLight
        Me.__sys001ToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.__sys001ToolStripButton.Image = CType(resources.GetObject("__sys001ToolStripButton.Image"), System.Drawing.Image)
        Me.__sys001ToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.__sys001ToolStripButton.Margin = New System.Windows.Forms.Padding(1)
        Me.__sys001ToolStripButton.Name = "__sys001ToolStripButton"
        Me.__sys001ToolStripButton.Size = New System.Drawing.Size(52, 23)
        Me.__sys001ToolStripButton.Text = "Об/Бал"
        '
        'PeriodToolStripButton
        '
        Me.PeriodToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PeriodToolStripButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.PeriodToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.PeriodToolStripButton.Image = CType(resources.GetObject("PeriodToolStripButton.Image"), System.Drawing.Image)
        Me.PeriodToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PeriodToolStripButton.Margin = New System.Windows.Forms.Padding(1)
        Me.PeriodToolStripButton.Name = "PeriodToolStripButton"
        Me.PeriodToolStripButton.Size = New System.Drawing.Size(53, 23)
        Me.PeriodToolStripButton.Text = "Период"
        '
        'ЗапросыСерверуКнопкаМенюИнстр
        '
        Me.ЗапросыСерверуКнопкаМенюИнстр.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ЗапросыСерверуКнопкаМенюИнстр.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ЗапросыСерверуКнопкаМенюИнстр.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ЗапросыСерверуКнопкаМенюИнстр.Image = CType(resources.GetObject("ЗапросыСерверуКнопкаМенюИнстр.Image"), System.Drawing.Image)
        Me.ЗапросыСерверуКнопкаМенюИнстр.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ЗапросыСерверуКнопкаМенюИнстр.Margin = New System.Windows.Forms.Padding(1)
        Me.ЗапросыСерверуКнопкаМенюИнстр.Name = "ЗапросыСерверуКнопкаМенюИнстр"
        Me.ЗапросыСерверуКнопкаМенюИнстр.Size = New System.Drawing.Size(54, 23)
        Me.ЗапросыСерверуКнопкаМенюИнстр.Text = "Запросы"
        '
        'UptiWatcher
        '
        Me.UptiWatcher.EnableRaisingEvents = True
        Me.UptiWatcher.Filter = "UPTI"
        Me.UptiWatcher.SynchronizingObject = Me
        '
        'UptiTimer
        '
        Me.UptiTimer.Interval = 1000
        '
        'Main
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(819, 523)
        Me.Controls.Add(Me.ПанельИнструментов)
        Me.Controls.Add(Me.ГлавноеМеню)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.ГлавноеМеню
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Main"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Клиент для 'Финансы без проблем' TM"
        Me.ГлавноеМеню.ResumeLayout(False)
        Me.ГлавноеМеню.PerformLayout()
        Me.ПанельИнструментов.ResumeLayout(False)
        Me.ПанельИнструментов.PerformLayout()
        CType(Me.UptiWatcher, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ГлавноеМеню As System.Windows.Forms.MenuStrip
    Friend WithEvents ДокументыToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ОперацииToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ВидыОперацийToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ОборотныйБалансToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
