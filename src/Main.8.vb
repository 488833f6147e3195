' Manages window arrangement and sizing for the MDI main form. Check marks on four menu items
' encode the child-window mode. That mode is turned into an MdiLayout value, which is stored in a
' field and later applied to the children. Helpers take snapshots of child window states, restore
' them, and maximize all children. Another helper detects whether a selection dialog is open among
' the children, which holds off automatic layout. Default child sizes and the main-window
' rectangle come from saved settings clamped to a screen, and child activation refreshes painting
' after the activation has been processed.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http.Headers
Imports System.Text

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend ReadOnly Property РежимВоВесьЭкран As Boolean
        Get
            Return МнуВоВесьЭкранToolStripMenuItem.Checked
        End Get
    End Property

    Private ReadOnly Property ТекущийРежимОкон As РежимОкон
        Get
            ' The checks run in a fixed order, so if several items were checked the first match
            ' wins. With none checked the mode falls back to full screen.
            If MnuCascadeToolStripMenuItem.Checked Then
                Return РежимОкон.Каскад
            ElseIf MnuTileVToolStripMenuItem.Checked Then
                Return РежимОкон.ПлиткаВертикальная
            ElseIf MnuTileHToolStripMenuItem.Checked Then
                Return РежимОкон.ПлиткаГоризонтальная
            Else
                Return РежимОкон.ВоВесьЭкран
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps the four menu items mutually exclusive and updates the stored layout. Full-screen mode
    ''' clears the layout to Nothing, so ПрименитьРаскладкуОкон then does nothing.
    ''' </summary>
    Private Sub ОтметитьРежимОкон(режим As РежимОкон)
        МнуВоВесьЭкранToolStripMenuItem.Checked = режим = РежимОкон.ВоВесьЭкран
        MnuCascadeToolStripMenuItem.Checked = режим = РежимОкон.Каскад
        MnuTileVToolStripMenuItem.Checked = режим = РежимОкон.ПлиткаВертикальная
        MnuTileHToolStripMenuItem.Checked = режим = РежимОкон.ПлиткаГоризонтальная
        Select Case режим
            Case РежимОкон.Каскад
                _текущаяРаскладкаОкон = MdiLayout.Cascade
            Case РежимОкон.ПлиткаВертикальная
                _текущаяРаскладкаОкон = MdiLayout.TileVertical
            Case РежимОкон.ПлиткаГоризонтальная
                _текущаяРаскладкаОкон = MdiLayout.TileHorizontal
            Case Else
                _текущаяРаскладкаОкон = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Returns True as soon as any MDI child is a ВыборСчета or МногострочнаяФорма.
    ''' ПрименитьРаскладкуОкон uses this to skip arranging windows while such a form is open.
    ''' </summary>
    Friend Function ИдётВыборДляМастера() As Boolean
        For Each окно As Form In MdiChildren
            If ЭтоДиалогВыбора(окно) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function ЭтоДиалогВыбора(окно As Form) As Boolean
        Return TypeOf окно Is ВыборСчета OrElse TypeOf окно Is МногострочнаяФорма
    End Function

    ''' <summary>
    ''' Skips the excluded form and disposed forms. Only children in the Normal state count, so
    ''' minimized or maximized children alone give False.
    ''' </summary>
    Friend Function ЕстьНормальныеДочерние(исключая As Form) As Boolean
        For Each окно As Form In MdiChildren
            If окно IsNot исключая AndAlso Not окно.IsDisposed AndAlso окно.WindowState = FormWindowState.Normal Then
                Return True
            End If
        Next
        Return False
    End Function

    Private _макросы As New List(Of ЗаписьМакроса)
    Private _кнопкиМакросов As New List(Of ToolStripItem)
    Private ReadOnly _пунктыТем As New List(Of ToolStripMenuItem)
    Private ReadOnly _оформленныеОкна As New HashSet(Of Form)

    ''' <summary>
    ''' Returns an empty size until the MDI client control has been assigned.
    ''' </summary>
    Friend ReadOnly Property РабочаяОбластьMDI As Size
        Get
            If _mdiClient Is Nothing Then
                Return Size.Empty
            End If
            Return _mdiClient.ClientSize
        End Get
    End Property

    ''' <summary>
    ''' The saved My.Settings size is used when both width and height keys exist in the settings
    ''' file. Otherwise the MDI client area is returned if it is known and positive in both
    ''' dimensions. If neither holds, the My.Settings values are still returned.
    ''' </summary>
    Friend Function РазмерДочернегоПоУмолчанию() As Size
        ' Запомненный размер; иначе — рабочая область MDI
        If Not (ФайлНастроек.Прочитать("ШирДочФормы") IsNot Nothing AndAlso ФайлНастроек.Прочитать("ВысДочФормы") IsNot Nothing) _
           AndAlso _mdiClient IsNot Nothing _
           AndAlso _mdiClient.ClientSize.Width > 0 _
           AndAlso _mdiClient.ClientSize.Height > 0 Then
            Return _mdiClient.ClientSize
        End If
        Return New Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
    End Function

    ''' <summary>
    ''' The snapshot is keyed by form instance. Pass it to ВосстановитьСостоянияДочерних to undo a
    ''' temporary change such as РазвернутьВсеДочерние.
    ''' </summary>
    Friend Function СостоянияДочерних() As Dictionary(Of Form, FormWindowState)
        Dim снимок As New Dictionary(Of Form, FormWindowState)
        For Each окно As Form In MdiChildren
            If Not окно.IsDisposed Then
                снимок(окно) = окно.WindowState
            End If
        Next
        Return снимок
    End Function

    Friend Sub ВосстановитьСостоянияДочерних(снимок As Dictionary(Of Form, FormWindowState))
        If снимок IsNot Nothing Then
            For Each пара As KeyValuePair(Of Form, FormWindowState) In снимок
                Dim окно As Form = пара.Key
                ' Skips forms disposed since the snapshot was taken. The state is assigned only
                ' when it differs, which avoids needless resizing.
                If окно IsNot Nothing AndAlso Not окно.IsDisposed AndAlso окно.WindowState <> пара.Value Then
                    окно.WindowState = пара.Value
                End If
            Next
        End If
    End Sub

    Friend Sub РазвернутьВсеДочерние()
        For Each окно As Form In MdiChildren
            If Not окно.IsDisposed AndAlso окно.WindowState <> FormWindowState.Maximized Then
                окно.WindowState = FormWindowState.Maximized
            End If
        Next
    End Sub

    Friend Sub ПрименитьРаскладкуОкон()
        ' Maximized children are first set back to Normal so the chosen arrangement is not hidden
        ' behind a maximized window.
        If _текущаяРаскладкаОкон.HasValue AndAlso Not ИдётВыборДляМастера() Then
            For Each окно As Form In MdiChildren
                If окно.WindowState = FormWindowState.Maximized Then
                    окно.WindowState = FormWindowState.Normal
                End If
            Next
            LayoutMdi(_текущаяРаскладкаОкон.Value)
        End If
    End Sub

    ''' <summary>
    ''' Table of code and description pairs for the neural-network menu; it currently holds a single
    ''' entry.
    ''' </summary>
    Private ReadOnly СетиДляМеню As (Код As String, Описание As String)() =
        {("GigaChat (Сбер)",
        "Чат с нейросетью GigaChat — вопрос уходит во внешний сервис ПАО Сбербанк")}
    Private _чатИИ As ЧатСНейросетью
    Private Declare Unicode Function DefWindowProcW Lib "user32.dll" (ByVal окно As IntPtr, ByVal сообщение As Integer,
                                            ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Unicode Function GetWindowTextW Lib "user32.dll" (ByVal окно As IntPtr, ByVal буфер As StringBuilder,
                                            ByVal размер As Integer) As Integer
    Private Const WM_SETTEXT As Integer = 12
    Private ReadOnly _подписанныеДочерние As New HashSet(Of Form)

    Private Sub Main_MdiChildActivate(sender As Object, e As EventArgs) Handles Me.MdiChildActivate
        ОформитьОкно(ActiveMdiChild)
        ' BeginInvoke defers the repaint and the title correction until the activation has
        ' finished being processed. By then ActiveMdiChild reflects the final state.
        Me.BeginInvoke(Sub()
            If ActiveMdiChild IsNot Nothing Then ActiveMdiChild.Refresh()
            If _mdiClient IsNot Nothing Then _mdiClient.Invalidate(True)
            ПоправитьЗаголовокПослеАктивации()
        End Sub)
        ОбновитьПриАктивации(ActiveMdiChild)
    End Sub

    ''' <summary>
    ''' The preferred height is measured with a temporary item carrying a blank image of the menu's
    ''' image-scaling size. This makes the fixed height already allow for icon-sized items.
    ''' </summary>
    Private Sub ЗакрепитьВысотуМеню()
        ' При закреплённой высоте меню при добавлении/удалении пунктов в меню
        ' MenuStrip не изменяет свой размер
        Dim времПункт As New ToolStripMenuItem() With {
            .Image = New Bitmap(ГлавноеМеню.ImageScalingSize.Width, ГлавноеМеню.ImageScalingSize.Height)
        }
        ГлавноеМеню.Items.Add(времПункт)
        Dim фикс = ГлавноеМеню.PreferredSize.Height
        ГлавноеМеню.Items.Remove(времПункт)
        времПункт.Dispose()
        ' Высота меню должна быть фиксированной при добавлении/удалении пунктов меню
        ГлавноеМеню.AutoSize = False
        ГлавноеМеню.Height = фикс
    End Sub

    ''' <summary>
    ''' Without a saved left position, the window is placed at the top-left of the working area of
    ''' the screen under the cursor. Otherwise the screen whose working area overlaps the saved
    ''' rectangle most is chosen, falling back to the cursor's screen when nothing overlaps.
    ''' </summary>
    Private Function МестоГлавногоОкна() As System.Drawing.Rectangle
        Dim мПрямоуг As New Rectangle(My.Settings.ЛевГлОкна, My.Settings.ВерхГлОкна, My.Settings.ШирГлОкна, My.Settings.ВысГлОкна)
        Dim экр As Screen = Nothing
        If ФайлНастроек.Прочитать("ЛевГлОкна") Is Nothing Then
            экр = Screen.FromPoint(Cursor.Position)
            мПрямоуг.Location = экр.WorkingArea.Location
        Else
            Dim площадь As Long = 0
            For Each э As Screen In Screen.AllScreens
                Dim пересечение = Rectangle.Intersect(э.WorkingArea, мПрямоуг)
                ' CLng keeps the area product from overflowing Integer. An empty intersection
                ' gives 0, which never beats the initial 0.
                Dim пл = CLng(пересечение.Width) * пересечение.Height
                If пл > площадь Then
                    площадь = пл
                    экр = э
                End If
            Next
            If экр Is Nothing Then
                экр = Screen.FromPoint(Cursor.Position)
            End If
        End If
        Dim рабОбл = экр.WorkingArea
        ' Size is clamped to the working area first, then the position is clamped so the window
        ' fits. Example: working area from 0 to 1920, saved X 1800, width 800 gives X = Max(0,
        ' Min(1800, 1120)) = 1120.
        Dim ширина = Math.Min(мПрямоуг.Width, рабОбл.Width)
        Dim высота = Math.Min(мПрямоуг.Height, рабОбл.Height)
        Return New Rectangle(Math.Max(рабОбл.Left, Math.Min(мПрямоуг.X, рабОбл.Right - ширина)),
                             Math.Max(рабОбл.Top, Math.Min(мПрямоуг.Y, рабОбл.Bottom - высота)),
                             ширина,
                             высота)
    End Function

End Class
