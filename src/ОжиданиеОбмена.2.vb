Option Strict On
Option Explicit On

Imports System.IO

Module ОжиданиеОбмена

    Friend Enum ИтогОжидания
        Получен = 0   ' ответ найден
        Прервано = 1   ' нажата «Прервать»
        НетОтвета = 2   ' выход по таймауту
    End Enum

    Private Const ПорогПоказаМс As Integer = 2000  ' 2 с
    Private Const ШагОпросаМс As Integer = 15
    Private Const ШагОпросаФонМс As Integer = 50
    Private Const ШагОбновленияМс As Integer = 200
    ' Метка вкладывания через поток: ожидание с интерактивным вопросом одного пакета
    ' НЕ зовёт другого — пакетной команде («Под») хватает одного плана обмена.
    <ThreadStatic> Private _идётОжидание As Boolean
    ' Ответы, по которым пользователь нажал «Прервать», иногда всё равно успевают
    ' прийти — они остаются лежать в папке и потом попадают в следующий
    ' полученный ответ. Помним эти ответы и отбрасываем, как только они
    ' появятся.
    Private Const МаксБрошенных As Integer = 50
    Private ReadOnly _брошенныеОтветы As New List(Of String)
    Private ReadOnly _замокБрошенных As New Object

    Friend Function ЖдатьОтветаСервера(полноеИмяIN As String,
                                       полноеИмяOUT As String,
                                       текстЗапроса As String) As ИтогОжидания

        ' Удаляем появившиеся ответы, по которым ранее нажали «Прервать».
        ПодчиститьБрошенные()

        Dim объявлено As Boolean = _идётОжидание
        _идётОжидание = True

        Dim папка As String = System.IO.Path.GetDirectoryName(полноеИмяOUT)
        Dim имяФайла As String = System.IO.Path.GetFileName(полноеИмяOUT)
        Dim ответГотов As Boolean = False
        Dim наблюдатель As FileSystemWatcher = Nothing

        Dim плашка As ПлашкаОжидания = Nothing

        ' UI-поток объявлен? Тогда плашка через Invoke, а не из фонового потока.
        Dim главное As Form = ГлавноеОкно()
        Dim вФоне As Boolean = (главное IsNot Nothing AndAlso главное.InvokeRequired)
        Try

        ' Наблюдатель за выходной папкой: Windows уведомит, когда ответ появится.
        Try
            наблюдатель = New FileSystemWatcher(папка, имяФайла)
            наблюдатель.NotifyFilter = NotifyFilters.FileName
            AddHandler наблюдатель.Renamed, Sub(о, е) ответГотов = True
            AddHandler наблюдатель.Created, Sub(о, е) ответГотов = True
            наблюдатель.EnableRaisingEvents = True
        Catch
            наблюдатель = Nothing
        End Try

        ' The limit is measured in elapsed time, not loop passes, and is at least 1000 ms. For
        ' example, an ОжиданСервера of 300 gives a 1000 ms limit.
        Dim секунд As New Stopwatch
        секунд.Start
        ' Лимит ожидания читается один раз до цикла и прибавляется,
        ' если нажать «Ждать ещё» в ПлашкаОжидания.
        Dim ПределМс As Integer = System.Math.Max(1000, ГлобДанные.ОжиданСервера)
        ' Off the UI thread, polling slows from 15 to 50 ms because each notice update is
        ' marshalled to the UI thread.
        Dim мсОпроса As Integer = If(вФоне, ШагОпросаФонМс, ШагОпросаМс)
        Dim следующееОбновление As Integer = 0

        Do
            If ответГотов OrElse System.IO.File.Exists(полноеИмяOUT) Then Return ИтогОжидания.Получен

			' Elapsed time is capped at 1073741823 so the CInt never overflows. The same cap stops
			' «Ждать ещё» from adding more time.
			Dim прошлоМс As Integer = CInt(Math.Min(секунд.ElapsedMilliseconds, 1073741823L))

			' Ожидание внутри собственного интерактивного окна вопроса:
			' плашку не показываем, а при истечении мягко сообщаем о молчании
			' сервера, не валя основной цикл плана обмена — тот обработает
			' пустой ответ и при необходимости ретраит запрос.
			If объявлено OrElse главное Is Nothing Then
				' Nested waits and waits with no main form never show a notice. Only the outermost
				' wait reports the timeout, so a nested wait returns НетОтвета silently.
				If прошлоМс > ПределМс Then
					If Not объявлено Then СообщитьОМолчании(текстЗапроса, ПределМс)
					Return ИтогОжидания.НетОтвета
				End If
				System.Threading.Thread.Sleep(мсОпроса)
				Continue Do
			End If

			If плашка Is Nothing Then
				' The notice appears after 2 s, or sooner if the limit is already past. With a
				' 1000 ms limit it appears at about 1001 ms.
				If прошлоМс >= ПорогПоказаМс OrElse прошлоМс > ПределМс Then
					плашка = СоздатьПлашку(главное, вФоне, текстЗапроса)
				End If
			End If
			If плашка IsNot Nothing Then
				' On the UI thread every pass refreshes the notice. From a background thread,
				' refreshes are spaced 200 ms apart so BeginInvoke calls do not pile up.
				If (Not вФоне OrElse прошлоМс >= следующееОбновление) Then
					следующееОбновление = прошлоМс + ШагОбновленияМс
					ОбновитьПлашку(плашка, главное, вФоне,
					(прошлоМс \ 1000),
					(прошлоМс > ПределМс),
					(ПределМс \ 1000))
				End If

				' On abort, the request file is deleted and the reply path is remembered, so a
				' late reply is deleted at the start of a later wait.
				If плашка.Прервано Then
					ОтменитьЗапрос(полноеИмяIN, полноеИмяOUT)
					Return ИтогОжидания.Прервано
				End If

				' Нашу плашку по тайм-ауту только что отклонила кнопка «Ждать ещё» -
				' накидываем ещё один период ожидания.
				If плашка.ВзятьЖдатьЕщё() AndAlso ПределМс < 1073741823 Then
					ПределМс += System.Math.Max(1000, ГлобДанные.ОжиданСервера)
				End If
			End If

				' The abort and «Ждать ещё» clicks are only processed here. Without this, a
				' UI-thread wait could never be aborted.
				If Not вФоне Then Application.DoEvents()
			System.Threading.Thread.Sleep(мсОпроса)
		Loop

		Finally
		' The flag is restored rather than cleared, so an outer wait on the same thread stays
		' marked as running.
		_идётОжидание = объявлено
		If наблюдатель IsNot Nothing Then
	        Try
	            наблюдатель.EnableRaisingEvents = False
	            наблюдатель.Dispose
	        Catch
	        End Try
	    End If
	    ' The notice is closed on every exit, including a reply found and an exception.
	    If плашка IsNot Nothing Then ЗакрытьПлашку(плашка, главное, вФоне)
		End Try
	End Function

    ' Сообщение о молчании сервера по тайм-ауту.
    Private Sub СообщитьОМолчании(текстЗапроса As String, пределМс As Integer)
        Try
            MessageBox.Show(
            "Сервер не ответил за " & (пределМс \ 1000).ToString() & " с." & Environment.NewLine &
            "Запрос: " & текстЗапроса,
            "Нет ответа от Сервера", MessageBoxButtons.OK,
            MessageBoxIcon.Exclamation)
        Catch
        End Try
    End Sub


    ' ---- Плашка: создание / обновление / закрытие (из UI-потока через Invoke) -

    Private Function СоздатьПлашку(главное As Form, вФоне As Boolean, текстЗапроса As String) As ПлашкаОжидания
		Dim плашка As ПлашкаОжидания = Nothing
		Dim создать As New System.Windows.Forms.MethodInvoker(
			Sub()
				плашка = New ПлашкаОжидания(текстЗапроса, Not вФоне)
				плашка.Показать(главное)
			End Sub)
		Try
			' Invoke is synchronous, so плашка is assigned before the check below. On failure it
			' stays Nothing and the next pass tries again.
			If вФоне Then главное.Invoke(создать) Else создать.Invoke
		Catch
			плашка = Nothing
		End Try
		Return плашка
	End Function

    Private Sub ОбновитьПлашку(плашка As ПлашкаОжидания, главное As Form, вФоне As Boolean,
                               секунд As Integer, истекло As Boolean, пределСекунд As Integer)
		Dim обновить As New System.Windows.Forms.MethodInvoker(Sub() плашка.Обновить(секунд, истекло, пределСекунд))
		Try
			' BeginInvoke does not block the polling thread. The values are captured when the
			' delegate is built.
			If вФоне Then главное.BeginInvoke(обновить) Else обновить.Invoke
		Catch
		End Try
	End Sub
	
    Private Sub ЗакрытьПлашку(плашка As ПлашкаОжидания, главное As Form, вФоне As Boolean)
		Dim закрыть As New System.Windows.Forms.MethodInvoker(
			Sub()
				плашка.Close
				плашка.Dispose
			End Sub)
		Try
			' If the main form has no handle, the close runs on the current thread.
			If вФоне AndAlso главное IsNot Nothing AndAlso главное.IsHandleCreated Then
				главное.Invoke(закрыть)
			Else
				закрыть.Invoke
			End If
		Catch
		End Try
	End Sub

    ' ---- Прерывание: убираем зависший запрос, помечаем ответ как брошенный -

    Private Sub ОтменитьЗапрос(полноеИмяIN As String, полноеИмяOUT As String)
        Try
            If System.IO.File.Exists(полноеИмяIN) Then System.IO.File.Delete(полноеИмяIN)
        Catch
        End Try
        SyncLock _замокБрошенных
            ' At most 50 paths are kept. Further aborted replies are not remembered.
            If _брошенныеОтветы.Count < МаксБрошенных Then _брошенныеОтветы.Add(полноеИмяOUT)
        End SyncLock
    End Sub


    Private Sub ПодчиститьБрошенные()
        SyncLock _замокБрошенных
            If _брошенныеОтветы.Count = 0 Then Return
            ' The list is walked backwards so RemoveAt does not shift entries not yet visited.
            ' Entries whose file has not appeared, or failed to delete, stay for the next wait.
            For i As Integer = _брошенныеОтветы.Count - 1 To 0 Step -1
                Try
                    If System.IO.File.Exists(_брошенныеОтветы(i)) Then
                        System.IO.File.Delete(_брошенныеОтветы(i))
                        _брошенныеОтветы.RemoveAt(i)
                    End If
                Catch
                End Try
            Next
        End SyncLock
    End Sub

    Friend Function ГлавноеОкно() As Form
        Try
            Dim формы As FormCollection = Application.OpenForms
            For i As Integer = 0 To формы.Count - 1
                Dim ф As Form = формы(i)
                ' Returns the first open Main form. Returns Nothing if there is none or
                ' enumeration throws.
                If TypeOf ф Is Main Then Return ф
            Next
        Catch
        End Try
        Return Nothing
    End Function


End Module
