' Lets the user compose an accounting operation by walking a tree of operation kinds built from
' ГлобДанные.Дерево, then answering a step-by-step wizard: questions before the amount, the
' amount, questions and account choices after it, and a comment. ЗаписатьОперацию then sends an
' "O" directive through МодульФункций.Запрос_Ответ. Answers live in _значенияУзлов, keyed by tree
' node, alongside _сумма and _коммент. Selection forms run modelessly, and their events resume
' СледующийШагМастера through BeginInvoke. An empty answer turns on multi-line mode, where a table
' form supplies values row by row and the rows go out as one bracketed directive. Rewrite mode
' (КодПеребивки not empty) pre-fills answers from an old record until the chosen path departs from
' the old one, and a write that got no reply is remembered so that sending it again needs
' confirmation.
Imports System.Text

Public Class ДеревоВидов

#Region "Разметка дерева видов"

    ''' <summary>
    ''' Markup characters shared by the parser and the directives. A leading ► marks a group line in
    ''' the tree text, and each leading ◄ adds one level of depth. · separates fields in contexts,
    ''' record bodies and directives, and ■ opens a subaccount field in a record body.
    ''' </summary>
    Private Const ГрупповойМаркер As Char = "►"c
    Private Const МаркерОтступа As Char = "◄"c
    Private Const Раздел As Char = "·"c
    Private Const МаркерСубсчёта As Char = "■"c

    ''' <summary>Узел дерева видов операций.</summary>
    Public Class УзелДерева
        ''' <summary>
        ''' Имя is the line text after the markers are removed. Question names start with "?",
        ''' Контекст holds what followed the first · on a question line, and ВводСуммы is set for a
        ''' "►$" line. ВыборСчета is set for names starting with @ and, in ПометитьУзлыВыбораСчёта,
        ''' for siblings of an amount or terminator node.
        ''' </summary>
        Public Имя As String
        Public Группа As Boolean
        Public ВводСуммы As Boolean
        Public Контекст As String
        Public ВыборСчета As Boolean
        Public Дети As New List(Of УзелДерева)
        Public Родитель As УзелДерева
    End Class

#End Region

    ''' <summary>
    ''' Length limits passed as the last argument of ОкноВопроса.Настроить: ДлинаОтвета for ordinary
    ''' answers and multi-line question columns, ДлинаСуммы for the amount step and the amount
    ''' column.
    ''' </summary>
    Friend Const ДлинаОтвета As Integer = 12
    Friend Const ДлинаСуммы As Integer = 21
    ''' <summary>
    ''' Допустимая длина комментария: 36 символов минус длина логина пользователя.
    ''' </summary>
    Private ReadOnly Property ДлинаКомментария As Integer
        Get
            ' A missing login counts as empty. Math.Max keeps at least one character, so a
            ' 5-character login allows 31 characters, while a 40-character login gives Math.Max(1,
            ' -4) = 1.
            Dim ник As String = If(ГлобДанные.Логин, "")
            Return Math.Max(1, 36 - ник.Length)
        End Get
    End Property
    ''' <summary>Поле даты операции.</summary>
    Private WithEvents ПолеДата As DateTimePicker
    ''' <summary>Лейбл-лента с текущей конструируемой операцией (полоса перед деревом).</summary>
    Private _лентаЛейбл As Label
    ''' <summary>Место операции в дне: 0 — в общем порядке, -1 — в начале дня, 1 — в конце дня.</summary>
    Private _позицияВДне As String = "0"

    ''' <summary>Код существующей операции при перезаписи.</summary>
    Public КодПеребивки As String = ""
    ''' <summary>Дата перезаписываемой операции.</summary>
    Private _предзаполнДата As Date? = Nothing
    ''' <summary>Старые значения полей {метка:значение} перезаписываемой операции — подставляются в формы выбора.</summary>
    Private _старыеЗначенияПолей As Dictionary(Of String, String) = Nothing
    ''' <summary>Старый путь видов перезаписываемой операции.</summary>
    Private _старыйПуть As List(Of String) = Nothing
    ''' <summary>Старые субсчета (■, в порядке следования в записи).</summary>
    Private _старыеСубсчета As List(Of String) = Nothing
    ''' <summary>Выбранный путь совпадает со старым — старые значения можно подставлять.</summary>
    Private _путьАктуален As Boolean = False
    ''' <summary>
    ''' The leaf whose root-to-leaf chain the wizard is filling; ЗаписатьОперацию and
    ''' СобратьДирективуO refuse to build anything while it is Nothing, and ПоказатьПуть clears it
    ''' when a group is double-clicked.
    ''' </summary>
    Private _выбранныйЛист As TreeNode
    ''' <summary>
    ''' Shared, so it outlives this form instance: it is set after a successful write and read by
    ''' ПерейтиКДереву and СледующаяВетвьПоСтаромуПути to walk a new operation down the same
    ''' branches as the previous one.
    ''' </summary>
    Private Shared _путьПрошлойОперации As List(Of String) = Nothing
    ''' <summary>
    ''' The last node selected in the tree; ТекстЛенты falls back to it to preview the path while no
    ''' leaf has been chosen.
    ''' </summary>
    Private _текущийУзелДерева As TreeNode
    ''' <summary>
    ''' Amount text as entered, with a comma turned into a dot once it passes ПроверитьЧисло; empty
    ''' when the kind has no amount step or when the amount comes from a multi-line column.
    ''' </summary>
    Private _сумма As String = ""
    Private _коммент As String = ""
    ''' <summary>История уже введённых значений по меткам вопросов (в пределах сессии).</summary>
    Private ReadOnly _история As New Dictionary(Of String, List(Of String))
    ''' <summary>Введённые значения узлов этого пути.</summary>
    Private ReadOnly _значенияУзлов As New Dictionary(Of УзелДерева, String)
    ''' <summary>Идёт пошаговый ввод операции мастером.</summary>
    Private _мастерАктивен As Boolean = False
    ''' <summary>
    ''' Position inside the list returned by АктивныйСписок; it is reset to 0 whenever the wizard
    ''' switches from the pre-amount list to the post-amount list.
    ''' </summary>
    Private _мастерВопросы As New List(Of УзелДерева)
    Private _мастерИндекс As Integer = 0
    ''' <summary>Вопросы и выборы счетов, идущие после ввода суммы.</summary>
    Private _мастерСчетаПослеСуммы As New List(Of УзелДерева)
    ''' <summary>Мастер ведёт вопросы после суммы. До этого — вопросы перед вводом суммы.</summary>
    Private _фазаПослеСуммы As Boolean = False
    ''' <summary>Путь использует ввод суммы.</summary>
    Private _видИспользуетСумму As Boolean = True

    ''' <summary>
    ''' Index 0, 1 and 2 correspond to _позицияВДне values "0", "-1" and "1"; ВыбратьПозициюВДне and
    ''' ПозицияВДнеТекст both depend on this order.
    ''' </summary>
    Private Shared ReadOnly _названияПозиций As String() = {
        "В общем порядке",
        "В начале дня",
        "В конце дня"
    }
    ' --- Многострочный режим ---
    Private _групповойРежим As Boolean = False
    ''' <summary>
    ''' The account-choice node whose value differs per row; ПредложитьГруппуИОткрыть sets it only
    ''' when some column was already collected, and the directive builders write each row's Счёт
    ''' into _значенияУзлов under this node.
    ''' </summary>
    Private _групповойУзел As УзелДерева = Nothing
    ''' <summary>
    ''' Columns are added in the order of the empty answers, and МнФормаЗавершена maps result values
    ''' to them by that same index; rows key their values by the column instances themselves.
    ''' </summary>
    Private ReadOnly _мнКолонки As New List(Of МнКолонка)
    Private ReadOnly _мнСтроки As New List(Of МнСтрока)
    ''' <summary>Форма выбора счёта, открытая для текущего вопроса.</summary>
    Private WithEvents _формаВыбора As ВыборСчета
    ''' <summary>
    ''' Node that receives the value raised by the selection form's СчетИзменился event;
    ''' _выборПолучен lets FormClosed tell a confirmed choice from a form closed without one.
    ''' </summary>
    Private _узелВыбора As УзелДерева
    Private _выборПолучен As Boolean
    ''' <summary>
    ''' Set when a maximized tree was shrunk to make room for a selection form, so that
    ''' ВернутьРазворотДерева maximizes it again once no wizard or selection form remains.
    ''' </summary>
    Private _деревоРазвернуть As Boolean
    Private _мнФорма As МногострочнаяФорма
    ''' <summary>Директива последней записи, на которую ответ не пришёл (начато ожидание результата).
    ''' Пока она совпадает с собираемой сейчас, повторная запись требует подтверждения.</summary>
    Private _директиваБезОтвета As String = Nothing
    ''' <summary>Код, который Сервер присвоил прерванной записи (пришёл после прерывания). Есть — запись свершилась.</summary>
    Private _кодПослеПрерывания As String = Nothing


    ''' <summary>Колонка многострочной таблицы (значение вопроса или сумма).</summary>
    Private Class МнКолонка
        ''' <summary>
        ''' Узел is Nothing for the amount column, which is marked by ЭтоСумма instead;
        ''' ЗаписатьОперацию and the group builders route an amount column's value into _сумма and
        ''' every other column's value into _значенияУзлов(Узел).
        ''' </summary>
        Public Узел As УзелДерева
        Public Метка As String
        Public Тип As Char
        Public Контекст As String
        Public ЭтоСумма As Boolean
        Public МаксДлина As Integer
    End Class

    ''' <summary>Строка многострочной таблицы.</summary>
    Private Class МнСтрока
        ''' <summary>
        ''' One row returned by the multi-line form: the account chosen for the group node plus the
        ''' values of each column, looked up by МнКолонка reference.
        ''' </summary>
        Public Счёт As String
        Public ReadOnly Значения As New Dictionary(Of МнКолонка, String)
    End Class

    ''' <summary>
    ''' Настраивает форму на перезапись существующей операции.
    ''' </summary>
    Public Sub НастроитьПерезапись(код As String, дата As Date, позиция As String, сумма As String, коммент As String,
                                   Optional старыеЗначения As Dictionary(Of String, String) = Nothing,
                                   Optional сыроеТело As String = "")
        КодПеребивки = If(код, "").Trim()
        ' ДеревоВидов_Load reads this date into ПолеДата, so the call has to happen before the
        ' form loads for the date to take effect.
        _предзаполнДата = дата
        _позицияВДне = If(String.IsNullOrEmpty(позиция), "0", позиция)
        _сумма = If(сумма, "")
        _коммент = If(коммент, "")
        _старыеЗначенияПолей = старыеЗначения
        ' Both lists are parsed from the same raw body. An empty body yields empty lists, which
        ' leaves _путьАктуален False, so no old path or subaccounts are offered.
        _старыйПуть = РазобратьПутьВидов(сыроеТело)
        _старыеСубсчета = РазобратьСубсчета(сыроеТело)
        _путьАктуален = (_старыйПуть IsNot Nothing AndAlso _старыйПуть.Count > 0)
    End Sub

    ''' <summary>
    ''' Keeps, in record order, every ·-separated field that starts with ■, minus the marker and
    ''' trimmed; for the body "Расход·Еда··Кол:·3·■60 ·" the result is ["60"].
    ''' </summary>
    Private Shared Function РазобратьСубсчета(сыроеТело As String) As List(Of String)
        Dim результат As New List(Of String)
        If String.IsNullOrEmpty(сыроеТело) Then Return результат
        For Each часть As String In сыроеТело.Split(Раздел)
            If часть.Length > 0 AndAlso часть(0) = МаркерСубсчёта Then
                результат.Add(часть.Substring(1).Trim())
            End If
        Next
        Return результат
    End Function

    ''' <summary>Видовая часть записи (имена узлов до первого пустого поля или субсчёта).</summary>
    Private Shared Function РазобратьПутьВидов(сыроеТело As String) As List(Of String)
        Dim путь As New List(Of String)
        If String.IsNullOrEmpty(сыроеТело) Then Return путь
        Dim части = сыроеТело.Split(Раздел)
        For i As Integer = 0 To части.Length - 1
            Dim часть As String = части(i)
            ' Stops at the first empty field, which is where ТелоO's "··label·value·" question
            ' pairs begin, or at a ■ field; "Расход·Еда··Кол:·3·■60·" therefore yields ["Расход",
            ' "Еда"].
            If часть = "" OrElse (часть.Length > 0 AndAlso часть(0) = МаркерСубсчёта) Then Exit For
            путь.Add(часть.Trim())
        Next
        Return путь
    End Function

    Private Sub ДеревоВидов_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = ЗначкиОкон.ЗначокДереваВидов()
        ' Full-screen mode maximizes; if other normal children exist or the МаксДочОкно setting is
        ' 0 the default child size is used; otherwise the form opens maximized.
        If Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
        ' KeyPreview lets ДеревоВидов_KeyDown see Escape even while the tree or date field has
        ' focus.
        Me.KeyPreview = True
        ПостроитьДерево()
        ПостроитьПанельВвода()
        ' Assigning a Value outside the picker's MinDate/MaxDate throws, so the old date is
        ' ignored in that case and ДатаПоУмолчанию stays.
        If _предзаполнДата IsNot Nothing Then
            Try
                ПолеДата.Value = _предзаполнДата.Value
            Catch
            End Try
        End If
        If ДеревоTreeView.Nodes.Count > 0 Then ДеревоTreeView.SelectedNode = ДеревоTreeView.Nodes(0)
    End Sub

    Private Sub ДеревоВидов_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' In rewrite mode the title and status tell the user that sum and comment are pre-filled;
        ' ЗаголовокO sends KEY= instead of the date and position, which is why those are said not
        ' to change.
        If КодПеребивки <> "" Then
            Me.Text = "Перезапись операции " & КодПеребивки
            ToolStripStatusLabel1.Text = "Перезапись " & КодПеребивки & ": ENTER → выберите вид; сумма/комментарий подставлены. Дата и место в дне не меняются."
        End If
        ' Input starts in the date field; Enter there leads to the position prompt and then the
        ' tree.
        If ПолеДата IsNot Nothing Then ПолеДата.Select()
    End Sub

    Private Sub ДеревоВидов_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Me.Close()
        End If
    End Sub

    ''' <summary>Панель ввода даты и отображения ленты в верхней части формы.</summary>
    Private Sub ПостроитьПанельВвода()
        ' The panel is docked at the top and sized in unscaled pixels; the ribbon label to the
        ' right of the date shows ТекстЛенты while the operation is being assembled.
        Dim панель As New Panel With {
            .Dock = DockStyle.Top, .Height = 58,
            .Padding = New Padding(6, 4, 6, 4)
        }
        Dim лейблДата As New Label With {
            .Text = "Дата:", .Left = 6, .Top = 11, .Width = 42, .Height = 18, .AutoSize = False
        }
        панель.Controls.Add(лейблДата)
        ПолеДата = New DateTimePicker With {
            .Left = 50, .Top = 8, .Width = 100, .TabIndex = 0,
            .Format = DateTimePickerFormat.Custom, .CustomFormat = "dd.MM.yyyy"
        }
        ПолеДата.Value = ДатаПоУмолчанию()
        панель.Controls.Add(ПолеДата)

        _лентаЛейбл = New Label With {
            .Left = 160, .Top = 4, .Width = 350, .Height = 48,
            .AutoSize = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .TextAlign = ContentAlignment.TopLeft, .AutoEllipsis = False,
            .ForeColor = Оформление.ЦветАкцента
        }
        панель.Controls.Add(_лентаЛейбл)

        ' Controls are laid out at factor 1 and scaled afterwards by Масштаб.К when it differs
        ' from 1.
        If Масштаб.К <> 1.0F Then панель.Scale(New SizeF(Масштаб.К, Масштаб.К))
        Me.Controls.Add(панель)
        ' The width is computed after the panel joins the form, because only then does the docked
        ' panel's ClientSize reflect the form width; the label never gets narrower than 100
        ' pixels.
        _лентаЛейбл.Width = Math.Max(100, панель.ClientSize.Width - _лентаЛейбл.Left - панель.Padding.Right)
        ОбновитьЛенту()
    End Sub

    ''' <summary>
    ''' Enter on the date asks for the place in the day only for new operations. Moving focus to the
    ''' tree is posted with BeginInvoke so that it runs after this key event finishes.
    ''' </summary>
    Private Sub ПолеДата_KeyDown(sender As Object, e As KeyEventArgs) Handles ПолеДата.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            If КодПеребивки = "" Then ВыбратьПозициюВДне()
            BeginInvoke(New MethodInvoker(AddressOf ПерейтиКДереву))
        End If
    End Sub

    Friend Sub ПрименитьТему()
        ' Re-applies the current accent colour to the ribbon and to every group node, recursively
        ' through ПерекраситьГруппы.
        If _лентаЛейбл IsNot Nothing Then _лентаЛейбл.ForeColor = Оформление.ЦветАкцента
        ПерекраситьГруппы(ДеревоTreeView.Nodes)
    End Sub

    ''' <summary>Перекрашивает заголовки групп-веток дерева видов в текущий цвет акцента темы.</summary>
    Private Sub ПерекраситьГруппы(узлы As TreeNodeCollection)
        For Each tn As TreeNode In узлы
            Dim ун As УзелДерева = TryCast(tn.Tag, УзелДерева)
            If ун IsNot Nothing AndAlso ун.Группа Then tn.ForeColor = Оформление.ЦветАкцента
            ПерекраситьГруппы(tn.Nodes)
        Next
    End Sub

    ''' <summary>Точка справа от видимого текста узлов — для окна вопроса.</summary>
    Friend Function ТочкаДляОкнаВопроса() As Point
        ' Takes the largest right edge among nodes from TopNode down to the bottom of the client
        ' area. With no visible nodes it falls back to a third of the width and caps the result at
        ' half the width, then adds a 24-pixel gap. For a 600-pixel-wide tree whose widest visible
        ' node ends at 420, the point is (324, 8) in tree coordinates.
        Dim правыйКраяСимвола As Integer = 0
        Dim tn As TreeNode = ДеревоTreeView.TopNode
        While tn IsNot Nothing AndAlso tn.Bounds.Top < ДеревоTreeView.ClientSize.Height
            правыйКраяСимвола = Math.Max(правыйКраяСимвола, tn.Bounds.Right)
            tn = tn.NextVisibleNode
        End While
        If правыйКраяСимвола <= 0 Then правыйКраяСимвола = ДеревоTreeView.ClientSize.Width \ 3
        правыйКраяСимвола = Math.Min(правыйКраяСимвола, ДеревоTreeView.ClientSize.Width \ 2)
        Return ДеревоTreeView.PointToScreen(New Point(правыйКраяСимвола + 24, 8))
    End Function

    ''' <summary>
    ''' Область для формы выбора в MDI-области: от точки окна вопроса до правого нижнего края.
    ''' </summary>
    Friend Function ОбластьДляФормыВыбора() As Rectangle
        ' The point is converted into MDI-area coordinates and clamped at zero. The size runs to
        ' the bottom-right corner minus 4 pixels, but never below 420×300: in a 1200×800 area from
        ' (500, 100) this gives 696×696.
        Dim базоваяТочка As Point = Main.ТочкаВОбластиMDI(ТочкаДляОкнаВопроса())
        Dim размерMDI As Size = Main.РазмерОбластиMDI
        If базоваяТочка.X < 0 Then базоваяТочка.X = 0
        If базоваяТочка.Y < 0 Then базоваяТочка.Y = 0
        Dim ширина As Integer = Math.Max(420, размерMDI.Width - базоваяТочка.X - 4)
        Dim высота As Integer = Math.Max(300, размерMDI.Height - базоваяТочка.Y - 4)
        Return New Rectangle(базоваяТочка, New Size(ширина, высота))
    End Function

    ''' <summary>
    ''' Preference order: in rewrite mode, the old path's top branch; otherwise, for a new
    ''' operation, the previous operation's top branch when nothing deeper is selected; as a last
    ''' resort, the first top node.
    ''' </summary>
    Private Sub ПерейтиКДереву()
        ДеревоTreeView.Select()
        ДеревоTreeView.Focus()
        If _путьАктуален AndAlso _старыйПуть IsNot Nothing AndAlso _старыйПуть.Count > 0 Then
            Dim ветвьСтаро As TreeNode = НайтиВетвьПоИмени(ДеревоTreeView.Nodes, _старыйПуть(0))
            If ветвьСтаро IsNot Nothing Then
                ДеревоTreeView.SelectedNode = ветвьСтаро
                Return
            End If
            ' When the old top branch is missing, the status line lists the available top-level
            ' names so the mismatch is visible, and selection falls through to the later choices.
            Dim верхние As String = String.Join(" | ", ДеревоTreeView.Nodes.Cast(Of TreeNode)().Select(Function(n) ИмяУзла(n)))
            ToolStripStatusLabel1.Text = "Старая ветвь не найдена. Ищу: «" & _старыйПуть(0) & "». Верхние ветви: " & верхние
        End If
        Dim приСтарте As Boolean = (ДеревоTreeView.SelectedNode Is Nothing OrElse ДеревоTreeView.SelectedNode.Level = 0)
        If КодПеребивки = "" AndAlso приСтарте AndAlso _путьПрошлойОперации IsNot Nothing AndAlso _путьПрошлойОперации.Count > 0 Then
            Dim ветвьПрошлая As TreeNode = НайтиВетвьПоИмени(ДеревоTreeView.Nodes, _путьПрошлойОперации(0))
            If ветвьПрошлая IsNot Nothing Then
                ДеревоTreeView.SelectedNode = ветвьПрошлая
                Return
            End If
        End If
        If ДеревоTreeView.SelectedNode Is Nothing AndAlso ДеревоTreeView.Nodes.Count > 0 Then
            ДеревоTreeView.SelectedNode = ДеревоTreeView.Nodes(0)
        End If
    End Sub

    ''' <summary>
    ''' Compares by the stored УзелДерева name rather than the display text, because amount nodes
    ''' display "[ввод суммы]"; the Text is used only for nodes without a tag.
    ''' </summary>
    Private Shared Function ИмяУзла(t As TreeNode) As String
        If t Is Nothing Then Return ""
        Dim д As УзелДерева = TryCast(t.Tag, УзелДерева)
        Return If(д Is Nothing, If(t.Text, ""), If(д.Имя, "")).Trim()
    End Function

    ''' <summary>
    ''' Searches only the given collection, not deeper levels, with an exact ordinal comparison, and
    ''' returns the first match.
    ''' </summary>
    Private Shared Function НайтиВетвьПоИмени(узлы As TreeNodeCollection, имя As String) As TreeNode
        For Each t As TreeNode In узлы
            If String.Equals(ИмяУзла(t), имя, StringComparison.Ordinal) Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on each Enter in the tree. A node at level L is compared with _старыйПуть(L), and level
    ''' 0 matches the first old name. Once they differ, the old field values and subaccounts are
    ''' dropped for the rest of this form's life. Levels deeper than the old path are left to
    ''' СверитьПутьСоСтарым.
    ''' </summary>
    Private Sub ОтметитьОтклонениеПути(вУзел As TreeNode)
        If КодПеребивки = "" OrElse Not _путьАктуален OrElse _старыйПуть Is Nothing Then Return
        Dim л As Integer = вУзел.Level
        If л < _старыйПуть.Count AndAlso Not String.Equals(ИмяУзла(вУзел), _старыйПуть(л), StringComparison.Ordinal) Then
            _путьАктуален = False
            _старыеЗначенияПолей = Nothing
            _старыеСубсчета = Nothing
            ToolStripStatusLabel1.Text = "Выбран новый путь — старые значения параметров больше не подставляются"
        End If
    End Sub

    ''' <summary>
    ''' The child to preselect sits at index Level + 1 of the remembered path: the old record's path
    ''' in rewrite mode, the previous operation's path otherwise. Nothing makes the caller fall back
    ''' to the first child.
    ''' </summary>
    Private Function СледующаяВетвьПоСтаромуПути(родитель As TreeNode) As TreeNode
        If родитель Is Nothing Then Return Nothing
        Dim индекс As Integer = родитель.Level + 1
        If КодПеребивки <> "" Then
            If Not _путьАктуален OrElse _старыйПуть Is Nothing OrElse индекс >= _старыйПуть.Count Then
                Return Nothing
            End If
            Return НайтиВетвьПоИмени(родитель.Nodes, _старыйПуть(индекс))
        End If
        If _путьПрошлойОперации Is Nothing OrElse индекс >= _путьПрошлойОперации.Count Then
            Return Nothing
        End If
        Return НайтиВетвьПоИмени(родитель.Nodes, _путьПрошлойОперации(индекс))
    End Function

    ''' <summary>
    ''' Collects kind names from the root down to the first amount node, account choice, blank name
    ''' or question, giving the same shape as РазобратьПутьВидов. The chain [Расход, Еда, ?N Кол:,
    ''' $] yields ["Расход", "Еда"].
    ''' </summary>
    Private Function ПутьВидовУзла(лист As TreeNode) As List(Of String)
        Dim путь As New List(Of String)
        For Each у As УзелДерева In ЗвеньяУзлов(лист)
            If у.ВводСуммы OrElse у.ВыборСчета OrElse If(у.Имя, "").Trim() = "" Then Exit For
            If у.Имя IsNot Nothing AndAlso у.Имя.StartsWith("?", StringComparison.Ordinal) Then Exit For
            путь.Add(If(у.Имя, "").Trim())
        Next
        Return путь
    End Function

    ''' <summary>
    ''' Requires the same count and every name equal by ordinal comparison; any difference disables
    ''' pre-filling of old field values and subaccounts for this operation.
    ''' </summary>
    Private Sub СверитьПутьСоСтарым(лист As TreeNode)
        If КодПеребивки = "" OrElse Not _путьАктуален OrElse _старыйПуть Is Nothing Then Return
        Dim текущий As List(Of String) = ПутьВидовУзла(лист)
        Dim совпал As Boolean = (текущий.Count = _старыйПуть.Count)
        If совпал Then
            For i As Integer = 0 To текущий.Count - 1
                If Not String.Equals(текущий(i), _старыйПуть(i), StringComparison.Ordinal) Then
                    совпал = False
                    Exit For
                End If
            Next
        End If
        If Not совпал Then
            _путьАктуален = False
            _старыеЗначенияПолей = Nothing
            _старыеСубсчета = Nothing
        End If
    End Sub

    Private Function СтарыйСубсчётДляУзла(текущийУзел As УзелДерева) As String
        If Not _путьАктуален OrElse _старыеСубсчета Is Nothing OrElse _выбранныйЛист Is Nothing Then Return ""
        Dim номер As Integer = 0
        For Each у As УзелДерева In ЗвеньяУзлов(_выбранныйЛист)
            If у.ВыборСчета Then
                If у Is текущийУзел Then
                    Return If(номер < _старыеСубсчета.Count, _старыеСубсчета(номер), "")
                End If
                номер += 1
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The current place is offered as the default; Cancel leaves _позицияВДне unchanged, and any
    ''' answer other than the two non-default names maps back to "0".
    ''' </summary>
    Private Sub ВыбратьПозициюВДне()
        Dim варианты As New List(Of String)(_названияПозиций)
        Dim окно As New ОкноВопроса()
        окно.Настроить("Место операции в дне", "Куда поместить операцию:",
                       "C"c, варианты, Nothing, ПозицияВДнеТекст(), ТекстЛенты(), 0)
        окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
        If окно.ShowDialog(Me) = DialogResult.OK Then
            Dim выбор As String = окно.Значение
            If выбор = _названияПозиций(1) Then
                _позицияВДне = "-1"
            ElseIf выбор = _названияПозиций(2) Then
                _позицияВДне = "1"
            Else
                _позицияВДне = "0"
            End If
            ОбновитьЛенту()
        End If
    End Sub

    Private Function ПозицияВДнеТекст() As String
        Select Case _позицияВДне
            Case "-1" : Return _названияПозиций(1)
            Case "1" : Return _названияПозиций(2)
            Case Else : Return _названияПозиций(0)
        End Select
    End Function

#Region "Пошаговый ввод операции"

    ''' <summary>Раскладывает вопросы пути на идущие до ввода суммы и после него.</summary>
    Private Sub ПодготовитьВопросы(лист As TreeNode)
        ' Questions ("?" names) and account choices before the first amount node go to
        ' _мастерВопросы, those after it to _мастерСчетаПослеСуммы; plain kind nodes are skipped.
        ' _видИспользуетСумму becomes True only if the chain has an amount node.
        _мастерВопросы = New List(Of УзелДерева)()
        _мастерСчетаПослеСуммы = New List(Of УзелДерева)()
        _видИспользуетСумму = False
        Dim послеСуммы As Boolean = False
        For Each у As УзелДерева In ЗвеньяУзлов(лист)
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
    ''' The path is checked against the old one before the questions are prepared, so stale pre-fill
    ''' values are dropped before the first question reads them; multi-line state from any earlier
    ''' attempt is cleared.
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
    ''' The wizard's main loop. It asks inline questions one after another and returns as soon as it
    ''' hands control to a selection form or the multi-line form. Those forms resume the loop
    ''' through their completion handlers after advancing _мастерИндекс.
    ''' </summary>
    Private Sub СледующийШагМастера()
        Dim список As List(Of УзелДерева) = АктивныйСписок()
        While _мастерИндекс < список.Count
            Dim узел As УзелДерева = список(_мастерИндекс)
            If узел.ВыборСчета Then
                ПредложитьГруппуИОткрыть(узел)
                Return
            End If
            ' Type R questions always go through the selection form, and account-choice nodes were
            ' already handed off above.
            Dim тип As Char = ТипCT(узел.Контекст)
            Dim метка As String = МеткаПоля(узел.Имя)
            If тип = "R"c Then
                ОткрытьВыборДляМастера(узел)
                Return
            End If
            ' The default answer comes first from a value already entered on this path, then from
            ' the old record's value under the same label. For N and S questions the last resort
            ' is the second context word, so context "N·1·0·100" gives "1".
            Dim значение As String = ""
            _значенияУзлов.TryGetValue(узел, значение)
            If значение Is Nothing Then значение = ""
            If значение = "" AndAlso _старыеЗначенияПолей IsNot Nothing Then
                Dim старое As String = ""
                If _старыеЗначенияПолей.TryGetValue(метка, старое) Then значение = If(старое, "")
            End If
            If значение = "" Then
                If тип = "N"c OrElse тип = "S"c Then значение = СловоCT(узел.Контекст, 2)
            End If
            Dim варианты As List(Of String) = If(тип = "C"c, ВариантыC(узел.Контекст), Nothing)
            Dim заголовок As String = "Шаг " & (_мастерИндекс + 1) & " из " & список.Count & ": " & метка
            Dim окно As New ОкноВопроса()
            окно.Настроить(заголовок, метка, тип, варианты, ИсторияПоМетке(метка), значение, ТекстЛенты(), ДлинаОтвета)
            окно.ТочкаПоказа = ТочкаДляОкнаВопроса()
            ВывестиДеревоВперёд()
            ' Cancelling any question abandons the whole operation through ОтменитьМастер, not
            ' just this step.
            If окно.ShowDialog(Me) <> DialogResult.OK Then
                ОтменитьМастер()
                Return
            End If
            ' An X question can ask for the selection form instead of a typed answer; the form's
            ' events then advance the wizard.
            If тип = "X"c AndAlso окно.ВыполнитьФорму Then
                ОткрытьВыборДляМастера(узел)
                Return
            End If
            Dim ответ As String = окно.Значение.Trim()
            If тип = "N"c Then ответ = ответ.Replace(","c, "."c)
            If тип = "N"c AndAlso ответ <> "" Then
                ' An invalid number is stored so that the repeated window shows it again. Continue
                ' While re-runs the loop without advancing _мастерИндекс, so the same question is
                ' asked again.
                Dim ошибка As String = ПроверитьЧисло(ответ, узел.Контекст, метка)
                If ошибка <> "" Then
                    MessageBox.Show(ошибка, "Проверьте значение", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    _значенияУзлов(узел) = ответ
                    Continue While
                End If
            End If
            ' An empty answer turns the question into a per-row column of the multi-line table,
            ' added once per node, and the stored value stays "".
            If ответ = "" Then
                ' Пустой ответ — значение вводится по строкам многострочной формы
                If Not _мнКолонки.Any(Function(к) к.Узел Is узел) Then
                    _мнКолонки.Add(New МнКолонка With {
                        .Узел = узел, .Метка = метка, .Тип = тип, .Контекст = узел.Контекст,
                        .ЭтоСумма = False, .МаксДлина = ДлинаОтвета
                    })
                End If
                _групповойРежим = True
            End If
            _значенияУзлов(узел) = ответ
            ' Only non-empty X answers feed the per-label history offered in later question
            ' windows.
            If тип = "X"c AndAlso ответ <> "" Then ДобавитьВИсторию(метка, ответ)
            _мастерИндекс += 1
            ОбновитьЛенту()
        End While
        ' When the pre-amount list is exhausted the amount step follows; when the post-amount list
        ' is exhausted the comment step follows.
        If _фазаПослеСуммы Then
            ШагКомментария()
            Return
        End If
        ШагСуммы()
    End Sub

    ''' <summary>
    ''' Kinds without an amount node skip straight to the post-amount questions, or to the comment
    ''' when there are none; _сумма is cleared so no stale amount leaks into the directive.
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
        Dim значение As String = окно.Значение.Trim()
        ' An empty amount becomes an amount column of the multi-line table, added at most once, so
        ' each row carries its own amount.
        If значение = "" Then
            If Not _мнКолонки.Any(Function(к As МнКолонка) к.ЭтоСумма) Then
                _мнКолонки.Add(New МнКолонка With {
                    .Узел = Nothing, .Метка = "Сумма:", .Тип = "N"c, .Контекст = "",
                    .ЭтоСумма = True, .МаксДлина = ДлинаСуммы
                })
            End If
            _групповойРежим = True
            _сумма = ""
        Else
            ' An invalid amount shows the error and calls ШагСуммы again, so the window reappears
            ' until the amount is valid, empty or cancelled.
            Dim ошибка As String = ПроверитьЧисло(значение, "", "Сумма")
            If ошибка <> "" Then
                MessageBox.Show(ошибка, "Сумма", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ШагСуммы()
                Return
            End If
            _сумма = значение.Replace(","c, "."c)
        End If
        ОбновитьЛенту()
        ' Switching to the post-amount phase resets the index, because _мастерСчетаПослеСуммы is a
        ' separate list from the one just finished.
        _фазаПослеСуммы = True
        _мастерИндекс = 0
        If _мастерСчетаПослеСуммы.Count > 0 Then
            СледующийШагМастера()
            Return
        End If
        ШагКомментария()
    End Sub

    ''' <summary>
    ''' The final step. The comment length is limited by the login length through ДлинаКомментария.
    ''' _мастерАктивен is cleared before writing so that ВернутьРазворотДерева, which checks it
    ''' inside its posted call, can restore the window.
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
        _коммент = окно.Значение.Trim()
        _мастерАктивен = False
        ОбновитьЛенту()
        ЗаписатьОперацию()
        ВернутьРазворотДерева()
    End Sub

    ''' <summary>
    ''' Cancelling discards the whole set through НоваяОперация, including answers, history and the
    ''' place in the day, and ВернутьРазворотДерева restores a shrunken tree.
    ''' </summary>
    Private Sub ОтменитьМастер()
        _мастерАктивен = False
        ВернутьРазворотДерева()
        НоваяОперация()
        ToolStripStatusLabel1.Text = "Ввод операции отменён"
    End Sub

    ''' <summary>
    ''' If any question or the amount was left empty, this account choice becomes the group node and
    ''' the multi-line form opens; otherwise a single selection form is used.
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
    ''' Column headers and types are passed in _мнКолонки order, and МнФормаЗавершена relies on that
    ''' order when it maps each result row back to columns by index.
    ''' </summary>
    Private Sub ОткрытьМногострочнуюФорму(узел As УзелДерева)
        Dim запрос As String = "R " & узел.Имя.Trim()
        Dim контекст As String = СобратьКонтекст(узел)
        _узелВыбора = узел
        _мнФорма = New МногострочнаяФорма With {
            .ЗапросДляОтчФормы = запрос, .КонтекстОперации = контекст, .MdiParent = Main
        }
        For Each кол As МнКолонка In _мнКолонки
            _мнФорма.ЗаголовкиКолонок.Add(кол.Метка)
            _мнФорма.ТипыКолонок.Add(кол.Тип)
        Next
        _мнФорма.Text = "Многострочный выбор — " & ТекстЛенты()
        AddHandler _мнФорма.ВводЗавершён, AddressOf МнФормаЗавершена
        ToolStripStatusLabel1.Text = "Многострочный выбор → " & запрос.Replace(Раздел, "·"c)
        Dim область As Rectangle = ОбластьДляФормыВыбора()
        ' A maximized tree is put back to Normal and stretched over the MDI area so that the
        ' selection form placed at ОбластьДляФормыВыбора appears over it. OrElse keeps the flag
        ' through consecutive forms, since on later ones the tree is already Normal.
        _деревоРазвернуть = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        If _деревоРазвернуть Then
            WindowState = FormWindowState.Normal
            Me.Bounds = New Rectangle(Point.Empty, Main.РазмерОбластиMDI)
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
    ''' _мнФорма is cleared first so that ЕстьОткрытаяФормаВыбора no longer counts it and a second
    ''' call returns early. The handler is detached so the finished form holds no reference back to
    ''' this one.
    ''' </summary>
    Private Sub МнФормаЗавершена()
        Dim форма As МногострочнаяФорма = _мнФорма
        _мнФорма = Nothing
        If форма Is Nothing Then Return
        RemoveHandler форма.ВводЗавершён, AddressOf МнФормаЗавершена
        ВернутьРазворотДерева()
        If Not форма.Подтверждено Then
            ОтменитьМастер()
            Return
        End If
        _мнСтроки.Clear()
        ' Each result row is mapped to columns by position; a row with fewer values than columns
        ' gets "" for the missing ones.
        For Each результат As СтрокаРезультата In форма.Результат
            Dim строка As New МнСтрока With {.Счёт = результат.Счёт}
            For i As Integer = 0 To _мнКолонки.Count - 1
                строка.Значения(_мнКолонки(i)) = If(i < результат.Значения.Count, результат.Значения(i), "")
            Next
            _мнСтроки.Add(строка)
        Next
        ОбновитьЛенту()
        ' The wizard advances past the group account choice and resumes through BeginInvoke, so
        ' the next question window opens after this event handler has returned.
        _мастерИндекс += 1
        ВывестиДеревоВперёд()
        BeginInvoke(New MethodInvoker(AddressOf СледующийШагМастера))
    End Sub

    ''' <summary>
    ''' An account choice queries "R " plus its name. A question queries "R" plus its context
    ''' without the first character, so context "X·Склад" becomes "R·Склад". An empty context has
    ''' nothing to query, so the question is skipped.
    ''' </summary>
    Private Sub ОткрытьВыборДляМастера(узел As УзелДерева)
        Dim запрос As String
        Dim заголовок As String
        If узел.ВыборСчета Then
            запрос = "R " & узел.Имя.Trim()
            заголовок = "Выбор субсчёта: " & узел.Имя.Trim()
        Else
            If String.IsNullOrEmpty(узел.Контекст) Then
                ToolStripStatusLabel1.Text = "У вопроса нет формы выбора (пустой CT) — пропуск"
                _мастерИндекс += 1
                СледующийШагМастера()
                Return
            End If
            запрос = "R" & узел.Контекст.Substring(1)
            заголовок = "Выбор: " & МеткаПоля(узел.Имя)
        End If
        Dim контекст As String = СобратьКонтекст(узел)
        _узелВыбора = узел
        ' _выборПолучен is reset for each new form so that ФормаВыбораЗакрыта can tell whether
        ' this form delivered a value before closing.
        _выборПолучен = False
        _формаВыбора = New ВыборСчета With {
            .ЗапросДляОтчФормы = запрос, .MdiParent = Main, .КонтекстОперации = контекст
        }
        ' The preselected account is the old subaccount at the same position for account choices,
        ' or the old value under the same label for questions; both are empty once the path has
        ' diverged.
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
        Dim область As Rectangle = ОбластьДляФормыВыбора()
        _деревоРазвернуть = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        If _деревоРазвернуть Then
            WindowState = FormWindowState.Normal
            Me.Bounds = New Rectangle(Point.Empty, Main.РазмерОбластиMDI)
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

    ''' <summary>Контекст для формы выбора: ключ даты и уже введённые значения вопросов до текущего узла.</summary>
    Private Function СобратьКонтекст(текущийУзел As УзелДерева) As String
        ' The first pair is MODOKEY with two-digit month and day plus six dashes, for example
        ' "0305------". Each answered question before the current node is appended as a
        ' label/value pair, with C answers cut to their first word.
        Dim sb As New StringBuilder()
        Dim месяц As String = ПолеДата.Value.Month.ToString("00")
        Dim день As String = ПолеДата.Value.Day.ToString("00")
        sb.Append(ПараКонтекста("MODOKEY", месяц & день & "------"))
        If _выбранныйЛист IsNot Nothing Then
            For Each у As УзелДерева In ЗвеньяУзлов(_выбранныйЛист)
                If у Is текущийУзел Then Exit For
                If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    Dim значение As String = ""
                    _значенияУзлов.TryGetValue(у, значение)
                    значение = ЧистоеЗначение(значение)
                    If значение <> "" Then
                        If ТипCT(у.Контекст) = "C"c Then значение = ПервоеСлово(значение)
                        sb.Append(ПараКонтекста(МеткаПоля(у.Имя), значение))
                    End If
                End If
            Next
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Pads the name and the value to 10 characters each and cuts the value at 10, so ("MODOKEY",
    ''' "0305------") gives a 20-character pair. A name longer than 10 is padded but not cut.
    ''' </summary>
    Private Shared Function ПараКонтекста(имя As String, значение As String) As String
        Dim обрез As String = If(значение.Length > 10, значение.Substring(0, 10), значение)
        Return имя.PadRight(10) & обрез.PadRight(10)
    End Function

    ''' <summary>
    ''' Today's month and day are moved into the year of НачальнаяДата. A day that does not exist in
    ''' that year throws and falls back to НачальнаяДата, as does any result outside the
    ''' НачальнаяДата–КонечнаяДата range.
    ''' </summary>
    Private Shared Function ДатаПоУмолчанию() As Date
        Dim сегодня As Date = Date.Today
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
    ''' Stores the chosen value on the node that opened the form and marks it as received. During
    ''' the wizard the next step is posted rather than run here, so it starts after the selection
    ''' form's event completes.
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
    ''' Closing the selection form without a choice while the wizard runs abandons the operation;
    ''' after a choice it only restores the tree's maximized state.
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

    ''' <summary>Возвращает дереву развёрнутое состояние, когда мастер и формы выбора закрыты.</summary>
    Private Sub ВернутьРазворотДерева()
        ' The restore is posted, and inside the posted call the state is checked again, because by
        ' the time it runs the wizard may have reopened a selection form or the form may be gone.
        If _деревоРазвернуть AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing AndAlso Me.IsHandleCreated Then
            Me.BeginInvoke(New MethodInvoker(
                Sub()
                    Try
                        If Me.IsDisposed Then Return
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

    ''' <summary>
    ''' Restores a minimized tree and brings it forward so the next modal question window has a
    ''' visible owner; failures are ignored.
    ''' </summary>
    Private Sub ВывестиДеревоВперёд()
        Try
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
            Me.BringToFront()
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>Собирает текст ленты из выбранной даты, уже выбранных узлов и значений полей.</summary>
    Private Function ТекстЛенты() As String
        ' Builds the ribbon text, for example "05.03 (В общем порядке) › Расход › Еда › Кол: 3 ›
        ' @Склад: 60 = 150.00  «обед»". Unanswered fields show "…", labels lose a trailing colon
        ' and spaces, and account choices show only the first word.
        Dim части As New List(Of String)
        части.Add(ПолеДата.Value.ToString("dd.MM") & " (" & ПозицияВДнеТекст() & ")")
        Dim лист As TreeNode = If(_выбранныйЛист, _текущийУзелДерева)
        If лист IsNot Nothing Then
            For Each у As УзелДерева In ЗвеньяУзлов(лист)
                If у.ВводСуммы Then Continue For
                If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    Dim значение As String = ""
                    _значенияУзлов.TryGetValue(у, значение)
                    Dim метка As String = МеткаПоля(у.Имя).TrimEnd(":"c, " "c)
                    части.Add(метка & ": " & If(String.IsNullOrEmpty(значение), "…", значение))
                ElseIf у.ВыборСчета Then
                    ' The group account node lists every multi-line row as
                    ' account(column=value,…), with rows joined by "; ".
                    If _групповойРежим AndAlso у Is _групповойУзел Then
                        Dim строки As New List(Of String)
                        For Each с As МнСтрока In _мнСтроки
                            Dim поля As New List(Of String)
                            For Each кол As МнКолонка In _мнКолонки
                                Dim знач As String = ""
                                с.Значения.TryGetValue(кол, знач)
                                поля.Add(кол.Метка.TrimEnd(":"c, " "c) & "=" & If(String.IsNullOrEmpty(знач), "…", знач))
                            Next
                            строки.Add(с.Счёт & "(" & String.Join(",", поля) & ")")
                        Next
                        части.Add(у.Имя.Trim() & " [строк " & _мнСтроки.Count & "]: " & If(_мнСтроки.Count = 0, "…", String.Join("; ", строки)))
                    Else
                        Dim выборСчёта As String = ""
                        _значенияУзлов.TryGetValue(у, выборСчёта)
                        части.Add(у.Имя.Trim() & ": " & If(String.IsNullOrEmpty(выборСчёта), "…", ПервоеСлово(выборСчёта)))
                    End If
                Else
                    части.Add(у.Имя)
                End If
            Next
        End If
        Dim результат As String = String.Join(" › ", части)
        If _сумма.Trim() <> "" Then результат &= " = " & _сумма.Trim()
        If _коммент.Trim() <> "" Then результат &= "  «" & _коммент.Trim() & "»"
        Return результат
    End Function

    ''' <summary>История введённых значений для метки вопроса.</summary>
    Private Function ИсторияПоМетке(метка As String) As List(Of String)
        ' Returns the stored list for the label, or a new empty list when the label has no
        ' history.
        Dim s As List(Of String) = Nothing
        If _история.TryGetValue(метка, s) Then Return s
        Return New List(Of String)()
    End Function

    ''' <summary>Спускается по первым потомкам до листа.</summary>
    Private Shared Function НайтиЛист(узел As TreeNode) As TreeNode
        ' Follows first children down to a node without children, so Enter or a double-click on an
        ' inner node starts the wizard on the chain through its first leaf.
        Dim т = узел
        While т IsNot Nothing AndAlso т.Nodes.Count > 0
            т = т.Nodes(0)
        End While
        Return т
    End Function

    Private Sub ПостроитьДерево()
        ДеревоTreeView.BeginUpdate()
        ДеревоTreeView.Nodes.Clear()
        Dim строки As List(Of String) = ГлобДанные.Дерево
        If строки Is Nothing OrElse строки.Count = 0 Then
            ToolStripStatusLabel1.Text = "Дерево видов не получено от сервера"
            ДеревоTreeView.EndUpdate()
            Exit Sub
        End If

        ' Корень — строка 0.
        Dim корень As New TreeNode(строки(0))
        корень.Tag = New УзелДерева With {.Имя = строки(0), .Группа = True}

        Dim уровни As New Dictionary(Of Integer, TreeNode)
        уровни(1) = корень

        ' After a "{", "}" or "null" line at level L, following lines deeper than L are skipped
        ' until a line at level L or shallower resets the marker to -1.
        Dim пропускУровняС As Integer = -1
        For i As Integer = 1 To строки.Count - 1
            Dim строка As String = строки(i)
            Dim глубина As Integer = 0
            While строка.Length > 0 AndAlso строка(0) = МаркерОтступа
                строка = строка.Substring(1)
                глубина += 1
            End While
            Dim уровень As Integer = глубина + 1
            If пропускУровняС >= 0 Then
                If уровень > пропускУровняС Then Continue For
                пропускУровняС = -1
            End If

            Dim ук As New УзелДерева
            If строка.Length = 0 OrElse строка(0) <> ГрупповойМаркер Then
                ' Строка без ► — вид операции или вопрос; у вопроса после «·» идёт контекст.
                If строка.Length > 0 AndAlso строка(0) = "?"c Then
                    Dim р As Integer = строка.IndexOf(Раздел)
                    If р > 0 AndAlso р < строка.Length - 1 Then
                        ук.Контекст = строка.Substring(р + 1)
                        строка = строка.Substring(0, р).Trim()
                    End If
                End If
                строка = строка.Replace("\", "")
                ук.Имя = строка
                ук.Группа = False
            Else
                строка = строка.Substring(1)
                ук.Имя = строка
                ук.Группа = True
                ' $ — ввод суммы.
                ук.ВводСуммы = (строка.Trim() = "$")
                ' A line that still starts with ► after one marker is removed ("►►…") is dropped.
                If строка <> "" AndAlso Not ук.ВводСуммы AndAlso строка(0) = ГрупповойМаркер Then Continue For
            End If

            ук.ВыборСчета = Not ук.ВводСуммы AndAlso ук.Имя IsNot Nothing AndAlso
                    ук.Имя.TrimStart().StartsWith("@")

            ' Скобки и null пропускают вложенный под ними уровень.
            Dim ид As String = If(ук.Имя, "").Trim()
            If ид = "{" OrElse ид = "}" OrElse String.Equals(ид, "null", StringComparison.OrdinalIgnoreCase) Then
                пропускУровняС = уровень
                Continue For
            End If

            ' A line whose parent level has not appeared yet, for example one starting two levels
            ' deeper than the previous line, is dropped.
            If Not уровни.ContainsKey(уровень - 1) Then Continue For
            Dim родитель As TreeNode = уровни(уровень - 1)
            Dim текст As String = If(ук.ВводСуммы, "[ввод суммы]", ук.Имя)
            Dim узел As New TreeNode(текст)
            узел.Tag = ук
            If ук.Группа Then узел.ForeColor = Оформление.ЦветАкцента
            If родитель Is корень Then
                ДеревоTreeView.Nodes.Add(узел)
            Else
                родитель.Nodes.Add(узел)
            End If
            уровни(уровень) = узел
        Next

        ПометитьУзлыВыбораСчёта(ДеревоTreeView.Nodes)
        ДеревоTreeView.EndUpdate()
        ToolStripStatusLabel1.Text = "Видов/групп: " & ПодсчётУзлов(ДеревоTreeView.Nodes).ToString()
        ВыгрузитьРазборДерева()
    End Sub

    ''' <summary>
    ''' A terminator is a group line with a blank name, that is a bare "►". Like an amount node, it
    ''' marks its siblings as account choices and is left out of the directive body.
    ''' </summary>
    Private Shared Function ЭтоТерминатор(узел As УзелДерева) As Boolean
        Return узел IsNot Nothing AndAlso узел.Группа AndAlso Not узел.ВводСуммы AndAlso If(узел.Имя, "").Trim() = ""
    End Function

    ''' <summary>Помечает узлы выбора счёта: соседей ввода суммы или пустой группы-терминатора.</summary>
    Private Sub ПометитьУзлыВыбораСчёта(узлы As TreeNodeCollection)
        ' When a node's first child is an amount or terminator node, every other non-amount child
        ' becomes an account choice: children [$, Склад, Касса] make Склад and Касса account
        ' choices.
        For Each tn As TreeNode In узлы
            If tn.Nodes.Count > 0 Then
                Dim подчер As УзелДерева = TryCast(tn.Nodes(0).Tag, УзелДерева)
                If подчер IsNot Nothing AndAlso (подчер.ВводСуммы OrElse ЭтоТерминатор(подчер)) Then
                    For i As Integer = 1 To tn.Nodes.Count - 1
                        Dim уд As УзелДерева = TryCast(tn.Nodes(i).Tag, УзелДерева)
                        If уд IsNot Nothing AndAlso Not уд.ВводСуммы Then уд.ВыборСчета = True
                    Next
                End If
                ПометитьУзлыВыбораСчёта(tn.Nodes)
            End If
        Next
    End Sub

    ''' <summary>Пишет расшифрованное дерево в файл: что означает каждый узел.</summary>
    Private Sub ВыгрузитьРазборДерева()
        ' Writes a readable dump of the parsed tree into the exchange folder from
        ' ГлобДанные.КатОбмена; any write failure is ignored, so the tree still works without the
        ' file.
        Try
            Dim sb As New StringBuilder()
            ВыгрузитьУзлы(ДеревоTreeView.Nodes, 0, sb)
            IO.File.WriteAllText(ГлобДанные.КатОбмена & "PRIBEREX_дерево.txt", sb.ToString(), Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each line is indented two spaces per level, followed by the node's kind in brackets, its
    ''' name and any CT context. Question kinds include the type letter, such as "[?N]".
    ''' </summary>
    Private Sub ВыгрузитьУзлы(узлы As TreeNodeCollection, уровень As Integer, sb As StringBuilder)
        For Each tn As TreeNode In узлы
            Dim ун As УзелДерева = TryCast(tn.Tag, УзелДерева)
            Dim вид As String = "?"
            If ун IsNot Nothing Then
                If ун.ВводСуммы Then
                    вид = "СУММА"
                ElseIf ун.ВыборСчета Then
                    вид = "@СЧЁТ"
                ElseIf ун.Имя IsNot Nothing AndAlso ун.Имя.StartsWith("?", StringComparison.Ordinal) Then
                    вид = "?" & CStr(ТипCT(ун.Контекст))
                ElseIf ун.Группа Then
                    вид = "ГРУППА"
                Else
                    вид = "ВЕТВЬ"
                End If
            End If
            sb.Append(New String(" "c, уровень * 2))
            sb.Append("[").Append(вид).Append("] ")
            sb.Append(If(ун Is Nothing, tn.Text, ун.Имя))
            If ун IsNot Nothing AndAlso Not String.IsNullOrEmpty(ун.Контекст) Then sb.Append("   CT=").Append(ун.Контекст)
            sb.AppendLine()
            ВыгрузитьУзлы(tn.Nodes, уровень + 1, sb)
        Next
    End Sub

    ''' <summary>
    ''' Counts all nodes at every depth for the status line.
    ''' </summary>
    Private Function ПодсчётУзлов(узлы As TreeNodeCollection) As Integer
        Dim к As Integer = узлы.Count
        For Each tn As TreeNode In узлы
            к += ПодсчётУзлов(tn.Nodes)
        Next
        Return к
    End Function

    ''' <summary>
    ''' Remembers the selected node so the ribbon can preview the path before a leaf is chosen, and
    ''' shows the node's kind, name and context in the status line.
    ''' </summary>
    Private Sub ДеревоTreeView_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles ДеревоTreeView.AfterSelect
        _текущийУзелДерева = e.Node
        ОбновитьЛенту()
        Dim ун As УзелДерева = TryCast(e.Node.Tag, УзелДерева)
        If ун IsNot Nothing Then
            Dim подсказка As String = If(ун.Группа, "группа", "вид операции") & ": " & ун.Имя
            If Not String.IsNullOrEmpty(ун.Контекст) Then подсказка &= "   (контекст: " & ун.Контекст & ")"
            ToolStripStatusLabel1.Text = подсказка
        End If
    End Sub

#Region "Кнопки дерева видов"

    Private Sub КнопкаРазвернуть_Click(sender As Object, e As EventArgs) Handles КнопкаРазвернуть.Click
        РазвернутьВсёДерево()
    End Sub

    ''' <summary>
    ''' After collapsing, the selected node is scrolled into view so the user keeps their place.
    ''' </summary>
    Private Sub КнопкаСвернуть_Click(sender As Object, e As EventArgs) Handles КнопкаСвернуть.Click
        ДеревоTreeView.BeginUpdate()
        ДеревоTreeView.CollapseAll()
        ДеревоTreeView.EndUpdate()

        Dim вВыбраннойВетви As TreeNode = ДеревоTreeView.SelectedNode
        If вВыбраннойВетви IsNot Nothing Then вВыбраннойВетви.EnsureVisible()
        ДеревоTreeView.Focus()
    End Sub

    Private Sub РазвернутьВсёДерево()
        If ДеревоTreeView.Nodes.Count = 0 Then
            ToolStripStatusLabel1.Text = "Дерево видов пусто"
            Exit Sub
        End If

        ДеревоTreeView.BeginUpdate()
        ' Only branches with navigable children are expanded, and the returned count includes the
        ' expanded branches at every depth.
        Dim счётРаскрытых As Integer = РазвернутьВетви(ДеревоTreeView.Nodes)
        ДеревоTreeView.EndUpdate()

        Dim вВыбраннойВетви As TreeNode = ДеревоTreeView.SelectedNode
        If вВыбраннойВетви IsNot Nothing Then вВыбраннойВетви.EnsureVisible() Else ДеревоTreeView.Nodes(0).EnsureVisible()
        ДеревоTreeView.Focus()
        ToolStripStatusLabel1.Text = "Раскрыто ветвей: " & счётРаскрытых.ToString()
    End Sub

    ''' <summary>Рекурсивно разворачивает ветви, у которых есть навигационные потомки; ветви только с вопросами,
    ''' суммой и выбором счёта остаются свёрнутыми.</summary>
    Private Function РазвернутьВетви(узлы As TreeNodeCollection) As Integer
        ' A branch is expanded, and searched further, only when at least one child is a plain kind
        ' node; branches holding only questions, an amount or account choices stay collapsed.
        Dim раскрыто As Integer = 0
        For Each tn As TreeNode In узлы
            If tn.Nodes.Count = 0 Then Continue For
            Dim есть As Boolean = False
            For Each чд As TreeNode In tn.Nodes
                If НавигационныйУзел(чд) Then
                    есть = True
                    Exit For
                End If
            Next
            If есть Then
                If Not tn.IsExpanded Then tn.Expand()
                раскрыто += 1 + РазвернутьВетви(tn.Nodes)
            End If
        Next
        Return раскрыто
    End Function

    ''' <summary>
    ''' Nodes without a tag, amount nodes, account choices, blank terminators and questions do not
    ''' count as navigation.
    ''' </summary>
    Private Shared Function НавигационныйУзел(tn As TreeNode) As Boolean
        Dim ун As УзелДерева = TryCast(tn.Tag, УзелДерева)
        If ун Is Nothing Then Return False
        If ун.ВводСуммы OrElse ун.ВыборСчета Then Return False
        Dim имя As String = If(ун.Имя, "").Trim()
        If имя = "" OrElse имя.StartsWith("?", StringComparison.Ordinal) Then Return False
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Double-click goes through ПоказатьПуть, which starts the wizard for kinds but not for groups
    ''' with children.
    ''' </summary>
    Private Sub ДеревоTreeView_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles ДеревоTreeView.NodeMouseDoubleClick
        ПоказатьПуть(e.Node)
    End Sub

    ''' <summary>
    ''' Enter first records any departure from the old path. Then a question, amount node or
    ''' childless node starts the wizard on its first leaf. Any other node is expanded, and
    ''' selection moves to the child named by the old or previous path, or else to the first child.
    ''' </summary>
    Private Sub ДеревоTreeView_KeyDown(sender As Object, e As KeyEventArgs) Handles ДеревоTreeView.KeyDown
        If e.KeyCode = Keys.Enter AndAlso ДеревоTreeView.SelectedNode IsNot Nothing Then
            Dim узел As TreeNode = ДеревоTreeView.SelectedNode
            Dim ун As УзелДерева = TryCast(узел.Tag, УзелДерева)
            Dim конечный As Boolean = (ун IsNot Nothing AndAlso ун.Имя.StartsWith("?", StringComparison.Ordinal))
            Dim вводСуммы As Boolean = (ун IsNot Nothing AndAlso ун.ВводСуммы)
            ОтметитьОтклонениеПути(узел)
            If конечный OrElse вводСуммы OrElse узел.Nodes.Count = 0 Then
                ЗапуститьМастер(НайтиЛист(узел))
            Else
                If Not узел.IsExpanded Then узел.Expand()
                Dim следующий As TreeNode = СледующаяВетвьПоСтаромуПути(узел)
                ДеревоTreeView.SelectedNode = If(следующий, узел.Nodes(0))
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>Выбор узла двойным кликом: конечный вид операции запускает мастер ввода,
    ''' группа только подсказывает выбрать вид внутри неё.</summary>
    Private Sub ПоказатьПуть(конечныйУзел As TreeNode)
        ' A group that has children only clears the chosen leaf and prompts for a kind inside it.
        ' Any other node, including questions, amount nodes and childless groups, starts the
        ' wizard on its first leaf.
        If конечныйУзел Is Nothing Then Return
        Dim ун As УзелДерева = TryCast(конечныйУзел.Tag, УзелДерева)
        Dim конечный As Boolean = (ун IsNot Nothing AndAlso ун.Имя.StartsWith("?", StringComparison.Ordinal))
        Dim вводСуммы As Boolean = (ун IsNot Nothing AndAlso ун.ВводСуммы)
        If ун IsNot Nothing AndAlso ун.Группа AndAlso Not вводСуммы AndAlso Not конечный AndAlso конечныйУзел.Nodes.Count > 0 Then
            _выбранныйЛист = Nothing
            ОбновитьЛенту()
            ToolStripStatusLabel1.Text = "Это группа — выберите внутри неё конечный вид операции"
            Exit Sub
        End If
        ЗапуститьМастер(НайтиЛист(конечныйУзел))
    End Sub

#Region "Директивы O и D"

    ''' <summary>
    ''' Собирает директиву записи операции; ошибки значений и число незаполненных полей возвращаются через параметры.
    ''' </summary>
    Private Function СобратьДирективуO(ByRef ошибки As List(Of String), ByRef незаполнено As Integer, Optional дляПоказа As Boolean = False) As String
        ошибки = New List(Of String)()
        незаполнено = 0
        ' Without a chosen leaf the result is "", which ЗаписатьОперацию treats as a failure to
        ' build the operation.
        If _выбранныйЛист Is Nothing Then Return ""
        Return ЗаголовокO() & ТелоO(ошибки, незаполнено, дляПоказа)
    End Function

    ''' <summary>Заголовок директивы. Перезапись передаёт код операции как ключ.</summary>
    Private Function ЗаголовокO() As String
        ' A rewrite sends only the operation's key, so date and position are not sent. A new
        ' operation sends the position and the day and month without leading zeros: position -1 on
        ' the fifth of March gives "O PD=-1 DC=5 MC=3 ".
        If КодПеребивки <> "" Then
            Return "O KEY=" & КодПеребивки & " "
        End If
        Dim поз As String = _позицияВДне
        Dim день As String = ПолеДата.Value.Day.ToString()
        Dim месяц As String = ПолеДата.Value.Month.ToString()
        Return "O PD=" & поз & " DC=" & день & " MC=" & месяц & " "
    End Function

    ''' <summary>Тело директивы: сумма, виды, значения вопросов, субсчета и комментарий.</summary>
    Private Function ТелоO(ByRef ошибки As List(Of String), ByRef незаполнено As Integer, дляПоказа As Boolean) As String
        ' Body order: the amount, the kind names, each question as "·label·value·", each account
        ' as "■account·", and the comment after two extra separators. Amount 150.00 with path
        ' Расход, Еда, question Кол: = 3, account 60 and comment "обед" gives "150.00
        ' ·Расход·Еда··Кол:·3·■60···обед·".
        Dim сумма As String = ЧистоеЗначение(_сумма)
        Dim коммент As String = ЧистоеЗначение(_коммент)
        Dim тело As String = сумма & " " & Раздел
        For Each у As УзелДерева In ЗвеньяУзлов(_выбранныйЛист)
            If у.ВводСуммы OrElse ЭтоТерминатор(у) Then Continue For
            If у.Имя.StartsWith("?", StringComparison.Ordinal) Then
                Dim метка As String = МеткаПоля(у.Имя)
                Dim тип As Char = ТипCT(у.Контекст)
                Dim значение As String = ""
                _значенияУзлов.TryGetValue(у, значение)
                значение = ЧистоеЗначение(значение)
                If тип = "C"c AndAlso значение <> "" Then значение = ПервоеСлово(значение)
                ' Empty questions and accounts are counted in незаполнено. With дляПоказа set,
                ' placeholders are written in their place so the preview still shows the field
                ' positions.
                If значение = "" Then
                    незаполнено += 1
                    If дляПоказа Then значение = "‹значение›"
                Else
                    If тип = "N"c Then
                        Dim ошибка As String = ПроверитьЧисло(значение, у.Контекст, метка)
                        If ошибка <> "" Then ошибки.Add(ошибка)
                    End If
                    ' X answers are recorded in the history when the directive is built, as well
                    ' as when they are first entered.
                    If тип = "X"c Then ДобавитьВИсторию(метка, значение)
                End If
                тело &= Раздел & метка & Раздел & значение & Раздел
            ElseIf у.ВыборСчета Then
                Dim счёт As String = ""
                _значенияУзлов.TryGetValue(у, счёт)
                счёт = ПервоеСлово(ЧистоеЗначение(счёт))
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
        If коммент <> "" Then
            тело &= Раздел & Раздел & коммент & Раздел
        End If
        Return тело
    End Function

    ''' <summary>Убирает из значения разделители полей, переводы строк и управляющие символы.</summary>
    Friend Shared Function ЧистоеЗначение(значение As String) As String
        ' Field separators, CR, LF and tab become spaces so a value cannot split a directive field
        ' or line; other control characters are dropped, and the result is trimmed, so "a·b" plus
        ' a line break gives "a b".
        If String.IsNullOrEmpty(значение) Then Return ""
        Dim sb As New StringBuilder(значение.Length)
        For Each ch As Char In значение
            If ch = Раздел OrElse ch = vbCr OrElse ch = vbLf OrElse ch = vbTab Then
                sb.Append(" "c)
            ElseIf Not Char.IsControl(ch) Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString().Trim()
    End Function


    ''' <summary>
    ''' Многострочная директива: заголовок с числом строк, по телу на каждую строку и замыкающая строка.
    ''' </summary>
    Private Function СобратьГрупповуюДирективу() As String
        ' The output is a header line with the row count and "{", one body line per row, and a
        ' closing "0.00 ·}·" line, all joined by CRLF. Each row's account, column values and
        ' amount are written into the shared fields before ТелоO runs. _сумма is restored
        ' afterwards; node values keep the last row's values.
        Dim заголовок As String = ЗаголовокO()
        Dim строки As New List(Of String)
        строки.Add(заголовок & _мнСтроки.Count.ToString() & " " & Раздел & "{" & Раздел)
        Dim ош As New List(Of String)
        Dim незап As Integer = 0
        Dim суммаСохр As String = _сумма
        For Each строка As МнСтрока In _мнСтроки
            _значенияУзлов(_групповойУзел) = строка.Счёт
            For Each кол As МнКолонка In _мнКолонки
                Dim зн As String = ""
                строка.Значения.TryGetValue(кол, зн)
                If кол.ЭтоСумма Then
                    _сумма = If(зн, "")
                ElseIf кол.Узел IsNot Nothing Then
                    _значенияУзлов(кол.Узел) = If(зн, "")
                End If
            Next
            строки.Add(заголовок & ТелоO(ош, незап, False))
        Next
        _сумма = суммаСохр
        строки.Add(заголовок & "0.00 " & Раздел & "}" & Раздел)
        Return String.Join(vbCrLf, строки)
    End Function

    ''' <summary>
    ''' Two or more rows go out as one multi-line directive; a single row is unpacked into the
    ''' ordinary fields and sent as a normal operation.
    ''' </summary>
    Private Sub ЗаписатьОперацию()
        If _выбранныйЛист Is Nothing Then
            ToolStripStatusLabel1.Text = "Сначала выберите двойным кликом конечный вид операции"
            Exit Sub
        End If

        If _групповойРежим AndAlso _мнСтроки.Count >= 2 Then
            ЗаписатьГрупповуюОперацию()
            Return
        End If

        ' Одна строка многострочного ввода — разворачиваем её в обычную операцию
        If _групповойРежим AndAlso _мнСтроки.Count = 1 AndAlso _групповойУзел IsNot Nothing Then
            Dim строка As МнСтрока = _мнСтроки(0)
            _значенияУзлов(_групповойУзел) = строка.Счёт
            For Each кол As МнКолонка In _мнКолонки
                Dim зн As String = ""
                строка.Значения.TryGetValue(кол, зн)
                If кол.ЭтоСумма Then
                    _сумма = If(зн, "")
                ElseIf кол.Узел IsNot Nothing Then
                    _значенияУзлов(кол.Узел) = If(зн, "")
                End If
            Next
            _групповойРежим = False
        End If

        ' Checks run in order: the directive must build, an amount must exist when the kind uses
        ' one, no field errors, and no empty fields. Only then come the duplicate-send
        ' confirmation and ЖурОпераций.МожноЗаписатьНовую.
        Dim ошибки As List(Of String) = Nothing
        Dim незаполнено As Integer = 0
        Dim директива As String = СобратьДирективуO(ошибки, незаполнено)
        If String.IsNullOrEmpty(директива) Then
            ToolStripStatusLabel1.Text = "Не удалось собрать операцию"
            Exit Sub
        End If
        If _видИспользуетСумму AndAlso _сумма.Trim() = "" Then
            ToolStripStatusLabel1.Text = "Введите сумму операции"
            Exit Sub
        End If
        If ошибки.Count > 0 Then
            ToolStripStatusLabel1.Text = "Проверьте поля: " & String.Join("; ", ошибки)
            MessageBox.Show("Операция не записана — ошибки в полях:" & vbCrLf & vbCrLf & String.Join(vbCrLf, ошибки),
                   "Проверьте поля операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If незаполнено > 0 Then
            ToolStripStatusLabel1.Text = "Заполните все поля операции (не заполнено ?-полей: " & незаполнено & ")"
            Exit Sub
        End If
        Dim видимаяДиректива As String = директива.Replace(Раздел, "·"c)
        ' Операция, ушедшая без ответа, повторяется только после явного подтверждения.
        If Not МожноОтправитьПовторно(директива) Then Exit Sub
        If Not ЖурОпераций.МожноЗаписатьНовую(Me, директива) Then Exit Sub
        ' Reply handling: if the request could not be sent, the input is kept. Fewer than two
        ' lines means the request went out unanswered, so the form waits. A blank second line is
        ' reported as no reply, "E-" as a rejection, more than two lines as a clarification
        ' request, and otherwise the second line is the new operation's code.
        Dim ответ As List(Of String) = МодульФункций.Запрос_Ответ(директива, True, "", "", "", Nothing)
        If МодульФункций.ЗапросНеОтправлен(ответ) Then
            ToolStripStatusLabel1.Text = "Каталог обмена недоступен — операция НЕ записана, набор сохранён"
        ElseIf ответ Is Nothing OrElse ответ.Count < 2 Then
            ' Запрос ушёл, но ответ не получен — ждём результат прерванной записи.
            ЖдатьРезультатаЗаписи(директива, If(ответ IsNot Nothing AndAlso ответ.Count > 0, ответ(0), ""), многострочная:=False)
        Else
            Dim код As String = ""
            If ответ IsNot Nothing AndAlso ответ.Count > 1 Then код = ответ(1).Trim()
            If код = "" Then
                MessageBox.Show("Сервер не ответил на запись операции. Проверьте связь с ФБП:Сервером и повторите.",
                       "Нет ответа сервера", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ToolStripStatusLabel1.Text = "Сервер не ответил — операция не записана"
            ElseIf код.StartsWith("E-", StringComparison.Ordinal) Then
                ' Сервер отклонил операцию: кроме ошибок E-06 предлагается окно исправления
                ' с исходными значениями операции.
                Dim дата As Date = ПолеДата.Value
                Dim перезапись As ОкноПолейОперации = Nothing
                ' E-06 rejections get only a message box; other rejections build a correction
                ' window from the sent directive, shown only if ОкноОтказаСервера.Спросить returns
                ' True and disposed otherwise.
                If Not код.StartsWith("E-06", StringComparison.Ordinal) Then
                    перезапись = ОкноПолейОперации.ИзОтклонённой(директива, код, дата)
                End If
                Dim показатьПеребивку As Boolean = False
                If перезапись IsNot Nothing Then
                    показатьПеребивку = ОкноОтказаСервера.Спросить(Me, МодульФункций.ТекстОшибкиСервера(код))
                Else
                    MessageBox.Show(МодульФункций.ТекстОшибкиСервера(код), "Сервер отклонил операцию",
                           MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                НоваяОперация()
                ToolStripStatusLabel1.Text = код & If(показатьПеребивку,
                    " — исправьте поля в окне «Исправить отклонённую операцию»",
                    " — набор сброшен, начните ввод заново")
                ПутьTextBox.Text = "ОТКЛОНЕНО сервером:" & vbCrLf & видимаяДиректива & vbCrLf & "Ответ: " & код
                ПолеДата.Value = дата
                If показатьПеребивку Then
                    перезапись.MdiParent = Main
                    перезапись.Show()
                ElseIf перезапись IsNot Nothing Then
                    перезапись.Dispose()
                End If
            ElseIf ответ IsNot Nothing AndAlso ответ.Count > 2 Then
                ' Сервер просит уточнение — показываем текст ответа
                Dim строкаЗапроса As New StringBuilder()
                For i As Integer = 1 To ответ.Count - 1
                    строкаЗапроса.AppendLine(ответ(i))
                Next
                MessageBox.Show(строкаЗапроса.ToString(), "Серверу требуется уточнение (доп. форма)",
                       MessageBoxButtons.OK, MessageBoxIcon.Information)
                ToolStripStatusLabel1.Text = "Серверу требуется уточнение — операция не завершена"
            Else
                ' Операция записана.
                ToolStripStatusLabel1.Text = "Операция записана. Код: " & код
                Уведомления.Показать("Код: " & код, "Операция записана", Уведомления.ВидУведомления.Успех, 4000)
                АктивироватьЖурналИЗакрытьДерево(код)
            End If
        End If
    End Sub

    ''' <summary>Многострочная запись операции: проверяет первую строку, собирает директиву по всем строкам и отправляет её.</summary>
    Private Sub ЗаписатьГрупповуюОперацию()
        ' Validation loads only the first row into the fields and builds an ordinary directive
        ' from it to collect errors and empty fields; _сумма is restored afterwards, and
        ' СобратьГрупповуюДирективу then overwrites the node values row by row.
        If _мнСтроки.Count = 0 Then
            ToolStripStatusLabel1.Text = "Не введено ни одной строки операции"
            Exit Sub
        End If
        Dim строка0 As МнСтрока = _мнСтроки(0)
        _значенияУзлов(_групповойУзел) = строка0.Счёт
        Dim сумма0 As String = _сумма
        For Each кол As МнКолонка In _мнКолонки
            Dim зн As String = ""
            строка0.Значения.TryGetValue(кол, зн)
            If кол.ЭтоСумма Then
                _сумма = If(зн, "")
            ElseIf кол.Узел IsNot Nothing Then
                _значенияУзлов(кол.Узел) = If(зн, "")
            End If
        Next
        Dim ошибки As List(Of String) = Nothing
        Dim незаполнено As Integer = 0
        СобратьДирективуO(ошибки, незаполнено)
        _сумма = сумма0
        If ошибки.Count > 0 Then
            ToolStripStatusLabel1.Text = "Проверьте поля: " & String.Join("; ", ошибки)
            MessageBox.Show("Операция не записана — ошибки в полях:" & vbCrLf & vbCrLf & String.Join(vbCrLf, ошибки),
                   "Проверьте поля операции", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If незаполнено > 0 Then
            ToolStripStatusLabel1.Text = "Заполните все поля операции (не заполнено: " & незаполнено & ")"
            Exit Sub
        End If
        Dim тело As String = СобратьГрупповуюДирективу()
        Dim видимаяДиректива As String = тело.Replace(Раздел, "·"c)
        ПутьTextBox.Text = "МНОГОСТРОЧНАЯ операция (" & _мнСтроки.Count & " строк):" & vbCrLf & видимаяДиректива
        If Not МожноОтправитьПовторно(тело) Then Exit Sub
        Dim ответ As List(Of String) = МодульФункций.Запрос_Ответ(тело, True, "", "", "", Nothing)
        If МодульФункций.ЗапросНеОтправлен(ответ) Then
            ToolStripStatusLabel1.Text = "Каталог обмена недоступен — операция НЕ записана, набор сохранён"
        ElseIf ответ Is Nothing OrElse ответ.Count < 2 Then
            ' Запрос ушёл, но ответ не получен — ждём результат прерванной записи.
            ЖдатьРезультатаЗаписи(тело, If(ответ IsNot Nothing AndAlso ответ.Count > 0, ответ(0), ""), многострочная:=True)
        Else
            Dim код As String = ""
            If ответ IsNot Nothing AndAlso ответ.Count > 1 Then код = ответ(1).Trim()
            ' Any non-blank reply line after the first counts as an answer. The codes from all
            ' such lines are shown, and the first one is passed to the journal refresh.
            Dim естьОтвет As Boolean = False
            If ответ IsNot Nothing Then
                For t As Integer = 1 To ответ.Count - 1
                    If ответ(t).Trim() <> "" Then
                        естьОтвет = True
                        Exit For
                    End If
                Next
            End If
            If Not естьОтвет Then
                MessageBox.Show("Сервер не ответил на запись операции. Проверьте связь с ФБП:Сервером и повторите.",
                                "Нет ответа сервера", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ToolStripStatusLabel1.Text = "Сервер не ответил — операция не записана"
            ElseIf код.StartsWith("E-", StringComparison.Ordinal) Then
                MessageBox.Show(МодульФункций.ТекстОшибкиСервера(код), "Сервер отклонил многострочную операцию",
                       MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ToolStripStatusLabel1.Text = код & " — набор сброшен, начните ввод заново"
                ПутьTextBox.Text = "ОТКЛОНЕНО сервером:" & vbCrLf & видимаяДиректива & vbCrLf & "Ответ: " & код
                Dim дата As Date = ПолеДата.Value
                НоваяОперация()
                ПолеДата.Value = дата
            Else
                ' Операция записана: собираем коды всех строк ответа.
                Dim коды As New List(Of String)
                If ответ IsNot Nothing Then
                    For t As Integer = 1 To ответ.Count - 1
                        Dim к As String = ответ(t).Trim()
                        If к <> "" Then коды.Add(к)
                    Next
                End If
                ToolStripStatusLabel1.Text = "Многострочная операция записана (" & _мнСтроки.Count & " строк). Коды: " & String.Join(", ", коды)
                Уведомления.Показать("Строк: " & _мнСтроки.Count.ToString() & ". Коды: " & String.Join(", ", коды),
                         "Операция записана", Уведомления.ВидУведомления.Успех, 4000)
                АктивироватьЖурналИЗакрытьДерево(If(коды.Count > 0, коды(0), ""))
            End If
        End If
    End Sub

#Region "Защита от двойной записи при прерывании"

    ''' <summary>Можно ли отправить директиву: повтор записи без ответа — только после явного подтверждения.</summary>
    Private Function МожноОтправитьПовторно(директива As String) As Boolean
        ' Confirmation is needed only when exactly the same directive text as the unanswered write
        ' is sent again. No is the default button. Confirming clears both the pending directive
        ' and any late code.
        If _директиваБезОтвета Is Nothing OrElse _директиваБезОтвета <> директива Then Return True
        Dim текст As String
        If _кодПослеПрерывания IsNot Nothing Then
            текст = "Эта операция уже записана Сервером: ответ пришёл после прерывания, код " & _кодПослеПрерывания & "." & vbCrLf & vbCrLf &
                    "Записать её ещё раз?"
        Else
            текст = "Ответ Сервера на прошлую запись этой операции не получен — она могла быть записана." & vbCrLf & vbCrLf &
                    "Проверьте журнал операций. Записать её ещё раз?"
        End If
        If MessageBox.Show(текст, "Возможна двойная запись", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            ToolStripStatusLabel1.Text = "Повторная запись отменена"
            Return False
        End If
        _директиваБезОтвета = Nothing
        _кодПослеПрерывания = Nothing
        Return True
    End Function

    ''' <summary>Ответ на запись не пришёл. Предупреждает, что результат неизвестен и повтор грозит
    ''' двойной проводкой, и ставит ожидание результата прерванной записи.</summary>
    Private Sub ЖдатьРезультатаЗаписи(директива As String, заголовок As String, многострочная As Boolean)
        ' The unanswered directive is remembered so an identical resend asks first. The first
        ' reply line, if any, is handed to ОжиданиеОбмена, whose callback reports the outcome
        ' through ПришёлРезультатЗаписи.
        _директиваБезОтвета = директива
        _кодПослеПрерывания = Nothing
        ToolStripStatusLabel1.Text = "Ответа Сервера нет — неизвестно, записана ли операция. Ждём результат…"
        MessageBox.Show("Ответ Сервера на запись операции не получен — неизвестно, записана ли она." & vbCrLf & vbCrLf &
                        "Клиент дождётся ответа сам и сообщит результат. До этого не повторяйте запись: " &
                        "если операция всё-таки записана, повтор даст двойную проводку.",
                        "Результат записи неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ОжиданиеОбмена.ЖдатьРезультатПрерванного(заголовок, Sub(строки) ПришёлРезультатЗаписи(директива, строки, многострочная))
    End Sub

    ''' <summary>Пришёл результат прерванной записи: сообщает, записана ли операция.</summary>
    Private Sub ПришёлРезультатЗаписи(директива As String, строки As List(Of String), многострочная As Boolean)
        ' с_ошибкой is True only while this form is still open and still waiting on this same
        ' directive. Messages are shown either way, but form state and the status line change only
        ' when it is True.
        Dim с_ошибкой As Boolean = Not Me.IsDisposed AndAlso директива = _директиваБезОтвета
        Dim коды As New List(Of String)
        If строки IsNot Nothing Then
            For Each зн As String In строки
                If зн.Trim() <> "" Then коды.Add(зн.Trim())
            Next
        End If
        ' With no non-blank reply lines the outcome stays unknown and the pending directive is
        ' kept, so a resend still asks for confirmation.
        If коды.Count = 0 Then
            ' Ответ так и не пришёл — пользователь проверит журнал сам.
            If с_ошибкой Then ToolStripStatusLabel1.Text = "Результат прерванной записи неизвестен — проверьте журнал"
            MessageBox.Show("Ответ Сервера на прерванную запись операции так и не пришёл." & vbCrLf & vbCrLf &
                            "Записана ли она — посмотрите в журнале операций.",
                            "Результат записи неизвестен", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim первый As String = If(строки(0), "").Trim()
        ' A rejection means nothing was written, so the pending directive is cleared and the
        ' operation can be sent again without confirmation.
        If первый.StartsWith("E-", StringComparison.Ordinal) Then
            ' Сервер отклонил прерванную запись — её можно повторять без подтверждения.
            If с_ошибкой Then
                _директиваБезОтвета = Nothing
                ToolStripStatusLabel1.Text = первый & " — прерванная операция НЕ записана"
            End If
            MessageBox.Show("Сервер отклонил прерванную операцию — она НЕ записана:" & vbCrLf & vbCrLf &
                            МодульФункций.ТекстОшибкиСервера(первый), "Операция не записана", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' For a single-line operation, more than one reply line is a clarification request, and
        ' the pending directive is cleared as well.
        If Not многострочная AndAlso строки.Count > 1 Then
            If с_ошибкой Then
                _директиваБезОтвета = Nothing
                ToolStripStatusLabel1.Text = "Серверу требуется уточнение — прерванная операция не завершена"
            End If
            MessageBox.Show(String.Join(vbCrLf, строки), "Прерванная операция: Серверу требуется уточнение",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Otherwise the write succeeded. The codes are kept in _кодПослеПрерывания, so an
        ' identical resend warns that the operation is already written and quotes them.
        Dim всеКоды As String = String.Join(", ", коды)
        If с_ошибкой Then
            _кодПослеПрерывания = всеКоды
            ToolStripStatusLabel1.Text = "Прерванная операция всё-таки записана. Код: " & всеКоды & " — повторять не нужно"
        End If
        Уведомления.Показать("Код: " & всеКоды & ". Повторять запись не нужно.",
                             "Прерванная операция записана", Уведомления.ВидУведомления.Успех, 10000)
    End Sub

#End Region

    ''' <summary>После записи обновляет журнал операций, закрывает дерево и выводит журнал вперёд.</summary>
    Private Sub АктивироватьЖурналИЗакрытьДерево(Optional кодОперации As String = "")
        ' The successful path is stored in the shared field so the next form opens on the same
        ' branches. The first ЖурОпераций among the MDI children is refreshed for the returned
        ' code, and then this form closes.
        If _выбранныйЛист IsNot Nothing Then
            Dim путьОперации As List(Of String) = ПутьВидовУзла(_выбранныйЛист)
            If путьОперации IsNot Nothing AndAlso путьОперации.Count > 0 Then _путьПрошлойОперации = путьОперации
        End If
        Dim журнал As ЖурОпераций = Nothing
        If My.Forms.m_Main IsNot Nothing Then
            For Each ф As Form In Main.MdiChildren
                Dim ж = TryCast(ф, ЖурОпераций)
                If ж IsNot Nothing Then журнал = ж : Exit For
            Next
        End If
        ' Журнал обновляет только записанную строку по коду.
        If журнал IsNot Nothing Then
            Try
                журнал.ОбновитьПослеСвоегоИзменения(кодОперации, -1)
            Catch
            End Try
        End If
        ' Развёрнутое дерево — журнал тоже разворачивается.
        Dim развернуть As Boolean = _деревоРазвернуть OrElse WindowState = FormWindowState.Maximized
        ' The flag is cleared before Close, and the state is captured first so the journal can be
        ' maximized if the tree was.
        _деревоРазвернуть = False
        Me.Close()
        If журнал IsNot Nothing AndAlso Not журнал.IsDisposed Then
            Try
                If развернуть AndAlso журнал.WindowState <> FormWindowState.Maximized Then журнал.WindowState = FormWindowState.Maximized
                журнал.Activate()
                журнал.BringToFront()
            Catch
            End Try
        End If
    End Sub

#End Region

#Region "Вспомогательные"

    ''' <summary>Сбрасывает набор операции и начинает ввод заново.</summary>
    Private Sub НоваяОперация()
        ' Resets answers, history, multi-line state, amount, comment and the place in the day. The
        ' date is kept, and focus returns to the date field to start again.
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

    ''' <summary>Узлы пути от корня до листа; для листа суммы или терминатора добавляются соседние узлы выбора счёта.</summary>
    Private Function ЗвеньяУзлов(конечныйУзел As TreeNode) As List(Of УзелДерева)
        ' Walks from the leaf up to the root and reverses the result. For an amount or terminator
        ' leaf, the parent's account-choice children are appended after it: with Еда holding [$,
        ' Склад, Касса], leaf $ gives [Расход, Еда, $, Склад, Касса], so ПодготовитьВопросы places
        ' Склад and Касса after the amount.
        Dim звенья As New List(Of УзелДерева)
        Dim tn As TreeNode = конечныйУзел
        While tn IsNot Nothing
            Dim ун As УзелДерева = TryCast(tn.Tag, УзелДерева)
            If ун IsNot Nothing Then звенья.Add(ун)
            tn = tn.Parent
        End While
        звенья.Reverse()
        Dim лист As УзелДерева = TryCast(конечныйУзел.Tag, УзелДерева)
        If лист IsNot Nothing AndAlso (лист.ВводСуммы OrElse ЭтоТерминатор(лист)) Then
            Dim р = конечныйУзел.Parent
            If р IsNot Nothing Then
                For Each ch As TreeNode In р.Nodes
                    If ch Is конечныйУзел Then Continue For
                    Dim уч As УзелДерева = TryCast(ch.Tag, УзелДерева)
                    If уч IsNot Nothing AndAlso уч.ВыборСчета Then звенья.Add(уч)
                Next
            End If
        End If
        Return звенья
    End Function

    ''' <summary>
    ''' Moves the value to the front, removing an earlier copy so it is not duplicated, and keeps at
    ''' most the 20 most recent values per label.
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
    ''' Returns the text before the first space after trimming, so "60 Касса" gives "60"; text
    ''' without a space is returned whole.
    ''' </summary>
    Friend Shared Function ПервоеСлово(s As String) As String
        Dim t As String = s.Trim()
        Dim i As Integer = t.IndexOf(" "c)
        Return If(i >= 0, t.Substring(0, i), t)
    End Function

    Private Shared Function Пусто(значение As String, поУмолчанию As String) As String
        Dim t As String = значение.Trim()
        Return If(t = "", поУмолчанию, t)
    End Function

    ''' <summary>
    ''' Skips the spaces after "?", then the type word, then one separator: "?N  Кол-во:" gives
    ''' "Кол-во:", while "?N" alone leaves nothing after the type and gives "".
    ''' </summary>
    Friend Shared Function МеткаПоля(имя As String) As String
        ' У вопроса «?тип подпись» после «?» идёт слово типа, за ним — подпись поля.
        If Not имя.StartsWith("?", StringComparison.Ordinal) Then Return имя
        Dim п As Integer = 1
        While п < имя.Length AndAlso имя(п) = " "c
            п += 1
        End While
        While п < имя.Length AndAlso имя(п) <> " "c
            п += 1
        End While
        п += 1
        Return If(п <= имя.Length, имя.Substring(Math.Min(п, имя.Length)), "")
    End Function

    ''' <summary>
    ''' The first non-space character, upper-cased, selects the type; an empty context or any letter
    ''' outside C, N, R, S, X, Z counts as S.
    ''' </summary>
    Friend Shared Function ТипCT(ct As String) As Char
        If String.IsNullOrEmpty(ct) Then Return "S"c
        Dim первый As Char = Char.ToUpperInvariant(ct.TrimStart()(0))
        Select Case первый
            Case "C"c, "N"c, "R"c, "S"c, "X"c, "Z"c : Return первый
            Case Else : Return "S"c
        End Select
    End Function

    ''' <summary>
    ''' Words are 1-based, and empty fields are removed before counting: in "N··5·0·100" word 2 is
    ''' "5", word 3 is "0" and word 4 is "100".
    ''' </summary>
    Friend Shared Function СловоCT(ct As String, n As Integer) As String
        If String.IsNullOrEmpty(ct) Then Return ""
        Dim части = ct.Split(New Char() {Раздел}, StringSplitOptions.RemoveEmptyEntries)
        Return If(n >= 1 AndAlso n <= части.Length, части(n - 1), "")
    End Function

    ''' <summary>Варианты C-вопроса — части контекста начиная с третьей.</summary>
    Friend Shared Function ВариантыC(ct As String) As List(Of String)
        ' Unlike СловоCT, empty fields still count toward the position here; only the non-empty
        ' fields from index 2 onward are returned, so "C·x·Наличные··Карта" gives ["Наличные",
        ' "Карта"].
        Dim результат As New List(Of String)
        If String.IsNullOrEmpty(ct) Then Return результат
        Dim части As String() = ct.Split(Раздел)
        For i As Integer = 2 To части.Length - 1
            If части(i) <> "" Then результат.Add(части(i))
        Next
        Return результат
    End Function

    ''' <summary>
    ''' Returns "" when the value is acceptable, otherwise a message naming the label. The value and
    ''' the bounds (context words 3 and 4) are parsed with the invariant culture after commas become
    ''' dots. With context "N·0·1·10" and value "12" the result is the label followed by " &gt; 10".
    ''' </summary>
    Friend Shared Function ПроверитьЧисло(значение As String, ct As String, метка As String) As String
        Dim число As Double
        If Not Double.TryParse(значение.Replace(","c, "."c), Globalization.NumberStyles.Any,
                               Globalization.CultureInfo.InvariantCulture, число) Then
            Return метка & " — не число"
        End If
        Dim мин As String = СловоCT(ct, 3)
        Dim макс As String = СловоCT(ct, 4)
        Dim граница As Double
        If мин <> "" AndAlso Double.TryParse(мин.Replace(","c, "."c), Globalization.NumberStyles.Any,
                                             Globalization.CultureInfo.InvariantCulture, граница) AndAlso число < граница Then
            Return метка & " < " & мин
        End If
        If макс <> "" AndAlso Double.TryParse(макс.Replace(","c, "."c), Globalization.NumberStyles.Any,
                                              Globalization.CultureInfo.InvariantCulture, граница) AndAlso число > граница Then
            Return метка & " > " & макс
        End If
        Return ""
    End Function

#End Region

End Class
