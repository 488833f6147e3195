' A themed look for the main menu: ПалитраМенюТемы maps the colour entries of
' ProfessionalColorTable onto colours taken from Оформление, and РендерерМенюТемы is built on such
' a palette and changes only button backgrounds and item text. Toggle buttons that carry their own
' backing colour are filled with it directly, macro buttons get an accent frame over the default
' background, and all other buttons are drawn by the base renderer from the palette. Text colour
' is chosen per item before the base renderer draws the text: white on a coloured toggle, the
' system default in the system theme, and otherwise a colour computed against the item's
' background.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Рендерер главного меню темы: подложка переключателей заданного цвета,
''' рамка акцента у кнопок макросов и читаемый цвет текста под фон пункта.
''' </summary>
Friend Class РендерерМенюТемы
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' The palette goes to the base renderer, and every MyBase drawing call below takes its colours
    ''' from it.
    ''' </summary>
    Public Sub New(палитра As ProfessionalColorTable)
        MyBase.New(палитра)
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        '— переключатели с заданным цветом подложки заливаются этим цветом;
        '— остальные кнопки рисуются штатно по палитре;
        '— кнопка макроса дополнительно обводится рамкой акцента.
        Dim подложка = TryCast(e.Item, КнопкаПереключатель)?.ЦветПодложки
        ' The ?. yields Nothing both for items that are not a КнопкаПереключатель and for toggles
        ' with no colour set, so both cases take the default branch.
        If подложка.HasValue Then
            Using кисть As New SolidBrush(подложка.Value)
                ' The base background is never drawn on this path, so the palette's hover, pressed
                ' and checked fills do not show on such toggles and the backing colour stays
                ' constant.
                e.Graphics.FillRectangle(кисть, New Rectangle(Point.Empty, e.Item.Size))
            End Using
        Else
            MyBase.OnRenderButtonBackground(e)
            If TypeOf e.Item Is КнопкаМакроса Then
                ' The width and height are reduced by one so the one-pixel frame stays inside the
                ' item's bounds; at full size its right and bottom edges would fall outside.
                Using перо As New Pen(Оформление.ЦветАкцента)
                    ' рамка акцента рисуется поверх штатной закраски
                    e.Graphics.DrawRectangle(перо, 0, 0, e.Item.Width - 1, e.Item.Height - 1)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every branch ends in the base call, which draws the text with the TextColor set here, so
    ''' only the colour choice differs between branches.
    ''' </summary>
    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' The TypeOf test short-circuits before the CType, so the cast is never reached for items
        ' of any other type.
        If TypeOf e.Item Is КнопкаПереключатель AndAlso CType(e.Item, КнопкаПереключатель).ЦветПодложки.HasValue Then
            ' на разноцветной подложке переключателя буквы — белые
            e.TextColor = Color.White
            MyBase.OnRenderItemText(e)
        ElseIf Оформление.Системная Then
            ' системная тема: буквы по цвету ОС, без расчётов контраста
            MyBase.OnRenderItemText(e)
        Else
            With e.Item
                ' Selected or pressed is tested first, so that state decides the colour before
                ' Enabled is looked at.
                If .Selected OrElse .Pressed Then
                    ' на выделенной строке буквы подбираются контрастными к цвету выделения
                    e.TextColor = Оформление.ЧитаемыйТекст(Оформление.ЦветВыделения)
                ElseIf .Enabled Then
                    Dim фон = .BackColor
                    ' When Оформление.ЦветНейтральный accepts the item's own back colour, contrast
                    ' is computed against the panel colour the item actually sits on.
                    If Оформление.ЦветНейтральный(фон) Then фон = Оформление.ЦветПанели
                    e.TextColor = Оформление.ЧитаемыйТекст(фон)
                Else
                    ' Items that are disabled and neither selected nor pressed get the muted
                    ' colour whatever their background.
                    e.TextColor = Оформление.ЦветПриглушённый
                End If
            End With
            MyBase.OnRenderItemText(e)
        End If
    End Sub
End Class

''' <summary>
''' Палитра главного меню темы: выделенные пункты и кнопки заливаются цветом
''' выделения, фоны — цветом панели, рамки и разделители — цветом рамки.
''' </summary>
Friend Class ПалитраМенюТемы
    Inherits ProfessionalColorTable

    Public Sub New()
        ' UseSystemColors is switched off so that the entries this class does not override also
        ' stay off the system palette.
        UseSystemColors = False
    End Sub

    ''' <summary>
    ''' The flat colour and both gradient ends are all the selection colour, so a highlighted menu
    ''' item shows no gradient.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return Оформление.ЦветВыделения
        End Get
    End Property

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
    ''' Pressed menu items blend into the panel instead of keeping the selection colour.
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

    ''' <summary>
    ''' The strip, drop-down, image-margin, tool-strip and status-strip gradients all collapse to
    ''' the panel colour, which gives flat backgrounds.
    ''' </summary>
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

    ' кнопка под курсором закрашивается цветом выделения, рамка — цветом рамки
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
        Get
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

    ''' <summary>
    ''' The highlight entry uses the same selection colour as the gradient, so a hovered button has
    ''' a single tone.
    ''' </summary>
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

    ' нажатые и включённые кнопки закрашиваются цветом выделения без фокуса
    Public Overrides ReadOnly Property ButtonPressedGradientBegin As Color
        Get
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

    ''' <summary>
    ''' Checked buttons share the pressed colour, so a switched-on button looks pressed, except for
    ''' toggles that the renderer fills with their own colour.
    ''' </summary>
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

    ''' <summary>
    ''' Both separator lines take the border colour, so a separator is drawn in a single tone.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Оформление.ЦветРамки
        End Get
    End Property

End Class
