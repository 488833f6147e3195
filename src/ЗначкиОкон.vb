' Builds window icons entirely in memory: each is a white letter drawn on a filled, rounded
' square, rendered at several sizes and packed into one ICO stream that Icon then loads. Значок
' checks a module-wide cache first. On a miss it asks НарисоватьЗначок for one bitmap per entry of
' РазмерыЗначка, hands the list to ЗаписатьIco, and stores the resulting Icon under its key. The
' per-window functions at the end only choose a letter and a background colour, so repeated calls
' return the very same Icon object.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
'''   Крупные значки окон: буква на цветном квадрате позволяет найти окно во вкладках
'''   с одного взгляда.
'''
'''   Значки собираются прямо в памяти, без единого внешнего файла.
''' </summary>
Friend Module ЗначкиОкон
    ' Значки повторяются во многих окнах сразу, готовые лежат в памяти.
    Private ReadOnly _кэш As New Dictionary(Of String, Icon)

    ' Пять размеров покрывают и строку вкладок, и заголовок, и панель задач вместе.
    Private ReadOnly РазмерыЗначка As Integer() = {16, 20, 24, 32, 48}

    ' Цвет значка окна правки операций.
    Private ReadOnly ЦветПравкиОпераций As Color = Color.FromArgb(194, 24, 91)

    ''' <summary>Значок одной буквой на цветном квадрате с закруглёнными углами.</summary>
    Friend Function Значок(символ As String, фон As Color) As Icon
        ' The key joins the letter with the signed ARGB integer of the background, so one letter
        ' on two colours gets two cache entries.
        Dim ключ As String = символ & фон.ToArgb().ToString()
        Dim готовый As Icon = Nothing
        If _кэш.TryGetValue(ключ, готовый) Then Return готовый

        ' The stream is rewound after writing so that Icon reads from the ICONDIR header at the
        ' start.
        Using поток As New MemoryStream()
            ЗаписатьIco(поток, РазмерыЗначка.Select(Function(р) НарисоватьЗначок(символ, фон, р)).ToList())
            поток.Position = 0
            готовый = New Icon(поток)
        End Using
        ' The icon is cached only after a successful build, so if drawing or encoding throws,
        ' nothing is stored and the next call tries again.
        _кэш(ключ) = готовый
        Return готовый
    End Function

    ''' <summary>
    ''' Draws one square 32-bit ARGB frame of the given side. The returned Bitmap belongs to the
    ''' caller, and ЗаписатьIco disposes it after reading its pixels.
    ''' </summary>
    Private Function НарисоватьЗначок(символ As String, фон As Color, размер As Integer) As Bitmap
        Dim образ As New Bitmap(размер, размер, PixelFormat.Format32bppArgb)
        Using г As Graphics = Graphics.FromImage(образ)
            г.SmoothingMode = SmoothingMode.AntiAlias
            г.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

            ' The rectangle is one pixel smaller than the bitmap so that Right and Bottom land on
            ' the last pixel. The corner radius is a fifth of the side but at least 2: 16 gives 3,
            ' and 48 gives 9.
            Using путь As New GraphicsPath()
                ДобавитьСкруглённыйПрямоугольник(путь, New Rectangle(0, 0, размер - 1, размер - 1), Math.Max(2, размер \ 5))
                Using кисть As New SolidBrush(фон)
                    г.FillPath(кисть, путь)
                End Using
            End Using

            ' Small sizes get a relatively larger letter: 16 px gives a 9.92 px font and 20 px
            ' gives 12.4, while 48 px gives 24.96.
            Dim размерШрифта As Single = CSng(размер * If(размер <= 20, 0.62, 0.52))
            Using шрифт As New Font("Segoe UI", размерШрифта, FontStyle.Bold, GraphicsUnit.Pixel)
                ' The text box is one pixel taller than the bitmap, which moves the centred letter
                ' half a pixel down.
                Using формат As New StringFormat() With {
                    .Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center
                }
                    г.DrawString(символ, шрифт, Brushes.White,
                                 New RectangleF(0, 0, размер, размер + 1), формат)
                End Using
            End Using
        End Using
        Return образ
    End Function

    ''' <summary>
    ''' Writes an ICO container in three parts: a 6-byte ICONDIR (reserved 0, type 1, image count),
    ''' then one 16-byte directory entry per image, then the image data. Each image is encoded first
    ''' into its own buffer, because its directory entry must state its length and offset before any
    ''' image data is written.
    ''' </summary>
    Private Sub ЗаписатьIco(поток As Stream, образы As List(Of Bitmap))
        ' The writer is never disposed, so the caller's stream stays open for rewinding and
        ' reading.
        Dim писатель As New BinaryWriter(поток)
        ' ICONDIR
        писатель.Write(CShort(0))
        писатель.Write(CShort(1))
        писатель.Write(CShort(образы.Count))

        ' Сами картинки: 32 бита на точку и маска.
        Dim данные As New List(Of Byte())
        For Each образ In образы
            Dim р As Integer = образ.Width
            ' Each AND-mask row holds one bit per pixel, padded to 4 bytes: sides of 16 to 32 need
            ' 4 bytes per row, and 48 needs 8.
            Dim ширинаМаски As Integer = ((р + 31) \ 32) * 4
            Using память As New MemoryStream()
                ' The header height is doubled because an ICO bitmap counts the colour image and
                ' the mask together. Compression is 0 (uncompressed). The size field covers pixels
                ' plus mask: for 16 px that is 1024 + 64 = 1088 bytes.
                Dim внутри As New BinaryWriter(память)
                внутри.Write(40)            ' BITMAPINFOHEADER
                внутри.Write(р)
                внутри.Write(р * 2)         ' высота вместе с маской
                внутри.Write(CShort(1))
                внутри.Write(CShort(32))
                внутри.Write(0)
                внутри.Write(р * р * 4 + ширинаМаски * р)
                внутри.Write(0)
                внутри.Write(0)
                внутри.Write(0)
                внутри.Write(0)
                ' Строки точек снизу вверх, затем пустая маска.
                For y = р - 1 To 0 Step -1
                    For x = 0 To р - 1
                        ' Colours are written as B, G, R, A, the byte order of a 32-bit DIB. The
                        ' mask is all zeros, so transparency comes from the alpha channel alone.
                        Dim точка As Color = образ.GetPixel(x, y)
                        внутри.Write(точка.B)
                        внутри.Write(точка.G)
                        внутри.Write(точка.R)
                        внутри.Write(точка.A)
                    Next
                Next
                внутри.Write(New Byte(ширинаМаски * р - 1) {})
                данные.Add(память.ToArray())
            End Using
            образ.Dispose()
        Next

        ' Оглавление.
        Dim смещение As Integer = 6 + 16 * образы.Count
        ' Offsets begin after the header and the directory, at 6 + 16 × 5 = 86 for five images. A
        ' 16 px image takes 40 + 1088 = 1128 bytes, so the next one starts at 1214.
        For номер = 0 To образы.Count - 1
            ' The size bytes are taken from РазмерыЗначка by index. They match the list Значок
            ' passes, which is drawn in that same order. A side of 256 or more would be stored as
            ' 0.
            Dim р As Integer = РазмерыЗначка(номер)
            писатель.Write(CByte(If(р >= 256, 0, р)))
            писатель.Write(CByte(If(р >= 256, 0, р)))
            писатель.Write(CByte(0))
            писатель.Write(CByte(0))
            писатель.Write(CShort(1))
            писатель.Write(CShort(32))
            писатель.Write(данные(номер).Length)
            писатель.Write(смещение)
            смещение += данные(номер).Length
        Next
        ' Data follows in directory order, so the running offsets above point at these bytes.
        For Each см In данные
            писатель.Write(см)
        Next
        писатель.Flush()
    End Sub

    ''' <summary>
    ''' Four 90° arcs go clockwise from the top-left corner, each inside a box twice the radius
    ''' wide. The path joins consecutive arcs with straight edges, and CloseFigure adds the last
    ''' edge.
    ''' </summary>
    Private Sub ДобавитьСкруглённыйПрямоугольник(путь As GraphicsPath, р As Rectangle, радиус As Integer)
        Dim д As Integer = радиус * 2
        путь.AddArc(р.X, р.Y, д, д, 180, 90)
        путь.AddArc(р.Right - д, р.Y, д, д, 270, 90)
        путь.AddArc(р.Right - д, р.Bottom - д, д, д, 0, 90)
        путь.AddArc(р.X, р.Bottom - д, д, д, 90, 90)
        путь.CloseFigure()
    End Sub

    ' Свой значок для каждого окна.

    Friend Function ЗначокЖурнала() As Icon
        ' Each of these functions passes a fixed letter and colour, so the ICO is built only on
        ' the first call.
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

    ''' <summary>
    '''   Значок окна правки отдельных операций: буква режима на общем для них цвете.
    ''' </summary>
    Friend Function ЗначокПолейОперации(режим As Char) As Icon
        ' Any character may arrive here, and each distinct one gets its own cache entry on the
        ' shared colour.
        Return Значок(режим.ToString(), ЦветПравкиОпераций)
    End Function

    Friend Function ЗначокМногострочной() As Icon
        Return Значок("М", Color.FromArgb(121, 85, 72))
    End Function

    Friend Function ЗначокЧатаИИ() As Icon
        Return Значок("И", Color.FromArgb(156, 39, 176))
    End Function
End Module
