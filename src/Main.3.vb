' Main MDI window: it wires up every newly opened form, keeps child windows maximized or laid out
' in the chosen window mode, and remembers the last normal child size. Menu and toolbar handlers
' open child forms and modal dialogs, and toggle options that are saved at once and pushed to open
' children. The base year and reporting period live in ГлобДанные; changing the year moves both
' period ends into that year and refreshes the toolbar fields and title. Pending maximizes are
' kept in a countdown dictionary that ОформитьВновьОткрытые fills and retries. On closing, the
' period, main window geometry, window mode and last child size are written to My.Settings.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Основное окно программы с элементами интерфейса

    Public WithEvents UptiWatcher As IO.FileSystemWatcher

    'Множество оформленных дочерних окон — чтобы не оформлять повторно и отписаться
    'Дочерние окна, ожидающие разворота под «во весь экран». MDI-клиент создаёт
    'дочернее окно лишь в цикле обработки сообщений, поэтому разворот не всегда
    'срабатывает с первого раза — повторные попытки подталкивают его до удачи.
    'Последний нормальный (неразвёрнутый) размер дочернего окна — чтобы новые
    'окна создавались с размером по последнему
    'Единственный экземпляр калькулятора: плавающая панель, не родитель других окон


    Private Sub ОформитьВновьОткрытые(отправитель As Object, аргументы As EventArgs)
        'Доукрашиваем вновь открытые окна
        For Each окно In Application.OpenForms.Cast(Of Form)().ToArray()
            ' OpenForms lists every open form, not only MDI children. Add returns False for a form
            ' already in the set, so each form is wired up once, and disposed forms are skipped.
            If окно.IsDisposed OrElse Not _оформленныеОкна.Add(окно) Then Continue For
            ' Removing the form on close keeps the set from holding closed forms, so they are not
            ' kept alive by it.
            AddHandler окно.FormClosed,
                Sub() _оформленныеОкна.Remove(окно)

            ' Every tracked form reports size changes, but ДочернееИзменилоРазмер keeps only sizes
            ' of normal-state MDI children of this window.
            AddHandler окно.SizeChanged, AddressOf ДочернееИзменилоРазмер

            'Созданные в режиме «во весь экран» окна сразу разворачиваем
            ПодтвердитьПолноэкранныйРежим(окно)
            'в режимах плитки и каскада — укладываем с остальными
            If окно.MdiParent Is Me Then ПрименитьРаскладкуОкон()

            ' Maximize and layout run before styling, and styling is skipped entirely while the
            ' system appearance is selected.
            If Not Оформление.Системная Then ОформитьОкно(окно)
        Next

        ДовернутьРазворот()
    End Sub

    ''' <summary>Ещё раз пробует развернуть дочерние окна, дождавшиеся своей очереди</summary>
    Private Sub ДовернутьРазворот()
        ' Most calls have nothing pending, so the loop is skipped.
        If _ждутРазворота.Count = 0 Then Return

        ' The loop runs over a snapshot of the keys, so entries can be removed or decremented
        ' while it runs.
        For Each окно In _ждутРазворота.Keys.ToArray()
            ' An entry is dropped once its window is gone, belongs to another parent, is already
            ' maximized or has no attempts left.
            If окно.IsDisposed OrElse окно.MdiParent IsNot Me OrElse
               окно.WindowState = FormWindowState.Maximized OrElse
               _ждутРазворота(окно) <= 0 Then
                _ждутРазворота.Remove(окно)
            Else
                ' Counting down bounds the retries. With a stored value of 2, the first call sets
                ' it to 1 and maximizes, the second sets it to 0 and maximizes, and the third
                ' removes the entry.
                _ждутРазворота(окно) -= 1
                окно.WindowState = FormWindowState.Maximized
            End If
        Next
    End Sub

    ''' <summary>Разворачивает только что созданное дочернее окно, если выставлен
    ''' режим «во весь экран» и окно не диалог выбора</summary>
    Private Sub ПодтвердитьПолноэкранныйРежим(окно As Form)
        ' Only MDI children of this window are maximized, and only in full-screen mode. Selection
        ' dialogs and already maximized windows are left alone.
        If Not РежимВоВесьЭкран OrElse окно.MdiParent IsNot Me OrElse
           ЭтоДиалогВыбора(окно) OrElse окно.WindowState = FormWindowState.Maximized Then Return

        окно.WindowState = FormWindowState.Maximized
        ' The first assignment may not take while the MDI client is still creating the child, so
        ' the window is queued for ДовернутьРазворот to retry.
        _ждутРазворота(окно) = ПопытокРазворота
    End Sub

    ''' <summary>
    ''' Handler for SizeChanged on every form wired in ОформитьВновьОткрытые. The sender is checked
    ''' because the same handler serves all of them.
    ''' </summary>
    Private Sub ДочернееИзменилоРазмер(отправитель As Object, аргументы As EventArgs)
        Dim окно = TryCast(отправитель, Form)
        ' Only a normal-state, non-dialog child of this window with a positive size counts.
        ' Maximized or minimized sizes would otherwise overwrite the size new windows should get.
        If окно IsNot Nothing AndAlso Not окно.IsDisposed AndAlso окно.MdiParent Is Me AndAlso
           Not ЭтоДиалогВыбора(окно) AndAlso окно.WindowState = FormWindowState.Normal AndAlso
           окно.Width > 0 AndAlso окно.Height > 0 Then
            ' Saved on closing by ЗапомнитьСостояниеДочерних as the child width and height.
            _размерДочернего = окно.Size
        End If
    End Sub

    ''' <summary>
    ''' Each TryCast is independent, so a form of one of the three types gets that type's theme
    ''' call, and any other form is left unchanged.
    ''' </summary>
    Private Shared Sub ДооформитьРедактор(окно As Form)
        Dim дерево = TryCast(окно, ДеревоВидов)
        If дерево IsNot Nothing Then дерево.ПрименитьТему()

        Dim редактор = TryCast(окно, РедакторСкриптов)
        ' The editor's own ТёмнаяТема flag is passed back, so it keeps its current dark or light
        ' choice.
        If редактор IsNot Nothing Then редактор.ПрименитьТему(редактор.ТёмнаяТема)

        Dim помощь = TryCast(окно, ПомощьОкно)
        If помощь IsNot Nothing Then помощь.ПрименитьТему()
    End Sub


    ''' <summary>
    ''' Turns a screen point into MDI client coordinates. Before the client exists, the screen point
    ''' comes back unchanged.
    ''' </summary>
    Friend Function ТочкаВОбластиMDI(экранная As Point) As Point
        If _mdiClient Is Nothing Then Return экранная

        Return _mdiClient.PointToClient(экранная)
    End Function


    ''' <summary>Размер области MDI-дочерних окон — то, во что они укладываются;
    ''' при нулевом MdiClient (ещё не создан) берётся клиентская область формы</summary>
    Friend ReadOnly Property РазмерОбластиMDI As Size
        Get
            If _mdiClient IsNot Nothing Then Return _mdiClient.ClientSize

            Return ClientSize
        End Get
    End Property

    ''' <summary>Запрос года базы у пользователя: Сервер сообщает только свой
    ''' системный год</summary>
    Private Sub ГодБазы_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The field is pre-filled with the current base year. Cancel returns an empty string,
        ' which the next check treats like blank input.
        Dim рез = InputBox("Год, к которому относятся данные на Сервере." & vbCrLf &
                           "Сервер сообщает только свой системный год, поэтому " &
                           "для базы прошлых лет год указывается здесь.", "Год базы",
                           CStr(ГлобДанные.ГодБазы))
        ' Cancel or blank input leaves the year untouched.
        If рез Is Nothing OrElse рез.Trim.Length = 0 Then Return

        Dim год As Integer
        ' The trimmed text must be a whole number in range. " 2023 " passes, while "99" or "20x3"
        ' shows the warning and changes nothing.
        If Not Integer.TryParse(рез.Trim, год) OrElse год < 1900 OrElse год > 2999 Then
            MessageBox.Show("Год должен быть числом от 1900 до 2999.", "Год базы",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ПрименитьГодБазы(год)
        ЗапомнитьГодБазы(ГлобДанные.КатОбмена, год)
    End Sub

    ''' <summary>Год базы: переносит начало и конец отчётного периода на этот год.
    ''' Ничего не делает, если год как в базе</summary>
    Public Sub ПрименитьГодБазы(год As Integer)
        ' The same year is a no-op, so the period dates keep their days and the title is not
        ' redrawn.
        If год = ГлобДанные.ГодБазы Then Return

        ГлобДанные.ГодБазы = год
        ГлобДанные.НачальнаяДата = ПеренестиВГод(ГлобДанные.НачальнаяДата, год)
        ГлобДанные.КонечнаяДата = ПеренестиВГод(ГлобДанные.КонечнаяДата, год)
        НачПериодаПанельИнстрТекстПоле.Text = " с " & ГлобДанные.НачальнаяДата
        КонПериодаПанельИнстрТекстПоле.Text = " по " & ГлобДанные.КонечнаяДата
        ОбновитьЗаголовок()
    End Sub

    ''' <summary>Дата с переносом в указанный год; день не выходит за конец месяца</summary>
    Private Function ПеренестиВГод(дата As Date, год As Integer) As Date
        ' A date already in the target year is returned without its time part.
        If дата.Year = год Then Return дата.Date
        ' Dates before 1900 carry no usable month or day, so 1 January of the target year is used.
        If дата.Year < 1900 Then Return New Date(год, 1, 1) 'даты до 1900-го года ничего не значат
        ' The day is clamped to the month length. 29 Feb 2024 moved to 2023 gives 28 Feb 2023,
        ' while 31 Jan 2024 moved to 2023 stays 31 Jan.
        Return New Date(год, дата.Month, Math.Min(дата.Day, Date.DaysInMonth(год, дата.Month)))
    End Function

    ''' <summary>Название окна с указанием выбранных меток</summary>
    Public Sub ОбновитьЗаголовок()
        ' The title joins the data mark, login and base year, ending for example with "; 2023 г.".
        Text = "Финансы без проблем; " & ГлобДанные.МеткаДанных & "; " & ГлобДанные.Логин &
               "; " & ГлобДанные.ГодБазы & " г."
    End Sub

    '''<summary>Очистить историю ввода полей</summary>
    Private Sub ЗабытьИсториюПолей_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only on Yes are both the field history and the recent commands cleared. The favourites
        ' menu is then rebuilt so the cleared recent entries disappear from it.
        If MessageBox.Show("Забыть всё, что вводилось в поля вопросов и в строку запроса?",
            "История полей", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            ПоляВвода.ОчиститьИсторию()
            ИзбранноеКоманд.ОчиститьНедавние()
            ПерестроитьМенюИзбранного()
        End If
    End Sub

    ''' <summary>Показать калькулятор; повторный вызов активирует открытый</summary>
    Public Sub ОткрытьКалькулятор()
        'Цель переноса — самый вложенный активный контрол активного дочернего окна
        Dim цель As Control = Nothing
        ' Containers such as user controls have their own ActiveControl, so the walk goes down to
        ' the innermost focused control. With no active child, the target stays Nothing.
        If ActiveMdiChild IsNot Nothing Then
            цель = ActiveMdiChild.ActiveControl
            While TypeOf цель Is ContainerControl AndAlso DirectCast(цель, ContainerControl).ActiveControl IsNot Nothing
                цель = DirectCast(цель, ContainerControl).ActiveControl
            End While
        End If

        ' A new calculator is created only if none exists or the previous one was closed and
        ' disposed. Otherwise the open instance is reused.
        If _калькулятор Is Nothing OrElse _калькулятор.IsDisposed Then _калькулятор = New Калькулятор
        ' The target is reset on every call, so reopening retargets the calculator to whatever
        ' control is focused now.
        _калькулятор.ЦельПереноса = цель

        ' A visible calculator is just brought forward. Show(Me) makes this window its owner, so
        ' it stays above it as a floating panel.
        If _калькулятор.Visible Then
            _калькулятор.Activate()
        Else
            _калькулятор.Show(Me)
        End If
    End Sub


    ''' <summary>
    ''' Toggles comma formatting of numbers and refreshes every MDI child so the figures are redrawn
    ''' in the new format.
    ''' </summary>
    Private Sub ЧислаСЗапятыми_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        My.Settings.ЧислаСЗапятыми = Not My.Settings.ЧислаСЗапятыми   'переключаем настроечную переменную
        _пунктЧислаСЗапятыми.Checked = My.Settings.ЧислаСЗапятыми   'устанавливаем пункт в меню
        My.Settings.Save() 'и сохраняем его состояние в файле настроек на диске
        ОбновитьВсеДочерние()
    End Sub


    ''' <summary>
    ''' Same pattern as the comma option: toggle, mark the menu item, save, then refresh all
    ''' children.
    ''' </summary>
    Private Sub ЧислаСКопейками_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        My.Settings.ЧислаСКопейками = Not My.Settings.ЧислаСКопейками
        _пунктЧислаСКопейками.Checked = My.Settings.ЧислаСКопейками
        My.Settings.Save()
        ОбновитьВсеДочерние()
    End Sub


    ''' <summary>
    ''' Unlike the two number options, this toggle only saves the setting and does not refresh open
    ''' windows.
    ''' </summary>
    Private Sub ХранитьПервичные_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        My.Settings.ХранитьПервичные = Not My.Settings.ХранитьПервичные
        _пунктХранитьПервичные.Checked = My.Settings.ХранитьПервичные
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' The new value is the inverse of the saved one, so each click flips the mode.
    ''' </summary>
    Private Sub ОперацииСвернуто_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        УстановитьОперацииСвернуто(Not My.Settings.ОперацииСвернуто)
    End Sub


    ''' <summary>Применяет и запоминает режим «показывать операции свернутыми»
    ''' и обновляет открытые журналы</summary>
    Friend Sub УстановитьОперацииСвернуто(значение As Boolean)
        ' An unchanged value skips the save and the journal reloads.
        If My.Settings.ОперацииСвернуто = значение Then Return

        My.Settings.ОперацииСвернуто = значение
        _пунктОперацииСвернуто.Checked = значение
        My.Settings.Save()

        ' Only operation journals depend on this mode, so only they are reloaded.
        For Each дочернее In MdiChildren
            If TypeOf дочернее Is ЖурОпераций Then DirectCast(дочернее, ЖурОпераций).Обновить()
        Next
    End Sub


    Private Sub Оформление_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ПоказатьДиалогОформления()
    End Sub


    Private Sub НастройкаПечати_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ПоказатьДиалогПечати(True)
    End Sub

    ''' <summary>Окно оформления: три цвета и три шрифта. Собрано в коде, чтобы
    ''' не заводить ещё одну форму</summary>
    Private Sub ПоказатьДиалогОформления()
        ' Defaults are used only by the "По умолчанию" button and reach the settings only if the
        ' dialog ends with OK.
        Dim умолчЦветСинтаксиса = Color.FromArgb(255, 0, 0)
        Dim умолчЦветКомментария = Color.FromArgb(176, 176, 176)
        Dim умолчЦветФонаОшибки = Color.FromArgb(255, 200, 200)
        Dim умолчШрифтРедактора = New Font(ШрифтПечатиПоУмолчанию, 9)
        Dim умолчШрифтОтчФормы = New Font(ШрифтПечатиПоУмолчанию, 9)
        Dim умолчШрифтЖурнала = New Font(ШрифтПечатиПоУмолчанию, 8)

        ' Working copies are captured by the button lambdas, so My.Settings stays untouched until
        ' OK.
        Dim цветСинтаксиса = My.Settings.ЦветСинтаксиса
        Dim цветКомментария = My.Settings.ЦветКомментария
        Dim цветФонаОшибки = My.Settings.ЦветФонаОшибки
        Dim шрифтРедактора = My.Settings.ШрифтРедактора
        Dim шрифтОтчФормы = My.Settings.ШрифтОтчФормы
        Dim шрифтЖурнала = My.Settings.ШрифтЖурнала

        ' Using disposes the dialog and its controls on every exit, including the early Return
        ' after Cancel.
        Using окно = New Form()
            окно.Text = "Оформление"
            окно.FormBorderStyle = FormBorderStyle.FixedDialog
            окно.MinimizeBox = False
            окно.MaximizeBox = False
            окно.ShowInTaskbar = False
            окно.StartPosition = FormStartPosition.CenterParent
            окно.ClientSize = New Size(460, 310)

            ' Controls are placed at fixed pixel positions, and Масштаб.ПрименитьКОкну is applied
            ' to the whole window just before it is shown.
            Dim цветГруппа As New GroupBox With {.Text = "Цвета редактора", .Left = 10, .Top = 8, .Width = 440, .Height = 120}
            окно.Controls.Add(цветГруппа)

            Dim метЦветСинтаксиса As New Label With {.Text = "Синтаксис:", .Left = 10, .Top = 24, .Width = 120, .AutoSize = False}
            Dim кнЦветСинтаксиса As New Button With {.Left = 140, .Top = 20, .Width = 60, .Height = 24, .BackColor = цветСинтаксиса, .Text = ""}
            цветГруппа.Controls.AddRange({метЦветСинтаксиса, кнЦветСинтаксиса})
            ' Each colour button opens a ColorDialog seeded with the working colour. OK updates
            ' both the working copy and the button swatch, and Cancel leaves both as they were.
            AddHandler кнЦветСинтаксиса.Click,
                Sub()
                    Using диалог As New ColorDialog With {.Color = цветСинтаксиса}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            цветСинтаксиса = диалог.Color
                            кнЦветСинтаксиса.BackColor = диалог.Color
                        End If
                    End Using
                End Sub

            Dim метЦветКомментария As New Label With {.Text = "Комментарии:", .Left = 10, .Top = 56, .Width = 120, .AutoSize = False}
            Dim кнЦветКомментария As New Button With {.Left = 140, .Top = 52, .Width = 60, .Height = 24, .BackColor = цветКомментария, .Text = ""}
            цветГруппа.Controls.AddRange({метЦветКомментария, кнЦветКомментария})
            AddHandler кнЦветКомментария.Click,
                Sub()
                    Using диалог As New ColorDialog With {.Color = цветКомментария}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            цветКомментария = диалог.Color
                            кнЦветКомментария.BackColor = диалог.Color
                        End If
                    End Using
                End Sub

            Dim метЦветОшибки As New Label With {.Text = "Фон ошибки:", .Left = 10, .Top = 88, .Width = 120, .AutoSize = False}
            Dim кнЦветОшибки As New Button With {.Left = 140, .Top = 84, .Width = 60, .Height = 24, .BackColor = цветФонаОшибки, .Text = ""}
            цветГруппа.Controls.AddRange({метЦветОшибки, кнЦветОшибки})
            AddHandler кнЦветОшибки.Click,
                Sub()
                    Using диалог As New ColorDialog With {.Color = цветФонаОшибки}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            цветФонаОшибки = диалог.Color
                            кнЦветОшибки.BackColor = диалог.Color
                        End If
                    End Using
                End Sub

            Dim шрифтГруппа As New GroupBox With {.Text = "Шрифты", .Left = 10, .Top = 135, .Width = 440, .Height = 120}
            окно.Controls.Add(шрифтГруппа)
            ' Gives the label text for a font, for example a 9-point font named X shows as "X, 9
            ' пт".
            Dim описаниеШрифта = Function(шр As Font) шр.Name & ", " & шр.Size & " пт"
            Dim метСинтаксиса As New Label With {.Text = "Редактор скриптов:", .Left = 10, .Top = 24, .Width = 140, .AutoSize = False}
            Dim описатСинтаксиса As New Label With {.Text = описаниеШрифта(шрифтРедактора), .Left = 160, .Top = 24, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнШрифтСинтаксиса As New Button With {.Text = "Шрифт…", .Left = 330, .Top = 20, .Width = 80, .Height = 24}
            шрифтГруппа.Controls.AddRange({метСинтаксиса, описатСинтаксиса, кнШрифтСинтаксиса})
            AddHandler кнШрифтСинтаксиса.Click,
                Sub()
                    ' Font buttons follow the same pattern as colours: the dialog starts from the
                    ' working font, and only OK replaces it and its description label.
                    Using диалог As New FontDialog With {.Font = шрифтРедактора}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            шрифтРедактора = диалог.Font
                            описатСинтаксиса.Text = описаниеШрифта(диалог.Font)
                        End If
                    End Using
                End Sub
            Dim метФормы As New Label With {.Text = "Отчётная форма:", .Left = 10, .Top = 56, .Width = 140, .AutoSize = False}
            Dim описатФормы As New Label With {.Text = описаниеШрифта(шрифтОтчФормы), .Left = 160, .Top = 56, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнШрифтФормы As New Button With {.Text = "Шрифт…", .Left = 330, .Top = 52, .Width = 80, .Height = 24}
            шрифтГруппа.Controls.AddRange({метФормы, описатФормы, кнШрифтФормы})
            AddHandler кнШрифтФормы.Click,
                Sub()
                    Using диалог As New FontDialog With {.Font = шрифтОтчФормы}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            шрифтОтчФормы = диалог.Font
                            описатФормы.Text = описаниеШрифта(диалог.Font)
                        End If
                    End Using
                End Sub
            Dim метЖурнала As New Label With {.Text = "Журнал операций:", .Left = 10, .Top = 88, .Width = 140, .AutoSize = False}
            Dim описатЖурнала As New Label With {.Text = описаниеШрифта(шрифтЖурнала), .Left = 160, .Top = 88, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнШрифтЖурнала As New Button With {.Text = "Шрифт…", .Left = 330, .Top = 84, .Width = 80, .Height = 24}
            шрифтГруппа.Controls.AddRange({метЖурнала, описатЖурнала, кнШрифтЖурнала})
            AddHandler кнШрифтЖурнала.Click,
                Sub()
                    Using диалог As New FontDialog With {.Font = шрифтЖурнала}
                        If диалог.ShowDialog(окно) = System.Windows.Forms.DialogResult.OK Then
                            шрифтЖурнала = диалог.Font
                            описатЖурнала.Text = описаниеШрифта(диалог.Font)
                        End If
                    End Using
                End Sub

            ' Buttons with a DialogResult close the modal window by themselves. AcceptButton and
            ' CancelButton map Enter and Esc to them.
            Dim кнДефолт As New Button With {.Text = "По умолчанию", .Left = 10, .Top = 268, .Width = 120, .Height = 28}
            Dim кнОК As New Button With {.Text = "OK", .Left = 260, .Top = 268, .Width = 80, .Height = 28, .DialogResult = System.Windows.Forms.DialogResult.OK}
            Dim кнОтмена As New Button With {.Text = "Отмена", .Left = 350, .Top = 268, .Width = 80, .Height = 28, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
            окно.Controls.AddRange({кнДефолт, кнОК, кнОтмена})
            окно.AcceptButton = кнОК
            окно.CancelButton = кнОтмена
            ' Resets only the working copies and what the dialog shows. Nothing is saved unless OK
            ' follows.
            AddHandler кнДефолт.Click,
            Sub()
                цветСинтаксиса = умолчЦветСинтаксиса : кнЦветСинтаксиса.BackColor = умолчЦветСинтаксиса
                цветКомментария = умолчЦветКомментария : кнЦветКомментария.BackColor = умолчЦветКомментария
                цветФонаОшибки = умолчЦветФонаОшибки : кнЦветОшибки.BackColor = умолчЦветФонаОшибки
                шрифтРедактора = умолчШрифтРедактора : описатСинтаксиса.Text = описаниеШрифта(умолчШрифтРедактора)
                шрифтОтчФормы = умолчШрифтОтчФормы : описатФормы.Text = описаниеШрифта(умолчШрифтОтчФормы)
                шрифтЖурнала = умолчШрифтЖурнала : описатЖурнала.Text = описаниеШрифта(умолчШрифтЖурнала)
            End Sub
            Масштаб.ПрименитьКОкну(окно)

            ' Cancel or closing the window leaves all six settings as they were.
            If окно.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return

            My.Settings.ЦветСинтаксиса = цветСинтаксиса
            My.Settings.ЦветКомментария = цветКомментария
            My.Settings.ЦветФонаОшибки = цветФонаОшибки
            My.Settings.ШрифтРедактора = шрифтРедактора
            My.Settings.ШрифтОтчФормы = шрифтОтчФормы
            My.Settings.ШрифтЖурнала = шрифтЖурнала
            ' Settings are saved before children are refreshed, so the ПрименитьОформление calls
            ' below can read the new values.
            My.Settings.Save()

            'Цвета и шрифты обновляем уже на месте, без переоткрытия дочерних окон
            For Each дочернее In MdiChildren
                ' Only script editors, report forms and operation journals are refreshed here.
                ' Other children are not touched.
                If TypeOf дочернее Is РедакторСкриптов Then
                    DirectCast(дочернее, РедакторСкриптов).ПрименитьОформление()
                ElseIf TypeOf дочернее Is ОтчФорма Then
                    DirectCast(дочернее, ОтчФорма).ПрименитьОформление()
                ElseIf TypeOf дочернее Is ЖурОпераций Then
                    DirectCast(дочернее, ЖурОпераций).ПрименитьОформление()
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs ОбновитьФормуАвто on each MDI child so option changes show in all open windows.
    ''' </summary>
    Private Sub ОбновитьВсеДочерние()
        For Each окноМдй In MdiChildren
            ОбновитьФормуАвто(окноМдй)
        Next
    End Sub


    ''' <summary>
    ''' Despite its name, this handles Shown, which fires once when the window is first displayed,
    ''' so the settings-file message appears at most once per run.
    ''' </summary>
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        'Показываем сообщение о чтении файла настроек, если оно есть
        If ФайлНастроек.СообщениеОЧтении IsNot Nothing Then
            Уведомления.Показать(ФайлНастроек.СообщениеОЧтении,
                "Настройки клиента", Уведомления.ВидУведомления.Внимание, 15000)
        End If
    End Sub

    ''' <summary>
    ''' The flag is read before Using disposes the login window. Follow-up work runs only after a
    ''' successful login.
    ''' </summary>
    Private Sub EnterToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ПодключКСерверуГлМеню.Click
        Dim входВыполнен As Boolean
        Using окно As New Регистрация()
            окно.Text = "Подключение к Серверу"
            Оформление.ПрименитьКОкну(окно)
            окно.ShowDialog()
            входВыполнен = окно.ВходВыполнен
        End Using

        If входВыполнен Then ПослеПовторногоВхода()
    End Sub

    ''' <summary>После повторного входа: переводим наблюдение на каталог обмена,
    ''' перестраиваем меню избранного и выполняем стартовые запросы</summary>
    Private Sub ПослеПовторногоВхода()
        ' If() turns a missing exchange folder into an empty string, so the comparisons below
        ' never see Nothing.
        Dim катОбмена = If(ГлобДанные.КатОбмена, "")
        ' The comparison ignores case and trailing backslashes, so "C:\X\" and "c:\x" count as the
        ' same folder and the watcher is left alone.
        If Not String.Equals(If(UptiWatcher.Path, "").TrimEnd("\"c),
                             катОбмена.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
            ' Setting Path throws for a folder that doesn't exist. The exception is swallowed and
            ' the watcher keeps its old path.
            Try
                UptiWatcher.Path = катОбмена.TrimEnd("\"c)
            Catch
            End Try
        End If

        ОтложитьПерестройкуМенюИзбранного()
        ВыполнитьСтартовыеЗапросы()
    End Sub

    ''' <summary>Выполняет отложенные стартовые запросы и, если включено,
    ''' проверяет связь</summary>
    Private Sub ВыполнитьСтартовыеЗапросы()
        ' A snapshot is taken and the list cleared first, so each queued query runs once, and any
        ' query queued during the loop stays for the next run.
        Dim отложенные = ГлобДанные.СтартовыеЗапросы.ToArray()
        ГлобДанные.СтартовыеЗапросы.Clear()
        For Each шимяПозиция In отложенные
            ЗапросыКСерверуФорма.ЗапросОтвет(шимяПозиция, "", True)
        Next

        ' The connection check runs only when its menu item exists and is checked.
        If _пунктПроверкаСвязи IsNot Nothing AndAlso _пунктПроверкаСвязи.Checked Then ПроверитьСвязьСейчас()
    End Sub

    ''' <summary>
    ''' Each call opens a new query-list window, so several can be open at once.
    ''' </summary>
    Friend Sub ОткрытьСписокЗапросов()
        Dim запросыФорма = New ЗапросыКСерверуФорма()

        запросыФорма.MdiParent = Me
        запросыФорма.Text = "Запрос к Серверу"
        запросыФорма.Show()
    End Sub

    Friend Sub ОткрытьФормыНаКлиенте()
        Dim форма = New ФормыНаКлиенте()

        форма.MdiParent = Me
        форма.Show()
    End Sub

    'Показать содержание помощи
    Private Sub ПомощьСодержание_Click(sender As Object, e As EventArgs) Handles ПомощьСодержаниеToolStripMenuItem.Click
        ПомощьОкно.Показать(Me, "", False)
    End Sub

    'Показать таблицу клавиш
    Private Sub ПомощьКлавиши_Click(sender As Object, e As EventArgs) Handles ПомощьКлавишиToolStripMenuItem.Click
        ПомощьОкно.Показать(Me, "keys", False)
    End Sub

    'Показать сведения о программе
    Private Sub ПомощьОПрограмме_Click(sender As Object, e As EventArgs) Handles ПомощьОПрограммеToolStripMenuItem.Click
        ' The splash window is shown modally as the About box and disposed when it closes.
        Using окно As New Заставка(True)
            окно.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Пункт «Обновление программы…» меню «Помощь» — запускает окно проверки
    ''' сервера обновлений и установки свежей версии</summary>
    Private Sub ПостроитьПунктОбновления()
        ' The item is built in code and inserted directly after the About item.
        Dim пункт As New ToolStripMenuItem("Обновление программы…")
        AddHandler пункт.Click, AddressOf ПомощьОбновление_Click
        ПомощьToolStripMenuItem.DropDownItems.Insert(ПомощьToolStripMenuItem.DropDownItems.IndexOf(ПомощьОПрограммеToolStripMenuItem) + 1, пункт)
    End Sub

    ''' <summary>
    ''' Opens the update window modally. Only the restart result closes the main window.
    ''' </summary>
    Private Sub ПомощьОбновление_Click(sender As Object, e As EventArgs)
        Dim обновление As Boolean
        Using окно = New ОкноОбновления()
            Оформление.ПрименитьКОкну(окно)

            обновление = окно.ShowDialog(Me) = ОкноОбновления.РезультатПерезапуск
        End Using

        ' Close raises FormClosing, so the period and window state are saved before exit.
        If обновление Then Close()
    End Sub

    ''' <summary>Окно регистрации программы</summary>
    Private Sub ПомощьРегистрация_Click(sender As Object, e As EventArgs) Handles ПомощьРегистрацияToolStripMenuItem.Click
        Using окно As New РегистрацияПрограммы(False)
            окно.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ФормыНаКлиентеToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ФормыНаКлиентеToolStripMenuItem.Click
        ОткрытьФормыНаКлиенте()
    End Sub

    ''' <summary>
    ''' Opens a new report form loaded with the ДиррФ request. The toolbar button below does the
    ''' same.
    ''' </summary>
    Private Sub ServFormsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ФормыНаСервереГлМеню.Click
        Dim форма = New ОтчФорма

        форма.ЗапросДляОтчФормы = ГлобДанные.ДиррФ
        форма.MdiParent = Me
        форма.Text = "Формы на Сервере"
        форма.Show()
    End Sub

    Private Sub ФормыНаСервToolStripButton_Click(sender As Object, e As EventArgs) Handles ФормыНаСервToolStripButton.Click
        Dim форма = New ОтчФорма

        форма.ЗапросДляОтчФормы = ГлобДанные.ДиррФ
        форма.MdiParent = Me
        форма.Text = "Формы на Сервере"
        форма.Show()
    End Sub


    Private Sub ReqestToServToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles СписокЗапросовГлМеню.Click
        ОткрытьСписокЗапросов()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ЗапросыСерверуКнопкаМенюИнстр.Click
        ОткрытьСписокЗапросов()
    End Sub

    Private Sub PeriodToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОтчетныйПериодToolStripMenuItem.Click
        ПоказатьУстановкуПериода()
    End Sub

    Private Sub PeriodToolStripButton_Click(sender As Object, e As EventArgs) Handles PeriodToolStripButton.Click
        ПоказатьУстановкуПериода()
    End Sub

    Private Sub ПоказатьУстановкуПериода()
        ' The period dialog is modal and disposed after it closes.
        Using окноПериода As New ОтчПериод()
            окноПериода.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ЖурОперToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОперацииToolStripMenuItem.Click
        ОткрытьЖурналОпераций()
    End Sub

    Private Sub ВидыОперацийToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ВидыОперацийToolStripMenuItem.Click
        ОткрытьДеревоВидов()
    End Sub

    ''' <summary>Открыть и вернуть дерево видов операций</summary>
    Public Function ОткрытьДеревоВидов() As ДеревоВидов
        ' The new tree is returned so callers can keep working with it.
        Dim деревоВидов = New ДеревоВидов()
        деревоВидов.MdiParent = Me
        деревоВидов.Show()
        Return деревоВидов
    End Function

    ''' <summary>Открыть дерево видов операций для исправления записи журнала операций</summary>
    Public Function ОткрытьДеревоВидовДляПравки(код As String, дата As Date, позиция As String,
                                                сумма As String, коммент As String,
                                                Optional старыеЗначения As Dictionary(Of String, String) = Nothing,
                                                Optional сыроеТело As String = "") As ДеревоВидов
        ' НастроитьПерезапись runs before Show, so the tree opens already filled with the entry
        ' being corrected.
        Dim деревоВидов = New ДеревоВидов()
        деревоВидов.MdiParent = Me
        деревоВидов.НастроитьПерезапись(код, дата, позиция, сумма, коммент, старыеЗначения, сыроеТело)
        деревоВидов.Show()
        Return деревоВидов
    End Function

    Public Sub ОткрытьЖурналОпераций()
        ' Month and day parts are plain numbers without leading zeros, for example "3" and not
        ' "03".
        Dim начМесяц = CStr(ГлобДанные.НачальнаяДата.Month)
        Dim начДень = CStr(ГлобДанные.НачальнаяДата.Day)
        Dim конМесяц = CStr(ГлобДанные.КонечнаяДата.Month)
        Dim конДень = CStr(ГлобДанные.КонечнаяДата.Day)
        Dim юзер$ = "USER="
        Dim счётчикПольз As Byte = 0
        Dim запрос$ = ""

        ' Only the counts are compared. When every user is selected, the request ends with ALL;
        ' otherwise the selected logins are listed.
        If ГлобДанные.ВыбранныеПользователи.Count = ГлобДанные.Пользователи.Count Then
            запрос = "J O MC=" & начМесяц & "," & конМесяц & " " & начДень & "," & конДень & " ALL"
        Else
            ' Builds "USER=" followed by the selected logins separated by commas, with no comma
            ' before the first one.
            For Each пользователь As String In ГлобДанные.ВыбранныеПользователи
                счётчикПольз += 1

                If счётчикПольз = 1 Then
                    юзер = юзер & пользователь
                Else
                    юзер = юзер & "," & пользователь
                End If
            Next

            запрос = "J O MC=" & начМесяц & "," & конМесяц & " " & начДень & "," & конДень & " " & юзер
        End If

        ' The request is set before Show, so the journal opens with it already in place.
        Dim форма As New ЖурОпераций()
        форма.ЗапросДляЖурОпер = запрос
        форма.MdiParent = Me
        форма.Text = "Журнал операций"
        форма.Show()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Closing goes through Main_FormClosing, which saves the window state.
        Close()
    End Sub

    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The reporting period is saved, so it comes back on the next start.
        My.Settings.НачалоПериода = ГлобДанные.НачальнаяДата : My.Settings.КонецПериода = ГлобДанные.КонечнаяДата
        'Актуальное состояние — чтобы при следующем запуске окна вернулись именно в таком виде
        My.Settings.МаксГлОкно = CByte(If(WindowState = FormWindowState.Maximized, 2, 0))

        ' RestoreBounds holds the normal-state rectangle when the window is maximized or
        ' minimized, so the saved geometry is the restorable one rather than the screen-filling
        ' one.
        Dim область = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        ' An empty rectangle is not saved, so the previous geometry stays.
        If область.Width > 0 AndAlso область.Height > 0 Then
            My.Settings.ВысГлОкна = область.Height : My.Settings.ШирГлОкна = область.Width
            My.Settings.ВерхГлОкна = область.Y : My.Settings.ЛевГлОкна = область.X
        End If

        ЗапомнитьСостояниеДочерних()

        ' One save at the end writes the period, main-window and child-window values together.
        My.Settings.Save()
    End Sub

    ''' <summary>Запоминает раскладку и развёрнутость дочерних окон и последний
    ''' нормальный размер дочернего окна для следующего запуска</summary>
    Private Sub ЗапомнитьСостояниеДочерних()
        ' The current window mode is saved as a byte for the next start.
        My.Settings.РаскладкаОкон = CByte(ТекущийРежимОкон)

        ' Full screen is remembered if that mode is selected or any open child is maximized.
        Dim вЭкран = РежимВоВесьЭкран
        For Each дочернее In MdiChildren
            If Not дочернее.IsDisposed AndAlso дочернее.WindowState = FormWindowState.Maximized Then вЭкран = True
        Next

        My.Settings.МаксДочОкно = CByte(If(вЭкран, 2, 0))

        ' The child size is saved only if a normal size was recorded this session. Otherwise the
        ' previous values remain.
        If _размерДочернего.Width > 0 AndAlso _размерДочернего.Height > 0 Then
            My.Settings.ВысДочФормы = _размерДочернего.Height
            My.Settings.ШирДочФормы = _размерДочернего.Width
        End If
    End Sub


    ''' <summary>
    ''' Marks the full-screen mode, maximizes all children, then activates the current child again.
    ''' </summary>
    Private Sub МнуВоВесьЭкранToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles МнуВоВесьЭкранToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ВоВесьЭкран)
        РазвернутьВсеДочерние()
        If ActiveMdiChild IsNot Nothing Then ActiveMdiChild.Activate()
    End Sub

    ''' <summary>
    ''' The window menu is rebuilt every time it opens, so it always lists the current children and
    ''' marks the active one.
    ''' </summary>
    Private Sub windowMenu_DropDownOpening(sender As Object, e As EventArgs) Handles windowMenu.DropDownOpening
        МенюОкон.Перестроить(windowMenu, MdiChildren, ActiveMdiChild)
    End Sub

    ''' <summary>
    ''' The mode is recorded before the layout, so windows opened later are laid out the same way by
    ''' ПрименитьРаскладкуОкон.
    ''' </summary>
    Private Sub MnuCascadeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuCascadeToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.Каскад)
        LayoutMdi(MdiLayout.Cascade)
    End Sub

    ''' <summary>
    ''' Same pattern: record vertical tiling as the mode, then tile the children.
    ''' </summary>
    Private Sub MnuTileVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuTileVToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ПлиткаВертикальная)
        LayoutMdi(MdiLayout.TileVertical)
    End Sub

    ''' <summary>
    ''' Same pattern: record horizontal tiling as the mode, then tile the children.
    ''' </summary>
    Private Sub MnuTileHToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuTileHToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ПлиткаГоризонтальная)
        LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    ''' <summary>
    ''' Sends a fixed request through ЗапросОтвет, passing False for the flag that startup queries
    ''' pass as True.
    ''' </summary>
    Private Sub __sys001ToolStripButton_Click(sender As Object, e As EventArgs) Handles __sys001ToolStripButton.Click
        ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "", False)
    End Sub

    ''' <summary>Показать оборотный баланс</summary>
    Private Sub ОборотныйБалансToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОборотныйБалансToolStripMenuItem.Click
        ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "", False)
    End Sub

End Class
