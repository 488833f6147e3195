' Provides a script editor window built on a RichTextBox. It loads and saves RPT text in code page
' 866, colours it with a per-character classifier, marks matching brackets, numbers lines in a
' side panel and draws box lines with the arrow keys. Code that changes selection or formatting
' runs inside a batch (НачатьПакет/ЗакончитьПакет) that stops redraw and restores the scroll
' position, often nested with a suspension of the undo journal so colouring stays out of undo
' history. Typing marks the touched lines and a 400 ms timer recolours them, while whole-text
' colouring rebuilds the content as one RTF string. A shared list of open editors feeds a tab
' strip, and an application message filter ends Alt+digit line navigation when Alt is released.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Partial Public Class РедакторСкриптов

    ' === Сообщения Windows API для оптимизации перерисовки (импорт) =============
    Private Const WM_SETREDRAW As Integer = &HB
    Private Const EM_LINESCROLL As Integer = &HB6
    Private Const EM_GETFIRSTVISIBLELINE As Integer = &HCE
    ''' <summary>
    ''' EM_GETSCROLLPOS and EM_SETSCROLLPOS pass a pixel POINT by reference, which is why the Point
    ''' overload of SendMessage below exists; a batch saves this point and puts it back.
    ''' </summary>
    Private Const EM_GETSCROLLPOS As Integer = &H4DD
    Private Const EM_SETSCROLLPOS As Integer = &H4DE
    Private Const EM_GETOLEINTERFACE As Integer = &H43C

    ''' <summary>
    ''' General overload whose IntPtr result callers convert with ToInt32, as ПерваяВидимаяСтрока
    ''' does for the first visible line.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, wMsg As Integer,
                                        wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Overload that passes a Point by reference. НачатьПакет reads the scroll offset into
    ''' _прокруткаПакета through it, and ЗакончитьПакет writes that offset back.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessageТочка(hWnd As IntPtr, wMsg As Integer,
                                             wParam As IntPtr, ByRef lParam As Point) As IntPtr
    End Function

    ''' <summary>
    ''' Invalidating with a null rectangle covers the whole client area; bErase False skips the
    ''' background erase so the repaint after a batch does not flash.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="InvalidateRect")>
    Private Shared Function InvalidateRect(hWnd As IntPtr, lpRect As IntPtr,
                                           bErase As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Overload with a by-reference IntPtr, used for EM_GETOLEINTERFACE, which writes an interface
    ''' pointer into lParam; ЗаписьОтката releases that pointer itself.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessageУказатель(hWnd As IntPtr, wMsg As Integer,
                                                 wParam As IntPtr, ByRef lParam As IntPtr) As IntPtr
    End Function


    ' ====== КЛАСС И ГЕОМЕТРИЯ ФОРМЫ ============================================

    ''' <summary>
    '''  Текстовый редактор скриптов (формы RPT) с раскраской, номерами строк,
    '''  вкладками редакторов и псевдографическим режимом рисования линий.
    ''' </summary>
    Public Sub New()
        ' The icon is set here and again in Load; the form is shown in the taskbar as an
        ' independent window.
        Text = "Редактор скриптов"
        Icon = ЗначкиОкон.ЗначокРедактора()

        MinimizeBox = True
        MaximizeBox = True
        ShowInTaskbar = True

        ' Геометрия — по режиму главного окна или по настройкам
        If Main.РежимВоВесьЭкран Then
            WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Size = New Size(My.Settings.РедСкрШирина, My.Settings.РедСкрВысота)
        Else
            If My.Settings.РедСкрМаксОкно = 2 Then
                WindowState = FormWindowState.Maximized
            Else
                Size = New Size(My.Settings.РедСкрШирина, My.Settings.РедСкрВысота)
            End If
        End If

        ИнициализироватьРедактор()
        ИнициализироватьКнопки()
        ИнициализироватьСтатус()
        ИнициализироватьВкладки()

        ' Отложенная раскраска правок (~0,4 с)
        AddHandler _таймерРаскраски.Tick, Sub() ДокраситьОтложенное()

        ОбновитьЗаголовок()

        ' Нумерация строк — по настройке
        _показыватьНомера = My.Settings.НомераСтрокРедактора
        ' Only visibility and the button state are set here. The panel width is computed in Load,
        ' because ОбновитьНомера does nothing until the editor handle exists.
        _панельНомеров.Visible = _показыватьНомера
        _кнопкаНомера.Checked = _показыватьНомера
    End Sub

    ''' <summary>
    ''' Applies the saved theme once the form loads, without forcing. ПрименитьТему still recolours
    ''' when the signature or the text colour differs. The line-number width is then measured
    ''' against the real font.
    ''' </summary>
    Private Sub РедакторСкриптов_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = ЗначкиОкон.ЗначокРедактора()
        ПрименитьТему(My.Settings.ТёмнаяТемаРедактора, False)
        ОбновитьНомера(True)
    End Sub



    ' ====== СОСТОЯНИЕ ===========================================================

    Private _заменаТекста As Boolean = False
    ''' <summary>
    ''' Signature of the colours and on/off state last used for colouring. ПрименитьТему compares it
    ''' with a fresh ПодписьРаскраски to decide whether the text must be recoloured.
    ''' </summary>
    Private _подписьРаскраски As String = ""
    Private _путьФайла As String = ""
    ''' <summary>
    ''' Set by any text change except whole-text replacement, and cleared by a successful load or
    ''' write. It drives the " *" mark and the save prompt on close.
    ''' </summary>
    Private _изменён As Boolean = False
    ''' <summary>
    ''' True is insert mode; False is overwrite, which Редактор_KeyPress and ВставитьСимвол apply by
    ''' replacing the next character on the line.
    ''' </summary>
    Private _режимВставки As Boolean = True
    ''' <summary>
    ''' Cleared by every НачатьПакет and restored by the outermost ЗакончитьПакет, so selection and
    ''' text events raised by programmatic edits do not update brackets or schedule recolouring.
    ''' </summary>
    Private _подсветкаАктивна As Boolean = True
    ''' <summary>
    ''' User switch for syntax colouring, separate from _подсветкаАктивна, which only pauses
    ''' reactions during batches.
    ''' </summary>
    Private _подсветкаВключена As Boolean = True
    ''' <summary>
    ''' 0 = off, 1 = single lines, 2 = double lines; F9 cycles through these values in that order.
    ''' </summary>
    Private _режимЛиний As Integer = 0
    ''' <summary>
    ''' Caption used in place of a file name when the text came from ЗагрузитьТекстФормы; it is kept
    ''' empty for files.
    ''' </summary>
    Private _заголовокФормы As String = ""

    ''' <summary>
    ''' Cached line count and first visible line from the last number-panel update; -1 forces the
    ''' first comparison to differ.
    ''' </summary>
    Private _числоСтрокНомеров As Integer = -1
    Private _перваяВидимаяНомеров As Integer = -1
    Private _показыватьНомера As Boolean = True

    Private Const СимволF4 As Char = "·"c
    Private Const СимволF5 As Char = "■"c

    ''' <summary>
    ''' Character positions whose background marks a bracket pair: A is filled first, B second, and
    ''' -1 means nothing is marked.
    ''' </summary>
    Private _отмеченнаяСкобкаA As Integer = -1
    Private _отмеченнаяСкобкаB As Integer = -1

    ''' <summary>
    ''' Name plus modified mark as last shown on the tabs. A change here triggers rebuilding the tab
    ''' strips of every open editor.
    ''' </summary>
    Private _имяВкладки As String = ""

    ''' <summary>
    ''' Shared by all editor windows in opening order. Each window adds itself in
    ''' ИнициализироватьВкладки and removes itself in OnFormClosed, and each tab strip is built from
    ''' this list.
    ''' </summary>
    Private Shared ReadOnly _открытыеРедакторы As New List(Of РедакторСкриптов)

    ''' <summary>Полоса номеров строк слева — без мерцания (DoubleBuffered + ResizeRedraw).</summary>
    Private NotInheritable Class ПолосаНомеров : Inherits Panel
        ''' <summary>
        ''' UserPaint with AllPaintingInWmPaint skips the separate background erase,
        ''' OptimizedDoubleBuffer draws off-screen, and ResizeRedraw repaints the whole panel on
        ''' every resize, so numbers do not flicker while scrolling.
        ''' </summary>
        Public Sub New()
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                        ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub
    End Class


    ' ====== РАСКРАСКА ТЕКСТА ===================================================

    ' Все цвета темы собраны в поля (меняются при переключении темы светлая/тёмная).
    Private _тёмнаяТема As Boolean = False
    ''' <summary>
    ''' Light-theme defaults; ПрименитьТему overwrites all of them, and in the light theme it reads
    ''' the comment and special colours from settings.
    ''' </summary>
    Private _цветФона As Color = Color.White
    Private _цветОсновной As Color = Color.Black
    Private _цветКомментария As Color = Color.Gray
    Private _цветДирективы As Color = Color.Purple
    Private _цветКлючевого As Color = Color.Blue
    Private _цветФункции As Color = Color.Teal
    Private _цветСтроки As Color = Color.Firebrick
    Private _цветВставки As Color = Color.DarkOrange
    Private _цветСпец As Color = Color.Red
    Private _цветПарнойСкобки As Color = Color.Yellow
    Private _цветНомеров As Color = Color.Gray
    Private _цветФонаНомеров As Color = Color.WhiteSmoke

    ' Виды символов — индексы в массиве ЦветаВидов()
    Private Const ВидОсновной As Byte = 0
    ''' <summary>
    ''' Each kind is an index into ЦветаВидов, and in СобратьRtf it becomes colour table slot kind +
    ''' 1, because slot 0 of the RTF table is the automatic colour.
    ''' </summary>
    Private Const ВидКомментарий As Byte = 1
    Private Const ВидДиректива As Byte = 2
    Private Const ВидКлючевое As Byte = 3
    Private Const ВидФункция As Byte = 4
    Private Const ВидСтрока As Byte = 5
    Private Const ВидВставка As Byte = 6
    Private Const ВидСпец As Byte = 7

    ''' <summary>
    ''' Matched case-insensitively against whole words, so "IF", "If" and "if" all colour as
    ''' keywords; words are cut by СимволСлова, so "print.x" is one word and not a keyword.
    ''' </summary>
    Private Shared ReadOnly _ключевыеСлова As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "if", "elseif", "else", "endif", "for", "to", "endfor", "goto", "call", "return",
        "stop", "rewind", "facts", "fact", "array", "search", "printstr", "print"}

    ' Таймер отложенной раскраски — нужен здесь же, чтобы открытие файла мог отключить его.
    Private ReadOnly _таймерРаскраски As New Timer With {.Interval = 400}
    ''' <summary>
    ''' Inclusive range of lines awaiting delayed recolouring; -1 in both means nothing is pending.
    ''' ОтметитьДляРаскраски only widens it.
    ''' </summary>
    Private _раскраситьОт As Integer = -1
    Private _раскраситьДо As Integer = -1

    Private Const СтрокНадНайденным As Integer = 4   ' при длинном переходе строка не у верха
    Private _наборСтроки As String = ""              ' Alt+цифры номера строки
    Private _фильтрAlt As ФильтрОтпусканияAlt        ' ловит отпускание Alt без фокуса

    ''' <summary>Фильтр сообщений: ловит отпускание Alt даже без фокуса редактора.</summary>
    Private NotInheritable Class ФильтрОтпусканияAlt : Implements IMessageFilter
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_SYSKEYUP As Integer = &H105
        Private Const VK_MENU As Integer = &H12

        Private ReadOnly _окно As РедакторСкриптов
        Public Sub New(окно As РедакторСкриптов)
            _окно = окно
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean _
            Implements IMessageFilter.PreFilterMessage
            ' Either message counts as the release, and the check is on the virtual key code of
            ' Alt alone.
            If (m.Msg = WM_SYSKEYUP OrElse m.Msg = WM_KEYUP) AndAlso
               m.WParam.ToInt32() = VK_MENU Then
                ' The filter is application-wide, so it sees the release even when the editor
                ' lacks focus. Navigation is posted with BeginInvoke to run after the filter
                ' returns, and returning True swallows this key-up so no window receives it.
                _окно.BeginInvoke(Sub()
                                      _окно.ЗавершитьНаборСтроки(True)
                                  End Sub)
                Return True
            End If
            Return False
        End Function
    End Class


    ' ====== РЕЖИМ ПАКЕТА ОБНОВЛЕНИЙ ============================================
    Private _глубинаБезОтката As Integer = 0
    ''' <summary>
    ''' Nesting depth of batches, plus the scroll point and active flag saved by the outermost
    ''' НачатьПакет for the matching ЗакончитьПакет.
    ''' </summary>
    Private _глубинаПакета As Integer = 0
    Private _прокруткаПакета As Point
    Private _активнаДоПакета As Boolean

    ''' <summary>Вставка/удаление текста без записи в журнал отката — в пакете правок.</summary>
    Private Sub НачатьБезОтката()
        ' Only the outermost call suspends or resumes the journal, so nested helpers such as
        ' ПодсветитьСтроку inside ВставитьИзБуфера do not resume it too early. Every caller pairs
        ' these calls in Finally blocks.
        _глубинаБезОтката += 1
        If _глубинаБезОтката = 1 Then ЗаписьОтката(tomSuspend)
    End Sub
    Private Sub ЗакончитьБезОтката()
        _глубинаБезОтката -= 1
        If _глубинаБезОтката = 0 Then ЗаписьОтката(tomResume)
    End Sub

    ' Особые значения метода Undo документа TOM: приостановить / возобновить журнал отката.
    ' Метод вызывается через позднее связывание.
    Private Const tomSuspend As Integer = -9999995
    Private Const tomResume As Integer = -9999994

    ''' <summary>
    ''' Asks the control for its OLE interface, wraps the pointer as a runtime-callable object and
    ''' calls Undo with the mode value through late binding. Without a handle, or when no pointer
    ''' comes back, nothing is done.
    ''' </summary>
    Private Sub ЗаписьОтката(режим As Integer)
        If Not _редактор.IsHandleCreated Then Return

        Dim pDisp As IntPtr = IntPtr.Zero
        SendMessageУказатель(_редактор.Handle, EM_GETOLEINTERFACE, IntPtr.Zero, pDisp)
        If pDisp = IntPtr.Zero Then Return

        Try
            Dim docObj As Object =
                Marshal.GetObjectForIUnknown(pDisp)
            Try
                docObj.Undo(режим)
            Finally
                ' The wrapper is released here and the raw pointer in the outer Finally, so the
                ' reference from EM_GETOLEINTERFACE is balanced even if wrapping or the call
                ' throws; a COM error only leaves the journal unchanged.
                Marshal.ReleaseComObject(docObj)
            End Try
        Catch ex As System.Runtime.InteropServices.COMException
            ' ошибка OLE — журнал отката остаётся как есть
        Finally
            Marshal.Release(pDisp)
        End Try
    End Sub

    ''' <summary>
    ''' The outermost call saves the active flag and scroll offset, then turns redraw off with
    ''' WM_SETREDRAW 0. Every level clears _подсветкаАктивна, so selection changes made inside are
    ''' ignored by Редактор_СменаКурсора.
    ''' </summary>
    Private Sub НачатьПакет()
        If _глубинаПакета = 0 Then
            _активнаДоПакета = _подсветкаАктивна
            SendMessageТочка(_редактор.Handle, EM_GETSCROLLPOS, IntPtr.Zero, _прокруткаПакета)
            SendMessage(_редактор.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        End If
        _глубинаПакета += 1
        _подсветкаАктивна = False
    End Sub

    ''' <summary>
    ''' The outermost end puts the scroll offset back before redraw resumes, so Select calls made
    ''' while frozen do not leave the view jumped. It then optionally brings the caret into view,
    ''' repaints, restores the active flag and refreshes the status and numbers. The test uses &lt;=
    ''' 0, so an unmatched extra call still unfreezes.
    ''' </summary>
    Private Sub ЗакончитьПакет(Optional показатьКурсор As Boolean = False)
        _глубинаПакета -= 1
        If _глубинаПакета <= 0 Then
            SendMessageТочка(_редактор.Handle, EM_SETSCROLLPOS, IntPtr.Zero, _прокруткаПакета)
            SendMessage(_редактор.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            If показатьКурсор Then
                ДокрутитьДоКурсора()
            End If
            Try
                ' The fallback to Control.Invalidate covers a failure of the native call.
                InvalidateRect(_редактор.Handle, IntPtr.Zero, False)
            Catch
                _редактор.Invalidate()
            End Try
            _подсветкаАктивна = _активнаДоПакета
            ОбновитьПозицию()
            ОбновитьНомера(False)
        End If
    End Sub

    ''' <summary>
    ''' Brings the caret into view by scrolling whole lines and columns with EM_LINESCROLL, where
    ''' wParam counts columns and lParam counts lines. Example: font height 16, client height 400,
    ''' caret Y 410 gives ceil((410 + 16 − 400) / 16) = 2 lines down.
    ''' </summary>
    Private Sub ДокрутитьДоКурсора()
        Dim поз As Point = _редактор.GetPositionFromCharIndex(_редактор.SelectionStart)
        Dim высота As Integer = Math.Max(1, _редактор.Font.Height)
        Dim ширина As Integer = Math.Max(1, TextRenderer.MeasureText("0", _редактор.Font, Drawing.Size.Empty, TextFormatFlags.NoPadding).Width)
        Dim клиент As Size = _редактор.ClientSize
        Dim строк As Integer = 0
        If поз.Y < 0 Then
            строк = -CInt(Math.Ceiling(-поз.Y / высота))
        ElseIf поз.Y + высота > клиент.Height Then
            строк = CInt(Math.Ceiling((поз.Y + высота - клиент.Height) / высота))
        End If
        ' Horizontal scrolling adds 4 extra columns of margin in the scroll direction. Example:
        ' caret X −30 with character width 8 gives −ceil(3.75) − 4 = −8 columns.
        Dim колонок As Integer = 0
        If поз.X < 0 Then
            колонок = -CInt(Math.Ceiling(-поз.X / ширина)) - 4
        ElseIf поз.X + ширина > клиент.Width Then
            колонок = CInt(Math.Ceiling((поз.X + ширина - клиент.Width) / ширина)) + 4
        End If
        If строк <> 0 OrElse колонок <> 0 Then
            SendMessage(_редактор.Handle, EM_LINESCROLL, New IntPtr(колонок), New IntPtr(строк))
        End If
    End Sub


    ' ====== ИНИЦИАЛИЗАЦИЯ ======================================================

    Private Sub ИнициализироватьСтатус()
        _лблПозиция.Text = "Стр 1 : Кол 1"
        _лблПозиция.Font = New Font(_статус.Font, FontStyle.Bold)
        _лблПозиция.BorderSides = ToolStripStatusLabelBorderSides.All
        _лблПозиция.BorderStyle = Border3DStyle.SunkenOuter
        _лблПозиция.AutoSize = False
        ' The width is fixed from the longest expected text plus 8, so the label does not resize
        ' as it switches between the position and the pending line number.
        _лблПозиция.Width = TextRenderer.MeasureText("Перейти к строке 99999…", _лблПозиция.Font).Width + 8
        _лблПозиция.ToolTipText = "Строка : колонка курсора. Alt+цифры номера строки — переход к строке"
        _лблВставка.Text = "Ins"
        _лблВставка.AutoSize = True
        _лблВставка.BorderSides = ToolStripStatusLabelBorderSides.All
        _лблВставка.BorderStyle = Border3DStyle.SunkenOuter
        _лблЛинии.Text = ""
        _лблЛинии.AutoSize = True
        _лблЛинии.BorderSides = ToolStripStatusLabelBorderSides.All
        _лблЛинии.BorderStyle = Border3DStyle.SunkenOuter
        _лблФайл.Text = "(новый файл)"
        _лблФайл.Spring = True
        _лблФайл.TextAlign = ContentAlignment.MiddleLeft
        _лблКомпиляция.Text = ""
        _лблКомпиляция.AutoSize = True
        _лблКомпиляция.ForeColor = Color.DarkGreen
        _статус.Items.AddRange(New ToolStripItem() {_лблПозиция, _лблВставка, _лблЛинии, _лблФайл, _лблКомпиляция})
        Me.Controls.Add(_статус)
    End Sub

    Private Sub ИнициализироватьКнопки()
        _панельКнопок.GripStyle = ToolStripGripStyle.Hidden
        _панельКнопок.Dock = DockStyle.Bottom
        ' Captions, tooltips and actions are parallel arrays matched by index, so all three must
        ' keep the same length and order. Every action except the F8 one returns focus to the
        ' editor.
        Dim подписи As String() = {"F2 Сохранить", "Ctrl+F7 Открыть", "F4 ·", "F5 ■", "F6 Компиляция", "F7 Поиск", "F8 Выполнить", "F9 Линии"}
        Dim подсказки As String() = {"", "", "Поставить символ · (Alt+250)", "Поставить символ ■ (Alt+254)", "", "", "Выполнить форму на Сервере (G имя + текст формы)", ""}
        Dim действия As Action() = {
            Sub()
                СохранитьФайл()
                _редактор.Focus()
            End Sub,
            Sub()
                ОткрытьФайл()
                _редактор.Focus()
            End Sub,
            Sub()
                ВставитьСимвол(СимволF4)
                _редактор.Focus()
            End Sub,
            Sub()
                ВставитьСимвол(СимволF5)
                _редактор.Focus()
            End Sub,
            Sub()
                КомпилироватьСкрипт()
                _редактор.Focus()
            End Sub,
            Sub()
                НайтиДиалог()
                _редактор.Focus()
            End Sub,
            Sub()
                ВыполнитьСкрипт()
            End Sub,
            Sub()
                ПереключитьРежимЛиний()
                _редактор.Focus()
            End Sub}
        ' A separator follows every button except the last; the separator added after the loop
        ' then divides these buttons from the theme toggle.
        For n As Integer = 0 To подписи.Length - 1
            Dim кнопка As New ToolStripButton(подписи(n))
            кнопка.DisplayStyle = ToolStripItemDisplayStyle.Text
            If подсказки(n) <> "" Then
                кнопка.ToolTipText = подсказки(n)
            End If
            Dim действие As Action = действия(n)
            AddHandler кнопка.Click, Sub(s, ev) действие.Invoke()
            _панельКнопок.Items.Add(кнопка)
            If n < подписи.Length - 1 Then
                _панельКнопок.Items.Add(New ToolStripSeparator())
            End If
        Next
        _панельКнопок.Items.Add(New ToolStripSeparator())
        _кнопкаТема.DisplayStyle = ToolStripItemDisplayStyle.Text
        ' CheckOnClick is off because the checked state is set by ПрименитьТему to match the theme
        ' actually applied.
        _кнопкаТема.CheckOnClick = False
        AddHandler _кнопкаТема.Click, Sub()
                                          ПереключитьТему()
                                          _редактор.Focus()
                                      End Sub
        _панельКнопок.Items.Add(_кнопкаТема)
        _панельКнопок.Items.Add(New ToolStripSeparator())
        _кнопкаНомера.DisplayStyle = ToolStripItemDisplayStyle.Text
        ' CheckOnClick is off because ПереключитьНомераСтрок sets Checked itself from the flag.
        _кнопкаНомера.CheckOnClick = False
        _кнопкаНомера.ToolTipText = "Показывать номера строк слева"
        AddHandler _кнопкаНомера.Click, Sub()
                                            ПереключитьНомераСтрок()
                                            _редактор.Focus()
                                        End Sub
        _панельКнопок.Items.Add(_кнопкаНомера)
        Me.Controls.Add(_панельКнопок)
    End Sub

    Private Sub ИнициализироватьРедактор()
        With _редактор
            .Dock = DockStyle.Fill
            .Font = My.Settings.ШрифтРедактора
            .WordWrap = False
            .ScrollBars = RichTextBoxScrollBars.Both
            .AcceptsTab = True
            .HideSelection = False
            ' Clearing AutoFont and DualFont keeps the control from switching fonts for typed or
            ' pasted characters, so text stays in the editor font that colouring and the RTF
            ' header assume.
            .LanguageOption = .LanguageOption And Not (RichTextBoxLanguageOptions.AutoFont Or RichTextBoxLanguageOptions.DualFont)
        End With
        AddHandler _редактор.SelectionChanged, AddressOf Редактор_СменаКурсора
        AddHandler _редактор.KeyDown, AddressOf Редактор_KeyDown
        AddHandler _редактор.KeyPress, AddressOf Редактор_KeyPress
        AddHandler _редактор.TextChanged, AddressOf Редактор_ТекстИзменён
        ' Vertical scrolling only repaints the numbers, while resizing and font changes also
        ' recompute the panel width.
        AddHandler _редактор.VScroll, Sub() _панельНомеров.Invalidate()
        AddHandler _редактор.Resize, Sub() ОбновитьНомера(True)
        AddHandler _редактор.FontChanged, Sub() ОбновитьНомера(True)
        _панельНомеров.Dock = DockStyle.Left
        _панельНомеров.Width = 44
        AddHandler _панельНомеров.Paint, AddressOf ПанельНомеров_Paint
        Me.Controls.Add(_редактор)
        Me.Controls.Add(_панельНомеров)
    End Sub


    ' ====== НОМЕРА СТРОК ========================================================

    Private Sub ПанельНомеров_Paint(sender As Object, e As PaintEventArgs)
        ' The first visible line comes from the character at client point (1,1). Numbers are drawn
        ' right-aligned in the panel width minus 5, one per line, until a line has no start index
        ' or its top lies below the client height; Return leaves the loop and the Using blocks
        ' still dispose the brush and format.
        If _показыватьНомера Then
            e.Graphics.Clear(_цветФонаНомеров)
            If _редактор.TextLength <> 0 Then
                Dim первая As Integer = _редактор.GetLineFromCharIndex(_редактор.GetCharIndexFromPosition(New Point(1, 1)))
                Dim высота As Integer = _редактор.ClientSize.Height
                Using кисть As New SolidBrush(_цветНомеров)
                    Using формат As New StringFormat()
                        формат.Alignment = StringAlignment.Far
                        For строка As Integer = первая To КолвоСтрок() - 1
                            Dim индекс As Integer = _редактор.GetFirstCharIndexFromLine(строка)
                            If индекс < 0 Then Return
                            Dim точка As Point = _редактор.GetPositionFromCharIndex(индекс)
                            If точка.Y > высота Then Return
                            ' Lines are 0-based, so line index 0 is labelled "1".
                            e.Graphics.DrawString(CStr(строка + 1), _редактор.Font, кисть,
                                New RectangleF(0.0F, точка.Y, _панельНомеров.Width - 5, _редактор.Font.Height + 2), формат)
                        Next
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unless forced, the panel is resized and repainted only when the line count or first visible
    ''' line changed. Width fits at least three digits: 50 lines measure "000", 1000 lines measure
    ''' "0000", and 10 pixels of padding are added.
    ''' </summary>
    Private Sub ОбновитьНомера(Optional всегда As Boolean = True)
        If _показыватьНомера AndAlso _редактор.IsHandleCreated Then
            Dim строк As Integer = КолвоСтрок()
            Dim первая As Integer = ПерваяВидимаяСтрока()
            If всегда OrElse строк <> _числоСтрокНомеров OrElse первая <> _перваяВидимаяНомеров Then
                _числоСтрокНомеров = строк
                _перваяВидимаяНомеров = первая
                Dim цифр As Integer = Math.Max(3, CStr(строк).Length)
                Dim ширина As Integer = TextRenderer.MeasureText(New String("0"c, цифр), _редактор.Font).Width + 10
                If _панельНомеров.Width <> ширина Then
                    _панельНомеров.Width = ширина
                End If
                _панельНомеров.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>Первая видимая строка (под Mono SendMessage отвечает 0).</summary>
    Private Function ПерваяВидимаяСтрока() As Integer
        Return SendMessage(_редактор.Handle, EM_GETFIRSTVISIBLELINE, IntPtr.Zero, IntPtr.Zero).ToInt32()
    End Function

    ''' <summary>
    ''' The line of the last index plus one, so empty text counts as one line and text ending in a
    ''' line break counts the empty line after it.
    ''' </summary>
    Private Function КолвоСтрок() As Integer
        Return _редактор.GetLineFromCharIndex(_редактор.TextLength) + 1
    End Function

    Private Function ТекстСтроки(номер As Integer) As String
        If номер < 0 Then Return ""
        Dim начало As Integer = _редактор.GetFirstCharIndexFromLine(номер)
        If начало < 0 Then Return ""
        Dim текст As String = _редактор.Text
        Dim следующая As Integer = _редактор.GetFirstCharIndexFromLine(номер + 1)
        Dim конец As Integer = If(следующая < 0, текст.Length, следующая - 1)
        конец = Math.Min(конец, текст.Length)
        If конец <= начало Then Return ""
        Return текст.Substring(начало, конец - начало)
    End Function

    ''' <summary>
    ''' The choice is saved to settings at once; numbers are recomputed only when turning them on,
    ''' since a hidden panel needs no width.
    ''' </summary>
    Public Sub ПереключитьНомераСтрок()
        _показыватьНомера = Not _показыватьНомера
        _панельНомеров.Visible = _показыватьНомера
        _кнопкаНомера.Checked = _показыватьНомера
        My.Settings.НомераСтрокРедактора = _показыватьНомера
        My.Settings.Save()
        If _показыватьНомера Then
            ОбновитьНомера(True)
        End If
    End Sub


    ' ====== ТЕМЫ: светлая ↔ тёмная ===============================================

    ''' <summary>Собирает цвета светлой или тёмной темы и перекрашивает текст при их изменении.</summary>
    Public Sub ПрименитьТему(тёмная As Boolean, Optional принудительно As Boolean = False)
        ' Fills every colour field for the chosen theme, then applies background and foreground to
        ' the editor and panel.
        _тёмнаяТема = тёмная
        If тёмная Then
            _цветФона = Color.FromArgb(30, 30, 30)
            _цветОсновной = Color.Gainsboro
            _цветКомментария = Color.FromArgb(140, 140, 140)
            _цветДирективы = Color.FromArgb(216, 160, 223)
            _цветКлючевого = Color.FromArgb(86, 156, 214)
            _цветФункции = Color.FromArgb(78, 201, 176)
            _цветСтроки = Color.FromArgb(206, 145, 120)
            _цветВставки = Color.FromArgb(220, 190, 110)
            _цветСпец = Color.FromArgb(240, 130, 130)
            _цветПарнойСкобки = Color.FromArgb(95, 95, 55)
            _цветНомеров = Color.FromArgb(130, 130, 130)
            _цветФонаНомеров = Color.FromArgb(45, 45, 45)
        Else
            _цветФона = Color.White
            _цветОсновной = Color.Black
            _цветКомментария = My.Settings.ЦветКомментария
            _цветДирективы = Color.Purple
            _цветКлючевого = Color.Blue
            _цветФункции = Color.Teal
            _цветСтроки = Color.Firebrick
            _цветВставки = Color.DarkOrange
            _цветСпец = My.Settings.ЦветСинтаксиса
            _цветПарнойСкобки = Color.Yellow
            _цветНомеров = Color.Gray
            _цветФонаНомеров = Color.WhiteSmoke
        End If
        ' A new ForeColor recolours the whole text (so does the one «Оформление» sets when the window
        ' is activated again), so the colouring is then made again.
        Dim текстПерекрашен As Boolean = _редактор.ForeColor <> _цветОсновной
        _редактор.BackColor = _цветФона
        _редактор.ForeColor = _цветОсновной
        _панельНомеров.BackColor = _цветФонаНомеров
        _кнопкаТема.Checked = тёмная
        _кнопкаТема.ToolTipText = If(тёмная, "Тёмная тема (нажмите — светлая)", "Светлая тема (нажмите — тёмная)")
        ' Settings are written only when the stored value differs, so reapplying the same theme
        ' does not save.
        If My.Settings.ТёмнаяТемаРедактора <> тёмная Then
            My.Settings.ТёмнаяТемаРедактора = тёмная
            My.Settings.Save()
        End If
        _панельНомеров.Invalidate()
        ' The light theme reads comment and special colours from settings. The signature
        ' comparison recolours only when some colour or the on/off state differs, or the text lost
        ' its colours.
        If принудительно OrElse текстПерекрашен OrElse ПодписьРаскраски() <> _подписьРаскраски Then
            ' With colouring switched off, a theme change still resets all text to the new base
            ' colours through СброситьРаскраску.
            If _подсветкаВключена Then
                ПодсветитьВсе()
            Else
                СброситьРаскраску()
            End If
        End If
    End Sub

    ' Подпись текущих цветов раскраски: при её изменении текст перекрашивается.
    Private Function ПодписьРаскраски() As String
        ' Joins the ARGB values of the eight kind colours, the background, the error background
        ' and the on/off flag with commas; any differing item makes the whole string differ.
        Dim список As New List(Of String)
        For Each цвет As Color In ЦветаВидов()
            список.Add(цвет.ToArgb().ToString)
        Next
        список.Add(_цветФона.ToArgb().ToString)
        список.Add(ЦветФонаОшибки.ToArgb().ToString)
        список.Add(_подсветкаВключена.ToString)
        Return String.Join(",", список)
    End Function

    ''' <summary>
    ''' Read from settings on each access, so a changed setting shows in the next signature and
    ''' colouring.
    ''' </summary>
    Private ReadOnly Property ЦветФонаОшибки As Color
        Get
            Return My.Settings.ЦветФонаОшибки
        End Get
    End Property

    ''' <summary>
    ''' Order must match the Вид constants, because kinds index this array and СобратьRtf numbers
    ''' its colour table from it.
    ''' </summary>
    Private Function ЦветаВидов() As Color()
        Return New Color() {_цветОсновной, _цветКомментария, _цветДирективы, _цветКлючевого,
                            _цветФункции, _цветСтроки, _цветВставки, _цветСпец}
    End Function

    ''' <summary>Переключение темы: кнопка «Тема» в панели инструментов.</summary>
    Public Sub ПереключитьТему()
        ПрименитьТему(Not _тёмнаяТема, False)
    End Sub

    ''' <summary>Сейчас активна тёмная палитра?</summary>
    Public ReadOnly Property ТёмнаяТема As Boolean
        Get
            Return _тёмнаяТема
        End Get
    End Property

    ''' <summary>Возвращает текст к базовому фону с основным цветом, снимая раскраску.</summary>
    Private Sub СброситьРаскраску()
        НачатьПакет()
        НачатьБезОтката()
        Try
            ' Recolours the whole text inside a batch and outside undo, then returns the caret to
            ' its old position, clamped to the text, with an empty selection.
            Dim поз As Integer = _редактор.SelectionStart
            _редактор.SelectAll()
            _редактор.SelectionColor = _цветОсновной
            _редактор.SelectionBackColor = _цветФона
            _редактор.SelectionStart = Math.Min(поз, _редактор.TextLength)
            _редактор.SelectionLength = 0
        Finally
            ЗакончитьБезОтката()
            ЗакончитьПакет(False)
        End Try
        ' The signature is recorded so the next ПрименитьТему can tell nothing changed.
        _подписьРаскраски = ПодписьРаскраски()
    End Sub


    ' ====== КЛАВИАТУРА ===========================================================

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Alt+digit collects a line number only when Alt is the sole modifier. Bit 30 of lParam is
        ' the previous key state, so auto-repeat is ignored and holding Alt+7 adds one "7". The
        ' digit is '0' plus the offset from Keys.D0. The key is consumed even on repeats.
        If (keyData And Keys.Modifiers) = Keys.Alt Then
            Dim клавиша As Keys = keyData And Keys.KeyCode
            If клавиша >= Keys.D0 AndAlso клавиша <= Keys.D9 Then
                If (msg.LParam.ToInt64() And &H40000000L) = 0L Then
                    НабратьЦифруСтроки(ChrW(AscW("0"c) + (клавиша - Keys.D0)))
                End If
                Return True
            End If
        End If
        ' These keys are taken before the control sees them, so its own undo and paste do not run:
        ' the editor's versions recolour after undo and strip formatting from pasted text. Escape
        ' closes the window, and OnFormClosing may still cancel that close.
        Select Case keyData
            Case Keys.Control Or Keys.Z
                ОткатПравки(False)
                Return True
            Case Keys.Control Or Keys.Y, Keys.Control Or Keys.Shift Or Keys.Z
                ОткатПравки(True)
                Return True
            Case Keys.F2
                СохранитьФайл()
                Return True
            Case Keys.Control Or Keys.F7
                ОткрытьФайл()
                Return True
            Case Keys.F6
                КомпилироватьСкрипт()
                Return True
            Case Keys.F7
                НайтиДальше(False)
                Return True
            Case Keys.Shift Or Keys.F7
                НайтиДальше(False)
                Return True
            Case Keys.F4
                ВставитьСимвол(СимволF4)
                Return True
            Case Keys.F5
                ВставитьСимвол(СимволF5)
                Return True
            Case Keys.F8
                ВыполнитьСкрипт()
                Return True
            Case Keys.F9
                ПереключитьРежимЛиний()
                Return True
            Case Keys.Control Or Keys.T
                ПереключитьТему()
                Return True
            Case Keys.Shift Or Keys.Insert, Keys.Control Or Keys.V
                ВставитьИзБуфера()
                Return True
            Case Keys.Escape
                Close()
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' Plain Insert toggles the editor's own overwrite flag and is marked handled so the control
    ''' does not switch modes as well. In line mode, arrows without Shift or Ctrl draw instead of
    ''' moving, passing the direction bits 1 up, 4 down, 8 left, 2 right; Shift+arrows still select.
    ''' </summary>
    Private Sub Редактор_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Insert AndAlso Not e.Control AndAlso Not e.Shift Then
            _режимВставки = Not _режимВставки
            _лблВставка.Text = If(_режимВставки, "Ins", "Ovr")
            e.Handled = True
            Return
        End If
        If _режимЛиний <> 0 AndAlso Not e.Shift AndAlso Not e.Control Then
            Select Case e.KeyCode
                Case Keys.Up
                    РисоватьЛинию(1)
                    e.Handled = True
                Case Keys.Down
                    РисоватьЛинию(4)
                    e.Handled = True
                Case Keys.Left
                    РисоватьЛинию(8)
                    e.Handled = True
                Case Keys.Right
                    РисоватьЛинию(2)
                    e.Handled = True
            End Select
        End If
    End Sub

    Private Sub Редактор_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Overwrite is emulated by selecting the next character, so the typed one replaces it.
        ' Example: "abc" with the caret at 1, typing X gives "aXc". At or past the line end
        ' nothing is selected, so the line break is not overwritten; control characters and
        ' existing selections are left to normal handling.
        If Not _режимВставки AndAlso Not Char.IsControl(e.KeyChar) AndAlso _редактор.SelectionLength <= 0 Then
            Dim поз As Integer = _редактор.SelectionStart
            If поз < _редактор.TextLength Then
                Dim строка As Integer = _редактор.GetLineFromCharIndex(поз)
                Dim конецСтроки As Integer = _редактор.GetFirstCharIndexFromLine(строка) + ТекстСтроки(строка).Length
                If поз < конецСтроки Then
                    _редактор.SelectionLength = 1
                End If
            End If
        End If
    End Sub


    ' ====== ВСТАВКА СИМВОЛА ===============================================

    Private Sub ВставитьСимвол(символ As Char)
        ' Uses the same overwrite rule as typing, then inserts through ВставитьСШрифтом so the
        ' symbol takes the editor font rather than the formatting around it.
        If Not _редактор.ReadOnly Then
            Dim поз As Integer = _редактор.SelectionStart
            Dim длина As Integer = _редактор.SelectionLength
            If длина = 0 AndAlso Not _режимВставки Then
                Dim строка As Integer = _редактор.GetLineFromCharIndex(поз)
                If поз < _редактор.GetFirstCharIndexFromLine(строка) + ТекстСтроки(строка).Length Then
                    длина = 1
                End If
            End If
            ВставитьСШрифтом(поз, длина, символ.ToString())
        End If
    End Sub

    ''' <summary>Вставка текста из буфера обмена основным шрифтом с раскраской вставленных строк.</summary>
    Private Sub ВставитьИзБуфера()
        If Not _редактор.ReadOnly AndAlso Clipboard.ContainsText() Then
            ' Line endings are reduced to LF, the single break character the control keeps, so the
            ' inserted length equals текст.Length and the span computed below covers exactly the
            ' pasted text.
            Dim текст As String = Clipboard.GetText().Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim перваяСтрока As Integer = _редактор.GetLineFromCharIndex(_редактор.SelectionStart)
            НачатьПакет()
            Try
                Dim начало As Integer = _редактор.SelectionStart
                _редактор.SelectedText = текст
                Dim конец As Integer = Math.Min(начало + текст.Length, _редактор.TextLength)
                НачатьБезОтката()
                Try
                    If конец > начало Then
                        _редактор.Select(начало, конец - начало)
                        _редактор.SelectionFont = _редактор.Font
                        _редактор.SelectionColor = _цветОсновной
                        _редактор.SelectionBackColor = _цветФона
                    End If
                    _редактор.Select(конец, 0)
                    If _подсветкаВключена Then
                        For строка As Integer = перваяСтрока To _редактор.GetLineFromCharIndex(конец)
                            ПодсветитьСтроку(строка, Nothing)
                        Next
                    End If
                Finally
                    ЗакончитьБезОтката()
                End Try
            Finally
                ЗакончитьПакет(True)
            End Try
        End If
    End Sub


    ' ====== КУРСОР И ПАРНЫЕ СКОБКИ ===============================================

    Private Sub Редактор_СменаКурсора(sender As Object, e As EventArgs)
        ' Inside a batch this handler does nothing, so the selection changes made while colouring
        ' do not start bracket marking again.
        If _подсветкаАктивна Then
            ОбновитьПозицию()
            ОтметитьПаруСкобок()
            ОбновитьНомера(False)
        End If
    End Sub

    ''' <summary>
    ''' Column is the offset from the line start plus one. While Alt digits are being collected, the
    ''' label shows the pending number instead.
    ''' </summary>
    Private Sub ОбновитьПозицию()
        If _редактор.IsHandleCreated Then
            Dim строка As Integer = _редактор.GetLineFromCharIndex(_редактор.SelectionStart) + 1
            Dim начало As Integer = _редактор.GetFirstCharIndexFromLine(строка - 1)
            Dim кол As Integer = _редактор.SelectionStart - начало + 1
            Dim текст As String = If(_наборСтроки <> "",
                                     "Перейти к строке " & _наборСтроки & "…",
                                     "Стр " & CStr(строка) & " : Кол " & CStr(кол))
            If _лблПозиция.Text <> текст Then
                _лблПозиция.Text = текст
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works only with an empty selection. The character before the caret is tried first, then the
    ''' one after. A batch is opened only when an old mark must be cleared or a new pair marked.
    ''' Example: "(a[b])" with the caret at 6 takes ")" at 5 and finds its partner at 0.
    ''' </summary>
    Private Sub ОтметитьПаруСкобок()
        If _подсветкаВключена AndAlso _подсветкаАктивна Then
            Dim пара As Integer = -1
            Dim скобка As Integer = -1
            If _редактор.SelectionLength = 0 AndAlso _редактор.TextLength > 0 Then
                Dim текст As String = _редактор.Text
                Dim поз As Integer = _редактор.SelectionStart
                If поз > 0 AndAlso поз <= текст.Length AndAlso ЭтоСкобка(текст(поз - 1)) Then
                    скобка = поз - 1
                ElseIf поз < текст.Length AndAlso ЭтоСкобка(текст(поз)) Then
                    скобка = поз
                End If
                If скобка >= 0 Then
                    пара = НайтиПарнуюСкобку(текст, скобка, текст(скобка))
                End If
            End If
            If _отмеченнаяСкобкаA >= 0 OrElse пара >= 0 Then
                НачатьПакет()
                НачатьБезОтката()
                Try
                    СнятьОтметкиСкобок()
                    If пара >= 0 Then
                        ОтметитьСкобку(скобка)
                        ОтметитьСкобку(пара)
                    End If
                Finally
                    ЗакончитьБезОтката()
                    ЗакончитьПакет(False)
                End Try
            End If
        End If
    End Sub

    Private Shared Function ЭтоСкобка(с As Char) As Boolean
        Return с = "("c OrElse с = ")"c OrElse с = "["c OrElse с = "]"c
    End Function

    ''' <summary>
    ''' Counts depth only for the bracket kind found, so the other kind is ignored, and scans at
    ''' most 20000 characters in one direction; -1 means no partner. Text is scanned as plain
    ''' characters, so brackets inside quotes count too.
    ''' </summary>
    Private Shared Function НайтиПарнуюСкобку(текст As String, позСкобки As Integer, скобка As Char) As Integer
        Dim вперёд As Boolean = скобка = "("c OrElse скобка = "["c
        Dim открыв As Char = If(вперёд, скобка, If(скобка = ")"c, "("c, "["c))
        Dim закрыв As Char = If(вперёд, If(скобка = "("c, ")"c, "]"c), скобка)
        Dim глубина As Integer = 0
        If вперёд Then
            Dim i As Integer = позСкобки
            Do While i < текст.Length AndAlso i < позСкобки + 20000
                If текст(i) = открыв Then
                    глубина += 1
                ElseIf текст(i) = закрыв Then
                    глубина -= 1
                    If глубина = 0 Then Return i
                End If
                i += 1
            Loop
        Else
            Dim i As Integer = позСкобки
            Do While i >= 0 AndAlso i > позСкобки - 20000
                If текст(i) = закрыв Then
                    глубина += 1
                ElseIf текст(i) = открыв Then
                    глубина -= 1
                    If глубина = 0 Then Return i
                End If
                i -= 1
            Loop
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Paints one bracket background outside the selection and restores the selection. The first
    ''' mark goes to A and the next to B, so СнятьОтметкиСкобок must clear both before a new pair.
    ''' </summary>
    Private Sub ОтметитьСкобку(позиция As Integer)
        НачатьПакет()
        Dim выделНачало As Integer = _редактор.SelectionStart
        Dim выделДлина As Integer = _редактор.SelectionLength
        Try
            _редактор.Select(позиция, 1)
            _редактор.SelectionBackColor = _цветПарнойСкобки
        Finally
            _редактор.SelectionStart = выделНачало
            _редактор.SelectionLength = выделДлина
            ЗакончитьПакет(False)
        End Try
        If _отмеченнаяСкобкаA < 0 Then
            _отмеченнаяСкобкаA = позиция
        Else
            _отмеченнаяСкобкаB = позиция
        End If
    End Sub

    ''' <summary>
    ''' Restores each marked bracket to the error background when it lies on the error line,
    ''' otherwise to the theme background. Positions past the current text end are skipped, because
    ''' the text may have shrunk since marking.
    ''' </summary>
    Private Sub СнятьОтметкиСкобок()
        If _отмеченнаяСкобкаA >= 0 Then
            НачатьПакет()
            Dim выделНачало As Integer = _редактор.SelectionStart
            Dim выделДлина As Integer = _редактор.SelectionLength
            Try
                For Each поз As Integer In New Integer() {_отмеченнаяСкобкаA, _отмеченнаяСкобкаB}
                    If поз >= 0 AndAlso поз < _редактор.TextLength Then
                        _редактор.Select(поз, 1)
                        Dim строка As Integer = _редактор.GetLineFromCharIndex(поз)
                        _редактор.SelectionBackColor = If(_флагОшибки AndAlso строка = _строкаОшибки, ЦветФонаОшибки, _цветФона)
                    End If
                Next
            Finally
                _редактор.SelectionStart = выделНачало
                _редактор.SelectionLength = выделДлина
                ЗакончитьПакет(False)
            End Try
            _отмеченнаяСкобкаA = -1
            _отмеченнаяСкобкаB = -1
        End If
    End Sub


    ' ====== ЗАГОЛОВОК И ВКЛАДКИ ================================================

    Private Sub ОбновитьЗаголовок()
        ' The name is the file name, else the form caption, else "(новый файл)"; " *" marks
        ' unsaved changes. Labels and caption are set only when they differ, and all tab strips
        ' are rebuilt only when this window's tab text changes.
        Dim имя As String = If(_путьФайла = "",
                               If(_заголовокФормы = "", "(новый файл)", _заголовокФормы),
                               Path.GetFileName(_путьФайла))
        Dim отметка As String = If(_изменён, " *", "")
        If _лблФайл.Text <> имя & отметка Then
            _лблФайл.Text = имя & отметка
        End If
        Dim заголовок As String = "Редактор скриптов — " & имя & отметка
        If Text <> заголовок Then
            Text = заголовок
        End If
        If _имяВкладки <> имя & отметка Then
            _имяВкладки = имя & отметка
            ОбновитьВсеВкладки()
        End If
    End Sub

    ''' <summary>
    ''' Registers the window in the shared list; its tab appears the next time strips are rebuilt,
    ''' for example by ОбновитьЗаголовок in the constructor.
    ''' </summary>
    Private Sub ИнициализироватьВкладки()
        _панельВкладок.GripStyle = ToolStripGripStyle.Hidden
        _панельВкладок.Dock = DockStyle.Top
        _панельВкладок.CanOverflow = True
        Me.Controls.Add(_панельВкладок)
        _открытыеРедакторы.Add(Me)
    End Sub

    Private Shared Sub ОбновитьВсеВкладки()
        ' A snapshot is iterated because windows may be added or removed while strips rebuild, and
        ' disposed windows are skipped.
        For Each редактор As РедакторСкриптов In _открытыеРедакторы.ToArray()
            If Not редактор.IsDisposed Then
                редактор.ОбновитьВкладки()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the strip from the shared list, with the current window's button checked and bold
    ''' and its tooltip showing the path. The old items are disposed only after the new ones are in
    ''' place.
    ''' </summary>
    Private Sub ОбновитьВкладки()
        Dim старые As ToolStripItem() = _панельВкладок.Items.Cast(Of ToolStripItem)().ToArray()
        _панельВкладок.SuspendLayout()
        _панельВкладок.Items.Clear()
        For Each редактор As РедакторСкриптов In _открытыеРедакторы
            If Not редактор.IsDisposed Then
                Dim кнопка As New КнопкаПереключатель(If(редактор._имяВкладки = "", "(новый файл)", редактор._имяВкладки)) With {
                    .Checked = редактор Is Me,
                    .ToolTipText = If(редактор._путьФайла = "", "Файл ещё не сохранён", редактор._путьФайла)}
                If редактор Is Me Then
                    кнопка.Font = New Font(_панельВкладок.Font, FontStyle.Bold)
                End If
                AddHandler кнопка.Click, Sub(s, ev) редактор.ПоказатьОкно()
                _панельВкладок.Items.Add(кнопка)
            End If
        Next
        _панельВкладок.ResumeLayout()
        For Each элемент As ToolStripItem In старые
            элемент.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Restores a minimized window before activating it, then focuses the text.
    ''' </summary>
    Private Sub ПоказатьОкно()
        If WindowState = FormWindowState.Minimized Then
            WindowState = FormWindowState.Normal
        End If
        Activate()
        _редактор.Focus()
    End Sub


    ' ====== ЗАКРЫТИЕ ОКНА ======================================================

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Снимаем фильтр Alt, останавливаем таймер раскраски и убираем вкладку окна.
        ЗавершитьНаборСтроки(False)
        ' Ending digit entry first removes the application filter, which holds a reference to this
        ' window. The timer is disposed so no delayed colouring runs on a closed form, and the
        ' remaining windows rebuild their tabs without this one.
        _таймерРаскраски.Dispose()
        _открытыеРедакторы.Remove(Me)
        ОбновитьВсеВкладки()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Returns True when closing must be cancelled. Yes saves and cancels only if the text is still
    ''' modified, for example when the save dialog was dismissed; No allows closing; Cancel or
    ''' closing the box cancels.
    ''' </summary>
    Private Function ЕстьНесохранённые() As Boolean
        If Not _изменён Then Return False
        Dim имя As String = If(_путьФайла = "", "(новый файл)", Path.GetFileName(_путьФайла))
        Select Case MessageBox.Show("""" & имя & """" & Environment.NewLine & "Файл изменён. Сохранить перед закрытием?",
                                    "Редактор скриптов", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                СохранитьФайл()
                Return _изменён
            Case DialogResult.No
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The window state is always stored as a byte, but the size only in Normal state, so a
    ''' maximized close keeps the last normal size.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If ЕстьНесохранённые() Then
            e.Cancel = True
            Return
        End If
        My.Settings.РедСкрМаксОкно = CByte(WindowState)
        If WindowState = FormWindowState.Normal Then
            My.Settings.РедСкрВысота = Size.Height
            My.Settings.РедСкрШирина = Size.Width
        End If
        My.Settings.Save()
        MyBase.OnFormClosing(e)
    End Sub


    ' ====== СВОЙСТВА ===========================================================

    Public ReadOnly Property ПутьФайла As String
        Get
            Return _путьФайла
        End Get
    End Property

    ''' <summary>
    ''' True only for an editor never given a file, a form text or any typing.
    ''' </summary>
    Public ReadOnly Property Пустой As Boolean
        Get
            Return _путьФайла = "" AndAlso _заголовокФормы = "" AndAlso Not _изменён AndAlso _редактор.TextLength = 0
        End Get
    End Property

    ''' <summary>Включена ли раскраска синтаксиса.</summary>
    Public ReadOnly Property ПодсветкаВключена As Boolean
        Get
            Return _подсветкаВключена
        End Get
    End Property

    ''' <summary>Включён ли псевдографический режим рисования линий.</summary>
    Public ReadOnly Property РежимЛиний As Boolean
        Get
            Return _режимЛиний <> 0
        End Get
    End Property

    ' ====== ОТКРЫТИЕ / СОХРАНЕНИЕ ==============================================

    Public Sub ОткрытьФайл()
        ' Each chosen file goes to Main together with this window; a cancelled dialog returns an
        ' empty array and nothing happens.
        For Each путь As String In ВыбратьФайлы(Me, _путьФайла)
            Main.ОткрытьФайлВРедакторе(путь, Me)
        Next
    End Sub

    ''' <summary>Диалог выбора файлов скриптов. Если выбор отменён — возвращает пустой массив.</summary>
    Public Shared Function ВыбратьФайлы(владелец As IWin32Window,
                                        текущийФайл As String) As String()
        Using диалог As New OpenFileDialog()
            диалог.Filter = "Скрипты RPT (*.rpt;*.txt)|*.rpt;*.txt|Все файлы (*.*)|*.*"
            диалог.FilterIndex = 1
            диалог.Multiselect = True
            диалог.RestoreDirectory = True
            диалог.InitialDirectory = If(String.IsNullOrEmpty(текущийФайл), ФайлНастроек.РабочийКаталог, Path.GetDirectoryName(текущийФайл))
            If диалог.ShowDialog(владелец) <> DialogResult.OK Then
                Return New String() {}
            End If
            Return диалог.FileNames
        End Using
    End Function

    Public Sub СохранитьФайл()
        СохранитьКак()
    End Sub

    ''' <summary>
    ''' Always asks for a name, proposing the current one or "noname.rpt", and writes only on OK.
    ''' </summary>
    Public Sub СохранитьКак()
        Using диалог As New SaveFileDialog()
            диалог.Filter = "Скрипты RPT (*.rpt)|*.rpt|Текстовые файлы (*.txt)|*.txt|Все файлы (*.*)|*.*"
            диалог.FilterIndex = 1
            диалог.RestoreDirectory = True
            If _путьФайла <> "" Then
                диалог.InitialDirectory = Path.GetDirectoryName(_путьФайла)
                диалог.FileName = Path.GetFileName(_путьФайла)
            Else
                диалог.InitialDirectory = ФайлНастроек.РабочийКаталог
                диалог.FileName = "noname.rpt"
            End If
            If диалог.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            ЗаписатьВФайл(диалог.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Saves first, through the dialog when there is no path or directly when there are changes.
    ''' The request is sent only if nothing is left unsaved, so cancelling the dialog or the
    ''' long-line prompt stops compilation.
    ''' </summary>
    Public Sub КомпилироватьСкрипт()
        If _путьФайла = "" Then
            СохранитьКак()
            If _путьФайла = "" Then
                Return
            End If
        ElseIf _изменён Then
            ЗаписатьВФайл(_путьФайла)
        End If
        If Not _изменён Then
            ЗапросыКСерверуФорма.ЗапросОтвет("W FORM", "")
        End If
    End Sub

    Public Sub ВыполнитьСкрипт()
        ' The name is the file name without extension, or "F" plus the window handle number for
        ' unsaved text. The last empty element from Lines is dropped: "A" + LF + "B" + LF gives
        ' {"A","B",""} and sends two lines. Empty text sends nothing.
        Dim имя As String = If(_путьФайла = "", "F" & Me.Handle.ToInt32().ToString(), Path.GetFileNameWithoutExtension(_путьФайла))
        Dim строки As New List(Of String)(_редактор.Lines)
        If строки.Count > 0 AndAlso строки(строки.Count - 1) = "" Then
            строки.RemoveAt(строки.Count - 1)
        End If
        If строки.Count <> 0 Then
            ФормыНаКлиенте.ВыполнитьТекстФормы(имя, строки)
        End If
    End Sub

    ' ====== ШАБЛОНЫ PROTO =====================================================

    ''' <summary>Шаблоны PROTO — строки с аргументами функций, полученные с сервера
    ''' по запросу R PROTO. Читаются один раз и кэшируются.</summary>
    Private Shared _кэшШаблонов As List(Of String) = Nothing

    ''' <summary>
    ''' The list is shared by all editors and loaded on first use. A failed load leaves it Nothing,
    ''' so the next call tries again while this one shows an orange notice in the status bar.
    ''' </summary>
    Public Sub ПоказатьШаблоны()
        If _кэшШаблонов Is Nothing Then
            _кэшШаблонов = ЗагрузитьШаблоны()
        End If
        If _кэшШаблонов Is Nothing OrElse _кэшШаблонов.Count = 0 Then
            _лблКомпиляция.Text = "Шаблоны PROTO недоступны"
            _лблКомпиляция.ForeColor = Color.DarkOrange
            Return
        End If
        ПоказатьСписокШаблонов(_кэшШаблонов)
    End Sub

    ''' <summary>
    ''' Element 0 of the reply is skipped and an element 1 starting with "E-" means failure. Kept
    ''' lines are non-blank, do not start with "*" and contain "%"; they are split on "%", trimmed,
    ''' must give 1 to 16 parts, and a repeated first part is dropped. Any exception yields Nothing.
    ''' </summary>
    Private Shared Function ЗагрузитьШаблоны() As List(Of String)
        Try
            Dim ответ As List(Of String) = МодульФункций.Запрос_Ответ("R PROTO", True, "", "", "")
            If ответ Is Nothing OrElse ответ.Count < 2 Then
                Return Nothing
            End If
            If ответ(1).StartsWith("E-", StringComparison.Ordinal) Then
                Return Nothing
            End If
            Dim шаблоны As New List(Of String)
            Dim виденные As New HashSet(Of String)
            For n As Integer = 1 To ответ.Count - 1
                Dim строка As String = ответ(n)
                If Not String.IsNullOrWhiteSpace(строка) AndAlso строка(0) <> "*"c AndAlso строка.IndexOf("%"c) >= 0 Then
                    Dim части As New List(Of String)
                    For Each часть As String In строка.Split("%"c)
                        Dim чистая As String = часть.Trim()
                        If чистая <> "" Then
                            части.Add(чистая)
                        End If
                    Next
                    If части.Count <> 0 AndAlso части.Count <= 16 AndAlso виденные.Add(части(0)) Then
                        ' Each part is followed by " %", with a space before it unless it starts
                        ' with a comma. Example: "FUNC % a %, b %" gives parts FUNC, a and ", b",
                        ' rebuilt as "FUNC % a %, b %".
                        Dim сб As New StringBuilder()
                        For Each часть As String In части
                            If сб.Length > 0 Then
                                If часть.Length = 0 OrElse часть(0) <> ","c Then
                                    сб.Append(" ")
                                End If
                            End If
                            сб.Append(часть)
                            сб.Append(" %")
                        Next
                        шаблоны.Add(сб.ToString())
                    End If
                End If
            Next
            Return If(шаблоны.Count > 0, шаблоны, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Выпадающий список шаблонов у курсора: Ввод или двойной щелчок вставляет
    ''' выделенный шаблон, Esc — отмена.</summary>
    Private Sub ПоказатьСписокШаблонов(шаблоны As List(Of String))
        ' The list opens at the caret's screen position, or at the editor's top-left corner if the
        ' position cannot be obtained.
        Dim поз As Integer = _редактор.SelectionStart
        Dim точка As Point
        Try
            Dim локальная As Point = _редактор.GetPositionFromCharIndex(поз)
            точка = _редактор.PointToScreen(локальная)
        Catch ex As Exception
            точка = _редактор.PointToScreen(New Point(0, 0))
        End Try
        Dim меню As New ToolStripDropDown()
        меню.AutoSize = False
        меню.Padding = System.Windows.Forms.Padding.Empty
        Dim хост As New ToolStripControlHost(New ListBox()) With {.AutoSize = False}
        Dim список As ListBox = CType(хост.Control, ListBox)
        список.Font = New Font("Courier New", 9.0F)
        список.BorderStyle = BorderStyle.None
        список.IntegralHeight = True
        Dim ширинаМакс As Integer = 0
        For Each шаблон As String In шаблоны
            список.Items.Add(шаблон)
            Dim ширина As Integer = TextRenderer.MeasureText(шаблон, список.Font).Width
            If ширина > ширинаМакс Then
                ширинаМакс = ширина
            End If
        Next
        Dim высотаСтроки As Integer = список.ItemHeight
        ' Visible rows are the template count, capped at two thirds of the editor height but no
        ' fewer than 4. Example: height 600 and item height 15 give 600 * 2 \ 3 \ 15 = 26 rows, so
        ' 40 templates show 26 rows, 26 * 15 + 4 = 394 pixels high.
        Dim видимых As Integer = Math.Min(шаблоны.Count, Math.Max(4, _редактор.ClientSize.Height * 2 \ 3 \ высотаСтроки))
        ' Width follows the widest template plus 8, kept between 200 and 600 pixels.
        Dim ширинаСписка As Integer = Math.Max(200, Math.Min(ширинаМакс + 8, 600))
        Dim высотаСписка As Integer = видимых * высотаСтроки + 4
        список.SetBounds(0, 0, ширинаСписка, высотаСписка)
        хост.Size = New Size(ширинаСписка, высотаСписка)
        меню.Size = New Size(ширинаСписка + 4, высотаСписка + 4)
        меню.Items.Add(хост)
        список.SelectedIndex = 0
        ' The flag makes a template insert only once, even if Enter and a double click both fire
        ' before the menu is gone.
        Dim вставлено As Boolean = False
        Dim выбрать As Action = Sub()
                                    If список.SelectedIndex >= 0 AndAlso Not вставлено Then
                                        вставлено = True
                                        меню.Close()
                                        ВставитьШаблон(шаблоны(список.SelectedIndex))
                                    End If
                                End Sub
        AddHandler список.DoubleClick, Sub(s As Object, ev As EventArgs) выбрать.Invoke()
        AddHandler список.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                       If ev.KeyCode = Keys.Return Then
                                           ev.Handled = True
                                           выбрать.Invoke()
                                           Return
                                       End If
                                       If ev.KeyCode = Keys.Escape Then
                                           меню.Close()
                                       End If
                                   End Sub
        AddHandler меню.Closed, Sub(s As Object, ev As ToolStripDropDownClosedEventArgs)
                                    _редактор.Focus()
                                    ' The drop-down, its hosted list and the list font are released after the
                                    ' close event has finished.
                                    BeginInvoke(Sub()
                                                    Dim шрифтСписка As Font = список.Font
                                                    меню.Dispose()
                                                    шрифтСписка.Dispose()
                                                End Sub)
                                End Sub
        меню.Show(точка)
        список.Focus()
    End Sub

    ''' <summary>Вставляет шаблон в позицию курсора; курсор — на первый «%».</summary>
    Private Sub ВставитьШаблон(текстШаблона As String)
        ' Collapses any selection first, so the template is inserted rather than replacing text,
        ' then puts the caret on the first "%" found from the insertion point. Example: inserting
        ' "FUNC % a %" at 10 places the caret at 15.
        _редактор.Focus()
        Dim поз As Integer = _редактор.SelectionStart
        _редактор.SelectionLength = 0
        _редактор.SelectionStart = поз
        _редактор.SelectedText = текстШаблона
        Dim процент As Integer = _редактор.Text.IndexOf("%"c, поз)
        If процент >= 0 Then
            _редактор.SelectionStart = процент
        End If
        _редактор.ScrollToCaret()
    End Sub

    Public Sub НайтиДиалог()
        НайтиДальше(True)
    End Sub

    ''' <summary>
    ''' Re-reads the font from settings and forces recolouring, because the RTF header and runs
    ''' carry the font and size.
    ''' </summary>
    Public Sub ПрименитьОформление()
        _редактор.Font = My.Settings.ШрифтРедактора
        ПрименитьТему(_тёмнаяТема, True)
        ОбновитьНомера(True)
    End Sub

    ' ====== ВКЛЮЧЕНИЕ ПОДСВЕТКИ И РЕЖИМА ЛИНИЙ =================================

    ''' <summary>Включает или выключает раскраску синтаксиса во всём тексте.</summary>
    Public Sub ПереключитьПодсветку()
        ' Turning colouring off forgets the bracket marks, since the reset below repaints all
        ' backgrounds; turning it on recolours the whole text.
        _подсветкаВключена = Not _подсветкаВключена
        If Not _подсветкаВключена Then
            _отмеченнаяСкобкаA = -1
            _отмеченнаяСкобкаB = -1
            СброситьРаскраску()
            Return
        End If
        ПодсветитьВсе()
    End Sub

    Public Sub ПереключитьРежимЛиний()
        ' Cycles 0, 1, 2, 0; the status label shows nothing, "L" or "L2".
        _режимЛиний = (_режимЛиний + 1) Mod 3
        _лблЛинии.Text = If(_режимЛиний = 0, "", If(_режимЛиний = 1, "L", "L2"))
    End Sub

    ' ====== ЧТЕНИЕ ФАЙЛА =======================================================

    Public Sub ЗагрузитьФайл(путь As String)
        ' Reads the file as code page 866 lines. Path, flags and error state change only after the
        ' text loaded, and a failure only shows a message and leaves them as they were.
        Try
            Dim кодировка As Encoding = Encoding.GetEncoding(866)
            Dim строки As String() = File.ReadAllLines(путь, кодировка)
            ЗагрузитьСтроки(строки)
            _путьФайла = путь
            _изменён = False
            _флагОшибки = False
            _строкаОшибки = -1
            _лблКомпиляция.Text = ""
            ОбновитьЗаголовок()
        Catch ex As Exception
            MessageBox.Show("Ошибка чтения файла:" & Environment.NewLine & ex.Message, "Редактор скриптов",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

    ''' <summary>Показывает текст формы без файла и без раскраски.</summary>
    Public Sub ЗагрузитьТекстФормы(строки As List(Of String), заголовокФормы As String)
        ' Colouring is switched off before loading, so the plain text path is used; it stays off
        ' until the user toggles it.
        _подсветкаВключена = False
        ЗагрузитьСтроки(строки.ToArray())
        _путьФайла = ""
        _заголовокФормы = заголовокФормы
        _изменён = False
        _флагОшибки = False
        _строкаОшибки = -1
        _лблКомпиляция.Text = ""
        ОбновитьЗаголовок()
    End Sub

    ''' <summary>
    ''' An empty element is appended before colouring so the coloured text ends with a line break,
    ''' like AppendLine in the plain path. The saved scroll point is zeroed so the batch end shows
    ''' the top, undo history is cleared so the load cannot be undone, and pending colouring and
    ''' bracket marks are forgotten.
    ''' </summary>
    Private Sub ЗагрузитьСтроки(строки As String())
        НачатьПакет()
        Try
            _редактор.Clear()
            If _подсветкаВключена Then
                Dim список As New List(Of String)(строки)
                список.Add("")
                ЗаменитьТекстРаскрашенным(список)
                _подписьРаскраски = ПодписьРаскраски()
            Else
                Dim сб As New StringBuilder()
                For Each строка As String In строки
                    сб.AppendLine(строка)
                Next
                _редактор.Text = сб.ToString()
            End If
            _редактор.Select(0, 0)
        Finally
            _прокруткаПакета = Point.Empty
            ЗакончитьПакет(False)
        End Try
        _редактор.ClearUndo()
        _раскраситьОт = -1
        _раскраситьДо = -1
        _отмеченнаяСкобкаA = -1
        _отмеченнаяСкобкаB = -1
        ОбновитьНомера(True)
    End Sub

  ' ====== ЗАПИСЬ ФАЙЛА =======================================================

    ''' <summary>Записывает текст в кодировке 866. Строки длиннее 255 символов CLW32 не
    ''' читает — о них предупреждаем и спрашиваем, продолжать ли сохранение.</summary>
    Private Sub ЗаписатьВФайл(путь As String)
        ' Line numbers are collected 1-based for the warning; WriteAllLines writes every line with
        ' a line break after it.
        Dim длинные As New List(Of Integer)
        Dim строки As String() = _редактор.Lines
        For n As Integer = 0 To строки.Length - 1
            If строки(n).Length > 255 Then
                длинные.Add(n + 1)
            End If
        Next
        If длинные.Count > 0 Then
            If MessageBox.Show("Строки превышают 255 символов (ограничение CLW32):" & Environment.NewLine &
                               String.Join(", ", длинные.ConvertAll(Function(i) i.ToString())) &
                               Environment.NewLine & Environment.NewLine & "Продолжить сохранение?",
                               "Редактор скриптов", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                Return
            End If
        End If
        Try
            Dim кодировка As Encoding = Encoding.GetEncoding(866)
            File.WriteAllLines(путь, строки, кодировка)
            _путьФайла = путь
            _изменён = False
            ОбновитьЗаголовок()
            Уведомления.Показать(Path.GetFileName(путь) & " — строк: " & строки.Length.ToString(), "Скрипт сохранён",
                                 Уведомления.ВидУведомления.Успех, 4000)
        Catch ex As Exception
            MessageBox.Show("Ошибка записи файла:" & Environment.NewLine & ex.Message, "Редактор скриптов",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

  ' ====== ПОДСВЕТКА ОШИБОК ПОСЛЕ КОМПИЛЯЦИИ =================================
  Private _флагОшибки As Boolean = False
  ''' <summary>
  ''' Index of the line given the error background during colouring; -1 with the flag off means no
  ''' error line. Loading text resets both.
  ''' </summary>
  Private _строкаОшибки As Integer = -1

  ' ====== РАСКРАСКА СИНТАКСИСА ЯЗЫКА RPT ====================================
  ' Позиции и длины — в символах RichTextBox (UTF-16).

    Private Sub ПодсветитьСтроку(номерСтроки As Integer, Optional известныйТекст As String = Nothing)
        ' Resets the whole line to base colours, then colours each run of equal kind with one
        ' Select, skipping base runs. Example: "IF x" gives kinds 3,3,0,0, so only "IF" is
        ' recoloured. The error line then gets the error background. Finally restores the
        ' selection clamped to the text; the early Return on an empty line still runs Finally.
        If _подсветкаВключена AndAlso номерСтроки >= 0 Then
            Dim начало As Integer = _редактор.GetFirstCharIndexFromLine(номерСтроки)
            If начало >= 0 Then
                Dim текст As String = If(известныйТекст, ТекстСтроки(номерСтроки))
                Dim длина As Integer = текст.Length
                НачатьПакет()
                НачатьБезОтката()
                Dim выделНачало As Integer = _редактор.SelectionStart
                Dim выделДлина As Integer = _редактор.SelectionLength
                Try
                    _редактор.Select(начало, длина)
                    _редактор.SelectionColor = _цветОсновной
                    _редактор.SelectionBackColor = _цветФона
                    If длина = 0 Then Return
                    Dim виды As Byte() = РазметитьСтроку(текст)
                    Dim цвета As Color() = ЦветаВидов()
                    Dim поз As Integer = 0
                    Do While поз < длина
                        Dim вид As Byte = виды(поз)
                        Dim конец As Integer = поз + 1
                        Do While конец < длина AndAlso виды(конец) = вид
                            конец += 1
                        Loop
                        If вид <> ВидОсновной Then
                            _редактор.Select(начало + поз, конец - поз)
                            _редактор.SelectionColor = цвета(вид)
                        End If
                        поз = конец
                    Loop
                    If _флагОшибки AndAlso номерСтроки = _строкаОшибки Then
                        _редактор.Select(начало, длина)
                        _редактор.SelectionBackColor = ЦветФонаОшибки
                    End If
                Finally
                    Dim всего As Integer = _редактор.TextLength
                    _редактор.SelectionStart = Math.Min(выделНачало, всего)
                    _редактор.SelectionLength = Math.Min(выделДлина, всего - _редактор.SelectionStart)
                    ЗакончитьБезОтката()
                    ЗакончитьПакет(False)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Priority order: a first non-space "*" makes a comment, a leading "N:" makes a directive, a
    ''' file-output ending makes the whole line special, and anything else is classified per
    ''' character. For comments and directives the leading indent stays base kind.
    ''' </summary>
    Private Shared Function РазметитьСтроку(строка As String) As Byte()
        Dim виды(строка.Length - 1) As Byte
        If строка.Length = 0 Then Return виды
        Dim обрезанная As String = строка.TrimStart()
        Dim отступ As Integer = строка.Length - обрезанная.Length
        If обрезанная.Length > 0 AndAlso обрезанная(0) = "*"c Then
            Закрасить(виды, отступ, обрезанная.Length, ВидКомментарий)
        ElseIf обрезанная.StartsWith("N:", StringComparison.OrdinalIgnoreCase) Then
            Закрасить(виды, отступ, обрезанная.Length, ВидДиректива)
        ElseIf СтрокаСодержитФайловыйВывод(строка) Then
            Закрасить(виды, 0, строка.Length, ВидСпец)
        Else
            ПосимвольнаяРазметка(строка, виды)
        End If
        Return виды
    End Function

    ''' <summary>
    ''' Clamps the range to the array, so callers may pass a length past the line end.
    ''' </summary>
    Private Shared Sub Закрасить(виды As Byte(), начало As Integer, длина As Integer, вид As Byte)
        Dim конец As Integer = Math.Min(виды.Length, начало + длина)
        Dim первый As Integer = Math.Max(0, начало)
        For i As Integer = первый To конец - 1
            виды(i) = вид
        Next
    End Sub

    ' Строка с выводом в файл: «>FILE xx» или «>>FILE xx» в конце строки.
    Private Shared Function СтрокаСодержитФайловыйВывод(строка As String) As Boolean
        ' Each ">" is tried: an optional second ">", then a letter-digit word that must equal FILE
        ' right after it, spaces, a name of 1 or 2 letters, and only spaces to the end. Example:
        ' "PRINT X >>FILE AB  " is True, while "> FILE AB" is False because the word right after
        ' ">" is empty.
        Dim поз As Integer = 0
        Do While поз < строка.Length
            поз = строка.IndexOf(">"c, поз)
            If поз < 0 Then Exit Do
            Dim i As Integer = поз + 1
            If i < строка.Length AndAlso строка(i) = ">"c Then
                i += 1
            End If
            Dim началоСлова As Integer = i
            Do While i < строка.Length AndAlso (Char.IsLetter(строка(i)) OrElse Char.IsDigit(строка(i)))
                i += 1
            Loop
            If String.Compare(строка.Substring(началоСлова, i - началоСлова), "FILE", StringComparison.OrdinalIgnoreCase) = 0 Then
                Do While i < строка.Length AndAlso строка(i) = " "c
                    i += 1
                Loop
                Dim началоИмени As Integer = i
                Do While i < строка.Length AndAlso Char.IsLetter(строка(i))
                    i += 1
                Loop
                Dim имя As String = строка.Substring(началоИмени, i - началоИмени)
                If имя.Length >= 1 AndAlso имя.Length <= 2 Then
                    Do While i < строка.Length AndAlso строка(i) = " "c
                        i += 1
                    Loop
                    If i >= строка.Length Then
                        Return True
                    End If
                End If
            End If
            поз += 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Scans left to right and colours by the first character of each token. A quote runs to its
    ''' closing quote or to the line end. "[" takes an optional ":" and a word; "^" runs over "^"
    ''' and word characters; "~" needs digits; ":" counts only before any other non-space character.
    ''' Example: ":L1 IF A^B" colours ":L1" and "IF" as keywords, "A" as base and "^B" as insertion.
    ''' </summary>
    Private Shared Sub ПосимвольнаяРазметка(строка As String, виды As Byte())
        Dim поз As Integer = 0
        Dim началоСтроки As Boolean = True
        Do While поз < строка.Length
            Dim с As Char = строка(поз)
            If с = "'"c Then
                Dim закр As Integer = строка.IndexOf("'"c, поз + 1)
                Dim конец As Integer = If(закр >= 0, закр, строка.Length - 1)
                Закрасить(виды, поз, конец - поз + 1, ВидСтрока)
                поз = конец + 1
                началоСтроки = False
            ElseIf с = "["c Then
                Dim конец As Integer = поз + 1
                If конец < строка.Length AndAlso строка(конец) = ":"c Then
                    конец += 1
                End If
                Do While конец < строка.Length AndAlso СимволСлова(строка(конец))
                    конец += 1
                Loop
                Закрасить(виды, поз, конец - поз, ВидФункция)
                поз = конец
                началоСтроки = False
            ElseIf с = "]"c Then
                Закрасить(виды, поз, 1, ВидФункция)
                поз += 1
                началоСтроки = False
            ElseIf с = "^"c Then
                Dim конец As Integer = поз
                Do While конец < строка.Length AndAlso (строка(конец) = "^"c OrElse СимволСлова(строка(конец)))
                    конец += 1
                Loop
                Закрасить(виды, поз, конец - поз, ВидВставка)
                поз = конец
                началоСтроки = False
            ElseIf с = "{"c OrElse с = "}"c Then
                Закрасить(виды, поз, 1, ВидСпец)
                поз += 1
                началоСтроки = False
            ElseIf с = "~"c Then
                If поз + 1 < строка.Length AndAlso Char.IsDigit(строка(поз + 1)) Then
                    Dim начало As Integer = поз
                    поз += 1
                    Do While поз < строка.Length AndAlso Char.IsDigit(строка(поз))
                        поз += 1
                    Loop
                    Закрасить(виды, начало, поз - начало, ВидСпец)
                Else
                    поз += 1
                End If
                началоСтроки = False
            ElseIf с = ":"c AndAlso началоСтроки Then
                Dim конец As Integer = поз + 1
                Do While конец < строка.Length AndAlso СимволСлова(строка(конец))
                    конец += 1
                Loop
                Закрасить(виды, поз, конец - поз, ВидКлючевое)
                поз = конец
                началоСтроки = False
            ElseIf Char.IsLetter(с) OrElse с = "_"c Then
                Dim конец As Integer = поз + 1
                Do While конец < строка.Length AndAlso СимволСлова(строка(конец))
                    конец += 1
                Loop
                Dim слово As String = строка.Substring(поз, конец - поз)
                If _ключевыеСлова.Contains(слово) Then
                    Закрасить(виды, поз, слово.Length, ВидКлючевое)
                End If
                поз = конец
                началоСтроки = False
            Else
                If Not Char.IsWhiteSpace(с) Then
                    началоСтроки = False
                End If
                поз += 1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Besides letters, digits and "_", the characters "%", "$" and "." continue a word, so they
    ''' belong to labels, functions and insertions.
    ''' </summary>
    Private Shared Function СимволСлова(с As Char) As Boolean
        Return Char.IsLetterOrDigit(с) OrElse с = "_"c OrElse с = "%"c OrElse с = "$"c OrElse с = "."c
    End Function

    ''' <summary>
    ''' Splits on LF after removing CR, rebuilds the whole content through RTF, then restores the
    ''' selection clamped to the new length. Bracket marks are forgotten because the rebuilt text
    ''' has none.
    ''' </summary>
    Private Sub ПодсветитьВсе()
        If _подсветкаВключена Then
            Dim строки As String() = _редактор.Text.Replace(vbCr, "").Split(ControlChars.Lf)
            НачатьПакет()
            Dim выделНачало As Integer = _редактор.SelectionStart
            Dim выделДлина As Integer = _редактор.SelectionLength
            Try
                ЗаменитьТекстРаскрашенным(строки)
            Finally
                Dim всего As Integer = _редактор.TextLength
                _редактор.SelectionStart = Math.Min(выделНачало, всего)
                _редактор.SelectionLength = Math.Min(выделДлина, всего - _редактор.SelectionStart)
                ЗакончитьПакет(False)
            End Try
            _отмеченнаяСкобкаA = -1
            _отмеченнаяСкобкаB = -1
            _подписьРаскраски = ПодписьРаскраски()
        End If
    End Sub

    ' Замена всего текста готовым RTF; если длина текста не сошлась — построчная раскраска.
    Private Sub ЗаменитьТекстРаскрашенным(строки As IList(Of String))
        ' Expected length is all line lengths plus one break between each pair. Example:
        ' {"ab","c",""} gives 3 + 2 = 5. If the control reports another length after loading the
        ' RTF, the text is set plainly and coloured line by line. The flag keeps TextChanged from
        ' marking the file modified during the replacement.
        Dim ожидаемая As Integer = Math.Max(0, строки.Count - 1)
        For Each строка As String In строки
            ожидаемая += строка.Length
        Next
        _заменаТекста = True
        Try
            _редактор.Rtf = СобратьRtf(строки, ЦветаВидов(), If(_флагОшибки, _строкаОшибки, -1), ЦветФонаОшибки, _редактор.Font)
            If _редактор.TextLength <> ожидаемая Then
                _редактор.Text = String.Join(vbLf, строки)
                For n As Integer = 0 To строки.Count - 1
                    ПодсветитьСтроку(n, строки(n))
                Next
            End If
            ' The whole text is then set to the editor font, so every run uses the control's font
            ' object.
            _редактор.SelectAll()
            _редактор.SelectionFont = _редактор.Font
        Finally
            _заменаТекста = False
        End Try
    End Sub

    ''' <summary>
    ''' Colour table: slot 0 automatic, slots 1 to 8 the kind colours in ЦветаВидов order, slot 9
    ''' the error colour used by \highlight9. The current colour persists across lines, so \cf is
    ''' written only when the kind changes. Lines are separated by \par, and a final \par is added
    ''' only when there are at least two lines and the last one is empty.
    ''' </summary>
    Public Shared Function СобратьRtf(строки As IList(Of String), цвета As Color(), строкаОшибки As Integer,
                                      цветОшибки As Color, шрифт As Font) As String
        Dim rtf As New StringBuilder(64 + строки.Count * 48)
        rtf.Append("{\rtf1\ansi\ansicpg1251\deff0{\fonttbl{\f0\fmodern\fcharset204 ")
        ДобавитьТекстRtf(rtf, шрифт.Name)
        rtf.Append(";}}{\colortbl ;")
        Dim текущий As Integer
        For Each цвет As Color In цвета
            ДобавитьЦветRtf(rtf, цвет)
        Next
        ДобавитьЦветRtf(rtf, цветОшибки)
        ' RTF font sizes are in half-points, so a 10 pt font becomes \fs20.
        rtf.Append("}\uc1\pard\plain\f0\fs").Append(CInt(шрифт.SizeInPoints * 2.0F))
        If шрифт.Bold Then
            rtf.Append("\b")
        End If
        If шрифт.Italic Then
            rtf.Append("\i")
        End If
        rtf.Append(" "c)
        текущий = -1
        For s As Integer = 0 To строки.Count - 1
            If s > 0 Then
                rtf.Append("\par").Append(vbCrLf)
            End If
            Dim строка As String = строки(s)
            Dim ошибка As Boolean = s = строкаОшибки
            If ошибка Then
                rtf.Append("\highlight9 ")
            End If
            Dim виды As Byte() = РазметитьСтроку(строка)
            For i As Integer = 0 To строка.Length - 1
                If виды(i) <> текущий Then
                    текущий = виды(i)
                    rtf.Append("\cf").Append(текущий + 1).Append(" "c)
                End If
                ДобавитьСимволRtf(rtf, строка(i))
            Next
            If ошибка Then
                rtf.Append("\highlight0 ")
            End If
        Next
        If строки.Count > 1 AndAlso строки(строки.Count - 1).Length = 0 Then
            rtf.Append("\par")
        End If
        rtf.Append("}"c)
        Return rtf.ToString()
    End Function

    Private Shared Sub ДобавитьЦветRtf(rtf As StringBuilder, цвет As Color)
        rtf.Append("\red").Append(цвет.R).Append("\green").Append(цвет.G).Append("\blue").Append(цвет.B).Append(";"c)
    End Sub

    Private Shared Sub ДобавитьТекстRtf(rtf As StringBuilder, текст As String)
        For Each символ As Char In текст
            ДобавитьСимволRtf(rtf, символ)
        Next
    End Sub

    Private Shared Sub ДобавитьСимволRtf(rtf As StringBuilder, символ As Char)
        Dim код As Integer = AscW(символ)
        Select Case символ
            Case "\"c, "{"c, "}"c
                rtf.Append("\"c).Append(символ)
                Return
        End Select
        If символ = vbTab Then
            rtf.Append("\tab ")
            Return
        End If
        If код >= 32 AndAlso код < 128 Then
            rtf.Append(символ)
            Return
        End If
        rtf.Append("\u").Append(If(код > 32767, код - 65536, код)).Append("?"c)
    End Sub

  ' ====== ОТЛОЖЕННАЯ РАСКРАСКА правок =======================================

    Private Sub Редактор_ТекстИзменён(sender As Object, e As EventArgs)
        ' Whole-text replacement does not count as an edit. Inside batches nothing is scheduled,
        ' because programmatic edits colour their own lines. Otherwise the caret line and the one
        ' above are marked, the line above for cases such as Enter or joined lines, and the timer
        ' restarts, so colouring follows 400 ms after the last keystroke.
        If Not _заменаТекста Then
            _изменён = True
            ОбновитьЗаголовок()
            If _подсветкаАктивна Then
                ОбновитьНомера(False)
                Dim строка As Integer = _редактор.GetLineFromCharIndex(_редактор.SelectionStart)
                ОтметитьДляРаскраски(Math.Max(0, строка - 1))
                ОтметитьДляРаскраски(строка)
                _таймерРаскраски.Stop()
                _таймерРаскраски.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Widens the pending range to include the line; the first mark sets the start because
    ''' _раскраситьОт is -1.
    ''' </summary>
    Private Sub ОтметитьДляРаскраски(строка As Integer)
        If _раскраситьОт < 0 OrElse строка < _раскраситьОт Then
            _раскраситьОт = строка
        End If
        If строка > _раскраситьДо Then
            _раскраситьДо = строка
        End If
    End Sub

    ''' <summary>
    ''' Also called before undo and redo, so pending lines are coloured before the text changes
    ''' under them. The end is clamped to the current line count because lines may have been
    ''' deleted, and the range is cleared before colouring starts.
    ''' </summary>
    Private Sub ДокраситьОтложенное()
        _таймерРаскраски.Stop()
        If _раскраситьОт >= 0 Then
            Dim от As Integer = _раскраситьОт
            Dim до As Integer = Math.Min(_раскраситьДо, КолвоСтрок() - 1)
            _раскраситьОт = -1
            _раскраситьДо = -1
            If Not Me.IsDisposed Then
                НачатьПакет()
                Try
                    For строка As Integer = от To до
                        ПодсветитьСтроку(строка, Nothing)
                    Next
                Finally
                    ЗакончитьПакет(False)
                End Try
            End If
        End If
    End Sub

  ' ====== ПОИСК ==============================================================

    ''' <summary>Последняя строка поиска (пустая — поиск ещё не задан).</summary>
    Private _строкаПоиска As String = ""

    ''' <summary>Последняя найденная позиция — следующий поиск (F7) начинается за ней.</summary>
    Private _последняяНайдПоз As Integer = -1

    ''' <summary>
    ''' The dialog opens when no pattern exists yet or a new search is asked for, and then the
    ''' search starts at the caret. Otherwise it continues one past the last hit, wrapping to the
    ''' start once with a notice. Matching ignores case by the current culture. Example: last hit at
    ''' 100 searches from 101.
    ''' </summary>
    Private Sub НайтиДальше(сНачала As Boolean)
        If _строкаПоиска = "" OrElse сНачала Then
            Using диалог As New РедСкрДиалогПоиска(_строкаПоиска)
                If диалог.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                _строкаПоиска = диалог.Образец
                _последняяНайдПоз = _редактор.SelectionStart - 1
            End Using
        End If
        If _строкаПоиска <> "" Then
            Dim начало As Integer = _последняяНайдПоз + 1
            If начало >= _редактор.Text.Length Then
                начало = 0
            End If
            Dim найдено As Integer = _редактор.Text.IndexOf(_строкаПоиска, начало, StringComparison.CurrentCultureIgnoreCase)
            If найдено < 0 AndAlso начало > 0 Then
                найдено = _редактор.Text.IndexOf(_строкаПоиска, 0, StringComparison.CurrentCultureIgnoreCase)
                If найдено >= 0 Then
                    Уведомления.Показать("Дошли до конца документа — продолжаю с начала.", "Поиск",
                                         Уведомления.ВидУведомления.Сведение, 4000)
                End If
            End If
            If найдено < 0 Then
                Уведомления.Показать("Текст «" & _строкаПоиска & "» не найден.", "Поиск",
                                     Уведомления.ВидУведомления.Внимание, 4000)
                Return
            End If
            _последняяНайдПоз = найдено
            НачатьПакет()
            Try
                _редактор.Select(найдено, _строкаПоиска.Length)
            Finally
                ЗакончитьПакет(False)
            End Try
            ПоказатьНайденное(найдено)
            _редактор.Focus()
        End If
    End Sub

    ' ====== ОТКАТ / ПОВТОР ПРАВОК ================================================

    Private Sub ОткатПравки(вперёд As Boolean)
        ДокраситьОтложенное()
        If вперёд Then
            If Not _редактор.CanRedo Then Return
            _редактор.Redo()
        Else
            If Not _редактор.CanUndo Then Return
            _редактор.Undo()
        End If
        ' Undo history holds no colouring, so after undo or redo only the lines from the first
        ' visible one to the line at the bottom edge are recoloured.
        Dim первая As Integer = ПерваяВидимаяСтрока()
        Dim последняя As Integer = _редактор.GetLineFromCharIndex(_редактор.GetCharIndexFromPosition(New Point(1, _редактор.ClientSize.Height - 1)))
        НачатьПакет()
        Try
            For строка As Integer = первая To последняя
                ПодсветитьСтроку(строка, Nothing)
            Next
        Finally
            ЗакончитьПакет(True)
        End Try
    End Sub

    ' ====== ПЕРЕХОД К СТРОКЕ ПО НОМЕРУ (Alt+цифры) ===========================

    ''' <summary>Набор номера строки цифрами при зажатом Alt; переход — при отпускании Alt,
    ''' которое ловит фильтр сообщений приложения.</summary>
    Private Sub НабратьЦифруСтроки(цифра As Char)
        ' At most 6 digits are collected. The filter is installed with the first digit and stays
        ' until ЗавершитьНаборСтроки removes it.
        If _наборСтроки.Length < 6 Then
            _наборСтроки &= CStr(цифра)
            If _фильтрAlt Is Nothing Then
                _фильтрAlt = New ФильтрОтпусканияAlt(Me)
                Application.AddMessageFilter(_фильтрAlt)
            End If
            ОбновитьПозицию()
        End If
    End Sub

    ''' <summary>
    ''' Always removes the filter and clears the digits. It jumps only when asked and the number is
    ''' positive; otherwise it restores the position label, unless the window is already disposed.
    ''' </summary>
    Private Sub ЗавершитьНаборСтроки(перейти As Boolean)
        If _фильтрAlt IsNot Nothing Then
            Application.RemoveMessageFilter(_фильтрAlt)
            _фильтрAlt = Nothing
        End If
        Dim набор As String = _наборСтроки
        _наборСтроки = ""
        Dim номер As Integer
        If перейти AndAlso Integer.TryParse(набор, номер) AndAlso номер > 0 Then
            ПерейтиКСтроке(номер)
            Return
        End If
        If Not Me.IsDisposed Then
            ОбновитьПозицию()
        End If
    End Sub

    Public Sub ПерейтиКСтроке(номер As Integer)
        ' The 1-based number is clamped to the last line. Example: 500 in a 120-line text goes to
        ' index 119.
        Dim начало As Integer = _редактор.GetFirstCharIndexFromLine(Math.Min(номер, КолвоСтрок()) - 1)
        If начало >= 0 Then
            НачатьПакет()
            Try
                _редактор.Select(начало, 0)
            Finally
                ЗакончитьПакет(False)
            End Try
            ПоказатьНайденное(начало)
            _редактор.Focus()
        End If
    End Sub

    Private Sub ПоказатьНайденное(поз As Integer)
        Dim точка As Point = _редактор.GetPositionFromCharIndex(поз)
        Dim высота As Integer = Math.Max(1, _редактор.Font.Height)
        If точка.Y < 0 OrElse точка.Y + высота > _редактор.ClientSize.Height Then
            Dim строка As Integer = _редактор.GetLineFromCharIndex(поз)
            Dim первая As Integer = ПерваяВидимаяСтрока()
            Dim сдвиг As Integer = Math.Max(0, строка - СтрокНадНайденным) - первая
            SendMessage(_редактор.Handle, EM_LINESCROLL, IntPtr.Zero, New IntPtr(сдвиг))
        End If
        ДокрутитьДоКурсора()
        ОбновитьНомера(False)
    End Sub

    ' ====== РЕЖИМ РИСОВАНИЯ ЛИНИЙ (псевдографика) ==============================

    ' Символы рисования по маске соседей.
    '   биты масок: 1 = вверх, 2 = вправо, 4 = вниз, 8 = влево.
    Private Shared ReadOnly _символыЛиний As Char() =
        {" "c, "│"c, "─"c, "└"c, "│"c, "│"c, "┌"c, "├"c, "─"c, "┘"c, "─"c, "┴"c, "┐"c, "┤"c, "┬"c, "┼"c}
    ''' <summary>
    ''' Same index layout as the single-line table. For example index 5 (up plus down) is a vertical
    ''' bar and index 15 joins all four sides.
    ''' </summary>
    Private Shared ReadOnly _символыДвойныхЛиний As Char() =
        {" "c, "║"c, "═"c, "╚"c, "║"c, "║"c, "╔"c, "╠"c, "═"c, "╝"c, "═"c, "╩"c, "╗"c, "╣"c, "╦"c, "╬"c}

    ''' <summary>
    ''' Reverse lookup in both tables; the last matching index wins, so "│", found at 1, 4 and 5,
    ''' gives mask 5. A space or any other character gives 0.
    ''' </summary>
    Private Shared Function МаскаСимвола(с As Char) As Integer
        Dim маска As Integer = 0
        For i As Integer = 0 To _символыЛиний.Length - 1
            If _символыЛиний(i) = с OrElse _символыДвойныхЛиний(i) = с Then
                маска = i
            End If
        Next
        Return маска
    End Function

    ''' <summary>
    ''' Cells outside the text, above, below or past a line end, read as a space, so drawing treats
    ''' them as empty.
    ''' </summary>
    Private Function СимволВКлетке(строка As Integer, кол As Integer) As Char
        If строка < 0 OrElse строка >= КолвоСтрок() Then Return " "c
        Dim текст As String = ТекстСтроки(строка)
        If кол < 0 OrElse кол >= текст.Length Then Return " "c
        Return текст(кол)
    End Function

    ''' <summary>
    ''' The replacement itself is undoable, but resetting it to the editor font happens outside
    ''' undo, and the caret ends after the inserted text.
    ''' </summary>
    Private Sub ВставитьСШрифтом(поз As Integer, длинаЗамены As Integer, текст As String)
        _редактор.Select(поз, длинаЗамены)
        _редактор.SelectedText = текст
        If текст.Length > 0 Then
            НачатьБезОтката()
            Try
                _редактор.Select(поз, текст.Length)
                _редактор.SelectionFont = _редактор.Font
                _редактор.Select(поз + текст.Length, 0)
            Finally
                ЗакончитьБезОтката()
            End Try
        End If
    End Sub

    ' Запись символа рисования в клетку (строка, колонка): строка дополняется пробелами
    ' до нужной длины, иначе символ заменяется.
    Private Sub ЗаписатьСимволВКлетку(строка As Integer, кол As Integer, символ As Char)
        ' Appends line breaks until the row exists, then pads with spaces when the column lies
        ' past the line end. Example: line "ab" and column 5 add three spaces and the symbol,
        ' giving "ab   X" with X at index 5. Inside a line the character is replaced.
        Dim текст As String
        Dim начало As Integer
        Do While строка >= КолвоСтрок()
            Dim конец As Integer = _редактор.TextLength
            _редактор.SelectionStart = конец
            _редактор.SelectionLength = 0
            _редактор.SelectedText = Environment.NewLine
        Loop
        текст = ТекстСтроки(строка)
        начало = _редактор.GetFirstCharIndexFromLine(строка)
        If кол >= текст.Length Then
            Dim добавить As Integer = кол - текст.Length + 1
            Dim поз As Integer = начало + текст.Length
            ВставитьСШрифтом(поз, 0, New String(" "c, добавить - 1) & CStr(символ))
            Return
        End If
        ВставитьСШрифтом(начало + кол, 1, CStr(символ))
    End Sub

    ''' <summary>
    ''' One drawing step runs as a batch, and the caret is brought into view when it ends.
    ''' </summary>
    Private Sub РисоватьЛинию(направление As Integer)
        НачатьПакет()
        Try
            ШагЛинии(направление)
        Finally
            ЗакончитьПакет(True)
        End Try
    End Sub

    ''' <summary>
    ''' The new symbol's mask combines the neighbours that point at this cell with the direction of
    ''' travel. Example: above is "│" (mask 5, which has the down bit) and the move is right, so the
    ''' mask is 1 or 2 = 3, giving "└". Moves up from the top row or left from column 0 do nothing.
    ''' </summary>
    Private Sub ШагЛинии(направление As Integer)
        Dim поз As Integer = _редактор.SelectionStart
        Dim строка As Integer = _редактор.GetLineFromCharIndex(поз)
        Dim начало As Integer = _редактор.GetFirstCharIndexFromLine(строка)
        Dim кол As Integer = поз - начало
        If направление = 1 AndAlso строка = 0 Then Return
        If направление = 8 AndAlso кол = 0 Then Return

        Dim маска As Integer = 0
        If строка > 0 AndAlso (МаскаСимвола(СимволВКлетке(строка - 1, кол)) And 4) <> 0 Then
            маска = маска Or 1
        End If
        If (МаскаСимвола(СимволВКлетке(строка, кол + 1)) And 8) <> 0 Then
            маска = маска Or 2
        End If
        If (МаскаСимвола(СимволВКлетке(строка + 1, кол)) And 1) <> 0 Then
            маска = маска Or 4
        End If
        If кол > 0 AndAlso (МаскаСимвола(СимволВКлетке(строка, кол - 1)) And 2) <> 0 Then
            маска = маска Or 8
        End If
        маска = маска Or направление
        Dim символы As Char() = If(_режимЛиний = 2, _символыДвойныхЛиний, _символыЛиний)
        ЗаписатьСимволВКлетку(строка, кол, символы(маска And 15))
        If _подсветкаВключена Then
            ПодсветитьСтроку(строка, Nothing)
        End If

        Dim новаяСтрока As Integer = строка
        Dim новаяКол As Integer = кол
        ' Up and down pad the target line with spaces so the same column exists there, and down
        ' appends lines as needed. Right may point past the line end, which the clamp below
        ' limits, and the next stroke pads the line then.
        Select Case направление
            Case 1
                новаяСтрока = строка - 1
                If новаяСтрока >= 0 AndAlso новаяСтрока < КолвоСтрок() Then
                    Dim длина As Integer = ТекстСтроки(новаяСтрока).Length
                    If новаяКол > длина Then
                        Dim вставка As Integer = _редактор.GetFirstCharIndexFromLine(новаяСтрока) + длина
                        ВставитьСШрифтом(вставка, 0, New String(" "c, новаяКол - длина))
                        ПодсветитьСтроку(новаяСтрока, Nothing)
                    End If
                End If
            Case 4
                новаяСтрока = строка + 1
                Do While новаяСтрока >= КолвоСтрок()
                    Dim конец As Integer = _редактор.TextLength
                    _редактор.SelectionStart = конец
                    _редактор.SelectionLength = 0
                    _редактор.SelectedText = Environment.NewLine
                Loop
                Dim длина As Integer = ТекстСтроки(новаяСтрока).Length
                If новаяКол > длина Then
                    Dim вставка As Integer = _редактор.GetFirstCharIndexFromLine(новаяСтрока) + длина
                    ВставитьСШрифтом(вставка, 0, New String(" "c, новаяКол - длина))
                    ПодсветитьСтроку(новаяСтрока, Nothing)
                End If
            Case 2
                новаяКол = кол + 1
            Case 8
                If кол > 0 Then
                    новаяКол = кол - 1
                End If
        End Select
        Dim началоНовой As Integer = _редактор.GetFirstCharIndexFromLine(новаяСтрока)
        Dim длинаНовой As Integer = ТекстСтроки(новаяСтрока).Length
        ' The caret goes to the target column limited by the line length and the text length.
        Dim цель As Integer = началоНовой + Math.Min(новаяКол, длинаНовой)
        _редактор.SelectionStart = Math.Max(0, Math.Min(цель, _редактор.TextLength))
        _редактор.SelectionLength = 0
    End Sub

End Class
