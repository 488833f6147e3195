Imports System.IO
Public Class ОтчФорма
    Private _кодСчета As String
    Private WithEvents _iaОтчФорма As ВыборСчета
    '...Запросы первоначально сформированные на Стартовой Форме
    Public ЗапросДляОтчФормы As String
    'Контекст операции в составе которой выполняется Запрос
    Public КонтекстОперации As String = ""
    '...Голые N-запросы к Серверу — исполняются после заполнения формы, не изменяя её
    Private ReadOnly _голыеNЗапросы As List(Of String) = New List(Of String)
    '...Автоматические Запросы которые исполняются только 1 раз
    Private ReadOnly _автоNЗапросы As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Set by ВыполнитьЗагрузочныеNЗапросы and never reset, so AUTO queries run once per form even
    ''' when a later answer is parsed again. Bare N-queries run on every parse.
    ''' </summary>
    Private _автоВыполнен As Boolean
    '...Если заполнено то отчетная форма не запрашивает на сервере,
    '...а использует полученные значения и Названия Параметров Запроса
    Public ГотовыйОтвет As List(Of String) = Nothing
    '...Если заполнено — тело скрипта передаётся вместе с дозапросами формы
    Public ТелоСкрипта As List(Of String) = Nothing

    Private Const РазмерШрифта As Integer = 8

    Private _колВопрФормы As Integer = 0
    Private _парамЗапроса() As String
    Private _длинаСтрокиВопросов As Integer = 20
    Private _колПанелейВопросов As Integer = 0
    Private _индексЭлУправления As Integer = 0
    Private _начСтрокаЗапроса As String    'Первая строка в сокращенном  виде
    Private _парамИсхЗапроса() As String   'Первую строка запроса в виде массива
    ''' <summary>
    ''' Jagged array filled by ТекстФормы. _a(i)(0) is display line i, and _a(i)(1..n) are the
    ''' control lines in effect for it. After parsing, the upper bound equals the number of display
    ''' lines and the last slot is a one-element placeholder holding Nothing, so readers stop at
    ''' GetUpperBound(0) - 1.
    ''' </summary>
    Private _a(0)() As String
    Private _массивСтрокОтвета As New List(Of String)
    ' Накопитель строк при отборе
    Private _накопительСтрок As List(Of String)
    ''' <summary>
    ''' Both are measured on stopWatch, which Load starts, and both are reported in _замерЭтапов.
    ''' </summary>
    Private _мсОтвет As Long      ' мс на запрос ответ от сервера
    Private _мсРазбор As Long     ' мс на разбор массива
    Private _замерЭтапов As String = ""
    ''' <summary>
    ''' False adds "БЕЗ РЕЗЕРВА" to the stage timings.
    ''' </summary>
    Private _резервУдался As Boolean ' удалось ли зарезервировать место под список

    Private WithEvents _reqBackgrWorker As System.ComponentModel.BackgroundWorker
    Private stopWatch As New Stopwatch
    '...для нумерации строк
    Private _номерНайденнойСтроки As Integer = 0
    '...Подсказка по горячим клавишам поиска (Ctrl+Вниз / Ctrl+Вверх) в строке состояния
    Private _подсказкаКлавиш As Label
    '...Надпись текущего режима поиска (Поиск / Выборка) в строке состояния
    Private _надписьПоиска As Label
    ''' <summary>
    ''' Load raises both flags while it sets the check boxes, so their CheckedChanged handlers
    ''' neither save settings nor refill the list.
    ''' </summary>
    Private _настройкаРегистра As Boolean = False 'отключаем отработку при загрузке окна
    Private _настройкаПоиска As Boolean = False   'отключаем отработку при загрузке окна
    '...False = связка "ИЛИ", True = связка "И"
    Private _связкаПоискаИ As Boolean = True
    Private _строкаЗапросаФормы As String  'для строки запроса    
    Private _имяФайлаЗапроса As String     'для строки запроса
    Private _строкаЗапросаСостояние As КопируемаяСтрокаСостояния = Nothing 'нижняя строка запроса
    Private whatchTime As String  'для строки запроса

    ''' <summary>
    ''' -1 means no row. ПересчитатьСервер hands the current index to the new form, which applies it
    ''' only when it is below the new item count.
    ''' </summary>
    Public Property ВыделеннаяСтрока As Integer = -1
    ''' <summary>
    ''' Until the first non-empty fill, focus goes to the list even if a search field holds it.
    ''' </summary>
    Private _перваяЗаливка As Boolean = True

    '...Аргументы и фильтры формы — кнопки в полосе под поиском
    Public _аргументы As List(Of АргументыФильтры.ЗаписьАргФ) = Nothing
    Public _фильтры As List(Of АргументыФильтры.ЗаписьАргФ) = Nothing
    ''' <summary>
    ''' Indexes into _аргументы and _фильтры; -1 means none is active.
    ''' </summary>
    Public АктивныйАргумент As Integer = -1
    Public АктивныйФильтр As Integer = -1
    ''' <summary>
    ''' When both strings are empty, ЗаполнениеОтчФормы skips the block pass. ТоглФильтр sets them
    ''' together with _фильтрAndOr.
    ''' </summary>
    Private _фильтрСтрока1 As String = ""
    Private _фильтрСтрока2 As String = ""
    Private _фильтрAndOr As Boolean = False
    Private _полосаКнопок As ToolStrip = Nothing

    ' Рамочные символы, по которым делим строку на колонки / шапки
    Private Const РамочныеСимволы As String = "│┤╡╢╖╕╣║╗╝╜╛┐└┴┬├─┼╞╟╚╔╩╦╠═╬╧╨╤╥╙╘╒╓╫╪┘┌"

    ' Наследуемые границы и строки поиска от предшествующей формы
    ' (заполняются при пересчёте формы)
    Public НаследуемыеГраницы As Rectangle?
    ''' <summary>
    ''' Takes precedence over НаследуемыеГраницы and over every window-mode setting in Load.
    ''' </summary>
    Public ГраницыДоПоказа As Rectangle?
    Public НаследуемаяСтрокаПоиска As String = Nothing
    Public НаследуемаяСтрокаПоиска2 As String = Nothing

    ' Незначащие символы в начале строки (пробелы, штрихи, рамки)
    Private ReadOnly НезначащиеПервыеЗнаки As String = " " & vbTab & "-=_.…░▒▓█▄▌▐▀■·│┤╡╢╖╕╣║╗╝╜╛┐└┴┬├─┼╞╟╚╔╩╦╠═╬╧╨╤╥╙╘╒╓╫╪┘┌"
    ' Цвета подсказки
    Private ReadOnly ЦветФонаПодсказки As Color = Color.FromArgb(255, 248, 196)
    Private ReadOnly ЦветТекстаПодсказки As Color = Color.FromArgb(60, 50, 0)

    ''' <summary>
    ''' Created in Load, not by the designer. They stay Nothing until Load runs, which is why
    ''' several methods check them.
    ''' </summary>
    Protected WithEvents ОтчФормаListBox As ListBox
    Protected WithEvents ОтчФормаListBoxHead As ListBox

    ' Форма только выборки — поиск недоступен
    Protected Overridable ReadOnly Property ТолькоВыборка As Boolean
        Get
            ' Overriding this to True hides search mode: the check box stays on "Выборка" and is
            ' disabled, and the first fill selects row 1 instead of the first meaningful row.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Order matters. Bounds are set before Show, the check boxes are set under the guard flags,
    ''' handlers are subscribed, and arguments are parsed and the default one chosen. Only then does
    ''' the worker start, because DoWork reads АктивныйАргумент and _аргументы.
    ''' </summary>
    Private Sub ОтчФорма_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = ЗначкиОкон.ЗначокОтчФормы()
        '...Инициализируем строку запроса в строке состояния
        _строкаЗапросаСостояние = New КопируемаяСтрокаСостояния(ToolStripStatusLabel)

        '...Сначала задаем стартовый размер окна
        If ГраницыДоПоказа IsNot Nothing Then
            '...Заданы границы до показа — открываем форму с ними
            Me.StartPosition = FormStartPosition.Manual
            Me.WindowState = FormWindowState.Normal
            Me.Bounds = ГраницыДоПоказа.Value
        ElseIf НаследуемыеГраницы IsNot Nothing Then
            '...Наследуемые границы предшествующей формы применяем только в нормальном окне
            If Me.WindowState = FormWindowState.Normal Then Me.Bounds = НаследуемыеГраницы.Value
        ElseIf Main.РежимВоВесьЭкран Then
            Me.WindowState = FormWindowState.Maximized    'полный экран 
        ElseIf Main.ЕстьНормальныеДочерние(Me) Then       'режимы - нормальные дочерние или свернутые
            Me.WindowState = FormWindowState.Normal
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        ElseIf My.Settings.МаксДочОкно = 0 Then         'первая форма для настройки нормального режима
            Me.WindowState = FormWindowState.Normal
            Me.Size = Main.РазмерДочернегоПоУмолчанию()
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
        ОтчФормаListBox = New ListBox
        ОтчФормаListBoxHead = New ListBox
        '...задаем надпись и состояние ПоискCheckBox 
        _настройкаПоиска = True
        ' ТолькоВыборка wins over the saved "Режим Поиска" setting.
        If ТолькоВыборка Then
            '...Форма только выборки — поиск недоступен
            ПоискCheckBox.Text = "Выборка"
            ПоискCheckBox.CheckState = CheckState.Unchecked
            ПоискCheckBox.Enabled = False
        ElseIf Settings.ReadSetting("Режим Поиска") = True Then
            ПоискCheckBox.Text = "Поиск"
            ПоискCheckBox.CheckState = CheckState.Checked
        Else
            ПоискCheckBox.Text = "Выборка"
            ПоискCheckBox.CheckState = CheckState.Unchecked
        End If
        _настройкаПоиска = False
        '...задаем состояние РегистрCheckBox
        _настройкаРегистра = True
        РегистрCheckBox.Checked = (Settings.ReadSetting("Учитывать регистр") = "1")
        _настройкаРегистра = False
        '...задаем связку И/ИЛИ
        _связкаПоискаИ = (Settings.ReadSetting("Связка поиска") <> "ИЛИ")
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        '...заполняем строки поиска из предшествующей формы
        If НаследуемаяСтрокаПоиска IsNot Nothing Then
            ПоискComboBox.Text = НаследуемаяСтрокаПоиска
            ПоискComboBox2.Text = НаследуемаяСтрокаПоиска2
        End If
        '...заполняем combobox из глобальных строк поиска
        For i = 0 To ГлобДанные.СтрокиПоиска.Count - 1
            ПоискComboBox.Items.Add(ГлобДанные.СтрокиПоиска(i))
            ПоискComboBox2.Items.Add(ГлобДанные.СтрокиПоиска(i))
        Next i
        ' Gold marks that a search string is present; ПоискComboBox_TextChanged keeps this colour
        ' in step afterwards.
        If ЕстьСтрокаПоиска() Then ПоискButton.BackColor = Color.Gold

        МодульФункций.ПодогнатьПанельПоиска(Panel1)
        _надписьПоиска = МодульФункций.ДобавитьНадписьПоиска(Panel1)
        '...горячие клавиши поиска в строке состояния
        _подсказкаКлавиш = МодульФункций.ДобавитьПодсказкуПоиска(Panel1)
        ОбновитьПодсказкуКлавиш()
        '...Начинаем показывать форму, устанавливаем панель состояния
        stopWatch.Start()
        Обновить.Text = "Обновляется ..."
        Обновить.BackColor = Color.Gold

        ' Shown before the request starts, so the window appears at once with "Обновляется ..."
        ' while the server answers.
        MyBase.Show()

        '...Устанавливаем подписку на Устаревание списка и UPTI  
        AddHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело
        ' Each handler added here is removed in ОтчФорма_Closing; any new subscription needs a
        ' matching removal there.
        AddHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился
        AddHandler Upti.ИзменилсяUPTI2, AddressOf Upti2_Изменился
        '...Запускаем работу таймера обновления
        МодульФункций.UptiTimerControl()
        '...Раскладываем аргументы и фильтры формы
        Dim уженазначен As Boolean = (АктивныйАргумент >= 0)
        АргументыФильтры.ФоФиФормы(ЗапросДляОтчФормы, _аргументы, _фильтры)
        '...Дефолтный аргумент — если ещё не задан наследованием
        If Not уженазначен AndAlso _аргументы IsNot Nothing Then
            ' An active argument inherited from ПересчитатьСервер is kept. Otherwise the default
            ' applies only when ДефолтныйАргумент returns 0 or more.
            Dim def = АргументыФильтры.ДефолтныйАргумент(_аргументы)
            If def >= 0 Then АктивныйАргумент = def
        End If
        '...Полоса кнопок аргументов и фильтров под полосой поиска
        СоздатьПолосуКнопок()
        '...заполняем листбокс
        _reqBackgrWorker = New System.ComponentModel.BackgroundWorker()
        ' DoWork runs off the UI thread and only stores the answer; controls are touched in
        ' RunWorkerCompleted.
        _reqBackgrWorker.RunWorkerAsync()
    End Sub

    '...Обработчик закрытия Отчетной Формы
    Private Sub ОтчФорма_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        УдалитьФайлОтвета()
    End Sub

    '...Отдельная процедура удаления файла ответа GT#### Отчетной Формы
    Protected Sub УдалитьФайлОтвета()
        '...Удаляем файл ответа GT### Отчетной формы по завершению
        If _парамЗапроса IsNot Nothing AndAlso _парамЗапроса.Length >= 2 AndAlso _парамЗапроса(1) <> "" Then
            ' A missing or locked file must not stop the form from closing, so any failure here is
            ' ignored.
            Try
                ' No separator is inserted between КатОбмена and the file name.
                Dim путьФайла As String = ГлобДанные.КатОбмена & _парамЗапроса(1)
                If File.Exists(путьФайла) Then File.Delete(путьФайла)
            Catch
            End Try
        End If
    End Sub

    Private Sub ReqBackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _reqBackgrWorker.DoWork
        ' The caller's list itself becomes the answer, and ТекстФормы clears it after parsing.
        If ГотовыйОтвет IsNot Nothing Then
            _массивСтрокОтвета = ГотовыйОтвет
        Else
            '...Запрос к серверу с учётом аргументов формы
            Dim fA1 As String = ""
            Dim fA2 As String = ""
            ' Only an in-range active argument contributes its two strings; otherwise both go out
            ' empty.
            If _аргументы IsNot Nothing AndAlso АктивныйАргумент >= 0 AndAlso АктивныйАргумент < _аргументы.Count Then
                fA1 = If(_аргументы(АктивныйАргумент).Строка1, "")
                fA2 = If(_аргументы(АктивныйАргумент).Строка2, "")
            End If
            ' Runs on the worker thread, so nothing here may touch a control.
            _массивСтрокОтвета = МодульФункций.Запрос_Ответ(ЗапросДляОтчФормы, False,
                                                         КонтекстОперации, fA1, fA2)
        End If
    End Sub

    Private Sub ReqBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _reqBackgrWorker.RunWorkerCompleted
        '...Запись общего времени ожидания Стартовой формы 
        _мсОтвет = stopWatch.ElapsedMilliseconds

        If _массивСтрокОтвета Is Nothing OrElse _массивСтрокОтвета.Count < 2 Then
            '...Нет ответа — закрываем форму
            Try
                ' BeginInvoke defers Close until this handler has returned. A failure because the
                ' handle is already gone is ignored.
                Me.BeginInvoke(CType(Sub() Me.Close(), MethodInvoker))
            Catch
            End Try
        Else
            '...Разделяем ответы по сущности
            _парамИсхЗапроса = _массивСтрокОтвета(0).Split(";")
            '...Первая строка запроса
            _начСтрокаЗапроса = _парамИсхЗапроса(0)
            Обновить.Text = ""
            Обновить.BackColor = System.Drawing.Color.LightGray
            ' A fresh answer clears the flag that Upti1_Изменился raises.
            _данныеУстарели = False
            '...анализируем и обрабатываем запрос ОтчФормы
            АнализОтвета(_массивСтрокОтвета(0), _массивСтрокОтвета(1))
        End If
    End Sub

    Private Sub АнализОтвета(нулеваяСтрокаОтвета As String, перваяСтрокаОтвета As String)
        Dim парамОтветаОтчФормы() As String = перваяСтрокаОтвета.Split(":")
        '...Проверяем есть ли Вопрос Формы в первой строке пакета ответа
        If парамОтветаОтчФормы(0).StartsWith("Q-M") Then
            '...Обрабатываем Пакет МЕНЮ ответов по его строке 
            HelpLabel.Text = "Отвечайте на вопросы Формы"
            парамОтветаОтчФормы = перваяСтрокаОтвета.Split("Q")
            ПанельВопросов()   'Здесь происходит накопление вопросов ОтчФормы 
            МенюВопросов(парамОтветаОтчФормы, 0)
            _колВопрФормы += 1
        ElseIf парамОтветаОтчФормы(0).StartsWith("Q-S") Then
            '...Обрабатываем Пакет Ввода Строки по его строке 
            HelpLabel.Text = "Отвечайте на вопросы Формы"
            парамОтветаОтчФормы = перваяСтрокаОтвета.Split("Q")
            ' After splitting on "Q" and then on "·", field 1 is the question, field 2 the default
            ' and field 3 a number read with Val (0 when not numeric). Example: "Q-S·Код·001·8"
            ' asks "Код" with default "001" and MaxLength 8.
            Dim парамВопрСервера() As String = парамОтветаОтчФормы(1).Split("·")
            ПанельВопросов()   'Здесь происходит накопление вопросов ОтчФормы 
            ВводСтроки(парамВопрСервера(1), парамВопрСервера(2), CInt(Val(парамВопрСервера(3))))
            _колВопрФормы += 1
        ElseIf парамОтветаОтчФормы(0).StartsWith("Q-R") Then
            '...Обрабатываем Пакет Ввода Числа по его строке 
            HelpLabel.Text = "Отвечайте на вопросы Формы"
            парамОтветаОтчФормы = перваяСтрокаОтвета.Split("Q")
            Dim парамВопрСервера() As String = парамОтветаОтчФормы(1).Split("·")
            ПанельВопросов()   'Здесь происходит накопление вопросов ОтчФормы 
            ВводЧисла(парамВопрСервера(1), парамВопрСервера(2), CInt(Val(парамВопрСервера(3))))
            _колВопрФормы += 1
        ElseIf парамОтветаОтчФормы(0).StartsWith("Q-Y") Then
            '...Обрабатываем Пакет Ввода Да/Нет по его строке 
            HelpLabel.Text = "Отвечайте на вопросы Формы"
            парамОтветаОтчФормы = перваяСтрокаОтвета.Split("Q")
            ПанельВопросов()   'Здесь происходит накопление вопросов ОтчФормы 
            ВводДаНет(МодульФункций.Strip(парамОтветаОтчФормы(1)))
        ElseIf парамОтветаОтчФормы(0).StartsWith("Q-A") Then
            '...Обрабатываем Пакет выбора Счета по его строке 
            HelpLabel.Text = "Отвечайте на вопросы Формы"
            парамОтветаОтчФормы = перваяСтрокаОтвета.Split("Q")
            ' Field 1 after "·" is the account code passed to ВводСчета.
            Dim кодСчета As String = парамОтветаОтчФормы(1).Split("·")(1)
            ПанельВопросов()   'Здесь происходит накопление вопросов ОтчФормы 
            ВводСчета(МодульФункций.Strip(кодСчета))
        Else
            '...Вопросов нет, обрабатываем список строк
            HelpLabel.Text = ""
            '...Если была панель, то очищаем ее
            If _колПанелейВопросов > 0 Then
                ' The question panel exists once _колПанелейВопросов is above 0. It is emptied and
                ' hidden when the body arrives.
                _панельВопросов.Controls.Clear()
                _панельВопросов.Visible = False
            End If
            ТекстФормы()
        End If

        ' Measured from Load, so for forms with questions it includes the time the user spent
        ' answering.
        whatchTime = CType(stopWatch.ElapsedMilliseconds, String)
        stopWatch.Stop()

        '...Заполняем строку запроса
        _парамЗапроса = нулеваяСтрокаОтвета.Split(";")
        ПоказатьСтрокуЗапроса($"Запрос:{_парамЗапроса(0)};   Файл ответа:{_парамЗапроса(1)}; Время (мс): " & Me.whatchTime & _замерЭтапов)

        '...заполняем полный заголовок формы
        Me.Text = "@" & _парамЗапроса(0) & ";" & _парамЗапроса(1) & ";0"
        '...заполняем первую строку запроса и имя файла ответа
        _строкаЗапросаФормы = _парамЗапроса(0)
        _имяФайлаЗапроса = _парамЗапроса(1)
    End Sub

    ''' <summary>
    ''' Splits the body into display lines and control lines. A keyed control line stays in effect
    ''' for every later display line until a later line with the same canonical key replaces it.
    ''' Example: "N:F2: A", "x", "y", "N:F2: B", "z" gives x and y with F2 → A, and z with F2 → B.
    ''' </summary>
    Private Sub ТекстФормы()
        Dim стрТекРедакТекстаФормы As String
        Dim номерРежима As Integer = 0
        Dim НаборСтрокОбычныхВопросов As New List(Of String)
        Dim НаборСтрокСначалаТела As New List(Of String)

        '...Очищаем списки Голых и Автоматических Запросов
        _голыеNЗапросы.Clear()
        ' Both lists are rebuilt on every parse; AUTO queries still run only once because of
        ' _автоВыполнен.
        _автоNЗапросы.Clear()
        '...Заполняем массив строк ответа
        ReDim _a(_массивСтрокОтвета.Count + 1)
        '...Проходим по всем List
        For i = 1 To _массивСтрокОтвета.Count - 1
            стрТекРедакТекстаФормы = _массивСтрокОтвета(i)
            ' Lower-case "n:" is accepted as well.
            If стрТекРедакТекстаФормы.StartsWith("N:") Or
               стрТекРедакТекстаФормы.StartsWith("n:") Then

                ' Key names outside the list in ИмяКлавишиУпрСтроки come back as "". A line such
                ' as "N:XYZ:R 5" is therefore queued whole, as the bare query "XYZ:R 5".
                Select Case ИмяКлавишиУпрСтроки(стрТекРедакТекстаФормы)
                    Case "NAME" 'не обрабатывается в списке формы
                    Case "AUTO" 'однократное исполнение независимого запроса
                        Dim запросАвто = ЗапросУпрСтроки(стрТекРедакТекстаФормы)
                        If запросАвто <> "" Then _автоNЗапросы.Add(запросАвто)
                    Case "" 'Обычная N-строка — независимый запрос (без подстановки в ответ)
                        ' Everything after "N:" is sent; for example, "N: R 100" queues "R 100".
                        Dim запрос As String = стрТекРедакТекстаФормы.Substring(2).Trim
                        If запрос <> "" Then _голыеNЗапросы.Add(запрос)
                    Case Else 'любая иная - клавишная упрстрока
                        '...Клавишные упрстроки аккумулируются в НаборСтрокСначалаТела,
                        '...все алиасы одной клавиши перетирают друг друга
                        НаборСтрокСначалаТела.Add(стрТекРедакТекстаФормы)
                        Dim кл As String = КанонКлавишиУпрСтроки(стрТекРедакТекстаФормы)
                        For k = НаборСтрокОбычныхВопросов.Count - 1 To 0 Step -1
                            If КанонКлавишиУпрСтроки(НаборСтрокОбычныхВопросов(k)) = кл Then
                                НаборСтрокОбычныхВопросов.RemoveAt(k)
                            End If
                        Next
                End Select

                '...Любая строка не являющаяся упрстрокой: добавляем к Ответу и обнуляем накопитель упрстрок
            Else
                '...Добавляем накопленные упрстроки
                For j As Integer = 0 To НаборСтрокСначалаТела.Count - 1
                    НаборСтрокОбычныхВопросов.Add(НаборСтрокСначалаТела(j))
                Next
                НаборСтрокСначалаТела.Clear()
                '...В массив строк ответа
                ReDim _a(номерРежима)(НаборСтрокОбычныхВопросов.Count)
                ' Index 0 is reserved for the display text, so control lines start at 1.
                For k = 0 To НаборСтрокОбычныхВопросов.Count - 1
                    _a(номерРежима)(k + 1) = НаборСтрокОбычныхВопросов(k)
                Next
                _a(номерРежима)(0) = стрТекРедакТекстаФормы
                номерРежима += 1
            End If
        Next
        ' Shrinks the upper bound to the number of display lines and fills the extra last slot
        ' with a one-element array. The raw answer is cleared next, so later refills work from _a
        ' alone.
        ReDim Preserve _a(номерРежима)
        ReDim _a(номерРежима)(0)
        '...Очищаем массив ответов
        _массивСтрокОтвета.Clear()
        ' Фиксируем время разбора (до ListBox)
        _мсРазбор = stopWatch.ElapsedMilliseconds - _мсОтвет
        '...Заполнение формы
        ЗаполнениеОтчФормы()
        '...Исполняем голые N-запросы и автоматические запросы
        ВыполнитьЗагрузочныеNЗапросы()
    End Sub

    Private Sub ЗаполнениеОтчФормы()
        ' Предвыделение: число строк известно заранее
        Dim ёмкость As Integer = If(_a.GetUpperBound(0) - 1 > 0,
                                     _a.GetUpperBound(0) - 1 + 1, 4)
        Dim строки As New List(Of String)(ёмкость)
        ' ВывестиСтрокуСПоиском writes into this field, so it may only be called while the fill
        ' runs. The field is reset to Nothing below.
        _накопительСтрок = строки
        Dim stBegin As Stopwatch = Stopwatch.StartNew()
        Dim мсБегин As Long, мсЗаполн As Long
        Dim fh As Single
        Dim fn As String
        '...Проходим по всем "строкам" _a
        If _фильтрСтрока1 <> "" OrElse _фильтрСтрока2 <> "" Then
            '...Фильтрация включена активным Фильтром формы
            Dim f1 = _фильтрСтрока1
            Dim f2 = _фильтрСтрока2
            ' A block starts at a non-empty line that does not begin with a space or a frame
            ' character. It takes in the following empty lines and any lines that begin with a
            ' frame character. A line beginning with a space or a frame character forms a block
            ' only with the empty lines after it. If either filter string occurs anywhere in a
            ' block, the whole block is shown. Blocks whose first line is empty or begins with a
            ' space are always shown.
            Dim блок As New List(Of Integer)
            Dim найдена1 As Boolean = False
            Dim найдена2 As Boolean = False
            For i = 0 To _a.GetUpperBound(0) - 1
                If i = 0 Then
                    ОтчФормаListBoxHead.Items.Add(_a(0)(0))
                    строки.Add(_a(0)(0))
                ElseIf i = _a.GetUpperBound(0) - 1 AndAlso _a(i)(0).StartsWith("■") Then
                    HelpLabel.Text = _a(i)(0).TrimStart("■"c).Trim()
                Else
                    Dim стр = _a(i)(0)
                    Dim строкаНеПуста = стр.Trim.Length > 0
                    Dim началоРам = стр.Length > 0 AndAlso РамочныеСимволы.IndexOf(стр(0)) >= 0
                    '...Перед накоплением нового блока — выводим предыдущий с его фильтром
                    If строкаНеПуста AndAlso блок.Count > 0 Then
                        Dim началоПредБлока = _a(блок(0))(0)
                        Dim головаПред As Boolean = (началоПредБлока.Length = 0 OrElse началоПредБлока(0) = " "c)
                        Dim началоПредРам As Boolean = (началоПредБлока.Length > 0 AndAlso
                                                         РамочныеСимволы.IndexOf(началоПредБлока(0)) >= 0)
                        ' Example: "Счёт 10", "│ 100 │", "│ 200 │", " Итого" with filter "200".
                        ' The first three lines form one block, shown because of the third line; "
                        ' Итого" is shown regardless.
                        If головаПред OrElse началоПредРам OrElse Not началоРам Then
                            ВывестиБлокСФильтром(блок, найдена1, найдена2, f1, f2, головаПред)
                            блок.Clear()
                            найдена1 = False
                            найдена2 = False
                        End If
                    End If
                    блок.Add(i)
                    ' Filter strings are always matched without regard to case, whatever
                    ' РегистрCheckBox says.
                    If f1 <> "" AndAlso стр.IndexOf(f1, StringComparison.OrdinalIgnoreCase) >= 0 Then найдена1 = True
                    If f2 <> "" AndAlso стр.IndexOf(f2, StringComparison.OrdinalIgnoreCase) >= 0 Then найдена2 = True
                End If
            Next
            '...Финальный блок — выводим с фильтром
            If блок.Count > 0 Then
                ' The last block is flushed here under the same always-show rule.
                Dim началоПоследнего = _a(блок(0))(0)
                Dim головаПосл = (началоПоследнего.Length = 0 OrElse началоПоследнего(0) = " "c)
                ВывестиБлокСФильтром(блок, найдена1, найдена2, f1, f2, головаПосл)
            End If
        Else
        ' Selection mode (check box off) keeps only matching lines. Search mode keeps every line,
        ' and ИскатьСтроку moves the selection instead.
        For i = 0 To _a.GetUpperBound(0) - 1
            If i = _a.GetUpperBound(0) - 1 And _a(i)(0).StartsWith("■") Then
                '...Последняя строка со значком ■ — это подсказка формы
                HelpLabel.Text = _a(i)(0).TrimStart("■"c).Trim()
            Else
                If i = 0 Then
                    ОтчФормаListBoxHead.Items.Add(_a(0)(0))
                    строки.Add(_a(0)(0))
                Else
                    If Not ПоискCheckBox.Checked Then
                        If ПодходитПоиску(_a(i)(0)) Then строки.Add(_a(i)(0))
                    ElseIf ПоискCheckBox.Checked Then
                        '...В режиме поиска все строки переходят в листбокс
                        строки.Add(_a(i)(0))
                    End If
                End If

            End If
        Next
        End If
        ' Отключаем накопитель
        _накопительСтрок = Nothing
        ' Замер этапов (отбор / заполнение / отрисовка)
        мсБегин = stBegin.ElapsedMilliseconds
        мсЗаполн = 0
        Dim шрифтОтчФормы = My.Settings.ШрифтОтчФормы
        fh = шрифтОтчФормы.Size
        fn = шрифтОтчФормы.FontFamily.Name
        If строки.Count > 0 Then
            '...Устанавливаем размеры элементов Отчётной Формы
            With ОтчФормаListBox
                .Dock = DockStyle.Fill
                .Font = New Font(fn, fh, FontStyle.Regular, GraphicsUnit.Point, 204)
                '...Горизонтальный скролл — по ширине самой длинной строки
                .HorizontalExtent = ШиринаСамойДлиннойСтроки(строки, .Font)
                .HorizontalScrollbar = True
                .Location = New System.Drawing.Point(0, 25)
                .Size = New System.Drawing.Size(My.Settings.ШирДочФормы, My.Settings.ВысДочФормы)
                .TabIndex = 0
                .Name = "ListBoxОтчетнойФормы"
                .SelectionMode = SelectionMode.One
            End With

            With ОтчФормаListBoxHead
                ' One text line high: the font size in points plus 10 pixels, so 8 pt gives 18.
                .Size = New System.Drawing.Size(0, CInt(fh + 10))
                .Font = New Font(fn, fh, FontStyle.Regular, GraphicsUnit.Point, 204)
                .Location = New System.Drawing.Point(0, 25)
                .Dock = DockStyle.Top
                .Name = "ListBoxОтчетнойФормыHead"
                .BorderStyle = BorderStyle.None
                .SelectionMode = SelectionMode.None
            End With
            HelpLabel.Font = New Font(fn, fh, FontStyle.Regular, GraphicsUnit.Point, 204)
            '...Добавляем листбокс в форму
            If Not ГлавПанельОтчФормы.Controls.Contains(ОтчФормаListBoxHead) Then
                ГлавПанельОтчФормы.Controls.Add(ОтчФормаListBoxHead)
            End If
            ' Both boxes are added once; refills reuse the same instances.
            If Not ГлавПанельОтчФормы.Controls.Contains(ОтчФормаListBox) Then
                ГлавПанельОтчФормы.Controls.Add(ОтчФормаListBox)
            End If
            ' Резервируем память листбокса до AddRange — сокращает реаллокации Items
            _резервУдался = ЗарезервироватьПамятьСписка(строки)
            ' BeginUpdate/EndUpdate вокруг AddRange — ListBox не перерисовывается
            ' на каждом элементе; итоговая отрисовка одна при EndUpdate.
            ОтчФормаListBox.BeginUpdate()
            ОтчФормаListBox.Items.AddRange(строки.ToArray)
            ОтчФормаListBox.EndUpdate()
            мсЗаполн = stBegin.ElapsedMilliseconds - мсБегин
            '...Первая заливка всегда фокусирует строки; повторная заливка только если фокус не в строке поиска
            If (_перваяЗаливка AndAlso Not ТолькоВыборка) OrElse
                (Not ПоискComboBox.Focused AndAlso Not ПоискComboBox2.Focused) Then
                ОтчФормаListBox.Select()
                ОтчФормаListBox.Focus()
            End If
            ' Унаследованная выделенная строка имеет приоритет
            If ВыделеннаяСтрока >= 0 AndAlso ВыделеннаяСтрока < ОтчФормаListBox.Items.Count Then
                ОтчФормаListBox.SelectedIndex = ВыделеннаяСтрока
            ElseIf ТолькоВыборка Then
                ОтчФормаListBox.SelectedIndex = If(ОтчФормаListBox.Items.Count > 1, 1, 0)
            Else
                ОтчФормаListBox.SelectedIndex = ПерваяЗначащаяСтрока()
            End If
            ' Cleared only by a non-empty fill. The selection set above prefers an inherited row
            ' first. Selection-only forms then take row 1, because row 0 is the header line; all
            ' others use ПерваяЗначащаяСтрока.
            _перваяЗаливка = False
            ОформитьЗаголовокФормы()
            ' Количество строк в строке состояния
            КолСтрокToolStripStatusLabel.Text = " Строк: " & ОтчФормаListBox.Items.Count.ToString()
        Else
            ' On the first fill, АнализОтвета replaces this title right after. It stays only after
            ' a refill from a filter, from arguments or from search.
            Me.Text = "Пустая форма"
            Me.Activate()
        End If
        ' Written at the end of each fill but shown by АнализОтвета. The status line therefore
        ' shows the timings of the fill that followed the last server answer. Example: " [ответ
        ' 120, разбор 15, отбор 3, список 40, показ 10]".
        _замерЭтапов = $" [ответ {_мсОтвет}, разбор {_мсРазбор}, отбор {мсБегин}, список {мсЗаполн}{If(_резервУдался, "", " БЕЗ РЕЗЕРВА")}, показ {stBegin.ElapsedMilliseconds - мсБегин - мсЗаполн}]"
        ПриПоказеСписка()
    End Sub

    ' Резерв памяти листбокса перед AddRange: байт = (длина всех строк + 1 на каждую) × 2 (UTF-16).
    ' Возвращает True если LB_INITSTORAGE отправлен.
    ' Иначе при сотнях/тысячах строк случается массовая реаллокация памяти списка.
    Private Const LB_INITSTORAGE As Integer = &H1A8  ' 424
    ''' <summary>
    ''' LB_INITSTORAGE takes the item count in wParam and the byte count in lParam. Example: 3 lines
    ''' of 10 characters give (11 × 3) × 2 = 66 bytes.
    ''' </summary>
    Private Function ЗарезервироватьПамятьСписка(строки As List(Of String)) As Boolean
        ' The message needs a window handle. Without one nothing is reserved, and the timings say
        ' so.
        If Not ОтчФормаListBox.IsHandleCreated Then Return False
        Dim всегоБайт As Long = 0
        For Each s In строки
            If s IsNot Nothing Then всегоБайт += (s.Length + 1)
        Next
        всегоБайт *= 2  ' UTF-16: 2 байта на char
        ' lParam is built with CInt, so the total is capped to avoid an overflow exception.
        If всегоБайт > Integer.MaxValue Then всегоБайт = Integer.MaxValue
        Try
            SendMessage(ОтчФормаListBox.Handle, LB_INITSTORAGE, New IntPtr(строки.Count), New IntPtr(CInt(всегоБайт)))
        Catch
            Return False
        End Try
        Return True
    End Function

    ' Ширина самой длинной (по числу символов) строки списка через TextRenderer.MeasureText
    Private Shared Function ШиринаСамойДлиннойСтроки(строки As List(Of String), шрифт As Drawing.Font) As Integer
        Dim длиннаяСтрока As String = ""
        For Each s In строки
            If s IsNot Nothing AndAlso s.Length > длиннаяСтрока.Length Then длиннаяСтрока = s
        Next
        ' With no non-empty line the extent is 0. The 8 pixels added below leave a margin after
        ' the longest line.
        If длиннаяСтрока = "" Then Return 0
        Return TextRenderer.MeasureText(длиннаяСтрока, шрифт,
            New Size(Integer.MaxValue, Integer.MaxValue),
            TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine).Width + 8
    End Function

    ''' <summary>
    ''' Called after every fill, empty ones included.
    ''' </summary>
    Protected Overridable Sub ПриПоказеСписка()
        ' Точка расширения — наследники переопределят
    End Sub

    ' Строка только из незначащих символов (рамки, штрихи) — линия, курсор на неё не ставим
    Private Function ЭтоЛиния(стр As String) As Boolean
        ' Returns False for an empty or all-space string.
        Dim s = стр.Trim()
        If s.Length = 0 Then Return False
        For Each ch In s
            If НезначащиеПервыеЗнаки.IndexOf(ch) < 0 Then Return False
        Next
        Return True
    End Function

    ' Какую строку выделить после заливки — предпочитаем первую настоящую запись
    ' за пропуском рамок и линий. При одних линиях/пустом списке — 0/1/-1
    Private Function ПерваяЗначащаяСтрока() As Integer
        ' Row 0 is the header line, so the search starts at row 1. Example: "Заголовок", "─────",
        ' " Раздел", "│10│ Касса" returns 3. The rule line is skipped, " Раздел" is remembered as
        ' the fallback, and "1" after the leading frame is significant.
        Dim n = ОтчФормаListBox.Items.Count
        If n = 0 Then Return -1
        Dim перваяЛиния As Integer = -1
        For i = 1 To n - 1
            Dim s As String = Convert.ToString(ОтчФормаListBox.Items(i))
            If s Is Nothing OrElse s.Length = 0 Then Continue For
            Dim j As Integer = 0
            Do While j < s.Length AndAlso РамочныеСимволы.IndexOf(s(j)) >= 0
                j += 1
            Loop
            If j < s.Length Then
                '...первый содержательный символ значащий — строка является записью
                If НезначащиеПервыеЗнаки.IndexOf(s(j)) < 0 Then Return i
                ' The fallback is a row whose first content character is insignificant but which
                ' is not pure rule, such as a heading that begins with a space.
                If перваяЛиния < 0 AndAlso Not ЭтоЛиния(s) Then перваяЛиния = i
            End If
        Next
        If перваяЛиния >= 0 Then Return перваяЛиния
        ' If there are only rules or blanks, the result is row 1 when it exists, else 0.
        Return If(n > 1, 1, 0)
    End Function

    ' Проверка есть ли в строке что-то для поиска и в каком регистре
    Protected Function СодержитПоиск(стр As String, что As String) As Boolean
        ' An empty term matches every line; a null line matches none.
        If что = "" Then Return True
        If стр Is Nothing Then Return False
        Dim сравнение As StringComparison = StringComparison.OrdinalIgnoreCase
        If РегистрCheckBox.Checked Then
            сравнение = StringComparison.Ordinal
        End If
        Return стр.IndexOf(что, сравнение) >= 0 
    End Function

    ' Проверка есть ли в полях поиска что-то
    Protected Function ЕстьСтрокаПоиска() As Boolean
        Return ПоискComboBox.Text <> "" OrElse ПоискComboBox2.Text <> ""
    End Function

    ' Проверка строки на оба поля поиска с учётом связки И/ИЛИ
    Protected Function ПодходитПоиску(стр As String) As Boolean
        Dim что As String = ПоискComboBox.Text
        Dim что2 As String = ПоискComboBox2.Text
        ' In AND mode an empty field matches anything, so a single filled field acts alone. In OR
        ' mode an empty field never contributes. Example: "касса" and "" select lines containing
        ' "касса" in either mode.
        If что = "" AndAlso что2 = "" Then Return True
        If _связкаПоискаИ Then
            Return СодержитПоиск(стр, что) AndAlso СодержитПоиск(стр, что2)
        Else
            Return (что <> "" AndAlso СодержитПоиск(стр, что)) OrElse
                   (что2 <> "" AndAlso СодержитПоиск(стр, что2))
        End If
    End Function

    ''' <summary>
    ''' Valid only during ЗаполнениеОтчФормы, while _накопительСтрок is set. Lines of a shown block
    ''' still pass the search selection here.
    ''' </summary>
    Private Sub ВывестиСтрокуСПоиском(и As Integer)
        '...Выводим строку с учётом поиска
        Dim строка As String = _a(и)(0)
        '...В режиме выборки строка может не пройти проверку
        If Not ПоискCheckBox.Checked Then
            '...здесь включаем проверку соответствует ли строка поиску 
            If ПодходитПоиску(строка) Then _накопительСтрок.Add(строка)
        Else
            'Помещаем строку в листбокс
            _накопительСтрок.Add(строка)
        End If
    End Sub

    ' Вывод блока строк с учётом активного Фильтра: если найдена хотя бы одна из строк фильтра — выводим весь блок
    Private Sub ВывестиБлокСФильтром(блок As List(Of Integer), найдена1 As Boolean, найдена2 As Boolean,
                                      ф1 As String, ф2 As String, головаВсегда As Boolean)
        Dim ok As Boolean
        ' With _фильтрAndOr, an empty filter string counts as found. Every non-empty one must
        ' therefore occur somewhere in the block, though not necessarily on the same line.
        If _фильтрAndOr Then
            ok = (найдена1 OrElse ф1 = "") AndAlso (найдена2 OrElse ф2 = "")
        Else
            ok = найдена1 OrElse найдена2
        End If
        ' Always-shown blocks skip the filter test but not the search selection.
        If ok OrElse головаВсегда Then
            For Each и As Integer In блок
                ВывестиСтрокуСПоиском(и)
            Next
        End If
    End Sub

    ' ================== Полоса кнопок аргументов и фильтров ==================

    ' Полоса кнопок под полосой поиска: аргументы слева, фильтры справа от ToolStripSeparator
    Private Sub СоздатьПолосуКнопок()
        ' Снимаем прежнюю панель, если была
        If _полосаКнопок IsNot Nothing Then
            ' When rebuilding, the old strip and its buttons with their Click handlers are
            ' disposed before a new strip is made.
            Me.Controls.Remove(_полосаКнопок)
            _полосаКнопок.Dispose()
            _полосаКнопок = Nothing
        End If
        ' Есть ли хоть один осмысленный аргумент / фильтр
        Dim естьАргСвои As Boolean = False
        Dim естьФильтрСвои As Boolean = False
        If _аргументы IsNot Nothing Then
            For Each а In _аргументы
                If а.Название <> "" AndAlso (а.Строка1 <> "" OrElse а.Строка2 <> "") Then
                    естьАргСвои = True : Exit For
                End If
            Next
        End If
        ' An entry qualifies when it has a name and at least one non-empty string. Filters are
        ' checked only when no argument qualifies, and either kind is enough to build the strip.
        If Not естьАргСвои AndAlso _фильтры IsNot Nothing Then
            For Each ф In _фильтры
                If ф.Название <> "" AndAlso (ф.Строка1 <> "" OrElse ф.Строка2 <> "") Then
                    естьФильтрСвои = True : Exit For
                End If
            Next
        End If
        ' Если ни аргументов, ни фильтров — полосу не делаем вовсе
        If Not естьАргСвои AndAlso Not естьФильтрСвои Then Exit Sub

        _полосаКнопок = New ToolStrip()
        _полосаКнопок.Dock = DockStyle.Top
        _полосаКнопок.GripStyle = ToolStripGripStyle.Hidden
        _полосаКнопок.AutoSize = True

        '...Сначала аргументы (если они есть)
        If _аргументы IsNot Nothing Then
            For i As Integer = 0 To _аргументы.Count - 1
                Dim а = _аргументы(i)
                If а.Название = "" Then Continue For
                If а.Строка1 = "" AndAlso а.Строка2 = "" Then Continue For
                Dim idx As Integer = i
                Dim btn As New ToolStripButton()
                btn.Text = а.Название
                Dim подсказка As String = ""
                ' Tooltip example: Shift = 3 with strings "A" and "B" gives "Shift+F3: A / B".
                If а.Shift > 0 Then подсказка = "Shift+F" & CStr(а.Shift) & ": "
                подсказка &= а.Строка1
                If а.Строка2 <> "" Then подсказка &= " / " & а.Строка2
                btn.ToolTipText = подсказка
                btn.DisplayStyle = ToolStripItemDisplayStyle.Text
                ' The tag keeps the index into the full list, so entries skipped above do not
                ' shift it. The click handler and ОбновитьПодсветкуКнопок parse the number after
                ' the two-character prefix, so the prefixes must match in all three places.
                btn.Tag = "А:" & CStr(idx)
                btn.BackColor = If(АктивныйАргумент = i, Color.Gold, Оформление.ЦветПанели)
                ' The handler reads the index back from the button's tag.
                AddHandler btn.Click, Sub(s, ev)
                                          Dim b = CType(s, ToolStripButton)
                                          Dim k As Integer = Integer.Parse(CStr(b.Tag).Substring(2))
                                          ТоглАргумент(k)
                                      End Sub
                _полосаКнопок.Items.Add(btn)
            Next
        End If

        '...Разделитель и фильтры справа (только если есть фильтры)
        Dim естьФильтры As Boolean = False
        If _фильтры IsNot Nothing Then
            For Each ф In _фильтры
                If ф.Название <> "" AndAlso (ф.Строка1 <> "" OrElse ф.Строка2 <> "") Then
                    естьФильтры = True : Exit For
                End If
            Next
        End If
        If естьФильтры Then
            _полосаКнопок.Items.Add(New ToolStripSeparator())
            For i As Integer = 0 To _фильтры.Count - 1
                Dim ф = _фильтры(i)
                If ф.Название = "" Then Continue For
                If ф.Строка1 = "" AndAlso ф.Строка2 = "" Then Continue For
                Dim idx As Integer = i
                Dim btn As New ToolStripButton()
                btn.Text = ф.Название
                Dim подсказка As String = ""
                If ф.Shift > 0 Then подсказка = "Shift+F" & CStr(ф.Shift) & ": "
                подсказка &= ф.Строка1
                If ф.Строка2 <> "" Then подсказка &= " / " & ф.Строка2
                btn.ToolTipText = подсказка
                btn.DisplayStyle = ToolStripItemDisplayStyle.Text
                btn.Tag = "Ф:" & CStr(idx)
                btn.BackColor = If(АктивныйФильтр = i, Color.Gold, Оформление.ЦветПанели)
                AddHandler btn.Click, Sub(s, ev)
                                          Dim b = CType(s, ToolStripButton)
                                          Dim k As Integer = Integer.Parse(CStr(b.Tag).Substring(2))
                                          ТоглФильтр(k)
                                      End Sub
                _полосаКнопок.Items.Add(btn)
            Next
        End If

        '...Полоса вставлена за панелью поиска
        Me.Controls.Add(_полосаКнопок)
        ' Docking runs from the highest child index down. Index 1 places the strip between
        ' ГлавПанельОтчФормы (index 0, Fill) and Panel1, so Panel1 takes the top edge first and
        ' the strip docks under it.
        Me.Controls.SetChildIndex(_полосаКнопок, 1)
    End Sub

    ' Обновить подсветку выбранных аргумента/фильтра на полосе
    Private Sub ОбновитьПодсветкуКнопок()
        If _полосаКнопок Is Nothing Then Exit Sub
        For Each it As ToolStripItem In _полосаКнопок.Items
            If TypeOf it Is ToolStripButton Then
                Dim b = CType(it, ToolStripButton)
                Dim t As String = If(b.Tag IsNot Nothing, b.Tag.ToString(), "")
                If t.StartsWith("А:") Then
                    Dim idx As Integer = 0
                    Integer.TryParse(t.Substring(2), idx)
                    b.BackColor = If(АктивныйАргумент = idx, Color.Gold, Оформление.ЦветПанели)
                ElseIf t.StartsWith("Ф:") Then
                    Dim idx As Integer = 0
                    Integer.TryParse(t.Substring(2), idx)
                    b.BackColor = If(АктивныйФильтр = idx, Color.Gold, Оформление.ЦветПанели)
                End If
            End If
        Next
    End Sub

    ' Тоггл аргумента: повторное нажатие сбрасывает; для R-форм пересчитывает сервер
    Private Sub ТоглАргумент(индекс As Integer)
        If _аргументы Is Nothing OrElse индекс < 0 OrElse индекс >= _аргументы.Count Then Exit Sub
        ' A second press on the active argument clears it. Only forms whose request starts with
        ' "R" go back to the server: ПересчитатьСервер opens a new form with this argument and
        ' closes this one. Other forms only recolour the buttons.
        If АктивныйАргумент = индекс Then
            АктивныйАргумент = -1
        Else
            АктивныйАргумент = индекс
        End If
        ОбновитьПодсветкуКнопок()
        '...R-форма пересчитывает сервер
        If ЗапросДляОтчФормы IsNot Nothing AndAlso ЗапросДляОтчФормы.TrimStart().StartsWith("R") Then
            ПересчитатьСервер()
        End If
    End Sub

    ' Тоггл фильтра: локальная переборка строк
    Private Sub ТоглФильтр(индекс As Integer)
        ' A second press on the active filter clears it. The list is refilled locally from _a;
        ' nothing is sent to the server.
        If _фильтры Is Nothing OrElse индекс < 0 OrElse индекс >= _фильтры.Count Then Exit Sub
        If АктивныйФильтр = индекс Then
            АктивныйФильтр = -1
            _фильтрСтрока1 = ""
            _фильтрСтрока2 = ""
            _фильтрAndOr = False
        Else
            АктивныйФильтр = индекс
            _фильтрСтрока1 = If(_фильтры(индекс).Строка1, "")
            _фильтрСтрока2 = If(_фильтры(индекс).Строка2, "")
            ' Every non-empty filter string must then occur in a block for that block to be shown.
            _фильтрAndOr = True
        End If
        ОбновитьПодсветкуКнопок()
        '...локальная переборка строк формы
        ОтчФормаListBox.Items.Clear()
        ОтчФормаListBoxHead.Items.Clear()
        ЗаполнениеОтчФормы()
    End Sub

    ' Перечитывает аргументы и фильтры формы, строит полосу кнопок заново и перезаполняет строки.
    Public Sub ПрименитьАргФ()
        ' Сбросили активные — содержимое скрипта могло поменяться
        АктивныйАргумент = -1
        АктивныйФильтр = -1
        ' Resets the active argument and filter, parses both lists again from ЗапросДляОтчФормы
        ' and refills locally. Nothing is sent to the server.
        _фильтрСтрока1 = ""
        _фильтрСтрока2 = ""
        _фильтрAndOr = False
        _аргументы = Nothing
        _фильтры = Nothing
        АргументыФильтры.ФоФиФормы(ЗапросДляОтчФормы, _аргументы, _фильтры)
        СоздатьПолосуКнопок()
        ОтчФормаListBox.Items.Clear()
        ОтчФормаListBoxHead.Items.Clear()
        ЗаполнениеОтчФормы()
    End Sub

    ' Применяет текущие настройки шрифта Отчётной Формы к обоим ListBox и подсказке
    Public Sub ПрименитьОформление()
        Dim шрифт = My.Settings.ШрифтОтчФормы
        Dim fh As Single = шрифт.Size
        Dim fn As String = шрифт.FontFamily.Name
        Dim новШрифт As New Font(fn, fh, FontStyle.Regular, GraphicsUnit.Point, 204)
        If ОтчФормаListBox IsNot Nothing Then ОтчФормаListBox.Font = новШрифт
        ' Header height follows the same rule as in ЗаполнениеОтчФормы: the size in points plus
        ' 10.
        If ОтчФормаListBoxHead IsNot Nothing Then
            ОтчФормаListBoxHead.Font = новШрифт
            ОтчФормаListBoxHead.Height = CInt(fh) + 10
            '...Заголовок перекрашиваем
            ОформитьЗаголовокФормы()
        End If
        If HelpLabel IsNot Nothing Then
            HelpLabel.Font = новШрифт
            ОформитьПодсказку()
        End If
    End Sub

    ' Подсказка с текстом получает цвета подсказки и отступы 6/2,
    ' пустая — обычные цвета и без отступов
    Private Sub ОформитьПодсказку()
        ' Hint colours and 6/2 padding apply only when the label has text. The label is then
        ' centred vertically in its parent.
        If HelpLabel Is Nothing Then Exit Sub
        If HelpLabel.Text IsNot Nothing AndAlso HelpLabel.Text.Trim.Length > 0 Then
            HelpLabel.BackColor = ЦветФонаПодсказки
            HelpLabel.ForeColor = ЦветТекстаПодсказки
            HelpLabel.Padding = New Padding(6, 2, 6, 2)
        Else
            HelpLabel.BackColor = Оформление.ЦветФона
            HelpLabel.ForeColor = Оформление.ЦветТекста
            HelpLabel.Padding = New Padding(0)
        End If
        '...Центрируем по вертикали
        If HelpLabel.Parent IsNot Nothing Then
            ' When the label is taller than its parent, vertical padding is dropped first.
            ' ReportPanel, its parent in the designer, is fixed at 25 pixels.
            If HelpLabel.Height > HelpLabel.Parent.ClientSize.Height Then
                If HelpLabel.Padding.Top > 0 Then
                    HelpLabel.Padding = New Padding(6, 0, 6, 0)
                End If
            End If
            ' Example: a parent 25 high and a label 17 high give Top 4; a taller label is pinned
            ' to 0.
            HelpLabel.Top = Math.Max(0, (HelpLabel.Parent.ClientSize.Height - HelpLabel.Height) \ 2)
        End If
    End Sub

    Private Sub HelpLabel_TextChanged(sender As Object, e As EventArgs) Handles HelpLabel.TextChanged
        ОформитьПодсказку()
    End Sub

    ' Цвет заголовка формы отличается когда он несёт функцию подсказки, а не просто шапки.
    ' Подсказка начинается с пробела.
    Private Sub ОформитьЗаголовокФормы()
        ' Only the first header item counts, and it must start with a space and contain text.
        If ОтчФормаListBoxHead Is Nothing Then Exit Sub
        Dim пустымиПробелами As Boolean = False
        If ОтчФормаListBoxHead.Items.Count > 0 Then
            Dim первая = Convert.ToString(ОтчФормаListBoxHead.Items(0))
            пустымиПробелами = (первая IsNot Nothing AndAlso
                                первая.StartsWith(" ") AndAlso
                                 первая.Trim.Length > 0)
        End If
        If пустымиПробелами Then
            ОтчФормаListBoxHead.BackColor = ЦветФонаПодсказки
            ОтчФормаListBoxHead.ForeColor = ЦветТекстаПодсказки
        Else
            ОтчФормаListBoxHead.BackColor = Оформление.ЦветПоля
            ОтчФормаListBoxHead.ForeColor = Оформление.ЦветТекстаПоля
        End If
    End Sub
    '...Обработчик Esc - закрытие Отчётной формы (кроме случая, когда курсор в строке поиска,
    'либо в строке состояния — там Esc возвращает фокус в список)
    Private Sub ESC_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview is on, so the form sees Esc before the focused control. Esc in a search field
        ' or the status line returns focus to the list instead of closing the form.
        If e.KeyCode = Keys.Escape AndAlso (ФокусВПанелиПоиска() OrElse ФокусВСтрокеСостояния()) Then
            If ОтчФормаListBox IsNot Nothing Then
                ОтчФормаListBox.Select()
                ОтчФормаListBox.Focus()
            End If
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    '...Глобальные сочетания клавиш формы — перехватываются в ProcessCmdKey,
    '   чтобы работали и когда фокус не в списке, а в полях поиска / строки состояния
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Ctrl+F4 — перенос текста формы в Редактор скриптов
        If keyData = (Keys.F4 Or Keys.Control) Then
            ПеренестиВРедактор()
            ' Returning True consumes the key, so neither the focused control nor the KeyDown
            ' handlers of the form see it.
            Return True
        End If

        ' Ctrl+Shift+D — показать геометрию формы (окно = клиент = панель)
        If keyData = (Keys.D Or Keys.Shift Or Keys.Control) Then
            ПоказатьГеометрию()
            Return True
        End If

        ' Ctrl+E — экспорт отчёта в Excel
        If keyData = (Keys.E Or Keys.Control) Then
            ЭкспортВExcel()
            Return True
        End If

        ' Ctrl+Shift+C — скопировать ссылку на текущий запрос в буфер обмена
        If keyData = (Keys.C Or Keys.Shift Or Keys.Control) Then
            КопироватьСсылку()
            Return True
        End If

        ' Сочетания по ячейке строки — только когда фокус в списке
        If ОтчФормаListBox IsNot Nothing AndAlso ОтчФормаListBox.Focused Then

            ' Ctrl+Enter — отбор по ячейке, Ctrl+C — копировать ячейку,
            ' Shift+F10 / Apps — меню выбора ячеек с клавиатуры
            If keyData = (Keys.Enter Or Keys.Control) Then
                ОтобратьПоЯчейке(True) : Return True
            ElseIf keyData = (Keys.C Or Keys.Control) Then
                КопироватьЯчейку(True) : Return True
            ElseIf keyData = (Keys.F10 Or Keys.Shift) OrElse keyData = Keys.Apps Then
                ПоказатьМенюСтрокиСКлавиатуры() : Return True
            End If
        End If

        ' Ctrl+Вниз / Ctrl+Вверх — следующая / предыдущая найденная строка
        If keyData = (Keys.Down Or Keys.Control) OrElse
           keyData = (Keys.Up Or Keys.Control) Then
            ' Stepping through hits needs search mode, a search string, and focus in a search
            ' field or the list. Otherwise the keys keep their usual meaning.
            If ПоискCheckBox.Checked AndAlso ЕстьСтрокаПоиска() AndAlso
               (ФокусВПанелиПоиска() OrElse (ОтчФормаListBox IsNot Nothing AndAlso ОтчФормаListBox.Focused)) Then
                ИскатьСтроку(keyData = (Keys.Down Or Keys.Control))
                Return True
            End If
        End If

        ' Ctrl+Del — очистить строки поиска
        If keyData = (Keys.Delete Or Keys.Control) AndAlso ФокусВПанелиПоиска() Then
            ОчиститьСтрокиПоиска()
            Return True
        End If

        ' Tab — переход в строку поиска (из листбокса) или во вторую строку поиска
        If keyData = Keys.Tab Then
            ' Tab cycles list → first field → second field, and Shift+Tab goes back. Elsewhere,
            ' Tab keeps its usual meaning.
            If ОтчФормаListBox IsNot Nothing AndAlso ОтчФормаListBox.Focused Then
                ПоискComboBox.Select()
                ПоискComboBox.Focus()
                Return True
            ElseIf ПоискComboBox.Focused Then
                ПоискComboBox2.Select()
                ПоискComboBox2.Focus()
                Return True
            End If
        End If
        ' Shift+Tab — из второго поля поиска в первое, из первого — в листбокс
        If keyData = (Keys.Tab Or Keys.Shift) Then
            If ПоискComboBox2.Focused Then
                ПоискComboBox.Select()
                ПоискComboBox.Focus()
                Return True
            ElseIf ПоискComboBox.Focused AndAlso ОтчФормаListBox IsNot Nothing Then
                ОтчФормаListBox.Select()
                ОтчФормаListBox.Focus()
                Return True
            End If
        End If

        ' Enter — упрстрока строки; если для текущей строки нет клавишной Enter — стандартная обработка списка
        If keyData = Keys.Return AndAlso ОтчФормаListBox IsNot Nothing AndAlso ОтчФормаListBox.Visible AndAlso ОтчФормаListBox.Focused Then
            If ОбработатьКлавишуУпрСтрок("Return") Then Return True
        End If

        ' Shift+Fn — упрстрока строки по сочетанию клавиш; иначе аргументы и фильтры-кнопки
        ' по их клавишам. Нет ни того, ни другого — стандартная обработка
        Dim iNum As Integer = 0
        ' Only F1–F9 are mapped: Shift+F10 is taken above by the row menu, and control lines know
        ' SHIFTF1 to SHIFTF9 only.
        Select Case keyData
            Case Keys.F1 Or Keys.Shift : iNum = 1
            Case Keys.F2 Or Keys.Shift : iNum = 2
            Case Keys.F3 Or Keys.Shift : iNum = 3
            Case Keys.F4 Or Keys.Shift : iNum = 4
            Case Keys.F5 Or Keys.Shift : iNum = 5
            Case Keys.F6 Or Keys.Shift : iNum = 6
            Case Keys.F7 Or Keys.Shift : iNum = 7
            Case Keys.F8 Or Keys.Shift : iNum = 8
            Case Keys.F9 Or Keys.Shift : iNum = 9
        End Select
        If iNum > 0 Then
            ' Control lines of the selected row win over argument and filter keys.
            If ОбработатьКлавишуУпрСтрок("SHIFTF" & iNum) Then Return True
            ' клавиши форм: аргументов и фильтров — тоглы
            If (_аргументы Is Nothing OrElse _аргументы.Count = 0) AndAlso
               (_фильтры Is Nothing OrElse _фильтры.Count = 0) Then
                ' With no arguments and no filters, the key keeps its usual meaning.
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
            Dim естьФильтр As Boolean = False
            ' A negative index means no argument or filter is bound to this key. естьФильтр tells
            ' which list the index belongs to.
            Dim idx As Integer = АргументыФильтры.НайтиПоShift(_аргументы, _фильтры, iNum, естьФильтр)
            If idx < 0 Then Return MyBase.ProcessCmdKey(msg, keyData)
            If Not естьФильтр Then ТоглАргумент(idx) Else ТоглФильтр(idx)
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' ПКМ - показать меню строки; Ctrl+ЛКМ - отбор по ячейке под курсором
    Private Sub Right_MouseButton(sender As Object, e As MouseEventArgs) Handles ОтчФормаListBox.MouseDown
        ' Ctrl with the left button puts the cell under the cursor into the search field.
        If e.Button = MouseButtons.Right Then
            ПоказатьМенюСтроки(e)
        ElseIf e.Button = MouseButtons.Left AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ОтборПоЯчейке(e)
        End If
    End Sub

    ' Контекстное меню строки ОтчФормы
    Private _менюСтроки As ContextMenuStrip
    ' Точка открытия меню: для мыши — курсор, для вызова с клавиатуры — начало выбранной строки
    Private _точкаМеню As System.Drawing.Point
    ''' <summary>
    ''' Remembered per opening, so the menu items know whether to take the cell at _точкаМеню or to
    ''' ask among the cells of the selected row.
    ''' </summary>
    Private _менюСКлавиатуры As Boolean = False

    Private Sub ПоказатьМенюСтроки(e As MouseEventArgs)
        _менюСКлавиатуры = False
        _точкаМеню = e.Location
        ПостроитьМенюСтроки()
        _менюСтроки.Show(ОтчФормаListBox, e.Location)
    End Sub

    '...меню строки с клавиатуры — открывается под выбранной строкой
    Private Sub ПоказатьМенюСтрокиСКлавиатуры()
        If ОтчФормаListBox Is Nothing OrElse Not ОтчФормаListBox.Visible Then Exit Sub
        ' Without a selected row the menu opens near the top-left corner; otherwise it opens just
        ' below the row.
        Dim точка = New System.Drawing.Point(8, 8)
        If ОтчФормаListBox.SelectedIndex >= 0 Then
            Dim rect = ОтчФормаListBox.GetItemRectangle(ОтчФормаListBox.SelectedIndex)
            точка = New System.Drawing.Point(8, rect.Bottom)
        End If
        _менюСКлавиатуры = True
        _точкаМеню = точка
        ПостроитьМенюСтроки()
        _менюСтроки.Show(ОтчФормаListBox, точка)
    End Sub

    Private Sub ПостроитьМенюСтроки()
        ' Built once and reused. Its handlers read _точкаМеню and _менюСКлавиатуры at click time.
        If _менюСтроки Is Nothing Then
            _менюСтроки = New ContextMenuStrip()
            Dim закрити As New ToolStripMenuItem("Закрыть форму")
            AddHandler закрити.Click, AddressOf МенюЗакрыть_Click
            Dim отборПоЯчейке As New ToolStripMenuItem("Отбор по значению ячейки")
            отборПоЯчейке.ShortcutKeyDisplayString = "Ctrl+Enter"
            AddHandler отборПоЯчейке.Click, AddressOf МенюОтборПоЯчейке_Click
            Dim копироватьЯчейку As New ToolStripMenuItem("Копировать значение ячейки")
            копироватьЯчейку.ShortcutKeyDisplayString = "Ctrl+C"
            AddHandler копироватьЯчейку.Click, AddressOf МенюКопироватьЯчейку_Click
            Dim копироватьСсылку As New ToolStripMenuItem("Копировать ссылку на форму")
            копироватьСсылку.ShortcutKeyDisplayString = "Ctrl+Shift+C"
            AddHandler копироватьСсылку.Click, AddressOf МенюКопироватьСсылку_Click
            _менюСтроки.Items.Add(закрити)
            _менюСтроки.Items.Add(New ToolStripSeparator())
            _менюСтроки.Items.Add(отборПоЯчейке)
            _менюСтроки.Items.Add(копироватьЯчейку)
            _менюСтроки.Items.Add(копироватьСсылку)
        End If
    End Sub

    Private Sub МенюЗакрыть_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub МенюКопироватьЯчейку_Click(sender As Object, e As EventArgs)
        КопироватьЯчейку(_менюСКлавиатуры)
    End Sub

    Private Sub МенюОтборПоЯчейке_Click(sender As Object, e As EventArgs)
        ОтобратьПоЯчейке(_менюСКлавиатуры)
    End Sub

    ' Копирование значения ячейки в буфер обмена.
    ' сКлавиатуры — ячейка выбирается из выбранной строки (при нескольких ячейках — через окно выбора).
    Private Sub КопироватьЯчейку(сКлавиатуры As Boolean)
        ' From the mouse, the cell is taken where the menu was opened, not where the cursor is
        ' now. An empty value copies nothing.
        Dim значение = If(сКлавиатуры, ВыбратьЯчейкуСтроки("Копировать значение ячейки"),
                                       ЗначениеЯчейки(_точкаМеню))
        If значение = "" Then Exit Sub
        Try
            Clipboard.SetText(значение)
            СообщитьВСтрокеСостояния("Скопировано: " & значение)
        Catch
            ' буфер может быть занят другим приложением — молча пропускаем
        End Try
    End Sub

    ' Отбор по значению ячейки.
    ' сКлавиатуры — ячейка выбирается из выбранной строки (при нескольких ячейках — через окно выбора)
    Private Sub ОтобратьПоЯчейке(сКлавиатуры As Boolean)
        Dim значение = If(сКлавиатуры, ВыбратьЯчейкуСтроки("Отбор по значению ячейки"),
                                       ЗначениеЯчейки(_точкаМеню))
        If значение <> "" Then ПрименитьОтбор(значение)
    End Sub

    Private Sub МенюКопироватьСсылку_Click(sender As Object, e As EventArgs)
        КопироватьСсылку()
    End Sub

    ' Копирование ссылки на форму: строка запроса в буфер обмена

    ' Ссылка на форму — строка запроса формы (ЗапросДляОтчФормы),
    ' при её отсутствии — строка запроса из ответа сервера. Может быть пустой.
    Friend Function СсылкаНаФорму() As String
        ' ЗапросДляОтчФормы grows with every answered question, so the copied link carries those
        ' answers.
        Dim запрос = If(ЗапросДляОтчФормы, "").Trim
        If запрос = "" Then запрос = If(_строкаЗапросаФормы, "").Trim
        Return запрос
    End Function

    Friend Sub КопироватьСсылку()
        Dim запрос = СсылкаНаФорму()
        If запрос = "" Then
            Уведомления.Показать("У этой формы нет строки запроса — копировать нечего. " &
                                 "Так бывает у форм из редактора скриптов и из форм на клиенте.",
                                 "Ссылка на форму", Уведомления.ВидУведомления.Внимание, 4000)
            Exit Sub
        End If
        Try
            Clipboard.SetText(запрос)
            СообщитьВСтрокеСостояния("Ссылка скопирована: " & запрос)
        Catch
            ' буфер может быть занят другим приложением — молча пропускаем
        End Try
    End Sub

    ' Сообщение в строке состояния формы, затем возврат к строке запроса
    Private WithEvents _таймерСостояния As System.Windows.Forms.Timer
    Private _прежнийТекстСостояния As String

    Private Sub СообщитьВСтрокеСостояния(текст As String)
        If _таймерСостояния Is Nothing Then
            _таймерСостояния = New System.Windows.Forms.Timer()
            _таймерСостояния.Interval = 2500
        End If
        ' The previous text is saved only when no message is showing. Quick successive messages
        ' therefore restore the request line, not an earlier message.
        If Not _таймерСостояния.Enabled Then _прежнийТекстСостояния = ТекстСтрокиСостояния()
        ПоказатьСтрокуЗапроса(текст)
        ' Restarting makes the 2.5 s countdown run from the latest message.
        _таймерСостояния.Stop()
        _таймерСостояния.Start()
    End Sub

    Private Sub ТаймерСостояния_Tick(sender As Object, e As EventArgs) Handles _таймерСостояния.Tick
        _таймерСостояния.Stop()
        ' The timer can tick while the form is closing.
        If Not Me.IsDisposed AndAlso Not Me.Disposing Then
            ПоказатьСтрокуЗапроса(If(_прежнийТекстСостояния, ""))
        End If
    End Sub

    Private Function ТекстСтрокиСостояния() As String
        If _строкаЗапросаСостояние IsNot Nothing Then
            Return If(_строкаЗапросаСостояние.Текст, "")
        End If
            Return If(ToolStripStatusLabel.Text, "")
    End Function

    ' Отбор по ячейке под курсором мыши (ЛКМ + Ctrl).
    ' Ячейка ограничена соседними колонками/штрихами; её содержимое подставляем в строку поиска.
    Private Sub ОтборПоЯчейке(e As MouseEventArgs)
        Dim значение = ЗначениеЯчейки(e.Location)
        If значение = "" Then Exit Sub
        ПрименитьОтбор(значение)
    End Sub

    ' Общая часть отбора: значение попадает в строку поиска.
    Private Sub ПрименитьОтбор(значение As String)
        ЗапомнитьСтрокуПоиска(значение)
        ПоискComboBox.Text = значение
    End Sub

    ' Выбор ячейки выбранной строки через окно выбора, если в строке больше 1 ячейки.
    ' Одна ячейка даётся сразу, без ячеек — пустая строка.
    Private Function ВыбратьЯчейкуСтроки(заголовок As String) As String
        If ОтчФормаListBox Is Nothing OrElse ОтчФормаListBox.SelectedIndex < 0 Then Return ""
        Dim строка As String = Convert.ToString(ОтчФормаListBox.Items(ОтчФормаListBox.SelectedIndex))
        Dim ячейки = ЯчейкиСтроки(строка)
        If ячейки.Count = 0 Then Return ""
        ' A single cell is returned without asking.
        If ячейки.Count = 1 Then Return ячейки(0)
        Using окно = New ВыборЯчейкиОкно(заголовок, ячейки)
            Оформление.ПрименитьКОкну(окно)
            If окно.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return окно.Выбранное
        End Using
    End Function

    ' Делим строку ListBox на ячейки по рамочным символам и двойным пробелам (колонки)
    ' Пустые подстроки пропускаются.
    Private Function ЯчейкиСтроки(строка As String) As List(Of String)
        ' Example: "│ 10 │ Касса  100 │" gives "10", "Касса", "100". Single spaces keep words
        ' together, so "Касса банка" stays one cell.
        Dim результат As New List(Of String)
        If String.IsNullOrEmpty(строка) Then Return результат
        ' Каждый рамочный символ замещаем на таб (для удобного разделения)
        Dim sb As New System.Text.StringBuilder(строка.Length)
        For Each ch In строка
            sb.Append(If(РамочныеСимволы.IndexOf(ch) >= 0, ControlChars.Tab, ch))
        Next
        For Each ячейка In sb.ToString().Split(New String() {vbTab, "  "}, StringSplitOptions.None)
            Dim v = ячейка.Trim()
            If v.Length > 0 Then результат.Add(v)
        Next
        Return результат
    End Function

    ' Содержимое ячейки строки ListBox'а, на которую указывает точка
    ' (между соседними рамочными символами / двойными пробелами)
    Private Function ЗначениеЯчейки(точка As Point) As String
        If ОтчФормаListBox Is Nothing OrElse ОтчФормаListBox.Items.Count = 0 Then Return ""
        ' IndexFromPoint returns -1 below the last item.
        Dim индекс As Integer = ОтчФормаListBox.IndexFromPoint(точка)
        If индекс < 0 OrElse индекс >= ОтчФормаListBox.Items.Count Then Return ""
        Dim строка As String = Convert.ToString(ОтчФормаListBox.Items(индекс))
        Return ЯчейкаПодКурсором(строка, ПозицияЗнакаПоX(точка.X))
    End Function

    ' Номер символа в строке под координатой X
    ' с учётом ширины символа шрифта списка и сдвига горизонтального скролла
    Private Function ПозицияЗнакаПоX(x As Integer) As Integer
        ' Assumes a fixed-width font: character = floor((x + scroll) / width). Example: width 7, x
        ' 50 and scroll 20 give character 10. A zero width gives position 0.
        Dim w As Double = ШиринаЗнакаСписка()
        If w <= 0 Then Return 0
        Dim вПрокрутка As Integer = 0
        Try
            вПрокрутка = GetScrollPos(ОтчФормаListBox.Handle, SB_HORZ)
        Catch
            'прокрутка недоступна — считаем от начала строки
            вПрокрутка = 0
        End Try
        Return CInt(Math.Floor((x + вПрокрутка) / w))
    End Function

    ' Средняя ширина символа шрифта списка по пробе из 20 знаков
    Private Function ШиринаЗнакаСписка() As Double
        Const ПРОБА As Integer = 20
        ' Measuring 20 zeros and dividing spreads the rounding, and NoPadding leaves out the side
        ' padding TextRenderer would otherwise add. Example: 140 pixels / 20 = 7.0.
        Return TextRenderer.MeasureText(New String("0"c, ПРОБА), ОтчФормаListBox.Font,
                                        New System.Drawing.Size(Integer.MaxValue, Integer.MaxValue),
                                        TextFormatFlags.NoPadding).Width / ПРОБА
    End Function

    ' Сдвиг горизонтальной прокрутки листбокса (в пикселях)
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetScrollPos(окно As IntPtr, полоса As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function SendMessage(окно As IntPtr, сообщение As Integer, wp As IntPtr, lp As IntPtr) As IntPtr
    End Function
    Private Const SB_HORZ As Integer = 0

    ' Ячейка строки под курсором: текст между соседними рамочными символами,
    ' с обрезкой пробелов. Если курсор на рамке — следующая за ней ячейка,
    ' если за последней рамкой — пустая строка.
    Private Function ЯчейкаПодКурсором(строка As String, поз As Integer) As String
        ' Positions beyond either end are clamped to the string. Example: in "│ 10 │ Касса  100
        ' │", a position on "К" returns "Касса". The left walk stops at the frame, the right walk
        ' at the double space.
        If строка Is Nothing OrElse строка.Length = 0 Then Return ""
        If поз < 0 Then поз = 0
        If поз > строка.Length - 1 Then поз = строка.Length - 1
        '...курсор на рамке — берём ячейку за ней
        Do While поз < строка.Length AndAlso РамочныеСимволы.IndexOf(строка(поз)) >= 0
            поз += 1
        Loop
        ' If only frame characters lie to the right of the position, there is no cell.
        If поз >= строка.Length Then Return ""
        '...влево — до рамки или двойного пробела
        Dim старт As Integer = поз
        ' Stops when the character before is a frame, or when the two characters before are both
        ' spaces.
        Do While старт > 0
            Dim ch As Char = строка(старт - 1)
            If РамочныеСимволы.IndexOf(ch) >= 0 OrElse
               (ch = " "c AndAlso старт >= 2 AndAlso строка(старт - 2) = " "c) Then Exit Do
            старт -= 1
        Loop
        '...вправо — до рамки или двойного пробела
        Dim конец As Integer = поз
        Do While конец < строка.Length - 1
            Dim ch As Char = строка(конец + 1)
            If РамочныеСимволы.IndexOf(ch) >= 0 OrElse
                ch = " "c AndAlso конец + 2 <= строка.Length - 1 AndAlso строка(конец + 2) = " "c Then Exit Do
            конец += 1
        Loop
        Return строка.Substring(старт, конец - старт + 1).Trim()
    End Function

    ' Масштаб формы колёсиком мыши с Ctrl (вверх — увеличить, вниз — уменьшить)
    Private Sub ОтчФорма_МасштабКолесом(sender As Object, e As MouseEventArgs) Handles ОтчФормаListBox.MouseWheel, Me.MouseWheel
        ' Ctrl with the wheel over the list or the form. Marking the event handled keeps the list
        ' from scrolling.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ИзменитьМасштабФормы(If(e.Delta > 0, 1, -1))
            Dim обработка = TryCast(e, HandledMouseEventArgs)
            If обработка IsNot Nothing Then обработка.Handled = True
        End If
    End Sub

    ' Увеличенный или уменьшенный шрифт формы
    Private Sub ИзменитьМасштабФормы(шаг As Integer)
        If ОтчФормаListBox Is Nothing OrElse ОтчФормаListBox.Font Is Nothing Then Exit Sub
        Dim старый = ОтчФормаListBox.Font
        Dim новРазмер As Single = старый.Size + шаг
        ' The size is clamped to 6–24 pt in steps of 1 and applies to this form only; settings are
        ' not written.
        If новРазмер < 6 Then новРазмер = 6
        If новРазмер > 24 Then новРазмер = 24
        If Math.Abs(новРазмер - старый.Size) < 0.01F Then Exit Sub
        Dim новШрифт As New Font(старый.FontFamily.Name, новРазмер, FontStyle.Regular, GraphicsUnit.Point, 204)
        ОтчФормаListBox.Font = новШрифт
        If ОтчФормаListBoxHead IsNot Nothing Then
            ОтчФормаListBoxHead.Font = новШрифт
            ОтчФормаListBoxHead.Height = CInt(новРазмер) + 10
        End If
        If HelpLabel IsNot Nothing Then HelpLabel.Font = новШрифт
        ОформитьПодсказку()
        ОформитьЗаголовокФормы()
    End Sub

    '...Закрытие Отчетной Формы
    Private Sub ОтчФорма_Closing(sender As Object, e As System.EventArgs) Handles Me.Closing
        '...Удаляем подписку на Устаревание списка и ИзменениеUPTI
        RemoveHandler ОтчПериод.Устарело, AddressOf ВозможноУстарело
        ' Mirrors the subscriptions made in Load.
        RemoveHandler Upti.ИзменилсяUPTI1, AddressOf Upti1_Изменился
        RemoveHandler Upti.ИзменилсяUPTI2, AddressOf Upti2_Изменился
    End Sub

    Private Sub ПоискButton_Click(sender As Object, e As EventArgs) Handles ПоискButton.Click
        '...добавляем строки поиска в поля со строками 
        ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
        ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
        ФильтрОтчФормы()
        '...ставим курсор и фокус на листбокс
        ОтчФормаListBox.Select()
        ОтчФормаListBox.Focus()
    End Sub

    Private Sub ЗапомнитьСтрокуПоиска(что As String)
        '...Добавляем строку поиска в глобальный список и в оба комбобокса
        If что <> "" Then
            ' Duplicates are skipped by exact text. Load reads the global list, so later forms
            ' offer these strings too.
            If Not ГлобДанные.СтрокиПоиска.Contains(что) Then ГлобДанные.СтрокиПоиска.Add(что)
            If Not ПоискComboBox.Items.Contains(что) Then ПоискComboBox.Items.Add(что)
            If Not ПоискComboBox2.Items.Contains(что) Then ПоискComboBox2.Items.Add(что)
        End If
    End Sub

    '...Кнопка переключения связки поиска И <-> ИЛИ
    Private Sub СвязкаButton_Click(sender As Object, e As EventArgs) Handles СвязкаButton.Click
        ' The choice is saved for new forms, and the hit counter restarts so stepping begins from
        ' the top.
        _связкаПоискаИ = Not _связкаПоискаИ
        СвязкаButton.Text = If(_связкаПоискаИ, "И", "ИЛИ")
        Settings.AddUpdateAppSettings("Связка поиска", If(_связкаПоискаИ, "И", "ИЛИ"))
        _номерНайденнойСтроки = 0
        ФильтрОтчФормы()
    End Sub

    '...очистка обеих строк поиска
    Private Sub ОчиститьСтрокиПоиска()
        ПоискComboBox.Text = ""
        ПоискComboBox2.Text = ""
        _номерНайденнойСтроки = 0
        ФильтрОтчФормы()
    End Sub

    Private Sub ОчиститьButton_Click(sender As Object, e As EventArgs) Handles ОчиститьButton.Click
        ОчиститьСтрокиПоиска()
        '...ставим курсор и фокус на листбокс 
        ОтчФормаListBox.Select()
        ОтчФормаListBox.Focus()
    End Sub

    '...учёт регистра 
    Private Sub РегистрCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles РегистрCheckBox.CheckedChanged
        ' Skips the change that Load itself makes.
        If _настройкаРегистра Then Exit Sub
        Settings.AddUpdateAppSettings("Учитывать регистр", If(РегистрCheckBox.Checked, "1", "0"))
        _номерНайденнойСтроки = 0
        '...Перефильтрация с новым учётом регистра
        ФильтрОтчФормы()
    End Sub

    ' Enter в строке поиска — строки запоминаются, фокус в список
    Private Sub ПоискComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ПоискComboBox.KeyDown, ПоискComboBox2.KeyDown
        ' TextChanged has already filtered the list, so Enter only stores the strings and moves
        ' focus. SuppressKeyPress keeps the combo box from also handling the key.
        If e.KeyCode <> Keys.Return Then Exit Sub
        ЗапомнитьСтрокуПоиска(ПоискComboBox.Text)
        ЗапомнитьСтрокуПоиска(ПоискComboBox2.Text)
        ОтчФормаListBox.Select()
        ОтчФормаListBox.Focus()
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Every keystroke refilters; in selection mode that rebuilds the whole list.
    ''' </summary>
    Private Sub ПоискComboBox_TextChanged(sender As Object, e As EventArgs) Handles ПоискComboBox.TextChanged,
                                                                                     ПоискComboBox2.TextChanged
        '...Сбрасываем нумерацию найденной строки
        If ПоискCheckBox.Checked Then _номерНайденнойСтроки = 0
        '...Применяем поиск / выборку
        ФильтрОтчФормы()
        '...Раскрашиваем кнопку поиска при наличии строки поиска
        If ЕстьСтрокаПоиска() Then
            ПоискButton.BackColor = System.Drawing.Color.Gold
        Else
            ПоискButton.BackColor = System.Drawing.Color.LightGray
        End If
    End Sub

    Private Sub ОбновитьПодсказкуКлавиш()
        If _надписьПоиска IsNot Nothing Then
            _надписьПоиска.Text = МодульФункций.ПодписьРежимаПоиска(ПоискCheckBox.Checked)
        End If
        If _подсказкаКлавиш IsNot Nothing Then
            _подсказкаКлавиш.Text = If(ПоискCheckBox.Checked,
                                       "Ctrl+↓ — далее, Ctrl+↑ — назад, Ctrl+Del — очистить",
                                       "Ctrl+Del — очистить")
        End If
    End Sub

    Private Sub ПоискCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles ПоискCheckBox.CheckedChanged
        ОбновитьПодсказкуКлавиш()
        If Not _настройкаПоиска Then
            Settings.AddUpdateAppSettings("Режим Поиска", CType(ПоискCheckBox.CheckState, String))
            If ПоискCheckBox.Checked Then
                ПоискCheckBox.Text = "Поиск"
            ElseIf Not ПоискCheckBox.Checked Then
                ПоискCheckBox.Text = "Выборка"
            End If
            '...Сбрасываем нумерацию найденной строки
            _номерНайденнойСтроки = 0
            If ОтчФормаListBox Is Nothing OrElse ОтчФормаListBoxHead Is Nothing Then Exit Sub
            ' If nothing has been parsed yet, only the label and the saved setting change.
            If _a Is Nothing OrElse _a.GetUpperBound(0) < 1 Then Exit Sub
            ОчиститьСтатусПоиска()
            ' Entering search mode refills in full, because selection mode may have removed lines.
            ' When leaving it, ФильтрОтчФормы rebuilds the filtered list.
            If ПоискCheckBox.Checked Then
                ОтчФормаListBox.Items.Clear()
                ОтчФормаListBoxHead.Items.Clear()
                ЗаполнениеОтчФормы()
            End If
            ФильтрОтчФормы()
        End If
    End Sub

    ' Поиск или выборка по строкам поиска
    Private Sub ФильтрОтчФормы()
        ' Search mode moves the selection over a full list; selection mode rebuilds the list from
        ' _a.
        If _a Is Nothing OrElse _a.GetUpperBound(0) < 1 Then Exit Sub
        If ПоискCheckBox.Checked Then
            ИскатьСтроку()
            Exit Sub
        End If
        If Not ПоискCheckBox.Checked Then
            ОтчФормаListBox.Items.Clear()
            ОтчФормаListBoxHead.Items.Clear()
            ЗаполнениеОтчФормы()
            ' Row 0, the header line, is always listed, so one row or fewer means nothing matched.
            If ЕстьСтрокаПоиска() AndAlso ОтчФормаListBox.Items.Count <= 1 Then
                ПоказатьНеНайдено()
            Else
                ОчиститьСтатусПоиска()
            End If
        End If
    End Sub

    ' Поиск по строке: вниз — от последней найденной строки вперёд, вверх — от выделенной назад, по кольцу
    Private Sub ИскатьСтроку(Optional вниз As Boolean = True)
        ' All rows, header included, are candidates.
        Dim всего As Integer = ОтчФормаListBox.Items.Count
        If всего = 0 Then Exit Sub
        If Not ЕстьСтрокаПоиска() Then
            ОчиститьСтатусПоиска()
            Exit Sub
        End If
        Dim шаг As Integer = If(вниз, 1, -1)
        Dim старт As Integer
        ' _номерНайденнойСтроки is the 1-based number of the last hit or selection, which is also
        ' the 0-based index of the row after it. Example: a last hit at index 4 stores 5, so the
        ' next search starts at 5. Upward searches start one row above the selection.
        If вниз Then
            '...Стартовый индекс — номерНайденнойСтроки (нумерация с 1)
            старт = _номерНайденнойСтроки
            ' After a hit on the last row the counter equals the item count, and the search wraps
            ' to 0.
            If старт < 0 OrElse старт >= всего Then старт = 0
        Else
            старт = ОтчФормаListBox.SelectedIndex - 1
            If старт < 0 Then старт = всего - 1
        End If
        For k As Integer = 0 To всего - 1
            ' VB Mod keeps the sign of the dividend, hence the added всего. Example: всего 10,
            ' старт 0, k 1, шаг -1 give ((-1 Mod 10) + 10) Mod 10 = 9.
            Dim индекс As Integer = ((старт + шаг * k) Mod всего + всего) Mod всего
            If ПодходитПоиску(ОтчФормаListBox.Items(индекс).ToString()) Then
                ОтчФормаListBox.SetSelected(индекс, True)
                ' Stored 1-based so that the next downward search starts after this hit.
                _номерНайденнойСтроки = индекс + 1
                ПоказатьСтрокуПоЦентру(индекс)
                ОчиститьСтатусПоиска()
                Exit Sub
            End If
        Next
        ПоказатьНеНайдено()
    End Sub

    ' Выделенная строка — по центру окна, насколько возможно
    Private Sub ПоказатьСтрокуПоЦентру(индекс As Integer)
        Dim его As Integer = ОтчФормаListBox.ItemHeight
        If его <= 0 Then Exit Sub
        ' Example: 300 pixels high with 15-pixel items shows 20 rows, so the top row is index −
        ' 10. With 2 or fewer visible rows the list is left as it is.
        Dim видимых As Integer = ОтчФормаListBox.ClientSize.Height \ его
        If видимых <= 2 Then Exit Sub
        Dim верх As Integer = индекс - видимых \ 2
        If верх < 0 Then верх = 0
        ОтчФормаListBox.TopIndex = верх
    End Sub

    Private Sub ПоказатьНеНайдено()
        СтатусПоискаToolStripStatusLabel.Text = "Строка не найдена"
        If ПоискComboBox.Text <> "" Then ПоискComboBox.BackColor = Color.LightPink
        If ПоискComboBox2.Text <> "" Then ПоискComboBox2.BackColor = Color.LightPink
    End Sub

    Protected Sub ОчиститьСтатусПоиска()
        СтатусПоискаToolStripStatusLabel.Text = ""
        ПоискComboBox.BackColor = Оформление.ЦветПоля
        ПоискComboBox2.BackColor = Оформление.ЦветПоля
    End Sub

    ' Проверяем находится ли курсор в строках поиска
    Protected Function ФокусВПанелиПоиска() As Boolean
        Return (ПоискComboBox IsNot Nothing AndAlso ПоискComboBox.Focused) OrElse
               (ПоискComboBox2 IsNot Nothing AndAlso ПоискComboBox2.Focused)
    End Function

    ' Проверяем находится ли курсор в строке состояния формы
    Protected Function ФокусВСтрокеСостояния() As Boolean
        Return _строкаЗапросаСостояние IsNot Nothing AndAlso _строкаЗапросаСостояние.ВФокусе
    End Function

    ' Пишем в строку состояния формы
    Protected Sub ПоказатьСтрокуЗапроса(текст As String)
        If _строкаЗапросаСостояние IsNot Nothing Then
            _строкаЗапросаСостояние.Текст = текст
        Else
            ToolStripStatusLabel.Text = текст
        End If
    End Sub

    '...Пробел пересчитывает устаревшую форму или закрывает форму после перезапуска сервера
    Private Sub Space_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If ФокусВПанелиПоиска() OrElse ФокусВСтрокеСостояния() Then Exit Sub
        If e.KeyCode = Keys.Space Then
            ' The colours double as state. Gold marks stale data or a changed period, and Space
            ' recounts. Aqua marks a server restart, and Space closes. Load also sets Gold before
            ' the first answer arrives; ПересчитатьСервер then returns without doing anything,
            ' because _парамЗапроса is still Nothing.
            If Обновить.BackColor = Color.Gold Then
                ПересчитатьСервер()
            ElseIf Обновить.BackColor = Color.Aqua Then
                Me.Close()
            End If
        End If
    End Sub

    '...Пересчёт формы на сервере: открывается новая форма с тем же запросом, текущая закрывается
    Public Function ПересчитатьСервер() As ОтчФорма
        '...Пересчитываются только собственно ОтчФормы (не наследники) с R-запросом
        If Me.GetType IsNot GetType(ОтчФорма) Then Return Me
        ' Derived forms, forms without an answer yet, and requests not starting with "R" are not
        ' recounted; Me is returned for them.
        If _парамЗапроса Is Nothing Then Return Me
        If ЗапросДляОтчФормы Is Nothing OrElse Not ЗапросДляОтчФормы.TrimStart().StartsWith("R") Then Return Me

        '...Запоминаем состояния дочерних форм Главной формы (чтобы свернутые не разворачивались)
        Dim состояния = Main.СостоянияДочерних()
            ' The new form receives the request with its answers, the context, the selected row,
            ' the active argument and both search strings. The active filter is not carried over.
            Dim отчФорма_2 = New ОтчФорма() With {.ЗапросДляОтчФормы = ЗапросДляОтчФормы,
                                                   .КонтекстОперации = КонтекстОперации,
                                                   .MdiParent = Main,
                                                   .Text = _строкаЗапросаФормы & ";" & _имяФайлаЗапроса & ";" & ОтчФормаListBox.SelectedIndex.ToString,
                                                   .ВыделеннаяСтрока = ОтчФормаListBox.SelectedIndex,
                                                   .АктивныйАргумент = АктивныйАргумент,
                                                   .НаследуемаяСтрокаПоиска = ПоискComboBox.Text,
                                                   .НаследуемаяСтрокаПоиска2 = ПоискComboBox2.Text}

        '...Наследуем границы предшествующей формы (чтобы форма не скакала в размерах).
        Dim ws = Me.WindowState
        ' RestoreBounds is used when the form is maximized or minimized, so the new form gets the
        ' normal-state rectangle.
        Dim границы = If(ws = FormWindowState.Normal, Me.Bounds, Me.RestoreBounds)
            отчФорма_2.StartPosition = FormStartPosition.Manual
            отчФорма_2.WindowState = ws
            отчФорма_2.НаследуемыеГраницы = границы
            отчФорма_2.Show()

            Me.Close() '...предшествующая форма закрывается
        Main.ВосстановитьСостоянияДочерних(состояния)

        '...Подстраховка: WindowState мог быть перебит при первом показе (AutoScaleMode.Font)
        If Not отчФорма_2.IsDisposed Then
            If отчФорма_2.WindowState <> ws Then отчФорма_2.WindowState = ws
            If ws = FormWindowState.Normal Then отчФорма_2.Bounds = границы
        End If
        Return отчФорма_2
    End Function

    ' --- Устаревание списка ОтчФормы ---
    Private _данныеУстарели As Boolean
    Public ReadOnly Property ДанныеУстарели As Boolean
        Get
            Return _данныеУстарели
        End Get
    End Property

    ' Форма в данный момент активное дочернее окно
    Private Function ЭтоПереднееОкно() As Boolean
        Return MdiParent IsNot Nothing AndAlso MdiParent.ActiveMdiChild Is Me
    End Function

    ' Помечаем форму как устаревшую, но список не пересчитываем — пересчёт по Пробелу.
    ' В режиме автообновления (РежимАвтообновления = 1) переднее окно не помечается.
    Private Sub Upti1_Изменился(Upti1 As String)
        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub
        If ГлобДанные.РежимАвтообновления = 1 AndAlso ЭтоПереднееОкно() Then Exit Sub
        If Upti1 <> "" Then
            _данныеУстарели = True
            Обновить.Text = "Возможно устарело"
            Обновить.BackColor = Color.Gold
        Else
            Обновить.Text = "Сервер не обслуживает каталог обмена"
            Обновить.BackColor = Color.Red
        End If
    End Sub

    ' UPTI2 (метка перезапуска сервера) — помечаем форму бирюзовым, Пробел её закроет
    Private Sub Upti2_Изменился(Upti2 As String)
        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub
        If Upti2 <> "" Then
            Обновить.Text = "Сервер был перезагружен. Перерегистрируйтесь."
            Обновить.BackColor = System.Drawing.Color.Aqua
        Else
            Обновить.Text = "Сервер не обслуживает каталог обмена"
            Обновить.BackColor = Color.Red
        End If
    End Sub

    ' Помечаем форму жёлтой из-за смены периода
    Private Sub ВозможноУстарело()
        Обновить.Text = "Период изменен"
        Обновить.BackColor = System.Drawing.Color.Gold
    End Sub

   '...Запускаем работу таймера обновления при любой клавише в списке Отчётной Формы
    Private Sub ЛюбаяКлавиша_ОтчФорма(sender As Object, e As KeyEventArgs) Handles ОтчФормаListBox.KeyDown
        МодульФункций.UptiTimerControl()
    End Sub

    Private Sub ВыделеннаяСтрока_ОтчФормаListBox(sender As Object, e As EventArgs) Handles ОтчФормаListBox.SelectedIndexChanged
        ' Title format is "@request;answer file;selected index", the same as АнализОтвета sets
        ' with index 0. Keeping _номерНайденнойСтроки in step lets Ctrl+Down continue from the
        ' cursor.
        Me.Text = "@" & _строкаЗапросаФормы & ";" & _имяФайлаЗапроса & ";" & ОтчФормаListBox.SelectedIndex.ToString
        '...Нумеруем выделение ListBox
        _номерНайденнойСтроки = ОтчФормаListBox.SelectedIndex + 1
    End Sub

    '=========================Геометрия окна (Ctrl+Shift+D) =========================
    Private Sub ПоказатьГеометрию()
        Dim sb As New System.Text.StringBuilder()
        ' Names are padded to 28 characters, and Nothing is printed as "—".
        Dim fm As Action(Of String, Object) =
            Sub(имя As String, значение As Object)
                sb.AppendLine(имя.PadRight(28) & If(значение, "—").ToString())
            End Sub

        '...Разрешение и рабочие области
        Using g As Drawing.Graphics = Me.CreateGraphics()
            fm("DPI экрана", g.DpiX & " x " & g.DpiY)
        End Using
        fm("Экран", Screen.FromControl(Me).Bounds)
        fm("Рабочая область экрана", Screen.FromControl(Me).WorkingArea)
        sb.AppendLine()

        '...Главное MDI-окно
        fm("Главное окно состояние", Main.WindowState)
        fm("Главное окно размер", Main.Size)
        fm("Рабочая область MDI", If(Main.РабочаяОбластьMDI = Size.Empty, "—", CObj(Main.РабочаяОбластьMDI)))
        sb.AppendLine()

        '...Сама форма
        fm("ОтчФорма состояние", Me.WindowState)
        fm("ОтчФорма размер", Me.Size)
        fm("ОтчФорма клиент", Me.ClientSize)
        fm("ОтчФорма DisplayRectangle", Me.DisplayRectangle)
        fm("AutoScaleDimensions", Me.AutoScaleDimensions)
        fm("CurrentAutoScale (факт)", Me.CurrentAutoScaleDimensions)
        fm("Шрифт формы", Me.Font.Name & " " & Me.Font.Size & "pt")
        sb.AppendLine()

        '...Дерево панелей: ГлавПанель, полоса кнопок
        fm("ГлавПанель Bounds", ГлавПанельОтчФормы.Bounds)
        fm("ГлавПанель Dock/Anchor", Me.ГлавПанельОтчФормы.Dock & " / " & Me.ГлавПанельОтчФормы.Anchor)
        fm("Полоса кнопок", If(Me._полосаКнопок Is Nothing, "нет", CObj(Me._полосаКнопок.Bounds)))
        fm("Panel1 Bounds", Me.Panel1.Bounds)
        fm("ReportPanel Bounds", Me.ReportPanel.Bounds)
        fm("StatusStrip Bounds", Me.ОтчФормаStatusStrip.Bounds)
        sb.AppendLine()

        '...ListBox
        If Me.ОтчФормаListBox IsNot Nothing Then
            fm("ListBox Bounds", Me.ОтчФормаListBox.Bounds)
            fm("ListBox Dock", Me.ОтчФормаListBox.Dock)
            fm("ListBox родитель", If(Me.ОтчФормаListBox.Parent Is Nothing, "нет", Me.ОтчФормаListBox.Parent.Name))
            fm("ListBox строк", Me.ОтчФормаListBox.Items.Count)
            fm("ListBox HorizExtent", Me.ОтчФормаListBox.HorizontalExtent)
            fm("ListBox шрифт", Me.ОтчФормаListBox.Font.Name & " " & Me.ОтчФормаListBox.Font.Size & "pt")
        End If
        fm("Шрифт отчёта (настройка)", My.Settings.ШрифтОтчФормы.Name & " " & My.Settings.ШрифтОтчФормы.Size & "pt")

        Try
            Clipboard.SetText(sb.ToString())
            MsgBox(sb.ToString() & vbCrLf & "(скопировано в буфер обмена)", MsgBoxStyle.Information, "Геометрия окна")
        Catch
            MsgBox(sb.ToString(), MsgBoxStyle.Information, "Геометрия окна")
        End Try
    End Sub

    ' Строки Отчётной Формы для экспорта и переноса в редактор
    Public Function СтрокиДляЭкспорта() As List(Of String)
        Dim результат As New List(Of String)
        ' Exports what the list shows now, after selection and filter, header line included.
        For Each o In Me.ОтчФормаListBox.Items
            результат.Add(o.ToString())
        Next
        Return результат
    End Function

End Class
