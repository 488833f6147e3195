'''<summary>
'''Перерисовщик меню для палитр.
'''</summary>
Friend Class РендерерМенюТемы
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' The palette goes to the base renderer, which paints every part not overridden below from
    ''' that table's colours, including the toolbar and menu gradients.
    ''' </summary>
    Public Sub New(палитра As ProfessionalColorTable)
        MyBase.New(палитра)
    End Sub

    '''<summary>
    '''Рисует подложку и рамку кнопок панели инструментов.
    '''</summary>
    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        ' The background is chosen by first match: a status button's own fill, then a toggle's
        ' backing colour, then the toolbar-button colour for macro buttons and items that
        ' Оформление.Обведена accepts, and otherwise the base palette drawing. Each custom branch
        ' fills the whole item. The fill branch and the macro/outlined branch also add an accent
        ' border.
        Dim кнопка = TryCast(e.Item, КнопкаСостояния)
        ' Items that are not status buttons yield Nothing here, the same as a status button with
        ' no fill, so both skip the explicit-fill branch.
        Dim задний = If(кнопка Is Nothing, Nothing, кнопка.Заливка)
        If задний.HasValue Then 'явная заливка состояния
            Dim цвет = задний.Value
            ' Hover or press darkens the fill slightly, which keeps the state visible without
            ' giving up the button's own colour.
            If e.Item.Selected OrElse e.Item.Pressed Then цвет = ControlPaint.Dark(цвет, 0.1F)
            Using кисть As New SolidBrush(цвет)
                ' The event's Graphics is in item coordinates, so the rectangle starts at the
                ' origin and covers the item's full size.
                e.Graphics.FillRectangle(кисть, New Rectangle(Point.Empty, e.Item.Size))
            End Using
            Using перо As New Pen(Оформление.ЦветАкцента)
                ' One is subtracted because a one-pixel rectangle outline covers its right and
                ' bottom coordinates; for a 24×22 item the border runs from 0 to 23 and 0 to 21,
                ' staying inside the item.
                e.Graphics.DrawRectangle(перо, 0, 0, e.Item.Width - 1, e.Item.Height - 1)
            End Using
        Else
            ' The null-conditional gives Nothing for items that are not toggles, and a toggle
            ' itself returns Nothing when it is neither hovered, pressed nor checked.
            Dim подложкаПереключателя = TryCast(e.Item, КнопкаПереключатель)?.ЦветПодложки
            If подложкаПереключателя.HasValue Then 'кнопка-переключатель включена или под курсором
                Using кисть As New SolidBrush(подложкаПереключателя.Value)
                    e.Graphics.FillRectangle(кисть, New Rectangle(Point.Empty, e.Item.Size))
                End Using
            Else
                If TypeOf e.Item Is КнопкаМакроса OrElse Оформление.Обведена(e.Item) Then 'кнопка макроса или обведённая кнопка панели инструментов
                    ' The shade depends on hover or press; OnRenderItemText computes the same
                    ' colour to pick a readable text colour.
                    Using кисть As New SolidBrush(Оформление.ЦветКнопкиПанели(e.Item.Selected OrElse e.Item.Pressed))
                        e.Graphics.FillRectangle(кисть, New Rectangle(Point.Empty, e.Item.Size))
                    End Using
                    Using перо As New Pen(Оформление.ЦветАкцента)
                        e.Graphics.DrawRectangle(перо, 0, 0, e.Item.Width - 1, e.Item.Height - 1)
                    End Using
                Else
                    ' Base drawing uses the ButtonSelected, ButtonPressed and ButtonChecked
                    ' colours of the palette passed to the constructor.
                    MyBase.OnRenderButtonBackground(e) 'обычная кнопка панели инструментов
                    'кнопка состояния без заливки: дорисовываем рамку акцентным цветом
                    If TypeOf e.Item Is КнопкаМакроса OrElse TypeOf e.Item Is КнопкаСостояния OrElse Оформление.Обведена(e.Item) Then
                        Using перо As New Pen(Оформление.ЦветАкцента)
                            e.Graphics.DrawRectangle(перо, 0, 0, e.Item.Width - 1, e.Item.Height - 1)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub

    '''<summary>
    '''Рисует надпись в цветах палитры с проверкой читаемости; при <see cref="Оформление.Системная"/> – встроенным рендерером.
    '''</summary>
    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' The text colour follows the background that was painted: explicit fill, then macro or
        ' outlined buttons, then toggles, then the system theme, then plain items. Each branch
        ' sets e.TextColor before the base call, except the system branch, which keeps the colour
        ' that came with the event.
        Dim кнопка = TryCast(e.Item, КнопкаСостояния)
        Dim задний = If(кнопка Is Nothing, Nothing, кнопка.Заливка)
        If задний.HasValue Then
            ' Contrast is judged against the undarkened fill, even while the background is drawn a
            ' shade darker on hover.
            e.TextColor = Оформление.ЧитаемыйТекст(задний.Value) 'читаем относительно явного состояния
            MyBase.OnRenderItemText(e)
        ElseIf TypeOf e.Item Is КнопкаМакроса OrElse Оформление.Обведена(e.Item) Then
            ' This uses the same colour argument as the background fill, so text and fill agree in
            ' both states.
            e.TextColor = Оформление.ЧитаемыйТекст(Оформление.ЦветКнопкиПанели(e.Item.Selected OrElse e.Item.Pressed)) 'читаем относительно расчёта
            MyBase.OnRenderItemText(e)
        Else
            Dim цветПереключателя = TryCast(e.Item, КнопкаПереключатель)?.ЦветПодложки
            If цветПереключателя.HasValue Then
                ' White is fixed because both toggle backings, (0,70,140) and (0,38,80), are dark
                ' blues.
                e.TextColor = Color.White
                MyBase.OnRenderItemText(e)
            ElseIf Оформление.Системная Then
                MyBase.OnRenderItemText(e)
            Else
                With e.Item
                    If .Selected OrElse .Pressed Then
                        ' Hovered or pressed items sit on the selection colour, which the palette
                        ' returns for selected menu items and buttons.
                        e.TextColor = Оформление.ЧитаемыйТекст(Оформление.ЦветВыделения)
                    Else
                        If .Enabled Then
                            Dim фон = .BackColor 'нейтральный фон элемента заменяем цветом панели
                            ' Contrast is then judged against the panel colour, which the palette
                            ' gives to strips, dropdowns and the status bar.
                            If Оформление.ЦветНейтральный(фон) Then фон = Оформление.ЦветПанели
                            e.TextColor = Оформление.ЧитаемыйТекст(фон)
                        Else
                            ' Disabled items use the muted colour whatever their background.
                            e.TextColor = Оформление.ЦветПриглушённый
                        End If
                    End If
                    MyBase.OnRenderItemText(e)
                End With
            End If
        End If
    End Sub
End Class

'''<summary>
'''Палитра меню для тем.
'''</summary>
Friend Class ПалитраМенюТемы
    Inherits ProfessionalColorTable
    Public Sub New()
        Me.UseSystemColors = False 'дефолтные системные не используются
    End Sub

    'заголовки меню
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    ''' <summary>
    ''' The begin, middle and end of every gradient here return one colour, so the base renderer
    ''' paints flat fills instead of gradients.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    ''' <summary>
    ''' A pressed menu header gets the panel colour, the same as ToolStripDropDownBackground, so the
    ''' open header matches the dropdown under it.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property
    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property

    'панели
    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    ''' <summary>
    ''' The image margin takes the panel colour, so the icon column of dropdowns shows no separate
    ''' band.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientBegin As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientEnd As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property

    'строка состояния
    Public Overrides ReadOnly Property StatusStripGradientBegin As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property
    Public Overrides ReadOnly Property StatusStripGradientEnd As Color
        Get
            Return Оформление.ЦветПанели
        End Get
    End Property

    'кнопки панели инструментов
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
        Get
            ' Selected buttons share the menu selection colour, which OnRenderItemText assumes
            ' when it picks text for hovered items.
            Return Оформление.ЦветВыделения
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedGradientEnd As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedHighlight As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedBorder As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedGradientBegin As Color
        Get
            ' Pressed and checked buttons share one colour, so a checked button looks the same as
            ' one held down.
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedGradientMiddle As Color
        Get
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedGradientEnd As Color
        Get
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCheckedGradientBegin As Color
        Get
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle As Color
        Get
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCheckedGradientEnd As Color
        Get
            Return Оформление.ЦветВыделенияБезФокуса
        End Get
    End Property

    'разделители
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            ' Both separator lines use the border colour, so a separator draws in a single colour.
            Return Оформление.ЦветРамки
        End Get
    End Property
    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property
End Class

''' <summary>
''' Преобразования для экранов с дробным числом пикселей на точку. Единица измерения – пиксели.
''' </summary>
Public Module Масштаб
    ''' <summary>
    ''' This caches the scale factor. Zero means it has not been measured yet, and the first read of
    ''' К replaces it with a nonzero value.
    ''' </summary>
    Dim _к As Single = 0
    ReadOnly Property К As Single 'коэффициент перевода пикселей при 96 DPI в текущие пиксели
        Get
            If _к = 0 Then
                Try
                    ' A Graphics for a null window handle reports the screen DPI; at 144 DPI the
                    ' factor is 144 / 96 = 1.5. If creating it fails, the factor falls back to 1,
                    ' meaning no scaling.
                    Using г As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                        _к = г.DpiX / 96
                    End Using
                Catch
                    _к = 1
                End Try
            End If
            Return _к
        End Get
    End Property
    Public Function Пкс(точек As Integer) As Integer
        ' CInt rounds to nearest with ties to even: at factor 1.25, Пкс(24) = 30 and Пкс(5) = 6.25
        ' → 6; at 1.5, Пкс(3) = 4.5 → 4.
        Return CInt(точек * К)
    End Function

    '''<summary>
    '''Включает масштабирование окна по DPI, если масштаб Windows отличен от 96 DPI и окно ещё не масштабируется по DPI.
    '''</summary>
    Public Sub ПрименитьКОкну(окно As ContainerControl)
        ' The early return keeps a window already in Dpi mode from being scaled twice and skips
        ' the work at 96 DPI. Otherwise the base dimensions are declared as 96 DPI and
        ' PerformAutoScale resizes the controls by the current DPI over 96, e.g. 1.5 at 144 DPI.
        If окно Is Nothing OrElse К = 1 OrElse окно.AutoScaleMode = AutoScaleMode.Dpi Then Return
        окно.AutoScaleDimensions = New SizeF(96, 96) 'разметка рассчитана на 96 DPI
        окно.AutoScaleMode = AutoScaleMode.Dpi
        окно.PerformAutoScale()
    End Sub
End Module
