Imports System.Drawing.Printing
Imports System.Text

Partial Public Class Main
    Inherits Form

    'Запись в файл — предпочтительный формат сохранения (фильтр диалога сохранения)

    'Печать — состояние страничной печати (см. Печатать)

    Private Sub Опер_ToolStripButton_Click(sender As Object, e As EventArgs) Handles Опер_ToolStripButton.Click
        Dim НД As String = CStr(ГлобДанные.НачальнаяДата.Month)
        Dim ДНД As String = CStr(ГлобДанные.НачальнаяДата.Day)

        Dim КД As String = CStr(ГлобДанные.КонечнаяДата.Month)
        Dim ДКД As String = CStr(ГлобДанные.КонечнаяДата.Day)

        ' Only months and days go into the query, with no year and no zero padding. Example: 1
        ' March to 15 April gives "J O MC=3,4 1,15 ALL".
        Dim За_Период As String = "J O MC=" & НД & "," & КД & " " & ДНД & "," & ДКД & " " & "ALL"

        Dim Журнал As New ЖурОпераций
        Журнал.ЗапросДляЖурОпер = За_Период
        Журнал.MdiParent = Me
        Журнал.Text = "Журнал операций"
        Журнал.Show()

    End Sub

    Private Sub UptiWatcher_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles UptiWatcher.Changed
        'Сюда мы попадаем при изменении файла. Имеет смысл читать и анализировать.
        Dim UptiWatcherЛог As String()
        ReDim UptiWatcherЛог(1)

        'Файл UPTI может быть занят на запись. Читаем с повтором: до 4 попыток подряд.
        Dim ПопыткаЧтенияUPTI As Integer = 0

        ' Up to four reads, with no pause between them. The loop ends after the first successful
        ' read.
        Do
            Try
                UptiWatcherЛог = System.IO.File.ReadAllLines(ГлобДанные.КатОбмена & "UPTI")
            Catch tm As Exception
                ПопыткаЧтенияUPTI += 1
                If ПопыткаЧтенияUPTI > 3 Then UptiWatcherЛог = Nothing : Exit Do
                Continue Do
            End Try
            Exit Do
        Loop

        ' Fewer than two lines leave both values unchanged.
        If UptiWatcherЛог IsNot Nothing AndAlso UptiWatcherЛог.Length >= 2 Then
            If UptiWatcherЛог(0) <> Upti.Upti1 And UptiWatcherЛог(1) = Upti.Upti2 Then 'Upti2 меняется при открытии программы, а в Upti1 номер папки на сервере. Он не меняется до закрытия программы.
                Upti.Upti1 = UptiWatcherЛог(0)
                Exit Sub
            End If


            If UptiWatcherЛог(1) <> Upti.Upti2 Then 'Upti2 меняется при открытии программы, а в Upti1 номер папки на сервере. Он не меняется до закрытия программы.
                Upti.Upti2 = UptiWatcherЛог(1)
            End If
        End If
    End Sub

    'Файл UPTI может временно исчезать при перезаписи (удаление и создание за мс).
    'Откладываем обнуление UPTI до таймера, и отменяем его при появлении.
    Private Sub UptiWatcher_Created(sender As Object, e As IO.FileSystemEventArgs) Handles UptiWatcher.Created

        Dim UptiЛог As String()
        ReDim UptiЛог(1)

        Dim ПопыткаЧтенияUPTI As Integer = 0

        Do
            Try
                UptiЛог = System.IO.File.ReadAllLines(ГлобДанные.КатОбмена & "UPTI")
            Catch tm As Exception
                ПопыткаЧтенияUPTI += 1
                If ПопыткаЧтенияUPTI > 3 Then UptiЛог = Nothing : Exit Do
                Continue Do
            End Try
            Exit Do
        Loop

        ' A file that reappears cancels the pending clear started by Deleted.
        If _таймерПропажиUPTI IsNot Nothing Then _таймерПропажиUPTI.Stop()


        If UptiЛог IsNot Nothing AndAlso UptiЛог.Length >= 2 Then
            Upti.Upti1 = UptiЛог(0)
            Upti.Upti2 = UptiЛог(1)
        End If

    End Sub

    Private Sub UptiWatcher_Deleted(sender As Object, e As IO.FileSystemEventArgs) Handles UptiWatcher.Deleted

        If _таймерПропажиUPTI Is Nothing Then
            ' Created once. The same timer is reused for every deletion.
            _таймерПропажиUPTI = New Timer With {.Interval = ПаузаПропажиUPTIМс}
            AddHandler _таймерПропажиUPTI.Tick, AddressOf ПропажаUPTI_Tick
        End If

        ' Stop before Start restarts the ten-second count, so each new deletion postpones the
        ' clear.
        _таймерПропажиUPTI.Stop()
        _таймерПропажиUPTI.Start()
    End Sub

    Private Sub ПропажаUPTI_Tick(sender As Object, e As EventArgs)
        _таймерПропажиUPTI.Stop()

        'Не обнуляем, если файл снова появился за время паузы.
        If Not IO.File.Exists(ГлобДанные.КатОбмена & "UPTI") Then
            Upti.Upti1 = ""
            Upti.Upti2 = ""
        End If
    End Sub

    Private Sub Upti1_Изм(ByVal Upti1 As String) 'При изменении UPTI1 обновляем активное окно (через антидребезг)
        If ГлобДанные.РежимАвтообновления <> 1 Then Return
        If Not Upti.ДанныеИзменились Then Return
        ' The value already handled by the last refresh does not start another.
        If Upti1 = _uptiПослеОбновления Then Return
        ' BeginInvoke needs a live window handle.
        If Not IsHandleCreated OrElse IsDisposed Then Return

        Try
            ' The Windows Forms timer must be created and started on the UI thread, which
            ' BeginInvoke reaches from any thread.
            Me.BeginInvoke(Sub() _ЗапуститьАнтидребезг())
        Catch tm As ObjectDisposedException
            Exit Sub
        End Try

        Exit Sub

    End Sub

    Private Sub _ЗапуститьАнтидребезг()
        If _таймерАвтообновления Is Nothing Then
            _таймерАвтообновления = New Timer()
            ' The refresh waits for 300 ms of quiet after the last signal.
            _таймерАвтообновления.Interval = 300
            AddHandler _таймерАвтообновления.Tick, AddressOf _АнтидребезгTick
        End If

        'Перезапускаем таймер — пачка сигналов схлопнется в один вызов.
        _таймерАвтообновления.Stop()
        _таймерАвтообновления.Start()

    End Sub

    Private Sub _АнтидребезгTick(sender As Object, e As EventArgs)
        _таймерАвтообновления.Stop()

        If ГлобДанные.РежимАвтообновления = 1 Then

            'Не обновляем, пока открыто окно выбора или многострочного ввода — откладываем.
            For Each Окно As Form In Me.MdiChildren
                ' While a picker or multiline input window is open, the check repeats every second
                ' instead of refreshing underneath it.
                If TypeOf Окно Is ДеревоВидов OrElse TypeOf Окно Is ВыборСчета OrElse TypeOf Окно Is МногострочнаяФорма Then
                    _таймерАвтообновления.Interval = 1000
                    _таймерАвтообновления.Start()
                    Return
                End If
            Next

            ' The interval goes back to 300 ms so the next burst of signals is debounced at the
            ' normal delay.
            _таймерАвтообновления.Interval = 300

            'Уже идёт автообновление, повторять не надо
            If _автообновлениеИдёт OrElse _ленивоеОбновлениеИдёт Then
                ' The refresh is retried in a second rather than dropped, so the change is not
                ' lost.
                _таймерАвтообновления.Interval = 1000
                _таймерАвтообновления.Start()
                Return
            End If

            ВыполнитьАвтообновление()
        End If

    End Sub

    Private Sub ВыполнитьАвтообновление()
        _автообновлениеИдёт = True
        Try

            Dim активноеОкно = Me.ActiveMdiChild
            If активноеОкно IsNot Nothing Then
                Dim новаяФорма = ОбновитьФормуАвто(активноеОкно)
                ' A disposed result is not activated.
                If новаяФорма IsNot Nothing AndAlso Not новаяФорма.IsDisposed Then новаяФорма.Activate()
            End If

            'Запоминаем текущее значение UPTI1 чтобы не повторять
            _uptiПослеОбновления = Upti.Upti1

        Finally
            ' Finally clears the flag even when a refresh throws; otherwise every later refresh
            ' would be deferred. After a throw _uptiПослеОбновления is not updated, so the same
            ' value can trigger again.
            _автообновлениеИдёт = False
        End Try
    End Sub

    ''' <summary>
    '''Лениво обновляет окно, когда оно активируется с устаревшими данными.
    '''_ленивоеОбновлениеИдёт защищает от повторного запуска; само обновление
    '''выполняется через BeginInvoke.
    ''' </summary>
    Private Sub ОбновитьПриАктивации(ByVal окно As Form)
        If ГлобДанные.РежимАвтообновления <> 1 Then Return
        If _ленивоеОбновлениеИдёт OrElse _автообновлениеИдёт Then Return
        If окно Is Nothing OrElse окно.IsDisposed Then Return
        If Not ОкноУстарело(окно) Then Return
        If ИдётВыборДляМастера() Then Return

        ' The flag is set before the deferred call and is not cleared in this method.
        _ленивоеОбновлениеИдёт = True
        Me.BeginInvoke(Sub() ВыполнитьЛенивоеОбновление(окно))
    End Sub

    'Отложенная часть ленивого обновления: обновляет окно и снимает _ленивоеОбновлениеИдёт.
    Private Sub ВыполнитьЛенивоеОбновление(ByVal окно As Form)
        Try
            Dim новаяФорма = ОбновитьФормуАвто(окно)
            ' As in ВыполнитьАвтообновление, the returned form is activated unless disposed.
            If новаяФорма IsNot Nothing AndAlso Not новаяФорма.IsDisposed Then новаяФорма.Activate()
        Finally
            ' Nothing else clears the flag, so it is cleared even when the refresh throws.
            _ленивоеОбновлениеИдёт = False
        End Try
    End Sub

    'Устарело ли окно — по его флагу ДанныеУстарели.
    Private Shared Function ОкноУстарело(ByVal окно As Form) As Boolean
        ' This is an exact type match, so forms derived from ОтчФорма are not checked, while
        ' TypeOf below also accepts types derived from ЖурОпераций. ОбновитьФормуАвто has the same
        ' split.
        If окно.GetType() Is GetType(ОтчФорма) Then Return DirectCast(окно, ОтчФорма).ДанныеУстарели
        If TypeOf окно Is ЖурОпераций Then Return DirectCast(окно, ЖурОпераций).ДанныеУстарели
        Return False
    End Function

    'Обновляет переданное окно и возвращает окно, которое надо активировать.
    Private Function ОбновитьФормуАвто(ByVal дочернее As Form) As Form
        If дочернее Is Nothing OrElse дочернее.IsDisposed Then Return дочернее
        If TypeOf дочернее Is ЖурОпераций Then
            DirectCast(дочернее, ЖурОпераций).Обновить()
            Return дочернее
        End If
        ' ПересчитатьСервер returns the form to activate, which need not be the one passed in.
        If дочернее.GetType() Is GetType(ОтчФорма) Then Return DirectCast(дочернее, ОтчФорма).ПересчитатьСервер()
        Return дочернее
    End Function

    Private Sub Upti2_Изм(ByVal Upti2 As String)
        If Upti2 = "" Then 'Пустой UPTI2 — файл UPTI пропал (выход из программы).
        End If
    End Sub

    Private Sub UptiTimer_Tick(sender As Object, e As EventArgs) Handles UptiTimer.Tick

        UptiTimerSumma += 1
    End Sub

    'Строки активного окна для экспорта: журнал и текстовые отчёты.
    Private Function СтрокиАктивногоОкна() As List(Of String)
        Dim Окно As Form = Me.ActiveMdiChild
        ' TypeOf here also accepts forms derived from ОтчФорма, unlike the refresh checks.
        If TypeOf Окно Is ОтчФорма Then
            Return DirectCast(Окно, ОтчФорма).СтрокиДляЭкспорта()
        ElseIf TypeOf Окно Is ЖурОпераций Then
            Return DirectCast(Окно, ЖурОпераций).СтрокиДляЭкспорта()
        Else
            Return Nothing
        End If
    End Function

    '"Запись в файл" — пункт главного меню. В редакторе скриптов запись своего файла
    'без диалога; в журнале и текстовых отчётах сохраняем их строки через диалог.
    Private Sub ЗаписьВФайлToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ЗаписьВФайлToolStripMenuItem.Click
        ' The script editor saves its own file without a dialog.
        Dim Редактор = TryCast(Me.ActiveMdiChild, РедакторСкриптов)
        If Редактор IsNot Nothing Then
            Редактор.СохранитьФайл()
            Return
        End If

        Dim Строки = СтрокиАктивногоОкна()
        If Строки Is Nothing OrElse Строки.Count = 0 Then
            Уведомления.Показать("В активном окне нет строк.", "Запись в файл", Уведомления.ВидУведомления.Внимание, 4000)
            Return
        End If

        Using ОкноСохранения As New SaveFileDialog
            ОкноСохранения.Filter = "Текст DOS/CP866, как CLW32 (*.txt)|*.txt|" &
                                     "Текст UTF-8 (*.txt)|*.txt|" &
                                     "Текст Windows-1251 — без псевдографики (*.txt)|*.txt|" &
                                     "Отчётная форма DOS/CP866 (*.rpt)|*.rpt|" &
                                     "Отчётная форма UTF-8 (*.rpt)|*.rpt|" &
                                     "Все файлы, CP866 (*.*)|*.*"
            ОкноСохранения.FilterIndex = _экспортФильтрИндекс
            ОкноСохранения.FileName = "report.txt"
            ОкноСохранения.RestoreDirectory = True

            If ОкноСохранения.ShowDialog() <> DialogResult.OK Then Return
            ' The choice is remembered only after OK, so a cancelled dialog keeps the previous
            ' format.
            _экспортФильтрИндекс = ОкноСохранения.FilterIndex

            'Кодировка — по выбранному формату в диалоге.
            Dim КодировкаФайла As Encoding
            ' FilterIndex is 1-based: 2 and 5 are UTF-8, 3 is Windows-1251, and 1, 4 and 6 are
            ' CP866. Encoding.UTF8 makes StreamWriter write a byte order mark. Characters missing
            ' from 1251, such as box drawing, are replaced on write.
            Select Case ОкноСохранения.FilterIndex
                Case 2, 5
                    КодировкаФайла = Encoding.UTF8
                Case 3
                    КодировкаФайла = Encoding.GetEncoding(1251)
                Case Else
                    КодировкаФайла = Encoding.GetEncoding(866)
            End Select

            Try
                ' False overwrites an existing file.
                Using ФайлЭкспорта As New IO.StreamWriter(ОкноСохранения.FileName, False, КодировкаФайла)
                    For Each Строка In Строки
                        ФайлЭкспорта.WriteLine(Строка)
                    Next
                End Using
                Уведомления.Показать(IO.Path.GetFileName(ОкноСохранения.FileName) & " — строк: " & Строки.Count.ToString, "Файл записан", Уведомления.ВидУведомления.Успех, 4000)
            Catch ex As Exception
                MessageBox.Show("Ошибка записи в файл:" & Environment.NewLine & ex.Message, "Запись в файл", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    'Печать строк активного окна страницами через PrintDocument (с предпросмотром по настройке).

    ''' <summary>Начало печати: снимок строк и сброс позиции.</summary>
    Private Sub Печать_НачалоДокумента(sender As Object, e As PrintEventArgs)
        ' The page handler inserts split-off text into the list, so it works on a copy. BeginPrint
        ' runs on every pass, so printing after a preview starts again from the unchanged source
        ' lines.
        _строкиПечати = New List(Of String)(_строкиПечатиИсточник)
        _индексПечати = 0
    End Sub

    ''' <summary>Одна страница: строки обрезаются по ширине поля, знак \f (ChrW(12)) начинает новую страницу.</summary>
    Private Sub Печать_СтраницаДокумента(sender As Object, e As PrintPageEventArgs)
        Using Шрифт As New Font(_печатьИмяШрифта, _печатьРазмерШрифта, FontStyle.Regular, GraphicsUnit.Point)
            ' Mono draws and measures text on the printer in points whatever the PageUnit, so the
            ' page is laid out in points, where Windows agrees. MarginBounds is in hundredths of an
            ' inch and is turned into points: 100 hundredths are 72 points.
            e.Graphics.PageUnit = GraphicsUnit.Point
            Dim Поля As New RectangleF(e.MarginBounds.Left * 0.72F, e.MarginBounds.Top * 0.72F, e.MarginBounds.Width * 0.72F, e.MarginBounds.Height * 0.72F)
            Dim ВысотаСтроки As Single = Шрифт.GetHeight(e.Graphics)
            Dim Формат As StringFormat = StringFormat.GenericTypographic
            ' One character's width is the width of 80 "X" divided by 80, which averages out
            ' rounding and assumes a fixed-pitch font. GenericTypographic leaves out the padding
            ' that would widen the result.
            Dim ШиринаЗнака As Single = e.Graphics.MeasureString(New String("X"c, 80), Шрифт, Integer.MaxValue, Формат).Width / 80.0F
            ' Example: 80 X measuring 600 units give 7.5 per character, so a margin width of 750
            ' holds 100 characters.
            Dim ЗнаковНаСтроку As Integer = CInt(Math.Floor(Поля.Width / ШиринаЗнака))
            ' At least one character is kept per line even when the margins are narrower than one
            ' character.
            If ЗнаковНаСтроку < 1 Then ЗнаковНаСтроку = 1

            Dim Верх As Single = Поля.Top
            Dim Низ As Single = Поля.Bottom

            ' The loop stops before a line whose full height would cross the bottom margin.
            While _индексПечати < _строкиПечати.Count AndAlso Верх + ВысотаСтроки <= Низ
                Dim Строка As String = _строкиПечати(_индексПечати)
                _индексПечати += 1
                ' Only the first form feed in a line is handled here. Text after it is re-inserted
                ' at the current index and read again on the next page, where further form feeds
                ' are handled the same way.
                Dim ПозицияЛиста As Integer = Строка.IndexOf(ChrW(12))

                ' A form feed at the start ends the page before anything is drawn. An empty
                ' remainder is dropped rather than printed as a blank line.
                If ПозицияЛиста = 0 Then
                    Dim Остаток As String = Строка.Substring(1)
                    If Остаток.Length > 0 Then _строкиПечати.Insert(_индексПечати, Остаток)
                    e.HasMorePages = _индексПечати < _строкиПечати.Count
                    Return
                End If

                ' Text before the form feed is drawn on this line, and the rest opens the next
                ' page.
                If ПозицияЛиста > 0 Then
                    Dim ДоЛиста As String = Строка.Substring(0, ПозицияЛиста)
                    Dim ПослеЛиста As String = Строка.Substring(ПозицияЛиста + 1)
                    If ДоЛиста.Length > ЗнаковНаСтроку Then ДоЛиста = ДоЛиста.Substring(0, ЗнаковНаСтроку)
                    If ДоЛиста.Length > 0 Then e.Graphics.DrawString(ДоЛиста, Шрифт, Brushes.Black, Поля.Left, Верх, Формат)
                    If ПослеЛиста.Length > 0 Then _строкиПечати.Insert(_индексПечати, ПослеЛиста)
                    e.HasMorePages = _индексПечати < _строкиПечати.Count
                    Return
                End If

                ' Long lines are cut at the margin, not wrapped.
                If Строка.Length > ЗнаковНаСтроку Then Строка = Строка.Substring(0, ЗнаковНаСтроку)
                If Строка.Length > 0 Then e.Graphics.DrawString(Строка, Шрифт, Brushes.Black, Поля.Left, Верх, Формат)

                Верх += ВысотаСтроки
            End While

            e.HasMorePages = _индексПечати < _строкиПечати.Count
        End Using
    End Sub

    ''' <summary>Печать из меню «Печать».</summary>
    Private Sub ПечатьToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ПечатьToolStripMenuItem.Click
        Печатать(False)
    End Sub

    ''' <summary>Печать через диалог «Печать…».</summary>
    Private Sub ПечатьСПараметрами_Click(sender As Object, e As EventArgs)
        Печатать(True)
    End Sub

    ''' <param name="показатьДиалог">True — диалог «Печать…»; False — по настройке предпросмотра.</param>
    Private Sub Печатать(показатьДиалог As Boolean)
        Dim Строки = СтрокиАктивногоОкна()
        If Строки Is Nothing OrElse Строки.Count = 0 Then
            Уведомления.Показать("В активном окне нет строк.", "Печать", Уведомления.ВидУведомления.Внимание, 4000)
            Return
        End If

        Dim Куда = РежимПечати.Печатать
        If показатьДиалог Then
            Куда = ПоказатьДиалогПечати(False)
            ' 0 means the dialog was cancelled.
            If Куда = 0 Then Return '0 — отказ от печати.
        ElseIf My.Settings.ПечатьПредпросмотр Then
            Куда = РежимПечати.Просмотр
        End If

        Try
            ' The page handlers read these fields, so the source is set before printing. Both
            ' lists are cleared in Finally, even when printing fails.
            _строкиПечатиИсточник = Строки
            Using Документ As New PrintDocument()
                ПрименитьНастройкиКДокументу(Документ)
                ПодобратьОриентациюИКегль(Документ, Строки)
                AddHandler Документ.BeginPrint, AddressOf Печать_НачалоДокумента
                AddHandler Документ.PrintPage, AddressOf Печать_СтраницаДокумента
                Try
                    If Куда = РежимПечати.Просмотр Then
                        ПоказатьПредпросмотр(Документ)
                    Else
                        Документ.Print()
                        СообщитьОбОтправке(Документ)
                    End If
                Finally
                    RemoveHandler Документ.BeginPrint, AddressOf Печать_НачалоДокумента
                    RemoveHandler Документ.PrintPage, AddressOf Печать_СтраницаДокумента
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show("Ошибка печати:" & Environment.NewLine & ex.Message, "Печать", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _строкиПечатиИсточник = Nothing
            _строкиПечати = Nothing
        End Try
    End Sub

    ''' <summary>Настройки печати → PrinterSettings документа: принтер, копии (Collate),
    '''поля. Пустое имя принтера — по умолчанию ОС.</summary>
    Private Sub ПрименитьНастройкиКДокументу(ByVal документ As PrintDocument)
        Dim Принтер = If(My.Settings.ПечатьПринтер, "").Trim
        If Принтер.Length > 0 Then
            документ.PrinterSettings.PrinterName = Принтер
            ' Copies and margins below are assigned after this check, so they also land on the
            ' replacement settings object.
            If Not документ.PrinterSettings.IsValid Then
                документ.PrinterSettings = New PrinterSettings()
                Уведомления.Показать("Принтер «" & Принтер & "» недоступен — печать на принтере по умолчанию.", "Печать", Уведомления.ВидУведомления.Внимание, 4000)
            End If
        End If

        документ.PrinterSettings.Copies = CShort(Math.Max(1, Math.Min(99, My.Settings.ПечатьКопий)))
        документ.PrinterSettings.Collate = True

        документ.DefaultPageSettings.Margins.Left = My.Settings.ПечатьПолеЛево
        документ.DefaultPageSettings.Margins.Right = My.Settings.ПечатьПолеПраво
        документ.DefaultPageSettings.Margins.Top = My.Settings.ПечатьПолеВерх
        документ.DefaultPageSettings.Margins.Bottom = My.Settings.ПечатьПолеНиз
    End Sub

    ''' <summary>Автоподбор ориентации и размера: ориентация — в которой влезает
    '''длиннейшая строка; если не влезает ни в какой — альбомная, и кегль
    '''уменьшается, но не ниже 5 пунктов.</summary>
    Private Sub ПодобратьОриентациюИКегль(ByVal документ As PrintDocument, ByVal строки As List(Of String))
        _печатьАльбомная = My.Settings.ПечатьАльбомная
        ' The saved size is clamped to 5..МаксКегльПечати (14).
        _печатьРазмерШрифта = Math.Max(5, Math.Min(МаксКегльПечати, My.Settings.ПечатьРазмерШрифта))
        _печатьИмяШрифта = ПроверенноеИмяШрифта(My.Settings.ПечатьШрифт)

        If My.Settings.ПечатьАвтоПодбор Then
            Dim Длинейшая = НаибольшаяДлинаСтроки(строки)
            If Длинейшая > 0 Then
                Dim Размер = документ.DefaultPageSettings.PaperSize
                ' Paper size and margins are both in hundredths of an inch. Only the left and
                ' right margins are subtracted, from the height as well, because the height is the
                ' line width in landscape. Example: 827 × 1169 paper with 50 + 50 margins gives
                ' 727 portrait and 1069 landscape.
                Dim ПолеСотых = My.Settings.ПечатьПолеЛево + My.Settings.ПечатьПолеПраво 'поля слева и справа из настройки
                Dim ШиринаПолей = Размер.Width - ПолеСотых
                Dim ВысотаПолей = Размер.Height - ПолеСотых

                ' Portrait wins whenever the longest line fits in it, whatever orientation is
                ' saved.
                If ЗнаковВСтроке(ШиринаПолей, _печатьИмяШрифта, _печатьРазмерШрифта) >= Длинейшая Then
                    _печатьАльбомная = False
                ElseIf ЗнаковВСтроке(ВысотаПолей, _печатьИмяШрифта, _печатьРазмерШрифта) >= Длинейшая Then
                    _печатьАльбомная = True
                Else
                    _печатьАльбомная = True
                    ' The size drops one point at a time down to 5. If the longest line still does
                    ' not fit at 5, it is cut when printed.
                    While _печатьРазмерШрифта > 5 AndAlso ЗнаковВСтроке(ВысотаПолей, _печатьИмяШрифта, _печатьРазмерШрифта) < Длинейшая
                        _печатьРазмерШрифта -= 1
                    End While
                End If
            End If
        End If

        ' Mono also hands Landscape on to CUPS, which turns the pages after the first once more, so
        ' there a landscape page is the paper with its sides swapped.
        If _печатьАльбомная AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
            Dim Бумага = документ.DefaultPageSettings.PaperSize
            документ.DefaultPageSettings.PaperSize = New PaperSize(Бумага.PaperName, Бумага.Height, Бумага.Width)
        Else
            документ.DefaultPageSettings.Landscape = _печатьАльбомная
        End If
    End Sub

    ''' <summary>Длина самой длинной строки с учётом страниц (\f). Концевые пробелы
    '''не считаются.</summary>
    Private Shared Function НаибольшаяДлинаСтроки(ByVal строки As List(Of String)) As Integer
        Dim Наибольшая = 0
        For Each Строка In строки
            If Строка Is Nothing Then Continue For
            ' Each piece between form feeds prints on its own line, so pieces are measured
            ' separately. Trailing spaces are not counted.
            For Each Часть In Строка.Split(ChrW(12))
                Dim Длина = Часть.TrimEnd.Length
                If Длина > Наибольшая Then Наибольшая = Длина
            Next
        Next
        Return Наибольшая
    End Function

    ''' <summary>Имя шрифта печати — только из установленных в системе; иначе — Courier New.</summary>
    Private Shared Function ПроверенноеИмяШрифта(ByVal имя As String) As String
        Dim ИмяШрифта = If(имя, "").Trim
        If ИмяШрифта.Length = 0 Then Return ШрифтПечатиПоУмолчанию
        Try
            Using Проба As New Font(ИмяШрифта, 9)
                ' When a family is not installed, Font substitutes another one, so a differing
                ' Name means the requested font is absent.
                If String.Equals(Проба.Name, ИмяШрифта, StringComparison.OrdinalIgnoreCase) Then Return ИмяШрифта
            End Using
        Catch
        End Try
        Return ШрифтПечатиПоУмолчанию
    End Function

    ''' <summary>Сколько знаков влезет в строку шириной ширинаСотых (сотые дюйма)
    '''при этом шрифте и кегле, с запасом в один знак.</summary>
    Private Shared Function ЗнаковВСтроке(ByVal ширинаСотых As Integer, ByVal имяШрифта As String, ByVal кегль As Integer) As Integer
        If ширинаСотых <= 0 Then Return 0
        ' Measured on a 1×1 screen bitmap, not on the printer's Graphics, so the result can differ
        ' from what the page handler measures. The spare character covers part of that difference.
        ' The width is taken in points, as the page handler measures it. Mono gives the same numbers
        ' in any PageUnit, and its printer draws them as points.
        Using Экран As New Bitmap(1, 1)
            Using Г As Graphics = Graphics.FromImage(Экран)
                Г.PageUnit = GraphicsUnit.Point
                Using Проба As New Font(имяШрифта, кегль, FontStyle.Regular, GraphicsUnit.Point)
                    Dim ШиринаЗнака = Г.MeasureString(New String("X"c, 80), Проба, Integer.MaxValue, StringFormat.GenericTypographic).Width
                    If ШиринаЗнака <= 0 Then Return 0
                    ' Points are turned into hundredths of an inch to match paper and margin
                    ' sizes. Example: 80 X of 432 points give 5.4 points per character, i.e.
                    ' 7.5 hundredths; a width of 727 gives floor(96.9) = 96, minus the spare
                    ' character 95.
                    Dim ШиринаЗнакаДюймы As Double = ШиринаЗнака / 80.0 / 72 * 100 'в сотых дюйма
                    Return CInt(Math.Floor(ширинаСотых / ШиринаЗнакаДюймы)) - 1
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Предпросмотр в своём окне; печать — если в окне выбрана печать.</summary>
    Private Sub ПоказатьПредпросмотр(ByVal документ As PrintDocument)
        ' Mono's preview leaves its own controller on the document, so printing puts this one back.
        Dim Контроллер = документ.PrintController
        Using Окно As New ОкноПредпросмотраПечати
            Окно.Document = документ
            Окно.Text = "Предпросмотр печати — F5 или Enter — печать     Esc — закрыть"
            Окно.WindowState = FormWindowState.Maximized
            Окно.ShowDialog(Me)
            ' Printing after the preview runs the document again, and BeginPrint takes a fresh
            ' copy of the lines.
            If Окно.НадоПечатать Then
                документ.PrintController = Контроллер
                документ.Print()
                СообщитьОбОтправке(документ)
            End If
        End Using
    End Sub

    'Уведомление об отправке на принтер.
    Private Shared Sub СообщитьОбОтправке(ByVal документ As PrintDocument)
        Dim Копий = документ.PrinterSettings.Copies
        Dim Текст = документ.PrinterSettings.PrinterName
        If Копий > 1 Then Текст &= ", комплектов: " & Копий.ToString
        Уведомления.Показать(Текст, "Отправлено на печать", Уведомления.ВидУведомления.Успех, 4000)
    End Sub
End Class
