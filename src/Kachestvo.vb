''' <summary>
''' Поле счётной операции: вид (категория, поле с меткой, субсчёт) и значение.
''' Разбор и сборка тела документа и поиск правила в дереве видов операций.
''' </summary>
Public Class ПолеОперации

    Public Enum Виды As Integer
        ''' <summary>Категория.</summary>
        Категория
        ''' <summary>Поле с меткой.</summary>
        Поле
        ''' <summary>Субсчёт.</summary>
        Субсчёт
    End Enum

    ''' <summary>
    ''' Вид picks the text form that РазобратьТело reads and СобратьТело writes back: a bare
    ''' element, an empty element followed by label and value, or an element starting with the
    ''' subaccount marker.
    ''' </summary>
    Public Вид As Виды
    Public Метка As String = ""
    Public Значение As String = ""
    ''' <summary>
    ''' Исходное keeps the value as parsed. Изменено compares it with Значение.
    ''' </summary>
    Public Исходное As String = ""

    ''' <summary>Контекст поля, назначен разбором тела операции.</summary>
    Public Контекст As String

    ''' <summary>Запрос выбора по справочнику, назначен разбором тела операции.</summary>
    Public ЗапросВыбора As String

    ''' <summary>Разделитель элементов тела: "·метка·значение·".</summary>
    Private Const Раздел As Char = "·"c
    Private Const МаркерСубсчёта As Char = "■"c
    Private Const ГрупповойМаркер As Char = "►"c
    Private Const МаркерОтступа As Char = "◄"c
    Private Shared _дерево As ДеревоВидов.УзелДерева
    Private Shared _изОтвета As List(Of String)

    ''' <summary>Тип поля по его контексту.</summary>
    Public ReadOnly Property Тип As Char
        Get
            Return ДеревоВидов.ТипCT(Контекст)
        End Get
    End Property

    ''' <summary>Меняли ли значение поля от прочитанного.</summary>
    Public ReadOnly Property Изменено As Boolean
        Get
            ' The comparison is ordinal, so a change only in letter case also counts as a change.
            Return Not String.Equals(Значение, Исходное,
                StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>Разбирает тело документа в поля и находит правило.
    ''' Второй параметр, при возврате, — вводится ли сумма (Nothing, когда
    ''' правило не найдено).</summary>
    Public Shared Function РазобратьТело(тело As String,
        ByRef используетСумму As Boolean?) As List(Of ПолеОперации)

        Dim поля As New List(Of ПолеОперации)
        используетСумму = Nothing
        ' A null or empty body gives an empty list, and используетСумму stays Nothing.
        If String.IsNullOrEmpty(тело) Then Return поля
        ' Trailing separators are trimmed before splitting, so the final "·" yields no empty
        ' element. For example, "Приход·Склад·5·■41 x·" splits into "Приход", "", "Склад", "5" and
        ' "■41 x": a category, a field and a subaccount.
        Dim f() As String = тело.TrimEnd(Раздел).Split(Раздел)
        Dim i As Integer = 0
        Do Until i >= f.Length
            ' An empty element with something after it starts a label/value triple. For example,
            ' "·Метка·" trims to "·Метка", giving "" and "Метка", so the value falls back to "".
            If f(i) = "" AndAlso i + 1 < f.Length Then
                Dim v As String = If(i + 2 < f.Length, f(i + 2), "")
                поля.Add(New ПолеОперации With {.Вид = Виды.Поле, .Метка = f(i + 1),
                 .Значение = v, .Исходное = v})
                i += 3
            ElseIf f(i).Length > 0 AndAlso f(i)(0) = МаркерСубсчёта Then
                ' A subaccount keeps only what ДеревоВидов.ПервоеСлово returns from the text after
                ' the marker. Only that is written back by СобратьТело.
                Dim v As String = ДеревоВидов.ПервоеСлово(f(i).Substring(1).Trim)
                поля.Add(New ПолеОперации With {.Вид = Виды.Субсчёт,
                 .Значение = v, .Исходное = v})
                i += 1
            Else
                ' An empty element with nothing after it is skipped.
                If f(i) <> "" Then
                    поля.Add(New ПолеОперации With {.Вид = Виды.Категория, .Метка = f(i),
                     .Значение = f(i), .Исходное = f(i)})
                End If
                i += 1
            End If
        Loop
        используетСумму = НайтиПравила(поля)
        Return поля
    End Function

    ''' <summary>Сводит поля в тело документа.</summary>
    Public Shared Function СобратьТело(поля As IEnumerable(Of ПолеОперации)) As String
        ' Each kind is written in the form РазобратьТело reads back. A field writes a leading
        ' separator that becomes the empty element. For example, category "Приход" then field
        ' "Склад"/"5" gives "Приход··Склад·5·".
        Dim т As New Text.StringBuilder
        For Each п As ПолеОперации In поля
            Select Case п.Вид
                Case Виды.Категория
                    т.Append(п.Значение).Append(Раздел)
                Case Виды.Поле
                    т.Append(Раздел).Append(п.Метка).Append(Раздел).Append(п.Значение).Append(Раздел)
                Case Виды.Субсчёт
                    т.Append(МаркерСубсчёта).Append(п.Значение).Append(Раздел)
            End Select
        Next
        Return т.ToString
    End Function

    ''' <summary>Находит в дереве видов операций путь по полям, назначая полям контекст
    ''' и запрос выбора. Возвращает, вводится ли по найденному правилу сумма;
    ''' отсутствие дерева или пути означает Nothing.</summary>
    Private Shared Function НайтиПравила(поля As List(Of ПолеОперации)) As Boolean?
        Dim корень As ДеревоВидов.УзелДерева = Дерево()
        ' No loaded tree means no rule, so the caller gets Nothing.
        If корень Is Nothing Then Return Nothing
        Dim узел As ДеревоВидов.УзелДерева = корень
        ' The loop does not stop at a field that finds no match. Later fields keep matching from
        ' the last matched node, but the result is Nothing.
        Dim найдено As Boolean = True
        For Each п As ПолеОперации In поля
            Dim ш As ДеревоВидов.УзелДерева = Nothing
            Select Case п.Вид
                Case Виды.Категория
                    ' Categories match nodes whose name doesn't start with "?" by trimmed name.
                    ' Fields match "?" nodes by the label from ДеревоВидов.МеткаПоля. Найти
                    ' searches all descendants breadth-first, so the shallowest match wins.
                    Dim категория As String = п.Метка.Trim
                    ш = Найти(узел, Function(у) Not у.Имя.StartsWith("?") AndAlso у.Имя.Trim = категория)
                Case Виды.Поле
                    Dim метка As String = п.Метка
                    ш = Найти(узел, Function(у) у.Имя.StartsWith("?") AndAlso ДеревоВидов.МеткаПоля(у.Имя) = метка)
                    If ш IsNot Nothing Then п.Контекст = If(ш.Контекст, "")
                    ' A selection query is set only for types R or X with a context longer than
                    ' one character. The first character of the context is replaced with "R", so
                    ' "Qabc" becomes "Rabc".
                    If ш IsNot Nothing AndAlso п.Контекст.Length > 1 Then
                        If п.Тип = "R"c OrElse п.Тип = "X"c Then
                            п.ЗапросВыбора = "R" & п.Контекст.Substring(1)
                        End If
                    End If
                Case Виды.Субсчёт
                    ш = Найти(узел, Function(у) у.ВыборСчета)
                    ' Соседние выборы счёта (соседи ввода суммы) идут друг за другом, а не вглубь.
                    If ш Is Nothing AndAlso узел.ВыборСчета AndAlso узел.Родитель IsNot Nothing Then ш = узел.Родитель.Дети.SkipWhile(Function(у) у IsNot узел).Skip(1).FirstOrDefault(Function(у) у.ВыборСчета)
                    ' The query is "R " plus the trimmed node name, including any leading "@".
                    If ш IsNot Nothing Then п.ЗапросВыбора = "R " & ш.Имя.Trim
            End Select
            If ш Is Nothing Then
                найдено = False
            Else
                узел = ш
            End If
        Next
        ' Starting at the last matched node and walking up to the root, the result is True if a
        ' node on that path, or its first child, is a sum entry. Otherwise any sum-entry
        ' descendant decides. False means none was found.
        If найдено Then
            Dim т As ДеревоВидов.УзелДерева = узел
            Do While т IsNot Nothing
                If т.ВводСуммы Then Return True
                If т.Дети.Count > 0 AndAlso т.Дети(0).ВводСуммы Then Return True
                т = т.Родитель
            Loop
            Return Найти(узел, Function(у) у.ВводСуммы) IsNot Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>Дерево видов операций, разобранное в узлы; собирается заново при получении
    ''' другого дерева.</summary>
    Private Shared Function Дерево() As ДеревоВидов.УзелДерева
        ' Element 0 of the list is never read, because parsing starts at index 1.
        Dim от As List(Of String) = ГлобДанные.Дерево
        If от Is Nothing OrElse от.Count = 0 Then Return Nothing
        If от Is _изОтвета AndAlso _дерево IsNot Nothing Then Return _дерево
        Dim корень As New ДеревоВидов.УзелДерева With {.Имя = "", .Группа = True}
        ' отступы maps each level to the node last placed there, with the root at level 1. A line
        ' with n "◄" markers sits at level n+1 and attaches to the latest node at level n. With no
        ' node at level n it is dropped.
        Dim отступы As New Dictionary(Of Integer, ДеревоВидов.УзелДерева) From {{1, корень}}
        ' After a "{", "}" or "null" line, every deeper line is skipped until a line at the same
        ' or a shallower level appears.
        Dim пропуск As Integer = -1 'отступ не принимаемого поддерева
        For i As Integer = 1 To от.Count - 1
            Dim с As String = от(i)
            Dim отступы0 As Integer = 0
            Do Until с.Length = 0 OrElse с(0) <> МаркерОтступа
                с = с.Substring(1) : отступы0 += 1
            Loop
            Dim отступ As Integer = отступы0 + 1 'корень на отступе 1
            If пропуск >= 0 Then
                If отступ > пропуск Then Continue For
                пропуск = -1
            End If
            Dim узел As New ДеревоВидов.УзелДерева
            If с.Length = 0 OrElse с(0) <> ГрупповойМаркер Then
                ' For a "?" line, the text after the first separator becomes Контекст, but only
                ' when that separator is neither the first nor the last character.
                If с.Length > 0 AndAlso с(0) = "?"c Then
                    Dim з As Integer = с.IndexOf(Раздел)
                    If з > 0 AndAlso з < с.Length - 1 Then
                        узел.Контекст = с.Substring(з + 1)
                        с = с.Substring(0, з).Trim
                    End If
                End If
                узел.Имя = с.Replace("\", "")
            Else
                с = с.Substring(1)
                узел.Имя = с : узел.Группа = True
                узел.ВводСуммы = (с.Trim = "$")
                ' A line starting with two group markers is dropped without being recorded in
                ' отступы. Its deeper lines attach to whatever node was last recorded at its
                ' level.
                If с <> "" AndAlso Not узел.ВводСуммы AndAlso с(0) = ГрупповойМаркер Then Continue For
            End If
            узел.ВыборСчета = Not узел.ВводСуммы AndAlso узел.Имя.TrimStart.StartsWith("@")
            Dim имя As String = узел.Имя.Trim
            If имя = "{" OrElse имя = "}" OrElse String.Equals(имя, "null", StringComparison.OrdinalIgnoreCase) Then
                пропуск = отступ
            ElseIf отступы.ContainsKey(отступ - 1) Then
                узел.Родитель = отступы(отступ - 1)
                узел.Родитель.Дети.Add(узел)
                отступы(отступ) = узел
            End If
        Next
        ПометитьВыборСчёта(корень)
        ' The cache is filled only after marking, so later calls return a finished tree.
        _дерево = корень
        _изОтвета = от
        Return корень
    End Function

    ''' <summary>Если первая ветвь узла — ввод суммы или группа без имени, остальные ветви
    ''' (кроме ввода суммы) помечаются как выбор счёта.</summary>
    Private Shared Sub ПометитьВыборСчёта(узел As ДеревоВидов.УзелДерева)
        If узел.Дети.Count > 0 Then
            Dim первый As ДеревоВидов.УзелДерева = узел.Дети(0)
            ' For example, with children "$", "A", "$", only "A" is marked, because the first
            ' child is a sum entry. Recursion covers every node depth-first.
            If первый.ВводСуммы OrElse первый.Группа AndAlso If(первый.Имя, "").Trim = "" Then
                For i As Integer = 1 To узел.Дети.Count - 1
                    If Not узел.Дети(i).ВводСуммы Then узел.Дети(i).ВыборСчета = True
                Next
            End If
        End If
        For Each Д As ДеревоВидов.УзелДерева In узел.Дети
            ПометитьВыборСчёта(Д)
        Next
    End Sub

    ''' <summary>Обходит дерево в ширину в поисках подходящего поддерева.</summary>
    Private Shared Function Найти(от As ДеревоВидов.УзелДерева,
        подходит As Func(Of ДеревоВидов.УзелДерева, Boolean)) As ДеревоВидов.УзелДерева

        ' The search starts with the children, so the start node itself is never returned. Nodes
        ' with a Nothing name are traversed but never returned.
        Dim очередь As New Queue(Of ДеревоВидов.УзелДерева)(от.Дети)
        Do Until очередь.Count = 0
            Dim д As ДеревоВидов.УзелДерева = очередь.Dequeue
            If д.Имя IsNot Nothing AndAlso подходит(д) Then Return д
            For Each х As ДеревоВидов.УзелДерева In д.Дети
                очередь.Enqueue(х)
            Next
        Loop
        Return Nothing
    End Function

End Class

Friend NotInheritable Class ОкноОтказаСервера
    Inherits Form

    ''' <summary>Показывает отказ сервера и дожидается решения. Да — исправить
    ''' операцию и отправить снова, Нет — начать заново.</summary>
    Public Shared Function Спросить(владелец As IWin32Window, текст As String) As Boolean
        Using окно As New ОкноОтказаСервера(текст)
            ' True only for the send button or Enter. Esc, the restart button and closing the
            ' window all give other results, so they return False.
            Return окно.ShowDialog(владелец) = DialogResult.Yes
        End Using
    End Function

    Private Sub New(текст As String)
        Text = "Сервер отклонил операцию"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False : MaximizeBox = False
        ShowInTaskbar = False : AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(Масштаб.Пкс(12))
        Dim разметка As New TableLayoutPanel With {
            .AutoSize = True, .ColumnCount = 1, .RowCount = 2, .Dock = DockStyle.Fill}
        Dim ярлык As New Label With {
            .Text = текст, .AutoSize = True,
            .MaximumSize = New Size(Масштаб.Пкс(560), 0),
            .Margin = New Padding(0, 0, 0, 12)}
        ' Right-to-left flow places the first-added button, the restart one, at the far right.
        Dim кнопки As New FlowLayoutPanel With {
            .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Fill, .WrapContents = False}
        Dim сначала As New Button With {
            .Text = "Начать заново (Esc)", .AutoSize = True, .DialogResult = DialogResult.No}
        Dim отправить As New Button With {
            .Text = "Исправить и отправить снова (Enter)", .AutoSize = True,
            .DialogResult = DialogResult.Yes}
        кнопки.Controls.AddRange(New Control() {сначала, отправить})
        разметка.Controls.Add(ярлык, 0, 0)
        разметка.Controls.Add(кнопки, 0, 1)
        Controls.Add(разметка)
        ' These assignments bind Enter and Esc to the two buttons, and focus starts on send.
        AcceptButton = отправить : CancelButton = сначала
        ActiveControl = отправить
    End Sub

End Class
