' Builds a tree of operation kinds from the line list in ГлобДанные.Дерево and walks the user
' through entering one operation. The user picks a date and a place in the day, chooses a leaf
' kind with Enter or a double-click, and then answers a chain of dialogs for ?-fields, account
' choices, the amount and a comment. Answers are stored per tree node in _значенияУзлов, assembled
' by ТелоO into an O directive and sent through Запрос_Ответ; the reply code decides whether the
' form closes and refreshes the operations journal. НастроитьПерезапись switches the form to
' rewriting an existing operation, offering its old kind path and field values as defaults until
' the user strays from that path. Fields left blank switch the wizard into a multi-row mode, where
' a separate form collects one row per account and a single grouped directive is sent.
Imports System.IO
Imports System.Text
Public Class ДеревоВидов
    ''' <summary>
    ''' Marks a group line in the tree text. In ПостроитьДерево, a line that still starts with this
    ''' marker after the first one is stripped is dropped entirely.
    ''' </summary>
    Private Const ГрупповойМаркер As Char = "►"c
    ''' <summary>
    ''' Each leading occurrence of this marker on a tree line adds one level of depth in
    ''' ПостроитьДерево.
    ''' </summary>
    Private Const МаркерОтступа As Char = "◄"c
    ''' <summary>
    ''' Section separator used in tree lines, node contexts, the raw body of an existing operation
    ''' and the directives this form builds.
    ''' </summary>
    Private Const Раздел As Char = "·"c
    ''' <summary>
    ''' Prefix of a sub-account section in a directive body. ТелоO writes it before each chosen
    ''' account, and РазобратьСубсчета reads it back from an old body.
    ''' </summary>
    Private Const МаркерСубсчёта As Char = "■"c

    ''' <summary>
    ''' Maximum answer length passed to ОкноВопроса for ?-field questions and used for the multi-row
    ''' columns created from them.
    ''' </summary>
    Private Const ДлинаОтвета As Integer = 12

    ''' <summary>
    ''' Maximum length of the amount answer, used both for the amount dialog and for the amount
    ''' column in multi-row mode.
    ''' </summary>
    Private Const ДлинаСуммы As Integer = 21

    ''' <summary>
    ''' The comment limit shrinks as the login gets longer: 36 minus the login length, but never
    ''' below 1. A 10-character login allows 26 characters; a login of 40 characters allows 1.
    ''' </summary>
    Private ReadOnly Property ДлинаКомментария As Integer
        Get
            ' A missing login counts as zero length, so the limit is then 36.
            Dim лог = If(ГлобДанные.Логин, "")
            Return Math.Max(1, 36 - лог.Length)
        End Get
    End Property

    ''' <summary>
    ''' Per-node data kept in each TreeNode.Tag. Every wizard step, the ribbon text and the
    ''' directive body are driven by these flags rather than by the node text.
    ''' </summary>
    Public Class УзелДерева
        ''' <summary>
        ''' Node text with markers stripped. For ?-lines it is only the part before the first
        ''' separator, and backslashes are removed from non-group names.
        ''' </summary>
        Public Имя As String
        ''' <summary>
        ''' True for lines that started with the group marker, including the hidden root and the "$"
        ''' amount node.
        ''' </summary>
        Public Группа As Boolean
        ''' <summary>
        ''' Set for a group whose trimmed name is exactly "$". Such a node is shown as "[ввод
        ''' суммы]" and triggers the amount step.
        ''' </summary>
        Public ВводСуммы As Boolean
        ''' <summary>
        ''' For ?-lines, the text after the first separator. Its first letter gives the question
        ''' type through ТипCT, and its later words give the default value, the bounds or the choice
        ''' list.
        ''' </summary>
        Public Контекст As String
        ''' <summary>
        ''' Set when the name starts with @ after leading spaces, and also by
        ''' ПометитьУзлыВыбораСчёта for siblings of an amount or terminator first child.
        ''' </summary>
        Public ВыборСчета As Boolean
    End Class

    ''' <summary>
    ''' Created in ПостроитьПанельВвода rather than by the designer. It is declared WithEvents so
    ''' that ПолеДата_KeyDown can handle Enter.
    ''' </summary>
    Private WithEvents ПолеДата As DateTimePicker

    ''' <summary>
    ''' Place of the operation within its day, written into the PD= key of the header: "-1" means at
    ''' the start of the day, "1" at the end, and "0" in general order.
    ''' </summary>
    Private _позицияВДне As String = "0"

    ''' <summary>
    ''' Code of the operation being rewritten. When it is non-empty, the header uses KEY= instead of
    ''' position and date, and the old-path logic is active.
    ''' </summary>
    Public КодПеребивки As String = ""

    ''' <summary>
    ''' Date handed over by НастроитьПерезапись. Load applies it only after the panel has set the
    ''' default date.
    ''' </summary>
    Private _предзаполнДата As Date?

    ''' <summary>
    ''' Old field values keyed by field label (МеткаПоля), offered as defaults while the old path is
    ''' still followed. They are set to Nothing as soon as the path diverges.
    ''' </summary>
    Private _старыеЗначенияПолей As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Kind names of the rewritten operation from the top level down, parsed from its raw body.
    ''' Index i matches TreeNode.Level i.
    ''' </summary>
    Private _старыйПуть As List(Of String) = Nothing

    ''' <summary>
    ''' Old sub-accounts in their order of appearance, matched to account questions by position in
    ''' СтарыйСубсчётДляУзла.
    ''' </summary>
    Private _старыеСубсчета As List(Of String) = Nothing

    ''' <summary>
    ''' True while the user's choices still match _старыйПуть. Once it is cleared, nothing in this
    ''' class sets it back to true, so old values stay suppressed.
    ''' </summary>
    Private _путьАктуален As Boolean = False

    ''' <summary>
    ''' Shared across form instances, so the kind path of the last successfully written operation
    ''' survives closing the form. It is used to preselect branches for the next new operation.
    ''' </summary>
    Private Shared _путьПрошлойОперации As List(Of String) = Nothing

    ''' <summary>
    ''' Window size follows the full-screen mode first, then the presence of normal-sized children,
    ''' and then the user's setting.
    ''' </summary>
    Private Sub ДеревоВидов_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = ЗначкиОкон.ЗначокДереваВидов()
        If Main.РежимВоВесьЭкран Then
            WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then
            ' Пользователь выбрал "нормальный размер по умолчанию"
            Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            WindowState = FormWindowState.Maximized
        End If
        ' Lets the form's KeyDown see Escape before the focused control does.
        KeyPreview = True
        ПостроитьДерево()
        ПостроитьПанельВвода()
        ' The prefilled date is set after ПостроитьПанельВвода has created the picker. The empty
        ' Catch leaves the default in place when the picker rejects the value.
        If _предзаполнДата.HasValue Then
            Try
                ПолеДата.Value = _предзаполнДата.Value
            Catch
            End Try
        End If
        ' Selecting a node raises AfterSelect, which updates the ribbon. That is only possible
        ' now, because the ribbon label and the date picker already exist.
        If ДеревоTreeView.Nodes.Count > 0 Then
            ДеревоTreeView.SelectedNode = ДеревоTreeView.Nodes(0)
        End If
    End Sub

    ''' <summary>
    ''' Stores everything needed to rewrite an existing operation. Load and Shown read the date and
    ''' code stored here, so the call takes full effect only before the form is shown. For example,
    ''' a raw body "A·B·■123·" yields the old path [A, B] and the sub-accounts [123].
    ''' </summary>
    Public Sub НастроитьПерезапись(
        код As String,
        дата As Date,
        позиция As String,
        сумма As String,
        коммент As String,
        Optional старыеЗначения As Dictionary(Of String, String) = Nothing,
        Optional сыроеТело As String = "")
        КодПеребивки = If(код, "").Trim()
        _предзаполнДата = дата
        ' A missing position falls back to general order.
        _позицияВДне = If(String.IsNullOrEmpty(позиция), "0", позиция)
        _сумма = If(сумма, "")
        _коммент = If(коммент, "")
        _старыеЗначенияПолей = старыеЗначения
        ' Both the path and the sub-accounts come from the same raw body. An empty body gives two
        ' empty lists, and the rewrite then has no old path to follow.
        _старыйПуть = РазобратьПутьВидов(сыроеТело)
        _старыеСубсчета = РазобратьСубсчета(сыроеТело)
        ' The old path counts as being followed only if it has at least one kind name.
        _путьАктуален = _старыйПуть IsNot Nothing AndAlso _старыйПуть.Count > 0
    End Sub

    ''' <summary>
    ''' Collects every section that starts with the sub-account marker, wherever it appears in the
    ''' body, with the marker removed and the text trimmed.
    ''' </summary>
    Private Shared Function РазобратьСубсчета(сыроеТело As String) As List(Of String)
        Dim список As New List(Of String)()
        If String.IsNullOrEmpty(сыроеТело) Then Return список
        Dim секции = сыроеТело.Split(Раздел)
        For Each с In секции
            If с.Length > 0 AndAlso с(0) = МаркерСубсчёта Then
                список.Add(с.Substring(1).Trim())
            End If
        Next
        Return список
    End Function

    ''' <summary>
    ''' Путь видов из сырого тела директивы операции: очищенные секции до первой
    ''' пустой секции или секции субсчёта. Сравнение с путём, введённым мастером, позволяет
    ''' понять, выбрал ли пользователь тот же самый путь или иной.
    ''' </summary>
    Private Shared Function РазобратьПутьВидов(сыроеТело As String) As List(Of String)
        ' Parsing stops at the first empty section, so a body that begins with the separator
        ' yields an empty path.
        Dim путь As New List(Of String)
        If String.IsNullOrEmpty(сыроеТело) Then Return путь
        Dim секции = сыроеТело.Split(Раздел)
        For i = 0 To секции.Length - 1
            Dim с = секции(i)
            ' AndAlso binds tighter than OrElse: the loop stops at an empty section or at a
            ' section that begins with the sub-account marker.
            If с = "" OrElse с.Length > 0 AndAlso с(0) = МаркерСубсчёта Then Exit For
            путь.Add(с.Trim())
        Next
        Return путь
    End Function

    ''' <summary>
    ''' In rewrite mode the caption and status text announce the operation code. Focus goes to the
    ''' date either way, because Enter on the date is what moves the user into the tree.
    ''' </summary>
    Private Sub ДеревоВидов_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If КодПеребивки <> "" Then
            Text = "Перезапись операции " & КодПеребивки
            ToolStripStatusLabel1.Text = "Перезапись " & КодПеребивки & ": ENTER → выберите вид; сумма/комментарий подставлены. Дата и место в дне не меняются."
        End If
        If ПолеДата IsNot Nothing Then ПолеДата.Select()
    End Sub

    Private Sub ДеревоВидов_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Escape closes the whole form. The key is marked handled, so no control processes it as
        ' well.
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds the top panel holding the date picker and the ribbon label that shows the operation
    ''' assembled so far.
    ''' </summary>
    Private Sub ПостроитьПанельВвода()
        Dim панель As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .Padding = New Padding(6, 4, 6, 4)
        }
        Dim метка As New Label With {
            .Text = "Дата:",
            .Left = 6, .Top = 11, .Width = 42, .Height = 18,
            .AutoSize = False
        }
        панель.Controls.Add(метка)
        ПолеДата = New DateTimePicker With {
            .Left = 50, .Top = 8, .Width = 100,
            .TabIndex = 0,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "dd.MM.yyyy"
        }
        ПолеДата.Value = ДатаПоУмолчанию()
        панель.Controls.Add(ПолеДата)
        ' The ribbon label is anchored left and right, so it stretches with the form once its
        ' initial width is set.
        _лентаЛейбл = New Label With {
            .Left = 160, .Top = 4, .Width = 350, .Height = 48,
            .AutoSize = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = False,
            .ForeColor = Оформление.ЦветАкцента
        }
        панель.Controls.Add(_лентаЛейбл)
        Controls.Add(панель)
        ' The width is computed after the panel has been added to the form, so the panel's width
        ' is known; it has a floor of 100 pixels.
        _лентаЛейбл.Width = Math.Max(100, панель.ClientSize.Width - _лентаЛейбл.Left - панель.Padding.Right)
        ОбновитьЛенту()
    End Sub

    Private Sub ПолеДата_KeyDown(sender As Object, e As KeyEventArgs) Handles ПолеДата.KeyDown
        ' Enter on the date asks for the place in the day only for a new operation. A rewrite
        ' keeps its stored position. The move to the tree is posted with BeginInvoke, so it runs
        ' after this key event and any dialog have finished.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            If КодПеребивки = "" Then ВыбратьПозициюВДне()
            BeginInvoke(CType(AddressOf ПерейтиКДереву, MethodInvoker))
        End If
    End Sub

    ''' <summary>
    ''' Re-applies the accent colour after a theme change, both to the ribbon label and to every
    ''' group node at any depth.
    ''' </summary>
    Friend Sub ПрименитьТему()
        If _лентаЛейбл IsNot Nothing Then _лентаЛейбл.ForeColor = Оформление.ЦветАкцента
        ПерекраситьГруппы(ДеревоTreeView.Nodes)
    End Sub

    Private Sub ПерекраситьГруппы(узлы As TreeNodeCollection)
        For Each n As TreeNode In узлы
            Dim у = TryCast(n.Tag, УзелДерева)
            If у IsNot Nothing AndAlso у.Группа Then n.ForeColor = Оформление.ЦветАкцента
            ПерекраситьГруппы(n.Nodes)
        Next
    End Sub

    ''' <summary>
    ''' Finds a screen point to the right of the visible node text, so question dialogs do not cover
    ''' the tree. For example, with a client width of 800 and a widest visible node ending at 500,
    ''' the edge is clamped to 400 and the point is (424, 8) in tree coordinates.
    ''' </summary>
    Friend Function ТочкаДляОкнаВопроса() As Point
        Dim правая As Integer = 0
        Dim n = ДеревоTreeView.TopNode
        ' Only nodes whose top edge is inside the visible client area are measured.
        Do While n IsNot Nothing AndAlso n.Bounds.Top < ДеревоTreeView.ClientSize.Height
            правая = Math.Max(правая, n.Bounds.Right)
            n = n.NextVisibleNode
        Loop
        ' When no node is visible, the left third of the tree is used instead.
        If правая <= 0 Then правая = ДеревоTreeView.ClientSize.Width \ 3
        правая = Math.Min(правая, ДеревоTreeView.ClientSize.Width \ 2)
        Return ДеревоTreeView.PointToScreen(New Point(правая + 24, 8))
    End Function

    ''' <summary>
    ''' Returns the area of the MDI client that a chooser form should fill, to the right of and
    ''' below the question point. For example, in a 1200×800 area with the point at (424, 60), it
    ''' returns a 772×736 rectangle.
    ''' </summary>
    Friend Function ОбластьДляФормыВыбора() As Rectangle
        Dim точка = Main.ТочкаВОбластиMDI(ТочкаДляОкнаВопроса())
        Dim размер = Main.РазмерОбластиMDI
        If точка.X < 0 Then точка.X = 0
        If точка.Y < 0 Then точка.Y = 0
        ' Minimum sizes of 420×300 keep the chooser usable even when the point lies near the
        ' area's right or bottom edge.
        Dim ш = Math.Max(420, размер.Width - точка.X - 4)
        Dim в = Math.Max(300, размер.Height - точка.Y - 4)
        Return New Rectangle(точка, New Size(ш, в))
    End Function

    ''' <summary>
    ''' Places the tree selection after the date has been confirmed. The first choice is the old
    ''' operation's top branch when rewriting, then the last operation's top branch for a new
    ''' operation, and otherwise the first node.
    ''' </summary>
    Private Sub ПерейтиКДереву()
        ДеревоTreeView.Select()
        ДеревоTreeView.Focus()
        ' Дата выбрана — ведём на старый путь операции, если он есть.
        If _путьАктуален AndAlso _старыйПуть IsNot Nothing AndAlso _старыйПуть.Count > 0 Then
            ' Only the top-level collection is searched here. Deeper steps of the old path are
            ' followed one level at a time by СледующаяВетвьПоСтаромуПути when the user presses
            ' Enter.
            Dim ветвь = НайтиВетвьПоИмени(ДеревоTreeView.Nodes, _старыйПуть(0))
            If ветвь IsNot Nothing Then
                ДеревоTreeView.SelectedNode = ветвь
                Return
            Else
                ' Старой ветви нет в актуальном дереве — показываем этот факт, чтобы
                ' пользователь не терял контекста.
                Dim верх = String.Join(" | ", ДеревоTreeView.Nodes.Cast(Of TreeNode)().Select(Function(узел) ИмяУзла(узел)))
                ' When the old branch is missing, the code falls through to the rules below. In
                ' rewrite mode, the last-operation branch is skipped, so the first node is
                ' selected if nothing else is.
                ToolStripStatusLabel1.Text = "Старая ветвь не найдена. Ищу: «" & _старыйПуть(0) & "». Верхние ветви: " & верх
            End If
        End If
        ' Путь прошлой операции — только для новой операции и с верхнего уровня.
        Dim старт = ДеревоTreeView.SelectedNode Is Nothing OrElse ДеревоTreeView.SelectedNode.Level = 0
        ' The last operation's path applies only to new operations and only when the selection is
        ' empty or at the top level, so a deeper selection is not overridden.
        If КодПеребивки = "" AndAlso старт AndAlso _путьПрошлойОперации IsNot Nothing AndAlso _путьПрошлойОперации.Count > 0 Then
            Dim ветвь = НайтиВетвьПоИмени(ДеревоTreeView.Nodes, _путьПрошлойОперации(0))
            If ветвь IsNot Nothing Then
                ДеревоTreeView.SelectedNode = ветвь
                Return
            End If
        End If
        If ДеревоTreeView.SelectedNode Is Nothing AndAlso ДеревоTreeView.Nodes.Count > 0 Then
            ДеревоTreeView.SelectedNode = ДеревоTreeView.Nodes(0)
        End If
    End Sub

    ''' <summary>
    ''' The name used for path matching: the УзелДерева name when a tag is present, otherwise the
    ''' node text, trimmed in both cases. A missing node gives "".
    ''' </summary>
    Private Shared Function ИмяУзла(t As TreeNode) As String
        If t Is Nothing Then Return ""
        Dim у = TryCast(t.Tag, УзелДерева)
        Dim имя = If(у Is Nothing, If(t.Text, ""), If(у.Имя, ""))
        Return имя.Trim()
    End Function

    ''' <summary>
    ''' Matching is ordinal and case-sensitive, and it looks only at the given collection, not at
    ''' its descendants.
    ''' </summary>
    Private Shared Function НайтиВетвьПоИмени(узлы As TreeNodeCollection, имя As String) As TreeNode
        For Each t As TreeNode In узлы
            If String.Equals(ИмяУзла(t), имя, StringComparison.Ordinal) Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Called before Enter acts on a tree node. If the node's name differs from the old path at the
    ''' same level, the rewrite stops using old values. Nodes deeper than the old path give no
    ''' verdict here; СверитьПутьСоСтарым catches them when the wizard starts.
    ''' </summary>
    Private Sub ОтметитьОтклонениеПути(вУзел As TreeNode)
        If КодПеребивки = "" OrElse Not _путьАктуален OrElse _старыйПуть Is Nothing Then Return
        Dim уровень = вУзел.Level
        If уровень >= _старыйПуть.Count Then Return
        If Not String.Equals(ИмяУзла(вУзел), _старыйПуть(уровень), StringComparison.Ordinal) Then
            _путьАктуален = False
            ' The old values and sub-accounts are discarded rather than just hidden, so returning
            ' to the old branch later does not bring them back.
            _старыеЗначенияПолей = Nothing
            _старыеСубсчета = Nothing
            ToolStripStatusLabel1.Text = "Выбран новый путь — старые значения параметров больше не подставляются"
        End If
    End Sub

    ''' <summary>
    ''' Picks the child of the given node that continues the guide path one level deeper. In rewrite
    ''' mode this is the old path, and only while it is still followed; otherwise it is the last
    ''' operation's path. Nothing means the caller falls back to the first child.
    ''' </summary>
    Private Function СледующаяВетвьПоСтаромуПути(родитель As TreeNode) As TreeNode
        If родитель Is Nothing Then Return Nothing
        Dim уровень = родитель.Level + 1
        If КодПеребивки <> "" Then
            If Not _путьАктуален OrElse _старыйПуть Is Nothing OrElse уровень >= _старыйПуть.Count Then Return Nothing
            Return НайтиВетвьПоИмени(родитель.Nodes, _старыйПуть(уровень))
        Else
            If _путьПрошлойОперации Is Nothing OrElse уровень >= _путьПрошлойОперации.Count Then Return Nothing
            Return НайтиВетвьПоИмени(родитель.Nodes, _путьПрошлойОперации(уровень))
        End If
    End Function

    ''' <summary>Реальный путь видов текущей операции — только НЕ-суммовые виды (без ?-полей).
    ''' Сравнивается со старым путём для проверки, что выбран тот же сценарий.</summary>
    Private Function ПутьВидовУзла(лист As TreeNode) As List(Of String)
        ' The path stops at the first amount, account, nameless or ?-field link, so only the
        ' leading kind names count. This matches the way РазобратьПутьВидов stops at the first
        ' sub-account section.
        Dim путь As New List(Of String)
        For Each у In ЗвеньяУзлов(лист)
            If у.ВводСуммы Then Exit For
            ' Субсчёт — не вид операции; на путь не влияет.
            If у.ВыборСчета Then Exit For
            If (If(у.Имя, "")).Trim() = "" Then Exit For
            If у.Имя IsNot Nothing AndAlso у.Имя.StartsWith("?", StringComparison.Ordinal) Then Exit For
            путь.Add((If(у.Имя, "")).Trim())
        Next
        Return путь
    End Function

    ''' <summary>Сверка реального пути с _старыйПуть. При расхождении путь больше не актуален —
    ''' параметры дальше вводятся по дереву с нуля, без подстановки старых значений.</summary>
    Private Sub СверитьПутьСоСтарым(лист As TreeNode)
        If КодПеребивки = "" OrElse Not _путьАктуален OrElse _старыйПуть Is Nothing Then Return
        Dim тек = ПутьВидовУзла(лист)
        ' Both length and every name must match exactly. For example, an old path [A, B] against a
        ' current path [A, B, C] counts as a divergence.
        Dim равно = тек.Count = _старыйПуть.Count
        If равно Then
            For i = 0 To тек.Count - 1
                If Not String.Equals(тек(i), _старыйПуть(i), StringComparison.Ordinal) Then
                    равно = False
                    Exit For
                End If
            Next
        End If
        If Not равно Then
            _путьАктуален = False
            _старыеЗначенияПолей = Nothing
            _старыеСубсчета = Nothing
        End If
    End Sub

    ''' <summary>Старое значение субсчёта для данного вопроса, если путь директивы всё ещё актуален.
    ''' Ищется в _старыеСубсчета по порядковому индексу узла ВыборСчета среди таких же в пути.</summary>
    Private Function СтарыйСубсчётДляУзла(текущийУзел As УзелДерева) As String
        If Not _путьАктуален OrElse _старыеСубсчета Is Nothing OrElse _выбранныйЛист Is Nothing Then Return ""
        Dim индекс = 0
        For Each у In ЗвеньяУзлов(_выбранныйЛист)
            If у.ВыборСчета Then
                ' The comparison is by reference, so the node must be the same УзелДерева instance
                ' that ЗвеньяУзлов returns for the chosen leaf.
                If у Is текущийУзел Then
                    Return If(индекс < _старыеСубсчета.Count, _старыеСубсчета(индекс), "")
                End If
                индекс += 1
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The order matters: index 0 maps to position "0", index 1 to "-1" and index 2 to "1" in
    ''' ВыбратьПозициюВДне and ПозицияВДнеТекст.
    ''' </summary>
    Private Shared ReadOnly _названияПозиций As String() = {
        "В общем порядке", "В начале дня", "В конце дня"
    }

    ''' <summary>
    ''' Asks for the place in the day as a C-type choice, preselecting the current setting. If the
    ''' dialog is cancelled, the position is left unchanged.
    ''' </summary>
    Private Sub ВыбратьПозициюВДне()
        Dim варианты As New List(Of String)(_названияПозиций)
        Dim окно As New ОкноВопроса()
        окно.Настроить(
            "Место операции в дне",
            "Куда поместить операцию:",
            "C"c,
            варианты, Nothing,
            ПозицияВДнеТекст(),
            ТекстЛенты(), 0)
        окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
        If окно.ShowDialog(Me) = DialogResult.OK Then
            Dim позиция = окно.Значение
            ' Answers are matched against the display names. Anything other than the start or end
            ' name, including free text, means general order.
            If позиция = _названияПозиций(1) Then
                _позицияВДне = "-1"
            ElseIf позиция = _названияПозиций(2) Then
                _позицияВДне = "1"
            Else
                _позицияВДне = "0"
            End If
            ОбновитьЛенту()
        End If
    End Sub

    ''' <summary>Название выбранной позиции для отображения в лейбле дерева.</summary>
    Private Function ПозицияВДнеТекст() As String
        ' The reverse of the mapping in ВыбратьПозициюВДне. Any value other than "-1" or "1" shows
        ' as general order.
        Select Case _позицияВДне
            Case "-1" : Return _названияПозиций(1)
            Case "1" : Return _названияПозиций(2)
            Case Else : Return _названияПозиций(0)
        End Select
    End Function

    ''' <summary>
    ''' The single-choice chooser currently open. It is declared WithEvents so that ПередатьВыбор
    ''' and ФормаВыбораЗакрыта receive its events.
    ''' </summary>
    Private WithEvents _формаВыбора As ВыборСчета
    ''' <summary>
    ''' The question node whose answer the open chooser or multi-row form will deliver.
    ''' </summary>
    Private _узелВыбора As УзелДерева
    ''' <summary>
    ''' Set when the chooser reports a value. ФормаВыбораЗакрыта uses it to tell a completed choice
    ''' from a chooser that was simply closed.
    ''' </summary>
    Private _выборПолучен As Boolean
    ''' <summary>
    ''' Records that the tree was maximized when a chooser shrank it, so ВернутьРазворотДерева can
    ''' maximize it again afterwards.
    ''' </summary>
    Private _деревоРазвернуть As Boolean

    Private _лентаЛейбл As Label
    ''' <summary>
    ''' The node last highlighted in the tree. The ribbon falls back to it when no leaf has been
    ''' chosen.
    ''' </summary>
    Private _текущийУзелДерева As TreeNode
    ''' <summary>
    ''' The leaf whose path the wizard is working on. While it is Nothing, no directive can be
    ''' built.
    ''' </summary>
    Private _выбранныйЛист As TreeNode
    Private _сумма As String = ""
    Private _коммент As String = ""

    ''' <summary>
    ''' Recent answers per field label, newest first and capped at 20 entries by ДобавитьВИсторию.
    ''' They are offered as suggestions in question dialogs, and НоваяОперация clears them.
    ''' </summary>
    Private ReadOnly _история As New Dictionary(Of String, List(Of String))()

    ''' <summary>
    ''' Answers keyed by node reference. This is the single store that СобратьКонтекст, ТекстЛенты
    ''' and ТелоO all read.
    ''' </summary>
    Private ReadOnly _значенияУзлов As New Dictionary(Of УзелДерева, String)()

    ''' <summary>
    ''' True from the start of the wizard until the comment is accepted or the wizard is cancelled.
    ''' Choosers and the deferred maximize check it.
    ''' </summary>
    Private _мастерАктивен As Boolean = False
    ''' <summary>
    ''' Questions that precede the amount in the leaf's path.
    ''' </summary>
    Private _мастерВопросы As New List(Of УзелДерева)()
    ''' <summary>
    ''' Index into whichever list АктивныйСписок returns. It is reset to 0 when the phase switches
    ''' to the questions after the amount.
    ''' </summary>
    Private _мастерИндекс As Integer
    ''' <summary>
    ''' Account questions that follow the amount link, including sibling accounts that ЗвеньяУзлов
    ''' appends after an amount leaf.
    ''' </summary>
    Private _мастерСчетаПослеСуммы As New List(Of УзелДерева)()
    Private _фазаПослеСуммы As Boolean
    ''' <summary>
    ''' False when the leaf's path has no amount node. The amount dialog is then skipped, and
    ''' ЗаписатьОперацию does not demand an amount.
    ''' </summary>
    Private _видИспользуетСумму As Boolean = True

    ''' <summary>
    ''' Turned on when any question or the amount is left blank. The blank answers become columns of
    ''' the multi-row form.
    ''' </summary>
    Private _групповойРежим As Boolean = False
    ''' <summary>
    ''' The account node whose rows come from the multi-row form. Each row's account is written into
    ''' this node's answer when the directive is built.
    ''' </summary>
    Private _групповойУзел As УзелДерева = Nothing
    Private ReadOnly _мнКолонки As New List(Of МнКолонка)()
    Private ReadOnly _мнСтроки As New List(Of МнСтрока)()
    Private _мнФорма As МногострочнаяФорма

    ''' <summary>
    ''' One column of the multi-row form. It is either a blank ?-field question (Узел set) or the
    ''' amount (ЭтоСумма set, Узел Nothing).
    ''' </summary>
    Private Class МнКолонка
        Public Узел As УзелДерева
        Public Метка As String
        Public Тип As Char
        Public Контекст As String
        Public ЭтоСумма As Boolean
        Public МаксДлина As Integer
    End Class

    ''' <summary>
    ''' One row returned by the multi-row form: an account and its values, keyed by the column
    ''' objects of _мнКолонки.
    ''' </summary>
    Private Class МнСтрока
        Public Счёт As String
        Public ReadOnly Значения As New Dictionary(Of МнКолонка, String)()
    End Class

    Private Sub ПодготовитьВопросы(лист As TreeNode)
        _мастерВопросы = New List(Of УзелДерева)()
        _мастерСчетаПослеСуммы = New List(Of УзелДерева)()
        _видИспользуетСумму = False
        Dim послеСуммы As Boolean = False
        For Each у In ЗвеньяУзлов(лист)
            If у.ВводСуммы Then
                _видИспользуетСумму = True
                послеСуммы = True
            ElseIf у.Имя.StartsWith("?", StringComparison.Ordinal) OrElse у.ВыборСчета Then
                If послеСуммы Then
                    _мастерСчетаПослеСуммы.Add(у)
                Else
                    _мастерВопросы.Add(у)
                End If
            End If
        Next
    End Sub

    Private Function АктивныйСписок() As List(Of УзелДерева)
        If Not _фазаПослеСуммы Then Return _мастерВопросы
        Return _мастерСчетаПослеСуммы
    End Function

    ''' <summary>
    ''' Starts the wizard for a leaf. It compares the path with the old one first, so old values are
    ''' already dropped when the questions are prepared, and then clears all multi-row state from
    ''' any earlier attempt.
    ''' </summary>
    Private Sub ЗапуститьМастер(лист As TreeNode)
        If лист Is Nothing Then Return
        _выбранныйЛист = лист
        СверитьПутьСоСтарым(лист)
        ПодготовитьВопросы(лист)
        _мастерАктивен = True
        _фазаПослеСуммы = False
        _групповойРежим = False
        _групповойУзел = Nothing
        _мнКолонки.Clear()
        _мнСтроки.Clear()
        _мастерИндекс = 0
        ОбновитьЛенту()
        СледующийШагМастера()
    End Sub

    ''' <summary>
    ''' Runs questions from the active list until one needs a separate form. Account and R-type
    ''' questions open a non-modal chooser and return; the chooser's events later advance
    ''' _мастерИндекс and post this method again. Once the list is exhausted, it moves on to the
    ''' amount, or to the comment after the amount phase.
    ''' </summary>
    Private Sub СледующийШагМастера()
        Dim список = АктивныйСписок()
        Do While _мастерИндекс < список.Count
            Dim узел = список(_мастерИндекс)
            If узел.ВыборСчета Then
                ПредложитьГруппуИОткрыть(узел)
                Return
            End If
            ' The question type comes from the first letter of the node's context. An empty or
            ' unknown context is treated as S.
            Dim тип = ТипCT(узел.Контекст)
            Dim метка = МеткаПоля(узел.Имя)
            If тип = "R"c Then
                ОткрытьВыборДляМастера(узел)
                Return
            End If
            Dim значение As String = ""
            _значенияУзлов.TryGetValue(узел, значение)
            If значение Is Nothing Then значение = ""
            ' Default order: the answer already given in this session, then the rewritten
            ' operation's value under the same label, and finally, for N and S questions, the
            ' second word of the context.
            If значение = "" AndAlso _старыеЗначенияПолей IsNot Nothing Then
                Dim старое As String = ""
                If _старыеЗначенияПолей.TryGetValue(метка, старое) Then значение = If(старое, "")
            End If
            If значение = "" Then
                ' For example, a context "N·5·0·100" has the words N, 5, 0 and 100, so the default
                ' is 5. ПроверитьЧисло later reads 0 and 100 as the bounds.
                If тип = "N"c OrElse тип = "S"c Then значение = СловоCT(узел.Контекст, 2)
            End If
            Dim варианты = If(тип = "C"c, ВариантыC(узел.Контекст), Nothing)
            Dim заголовок = "Шаг " & (_мастерИндекс + 1) & " из " & список.Count & ": " & метка
            Dim окно As New ОкноВопроса()
            окно.Настроить(заголовок, метка, тип, варианты, ИсторияПоМетке(метка), значение, ТекстЛенты(), ДлинаОтвета)
            окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
            ВывестиДеревоВперёд()
            ' Cancelling any question abandons the whole operation, not just this step.
            If окно.ShowDialog(Me) <> DialogResult.OK Then
                ОтменитьМастер()
                Return
            End If
            ' An X question whose dialog asks for the form is turned into a chooser for the same
            ' node. The loop returns, and the chooser's events resume the wizard.
            If тип = "X"c AndAlso окно.ВыполнитьФорму Then
                ОткрытьВыборДляМастера(узел)
                Return
            End If
            Dim ответ = окно.Значение.Trim()
            ' Commas become dots before the check, so "1,5" is stored as "1.5".
            If тип = "N"c Then ответ = ответ.Replace(","c, "."c)
            If тип = "N"c AndAlso ответ <> "" Then
                ' An invalid number is stored as typed and the same index is asked again, so the
                ' dialog reopens with the rejected text prefilled.
                Dim ошибка = ПроверитьЧисло(ответ, узел.Контекст, метка)
                If ошибка <> "" Then
                    MessageBox.Show(ошибка, "Проверьте значение", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    _значенияУзлов(узел) = ответ
                    Continue Do
                End If
            End If
            ' A blank answer turns the field into a multi-row column, added once per node even if
            ' the question is asked again. If no account question follows to open the multi-row
            ' form, the blank stays unfilled and ЗаписатьОперацию refuses to send.
            If ответ = "" Then
                If Not _мнКолонки.Any(Function(к) к.Узел Is узел) Then
                    _мнКолонки.Add(New МнКолонка With {
                        .Узел = узел,
                        .Метка = метка,
                        .Тип = тип,
                        .Контекст = узел.Контекст,
                        .ЭтоСумма = False,
                        .МаксДлина = ДлинаОтвета
                    })
                End If
                _групповойРежим = True
            End If
            _значенияУзлов(узел) = ответ
            ' Only X answers are remembered as history here. ТелоO adds X values again when the
            ' directive is built.
            If тип = "X"c AndAlso ответ <> "" Then ДобавитьВИсторию(метка, ответ)
            _мастерИндекс += 1
            ОбновитьЛенту()
        Loop
        ' The end of the after-amount list leads to the comment. The end of the first list leads
        ' to the amount, which then switches the phase.
        If _фазаПослеСуммы Then
            ШагКомментария()
            Return
        End If
        ШагСуммы()
    End Sub

    ''' <summary>
    ''' Asks for the amount and then switches to the after-amount phase, whose account questions run
    ''' before the comment. A kind without an amount node skips the dialog but still passes through
    ''' the same phase switch.
    ''' </summary>
    Private Sub ШагСуммы()
        If Not _видИспользуетСумму Then
            _сумма = ""
            ОбновитьЛенту()
            _фазаПослеСуммы = True
            _мастерИндекс = 0
            If _мастерСчетаПослеСуммы.Count > 0 Then
                СледующийШагМастера()
                Return
            End If
            ШагКомментария()
            Return
        End If
        Dim окно As New ОкноВопроса()
        окно.Настроить("Сумма операции", "Сумма:", "N"c, Nothing, Nothing, _сумма, ТекстЛенты(), ДлинаСуммы)
        окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
        ВывестиДеревоВперёд()
        If окно.ShowDialog(Me) <> DialogResult.OK Then
            ОтменитьМастер()
            Return
        End If
        Dim сумма = окно.Значение.Trim()
        ' A blank amount becomes a multi-row column, so each row can carry its own amount.
        If сумма = "" Then
            If Not _мнКолонки.Any(Function(к) к.ЭтоСумма) Then
                _мнКолонки.Add(New МнКолонка With {
                    .Узел = Nothing,
                    .Метка = "Сумма:",
                    .Тип = "N"c,
                    .Контекст = "",
                    .ЭтоСумма = True,
                    .МаксДлина = ДлинаСуммы
                })
            End If
            _групповойРежим = True
            _сумма = ""
        Else
            ' An invalid amount reopens the dialog through recursion, prefilled with the previous
            ' stored amount rather than with the rejected input.
            Dim ошибка = ПроверитьЧисло(сумма, "", "Сумма")
            If ошибка <> "" Then
                MessageBox.Show(ошибка, "Сумма", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ШагСуммы()
                Return
            End If
            _сумма = сумма.Replace(","c, "."c)
        End If
        ОбновитьЛенту()
        _фазаПослеСуммы = True
        _мастерИндекс = 0
        If _мастерСчетаПослеСуммы.Count > 0 Then
            СледующийШагМастера()
            Return
        End If
        ШагКомментария()
    End Sub

    ''' <summary>
    ''' Last wizard step. The wizard flag is cleared before writing, because the deferred maximize
    ''' in ВернутьРазворотДерева does nothing while the wizard is active.
    ''' </summary>
    Private Sub ШагКомментария()
        Dim окно As New ОкноВопроса()
        окно.Настроить("Комментарий операции", "Комментарий (необязательно):", "S"c, Nothing, Nothing, _коммент, ТекстЛенты(), ДлинаКомментария)
        окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
        ВывестиДеревоВперёд()
        If окно.ShowDialog(Me) <> DialogResult.OK Then
            ОтменитьМастер()
            Return
        End If
        ' Unlike the questions, the comment is stored without any check of its content.
        _коммент = окно.Значение.Trim()
        _мастерАктивен = False
        ОбновитьЛенту()
        ЗаписатьОперацию()
        ВернутьРазворотДерева()
    End Sub

    ''' <summary>
    ''' Cancelling resets the whole input, including history, position and chosen leaf, but not the
    ''' date or the rewrite settings.
    ''' </summary>
    Private Sub ОтменитьМастер()
        _мастерАктивен = False
        ВернутьРазворотДерева()
        НоваяОперация()
        ToolStripStatusLabel1.Text = "Ввод операции отменён"
    End Sub

    ''' <summary>
    ''' If any blank answers were collected, this account question opens the multi-row form, with
    ''' one row per account. Otherwise it opens a single-account chooser.
    ''' </summary>
    Private Sub ПредложитьГруппуИОткрыть(узел As УзелДерева)
        If _мнКолонки.Count > 0 Then
            _групповойРежим = True
            _групповойУзел = узел
            ОткрытьМногострочнуюФорму(узел)
            Return
        End If
        ОткрытьВыборДляМастера(узел)
    End Sub

    ''' <summary>
    ''' Opens the multi-row form with one column per blank answer, in _мнКолонки order.
    ''' МнФормаЗавершена later maps the result values back to columns by the same index.
    ''' </summary>
    Private Sub ОткрытьМногострочнуюФорму(узел As УзелДерева)
        Dim запрос = "R " & узел.Имя.Trim()
        Dim контекст = СобратьКонтекст(узел)
        _узелВыбора = узел
        _мнФорма = New МногострочнаяФорма With {
            .ЗапросДляОтчФормы = запрос,
            .КонтекстОперации = контекст,
            .MdiParent = Main
        }
        For Each к In _мнКолонки
            _мнФорма.ЗаголовкиКолонок.Add(к.Метка)
            _мнФорма.ТипыКолонок.Add(к.Тип)
        Next
        _мнФорма.Text = "Многострочный выбор — " & ТекстЛенты()
        ' The handler is removed in МнФормаЗавершена, so a finished form does not call back again.
        AddHandler _мнФорма.ВводЗавершён, AddressOf МнФормаЗавершена
        ToolStripStatusLabel1.Text = "Многострочный выбор → " & запрос.Replace(Раздел, "·"c)
        Dim область = ОбластьДляФормыВыбора()
        ' A maximized tree is reduced to fill the MDI area, so the chooser can show next to it.
        ' The flag remembers this for ВернутьРазворотДерева, even across several choosers.
        _деревоРазвернуть = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        If _деревоРазвернуть Then
            WindowState = FormWindowState.Normal
            Bounds = New Rectangle(Point.Empty, Main.РазмерОбластиMDI)
        End If
        _мнФорма.StartPosition = FormStartPosition.Manual
        _мнФорма.ГраницыДоПоказа = область
        _мнФорма.Show()
        Try
            _мнФорма.Activate()
            _мнФорма.BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The field is cleared before anything else, so a second completion event finds Nothing and
    ''' returns at once.
    ''' </summary>
    Private Sub МнФормаЗавершена()
        Dim форма = _мнФорма
        _мнФорма = Nothing
        If форма Is Nothing Then Return
        RemoveHandler форма.ВводЗавершён, AddressOf МнФормаЗавершена
        ВернутьРазворотДерева()
        ' A form closed without confirmation cancels the whole wizard.
        If Not форма.Подтверждено Then
            ОтменитьМастер()
            Return
        End If
        _мнСтроки.Clear()
        For Each результат In форма.Результат
            Dim строка As New МнСтрока With {.Счёт = результат.Счёт}
            For i = 0 To _мнКолонки.Count - 1
                строка.Значения(_мнКолонки(i)) = If(i < результат.Значения.Count, результат.Значения(i), "")
            Next
            _мнСтроки.Add(строка)
        Next
        ОбновитьЛенту()
        ' The group account question is now answered. The next step is posted with BeginInvoke, so
        ' it starts after this event handler has returned.
        _мастерИндекс += 1
        ВывестиДеревоВперёд()
        BeginInvoke(New MethodInvoker(AddressOf СледующийШагМастера))
    End Sub

    ''' <summary>
    ''' Opens a single-choice chooser for an account node or an R-type field and returns at once.
    ''' ПередатьВыбор or ФормаВыбораЗакрыта continues the wizard.
    ''' </summary>
    Private Sub ОткрытьВыборДляМастера(узел As УзелДерева)
        Dim запрос As String
        Dim заголовок As String
        If узел.ВыборСчета Then
            запрос = "R " & узел.Имя.Trim()
            заголовок = "Выбор субсчёта: " & узел.Имя.Trim()
        Else
            ' A field question without a context has no request to send, so it is skipped rather
            ' than blocking the wizard.
            If String.IsNullOrEmpty(узел.Контекст) Then
                ToolStripStatusLabel1.Text = "У вопроса нет формы выбора (пустой CT) — пропуск"
                _мастерИндекс += 1
                СледующийШагМастера()
                Return
            End If
            запрос = "R" & узел.Контекст.Substring(1)
            заголовок = "Выбор: " & МеткаПоля(узел.Имя)
        End If
        Dim контекст = СобратьКонтекст(узел)
        _узелВыбора = узел
        _выборПолучен = False
        _формаВыбора = New ВыборСчета With {
            .ЗапросДляОтчФормы = запрос,
            .MdiParent = Main,
            .КонтекстОперации = контекст
        }
        ' Preselects the old sub-account by position for account nodes, or the old value under the
        ' field's label for other questions. Either one exists only while the rewrite path is
        ' still followed.
        Dim поУмолчанию As String = ""
        If узел.ВыборСчета Then
            поУмолчанию = СтарыйСубсчётДляУзла(узел)
        ElseIf _старыеЗначенияПолей IsNot Nothing Then
            _старыеЗначенияПолей.TryGetValue(МеткаПоля(узел.Имя), поУмолчанию)
        End If
        _формаВыбора.СчётПоУмолчанию = If(поУмолчанию, "")
        _формаВыбора.Text = заголовок & " — " & ТекстЛенты()
        ToolStripStatusLabel1.Text = "Форма выбора счёта → " & запрос.Replace(Раздел, "·"c)
        ПутьTextBox.Text = "Запрос формы выбора счёта:" & vbCrLf & запрос.Replace(Раздел, "·"c) & vbCrLf & "Контекст: " & контекст.Replace(Раздел, "·"c)
        Dim область = ОбластьДляФормыВыбора()
        _деревоРазвернуть = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        If _деревоРазвернуть Then
            WindowState = FormWindowState.Normal
            Bounds = New Rectangle(Point.Empty, Main.РазмерОбластиMDI)
        End If
        _формаВыбора.StartPosition = FormStartPosition.Manual
        _формаВыбора.ГраницыДоПоказа = область
        _формаВыбора.Show()
        Try
            _формаВыбора.Activate()
            _формаВыбора.BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the context passed to choosers: a MODOKEY pair with month and day, followed by pairs
    ''' for the ?-fields answered so far that come before the current node in the path. Blank
    ''' answers are left out, and C answers are cut to their first word.
    ''' </summary>
    Private Function СобратьКонтекст(текущийУзел As УзелДерева) As String
        Dim sb As New System.Text.StringBuilder()
        Dim месяц = ПолеДата.Value.Month.ToString("00")
        Dim день = ПолеДата.Value.Day.ToString("00")
        ' For example, the 5th day of the 3rd month gives the value "0305------".
        sb.Append(ПараКонтекста("MODOKEY", месяц & день & "------"))
        If _выбранныйЛист IsNot Nothing Then
            For Each у In ЗвеньяУзлов(_выбранныйЛист)
                If у Is текущийУзел Then Exit For
                If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    Dim знач As String = ""
                    _значенияУзлов.TryGetValue(у, знач)
                    знач = If(знач, "").Trim()
                    If знач <> "" Then
                        If ТипCT(у.Контекст) = "C"c Then знач = ПервоеСлово(знач)
                        sb.Append(ПараКонтекста(МеткаПоля(у.Имя), знач))
                    End If
                End If
            Next
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Produces a fixed-width pair: the name padded to 10 characters (not truncated) and the value
    ''' cut and padded to exactly 10. For example, ("MODOKEY", "0305------") gives "MODOKEY
    ''' 0305------".
    ''' </summary>
    Private Shared Function ПараКонтекста(имя As String, значение As String) As String
        Dim знач = If(значение.Length > 10, значение.Substring(0, 10), значение)
        Return имя.PadRight(10) & знач.PadRight(10)
    End Function

    ''' <summary>
    ''' Takes today's month and day in the year of the allowed start date. A day that does not exist
    ''' in that year, such as 29 February in a non-leap year, or a result outside the allowed range,
    ''' falls back to the start date.
    ''' </summary>
    Private Shared Function ДатаПоУмолчанию() As Date
        Dim сегодня = Date.Today
        Dim дата As Date
        Try
            дата = New Date(ГлобДанные.НачальнаяДата.Year, сегодня.Month, сегодня.Day)
        Catch
            дата = ГлобДанные.НачальнаяДата
        End Try
        If дата < ГлобДанные.НачальнаяДата OrElse дата > ГлобДанные.КонечнаяДата Then
            дата = ГлобДанные.НачальнаяДата
        End If
        Return дата
    End Function

    ''' <summary>
    ''' Stores the chooser's value for the waiting node and marks the choice as received, so the
    ''' chooser's later closing is not taken as a cancel. During the wizard, the next step is posted
    ''' rather than called directly.
    ''' </summary>
    Private Sub ПередатьВыбор(значение As String) Handles _формаВыбора.СчетИзменился
        If _узелВыбора IsNot Nothing Then _значенияУзлов(_узелВыбора) = значение
        _выборПолучен = True
        If _мастерАктивен Then
            _мастерИндекс += 1
            ОбновитьЛенту()
            ВывестиДеревоВперёд()
            BeginInvoke(New MethodInvoker(AddressOf СледующийШагМастера))
        End If
    End Sub

    ''' <summary>
    ''' Closing a chooser during the wizard without a choice cancels the wizard. After a choice, it
    ''' only restores the tree's maximized state.
    ''' </summary>
    Private Sub ФормаВыбораЗакрыта(отправитель As Object, аргументы As FormClosedEventArgs) Handles _формаВыбора.FormClosed
        If _мастерАктивен AndAlso Not _выборПолучен Then
            ОтменитьМастер()
            Return
        End If
        ВернутьРазворотДерева()
    End Sub

    Private Function ЕстьОткрытаяФормаВыбора() As Boolean
        If _формаВыбора IsNot Nothing AndAlso Not _формаВыбора.IsDisposed Then Return True
        If _мнФорма IsNot Nothing AndAlso Not _мнФорма.IsDisposed Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Maximizes the tree again once nothing is using the MDI area beside it. The check runs
    ''' deferred and re-tests the wizard flag and the open forms, because a new chooser may have
    ''' opened in the meantime.
    ''' </summary>
    Private Sub ВернутьРазворотДерева()
        If _деревоРазвернуть AndAlso Not IsDisposed AndAlso Not Disposing AndAlso IsHandleCreated Then
            BeginInvoke(New MethodInvoker(
                Sub()
                    Try
                        If IsDisposed Then Return
                        If _мастерАктивен OrElse ЕстьОткрытаяФормаВыбора() Then Return
                        _деревоРазвернуть = False
                        WindowState = FormWindowState.Maximized
                        If Main.РежимВоВесьЭкран Then Main.РазвернутьВсеДочерние()
                    Catch
                    End Try
                End Sub))
        End If
    End Sub

    Private Sub ОбновитьЛенту()
        If _лентаЛейбл IsNot Nothing Then _лентаЛейбл.Text = ТекстЛенты()
    End Sub

    Private Sub ВывестиДеревоВперёд()
        Try
            ' A minimized window is restored first, so Activate and BringToFront have something
            ' visible to raise.
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
            BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>Текст ленты: дата и позиция, путь видов и значения уже полученных
    ''' и вводимых параметров; на узлах-?-вопросах выводится метка поля с «…»,
    ''' чтобы пользователь видел, какие вопросы пройдены, а какие ещё ждут ответа.</summary>
    Private Function ТекстЛенты() As String
        ' For example, with a chosen leaf [Касса, ?x Цена] and an amount of 100, the result is
        ' "date (position) › Касса › Цена: … = 100" until Цена is answered.
        Dim части As New List(Of String)()
        части.Add(ПолеДата.Value.ToString("dd.MM") & " (" & ПозицияВДнеТекст() & ")")
        ' The chosen leaf wins; before a leaf is chosen, the highlighted node gives a preview of
        ' its path.
        Dim путь = If(_выбранныйЛист, _текущийУзелДерева)
        If путь IsNot Nothing Then
            For Each у In ЗвеньяУзлов(путь)
                If у.ВводСуммы Then Continue For
                If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    Dim знач As String = ""
                    _значенияУзлов.TryGetValue(у, знач)
                    Dim метка = МеткаПоля(у.Имя).TrimEnd(":"c, " "c)
                    части.Add(метка & ": " & If(String.IsNullOrEmpty(знач), "…", знач))
                ElseIf у.ВыборСчета Then
                    ' В групповом режиме показываем введённые строки; иначе — выбранный счёт.
                    If _групповойРежим AndAlso у Is _групповойУзел Then
                        Dim строки = New List(Of String)()
                        For Each мс In _мнСтроки
                            Dim пары = New List(Of String)()
                            For Each к In _мнКолонки
                                Dim зн As String = ""
                                мс.Значения.TryGetValue(к, зн)
                                пары.Add(к.Метка.TrimEnd(":"c, " "c) & "=" & If(String.IsNullOrEmpty(зн), "…", зн))
                            Next
                            строки.Add(мс.Счёт & "(" & String.Join(",", пары) & ")")
                        Next
                        части.Add(у.Имя.Trim() & " [строк " & _мнСтроки.Count & "]: " & If(_мнСтроки.Count = 0, "…", String.Join("; ", строки)))
                    Else
                        Dim счёт As String = ""
                        _значенияУзлов.TryGetValue(у, счёт)
                        части.Add(у.Имя.Trim() & ": " & If(String.IsNullOrEmpty(счёт), "…", ПервоеСлово(счёт)))
                    End If
                Else
                    части.Add(у.Имя)
                End If
            Next
        End If
        Dim итог = String.Join(" › ", части)
        ' The amount and the comment are appended only when they are non-blank.
        If _сумма.Trim() <> "" Then итог &= " = " & _сумма.Trim()
        If _коммент.Trim() <> "" Then итог &= "  «" & _коммент.Trim() & "»"
        Return итог
    End Function

    ''' <summary>
    ''' Returns the stored list itself when it exists, so the caller sees the same list that
    ''' ДобавитьВИсторию keeps updating.
    ''' </summary>
    Private Function ИсторияПоМетке(метка As String) As List(Of String)
        Dim значения As List(Of String) = Nothing
        If _история.TryGetValue(метка, значения) Then Return значения
        Return New List(Of String)()
    End Function

    ''' <summary>
    ''' Follows first children down to a node without children. Pressing Enter on a field, an amount
    ''' or a childless node therefore always starts the wizard from that chain's end.
    ''' </summary>
    Private Shared Function НайтиЛист(узел As TreeNode) As TreeNode
        Dim t = узел
        Do While t IsNot Nothing AndAlso t.Nodes.Count > 0
            t = t.Nodes(0)
        Loop
        Return t
    End Function

    ''' <summary>
    ''' Rebuilds the whole tree from the line list. The first line is a hidden root whose children
    ''' become top-level nodes, and each later line is attached to the most recent node one level
    ''' shallower.
    ''' </summary>
    Private Sub ПостроитьДерево()
        ДеревоTreeView.BeginUpdate()
        ДеревоTreeView.Nodes.Clear()
        Dim дерево As List(Of String) = ГлобДанные.Дерево
        If дерево Is Nothing OrElse дерево.Count = 0 Then
            ToolStripStatusLabel1.Text = "Дерево видов не получено от сервера"
            ДеревоTreeView.EndUpdate()
            Return
        End If
        Dim корень As New TreeNode(дерево(0)) With {.Tag = New УзелДерева() With {.Имя = дерево(0), .Группа = True}}
        ' Maps each depth to the last node created at that depth. Depth 1 is the root, so a line
        ' with one indent marker becomes a top-level node.
        Dim родители As New Dictionary(Of Integer, TreeNode)()
        родители(1) = корень
        Dim терминатор As Integer = -1
        For i = 1 To дерево.Count - 1
            Dim строка = дерево(i)
            Dim уровень As Integer = 0
            Do While строка.Length > 0 AndAlso строка(0) = МаркерОтступа
                строка = строка.Substring(1)
                уровень += 1
            Loop
            ' A line with k indent markers has depth k+1 and is attached to the node stored for
            ' depth k.
            Dim глубина As Integer = уровень + 1
            ' After a terminator line, every deeper line is skipped. The first line at the
            ' terminator's depth or shallower ends the skipping and is processed normally.
            If терминатор >= 0 Then
                If глубина > терминатор Then Continue For
                терминатор = -1
            End If
            Dim у As New УзелДерева()
            If строка.Length = 0 OrElse строка(0) <> ГрупповойМаркер Then
                ' A ?-line is split at its first separator only when the separator is neither
                ' first nor last. Otherwise the whole line stays the name and the node has no
                ' context.
                If строка.Length > 0 AndAlso строка(0) = "?"c Then
                    Dim т = строка.IndexOf(Раздел)
                    If т > 0 AndAlso т < строка.Length - 1 Then
                        у.Контекст = строка.Substring(т + 1)
                        строка = строка.Substring(0, т).Trim()
                    End If
                End If
                строка = строка.Replace("\", "")
                у.Имя = строка
                у.Группа = False
            Else
                строка = строка.Substring(1)
                у.Имя = строка
                у.Группа = True
                у.ВводСуммы = (строка.Trim() = "$")
                ' After the group marker is removed, a second group marker left at the start drops
                ' the line.
                If строка <> "" AndAlso Not у.ВводСуммы AndAlso строка(0) = ГрупповойМаркер Then
                    Continue For
                End If
            End If
            ' Узел выбора счёта: имя начинается с @.
            у.ВыборСчета = Not у.ВводСуммы AndAlso у.Имя IsNot Nothing AndAlso у.Имя.TrimStart().StartsWith("@"c)
            Dim метка = (If(у.Имя, "")).Trim()
            ' Lines labelled "{", "}" or "null" start a skipped block and are not added as nodes
            ' themselves.
            If метка = "{" OrElse метка = "}" OrElse String.Equals(метка, "null", StringComparison.OrdinalIgnoreCase) Then
                терминатор = глубина
            ElseIf родители.ContainsKey(глубина - 1) Then
                Dim узел As New TreeNode(If(у.ВводСуммы, "[ввод суммы]", у.Имя)) With {.Tag = у}
                If у.Группа Then узел.ForeColor = Оформление.ЦветАкцента
                If родители(глубина - 1) Is корень Then ДеревоTreeView.Nodes.Add(узел) Else родители(глубина - 1).Nodes.Add(узел)
                родители(глубина) = узел
            End If
        Next
        ПометитьУзлыВыбораСчёта(ДеревоTreeView.Nodes)
        ДеревоTreeView.EndUpdate()
        ToolStripStatusLabel1.Text = "Видов/групп: " & ПодсчётУзлов(ДеревоTreeView.Nodes).ToString()
        ВыгрузитьРазборДерева()
    End Sub

    ''' <summary>
    ''' A terminator node is a group with a blank name, that is, a bare group-marker line. Unlike
    ''' "{", "}" and "null", it stays in the tree.
    ''' </summary>
    Private Shared Function ЭтоТерминатор(узел As УзелДерева) As Boolean
        Return узел IsNot Nothing AndAlso узел.Группа AndAlso Not узел.ВводСуммы AndAlso (If(узел.Имя, "")).Trim() = ""
    End Function

    ''' <summary>
    ''' When a node's first child is an amount or a terminator, every other non-amount child becomes
    ''' an account choice. For example, the children [$, Банк, Касса] make Банк and Касса account
    ''' questions.
    ''' </summary>
    Private Sub ПометитьУзлыВыбораСчёта(узлы As TreeNodeCollection)
        For Each tn As TreeNode In узлы
            If tn.Nodes.Count > 0 Then
                Dim первый = TryCast(tn.Nodes(0).Tag, УзелДерева)
                If первый IsNot Nothing AndAlso (первый.ВводСуммы OrElse ЭтоТерминатор(первый)) Then
                    For i = 1 To tn.Nodes.Count - 1
                        Dim у = TryCast(tn.Nodes(i).Tag, УзелДерева)
                        If у IsNot Nothing AndAlso Not у.ВводСуммы Then у.ВыборСчета = True
                    Next
                End If
                ПометитьУзлыВыбораСчёта(tn.Nodes)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes a readable dump of the parsed tree into the exchange directory. Any failure is
    ''' ignored, so the dump can never block the form.
    ''' </summary>
    Private Sub ВыгрузитьРазборДерева()
        Try
            Dim sb As New System.Text.StringBuilder()
            ВыгрузитьУзлы(ДеревоTreeView.Nodes, 0, sb)
            IO.File.WriteAllText(ГлобДанные.КатОбмена & "PRIBEREX_дерево.txt", sb.ToString(), System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    Private Sub ВыгрузитьУзлы(узлы As TreeNodeCollection, уровень As Integer, sb As System.Text.StringBuilder)
        For Each tn As TreeNode In узлы
            Dim у = TryCast(tn.Tag, УзелДерева)
            ' Each line shows the node type in brackets: amount, account, ? with the context type
            ' letter, group or branch. Nodes without a tag show "?".
            Dim тип = "?"
            If у IsNot Nothing Then
                If у.ВводСуммы Then
                    тип = "СУММА"
                ElseIf у.ВыборСчета Then
                    тип = "@СЧЁТ"
                ElseIf у.Имя IsNot Nothing AndAlso у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    тип = "?" & ТипCT(у.Контекст)
                ElseIf у.Группа Then
                    тип = "ГРУППА"
                Else
                    тип = "ВЕТВЬ"
                End If
            End If
            sb.Append(New String(" "c, уровень * 2))
            sb.Append("[").Append(тип).Append("] ")
            sb.Append(If(у IsNot Nothing, у.Имя, tn.Text))
            If у IsNot Nothing AndAlso Not String.IsNullOrEmpty(у.Контекст) Then
                sb.Append("   CT=").Append(у.Контекст)
            End If
            sb.AppendLine()
            ВыгрузитьУзлы(tn.Nodes, уровень + 1, sb)
        Next
    End Sub

    ''' <summary>
    ''' Counts every node at every depth, not just the top level.
    ''' </summary>
    Private Function ПодсчётУзлов(узлы As TreeNodeCollection) As Integer
        Dim итог As Integer = узлы.Count
        For Each узел As TreeNode In узлы
            итог += ПодсчётУзлов(узел.Nodes)
        Next
        Return итог
    End Function

    ''' <summary>
    ''' Each selection refreshes the ribbon preview and shows the node's kind, name and context in
    ''' the status bar.
    ''' </summary>
    Private Sub ДеревоTreeView_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles ДеревоTreeView.AfterSelect
        _текущийУзелДерева = e.Node
        ОбновитьЛенту()
        Dim у = TryCast(e.Node.Tag, УзелДерева)
        If у IsNot Nothing Then
            Dim текст As String = If(у.Группа, "группа", "вид операции") & ": " & у.Имя
            If Not String.IsNullOrEmpty(у.Контекст) Then
                текст &= "   (контекст: " & у.Контекст & ")"
            End If
            ToolStripStatusLabel1.Text = текст
        End If
    End Sub

#Region "Панель кнопок дерева"

    Private Sub КнопкаРазвернуть_Click(sender As Object, e As EventArgs) Handles КнопкаРазвернуть.Click
        РазвернутьВсёДерево()
    End Sub

    Private Sub КнопкаСвернуть_Click(sender As Object, e As EventArgs) Handles КнопкаСвернуть.Click
        ДеревоTreeView.BeginUpdate()
        ДеревоTreeView.CollapseAll()
        ДеревоTreeView.EndUpdate()
        Dim выбранный = ДеревоTreeView.SelectedNode
        If выбранный IsNot Nothing Then выбранный.EnsureVisible()
        ДеревоTreeView.Focus()
    End Sub

    Private Sub РазвернутьВсёДерево()
        If ДеревоTreeView.Nodes.Count = 0 Then
            ToolStripStatusLabel1.Text = "Дерево видов пусто"
            Return
        End If
        ДеревоTreeView.BeginUpdate()
        Dim развернуто = РазвернутьВетви(ДеревоTreeView.Nodes)
        ДеревоTreeView.EndUpdate()
        Dim выбранный = ДеревоTreeView.SelectedNode
        If выбранный IsNot Nothing Then
            выбранный.EnsureVisible()
        Else
            ДеревоTreeView.Nodes(0).EnsureVisible()
        End If
        ДеревоTreeView.Focus()
        ToolStripStatusLabel1.Text = "Раскрыто ветвей: " & развернуто.ToString()
    End Sub

    ''' <summary>
    ''' Expands only branches that have at least one navigational child, so question, amount and
    ''' account nodes stay folded. Already expanded branches are counted as well.
    ''' </summary>
    Private Function РазвернутьВетви(узлы As TreeNodeCollection) As Integer
        Dim счёт As Integer = 0
        For Each tn As TreeNode In узлы
            If tn.Nodes.Count = 0 Then Continue For
            Dim естьНавигационный = False
            For Each ребёнок As TreeNode In tn.Nodes
                If НавигационныйУзел(ребёнок) Then
                    естьНавигационный = True
                    Exit For
                End If
            Next
            If Not естьНавигационный Then Continue For
            If Not tn.IsExpanded Then tn.Expand()
            счёт += 1 + РазвернутьВетви(tn.Nodes)
        Next
        Return счёт
    End Function

    ''' <summary>
    ''' A navigational node has a tag and a non-blank name, and it is not an amount, an account
    ''' choice or a ?-field.
    ''' </summary>
    Private Shared Function НавигационныйУзел(tn As TreeNode) As Boolean
        Dim у = TryCast(tn.Tag, УзелДерева)
        If у Is Nothing OrElse у.ВводСуммы OrElse у.ВыборСчета Then Return False
        Dim имя = (If(у.Имя, "")).Trim()
        If имя = "" OrElse имя.StartsWith("?", StringComparison.Ordinal) Then Return False
        Return True
    End Function


#End Region

    Private Sub ДеревоTreeView_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles ДеревоTreeView.NodeMouseDoubleClick
        ПоказатьПуть(e.Node)
    End Sub

    ''' <summary>
    ''' Enter on a field, an amount or a childless node starts the wizard. On any other node it
    ''' expands the branch and steps into the child that continues the old or last path, or into the
    ''' first child.
    ''' </summary>
    Private Sub ДеревоTreeView_KeyDown(sender As Object, e As KeyEventArgs) Handles ДеревоTreeView.KeyDown
        If e.KeyCode = Keys.Enter AndAlso ДеревоTreeView.SelectedNode IsNot Nothing Then
            Dim узел = ДеревоTreeView.SelectedNode
            Dim у = TryCast(узел.Tag, УзелДерева)
            Dim это_поле = у IsNot Nothing AndAlso у.Имя.StartsWith("?", StringComparison.Ordinal)
            Dim это_сумма = у IsNot Nothing AndAlso у.ВводСуммы
            ' Реальный путь не совпадает со старым — старые значения подставлять нельзя
            ОтметитьОтклонениеПути(узел)
            If это_поле OrElse это_сумма OrElse узел.Nodes.Count = 0 Then
                ЗапуститьМастер(НайтиЛист(узел))
            Else
                If Not узел.IsExpanded Then узел.Expand()
                Dim св = СледующаяВетвьПоСтаромуПути(узел)
                ДеревоTreeView.SelectedNode = If(св, узел.Nodes(0))
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A double-click on a group that still has children only explains the situation and clears the
    ''' chosen leaf. Any other node starts the wizard from its first-child leaf.
    ''' </summary>
    Private Sub ПоказатьПуть(конечныйУзел As TreeNode)
        If конечныйУзел Is Nothing Then Return
        Dim у = TryCast(конечныйУзел.Tag, УзелДерева)
        Dim это_поле = у IsNot Nothing AndAlso у.Имя.StartsWith("?", StringComparison.Ordinal)
        Dim это_сумма = у IsNot Nothing AndAlso у.ВводСуммы
        If у IsNot Nothing AndAlso у.Группа AndAlso Not это_сумма AndAlso Not это_поле AndAlso конечныйУзел.Nodes.Count > 0 Then
            _выбранныйЛист = Nothing
            ОбновитьЛенту()
            ToolStripStatusLabel1.Text = "Это группа — выберите внутри неё конечный вид операции"
            Return
        End If
        ' Группа без детей, сумма или поле — конечные узлы
        ЗапуститьМастер(НайтиЛист(конечныйУзел))
    End Sub

    ''' <summary>
    ''' Returns "" when no leaf is chosen. Otherwise errors and unfilled counts are always reset, so
    ''' callers can read them even when the result is empty.
    ''' </summary>
    Private Function СобратьДирективуO(ByRef ошибки As List(Of String), ByRef незаполнено As Integer, Optional дляПоказа As Boolean = False) As String
        ошибки = New List(Of String)()
        незаполнено = 0
        If _выбранныйЛист Is Nothing Then Return ""
        Return ЗаголовокO() & ТелоO(ошибки, незаполнено, дляПоказа)
    End Function

    Private Function ЗаголовокO() As String
        Dim pk = КодПеребивки
        ' A rewrite addresses the operation by its code alone. A new operation carries position,
        ' day and month; for example, position "-1" on day 5 of month 3 gives "O PD=-1 DC=5 MC=3
        ' ".
        Return If(pk <> "", "O KEY=" & pk & " ", "O PD=" & _позицияВДне & " DC=" & ПолеДата.Value.Day.ToString() & " MC=" & ПолеДата.Value.Month.ToString() & " ")
    End Function

    ''' <summary>
    ''' The body starts with the amount and a separator, then has one section per link of the leaf's
    ''' path, then the optional comment. For example, an amount of 100 and a path [Касса, ?x Цена]
    ''' answered with 5 give "100 ·Касса··Цена·5·".
    ''' </summary>
    Private Function ТелоO(ByRef ошибки As List(Of String), ByRef незаполнено As Integer, дляПоказа As Boolean) As String
        Dim сумма As String = _сумма.Trim()
        Dim коммент As String = _коммент.Trim()
        Dim тело As String = сумма & " " & Раздел
        For Each у In ЗвеньяУзлов(_выбранныйЛист)
            If у.ВводСуммы Then Continue For
            ' Amount and terminator links write nothing; the amount already leads the body.
            If ЭтоТерминатор(у) Then Continue For
            If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                Dim название = МеткаПоля(у.Имя)
                Dim ТКонтекст = ТипCT(у.Контекст)
                Dim значение As String = ""
                _значенияУзлов.TryGetValue(у, значение)
                значение = If(значение, "").Trim()
                ' C answers keep only their first word, so a "code description" choice sends just
                ' the code.
                If ТКонтекст = "C"c AndAlso значение <> "" Then значение = ПервоеСлово(значение)
                If значение = "" Then
                    незаполнено += 1
                    ' In display mode, missing values get a visible placeholder; when sending,
                    ' they stay empty but are still counted as unfilled.
                    If дляПоказа Then значение = "‹значение›"
                Else
                    If ТКонтекст = "N"c Then
                        Dim сообщение = ПроверитьЧисло(значение, у.Контекст, название)
                        If сообщение <> "" Then ошибки.Add(сообщение)
                    End If
                    If ТКонтекст = "X"c Then ДобавитьВИсторию(название, значение)
                End If
                тело &= Раздел & название & Раздел & значение & Раздел
            ElseIf у.ВыборСчета Then
                Dim счёт As String = ""
                _значенияУзлов.TryGetValue(у, счёт)
                счёт = ПервоеСлово(If(счёт, "").Trim())
                If счёт = "" Then
                    незаполнено += 1
                    If дляПоказа Then тело &= "‹субсчёт›" & Раздел
                Else
                    тело &= МаркерСубсчёта & счёт & Раздел
                End If
            Else
                тело &= у.Имя & Раздел
            End If
        Next
        ' The comment is set off by two separators, which keeps it apart from the path sections.
        If коммент <> "" Then тело &= Раздел & Раздел & коммент & Раздел
        Return тело
    End Function

    ''' <summary>
    ''' Builds one directive per row between an opening line that carries the row count and "{" and
    ''' a closing "0.00" line with "}". All lines are joined by CRLF, so two rows give four lines.
    ''' </summary>
    Private Function СобратьГрупповуюДирективу() As String
        Dim шапка As String = ЗаголовокO()
        Dim строки As New List(Of String)()
        строки.Add(шапка & _мнСтроки.Count.ToString() & " " & Раздел & "{" & Раздел)
        ' Ошибки и незаполненность для строк не собираем
        Dim ош = New List(Of String)()
        Dim нез = 0
        Dim сохСумма As String = _сумма
        For Each строка In _мнСтроки
            ' Each row's account and column values are written into the shared answers before
            ' ТелоO runs. Only the amount is put back afterwards; the field answers keep the last
            ' row's values.
            _значенияУзлов(_групповойУзел) = строка.Счёт
            For Each к In _мнКолонки
                Dim зн As String = ""
                строка.Значения.TryGetValue(к, зн)
                If к.ЭтоСумма Then
                    _сумма = If(зн, "")
                ElseIf к.Узел IsNot Nothing Then
                    _значенияУзлов(к.Узел) = If(зн, "")
                End If
            Next
            строки.Add(шапка & ТелоO(ош, нез, False))
        Next
        _сумма = сохСумма
        строки.Add(шапка & "0.00 " & Раздел & "}" & Раздел)
        Return String.Join(vbCrLf, строки)
    End Function

    Private Sub ЗаписатьОперацию()
        If _выбранныйЛист Is Nothing Then
            ToolStripStatusLabel1.Text = "Сначала выберите двойным кликом конечный вид операции"
            Return
        End If
        ' Two or more rows go out as one grouped directive.
        If _групповойРежим AndAlso _мнСтроки.Count >= 2 Then
            ЗаписатьГрупповуюОперацию()
            Return
        End If
        ' Групповой режим с ровно одной строкой — идём обычным путём, лишь переносим значения
        If _групповойРежим AndAlso _мнСтроки.Count = 1 AndAlso _групповойУзел IsNot Nothing Then
            Dim стр = _мнСтроки(0)
            _значенияУзлов(_групповойУзел) = стр.Счёт
            For Each к In _мнКолонки
                Dim зн As String = ""
                стр.Значения.TryGetValue(к, зн)
                If к.ЭтоСумма Then
                    _сумма = If(зн, "")
                ElseIf к.Узел IsNot Nothing Then
                    _значенияУзлов(к.Узел) = If(зн, "")
                End If
            Next
            _групповойРежим = False
        End If
        Dim ошибки As List(Of String) = Nothing
        Dim незаполнено As Integer = 0
        Dim директива = СобратьДирективуO(ошибки, незаполнено)
        If String.IsNullOrEmpty(директива) Then
            ToolStripStatusLabel1.Text = "Не удалось собрать операцию"
            Return
        End If
        ' The amount is demanded only for kinds that have an amount node. This check comes before
        ' the field checks.
        If _видИспользуетСумму AndAlso _сумма.Trim() = "" Then
            ToolStripStatusLabel1.Text = "Введите сумму операции"
            Return
        End If
        If ошибки.Count > 0 Then
            ToolStripStatusLabel1.Text = "Проверьте поля: " & String.Join("; ", ошибки)
            MessageBox.Show("Операция не записана — ошибки в полях:" & vbCrLf & vbCrLf & String.Join(vbCrLf, ошибки), "Проверьте поля операции",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If незаполнено > 0 Then
            ToolStripStatusLabel1.Text = "Заполните все поля операции (не заполнено ?-полей: " & незаполнено & ")"
            Return
        End If
        Dim отладка = директива.Replace(Раздел, "·"c)
        Dim ответ = Запрос_Ответ(директива, True, "", "", "")
        Dim код = ""
        If ответ IsNot Nothing AndAlso ответ.Count > 1 Then код = ответ(1).Trim()
        ' Сервер не ответил — операция не записана
        If код = "" Then
            MessageBox.Show("Сервер не ответил на запись операции. Проверьте связь с ФБП:Сервером и повторите.",
                            "Нет ответа сервера", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ToolStripStatusLabel1.Text = "Сервер не ответил — операция не записана"
            Return
        End If
        ' Сервер отклонил директиву (E-код в ответе) — набор начинается с нуля с сохранением даты
        If код.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show(код, "Сервер отклонил операцию", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ToolStripStatusLabel1.Text = код & " — набор сброшен, начните ввод заново"
            ПутьTextBox.Text = "ОТКЛОНЕНО сервером:" & vbCrLf & отладка & vbCrLf & "Ответ: " & код
            ' The date is saved and put back around НоваяOперация, so only the rest of the input
            ' starts over.
            Dim датаПредЕ = ПолеДата.Value
            НоваяОперация()
            ПолеДата.Value = датаПредЕ
            Return
        End If
        ' Ответ из нескольких строк — серверу требуется уточнение; показываем его
        If ответ IsNot Nothing AndAlso ответ.Count > 2 Then
            Dim sb As New System.Text.StringBuilder()
            For i = 1 To ответ.Count - 1
                sb.AppendLine(ответ(i))
            Next
            MessageBox.Show(sb.ToString(), "Серверу требуется уточнение (доп. форма)", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ToolStripStatusLabel1.Text = "Серверу требуется уточнение — операция не завершена"
            Return
        End If
        ToolStripStatusLabel1.Text = "Операция записана. Код: " & код
        Уведомления.Показать("Код: " & код, "Операция записана", Уведомления.ВидУведомления.Успех, 4000)
        АктивироватьЖурналИЗакрытьДерево(код)
    End Sub

    ''' <summary>Запись операции с несколькими строками одной групповой директивой.
    ''' Строки имеют одинаковые значения полей и разные счета/суммы.</summary>
    Private Sub ЗаписатьГрупповуюОперацию()
        If _мнСтроки.Count = 0 Then
            ToolStripStatusLabel1.Text = "Не введено ни одной строки операции"
            Return
        End If
        ' Поля проверяем по первой строке.
        Dim первая = _мнСтроки(0)
        _значенияУзлов(_групповойУзел) = первая.Счёт
        ' The first row's values are loaded only for the check. The amount is restored at once,
        ' while the field answers are overwritten again by СобратьГрупповуюДирективу.
        Dim сохСумма As String = _сумма
        For Each к In _мнКолонки
            Dim зн As String = ""
            первая.Значения.TryGetValue(к, зн)
            If к.ЭтоСумма Then
                _сумма = If(зн, "")
            ElseIf к.Узел IsNot Nothing Then
                _значенияУзлов(к.Узел) = If(зн, "")
            End If
        Next
        Dim ош0 = New List(Of String)()
        Dim нез0 = 0
        СобратьДирективуO(ош0, нез0)
        _сумма = сохСумма
        If ош0.Count > 0 Then
            ToolStripStatusLabel1.Text = "Проверьте поля: " & String.Join("; ", ош0)
            MessageBox.Show("Операция не записана — ошибки в полях:" & vbCrLf & vbCrLf & String.Join(vbCrLf, ош0), "Проверьте поля операции",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If нез0 > 0 Then
            ToolStripStatusLabel1.Text = "Заполните все поля операции (не заполнено: " & нез0 & ")"
            Return
        End If
        Dim директиваГрупп = СобратьГрупповуюДирективу()
        Dim отладкаГрупп = директиваГрупп.Replace(Раздел, "·"c)
        ПутьTextBox.Text = "МНОГОСТРОЧНАЯ операция (" & _мнСтроки.Count & " строк):" & vbCrLf & отладкаГрупп
        Dim ответ = Запрос_Ответ(директиваГрупп, True, "", "", "")
        Dim код = ""
        If ответ IsNot Nothing AndAlso ответ.Count > 1 Then код = ответ(1).Trim()
        Dim естьОтвет = False
        If ответ IsNot Nothing Then
            For i = 1 To ответ.Count - 1
                If ответ(i).Trim() <> "" Then
                    естьОтвет = True
                    Exit For
                End If
            Next
        End If
        If Not естьОтвет Then
            MessageBox.Show("Сервер не ответил на запись операции. Проверьте связь с ФБП:Сервером и повторите.",
                            "Нет ответа сервера", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ToolStripStatusLabel1.Text = "Сервер не ответил — операция не записана"
            Return
        End If
        If код.StartsWith("E-", StringComparison.Ordinal) Then
            MessageBox.Show(код, "Сервер отклонил многострочную операцию", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ToolStripStatusLabel1.Text = код & " — набор сброшен, начните ввод заново"
            ПутьTextBox.Text = "ОТКЛОНЕНО сервером:" & vbCrLf & отладкаГрупп & vbCrLf & "Ответ: " & код
            Dim датаПредЕГрупп = ПолеДата.Value
            НоваяОперация()
            ПолеДата.Value = датаПредЕГрупп
            Return
        End If
        ' Every non-blank reply line is taken as a code, and the first one is passed on to the
        ' journal.
        Dim коды = New List(Of String)()
        If ответ IsNot Nothing Then
            For i = 1 To ответ.Count - 1
                Dim с = ответ(i).Trim()
                If с <> "" Then коды.Add(с)
            Next
        End If
        ToolStripStatusLabel1.Text = "Многострочная операция записана (" & _мнСтроки.Count & " строк). Коды: " & String.Join(", ", коды)
        Уведомления.Показать("Строк: " & _мнСтроки.Count.ToString() & ". Коды: " & String.Join(", ", коды), "Операция записана", Уведомления.ВидУведомления.Успех, 4000)
        АктивироватьЖурналИЗакрытьДерево(If(коды.Count > 0, коды(0), ""))
    End Sub

    ''' <summary>
    ''' Remembers the path for the next operation, refreshes an open journal, closes the tree and
    ''' then brings the journal forward. The path is read before Close, while _выбранныйЛист is
    ''' still set.
    ''' </summary>
    Private Sub АктивироватьЖурналИЗакрытьДерево(Optional кодОперации As String = "")
        ' Путь сохраняется раньше Close()
        If _выбранныйЛист IsNot Nothing Then
            Dim путь = ПутьВидовУзла(_выбранныйЛист)
            If путь IsNot Nothing AndAlso путь.Count > 0 Then _путьПрошлойОперации = путь
        End If
        ' Only the first open journal among the MDI children is refreshed.
        Dim журнал As ЖурОпераций = Nothing
        If My.Forms.m_Main IsNot Nothing Then
            For Each дочернее In Main.MdiChildren
                Dim ж = TryCast(дочернее, ЖурОпераций)
                If ж IsNot Nothing Then
                    журнал = ж
                    Exit For
                End If
            Next
        End If
        If журнал IsNot Nothing Then
            Try
                журнал.ОбновитьПослеСвоегоИзменения(кодОперации, -1)
            Catch
            End Try
        End If
        ' The maximized state is captured, and the flag is cleared before Close, so the deferred
        ' maximize in ВернутьРазворотДерева does nothing during closing.
        Dim развернутоРанее = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        _деревоРазвернуть = False
        Close()
        ' Журнал выводим вперёд; если дерево было развёрнуто, разворачиваем и журнал
        If журнал IsNot Nothing AndAlso Not журнал.IsDisposed Then
            Try
                If развернутоРанее AndAlso журнал.WindowState <> FormWindowState.Maximized Then
                    журнал.WindowState = FormWindowState.Maximized
                End If
                журнал.Activate()
                журнал.BringToFront()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resets the input to the first step, keeping the date in the picker. КодПеребивки and the
    ''' old-path fields are left as they are, so a rewrite stays a rewrite.
    ''' </summary>
    Private Sub НоваяОперация()
        _мастерАктивен = False
        _мастерИндекс = 0
        _фазаПослеСуммы = False
        _групповойРежим = False
        _групповойУзел = Nothing
        _мнКолонки.Clear()
        _мнСтроки.Clear()
        _мастерВопросы.Clear()
        _мастерСчетаПослеСуммы.Clear()
        _выбранныйЛист = Nothing
        _текущийУзелДерева = Nothing
        _значенияУзлов.Clear()
        _история.Clear()
        _сумма = ""
        _коммент = ""
        _позицияВДне = "0"
        ПутьTextBox.Text = ""
        ДеревоTreeView.SelectedNode = Nothing
        ОбновитьЛенту()
        ToolStripStatusLabel1.Text = "Новая операция: дата → ENTER → место в дне → выбор вида"
        If ПолеДата IsNot Nothing Then ПолеДата.Select()
    End Sub

    ''' <summary>
    ''' Collects the tags from the top-level node down to the given node. For an amount or
    ''' terminator leaf, it then appends that leaf's sibling account choices after it. For example,
    ''' the leaf $ under Оплата with siblings [Банк, Касса] gives [..., Оплата, $, Банк, Касса],
    ''' which ПодготовитьВопросы places after the amount.
    ''' </summary>
    Private Function ЗвеньяУзлов(конечныйУзел As TreeNode) As List(Of УзелДерева)
        Dim звенья As New List(Of УзелДерева)()
        Dim t = конечныйУзел
        Do While t IsNot Nothing
            Dim у = TryCast(t.Tag, УзелДерева)
            If у IsNot Nothing Then звенья.Add(у)
            t = t.Parent
        Loop
        звенья.Reverse()
        ' Для терминатора или суммы добавляем узлы выбора счёта того же уровня
        Dim ко = TryCast(конечныйУзел.Tag, УзелДерева)
        If ко IsNot Nothing AndAlso (ко.ВводСуммы OrElse ЭтоТерминатор(ко)) AndAlso конечныйУзел.Parent IsNot Nothing Then
            For Each брат As TreeNode In конечныйУзел.Parent.Nodes
                If брат Is конечныйУзел Then Continue For
                Dim у = TryCast(брат.Tag, УзелДерева)
                If у IsNot Nothing AndAlso у.ВыборСчета Then звенья.Add(у)
            Next
        End If
        Return звенья
    End Function

    ''' <summary>
    ''' Moves the value to the front, removing any earlier copy, and keeps at most 20 entries.
    ''' Re-entering an existing value therefore never creates a duplicate.
    ''' </summary>
    Private Sub ДобавитьВИсторию(метка As String, значение As String)
        Dim список As List(Of String) = Nothing
        If Not _история.TryGetValue(метка, список) Then
            список = New List(Of String)()
            _история(метка) = список
        End If
        список.Remove(значение)
        список.Insert(0, значение)
        If список.Count > 20 Then список.RemoveRange(20, список.Count - 20)
    End Sub

    ''' <summary>
    ''' Returns the text up to the first space after trimming. For example, "123 Касса" gives "123",
    ''' and a value without spaces is returned whole.
    ''' </summary>
    Private Shared Function ПервоеСлово(s As String) As String
        Dim т = s.Trim()
        Dim пробел = т.IndexOf(" "c)
        Return If(пробел >= 0, т.Substring(0, пробел), т)
    End Function

    ''' <summary>
    ''' Returns the trimmed value, or the fallback when the trimmed value is empty.
    ''' </summary>
    Private Shared Function Пусто(значение As String, поУмолчанию As String) As String
        Dim т = значение.Trim()
        Return If(т <> "", т, поУмолчанию)
    End Function

    ''' <summary>
    ''' Drops the "?", any spaces after it, the first word and one more character. For example, "?x
    ''' Цена" gives "Цена", while "?x" or "?x " give "". Names without "?" are returned unchanged.
    ''' </summary>
    Private Shared Function МеткаПоля(имя As String) As String
        If Not имя.StartsWith("?", StringComparison.Ordinal) Then Return имя
        Dim pos = 1
        Do While pos < имя.Length AndAlso имя(pos) = " "c : pos += 1 : Loop
        Do While pos < имя.Length AndAlso имя(pos) <> " "c : pos += 1 : Loop
        pos += 1
        Return If(pos <= имя.Length, имя.Substring(Math.Min(pos, имя.Length)), "")
    End Function

    ''' <summary>
    ''' Uses the first non-space character, upper-cased. Only C, N, R, S, X and Z are recognised; an
    ''' empty context or any other letter counts as S.
    ''' </summary>
    Private Shared Function ТипCT(ct As String) As Char
        If String.IsNullOrEmpty(ct) Then Return "S"c
        Dim c = Char.ToUpperInvariant(ct.TrimStart()(0))
        Select Case c
            Case "C"c, "N"c, "R"c, "S"c, "X"c, "Z"c : Return c
            Case Else : Return "S"c
        End Select
    End Function

    ''' <summary>
    ''' Returns the 1-based n-th word of the context, with empty sections removed before counting.
    ''' An out-of-range n gives "".
    ''' </summary>
    Private Shared Function СловоCT(ct As String, n As Integer) As String
        If String.IsNullOrEmpty(ct) Then Return ""
        Dim с = ct.Split(New Char() {Раздел}, StringSplitOptions.RemoveEmptyEntries)
        Return If(n >= 1 AndAlso n <= с.Length, с(n - 1), "")
    End Function

    ''' <summary>
    ''' Returns the sections from the third one onward, skipping empty ones; here empty sections are
    ''' not removed before indexing. For example, "C·x·Да·Нет" gives [Да, Нет].
    ''' </summary>
    Private Shared Function ВариантыC(ct As String) As List(Of String)
        Dim список As New List(Of String)()
        If String.IsNullOrEmpty(ct) Then Return список
        Dim с = ct.Split(Раздел)
        For i = 2 To с.Length - 1
            If с(i) <> "" Then список.Add(с(i))
        Next
        Return список
    End Function

    ''' <summary>
    ''' Parses the value with the invariant culture after turning commas into dots, then compares it
    ''' with the optional bounds in context words 3 and 4. For example, with the context
    ''' "N·5·0·100", "150" gives "label &gt; 100". An empty result means the value is accepted.
    ''' </summary>
    Private Shared Function ПроверитьЧисло(значение As String, ct As String, метка As String) As String
        Dim число As Double
        If Not Double.TryParse(значение.Replace(","c, "."c),
                Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, число) Then
            Return метка & " — не число"
        End If
        Dim мин = СловоCT(ct, 3)
        Dim макс = СловоCT(ct, 4)
        Dim граница As Double
        ' An empty or unparsable bound is ignored, so a context without bounds accepts any number.
        If мин <> "" AndAlso Double.TryParse(мин.Replace(","c, "."c),
                Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, граница) AndAlso число < граница Then
            Return метка & " < " & мин
        End If
        If макс <> "" AndAlso Double.TryParse(макс.Replace(","c, "."c),
                Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, граница) AndAlso число > граница Then
            Return метка & " > " & макс
        End If
        Return ""
    End Function
End Class
