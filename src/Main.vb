' Main MDI window that arranges, sizes and places its child windows. The Window menu's check marks
' hold the arrangement mode. ОтметитьРежимОкон writes them together with the matching MdiLayout in
' _текущаяРаскладкаОкон, which ПрименитьРаскладкуОкон then applies after un-maximizing children.
' Other helpers snapshot and restore children's window states, maximize them all, or give a
' default child size from saved settings or the client area. When a child is activated, it is
' styled at once and refreshed later via BeginInvoke. The main window's rectangle is built from
' saved bounds and clamped to the best-overlapping monitor.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Public UptiTimerSumma As Integer = 0

    ''' <summary>
    ''' Nothing stands for full-screen mode, in which ПрименитьРаскладкуОкон does nothing; otherwise
    ''' the layout last chosen through ОтметитьРежимОкон.
    ''' </summary>
    Private _текущаяРаскладкаОкон As MdiLayout? = Nothing
    Private _восстанавливаюРаскладку As Boolean = False

    ''' <summary>
    ''' Stays Nothing until assigned, and every reader here checks for that before using it.
    ''' </summary>
    Private _mdiClient As MdiClient = Nothing
    Private _пунктыАвтообновления() As ToolStripMenuItem
    Private _пунктыВремяОжидания() As ToolStripMenuItem
    Private _макросы As List(Of ЗаписьМакроса) = New List(Of ЗаписьМакроса)
    Private _кнопкиМакросов As List(Of ToolStripItem) = New List(Of ToolStripItem)()
    Private _пунктОпределенияКлавиш As ToolStripMenuItem
    Private _пунктАргументыФильтры As ToolStripMenuItem
    Private _пунктЧислаСЗапятыми As ToolStripMenuItem
    Private _пунктЧислаСКопейками As ToolStripMenuItem
    Private _пунктХранитьПервичные As ToolStripMenuItem
    Private _пунктОперацииСвернуто As ToolStripMenuItem

    Private _пунктОформление As ToolStripMenuItem
    Private _пунктНастройкаПечати As ToolStripMenuItem
    Private ReadOnly _пунктыТем As List(Of ToolStripMenuItem) = New List(Of ToolStripMenuItem)
    Private _часы As ToolStripLabel
    ''' <summary>
    ''' Ticks every 250 ms once started.
    ''' </summary>
    Private ReadOnly _таймерЧасов As New Timer With {.Interval = 250}

    Private Const СекундМеждуПробами As Integer = 60
    Private Const ТаймаутПробы As Integer = 25
    Private _пунктПроверкаСвязи As ToolStripMenuItem
    Private _кнопкаСвязи As КнопкаСостояния
    Private _подробностиСвязи As String = "Ещё не проверялась."
    ''' <summary>
    ''' 60000 ms is 60 seconds, the same figure as СекундМеждуПробами.
    ''' </summary>
    Private ReadOnly _таймерСвязи As New Timer With {.Interval = 60000}
    Private _пробаИдёт As Boolean
    Private ReadOnly _пунктыБлокировки As List(Of ToolStripMenuItem) = New List(Of ToolStripMenuItem)
    ''' <summary>
    ''' Ticks every 5000 ms, that is every 5 seconds.
    ''' </summary>
    Private ReadOnly _таймерБлокировки As New Timer With {.Interval = 5000}
    Private _минутБлокировки As Integer
    Private _последнийВвод As DateTime = DateTime.Now
    Private _заблокирован As Boolean
    Private ReadOnly _оформленныеОкна As HashSet(Of Form) = New HashSet(Of Form)()
    Private Shared ReadOnly ЦветСвязьЕсть As Color = Color.FromArgb(&H2E, &H8B, &H57)
    Private Shared ReadOnly ЦветСвязьОшибка As Color = Color.FromArgb(&HEB, &H96, &H1E)
    Private Shared ReadOnly ЦветСвязиНет As Color = Color.FromArgb(&HC8, &H2D, &H2D)
    Private Shared ReadOnly ЦветСвязьНеизвестна As Color = Color.FromArgb(&HA0, &HA0, &HA0)
    Private Shared ReadOnly ВариантыБлокировки() As Integer = {0, 5, 10, 15, 30}
    Private ReadOnly _ждутРазворота As New Dictionary(Of Form, Integer)()
    Private Const ПопытокРазворота As Integer = 40
    Private _размерДочернего As Size = Size.Empty
    Private _калькулятор As Калькулятор
    Private Const ПаузаПропажиUPTIМс As Integer = 10000
    Private _таймерПропажиUPTI As Timer
    Private _таймерАвтообновления As Timer
    Private _автообновлениеИдёт As Boolean
    Private _uptiПослеОбновления As String
    Private _ленивоеОбновлениеИдёт As Boolean
    Private _экспортФильтрИндекс As Integer = 1
    Private _строкиПечатиИсточник As List(Of String)
    Private _строкиПечати As List(Of String)
    Private _индексПечати As Integer
    Private _пунктПечатьСПараметрами As ToolStripMenuItem
    Private _печатьАльбомная As Boolean = False
    Private _печатьРазмерШрифта As Integer = 9
    Private _печатьИмяШрифта As String = ШрифтПечатиПоУмолчанию
    Private Const ШрифтПечатиПоУмолчанию As String = "Courier New"
    Private Const МинКегльПечати As Integer = 5
    Private Const МаксКегльПечати As Integer = 14
    Private _менюИзбранное As ToolStripMenuItem
    Private _пунктКопироватьСсылку As ToolStripMenuItem
    Private _пунктОткрытьПоСсылке As ToolStripMenuItem
    Private Const WM_SETTEXT As Integer = &HC
    ''' <summary>
    ''' Unicode user32 entry point; WM_SETTEXT (&amp;HC) is the standard message for setting a
    ''' window's text.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="DefWindowProcW", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function DefWindowProcW(ByVal окно As IntPtr, ByVal сообщение As Integer,
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Copies at most размер characters (terminator included) into буфер and returns the number of
    ''' characters copied.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowTextW", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function GetWindowTextW(ByVal окно As IntPtr, ByVal буфер As System.Text.StringBuilder,
        ByVal размер As Integer) As Integer
    End Function

    Private _чистыйЗаголовок As String = Nothing

    Private ReadOnly _подписанныеДочерние As HashSet(Of Form) = New HashSet(Of Form)()

    Private components As System.ComponentModel.IContainer

    Friend WithEvents MnuTileVToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MnuTileHToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ФормыНаСервToolStripButton As ToolStripButton
    Friend WithEvents UptiTimer As Timer
    Friend WithEvents UptiTimerToolStripTextBox As ToolStripTextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Derived from the menu check mark; no separate flag is kept.
    ''' </summary>
    Friend ReadOnly Property РежимВоВесьЭкран As Boolean
        Get
            Return МнуВоВесьЭкранToolStripMenuItem.Checked
        End Get
    End Property

    Private Enum РежимОкон
        ВоВесьЭкран
        Каскад
        ПлиткаВертикальная
        ПлиткаГоризонтальная
    End Enum

    ''' <summary>
    ''' The check order decides ties: if several items were checked, Каскад wins. If none is
    ''' checked, the result falls back to ВоВесьЭкран.
    ''' </summary>
    Private ReadOnly Property ТекущийРежимОкон As РежимОкон
        Get
            If MnuCascadeToolStripMenuItem.Checked Then Return РежимОкон.Каскад
            If MnuTileVToolStripMenuItem.Checked Then Return РежимОкон.ПлиткаВертикальная
            If MnuTileHToolStripMenuItem.Checked Then Return РежимОкон.ПлиткаГоризонтальная
            Return РежимОкон.ВоВесьЭкран
        End Get
    End Property

    ''' <summary>
    ''' Writing all four check marks from one value keeps exactly one checked. Full-screen maps to
    ''' Nothing so that no automatic arrangement runs in that mode.
    ''' </summary>
    Private Sub ОтметитьРежимОкон(ByVal режим As РежимОкон)
        МнуВоВесьЭкранToolStripMenuItem.Checked = (режим = РежимОкон.ВоВесьЭкран)
        MnuCascadeToolStripMenuItem.Checked = (режим = РежимОкон.Каскад)
        MnuTileVToolStripMenuItem.Checked = (режим = РежимОкон.ПлиткаВертикальная)
        MnuTileHToolStripMenuItem.Checked = (режим = РежимОкон.ПлиткаГоризонтальная)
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
    ''' True while any child is an account-selection or multiline form; ПрименитьРаскладкуОкон uses
    ''' this to leave the windows alone during such a choice.
    ''' </summary>
    Friend Function ИдётВыборДляМастера() As Boolean
        For Each окно As Form In MdiChildren
            If ЭтоДиалогВыбора(окно) Then Return True
        Next
        Return False
    End Function

    Private Shared Function ЭтоДиалогВыбора(ByVal окно As Form) As Boolean
        Return TypeOf окно Is ВыборСчета OrElse TypeOf окно Is МногострочнаяФорма
    End Function

    ''' <summary>
    ''' Only Normal-state children count, so minimized or maximized ones are ignored, as are the
    ''' excluded form and disposed forms; with no children it returns False.
    ''' </summary>
    Friend Function ЕстьНормальныеДочерние(ByVal исключая As Form) As Boolean
        For Each окно As Form In MdiChildren
            If окно Is исключая Then Continue For
            If окно.IsDisposed Then Continue For
            If окно.WindowState = FormWindowState.Normal Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Size.Empty before the MDI client is known, so callers must handle a zero size.
    ''' </summary>
    Friend ReadOnly Property РабочаяОбластьMDI As Size
        Get
            If _mdiClient Is Nothing Then Return Size.Empty
            Return _mdiClient.ClientSize
        End Get
    End Property

    ''' <summary>
    ''' Priority: saved settings when ФайлНастроек returns values for both keys, then the MDI client
    ''' area if both sides are positive, then the settings' defaults. For example, with nothing
    ''' saved and a client area of 800x600, the result is 800x600.
    ''' </summary>
    Friend Function РазмерДочернегоПоУмолчанию() As Size
        If ФайлНастроек.Прочитать("ШирДочФормы") IsNot Nothing AndAlso
           ФайлНастроек.Прочитать("ВысДочФормы") IsNot Nothing Then
            Return New Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
        End If
        If _mdiClient IsNot Nothing AndAlso _mdiClient.ClientSize.Width > 0 AndAlso _mdiClient.ClientSize.Height > 0 Then
            Return _mdiClient.ClientSize
        End If
        Return New Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
    End Function

    ''' <summary>
    ''' Disposed children are left out, so the snapshot holds only live windows. Windows opened
    ''' later are simply absent from it.
    ''' </summary>
    Friend Function СостоянияДочерних() As Dictionary(Of Form, FormWindowState)
        Dim снимок As New Dictionary(Of Form, FormWindowState)
        For Each окно As Form In MdiChildren
            If Not окно.IsDisposed Then снимок(окно) = окно.WindowState
        Next
        Return снимок
    End Function

    ''' <summary>
    ''' Nothing is accepted as "nothing to restore". Windows disposed since the snapshot are
    ''' skipped, and states already equal are not reassigned, so unchanged windows get no needless
    ''' resize.
    ''' </summary>
    Friend Sub ВосстановитьСостоянияДочерних(ByVal снимок As Dictionary(Of Form, FormWindowState))
        If снимок Is Nothing Then Return
        For Each пара As KeyValuePair(Of Form, FormWindowState) In снимок
            Dim окно As Form = пара.Key
            If окно Is Nothing OrElse окно.IsDisposed Then Continue For
            If окно.WindowState = пара.Value Then Continue For
            окно.WindowState = пара.Value
        Next
    End Sub

    ''' <summary>
    ''' Already-maximized or disposed children are skipped, so only windows that need it change
    ''' state.
    ''' </summary>
    Friend Sub РазвернутьВсеДочерние()
        For Each окно As Form In MdiChildren
            If окно.IsDisposed Then Continue For
            If окно.WindowState = FormWindowState.Maximized Then Continue For
            окно.WindowState = FormWindowState.Maximized
        Next
    End Sub

    ''' <summary>
    ''' Maximized children are set back to Normal first; otherwise one maximized window would fill
    ''' the area and hide the arrangement. Nothing happens in full-screen mode or while a selection
    ''' dialog is open.
    ''' </summary>
    Friend Sub ПрименитьРаскладкуОкон()
        If _текущаяРаскладкаОкон Is Nothing Then Return
        If ИдётВыборДляМастера() Then Return
        For Each окно As Form In MdiChildren
            If окно.WindowState = FormWindowState.Maximized Then
                окно.WindowState = FormWindowState.Normal
            End If
        Next
        LayoutMdi(_текущаяРаскладкаОкон.Value)
    End Sub

    ''' <summary>
    ''' Measures the menu's preferred height while a placeholder item with a blank image of
    ''' ImageScalingSize is present. The height is then fixed with AutoSize off, so it does not
    ''' shrink or grow as items with or without images come and go.
    ''' </summary>
    Private Sub ЗакрепитьВысотуМеню()
        Dim Заглушка As New ToolStripMenuItem() With {
            .Image = New Bitmap(ГлавноеМеню.ImageScalingSize.Width, ГлавноеМеню.ImageScalingSize.Height)}
        ГлавноеМеню.Items.Add(Заглушка)
        Dim Высота As Integer = ГлавноеМеню.PreferredSize.Height
        ГлавноеМеню.Items.Remove(Заглушка)
        Заглушка.Dispose()
        ГлавноеМеню.AutoSize = False
        ГлавноеМеню.Height = Высота
    End Sub

    ''' <summary>
    ''' Styling runs at once. The refresh, the invalidation of the client area with its children,
    ''' and the title correction are queued with BeginInvoke, so they run after the activation has
    ''' finished processing.
    ''' </summary>
    Private Sub Main_MdiChildActivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MdiChildActivate
        ОформитьОкно(ActiveMdiChild)
        BeginInvoke(Sub()
                        If ActiveMdiChild IsNot Nothing Then ActiveMdiChild.Refresh()
                        If _mdiClient IsNot Nothing Then _mdiClient.Invalidate(True)
                        ПоправитьЗаголовокПослеАктивации()
                    End Sub)
        ОбновитьПриАктивации(ActiveMdiChild)
    End Sub

    ''' <summary>
    ''' With no saved left edge, the saved size is placed at the top-left of the working area of the
    ''' monitor under the cursor. Otherwise the monitor whose working area overlaps the saved bounds
    ''' most is chosen.
    ''' </summary>
    Private Function МестоГлавногоОкна() As Rectangle
        Dim Габ As New Rectangle(My.Settings.ЛевГлОкна, My.Settings.ВерхГлОкна,
            My.Settings.ШирГлОкна, My.Settings.ВысГлОкна)
        Dim Монитор As Screen = Nothing
        If ФайлНастроек.Прочитать("ЛевГлОкна") Is Nothing Then
            Монитор = Screen.FromPoint(Windows.Forms.Cursor.Position)
            Габ.Location = Монитор.WorkingArea.Location
        Else
            Dim Лучшая As Long = 0
            For Each Экран As Screen In Screen.AllScreens
                Dim Пересечение As Rectangle = Rectangle.Intersect(Экран.WorkingArea, Габ)
                ' Long keeps width times height from overflowing Integer. A non-overlapping screen
                ' yields an empty intersection and area 0, so it is never chosen.
                Dim Площадь As Long = CLng(Пересечение.Width) * Пересечение.Height
                If Площадь > Лучшая Then
                    Лучшая = Площадь
                    Монитор = Экран
                End If
            Next
            ' Saved bounds that lie on no screen fall back to the monitor under the cursor.
            If Монитор Is Nothing Then
                Монитор = Screen.FromPoint(Windows.Forms.Cursor.Position)
            End If
        End If
        Dim РабочаяОбласть As Rectangle = Монитор.WorkingArea
        Dim Ширина As Integer = Math.Min(Габ.Width, РабочаяОбласть.Width)
        Dim Высота As Integer = Math.Min(Габ.Height, РабочаяОбласть.Height)
        ' Size is capped to the working area, then the position is clamped so the window fits. For
        ' example, with area 0,0,1920x1040 and saved 1800,100,400x300, X becomes Max(0, Min(1800,
        ' 1520)) = 1520 and Y stays 100.
        Return New Rectangle(
            Math.Max(РабочаяОбласть.Left, Math.Min(Габ.X, РабочаяОбласть.Right - Ширина)),
            Math.Max(РабочаяОбласть.Top, Math.Min(Габ.Y, РабочаяОбласть.Bottom - Высота)),
            Ширина, Высота)
    End Function

End Class
