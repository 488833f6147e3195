' Builds 32×32 icons for window tabs and menu items: a rounded coloured square with a white glyph
' centred on it. Значок draws into an in-memory bitmap, turns it into an Icon through GetHicon and
' caches it by glyph and colour, so repeated requests return the same Icon object. The category
' functions at the end each pass a fixed glyph and colour to Значок, so all windows of one
' category share one cached icon.
Imports System.Drawing.Drawing2D

''' <summary>
''' Генераторы иконок для кнопок-вкладок и пунктов меню окон. Значок — скруглённая подложка
''' «цветной квадрат» + белый символ в центре. Всё рисуется в памяти, Icon получается через
''' <c>Icon.FromHandle</c>.
''' </summary>
Friend Module ЗначкиОкон

    ''' <summary>
    ''' Keyed by glyph plus ARGB integer; nothing here ever removes an entry, so each distinct pair
    ''' is drawn once for the life of the process.
    ''' </summary>
    Private ReadOnly _кэш As New Dictionary(Of String, Icon)

    ''' <summary>Иконка: скруглённая заливка цветом <paramref name="фон"/> с белым символом по центру.</summary>
    Friend Function Значок(символ As String, фон As Color) As Icon
        ' Opaque colours have alpha 255, so ToArgb is negative: "Ж" with (183,110,40) gives the
        ' key "Ж-4755928".
        Dim ключ As String = символ & фон.ToArgb().ToString()
        Dim готов As Icon = Nothing
        ' A cache hit hands back the very Icon stored earlier, shared by every caller.
        If _кэш.TryGetValue(ключ, готов) Then Return готов

        Using bmp As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

                ' Скруглённая плашка
                Using путь As New GraphicsPath()
                    ДобавитьСкруглённыйПрямоугольник(путь, New Rectangle(1, 1, 30, 30), 7)
                    Using кисть As New SolidBrush(фон)
                        g.FillPath(кисть, путь)
                    End Using
                End Using

                ' Символ по центру плашки
                Using шрифт As New Font("Segoe UI", 16, FontStyle.Bold, GraphicsUnit.Pixel)
                    Using форм As New StringFormat With {.Alignment = StringAlignment.Center,
                           .LineAlignment = StringAlignment.Center}
                        ' The text box is 32 wide, starts at y=1 and is 30 high, so with centred
                        ' alignment the glyph sits in the middle of the plate.
                        g.DrawString(символ, шрифт, Brushes.White, New RectangleF(0, 1, 32, 30), форм)
                    End Using
                End Using
            End Using
            готов = Icon.FromHandle(bmp.GetHicon())
        End Using

        _кэш(ключ) = готов
        Return готов
    End Function

    Private Sub ДобавитьСкруглённыйПрямоугольник(путь As GraphicsPath, р As Rectangle, радиус As Integer)
        ' Each arc is drawn in a d×d square at one corner: for (1,1,30,30) and radius 7, d=14 and
        ' the right and bottom arcs start at 31−14=17. The path joins consecutive arcs with
        ' straight edges, and CloseFigure joins the last arc back to the first.
        Dim д As Integer = радиус * 2
        путь.AddArc(р.X, р.Y, д, д, 180, 90)
        путь.AddArc(р.Right - д, р.Y, д, д, 270, 90)
        путь.AddArc(р.Right - д, р.Bottom - д, д, д, 0, 90)
        путь.AddArc(р.X, р.Bottom - д, д, д, 90, 90)
        путь.CloseFigure()
    End Sub

    ' Значки категорий окон: у окон одной категории один и тот же символ с тем же фоном.
    Friend Function ЗначокЖурнала() As Icon
        Return Значок("Ж", Color.FromArgb(183, 110, 40))
    End Function
    Friend Function ЗначокОтчФормы() As Icon
        Return Значок("О", Color.FromArgb(43, 87, 154))
    End Function
    Friend Function ЗначокВыбораСчёта() As Icon
        Return Значок("С", Color.FromArgb(0, 121, 107))
    End Function
    Friend Function ЗначокДереваВидов() As Icon
        Return Значок("Д", Color.FromArgb(56, 118, 29))
    End Function
    Friend Function ЗначокРедактора() As Icon
        Return Значок("Р", Color.FromArgb(103, 58, 143))
    End Function
    Friend Function ЗначокФормНаКлиенте() As Icon
        Return Значок("Ф", Color.FromArgb(84, 110, 122))
    End Function
    Friend Function ЗначокКалькулятора() As Icon
        Return Значок("=", Color.FromArgb(191, 54, 54))
    End Function
    Friend Function ЗначокЗапросов() As Icon
        Return Значок("З", Color.FromArgb(57, 73, 171))
    End Function
    Friend Function ЗначокПомощи() As Icon
        Return Значок("?", Color.FromArgb(120, 120, 130))
    End Function
    Friend Function ЗначокЧатаИИ() As Icon
        Return Значок("И", Color.FromArgb(156, 39, 176))
    End Function
End Module
