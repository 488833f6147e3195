Imports System.IO
Imports System.Threading

Module ОжиданиеОбмена


    ''' <summary>
    ''' Через сколько миллисекунд ожидания после отправки запроса показывать плашку «Ожидание ответа...».
    ''' </summary>
    Private Const ПорогПоказаМс As Integer = 2000
    ''' <summary>
    ''' Сколько миллисекунд файл IN может лежать в каталоге обмена, прежде чем считать,
    ''' что Сервер его не забирает.
    ''' </summary>
    Private Const ПорогНеЗабранМс As Integer = 3000
    ''' <summary>
    ''' Сколько миллисекунд ждать ответа на запрос, забранный с опозданием, прежде чем считать ответ потерянным.
    ''' </summary>
    Private Const ПаузаДоПотериОтветаМс As Integer = 15000
    ''' <summary>
    ''' Шаг опроса наличия OUT в основном потоке с окном (мс). Короткий — ответ регистрируется почти сразу.
    ''' </summary>
    Private Const ШагОпросаМс As Integer = 15
    ''' <summary>
    ''' Шаг опроса наличия OUT в фоновом потоке (мс).
    ''' </summary>
    Private Const ШагОпросаФонМс As Integer = 50
    ''' <summary>
    ''' Шаг обновления плашки (мс).
    ''' </summary>
    Private Const ШагОбновленияМс As Integer = 200

    ''' <summary>
    ''' Включён, пока поток ждёт ответа Сервера. Пока он включён, отложенные результаты не обрабатываются.
    ''' <ThreadStatic>, потому что каждый поток крутит свой цикл ожидания.
    ''' </summary>
    <ThreadStatic>
    Private _идётОжидание As Boolean

    ''' <summary>
    ''' Сколько брошенных ответов помнить. Страховка, чтобы список не разрастался без конца.
    ''' </summary>
    Private Const МаксБрошенных As Integer = 50

    ''' <summary>
    ''' Сколько минут ждать результата прерванного запроса, прежде чем Клиент сам его забудет.
    ''' </summary>
    Private Const ПределОжиданияРезультатаМин As Integer = 10

    ''' <summary>
    ''' Таймер, проверяющий запросы, результата которых ещё ждут.
    ''' </summary>
    Private _таймерРезультатов As System.Windows.Forms.Timer

    ''' <summary>
    ''' Ответы на запросы, чьё ожидание было прервано Пользователем;
    ''' файл OUT никому не нужен и стирается, как только появится в каталоге.
    ''' </summary>
    Private ReadOnly _брошенныеОтветы As New List(Of String)
    Private ReadOnly _замокБрошенных As New Object

    ''' <summary>
    ''' Отправленные запросы, файл IN которых ещё может лежать в каталоге обмена.
    ''' </summary>
    Private ReadOnly _незавершённые As New List(Of String)


    ''' <summary>
    ''' Прерванные запросы, результат которых всё ещё ждут; он обрабатывается по таймеру.
    ''' </summary>
    Private ReadOnly _ждущиеРезультата As New List(Of ЖдущийРезультат)

    ''' <summary>
    ''' Прерванный запрос, результат которого ещё ждут.
    ''' </summary>
    Private Class ЖдущийРезультат
        ''' <summary>Файл OUT, результат которого ждут.</summary>
        Public ПолноеИмяOUT As String
        ''' <summary>Что сделать с ответом Сервера.</summary>
        Public Обработчик As Action(Of List(Of String))
        ''' <summary>Сколько времени прошло с постановки на ожидание.</summary>
        Public Часы As System.Diagnostics.Stopwatch
    End Class

    ''' <summary>
    ''' Состояние каталога обмена с точки зрения Клиента. Показывается пользователю на плашке
    ''' и в сообщении об отсутствии ответа.
    ''' </summary>
    Friend Enum СостояниеКаталога
        ''' <summary>Ничего особенного не видно.</summary>
        Обычное
        ''' <summary>
        ''' Сервер занят другим запросом (в каталоге лежит чужой ответ), наш запрос ждёт в очереди.
        ''' </summary>
        ВОчереди
        ''' <summary>
        ''' Более 3 секунд в каталоге лежит только IN, а Сервер его не забирает.
        ''' </summary>
        НеПринят
        ''' <summary>
        ''' Сервер забрал запрос с опозданием, ответа пока нет.
        ''' </summary>
        ПринятПоздно
        ''' <summary>
        ''' Запрос забран с опозданием, и ответ так и не появился за отведённое время.
        ''' </summary>
        ОтветПотерян
    End Enum

    ''' <summary>
    ''' Чем закончилось ожидание ответа Сервера.
    ''' </summary>
    Friend Enum ИтогОжидания
        ''' <summary>Файл OUT сформирован, можно его читать.</summary>
        Получен
        ''' <summary>Пользователь прервал ожидание, файл IN удалён; ответ — в брошенные.</summary>
        Прервано
        ''' <summary>Сервер не ответил за допустимое время.</summary>
        НетОтвета
    End Enum


    ''' <summary>
    ''' Подсказка Пользователю, подбираемая под состояние каталога. В обычном состоянии — ничего.
    ''' </summary>
    Private Function ПодсказкаБезПлашки(состояние As СостояниеКаталога, текстЗапроса As String) As String
        Select Case состояние
            Case СостояниеКаталога.НеПринят
                Return "Запрос никто не забирает: каталог обмена не обслуживается. Проверьте, работает ли ФБП:Сервер (и шлюз, если он у вас есть)."
            Case СостояниеКаталога.ВОчереди
                Return "Сервер занят другим запросом, ваш запрос ждёт в очереди."
            Case СостояниеКаталога.ПринятПоздно, СостояниеКаталога.ОтветПотерян
                If ЗапросТолькоЧитает(текстЗапроса) Then
                    Return "Запрос забран с опозданием, ответа нет: Сервер мог его выполнить, а ответ потерялся."
                Else
                    ' Запрос меняет данные: повторять его вслепую нельзя.
                    Return "Запрос забран с опозданием, ответа нет: выполнил ли его Сервер — неизвестно. Проверьте журнал операций, прежде чем повторять."
                End If
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Запрос только читает и ничего не меняет (по первой букве каждой строки): его можно повторять.
    ''' </summary>
    Friend Function ЗапросТолькоЧитает(текстЗапроса As String) As Boolean

        ' Empty text is treated as changing data, so the hint warns against repeating it.
        If String.IsNullOrWhiteSpace(текстЗапроса) Then Return False

        ' Blank lines are skipped. Every other line must start with one of the listed letters, in
        ' either case. Example: "r 1" and "j 2" give True; any other first letter gives False.
        For Each строка As String In текстЗапроса.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim символы As String = строка.Trim
            If символы.Length = 0 Then Continue For
            If "RJTFLIU".IndexOf(Char.ToUpperInvariant(символы(0))) < 0 Then Return False
        Next
        Return True
    End Function


     ''' <summary>
     ''' Лежит ли в каталоге обмена ответ (ANS) не на этот запрос, то есть занят ли Сервер другим запросом.
     ''' </summary>
     Friend Function ЕстьЧужойОтвет(каталог As String, своёИмяANS As String) As Boolean
         Dim сво As String = Path.GetFileName(своёИмяANS)
         Try
             For Each файл As String In Directory.EnumerateFiles(каталог, "*.ANS")
                 ' On Windows the pattern "*.ANS" also matches longer extensions beginning with
                 ' ANS, so the extension is checked exactly.
                 If Not String.Equals(Path.GetExtension(файл), ".ANS", StringComparison.OrdinalIgnoreCase) Then Continue For
                 If Not String.Equals(Path.GetFileName(файл), сво, StringComparison.OrdinalIgnoreCase) Then Return True
             Next
         Catch
             ' An unreadable directory is reported as "no other answer", never as busy.
             Return False
         End Try
         Return False
     End Function

    ''' <summary>
    ''' Снимает с учёта незавершённые, брошенные и ждущие результата запросы и стирает их файлы.
    ''' </summary>
    Friend Sub ЗабытьНезавершённые()

        ' Names are collected under the lock and deleted after it, keeping the lock short. REQ and
        ' OUT files beside each pending IN are deleted too.
        Dim мусор As New List(Of String)

        SyncLock _замокБрошенных
            For Each IN_ссылка As String In _незавершённые
                мусор.Add(IN_ссылка)
                мусор.Add(Path.ChangeExtension(IN_ссылка, "REQ"))
                мусор.Add(Path.ChangeExtension(IN_ссылка, "OUT"))
            Next
            мусор.AddRange(_брошенныеОтветы)
            For Each ждущий As ЖдущийРезультат In _ждущиеРезультата
                мусор.Add(ждущий.ПолноеИмяOUT)
            Next
            _незавершённые.Clear()
            _брошенныеОтветы.Clear()
            _ждущиеРезультата.Clear()
            If _таймерРезультатов IsNot Nothing Then _таймерРезультатов.Stop()
        End SyncLock

        For Each файл As String In мусор
            Try
                If File.Exists(файл) Then File.Delete(файл)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Ждёт файл OUT Сервера. При долгом ожидании показывает плашку, на которой ожидание можно
    ''' прервать или продлить; без окна (или при вложенном ожидании) заканчивает по истечении лимита.
    ''' </summary>
    Friend Function ЖдатьОтветаСервера(полноеИмяIN As String, полноеИмяOUT As String, текстЗапроса As String) As ИтогОжидания

        ПодчиститьБрошенные()
        SyncLock _замокБрошенных
            If Not _незавершённые.Contains(полноеИмяIN) Then _незавершённые.Add(полноеИмяIN)
        End SyncLock
        ' A true flag means this thread is already inside another wait, for example re-entered
        ' through Application.DoEvents. Such a nested call shows no panel and no message, and ends
        ' silently at the limit.
        Dim вероятностьНовВызова As Boolean = _идётОжидание
        _идётОжидание = True

        ' The watcher filters on the exact OUT file name. Renamed also catches an answer written
        ' under another name and then renamed.
        Dim директОтвета As String = Path.GetDirectoryName(полноеИмяOUT)
        Dim файлОтвета As String = Path.GetFileName(полноеИмяOUT)
        Dim ответПришёл As Boolean = False
        Dim засечьОтвета As FileSystemWatcher = Nothing
        Dim плашка As ПлашкаОжидания = Nothing
        Dim главное As Form = ГлавноеОкно()
        ' Background mode means the call runs on a thread other than the main window's. Without a
        ' main window it is false.
        Dim вФоне As Boolean = главное IsNot Nothing AndAlso главное.InvokeRequired

        Try
            Try
                засечьОтвета = New FileSystemWatcher(директОтвета, файлОтвета) With {
                    .NotifyFilter = NotifyFilters.FileName
                }
                ' These handlers run on thread-pool threads and only set the local flag that the
                ' loop condition reads.
                AddHandler засечьОтвета.Renamed, Sub(о, е) ответПришёл = True
                AddHandler засечьОтвета.Created, Sub(о, е) ответПришёл = True
                засечьОтвета.EnableRaisingEvents = True
            Catch
                ' Без наблюдателя остаётся опрос в цикле ожидания.
                засечьОтвета = Nothing
            End Try

            Dim общийТаймер As Stopwatch = Stopwatch.StartNew()
            ' The limit is never below 1000 ms, whatever ОжиданСервера holds.
            Dim лимитОжидания As Integer = Math.Max(1000, ГлобДанные.ОжиданСервера)
            Dim шагЦикла As Integer = If(вФоне, ШагОпросаФонМс, ШагОпросаМс)
            Dim следЗамер As Integer = 0
            Dim НакопПроверки As Integer = 0

            Dim сост As СостояниеКаталога = СостояниеКаталога.Обычное

            Dim ans As String = Path.ChangeExtension(полноеИмяIN, "ANS")
            Dim забется As Boolean = False
            Dim вОчереди As Boolean = False
            Dim бросен As Boolean = False
            Dim брошенОтчасти As Integer = 0
            Dim брошенПакет As Integer = 0


            ' Exits when the watcher has reported the OUT name or when polling finds the file.
            ' Polling covers missed watcher events and the case where no watcher could be created.
            Do While Not ответПришёл AndAlso Not File.Exists(полноеИмяOUT)

                ' Elapsed time is capped at 1073741823 (2^30 − 1). That keeps CInt from
                ' overflowing and leaves room to add 500 or ШагОбновленияМс without leaving the
                ' Integer range.
                Dim ТЕКВремяОт As Integer = CInt(Math.Min(общийТаймер.ElapsedMilliseconds, 1073741823L))

                ' Состояние каталога проверяем раз в полсекунды.
                If ТЕКВремяОт >= НакопПроверки Then
                    НакопПроверки = ТЕКВремяОт + 500

                    ' Polls the directory every 500 ms. ANS present means the Server is working on
                    ' this request. IN alone means it is either queued or not being taken. Neither
                    ' file means IN was taken.
                    Dim НеОтвет As Boolean = File.Exists(полноеИмяIN)
                    ' Activity seen: clear all warnings and remember the time as the start of the
                    ' 3-second "not taken" window.
                    If File.Exists(ans) Then
                        забется = False : вОчереди = False : бросен = False
                        брошенПакет = ТЕКВремяОт
                    ElseIf НеОтвет Then
                        ' IN лежит: Сервер либо занят чужим запросом, либо не забирает наш.
                        вОчереди = ЕстьЧужойОтвет(директОтвета, ans)
                        ' Another request's answer counts as activity, so a queued request is
                        ' never reported as not taken. Example: the queue was last seen at 4000 ms
                        ' and IN is still lying alone at 7000 ms, so it becomes НеПринят.
                        If вОчереди Then брошенПакет = ТЕКВремяОт
                        забется = Not вОчереди AndAlso Not ТЕКВремяОт - брошенПакет < ПорогНеЗабранМс
                    Else
                        ' With neither IN nor ANS, the answer may already be written; return at
                        ' once instead of waiting for the next loop pass.
                        If File.Exists(полноеИмяOUT) Then Return ИтогОжидания.Получен
                        ' Only a request first flagged as not taken becomes "accepted late".
                        ' ПринятПоздно turns into ОтветПотерян 15000 ms after that moment.
                        If забется Then
                            ' IN долго лежал и наконец забран: запрос принят с опозданием.
                            забется = False : бросен = True : брошенОтчасти = ТЕКВремяОт
                        Else
                            вОчереди = False
                        End If
                    End If

                    If забется Then
                        сост = СостояниеКаталога.НеПринят
                    ElseIf вОчереди Then
                        сост = СостояниеКаталога.ВОчереди
                    ElseIf бросен Then
                        сост = If(ТЕКВремяОт - брошенОтчасти >= ПаузаДоПотериОтветаМс, СостояниеКаталога.ОтветПотерян, СостояниеКаталога.ПринятПоздно)
                    Else
                        сост = СостояниеКаталога.Обычное
                    End If
                End If


                ' Nested calls and calls with no main window get no panel and end at the limit.
                ' Only a non-nested call reports the silence to the user.
                If вероятностьНовВызова OrElse главное Is Nothing Then
                    ' Без плашки ожидание заканчивается по лимиту.
                    If ТЕКВремяОт > лимитОжидания Then
                        If Not вероятностьНовВызова Then СообщитьОМолчании(текстЗапроса, лимитОжидания, ПодсказкаБезПлашки(сост, текстЗапроса))
                        Return ИтогОжидания.НетОтвета
                    End If
                    Thread.Sleep(шагЦикла)
                Else
                    ' The panel appears after 2 s, or earlier if the limit is shorter. Example:
                    ' with a 1000 ms limit it appears just past 1000 ms.
                    If плашка Is Nothing AndAlso (ТЕКВремяОт >= ПорогПоказаМс OrElse ТЕКВремяОт > лимитОжидания) Then
                        плашка = СоздатьПлашку(главное, вФоне, текстЗапроса)
                        ' If the panel cannot be created, the wait goes on as with no main
                        ' window and ends at the limit.
                        If плашка Is Nothing Then главное = Nothing
                    End If

                    If плашка IsNot Nothing Then
                        ' From a background thread, updates are throttled to one per 200 ms
                        ' because each BeginInvoke queues work on the window's thread. On the
                        ' window's thread every pass updates directly.
                        If Not вФоне OrElse ТЕКВремяОт >= следЗамер Then
                            следЗамер = ТЕКВремяОт + ШагОбновленияМс
                            ОбновитьПлашку(плашка, главное, вФоне, ТЕКВремяОт \ 1000, (ТЕКВремяОт > лимитОжидания), лимитОжидания \ 1000, сост)
                        End If

                        ' Cancelling deletes IN so the Server does not take it later, and lists
                        ' OUT as abandoned.
                        If плашка.Прервано Then
                            ОтменитьЗапрос(полноеИмяIN, полноеИмяOUT)
                            Return ИтогОжидания.Прервано
                        End If

                        ' Each extension adds one more base interval. Extending stops once the
                        ' limit reaches the same 2^30 − 1 cap applied to elapsed time.
                        If плашка.ВзятьЖдатьЕщё() AndAlso лимитОжидания < 1073741823 Then
                            лимитОжидания += Math.Max(1000, ГлобДанные.ОжиданСервера)
                        End If
                    End If

                    ' Application.DoEvents() — только в основном потоке.
                    If Not вФоне Then Application.DoEvents()
                    Thread.Sleep(шагЦикла)
                End If
            Loop

            Return ИтогОжидания.Получен

        Finally
            ' Restores the caller's flag rather than clearing it, so an outer wait on the same
            ' thread stays marked.
            _идётОжидание = вероятностьНовВызова
            Try
                ' The IN name is dropped from tracking only once the file is gone. If IN is still
                ' lying there after a timeout, ЗабытьНезавершённые can still delete IN, REQ and
                ' OUT.
                If Not File.Exists(полноеИмяIN) Then
                    SyncLock _замокБрошенных
                        _незавершённые.Remove(полноеИмяIN)
                    End SyncLock
                End If
            Catch
            End Try
            If засечьОтвета IsNot Nothing Then
                Try
                    засечьОтвета.EnableRaisingEvents = False
                    засечьОтвета.Dispose()
                Catch
                End Try
            End If
            If плашка IsNot Nothing Then ЗакрытьПлашку(плашка, главное, вФоне)
        End Try
    End Function

    ''' <summary>
    ''' Сообщает Пользователю, что Сервер не ответил за допустимое время, с подсказкой о возможной причине.
    ''' </summary>
    Private Sub СообщитьОМолчании(текстЗапроса As String, пределМс As Integer, подсказка As String)
        Try
            ' Seconds are truncated; a 2500 ms limit shows as 2.
            Dim текст As String = "Сервер не ответил за " & (пределМс \ 1000).ToString() & " с." &
                                    If(подсказка <> "", Environment.NewLine & подсказка, "") &
                                    Environment.NewLine & "Запрос: " & текстЗапроса
            MessageBox.Show(текст, "Нет ответа от Сервера",
                                   MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Создаёт и показывает плашку ожидания. Из фонового потока плашка создаётся в потоке окна через Invoke.
    ''' </summary>
    Private Function СоздатьПлашку(главное As Form, вФоне As Boolean, текстЗапроса As String) As ПлашкаОжидания
        Dim плашка As ПлашкаОжидания = Nothing
        Dim создать As New MethodInvoker(
            Sub()
                плашка = New ПлашкаОжидания(текстЗапроса, Not вФоне)
                плашка.Показать(главное)
            End Sub)
        Try
            ' Invoke is synchronous, so the panel created on the window's thread is assigned
            ' before returning.
            If вФоне Then главное.Invoke(создать) Else создать()
        Catch
            ' Форма закрыта или закрывается — нет плашки.
            плашка = Nothing
        End Try
        Return плашка
    End Function

    ''' <summary>
    ''' Обновляет плашку; из фонового потока — асинхронно через BeginInvoke.
    ''' </summary>
    Private Sub ОбновитьПлашку(ByVal плашка As ПлашкаОжидания, ByVal главное As Form,
                               ByVal вФоне As Boolean, ByVal секунд As Integer, ByVal истекло As Boolean,
                               ByVal пределСекунд As Integer, ByVal состояние As СостояниеКаталога)
        Dim обновить As New MethodInvoker(
            Sub() плашка.Обновить(секунд, истекло, пределСекунд, состояние))
        Try
            ' BeginInvoke does not block the waiting thread. The values it shows are copied into
            ' the closure when the call is queued.
            If вФоне Then главное.BeginInvoke(обновить) Else обновить()
        Catch
            ' Форма закрыта или закрывается.
        End Try
    End Sub

    ''' <summary>
    ''' Закрывает плашку и освобождает её ресурсы; из фонового потока — через Invoke.
    ''' </summary>
    Private Sub ЗакрытьПлашку(ByVal плашка As ПлашкаОжидания, ByVal главное As Form, ByVal вФоне As Boolean)
        Dim снести As New MethodInvoker(
            Sub()
                плашка.Close()
                плашка.Dispose()
            End Sub)
        Try
            ' Without a window handle the panel is closed on the current thread.
            If вФоне AndAlso главное IsNot Nothing AndAlso главное.IsHandleCreated Then главное.Invoke(снести) Else снести()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Удаляет файл IN, чтобы Сервер не брался его исполнять, и заносит OUT в брошенные ответы.
    ''' </summary>
    Private Sub ОтменитьЗапрос(ByVal полноеИмяIN As String, ByVal полноеИмяOUT As String)
        Try
            If File.Exists(полноеИмяIN) Then File.Delete(полноеИмяIN)
        Catch
        End Try
        SyncLock _замокБрошенных
            ' Past 50 entries, OUT is not recorded, and its file is not deleted by this module.
            If _брошенныеОтветы.Count < МаксБрошенных Then _брошенныеОтветы.Add(полноеИмяOUT)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Стирает появившиеся файлы брошенных ответов и убирает их из списка.
    ''' </summary>
    Private Sub ПодчиститьБрошенные()
        SyncLock _замокБрошенных
            If _брошенныеОтветы.Count = 0 Then Return
            ' Iterates backwards so RemoveAt does not shift entries not yet visited. An answer
            ' that has not appeared, or could not be deleted, stays for a later call.
            For i As Integer = _брошенныеОтветы.Count - 1 To 0 Step -1
                ' Ответ, результат которого ещё ждут, не трогаем.
                If Not ЖдётсяРезультат(_брошенныеОтветы(i)) Then
                    Try
                        If File.Exists(_брошенныеОтветы(i)) Then
                            File.Delete(_брошенныеОтветы(i))
                            _брошенныеОтветы.RemoveAt(i)
                        End If
                    Catch
                    End Try
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ставит прерванный запрос на ожидание результата: имя файла OUT берётся из заголовка после
    ''' последней «;». Когда файл появится, обработчик получит его строки (или Nothing по истечении срока).
    ''' </summary>
    Friend Sub ЖдатьРезультатПрерванного(ByVal заголовок As String,
                                          ByVal обработчик As Action(Of List(Of String)))
        If обработчик Is Nothing OrElse String.IsNullOrEmpty(заголовок) Then Return
        Dim позиция As Integer = заголовок.LastIndexOf(";"c)
        If позиция < 0 Then Return
        ' Example: header "a;b; X.OUT" gives "X.OUT".
        Dim идентификатор As String = заголовок.Substring(позиция + 1).Trim()
        If идентификатор = "" Then Return
        SyncLock _замокБрошенных
            ' Plain concatenation: КатОбмена must already end with a directory separator.
            _ждущиеРезультата.Add(New ЖдущийРезультат() With {.ПолноеИмяOUT = ГлобДанные.КатОбмена & идентификатор,
                                                       .Обработчик = обработчик, .Часы = Stopwatch.StartNew()})
        End SyncLock

        ' Created on the first call. A Windows Forms timer ticks through the message loop of the
        ' thread that starts it.
        If _таймерРезультатов Is Nothing Then
            _таймерРезультатов = New System.Windows.Forms.Timer() With {.Interval = 1000}
            AddHandler _таймерРезультатов.Tick, AddressOf ПроверитьЖдущиеРезультата
        End If
        _таймерРезультатов.Start()
    End Sub

    ''' <summary>
    ''' Ждут ли результата с этим файлом OUT (полный путь)?
    ''' </summary>
    Private Function ЖдётсяРезультат(полноеИмяOUT As String) As Boolean
        For Each ждущий As ЖдущийРезультат In _ждущиеРезультата
            If String.Equals(ждущий.ПолноеИмяOUT, полноеИмяOUT, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Проверяет ждущие результата запросы: появившийся файл OUT читается и передаётся обработчику;
    ''' если срок ожидания истёк, обработчик получает Nothing.
    ''' </summary>
    Private Sub ПроверитьЖдущиеРезультата(ByVal sender As Object, ByVal e As EventArgs)
        ' A Windows Forms timer can tick during DoEvents inside a wait on the same thread. Late
        ' results are then left for a later tick.
        If _идётОжидание Then Return
        Dim готовые As New List(Of KeyValuePair(Of ЖдущийРезультат, List(Of String)))
        SyncLock _замокБрошенных
            For i As Integer = _ждущиеРезультата.Count - 1 To 0 Step -1
                Dim жд As ЖдущийРезультат = _ждущиеРезультата(i)
                Dim строки As List(Of String) = Nothing
                ' A failed read, for example while the Server is still writing, returns Nothing.
                ' The entry then stays and is retried until 10 minutes have passed.
                If File.Exists(жд.ПолноеИмяOUT) Then строки = ПрочитатьОпоздавшийОтвет(жд.ПолноеИмяOUT)
                If строки Is Nothing Then
                    Dim ожидал As TimeSpan = жд.Часы.Elapsed
                    If ожидал.TotalMinutes < ПределОжиданияРезультатаМин Then Continue For
                End If
                ' A found result or an expired entry is removed from both lists, so
                ' ПодчиститьБрошенные no longer looks for that file.
                _ждущиеРезультата.RemoveAt(i)
                _брошенныеОтветы.Remove(жд.ПолноеИмяOUT)
                готовые.Add(New KeyValuePair(Of ЖдущийРезультат, List(Of String))(жд, строки))
            Next
            ' The timer stops when nothing is waiting. ЖдатьРезультатПрерванного starts it again.
            If _ждущиеРезультата.Count = 0 Then _таймерРезультатов.Stop()
        End SyncLock

        ' Handlers run outside the lock so other threads are not blocked while one runs. An
        ' exception in one handler does not stop the rest.
        For Each запись As KeyValuePair(Of ЖдущийРезультат, List(Of String)) In готовые
            Try
                запись.Key.Обработчик.Invoke(запись.Value)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Читает опоздавший файл OUT и удаляет его. Если файл прочитать не удалось, возвращает Nothing.
    ''' </summary>
    Private Function ПрочитатьОпоздавшийОтвет(полноеИмяOUT As String) As List(Of String)
        Dim строки As New List(Of String)
        Try
            ' OUT is read in code page 866. Characters 16 and 17 are replaced with visible arrow
            ' characters.
            For Each строка As String In File.ReadAllLines(полноеИмяOUT, System.Text.Encoding.GetEncoding(866))
                строки.Add(строка.Replace(ChrW(16), "►").Replace(ChrW(17), "◄"))
            Next
        Catch ошибка As IOException
            ' On a read failure the file is left in place so a later tick can retry.
            Return Nothing
        Catch ошибка As UnauthorizedAccessException
            Return Nothing
        End Try
        Try
            File.Delete(полноеИмяOUT)
        Catch
        End Try
        Return строки
    End Function

    ''' <summary>
    ''' Находит главное окно клиента. Вызывается и из фоновых потоков.
    ''' </summary>
    Friend Function ГлавноеОкно() As Form
        Try
            ' An indexed loop inside Try: another thread may change the open-form list, and any
            ' failure returns Nothing.
            Dim формы As FormCollection = Application.OpenForms
            For i As Integer = 0 To формы.Count - 1
                Dim форма As Form = формы(i)
                If TypeOf форма Is Main Then Return форма
            Next
        Catch
        End Try
        Return Nothing
    End Function

End Module
