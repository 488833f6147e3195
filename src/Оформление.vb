''' <summary>
''' Единое оформление приложения: палитры цветов тем
''' и покраска окон и элементов управления.
'''
''' Вся окраска выполняется программно и пересчитывается целиком
''' при смене темы — окна, открываемые позже, тоже получают эти цвета.
''' </summary>
Public Module Оформление

    ''' <summary>
    ''' Наборы цветов тем. В каждой теме палитра задаётся один раз,
    ''' а окна и элементы только запрашивают цвета по ролям.
    ''' </summary>
    Public Structure Палитра
        ''' <summary>
        ''' Matched ordinally, so case-sensitively, against the theme name from the settings by
        ''' НайтиПалитру; an unmatched name falls back to the palette whose Системная flag is set.
        ''' </summary>
        Public Имя As String          ' ключ настройки темы
        Public Заголовок As String    ' подпись в окне настроек
        ''' <summary>
        ''' Left at the structure default of False in the light palettes; only the dark palettes set
        ''' it to True.
        ''' </summary>
        Public Тёмная As Boolean      ' тёмная палитра
        ''' <summary>
        ''' Only one palette sets this flag. НайтиПалитру uses it to pick the fallback; buttons,
        ''' table headers and the menu renderer use it to keep the Windows visual styles.
        ''' </summary>
        Public Системная As Boolean   ' палитра из системных цветов Windows

        ' окно и панели
        Public Фон As Color
        ''' <summary>
        ''' Used for window, panel and button text; field text has its own role so that fields can
        ''' contrast with the window background.
        ''' </summary>
        Public Текст As Color
        Public Поле As Color          ' фон полей ввода
        Public ТекстПоля As Color     ' текст полей ввода
        Public Приглушённый As Color  ' вспомогательный текст
        Public Рамка As Color
        ''' <summary>
        ''' Applied to table cells through DefaultCellStyle.SelectionBackColor, and also used as the
        ''' hover fill of outlined toolbar buttons in ЦветКнопкиПанели.
        ''' </summary>
        Public Выделение As Color     ' выделение в полях и таблицах
        Public ТекстВыделения As Color
        Public ВыделениеБезФокуса As Color ' выделение вне фокуса
        ''' <summary>
        ''' Also used for the drop-down panels of submenus and for the selection colours of table
        ''' headers, so headers look unchanged when selected.
        ''' </summary>
        Public Панель As Color        ' строки меню, панели инструментов, заголовки таблиц
        Public РабочаяОбласть As Color ' рабочая область MDI
        ''' <summary>
        ''' The three range colours and the accent are left out of НейтральныеЦвета, so a control
        ''' painted with one of them counts as custom-coloured and keeps its colour on a theme
        ''' change.
        ''' </summary>
        Public ЗаливкаДиапазона As Color
        Public ГраницаДиапазона As Color
        Public РамкаДиапазона As Color
        Public Акцент As Color
        Public Кнопка As Color        ' заливка кнопок
        ''' <summary>
        ''' Goes to AlternatingRowsDefaultCellStyle.BackColor; in the system palette it equals the
        ''' field colour, so alternate rows do not stand out there.
        ''' </summary>
        Public ЧередующаясяСтрока As Color ' чередующиеся строки таблиц
    End Structure

    ''' <summary>
    ''' Все темы приложения. Каждая — полный набор ролей цветов;
    ''' окна окрашиваются ровно этим набором.
    ''' Порядок — от светлых к тёмным.
    ''' </summary>
    Public Function ВсеПалитры() As Палитра()
        ' A new array is built on every call, and Палитра is a structure, so callers get copies
        ' and cannot change the stored themes.
        Return New Палитра() {
            New Палитра With {
                .Имя = "СветлаяМягкая",
                .Заголовок = "Светлая — мягкая",
                .Фон = Color.FromArgb(206, 206, 206),
                .Текст = Color.FromArgb(26, 26, 26),
                .Поле = Color.FromArgb(218, 218, 218),
                .ТекстПоля = Color.FromArgb(26, 26, 26),
                .Приглушённый = Color.FromArgb(100, 100, 100),
                .Рамка = Color.FromArgb(160, 160, 160),
                .Выделение = Color.FromArgb(55, 105, 160),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(188, 188, 188),
                .Панель = Color.FromArgb(198, 198, 198),
                .РабочаяОбласть = Color.FromArgb(170, 170, 170),
                .ЗаливкаДиапазона = Color.FromArgb(200, 214, 232),
                .ГраницаДиапазона = Color.FromArgb(168, 192, 220),
                .РамкаДиапазона = Color.FromArgb(30, 80, 150),
                .Акцент = Color.FromArgb(20, 50, 110),
                .Кнопка = Color.FromArgb(198, 198, 198),
                .ЧередующаясяСтрока = Color.FromArgb(212, 212, 212)},
            New Палитра With {
                .Имя = "СветлаяОбычная",
                .Заголовок = "Светлая — обычная",
                .Фон = Color.FromArgb(223, 223, 223),
                .Текст = Color.FromArgb(20, 20, 20),
                .Поле = Color.FromArgb(236, 236, 236),
                .ТекстПоля = Color.FromArgb(20, 20, 20),
                .Приглушённый = Color.FromArgb(105, 105, 105),
                .Рамка = Color.FromArgb(172, 172, 172),
                .Выделение = Color.FromArgb(51, 102, 161),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(202, 202, 202),
                .Панель = Color.FromArgb(216, 216, 216),
                .РабочаяОбласть = Color.FromArgb(190, 190, 190),
                .ЗаливкаДиапазона = Color.FromArgb(212, 226, 244),
                .ГраницаДиапазона = Color.FromArgb(176, 200, 228),
                .РамкаДиапазона = Color.FromArgb(28, 74, 158),
                .Акцент = Color.FromArgb(16, 45, 105),
                .Кнопка = Color.FromArgb(216, 216, 216),
                .ЧередующаясяСтрока = Color.FromArgb(229, 229, 229)},
            New Палитра With {
                .Имя = "Системная",
                .Заголовок = "Светлая — системная",
                .Системная = True,
                .Фон = SystemColors.Control,
                .Текст = SystemColors.ControlText,
                .Поле = SystemColors.Window,
                .ТекстПоля = SystemColors.WindowText,
                .Приглушённый = SystemColors.GrayText,
                .Рамка = SystemColors.ControlDark,
                .Выделение = SystemColors.Highlight,
                .ТекстВыделения = SystemColors.HighlightText,
                .ВыделениеБезФокуса = SystemColors.ControlLight,
                .Панель = SystemColors.Control,
                .РабочаяОбласть = SystemColors.AppWorkspace,
                .ЗаливкаДиапазона = Color.FromArgb(219, 234, 254),
                .ГраницаДиапазона = Color.FromArgb(147, 197, 253),
                .РамкаДиапазона = Color.FromArgb(29, 78, 216),
                .Акцент = Color.FromArgb(0, 0, 128),
                .Кнопка = SystemColors.Control,
                .ЧередующаясяСтрока = SystemColors.Window},
            New Палитра With {
                .Имя = "ТёмнаяМягкая",
                .Заголовок = "Тёмная — мягкая",
                .Тёмная = True,
                .Фон = Color.FromArgb(72, 72, 78),
                .Текст = Color.FromArgb(216, 216, 220),
                .Поле = Color.FromArgb(60, 60, 66),
                .ТекстПоля = Color.FromArgb(216, 216, 220),
                .Приглушённый = Color.FromArgb(170, 170, 178),
                .Рамка = Color.FromArgb(104, 104, 112),
                .Выделение = Color.FromArgb(72, 118, 164),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(90, 90, 98),
                .Панель = Color.FromArgb(84, 84, 90),
                .РабочаяОбласть = Color.FromArgb(54, 54, 58),
                .ЗаливкаДиапазона = Color.FromArgb(60, 88, 118),
                .ГраницаДиапазона = Color.FromArgb(84, 120, 158),
                .РамкаДиапазона = Color.FromArgb(146, 186, 232),
                .Акцент = Color.FromArgb(168, 208, 255),
                .Кнопка = Color.FromArgb(90, 90, 98),
                .ЧередующаясяСтрока = Color.FromArgb(66, 66, 72)},
            New Палитра With {
                .Имя = "ТёмнаяОбычная",
                .Заголовок = "Тёмная — обычная",
                .Тёмная = True,
                .Фон = Color.FromArgb(58, 58, 64),
                .Текст = Color.FromArgb(224, 224, 228),
                .Поле = Color.FromArgb(47, 47, 52),
                .ТекстПоля = Color.FromArgb(224, 224, 228),
                .Приглушённый = Color.FromArgb(160, 160, 168),
                .Рамка = Color.FromArgb(90, 90, 98),
                .Выделение = Color.FromArgb(62, 110, 158),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(74, 74, 82),
                .Панель = Color.FromArgb(69, 69, 76),
                .РабочаяОбласть = Color.FromArgb(42, 42, 46),
                .ЗаливкаДиапазона = Color.FromArgb(51, 80, 111),
                .ГраницаДиапазона = Color.FromArgb(74, 112, 153),
                .РамкаДиапазона = Color.FromArgb(134, 180, 232),
                .Акцент = Color.FromArgb(156, 203, 255),
                .Кнопка = Color.FromArgb(74, 74, 82),
                .ЧередующаясяСтрока = Color.FromArgb(53, 53, 58)},
            New Палитра With {
                .Имя = "Тёмная",
                .Заголовок = "Тёмная — глубокая",
                .Тёмная = True,
                .Фон = Color.FromArgb(37, 37, 38),
                .Текст = Color.FromArgb(225, 225, 225),
                .Поле = Color.FromArgb(30, 30, 30),
                .ТекстПоля = Color.FromArgb(225, 225, 225),
                .Приглушённый = Color.FromArgb(150, 150, 150),
                .Рамка = Color.FromArgb(70, 70, 74),
                .Выделение = Color.FromArgb(38, 79, 120),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(60, 60, 62),
                .Панель = Color.FromArgb(45, 45, 48),
                .РабочаяОбласть = Color.FromArgb(24, 24, 26),
                .ЗаливкаДиапазона = Color.FromArgb(38, 62, 92),
                .ГраницаДиапазона = Color.FromArgb(58, 92, 136),
                .РамкаДиапазона = Color.FromArgb(120, 170, 230),
                .Акцент = Color.FromArgb(125, 190, 255),
                .Кнопка = Color.FromArgb(60, 60, 64),
                .ЧередующаясяСтрока = Color.FromArgb(36, 36, 38)},
            New Палитра With {
                .Имя = "Ночная",
                .Заголовок = "Тёмная — ночная",
                .Тёмная = True,
                .Фон = Color.FromArgb(18, 18, 18),
                .Текст = Color.FromArgb(214, 214, 214),
                .Поле = Color.FromArgb(10, 10, 10),
                .ТекстПоля = Color.FromArgb(214, 214, 214),
                .Приглушённый = Color.FromArgb(138, 138, 138),
                .Рамка = Color.FromArgb(58, 58, 58),
                .Выделение = Color.FromArgb(31, 92, 153),
                .ТекстВыделения = Color.White,
                .ВыделениеБезФокуса = Color.FromArgb(42, 42, 42),
                .Панель = Color.FromArgb(26, 26, 26),
                .РабочаяОбласть = Color.FromArgb(0, 0, 0),
                .ЗаливкаДиапазона = Color.FromArgb(22, 50, 77),
                .ГраницаДиапазона = Color.FromArgb(36, 80, 122),
                .РамкаДиапазона = Color.FromArgb(102, 168, 232),
                .Акцент = Color.FromArgb(111, 184, 255),
                .Кнопка = Color.FromArgb(38, 38, 38),
                .ЧередующаясяСтрока = Color.FromArgb(22, 22, 22)}
        }
    End Function

    ''' <summary>
    ''' Cached copy of the palette for _имяТекущей; refreshed by the Текущая getter whenever the
    ''' name in the settings differs.
    ''' </summary>
    Private _текущая As Палитра
    ''' <summary>
    ''' Name the cache was built for, as read from the settings rather than the palette's own Имя.
    ''' ПрименитьКоВсем sets it to Nothing, which forces a fresh lookup on the next read.
    ''' </summary>
    Private _имяТекущей As String
    ''' <summary>
    ''' Built lazily on the first call to НейтральныеЦвета and kept for the rest of the session.
    ''' </summary>
    Private _нейтральныеЦвета As HashSet(Of Integer)

    ''' <summary>
    ''' Текущая палитра. Сверяется с именем темы из настроек, чтобы
    ''' тему можно было сменить, просто записав настройку.
    ''' </summary>
    Public ReadOnly Property Текущая As Палитра
        Get
            ' The settings are read on every access, so each colour property below costs one
            ' settings read plus one string comparison.
            Dim имя As String = ИмяТемыИзНастроек()
            ' For an unknown name such as "Старая", the cache stores that name and the system
            ' palette, so the lookup is not repeated while the setting stays the same.
            If Not String.Equals(_имяТекущей, имя, StringComparison.Ordinal) Then
                _текущая = НайтиПалитру(имя)
                _имяТекущей = имя
            End If
            ' Returns a copy of the structure; changing its fields does not affect the cache.
            Return _текущая
        End Get
    End Property

    ''' <summary>
    ''' Имя темы, записанное в настройках. Если его нет, признаём старую
    ''' настройку тёмной темы: да — тёмная, нет — системная.
    ''' </summary>
    Private Function ИмяТемыИзНастроек() As String
        ' Nothing and an empty string are handled alike, and only then is the older boolean
        ' setting consulted.
        Dim значение As String = My.Settings.Тема
        If String.IsNullOrEmpty(значение) Then
            ' Both names exist in ВсеПалитры, so the legacy path always resolves to a real
            ' palette.
            Return If(My.Settings.ТёмнаяТема, "Тёмная", "Системная")
        End If
        ' Returned as stored, with no trimming or case folding, which suits the ordinal
        ' comparisons in Текущая and НайтиПалитру.
        Return значение
    End Function

    ''' <summary>
    ''' Палитра по имени темы; неизвестное имя — палитра системной темы.
    ''' </summary>
    Public Function НайтиПалитру(имя As String) As Палитра
        ' Stays at the all-default structure until the system palette is passed in the loop.
        Dim запасная As Палитра
        For Each п In ВсеПалитры()
            ' The first palette whose name matches is returned at once, even if the system palette
            ' has not been reached yet.
            If String.Equals(п.Имя, имя, StringComparison.Ordinal) Then
                Return п
            End If
            ' Remembered on the way through, so one pass over the themes gives both the exact
            ' match and the fallback.
            If п.Системная Then запасная = п
        Next
        ' Reached only when no name matched, by which point the whole array has been walked and
        ' the system palette has been recorded.
        Return запасная
    End Function

    ''' <summary>
    ''' Gives the palette's own name, so an unknown name in the settings reads back here as
    ''' "Системная".
    ''' </summary>
    Public ReadOnly Property Тема() As String
        Get
            Return Текущая.Имя
        End Get
    End Property

    ''' <summary>
    ''' Like every property below, this reads through Текущая, so it reflects a changed setting
    ''' without an explicit reload.
    ''' </summary>
    Public ReadOnly Property Тёмная() As Boolean
        Get
            Return Текущая.Тёмная
        End Get
    End Property

    ''' <summary>
    ''' Decides between Windows visual styles and the flat, palette-driven look in Перекрасить,
    ''' ПерекраситьТаблицу and ЗадатьРендерерМеню.
    ''' </summary>
    Public ReadOnly Property Системная() As Boolean
        Get
            Return Текущая.Системная
        End Get
    End Property

    ''' <summary>
    ''' The default background in the Case Else branch of Перекрасить and for the form itself in
    ''' ПрименитьКОкну.
    ''' </summary>
    Public ReadOnly Property ЦветФона() As Color
        Get
            Return Текущая.Фон
        End Get
    End Property

    ''' <summary>
    ''' Text on windows, panels, buttons and menu items; field-like controls use ЦветТекстаПоля
    ''' instead.
    ''' </summary>
    Public ReadOnly Property ЦветТекста() As Color
        Get
            Return Текущая.Текст
        End Get
    End Property

    ''' <summary>
    ''' Background for text boxes, lists, trees, combo boxes, the calendar and the table cells.
    ''' </summary>
    Public ReadOnly Property ЦветПоля() As Color
        Get
            Return Текущая.Поле
        End Get
    End Property

    ''' <summary>
    ''' Applied wherever ЦветПоля is the background, and to alternate table rows.
    ''' </summary>
    Public ReadOnly Property ЦветТекстаПоля() As Color
        Get
            Return Текущая.ТекстПоля
        End Get
    End Property

    ''' <summary>
    ''' Picked in Case Else for controls whose Tag equals the string "приглушённый", and used for
    ''' the calendar's trailing days.
    ''' </summary>
    Public ReadOnly Property ЦветПриглушённый() As Color
        Get
            Return Текущая.Приглушённый
        End Get
    End Property

    ''' <summary>
    ''' Used as the table grid lines and the border of flat buttons.
    ''' </summary>
    Public ReadOnly Property ЦветРамки() As Color
        Get
            Return Текущая.Рамка
        End Get
    End Property

    ''' <summary>
    ''' Fill for selected table cells and for highlighted outlined toolbar buttons.
    ''' </summary>
    Public ReadOnly Property ЦветВыделения() As Color
        Get
            Return Текущая.Выделение
        End Get
    End Property

    ''' <summary>
    ''' The selected-cell text colour that pairs with ЦветВыделения.
    ''' </summary>
    Public ReadOnly Property ЦветТекстаВыделения() As Color
        Get
            Return Текущая.ТекстВыделения
        End Get
    End Property

    ''' <summary>
    ''' Read by callers outside this module; nothing in this module paints with it.
    ''' </summary>
    Public ReadOnly Property ЦветВыделенияБезФокуса() As Color
        Get
            Return Текущая.ВыделениеБезФокуса
        End Get
    End Property

    ''' <summary>
    ''' Background for menu, tool and status strips, their items, submenu drop-downs and table
    ''' headers.
    ''' </summary>
    Public ReadOnly Property ЦветПанели() As Color
        Get
            Return Текущая.Панель
        End Get
    End Property

    ''' <summary>
    ''' Applied only to MdiClient controls.
    ''' </summary>
    Public ReadOnly Property ЦветРабочейОбласти() As Color
        Get
            Return Текущая.РабочаяОбласть
        End Get
    End Property

    ''' <summary>
    ''' Exposed for callers; this module paints nothing with the range colours.
    ''' </summary>
    Public ReadOnly Property ЦветЗаливкиДиапазона() As Color
        Get
            Return Текущая.ЗаливкаДиапазона
        End Get
    End Property

    ''' <summary>
    ''' Another colour for callers only; it is also absent from the neutral set.
    ''' </summary>
    Public ReadOnly Property ЦветГраницыДиапазона() As Color
        Get
            Return Текущая.ГраницаДиапазона
        End Get
    End Property

    ''' <summary>
    ''' Not in the neutral set either, so a control painted with it keeps its colour on recolouring.
    ''' </summary>
    Public ReadOnly Property ЦветРамкиДиапазона() As Color
        Get
            Return Текущая.РамкаДиапазона
        End Get
    End Property

    ''' <summary>
    ''' Exposed for callers and kept out of the neutral set, like the range colours.
    ''' </summary>
    Public ReadOnly Property ЦветАкцента() As Color
        Get
            Return Текущая.Акцент
        End Get
    End Property

    ''' <summary>
    ''' Only ПерекраситьТаблицу consumes this property within the module.
    ''' </summary>
    Public ReadOnly Property ЦветЧередующейсяСтроки() As Color
        Get
            Return Текущая.ЧередующаясяСтрока
        End Get
    End Property

    ''' <summary>
    ''' Применение темы к окну и его элементам.
    ''' Заставка — особая: у неё собственная окраска, её не трогаем.
    ''' </summary>
    Public Sub ПрименитьКОкну(окно As Form)
        ' A null or disposed form is ignored, so callers can pass any entry of
        ' Application.OpenForms without checks.
        If окно Is Nothing OrElse окно.IsDisposed OrElse TypeOf окно Is Заставка Then Return
        окно.BackColor = ЦветФона
        окно.ForeColor = ЦветТекста
        ' новые элементы перекрашиваем на лету, по мере их появления в окне
        Наблюдать(окно)
        ' Form.Controls holds only direct children; ПерекраситьДерево recurses into the deeper
        ' levels.
        For Each контрол As Control In окно.Controls
            ПерекраситьДерево(контрол)
        Next
        окно.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Recolours before subscribing, so the BackColorChanged handler does not fire for the theme's
    ''' own first assignment; on later passes the handlers are already attached.
    ''' </summary>
    Private Sub ПерекраситьДерево(контрол As Control)
        Перекрасить(контрол)
        Наблюдать(контрол)
        ' Depth-first walk, so a container is painted before its children, and every level is
        ' watched for controls added later.
        For Each вложенный As Control In контрол.Controls
            ПерекраситьДерево(вложенный)
        Next
    End Sub

    ''' <summary>
    ''' Prevents duplicate handlers: each ПрименитьКоВсем walks the same controls again, and without
    ''' this set every pass would add one more subscription.
    ''' </summary>
    Private ReadOnly НаблюдаемыеКонтролы As New HashSet(Of Control)

    ' пункты меню и панелей, за сменой фона которых следим
    Private ReadOnly НаблюдаемыеПункты As New HashSet(Of ToolStripItem)

    ''' <summary>
    ''' Следит за появлением новых элементов и сменой фона: элементы,
    ''' попавшие в окно после применения темы, тоже получают её цвета.
    ''' </summary>
    Private Sub Наблюдать(контрол As Control)
        ' HashSet.Add returns False for a control already present, so the subscriptions below are
        ' made once per control.
        If НаблюдаемыеКонтролы.Add(контрол) Then
            ' A control added later is recoloured with its whole subtree through
            ' ПриПоявленииКонтрола.
            AddHandler контрол.ControlAdded, AddressOf ПриПоявленииКонтрола
            ' Catches backgrounds set by other code after theming, so the text colour can be
            ' adjusted to stay readable.
            AddHandler контрол.BackColorChanged, AddressOf ПриСменеФона
            ' Removing the control on disposal keeps the set from holding disposed controls.
            AddHandler контрол.Disposed, Sub() НаблюдаемыеКонтролы.Remove(контрол)

            ' пункты в ToolStrip могут появиться уже после применения темы
            Dim панель As ToolStrip = TryCast(контрол, ToolStrip)
            ' MenuStrip and StatusStrip derive from ToolStrip, so they get the item subscription
            ' too.
            If панель IsNot Nothing Then
                ' New items are painted with the current palette at the moment they are added.
                AddHandler панель.ItemAdded, Sub(отправитель, аргументы)
                                                 ПерекраситьПункт(аргументы.Item)
                                             End Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handler for ControlAdded on every watched control.
    ''' </summary>
    Private Sub ПриПоявленииКонтрола(отправитель As Object, аргументы As ControlEventArgs)
        ' The handler returns without work when the event carries no control.
        If аргументы.Control IsNot Nothing Then
            ПерекраситьДерево(аргументы.Control)
        End If
    End Sub

    ''' <summary>
    ''' Когда код задал элементу свой фон, а текст остался нейтральным,
    ''' подбираем читаемый цвет текста.
    ''' </summary>
    Private Sub ПриСменеФона(отправитель As Object, аргументы As EventArgs)
        ' The sender is the watched control itself; any other sender is ignored.
        Dim контрол As Control = TryCast(отправитель, Control)
        ' Without a control there is nothing to adjust.
        If контрол Is Nothing Then Return
        ПоправитьКонтраст(контрол.BackColor, контрол.ForeColor, Sub(цвет) контрол.ForeColor = цвет)
    End Sub

    ''' <summary>
    ''' Shared by controls and toolstrip items: the setter is passed in because Control and
    ''' ToolStripItem have no common ForeColor member.
    ''' </summary>
    Private Sub ПоправитьКонтраст(фон As Color, текст As Color, задатьТекст As Action(Of Color))
        ' пока фон нейтрален, цвета задаёт тема; если же фон задал сам код,
        ' а текст оставили нейтральным — подбираем его
        If ЦветНейтральный(фон) OrElse Not ЦветНейтральный(текст) Then Return

        ' Example: a background of (255, 0, 0) gives a brightness of 0.299 * 255 = 76.2, so white
        ' is chosen.
        Dim подобранный As Color = ЧитаемыйТекст(фон)
        ' Assigning only on a real change keeps the text from being set again to the same value.
        If текст.ToArgb() <> подобранный.ToArgb() Then
            задатьТекст(подобранный)
        End If
    End Sub

    ''' <summary>
    ''' Items get the same one-time subscription as controls, and for the same reason.
    ''' </summary>
    Private Sub НаблюдатьПункт(пункт As ToolStripItem)
        ' Add returns False for a known item, so repeated recolouring does not stack handlers.
        If НаблюдаемыеПункты.Add(пункт) Then
            ' Only the contrast fix runs here; the theme colours for items are applied by
            ' ПерекраситьПункт.
            AddHandler пункт.BackColorChanged, Sub() ПоправитьКонтраст(пункт.BackColor, пункт.ForeColor, Sub(подобранный) пункт.ForeColor = подобранный)
            ' Disposed items leave the set so it does not keep them.
            AddHandler пункт.Disposed, Sub() НаблюдаемыеПункты.Remove(пункт)
        End If
    End Sub

    ''' <summary>
    ''' Контрастный к фону цвет текста: белый на тёмном, чёрный на светлом.
    ''' </summary>
    Public Function ЧитаемыйТекст(фон As Color) As Color
        ' Weighted brightness on a 0 to 255 scale. Example: the deep dark selection colour (38,
        ' 79, 120) gives 11.4 + 46.4 + 13.7 = 71.4.
        Dim яркость = 0.299 * фон.R + 0.587 * фон.G + 0.114 * фон.B
        ' The 71.4 from the example is at most 140, so it gets white text. The gray 206 of the
        ' soft light theme gets black; gray 140 still gets white and gray 141 gets black.
        Return If(яркость <= 140, Color.White, Color.Black)
    End Function

    ''' <summary>
    ''' The only place that chooses colour roles by control type; ПерекраситьДерево calls it for
    ''' each control in a tree.
    ''' </summary>
    Private Sub Перекрасить(контрол As Control)
        ' Select Case True takes the first matching branch, so a type must be listed before any
        ' more general branch that would also match it.
        Select Case True
            ' Tables are handled first and fully by ПерекраситьТаблицу, which assigns without
            ' checking for custom colours.
            Case TypeOf контрол Is DataGridView
                ПерекраситьТаблицу(CType(контрол, DataGridView))

            ' These controls are treated as input fields and get the field roles, but only where
            ' their current colours are neutral.
            Case TypeOf контрол Is TextBox,
                 TypeOf контрол Is ListBox,
                 TypeOf контрол Is ListView,
                 TypeOf контрол Is TreeView,
                 TypeOf контрол Is RichTextBox,
                 TypeOf контрол Is ComboBox
                НазначитьФон(контрол, ЦветПоля)
                НазначитьТекст(контрол, ЦветТекстаПоля)

            ' Buttons get their own fill role instead of the window background.
            Case TypeOf контрол Is Button
                ' The cast is safe after the TypeOf test and is needed for the button-only
                ' properties below.
                Dim кнопка As Button = DirectCast(контрол, Button)
                НазначитьФон(кнопка, ЦветКнопки)
                НазначитьТекст(кнопка, ЦветТекста)
                ' в своих темах кнопка плоская, чтобы визуальный стиль
                ' Windows не перекрывал её цвета
                кнопка.UseVisualStyleBackColor = Системная
                кнопка.FlatStyle = If(Системная, FlatStyle.Standard, FlatStyle.Flat)
                кнопка.FlatAppearance.BorderColor = ЦветРамки

            ' The calendar colours are assigned unconditionally, with no neutral-colour check, so
            ' custom colours on a calendar are overwritten.
            Case TypeOf контрол Is MonthCalendar
                ' This cast, too, is safe after the TypeOf test.
                Dim календарь As MonthCalendar = DirectCast(контрол, MonthCalendar)
                календарь.BackColor = ЦветПоля
                календарь.ForeColor = ЦветТекстаПоля
                календарь.TitleBackColor = ЦветПанели
                календарь.TitleForeColor = ЦветТекста
                календарь.TrailingForeColor = ЦветПриглушённый

            ' MenuStrip and StatusStrip derive from ToolStrip, so the DirectCast below holds for
            ' all three branches.
            Case TypeOf контрол Is MenuStrip,
                 TypeOf контрол Is ToolStrip,
                 TypeOf контрол Is StatusStrip
                НазначитьФон(контрол, ЦветПанели)
                НазначитьТекст(контрол, ЦветТекста)
                ПерекраситьПункты(DirectCast(контрол, ToolStrip).Items)

            ' Only the MDI workspace background differs from the default branch.
            Case TypeOf контрол Is MdiClient
                НазначитьФон(контрол, ЦветРабочейОбласти)
                НазначитьТекст(контрол, ЦветТекста)

            ' "приглушённый".Equals compares against Tag as an object, so a null or non-string Tag
            ' gives False and the normal text colour.
            Case Else
                НазначитьФон(контрол, ЦветФона)
                НазначитьТекст(контрол, If("приглушённый".Equals(контрол.Tag), ЦветПриглушённый, ЦветТекста))
        End Select
    End Sub

    ''' <summary>
    ''' Цвет заливки кнопок текущей темы.
    ''' </summary>
    Public ReadOnly Property ЦветКнопки() As Color
        Get
            ' Used by Перекрасить for buttons and as the resting fill of outlined toolbar buttons.
            Return Текущая.Кнопка
        End Get
    End Property

    ''' <summary>
    ''' Цвета, которые считаем «нейтральными»: их можно заменить цветом темы.
    ''' Пустой цвет тоже считается нейтральным.
    ''' </summary>
    ''' <remarks>
    ''' Собран из системных цветов и цветов всех палитр — чтобы цвет,
    ''' оставшийся от прежней темы, тоже распознавался как нейтральный.
    ''' </remarks>
    Private Function НейтральныеЦвета() As HashSet(Of Integer)
        ' The set is built only once per session, on the first call.
        If _нейтральныеЦвета IsNot Nothing Then Return _нейтральныеЦвета

        ' Colours are stored as ARGB integers, so a named colour and an unnamed colour with the
        ' same value compare equal.
        Dim набор As New HashSet(Of Integer)
        ' SystemColors are read at the moment the set is built; a system colour that changes later
        ' is not in the set.
        For Each цвет As Color In New Color() {
            SystemColors.Control, SystemColors.ControlText, SystemColors.ControlLight,
            SystemColors.Window, SystemColors.WindowText,
            SystemColors.MenuText, SystemColors.AppWorkspace,
            SystemColors.GrayText, SystemColors.ControlDark,
            Color.White, Color.Black}
            набор.Add(цвет.ToArgb())
        Next
        ' Every palette is added, not just the current one, so a colour left over from the
        ' previous theme is recognised and replaced.
        For Each п As Палитра In ВсеПалитры()
            For Each цвет As Color In New Color() {
                п.Фон, п.Текст, п.Поле, п.ТекстПоля, п.Приглушённый, п.Рамка,
                п.Выделение, п.ТекстВыделения, п.ВыделениеБезФокуса,
                п.Панель, п.РабочаяОбласть, п.Кнопка, п.ЧередующаясяСтрока}
                набор.Add(цвет.ToArgb())
            Next
        Next

        ' Cached in the module field for all later calls.
        _нейтральныеЦвета = набор
        Return набор
    End Function

    ''' <summary>
    ''' A colour counts as neutral when it is empty or belongs to any theme; only such colours are
    ''' overwritten by the theme.
    ''' </summary>
    Friend Function ЦветНейтральный(цвет As Color) As Boolean
        Return цвет.IsEmpty OrElse НейтральныеЦвета().Contains(цвет.ToArgb())
    End Function

    ''' <summary>
    ''' Keeps backgrounds that code set deliberately; only empty or theme-owned backgrounds take the
    ''' new colour.
    ''' </summary>
    Private Sub НазначитьФон(контрол As Control, цвет As Color)
        ' Example: a label with BackColor (255, 0, 0) keeps it, while one with
        ' SystemColors.Control gets ЦветФона.
        If ЦветНейтральный(контрол.BackColor) Then
            контрол.BackColor = цвет
        End If
    End Sub

    ''' <summary>
    ''' Text follows the background: on a custom background it is derived for contrast, on a neutral
    ''' background it gets the role colour.
    ''' </summary>
    Private Sub НазначитьТекст(контрол As Control, цвет As Color)
        ' A custom text colour on a neutral background falls into neither branch and is left
        ' unchanged.
        If Not ЦветНейтральный(контрол.BackColor) Then
            ПоправитьКонтраст(контрол.BackColor, контрол.ForeColor, Sub(подобранный) контрол.ForeColor = подобранный)
        ElseIf ЦветНейтральный(контрол.ForeColor) Then
            контрол.ForeColor = цвет
        End If
    End Sub

    ''' <summary>
    ''' Таблица окрашивается как остальные элементы: фон, линии,
    ''' заголовки и выделение берутся из текущей палитры.
    ''' </summary>
    Public Sub ПерекраситьТаблицу(таблица As DataGridView)
        ' A null table is ignored, so callers need no check.
        If таблица Is Nothing Then Return

        таблица.BackgroundColor = ЦветПоля
        таблица.ForeColor = ЦветТекстаПоля
        таблица.GridColor = ЦветРамки
        ' при визуальном стиле заголовков их цвета задаёт Windows,
        ' поэтому он остаётся только в системной теме
        таблица.EnableHeadersVisualStyles = Системная

        ' The default cell style is replaced outright; colours that individual columns or cells
        ' set in their own styles are not touched here.
        With таблица.DefaultCellStyle
            ' Cell background matches the grid background, so empty space and cells look the same.
            .BackColor = ЦветПоля
            ' The same field text role as in text boxes.
            .ForeColor = ЦветТекстаПоля
            ' Selection colours come from the palette, so a dark theme does not show the light
            ' system highlight.
            .SelectionBackColor = ЦветВыделения
            ' Selected-cell text pairs with the selection fill.
            .SelectionForeColor = ЦветТекстаВыделения
        End With

        ' Column headers take the panel colours.
        With таблица.ColumnHeadersDefaultCellStyle
            ' Panel background for the column headers.
            .BackColor = ЦветПанели
            ' Panel text for the column headers.
            .ForeColor = ЦветТекста
            ' Selection colours equal the normal ones, so clicking a header does not change its
            ' look.
            .SelectionBackColor = ЦветПанели
            ' Selected column-header text stays the panel text colour.
            .SelectionForeColor = ЦветТекста
        End With

        ' Row headers are styled exactly like column headers.
        With таблица.RowHeadersDefaultCellStyle
            ' Panel background for the row headers.
            .BackColor = ЦветПанели
            ' Panel text for the row headers.
            .ForeColor = ЦветТекста
            ' As with column headers, a selected row header does not change colour.
            .SelectionBackColor = ЦветПанели
            ' Selected row-header text stays the panel text colour.
            .SelectionForeColor = ЦветТекста
        End With

        таблица.AlternatingRowsDefaultCellStyle.BackColor = ЦветЧередующейсяСтроки
        таблица.AlternatingRowsDefaultCellStyle.ForeColor = ЦветТекстаПоля
    End Sub

    ''' <summary>
    ''' Called for a strip's top-level items and, through ПерекраситьПункт, for each submenu, so
    ''' nested menus are covered at any depth.
    ''' </summary>
    Private Sub ПерекраситьПункты(пункты As ToolStripItemCollection)
        ' Every item in the collection goes through ПерекраситьПункт.
        For Each пункт As ToolStripItem In пункты
            ПерекраситьПункт(пункт)
        Next
    End Sub

    ''' <summary>
    ''' Items use the same rule as controls: a neutral background is replaced, while a custom one
    ''' keeps its colour and has its text adjusted.
    ''' </summary>
    Private Sub ПерекраситьПункт(пункт As ToolStripItem)
        ' The ItemAdded handler passes the event's item straight through, so a null item is
        ' guarded here.
        If пункт Is Nothing Then Return

        НаблюдатьПункт(пункт)

        ' Only neutral item backgrounds are replaced by the panel colour.
        If ЦветНейтральный(пункт.BackColor) Then
            пункт.BackColor = ЦветПанели
            ' A custom text colour on a neutral background is kept.
            If ЦветНейтральный(пункт.ForeColor) Then
                пункт.ForeColor = ЦветТекста
            End If
        Else
            ПоправитьКонтраст(пункт.BackColor, пункт.ForeColor, Sub(подобранный) пункт.ForeColor = подобранный)
        End If

        ' всплывающая панель подменю окрашивается так же, как строка меню
        Dim подменю As ToolStripMenuItem = TryCast(пункт, ToolStripMenuItem)
        ' Drop-down panels are painted unconditionally, before their items are walked.
        If подменю IsNot Nothing AndAlso подменю.HasDropDownItems Then
            подменю.DropDown.BackColor = ЦветПанели
            подменю.DropDown.ForeColor = ЦветТекста
            ПерекраситьПункты(подменю.DropDownItems)
        End If
    End Sub

    ''' <summary>
    ''' Перекрашивает все открытые окна по текущей палитре.
    ''' </summary>
    Public Sub ПрименитьКоВсем()
        ' сброс кэша палитры: тема могла смениться
        _имяТекущей = Nothing
        ЗадатьРендерерМеню()
        ' ToArray makes a snapshot, so a form opened or closed during the pass does not change the
        ' collection being enumerated.
        For Each окно As Form In Application.OpenForms.Cast(Of Form).ToArray()
            ПрименитьКОкну(окно)
        Next
    End Sub

    ' кнопки панели инструментов, которые рендерер обводит рамкой, как кнопки макросов
    Private ReadOnly ОбведённыеПункты As New HashSet(Of ToolStripItem)

    ''' <summary>
    ''' Обводит кнопку панели инструментов рамкой акцентного цвета и заливает её, как кнопку макроса.
    ''' </summary>
    Public Sub ОбвестиРамкой(пункт As ToolStripItem)
        ОбведённыеПункты.Add(пункт)
        пункт.Invalidate()
    End Sub

    ''' <summary>
    ''' Membership test on the set filled by ОбвестиРамкой; an item that was never added returns
    ''' False.
    ''' </summary>
    Public Function Обведена(пункт As ToolStripItem) As Boolean
        ' Reference equality on the item, as the HashSet uses the default comparer.
        Return ОбведённыеПункты.Contains(пункт)
    End Function

    ''' <summary>
    ''' Заливка обведённой кнопки и кнопки макроса: цвет выделения под курсором, иначе цвет кнопок.
    ''' </summary>
    Public Function ЦветКнопкиПанели(подсвечена As Boolean) As Color
        ' True gives the selection colour for hover, False the theme's button fill.
        Return If(подсвечена, ЦветВыделения, ЦветКнопки)
    End Function

    ''' <summary>
    ''' ToolStripManager.Renderer is global, so this affects every strip that takes its renderer
    ''' from the manager. ПрименитьКоВсем calls it before recolouring the windows.
    ''' </summary>
    Public Sub ЗадатьРендерерМеню()
        ' The system theme uses the standard professional colour table; every other theme uses
        ' ПалитраМенюТемы.
        ToolStripManager.Renderer =
            New РендерерМенюТемы(If(Системная, New ProfessionalColorTable(), New ПалитраМенюТемы()))
    End Sub
End Module
