Imports System.IO
Imports System.Threading

''' <summary>
''' Обмен с Сервером через файлы каталога обмена и общие мелочи окон: панель поиска,
''' месяцы, команды запуска на клиенте, год базы по каталогу.
''' </summary>
Public Module МодульФункций

    ''' <summary>Кодировка файлов обмена (IN, REQ, OUT).</summary>
    Private ReadOnly Кодировка866 As System.Text.Encoding = System.Text.Encoding.GetEncoding(866)

    ''' <summary>
    ''' Номер последнего имени запроса GT####. Начинается со случайного, чтобы Клиенты на одном каталоге
    ''' обмена реже сталкивались именами; занятость имени проверяется по файлам каталога.
    ''' </summary>
    Private _номерЗапроса As Integer = New Random().Next(10000)
    Private ReadOnly _замокИмён As New Object

    ''' <summary>Ответы, оставленные в каталоге обмена (флаг False); их стирает ПочиститьОтветы.</summary>
    Private ReadOnly _оставленныеОтветы As New List(Of String)

    ''' <summary>Шаг опроса каталога пробой связи (мс).</summary>
    Private Const ШагПробыМс As Integer = 50

#Region "Запрос — ответ"

    ''' <summary>
    ''' Отправляет запрос Серверу и ждёт ответа. Элемент 0 — заголовок «запрос;имя файла OUT», за ним строки ответа.
    ''' Только заголовок — запрос ушёл, но ответа нет (его можно дождаться по имени OUT);
    ''' заголовок с пустым именем — запрос не отправлен.
    ''' </summary>
    ''' <param name="флаг">True — стереть файл OUT после чтения; False — оставить его окну, которое сотрёт его при закрытии.</param>
    ''' <param name="вход">Данные входа для запроса I: логин, пароль и каталог обмена ещё не в ГлобДанные.</param>
    Function Запрос_Ответ(запрос As String, флаг As Boolean, Optional контекст As String = "", Optional арг1 As String = "", Optional арг2 As String = "", Optional вход As ПроверяемыйВход = Nothing) As List(Of String)
        Return Обмен(запрос, Nothing, флаг, контекст, арг1, арг2, вход)
    End Function

    ''' <summary>
    ''' Запрос с телом (текст скрипта формы): тело уходит в файл REQ до появления IN. Ответ — как у Запрос_Ответ.
    ''' </summary>
    Function Запрос_Ответ_Многочастный(запрос As String, тело As List(Of String), Optional контекст As String = "", Optional арг1 As String = "", Optional арг2 As String = "") As List(Of String)
        Return Обмен(запрос, тело, True, контекст, арг1, арг2, Nothing)
    End Function

    ''' <summary>Запрос не отправлен: в заголовке (элемент 0) после последней «;» нет имени файла ответа.</summary>
    Function ЗапросНеОтправлен(ответ As List(Of String)) As Boolean
        If ответ Is Nothing OrElse ответ.Count = 0 Then Return True
        Dim заголовок As String = If(ответ(0), "")
        Dim позиция As Integer = заголовок.LastIndexOf(";"c)
        Return позиция < 0 OrElse заголовок.Substring(позиция + 1).Trim() = ""
    End Function

    Private Function Обмен(запрос As String, тело As List(Of String), флаг As Boolean, контекст As String,
                           арг1 As String, арг2 As String, вход As ПроверяемыйВход) As List(Of String)
        Dim строки() As String = If(запрос, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        ' The echo is the first request line as sent, without the prefix. A ";" would break the
        ' header split, so it becomes ",".
        Dim эхо As String = строки(0).Replace(";"c, ","c)
        ЗапросыКСерверуФорма.ЗаписатьВЖурнал(запрос)

        Dim каталог As String = If(вход IsNot Nothing, вход.КатОбмена, ГлобДанные.КатОбмена)
        Dim файлIN As String
        Try
            If String.IsNullOrEmpty(каталог) OrElse Not Directory.Exists(каталог) Then Throw New DirectoryNotFoundException(каталог)
            файлIN = ОтправитьЗапрос(каталог, строки, тело, контекст, арг1, арг2, вход)
        Catch ошибка As Exception
            Return New List(Of String) From {эхо & ";"}
        End Try

        Dim файлOUT As String = Path.ChangeExtension(файлIN, "OUT")
        Dim заголовок As String = эхо & ";" & Path.GetFileName(файлOUT)
        Select Case ОжиданиеОбмена.ЖдатьОтветаСервера(файлIN, файлOUT, запрос)
            Case ОжиданиеОбмена.ИтогОжидания.Получен
                Dim ответ As New List(Of String) From {заголовок}
                Try
                    For Each строка As String In File.ReadAllLines(файлOUT, Кодировка866)
                        ответ.Add(строка.Replace(ChrW(16), "►").Replace(ChrW(17), "◄"))
                    Next
                Catch ошибка As IOException
                    ' Unreadable now: reported as unanswered, so the caller can await the file.
                    Return New List(Of String) From {заголовок}
                End Try
                If флаг Then
                    Try
                        File.Delete(файлOUT)
                    Catch
                    End Try
                Else
                    SyncLock _оставленныеОтветы
                        _оставленныеОтветы.Add(файлOUT)
                    End SyncLock
                End If
                Return ответ
            Case ОжиданиеОбмена.ИтогОжидания.Прервано
                ' The wait deleted IN. With neither ANS nor OUT the Server never took it: not sent.
                If Not File.Exists(Path.ChangeExtension(файлIN, "ANS")) AndAlso Not File.Exists(файлOUT) Then
                    Try
                        File.Delete(Path.ChangeExtension(файлIN, "REQ"))
                    Catch
                    End Try
                    Return New List(Of String) From {эхо & ";"}
                End If
                Return New List(Of String) From {заголовок}
            Case Else
                ' No answer in time: IN stays, and the header lets the caller await a late result.
                Return New List(Of String) From {заголовок}
        End Select
    End Function

    ''' <summary>
    ''' Пишет запрос в каталог обмена: &lt;B&gt;.TMP в cp866, затем переименование в &lt;B&gt;.IN (тело — в &lt;B&gt;.REQ до того).
    ''' Строка 1 — префикс и первая строка запроса, далее остальные строки, затем #CT, #A1, #A2, если не пусты.
    ''' Возвращает полное имя файла IN.
    ''' </summary>
    Private Function ОтправитьЗапрос(каталог As String, строки() As String, тело As List(Of String), контекст As String,
                                     арг1 As String, арг2 As String, вход As ПроверяемыйВход) As String
        Dim текст As New List(Of String)(строки)
        текст(0) = CStr(Префикс.ПрефиксЗапр(вход)) & текст(0)
        If Not String.IsNullOrEmpty(контекст) Then текст.Add("#CT " & контекст)
        If Not String.IsNullOrEmpty(арг1) Then текст.Add("#A1 " & арг1)
        If Not String.IsNullOrEmpty(арг2) Then текст.Add("#A2 " & арг2)

        ' The IN layout above and the base-name scheme are FREE in the protocol; these follow its
        ' suggestion. Base names: "GT" + 4 digits, the first free one in the
        ' directory. The TMP file is created with CreateNew, so two Clients never claim one name.
        For попытка As Integer = 1 To 10000
            Dim база As String
            SyncLock _замокИмён
                _номерЗапроса = (_номерЗапроса + 1) Mod 10000
                база = каталог & "GT" & _номерЗапроса.ToString("0000")
            End SyncLock
            If File.Exists(база & ".IN") OrElse File.Exists(база & ".ANS") OrElse File.Exists(база & ".OUT") OrElse File.Exists(база & ".REQ") Then Continue For
            Dim поток As FileStream
            Try
                поток = New FileStream(база & ".TMP", FileMode.CreateNew)
            Catch ошибка As IOException When File.Exists(база & ".TMP")
                Continue For
            End Try
            Using писатель As New StreamWriter(поток, Кодировка866) With {.NewLine = vbCrLf}
                For Each строка As String In текст
                    писатель.WriteLine(строка)
                Next
            End Using
            If тело IsNot Nothing Then File.WriteAllText(база & ".REQ", String.Join(vbCrLf, тело) & vbCrLf, Кодировка866)
            File.Move(база & ".TMP", база & ".IN")
            Return база & ".IN"
        Next
        Throw New IOException("В каталоге обмена нет свободного имени запроса.")
    End Function

    ''' <summary>При выходе стирает оставленные ответы и файлы незавершённых запросов.</summary>
    Sub ПочиститьОтветы()
        Dim файлы() As String
        SyncLock _оставленныеОтветы
            файлы = _оставленныеОтветы.ToArray()
            _оставленныеОтветы.Clear()
        End SyncLock
        For Each файл As String In файлы
            Try
                If File.Exists(файл) Then File.Delete(файл)
            Catch
            End Try
        Next
        ОжиданиеОбмена.ЗабытьНезавершённые()
    End Sub

#End Region

#Region "Ошибки Сервера"

    ''' <summary>Текст строки «E-NN текст» для Пользователя; другой текст — как есть.</summary>
    Function ТекстОшибкиСервера(ответ As String) As String
        Dim строка As String = If(ответ, "").Trim()
        If Not строка.StartsWith("E-", StringComparison.Ordinal) Then Return строка
        Dim пробел As Integer = строка.IndexOf(" "c)
        Dim код As String = If(пробел < 0, строка, строка.Substring(0, пробел))
        Dim текст As String = If(пробел < 0, "", строка.Substring(пробел + 1).Trim())
        If текст = "" Then текст = ОписаниеКода(код)
        If текст = "" Then текст = "Сервер отклонил запрос"
        Return текст & " (" & код & ")"
    End Function

    ''' <summary>Подсказка к ответу «E-NN…» по коду ошибки; "" — подсказки нет.</summary>
    Function ПодсказкаКОшибке(ответ As String) As String
        Dim строка As String = If(ответ, "").Trim()
        If строка.Length < 4 OrElse Not строка.StartsWith("E-", StringComparison.Ordinal) Then Return ""
        Return ОписаниеКода(строка.Substring(0, 4))
    End Function

    ' The Server fixes only E-03 and E-06; the other codes follow the protocol's suggestion.
    Private Function ОписаниеКода(код As String) As String
        Select Case код
            Case "E-01" : Return "Сервер не понял запрос."
            Case "E-02" : Return "На Сервере нет такой записи."
            Case "E-03" : Return "Серверу неизвестно такое имя или пароль."
            Case "E-04" : Return "Неверное значение в запросе."
            Case "E-05" : Return "Дата вне года базы."
            Case "E-07" : Return "Время клиента не синхронизировано с Сервером."
            Case Else : Return ""
        End Select
    End Function

#End Region

#Region "Год базы по каталогу обмена"

    ''' <summary>Год базы, заданный Пользователем для этого каталога обмена; 0 — не задан.</summary>
    Function ПрочитатьГодБазы(каталогОбмена As String) As Integer
        Dim год As Integer = 0
        For Each запись As String In If(My.Settings.ГодыБаз, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            ' One entry per line: "<directory>|<year>".
            Dim черта As Integer = запись.LastIndexOf("|"c)
            If черта > 0 AndAlso String.Equals(запись.Substring(0, черта), КлючКаталога(каталогОбмена), StringComparison.OrdinalIgnoreCase) Then
                Integer.TryParse(запись.Substring(черта + 1), год)
            End If
        Next
        Return год
    End Function

    ''' <summary>Запоминает год базы для каталога обмена (My.Settings.ГодыБаз).</summary>
    Sub ЗапомнитьГодБазы(каталогОбмена As String, год As Integer)
        Dim ключ As String = КлючКаталога(каталогОбмена)
        Dim записи As New List(Of String)(If(My.Settings.ГодыБаз, "").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
        записи.RemoveAll(Function(з) з.StartsWith(ключ & "|", StringComparison.OrdinalIgnoreCase))
        записи.Add(ключ & "|" & год.ToString())
        My.Settings.ГодыБаз = String.Join(vbLf, записи)
        My.Settings.Save()
    End Sub

    ' The directory is compared without its final separator, so "X\" and "X" are one directory.
    Private Function КлючКаталога(каталог As String) As String
        Return If(каталог, "").Trim().TrimEnd("\"c, "/"c)
    End Function

#End Region

#Region "Проба связи"

    ''' <summary>
    ''' Пробный запрос «E 1» в каталог обмена, без плашки и сообщений (выполняется в задаче):
    ''' ждёт ответа не дольше таймаута и сообщает, что увидел. Не забранный запрос снимается.
    ''' </summary>
    Function ПробаСвязи(таймаутСекунд As Integer) As РезультатПробы
        Dim каталог As String = ГлобДанные.КатОбмена
        Dim часы As Stopwatch = Stopwatch.StartNew()
        Dim файлIN As String
        Try
            If String.IsNullOrEmpty(каталог) OrElse Not Directory.Exists(каталог) Then
                Return New РезультатПробы With {.Состояние = СостояниеСвязи.НетКаталога, .Текст = ""}
            End If
            файлIN = ОтправитьЗапрос(каталог, New String() {"E 1"}, Nothing, "", "", "", Nothing)
        Catch ошибка As Exception
            Return New РезультатПробы With {.Состояние = СостояниеСвязи.НетКаталога, .Текст = ошибка.Message}
        End Try

        Dim файлOUT As String = Path.ChangeExtension(файлIN, "OUT")
        Do
            If File.Exists(файлOUT) Then
                Dim первая As String = ""
                Try
                    Dim строки() As String = File.ReadAllLines(файлOUT, Кодировка866)
                    If строки.Length > 0 Then первая = строки(0).Trim()
                    File.Delete(файлOUT)
                Catch
                End Try
                Dim ошибка As Boolean = первая.StartsWith("E-", StringComparison.Ordinal)
                Return New РезультатПробы With {
                    .Состояние = If(ошибка, СостояниеСвязи.ОтветилОшибкой, СостояниеСвязи.Отвечает),
                    .Секунд = часы.Elapsed.TotalSeconds,
                    .Текст = If(ошибка, ТекстОшибкиСервера(первая), первая)}
            End If
            If часы.ElapsedMilliseconds > таймаутСекунд * 1000L Then Exit Do
            Thread.Sleep(ШагПробыМс)
        Loop

        ' IN still lying means the request was never taken: it is withdrawn, and a foreign ANS
        ' beside it means the Server was busy with another request.
        If File.Exists(файлIN) Then
            Dim занят As Boolean = ОжиданиеОбмена.ЕстьЧужойОтвет(каталог, Path.ChangeExtension(файлIN, "ANS"))
            Try
                File.Delete(файлIN)
            Catch
            End Try
            Return New РезультатПробы With {.Состояние = If(занят, СостояниеСвязи.СерверЗанят, СостояниеСвязи.НеЗабран),
                                            .Секунд = часы.Elapsed.TotalSeconds, .Текст = ""}
        End If
        ' A late answer to the probe is nobody's: it is removed on exit with the kept answers.
        SyncLock _оставленныеОтветы
            _оставленныеОтветы.Add(файлOUT)
        End SyncLock
        Return New РезультатПробы With {.Состояние = СостояниеСвязи.НетОтвета, .Секунд = часы.Elapsed.TotalSeconds, .Текст = ""}
    End Function

#End Region

#Region "Запросы и команды окна запросов"

    ''' <summary>
    ''' Системная форма в запросе R: слово sys&lt;N&gt; заменяется именем из ГлобДанные.Sys00N
    ''' («R sys1 ·1·» → «R __sys001 ·1·»). Повторная подстановка ничего не меняет.
    ''' </summary>
    Function ПодставитьСистемнуюФорму(запрос As String) As String
        If запрос Is Nothing Then Return запрос
        Return System.Text.RegularExpressions.Regex.Replace(запрос, "^(R\s+)sys([0-6])(?=[\s·]|$)",
            Function(м) м.Groups(1).Value & СистемнаяФорма(CInt(м.Groups(2).Value)),
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Function СистемнаяФорма(номер As Integer) As String
        Select Case номер
            Case 0 : Return ГлобДанные.Sys000
            Case 1 : Return ГлобДанные.Sys001
            Case 2 : Return ГлобДанные.Sys002
            Case 3 : Return ГлобДанные.Sys003
            Case 4 : Return ГлобДанные.Sys004
            Case 5 : Return ГлобДанные.Sys005
            Case Else : Return ГлобДанные.Sys006
        End Select
    End Function

    ''' <summary>
    ''' Команда запуска, присланная Сервером (стартовый запрос «>…»): запускается только с согласия
    ''' Пользователя. Возвращает команду или "" при отказе.
    ''' </summary>
    Function КомандаСервераДляЗапуска(команда As String) As String
        If String.IsNullOrWhiteSpace(команда) Then Return ""
        If MessageBox.Show("Сервер просит запустить на этом компьютере:" & vbCrLf & vbCrLf & "    " & команда & vbCrLf & vbCrLf & "Запустить?",
                           "Команда Сервера", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return ""
        Return команда
    End Function

    ''' <summary>Запускает программу или открывает файл: первое слово (можно в кавычках) — что запустить, остальное — аргументы.</summary>
    Sub ЗапускВнешнегоПроцесса(команда As String)
        Dim строка As String = If(команда, "").Trim()
        If строка = "" Then Return
        Dim файл As String, аргументы As String
        If строка.StartsWith("""") AndAlso строка.IndexOf(""""c, 1) > 0 Then
            Dim конец As Integer = строка.IndexOf(""""c, 1)
            файл = строка.Substring(1, конец - 1)
            аргументы = строка.Substring(конец + 1).Trim()
        Else
            Dim пробел As Integer = строка.IndexOf(" "c)
            файл = If(пробел < 0, строка, строка.Substring(0, пробел))
            аргументы = If(пробел < 0, "", строка.Substring(пробел + 1).Trim())
        End If
        Try
            Process.Start(New ProcessStartInfo(файл, аргументы) With {.UseShellExecute = True})
        Catch ошибка As Exception
            MessageBox.Show("Не удалось запустить:" & vbCrLf & строка & vbCrLf & vbCrLf & ошибка.Message,
                            "Запуск программы", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Убирает из поля вопроса формы начальный тег «-X·» и окружающие «·» и пробелы.</summary>
    Function Strip(s As String) As String
        Dim т As String = If(s, "").Trim()
        If т.Length >= 3 AndAlso т(0) = "-"c AndAlso т(2) = "·"c Then т = т.Substring(3)
        Return т.Trim(" "c, "·"c)
    End Function

#End Region

#Region "Окна"

    ''' <summary>Названия месяцев, индексы 0..11.</summary>
    Function СписокМесяцев() As ArrayList
        Return New ArrayList From {"Январь", "Февраль", "Март", "Апрель", "Май", "Июнь",
                                   "Июль", "Август", "Сентябрь", "Октябрь", "Ноябрь", "Декабрь"}
    End Function

    ''' <summary>Перезапускает счёт секунд бездействия главного окна (UptiTimer / UptiTimerSumma).</summary>
    Sub UptiTimerControl()
        Dim главное As Main = TryCast(ОжиданиеОбмена.ГлавноеОкно(), Main)
        If главное Is Nothing Then Return
        главное.UptiTimerSumma = 0
        главное.UptiTimer.Start()
    End Sub

    ''' <summary>Высота панели поиска под её шрифт: поля ввода в одну строку и отступы панели.</summary>
    Sub ПодогнатьПанельПоиска(панель As Panel)
        панель.Height = панель.Font.Height + 6 + панель.Padding.Vertical
    End Sub

    ''' <summary>Надпись режима (поиск или выборка) слева на панели поиска.</summary>
    Function ДобавитьНадписьПоиска(панель As Panel) As Label
        Dim надпись As New Label With {.Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft}
        панель.Controls.Add(надпись)
        ' A fixed width fitting both captions keeps the panel from shifting when the mode changes.
        надпись.Width = Math.Max(TextRenderer.MeasureText(ПодписьРежимаПоиска(True), надпись.Font).Width,
                                 TextRenderer.MeasureText(ПодписьРежимаПоиска(False), надпись.Font).Width) + 4
        ' The last control in the collection is docked first, so it ends up leftmost.
        надпись.SendToBack()
        Return надпись
    End Function

    ''' <summary>Приглушённая подсказка клавиш поиска справа от элементов панели.</summary>
    Function ДобавитьПодсказкуПоиска(панель As Panel) As Label
        Dim подсказка As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                         .Padding = New Padding(8, 0, 0, 0), .Tag = "приглушённый",
                                         .ForeColor = Оформление.ЦветПриглушённый}
        панель.Controls.Add(подсказка)
        ' The first control in the collection is docked last and fills what is left.
        подсказка.BringToFront()
        Return подсказка
    End Function

    ''' <summary>Подпись надписи панели поиска для режима.</summary>
    Function ПодписьРежимаПоиска(поиск As Boolean) As String
        Return If(поиск, "Найти:", "Отобрать:")
    End Function

#End Region

End Module

''' <summary>Итог пробы связи; Текст — ответ или ошибка Сервера, либо причина недоступности каталога.</summary>
Public Class РезультатПробы
    Public Состояние As СостояниеСвязи
    Public Секунд As Double
    Public Текст As String
End Class

''' <summary>Что показала проба связи с Сервером.</summary>
Public Enum СостояниеСвязи
    ''' <summary>Ответ получен.</summary>
    Отвечает
    ''' <summary>Ответ — строка «E-…».</summary>
    ОтветилОшибкой
    ''' <summary>Запрос ждал в очереди за чужим, пока не снят по таймауту.</summary>
    СерверЗанят
    ''' <summary>Запрос никто не забрал и он снят.</summary>
    НеЗабран
    ''' <summary>Запрос забран, ответа нет.</summary>
    НетОтвета
    ''' <summary>Каталога обмена нет или в него нельзя писать.</summary>
    НетКаталога
End Enum
