' Implements the main MDI window's command handlers: menu and toolbar items open child windows
' (operations journal, report forms, kinds tree, server request list, neural-network chat) and
' modal dialogs, and closing the window stores the period and window geometry in My.Settings.
' File-system events on the UPTI file in the exchange directory update Upti.Upti1 and Upti.Upti2.
' Upti1_Изм takes a new UPTI1 value and posts a debounce-timer restart to the UI thread. The timer
' tick waits while a wizard window or a refresh is running, then refreshes the active child
' through ОбновитьФормуАвто. The lazy refresh on activation checks the same two busy flags before
' it starts. The rest exports the active window's lines to a text file in a chosen encoding and
' copies lines for a print job.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text

Partial Public Class Main
    Inherits Form

    ' Нейросети для меню: отдельный пункт для каждой.
    Private ReadOnly СетиДляМеню() As (Название As String, Описание As String)

    ' Автообновление окон при изменении UPTI: дребезг событий файловой системы
    ' через таймер. Пока открыто окно мастера - автообновление откладывается.

    ' Запомненный тип файла диалога "Записать в файл".

    ' Печать строк открытого окна.

    ''' <summary>Диалог "Оформление": цвета редактора скриптов и шрифты окон.</summary>
    Private Sub ПоказатьДиалогОформления()
        ' Factory values that the "По умолчанию" button copies back into the working locals; like
        ' any other edit, they reach the settings only if the dialog then closes with OK.
        Dim синтаксисПоУмолчанию As Color = Color.FromArgb(255, 0, 0)
        Dim комментарийПоУмолчанию As Color = Color.FromArgb(176, 176, 176)
        Dim фонОшибкиПоУмолчанию As Color = Color.FromArgb(255, 200, 200)
        Dim редакторПоУмолчанию As New Font(ШрифтПечатиПоУмолчанию, 9.0F)
        Dim отчФормаПоУмолчанию As New Font(ШрифтПечатиПоУмолчанию, 9.0F)
        Dim журналПоУмолчанию As New Font(ШрифтПечатиПоУмолчанию, 8.0F)
        ' Working copies of the six settings; every button handler edits these locals, never
        ' My.Settings, so Cancel or the close box discards all edits simply by skipping the save
        ' block.
        Dim цветСинтаксиса As Color = My.Settings.ЦветСинтаксиса
        Dim цветКомментария As Color = My.Settings.ЦветКомментария
        Dim цветФонаОшибки As Color = My.Settings.ЦветФонаОшибки
        Dim шрифтРедактора As Font = My.Settings.ШрифтРедактора
        Dim шрифтОтчФормы As Font = My.Settings.ШрифтОтчФормы
        Dim шрифтЖурнала As Font = My.Settings.ШрифтЖурнала

        ' The Using block disposes the dialog and all controls added to it; applying the result to
        ' open windows also happens inside the block, after ShowDialog returns.
        Using форма As New Form()
            форма.Text = "Оформление"
            форма.FormBorderStyle = FormBorderStyle.FixedDialog
            форма.MinimizeBox = False
            форма.MaximizeBox = False
            форма.ShowInTaskbar = False
            форма.StartPosition = FormStartPosition.CenterParent
            форма.ClientSize = New Size(460, 310)

            ' Цвета редактора
            Dim группаЦветов As New GroupBox() With {.Text = "Цвета редактора", .Left = 10, .Top = 8, .Width = 440, .Height = 120}
            форма.Controls.Add(группаЦветов)

            ' The rows sit 32 pixels apart (Top 24, 56, 88) inside the group; the label is at x=10
            ' and the swatch button at x=140.
            Dim меткаСинтаксиса As New Label() With {.Text = "Синтаксис:", .Left = 10, .Top = 24, .Width = 120, .AutoSize = False}
            ' The button has no text and its BackColor is the swatch that shows the current
            ' working colour.
            Dim кнопкаСинтаксиса As New Button() With {.Left = 140, .Top = 20, .Width = 60, .Height = 24, .BackColor = цветСинтаксиса, .Text = ""}
            группаЦветов.Controls.AddRange(New Control() {меткаСинтаксиса, кнопкаСинтаксиса})
            ' The lambda captures цветСинтаксиса, and VB lifts captured locals into a shared
            ' closure, so the colour picked here is the value saved after OK.
            AddHandler кнопкаСинтаксиса.Click,
                Sub()
                    ' The picker opens on the current working colour, and passing форма as owner
                    ' keeps it modal over the appearance dialog.
                    Using выбор As New ColorDialog() With {.Color = цветСинтаксиса}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            цветСинтаксиса = выбор.Color
                            кнопкаСинтаксиса.BackColor = цветСинтаксиса
                        End If
                    End Using
                End Sub

            ' Same swatch-and-picker pattern as the syntax row, one row lower, for the comment
            ' colour.
            Dim меткаКомментария As New Label() With {.Text = "Комментарии:", .Left = 10, .Top = 56, .Width = 120, .AutoSize = False}
            Dim кнопкаКомментария As New Button() With {.Left = 140, .Top = 52, .Width = 60, .Height = 24, .BackColor = цветКомментария, .Text = ""}
            группаЦветов.Controls.AddRange(New Control() {меткаКомментария, кнопкаКомментария})
            AddHandler кнопкаКомментария.Click,
                Sub()
                    Using выбор As New ColorDialog() With {.Color = цветКомментария}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            цветКомментария = выбор.Color
                            кнопкаКомментария.BackColor = цветКомментария
                        End If
                    End Using
                End Sub

            ' Third colour row; the error background follows the same pattern.
            Dim меткаФонаОшибки As New Label() With {.Text = "Фон ошибки:", .Left = 10, .Top = 88, .Width = 120, .AutoSize = False}
            Dim кнопкаФонаОшибки As New Button() With {.Left = 140, .Top = 84, .Width = 60, .Height = 24, .BackColor = цветФонаОшибки, .Text = ""}
            группаЦветов.Controls.AddRange(New Control() {меткаФонаОшибки, кнопкаФонаОшибки})
            AddHandler кнопкаФонаОшибки.Click,
                Sub()
                    Using выбор As New ColorDialog() With {.Color = цветФонаОшибки}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            цветФонаОшибки = выбор.Color
                            кнопкаФонаОшибки.BackColor = цветФонаОшибки
                        End If
                    End Using
                End Sub

            ' Шрифты
            Dim группаШрифтов As New GroupBox() With {.Text = "Шрифты", .Left = 10, .Top = 135, .Width = 440, .Height = 120}
            форма.Controls.Add(группаШрифтов)

            ' Formats a font for the read-only labels, e.g. size 9 gives "<name>, 9 пт"; CStr uses
            ' the current culture, so a fractional size such as 9.75 is printed with that
            ' culture's decimal separator.
            Dim описаниеШрифта As Func(Of Font, String) = Function(шр As Font) шр.Name & ", " & CStr(шр.Size) & " пт"

            Dim меткаРедактора As New Label() With {.Text = "Редактор скриптов:", .Left = 10, .Top = 24, .Width = 140, .AutoSize = False}
            ' The Fixed3D label only displays the chosen font and is rewritten by the font button
            ' and by the defaults button.
            Dim меткаШрифтаРедактора As New Label() With {.Text = описаниеШрифта(шрифтРедактора), .Left = 160, .Top = 24, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнопкаШрифтаРедактора As New Button() With {.Text = "Шрифт…", .Left = 330, .Top = 20, .Width = 80, .Height = 24}
            группаШрифтов.Controls.AddRange(New Control() {меткаРедактора, меткаШрифтаРедактора, кнопкаШрифтаРедактора})
            AddHandler кнопкаШрифтаРедактора.Click,
                Sub()
                    ' The font dialog starts from the working font; on OK the returned Font
                    ' replaces the local and the label text is rebuilt from it.
                    Using выбор As New FontDialog() With {.Font = шрифтРедактора}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            шрифтРедактора = выбор.Font
                            меткаШрифтаРедактора.Text = описаниеШрифта(шрифтРедактора)
                        End If
                    End Using
                End Sub

            ' Second font row, same layout as the editor row, for report forms.
            Dim меткаОтчФормы As New Label() With {.Text = "Отчётная форма:", .Left = 10, .Top = 56, .Width = 140, .AutoSize = False}
            Dim меткаШрифтаОтчФормы As New Label() With {.Text = описаниеШрифта(шрифтОтчФормы), .Left = 160, .Top = 56, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнопкаШрифтаОтчФормы As New Button() With {.Text = "Шрифт…", .Left = 330, .Top = 52, .Width = 80, .Height = 24}
            группаШрифтов.Controls.AddRange(New Control() {меткаОтчФормы, меткаШрифтаОтчФормы, кнопкаШрифтаОтчФормы})
            AddHandler кнопкаШрифтаОтчФормы.Click,
                Sub()
                    Using выбор As New FontDialog() With {.Font = шрифтОтчФормы}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            шрифтОтчФормы = выбор.Font
                            меткаШрифтаОтчФормы.Text = описаниеШрифта(шрифтОтчФормы)
                        End If
                    End Using
                End Sub

            ' Third font row, for the operations journal window.
            Dim меткаЖурнала As New Label() With {.Text = "Журнал операций:", .Left = 10, .Top = 88, .Width = 140, .AutoSize = False}
            Dim меткаШрифтаЖурнала As New Label() With {.Text = описаниеШрифта(шрифтЖурнала), .Left = 160, .Top = 88, .Width = 160, .AutoSize = False, .BorderStyle = BorderStyle.Fixed3D}
            Dim кнопкаШрифтаЖурнала As New Button() With {.Text = "Шрифт…", .Left = 330, .Top = 84, .Width = 80, .Height = 24}
            группаШрифтов.Controls.AddRange(New Control() {меткаЖурнала, меткаШрифтаЖурнала, кнопкаШрифтаЖурнала})
            AddHandler кнопкаШрифтаЖурнала.Click,
                Sub()
                    Using выбор As New FontDialog() With {.Font = шрифтЖурнала}
                        If выбор.ShowDialog(форма) = DialogResult.OK Then
                            шрифтЖурнала = выбор.Font
                            меткаШрифтаЖурнала.Text = описаниеШрифта(шрифтЖурнала)
                        End If
                    End Using
                End Sub

            ' Кнопки диалога
            Dim кнопкаПоУмолчанию As New Button() With {.Text = "По умолчанию", .Left = 10, .Top = 268, .Width = 120, .Height = 28}
            ' A button with DialogResult set closes the modal form with that result without a
            ' Click handler; the AcceptButton and CancelButton assignments map Enter to OK and Esc
            ' to Cancel.
            Dim кнопкаОК As New Button() With {.Text = "OK", .Left = 260, .Top = 268, .Width = 80, .Height = 28, .DialogResult = DialogResult.OK}
            Dim кнопкаОтмена As New Button() With {.Text = "Отмена", .Left = 350, .Top = 268, .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
            форма.Controls.AddRange(New Control() {кнопкаПоУмолчанию, кнопкаОК, кнопкаОтмена})
            форма.AcceptButton = кнопкаОК
            форма.CancelButton = кнопкаОтмена
            ' The defaults button has no DialogResult, so the dialog stays open: it resets the six
            ' working values and refreshes the three swatches and three labels, and nothing is
            ' saved until OK.
            AddHandler кнопкаПоУмолчанию.Click,
                Sub()
                    цветСинтаксиса = синтаксисПоУмолчанию
                    цветКомментария = комментарийПоУмолчанию
                    цветФонаОшибки = фонОшибкиПоУмолчанию
                    шрифтРедактора = редакторПоУмолчанию
                    шрифтОтчФормы = отчФормаПоУмолчанию
                    шрифтЖурнала = журналПоУмолчанию
                    кнопкаСинтаксиса.BackColor = цветСинтаксиса
                    кнопкаКомментария.BackColor = цветКомментария
                    кнопкаФонаОшибки.BackColor = цветФонаОшибки
                    меткаШрифтаРедактора.Text = описаниеШрифта(шрифтРедактора)
                    меткаШрифтаОтчФормы.Text = описаниеШрифта(шрифтОтчФормы)
                    меткаШрифтаЖурнала.Text = описаниеШрифта(шрифтЖурнала)
                End Sub

            ' Any result other than OK (Cancel, Esc, the close box) leaves the stored settings
            ' untouched.
            If форма.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' All six values are written together, and a single Save persists them to the user
            ' settings before any open window is re-styled.
            My.Settings.ЦветСинтаксиса = цветСинтаксиса
            My.Settings.ЦветКомментария = цветКомментария
            My.Settings.ЦветФонаОшибки = цветФонаОшибки
            My.Settings.ШрифтРедактора = шрифтРедактора
            My.Settings.ШрифтОтчФормы = шрифтОтчФормы
            My.Settings.ШрифтЖурнала = шрифтЖурнала
            My.Settings.Save()

            ' Применение к открытым окнам
            For Each дочернее As Form In MdiChildren
                ' Each child is tested against the three styled window types in turn; Continue For
                ' skips the remaining casts after a match, and children of other types are left
                ' alone.
                Dim ред = TryCast(дочернее, РедакторСкриптов)
                If ред IsNot Nothing Then
                    ред.ПрименитьОформление()
                    Continue For
                End If
                Dim отчёт = TryCast(дочернее, ОтчФорма)
                If отчёт IsNot Nothing Then
                    отчёт.ПрименитьОформление()
                    Continue For
                End If
                Dim журнал = TryCast(дочернее, ЖурОпераций)
                If журнал IsNot Nothing Then журнал.ПрименитьОформление()
            Next
        End Using
    End Sub

    ''' <summary>Обновление всех открытых дочерних окон при повторной
    ''' переавторизации (и после неё)</summary>
    Private Sub ОбновитьВсеДочерние()
        ' Refreshes every child in turn; the form that ОбновитьФормуАвто returns, which may be a
        ' replacement window, is not used here.
        For Each дочернее As Form In Me.MdiChildren
            ОбновитьФормуАвто(дочернее)
        Next
    End Sub

    ' Автообновление окон при входе программы в фокус
    Private Sub MainForm_Activated(sender As Object, e As EventArgs) Handles Me.Shown
        Exit Sub ' пока функция "Автообновление" не работает
    End Sub

    ''' <summary>Подключиться к Серверу</summary>
    Private Shared Sub EnterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ПодключКСерверуГлМеню.Click
        ' The form is shown modally with no owner and disposed explicitly afterwards, because a
        ' form closed from ShowDialog is only hidden, not disposed.
        Dim Регистр As New Регистрация() 'создание экземпляра формы
        Регистр.Text = "Подключение к Серверу" ' для регистрации (входа) - иначе текст не меняется
        Оформление.ПрименитьКОкну(Регистр) ' до показа - подгонка и позиция считаются верно
        Регистр.ShowDialog() 'отображение формы в модальном режиме
        Регистр.Dispose()
    End Sub

    ''' <summary>Запросы к Серверу - ручные запросы себе или Серверу с занесением их в журнал Сервера.</summary>
    Friend Sub ОткрытьСписокЗапросов()
        ' A new request window is created on every call, so several can be open at once.
        Dim форм As New ЗапросыКСерверуФорма()
        форм.MdiParent = Me
        форм.Text = "Запрос к Серверу"
        форм.Show()
    End Sub

    ''' <summary>Единое меню "Данные на клиенте" - переданные Сервером классифика-
    ''' торы (в файлах DIRRR.DAT и DIRRP.DAT), Основные фонды и Работники предпри-
    ''' ятия. Создавалось на этапах, когда Программа подключалась только к одному
    ''' предприятию; в новых версиях не используется.</summary>
    Friend Sub ОткрытьФормыНаКлиенте()
        ' Like the request list, each call opens another instance as an MDI child.
        Dim форм As New ФормыНаКлиенте()
        форм.MdiParent = Me
        форм.Show()
    End Sub

    ''' <summary>Собирает пункт "Нейросети" с подменю по списку СетиДляМеню
    ''' и вставляет его в Меню программы перед пунктом "Окно".</summary>
    Private Sub ПостроитьМенюНейросетей()
        ' The menu is built at run time from СетиДляМеню: one item per entry, with Название as its
        ' text and Описание as its tooltip.
        Dim менюНейросетей As New ToolStripMenuItem("Нейросети")
        For Each сеть In СетиДляМеню
            Dim пункт As New ToolStripMenuItem(сеть.Название)
            пункт.ToolTipText = сеть.Описание
            ' Every item gets the same handler, and the handler ignores sender, so all items open
            ' the same chat window.
            AddHandler пункт.Click, AddressOf ПунктНейросети_Click
            менюНейросетей.DropDownItems.Add(пункт)
        Next
        ' Inserts before "Окно": with items Файл, Правка, Окно, Помощь the index is 2, so
        ' "Нейросети" becomes item 2 and "Окно" moves to 3; IndexOf returns -1 if windowMenu is
        ' not in Items, and the menu is then appended at the end.
        Dim позиция = ГлавноеМеню.Items.IndexOf(windowMenu)
        If позиция < 0 Then позиция = ГлавноеМеню.Items.Count
        ГлавноеМеню.Items.Insert(позиция, менюНейросетей)
    End Sub

    ''' <summary>Клик по пункту "Нейросети": открывает стандартное нейросетевое
    ''' дочернее окно.</summary>
    Private Sub ПунктНейросети_Click(sender As Object, e As EventArgs)
        ОткрытьЧатИИ()
    End Sub

    ''' <summary>Открывает стандартное нейросетевое дочернее окно - пункт общего
    ''' меню.</summary>
    Friend Sub ОткрытьЧатИИ()
        ' Keeps a single chat window: a new one is created only if none exists yet or the previous
        ' one was closed and so disposed.
        If _чатИИ Is Nothing OrElse _чатИИ.IsDisposed Then
            _чатИИ = New ЧатСНейросетью()
            _чатИИ.MdiParent = Me
        End If
        _чатИИ.Show()
        ' Show does not restore a minimized MDI child, so the state is reset explicitly before
        ' Activate brings it to the front.
        If _чатИИ.WindowState = FormWindowState.Minimized Then
            _чатИИ.WindowState = FormWindowState.Normal
        End If
        _чатИИ.Activate()
    End Sub

    ' ===== Команды меню "Помощь" =====

    ''' <summary>Помощь|Содержание - общее описание комплекса.</summary>
    Private Sub ПомощьСодержание_Click(sender As Object, e As EventArgs) Handles ПомощьСодержаниеToolStripMenuItem.Click
        ПомощьОкно.Показать(Me, "")
    End Sub

    ''' <summary>Помощь|Клавиши - справка по функциональным клавишам редактирования
    ''' и работе с дочерними/диалоговыми окнами.</summary>
    Private Sub ПомощьКлавиши_Click(sender As Object, e As EventArgs) Handles ПомощьКлавишиToolStripMenuItem.Click
        ПомощьОкно.Показать(Me, "keys")
    End Sub

    ''' <summary>Помощь|О программе - окно Заставки.</summary>
    Private Sub ПомощьОПрограмме_Click(sender As Object, e As EventArgs) Handles ПомощьОПрограммеToolStripMenuItem.Click
        ' A modal dialog owned by the main window; Using disposes it once it is closed.
        Using форма As New Заставка(True)
            форма.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Регистрация Программы.</summary>
    Private Sub ПомощьРегистрация_Click(sender As Object, e As EventArgs) Handles ПомощьРегистрацияToolStripMenuItem.Click
        ' Modal and disposed on close, like the splash dialog above.
        Using форма As New РегистрацияПрограммы(False)
            форма.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Routes to the same helper as other callers of ОткрытьФормыНаКлиенте, so each click opens
    ''' another window.
    ''' </summary>
    Private Sub ФормыНаКлиентеToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ФормыНаКлиентеToolStripMenuItem.Click
        ОткрытьФормыНаКлиенте()
    End Sub

    ''' <summary>Запросы для Сервера (bputi, dirrf форму)</summary>
    Private Sub ServFormsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ФормыНаСервереГлМеню.Click
        '                       ╔═════════════════════════╗
        Dim дочернее As New ОтчФорма() With {
            .ЗапросДляОтчФормы = ГлобДанные.ДиррФ,
            .MdiParent = Me,
            .Text = "Формы на Сервере"
        }
        '                       ╚═════════════════════════╝
        дочернее.Show()
    End Sub

    ''' <summary>Запросы для Сервера (bputi, dirrf форму)</summary>
    Private Sub ФормыНаСервToolStripButton_Click(sender As Object, e As EventArgs) Handles ФормыНаСервToolStripButton.Click
        '                       ╔═════════════════════════╗
        Dim дочернее As New ОтчФорма() With {
            .ЗапросДляОтчФормы = ГлобДанные.ДиррФ,
            .MdiParent = Me,
            .Text = "Формы на Сервере"
        }
        '                       ╚═════════════════════════╝
        дочернее.Show()
    End Sub

    ''' <summary>
    ''' The menu item and the toolbar button below both open the request list through
    ''' ОткрытьСписокЗапросов.
    ''' </summary>
    Private Sub ReqestToServToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles СписокЗапросовГлМеню.Click
        ОткрытьСписокЗапросов()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ЗапросыСерверуКнопкаМенюИнстр.Click
        ОткрытьСписокЗапросов()
    End Sub

    ''' <summary>Окно выбора Годового Периода</summary>
    Private Sub PeriodToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОтчетныйПериодToolStripMenuItem.Click
        ПоказатьУстановкуПериода()
    End Sub


    ''' <summary>Окно выбора Годового Периода</summary>
    Private Sub PeriodToolStripButton_Click(sender As Object, e As EventArgs) Handles PeriodToolStripButton.Click
        ПоказатьУстановкуПериода()
    End Sub

    ''' <summary>Показать диалог "Отчётный период" (модально) - выбор Годового
    ''' Периода.</summary>
    Private Sub ПоказатьУстановкуПериода()
        ' The period dialog is modal and its result is not read here; Using disposes it after
        ' closing.
        Using диалог As New ОтчПериод()
            диалог.ShowDialog(Me)
        End Using
    End Sub


    ''' <summary>Журнал операций</summary>
    Private Sub ЖурОперToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОперацииToolStripMenuItem.Click
        ОткрытьЖурналОпераций()
    End Sub


    ''' <summary>Дерево видов</summary>
    Private Sub ВидыОперацийToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ВидыОперацийToolStripMenuItem.Click
        ОткрытьДеревоВидов()
    End Sub


    ''' <summary>Открывает дерево видов операций</summary>
    Public Function ОткрытьДеревоВидов() As ДеревоВидов
        ' The new form is returned so that the caller can keep working with the window it opened.
        Dim форм As New ДеревоВидов()
        форм.MdiParent = Me
        форм.Show()
        Return форм
    End Function

    ''' <summary>Режим перезаписи существующей записи: дерево видов открывается сразу
    ''' с переданными значениями записи.</summary>
    Public Function ОткрытьДеревоВидовДляПравки(код As String, дата As Date, позиция As String, сумма As String, коммент As String, Optional старыеЗначения As Dictionary(Of String, String) = Nothing, Optional сыроеТело As String = "") As ДеревоВидов
        ' НастроитьПерезапись runs after MdiParent is set but before Show, so the window first
        ' appears already filled in overwrite mode.
        Dim форм As New ДеревоВидов()
        форм.MdiParent = Me
        форм.НастроитьПерезапись(код, дата, позиция, сумма, коммент, старыеЗначения, сыроеТело)
        форм.Show()
        Return форм
    End Function

    ''' <summary>Открывает журнал операций за отчётный период по выбранным пользователям</summary>
    Public Sub ОткрытьЖурналОпераций()
        ' Month and Day are integers converted implicitly to strings with no zero padding, e.g.
        ' March gives "3", not "03".
        Dim месяц1 As String = ГлобДанные.НачальнаяДата.Month
        Dim денЬ1 As String = ГлобДанные.НачальнаяДата.Day
        Dim месяц2 As String = ГлобДанные.КонечнаяДата.Month
        Dim денЬ2 As String = ГлобДанные.КонечнаяДата.Day
        ' Collects "USER=" followed by the selected names joined with commas.
        Dim мн As String = "USER="

        ' Counts names so that only the first one is appended without a leading comma.
        Dim к As Byte = 0
        Dim ПользВсех As String = ""

        ' Строка запроса для всех или для выбранных пользователей
        If ГлобДанные.ВыбранныеПользователи.Count = ГлобДанные.Пользователи.Count Then
            ПользВсех = "J O MC=" & месяц1 & "," & месяц2 & " " & денЬ1 & "," & денЬ2 & " ALL" 'все
        Else
            ' Runs only when the selected count differs from the total count. For 1 Jan to 31 Mar
            ' with users A and B the query is "J O MC=1,3 1,31 USER=A,B". The comparison is by
            ' count only, and an empty selection leaves the query ending in "USER=".
            For Each польз As String In ГлобДанные.ВыбранныеПользователи
                к += 1
                ' The first name follows "USER=" directly; each later name is prefixed with a
                ' comma.
                If к = 1 Then
                    мн += польз
                Else
                    мн += "," & польз
                End If
            Next
            ПользВсех = "J O MC=" & месяц1 & "," & месяц2 & " " & денЬ1 & "," & денЬ2 & " " & мн 'выбранные
        End If

        '                       ╔══════════════════════╗
        Dim дочернее As New ЖурОпераций() With {
            .ЗапросДляЖурОпер = ПользВсех,
            .MdiParent = Me,
            .Text = "Журнал операций"
        }
        '                       ╚══════════════════════╝
        дочернее.Show()
    End Sub


    ''' <summary>
    ''' Close raises FormClosing below, where the period and window layout are stored.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close of the main window and writes the period, the main window geometry and
    ''' the child layout to My.Settings, then saves them once.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Запоминаем текущий отчетный период (может был сменен пользователем)
        My.Settings.НачалоПериода = ГлобДанные.НачальнаяДата
        ' The period is stored as it is now, including any change the user made through the period
        ' dialog.
        My.Settings.КонецПериода = ГлобДанные.КонечнаяДата

        ' Запоминаем состояние главного окна (разворот и положение/размер в оконном
        ' виде) и раскладку дочерних окон.
        My.Settings.МаксГлОкно = If(Me.WindowState = FormWindowState.Maximized, CByte(2), CByte(0))
        ' While the window is maximized or minimized, Bounds describes that state, so
        ' RestoreBounds is used to keep the normal-state rectangle for the next start.
        Dim ограничения As Rectangle = If(Me.WindowState = FormWindowState.Normal,
            Me.Bounds, Me.RestoreBounds)
        ' An empty rectangle leaves the previously saved position and size in place.
        If ограничения.Width > 0 AndAlso ограничения.Height > 0 Then
            My.Settings.ВысГлОкна = ограничения.Height
            My.Settings.ШирГлОкна = ограничения.Width
            My.Settings.ВерхГлОкна = ограничения.Y
            My.Settings.ЛевГлОкна = ограничения.X
        End If
        ЗапомнитьСостояниеДочерних()

        ' One Save persists both what this handler set and what ЗапомнитьСостояниеДочерних set.
        My.Settings.Save()
    End Sub

    ''' <summary>Запоминание раскладки дочерних окон, их развёрнутости
    ''' и размера дочернего окна</summary>
    Private Sub ЗапомнитьСостояниеДочерних()
        ' The current layout mode is stored as a byte.
        My.Settings.РаскладкаОкон = CByte(ТекущийРежимОкон)

        ' Если хоть одно дочернее окно развёрнуто - запоминаем как развёрнутые полностью
        Dim полноэкран As Boolean = РежимВоВесьЭкран
        ' Any live child that is maximized makes the saved state "maximized" even if
        ' РежимВоВесьЭкран was False.
        For Each дочернее As Form In Me.MdiChildren
            If Not дочернее.IsDisposed AndAlso дочернее.WindowState = FormWindowState.Maximized Then
                полноэкран = True
            End If
        Next
        ' Uses the same encoding as МаксГлОкно: 2 for maximized, 0 otherwise.
        My.Settings.МаксДочОкно = If(полноэкран, CByte(2), CByte(0))

        ' Размер дочернего окна
        If _размерДочернего.Width > 0 AndAlso _размерДочернего.Height > 0 Then
            ' The child size is written only if _размерДочернего holds a positive width and
            ' height; otherwise the saved size is kept.
            My.Settings.ВысДочФормы = _размерДочернего.Height
            My.Settings.ШирДочФормы = _размерДочернего.Width
        End If
    End Sub

    ''' <summary>"Во весь экран" для дочерних окон</summary>
    Private Sub МнуВоВесьЭкранToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles МнуВоВесьЭкранToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ВоВесьЭкран)
        РазвернутьВсеДочерние()
        ' After all children are maximized, the active one is activated again so that it keeps
        ' focus.
        If ActiveMdiChild IsNot Nothing Then
            ActiveMdiChild.Activate()
        End If
    End Sub

    ''' <summary>Перестроение списка окон под пунктом меню "Окно"</summary>
    Private Sub windowMenu_DropDownOpening(sender As Object, e As EventArgs) Handles windowMenu.DropDownOpening
        МенюОкон.Перестроить(windowMenu, MdiChildren, ActiveMdiChild)
    End Sub

    ''' <summary>Каскадом</summary>
    Private Sub MnuCascadeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuCascadeToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.Каскад)
        ' The mode is recorded before LayoutMdi; this recorded mode is what
        ' ЗапомнитьСостояниеДочерних saves on close.
        Me.LayoutMdi(MdiLayout.Cascade)
    End Sub

    ''' <summary>Плиткой по вертикали</summary>
    Private Sub MnuTileVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuTileVToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ПлиткаВертикальная)
        ' Vertical tiling; the mode is recorded first, as for cascade.
        Me.LayoutMdi(MdiLayout.TileVertical)
    End Sub

    ''' <summary>Плиткой по горизонтали</summary>
    Private Sub MnuTileHToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MnuTileHToolStripMenuItem.Click
        ОтметитьРежимОкон(РежимОкон.ПлиткаГоризонтальная)
        ' Horizontal tiling; the mode is recorded first, as for cascade.
        Me.LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    ''' <summary>
    ''' Sends a fixed request text with an empty second argument through
    ''' ЗапросыКСерверуФорма.ЗапросОтвет.
    ''' </summary>
    Private Sub __sys001ToolStripButton_Click(sender As Object, e As EventArgs) Handles __sys001ToolStripButton.Click
        ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "")
    End Sub

    ''' <summary>
    ''' Sends exactly the same request text as the toolbar button above.
    ''' </summary>
    Private Sub ОборотныйБалансToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ОборотныйБалансToolStripMenuItem.Click
        ЗапросыКСерверуФорма.ЗапросОтвет("R sys1 ·1·", "")
    End Sub

    ''' <summary>
    ''' Unlike ОткрытьЖурналОпераций, this button always asks for ALL users and ignores the current
    ''' user selection.
    ''' </summary>
    Private Sub Опер_ToolStripButton_Click(sender As Object, e As EventArgs) Handles Опер_ToolStripButton.Click
        Dim месяц1 As String = ГлобДанные.НачальнаяДата.Month
        Dim денЬ1 As String = ГлобДанные.НачальнаяДата.Day
        Dim месяц2 As String = ГлобДанные.КонечнаяДата.Month
        Dim денЬ2 As String = ГлобДанные.КонечнаяДата.Day
        ' Same query format as the all-users branch of ОткрытьЖурналОпераций, e.g. "J O MC=1,3
        ' 1,31 ALL".
        Dim ПользВсех As String = "J O MC=" & месяц1 & "," & месяц2 & " " & денЬ1 & "," & денЬ2 & " ALL" 'все
        '                       ╔══════════════════════╗
        Dim дочернее As New ЖурОпераций() With {
            .ЗапросДляЖурОпер = ПользВсех,
            .MdiParent = Me,
            .Text = "Журнал операций"
        }
        '                       ╚══════════════════════╝
        дочернее.Show()
    End Sub

    ''' <summary>
    ''' Up to four read attempts are made back to back, with no pause between them. After the fourth
    ''' failure the loop stops and both identifiers are left as they were.
    ''' </summary>
    Private Sub UptiWatcher_Changed(sender As Object, e As FileSystemEventArgs) Handles UptiWatcher.Changed
        ' A two-element placeholder; it is replaced only when a read succeeds.
        Dim строки(1) As String
        Dim к As Integer = 0
        Do
            Try
                строки = IO.File.ReadAllLines(ГлобДанные.КатОбмена & "UPTI")
            Catch ex As Exception
                к += 1
                If к > 3 Then Exit Do
                Continue Do
            End Try
            Exit Do
        Loop
        ' A file with fewer than two lines changes nothing, just like a failed read.
        If к > 3 OrElse строки.Length < 2 Then Exit Sub

        ' Only one identifier is updated per event. With stored ("a","x"), a file of ("b","x")
        ' sets Upti1 to "b", while a file of ("b","y") sets only Upti2 to "y" and leaves Upti1 as
        ' "a".
        If строки(0) <> Upti.Upti1 And строки(1) = Upti.Upti2 Then
            Upti.Upti1 = строки(0) '0 Это идентификатор UPTI1
        Else
            If строки(1) <> Upti.Upti2 Then
                Upti.Upti2 = строки(1) '1  идентификатор UPTI2
            End If
        End If

    End Sub

    ''' <summary>Создание файла UPTI в каталоге обмена</summary>
    Private Sub UptiWatcher_Created(sender As Object, e As FileSystemEventArgs) Handles UptiWatcher.Created

        ' Same retry-up-to-four-times read as in the Changed handler.
        Dim строки(1) As String

        Dim к As Integer = 0
        Do
            Try
                строки = IO.File.ReadAllLines(ГлобДанные.КатОбмена & "UPTI")
            Catch ex As Exception
                к += 1
                If к > 3 Then Exit Do
                Continue Do
            End Try
            Exit Do
        Loop
        ' Up to four attempts as in UptiWatcher_Changed; after the fourth failure, or with fewer
        ' than two lines, both identifiers stay unchanged.
        If к > 3 OrElse строки.Length < 2 Then Exit Sub

        ' Unlike the Changed handler, a newly created file sets both identifiers unconditionally.
        Upti.Upti1 = строки(0) '0 Это идентификатор UPTI1
        Upti.Upti2 = строки(1) '1  идентификатор UPTI2

    End Sub

    ''' <summary>Удаление файла UPTI из каталога обмена</summary>
    Private Sub UptiWatcher_Deleted(sender As Object, e As FileSystemEventArgs) Handles UptiWatcher.Deleted
        ' Deleting the file resets both identifiers to empty strings.
        Upti.Upti1 = ""
        Upti.Upti2 = ""
    End Sub

    ''' <summary>Изменение UPTI1: запуск антидребезга автообновления</summary>
    Private Sub Upti1_Изм(Upti1 As String)
        ' Only mode 1 enables automatic refresh; every other value ignores UPTI1 changes.
        If ГлобДанные.РежимАвтообновления <> 1 Then Exit Sub
        ' A value equal to the one recorded after the last refresh is ignored, so the same UPTI1
        ' does not trigger two refreshes.
        If Upti1 = _uptiПослеОбновления Then Exit Sub
        ' BeginInvoke needs a created window handle, so a form that is still loading or already
        ' disposed is skipped.
        If Not Me.IsHandleCreated OrElse Me.IsDisposed Then Exit Sub

        Try
            ' Posts the timer restart to the form's UI thread, which is where the Windows Forms
            ' timer runs its Tick.
            Me.BeginInvoke(Sub() _ЗапуститьАнтидребезг())
        Catch ex As ObjectDisposedException
            ' The form can be disposed between the check and the call; the change is then dropped.
            Exit Sub
        End Try
    End Sub

    ''' <summary>Антидребезг автообновления - перезапуск таймера, чтобы
    ''' серия быстрых изменений UPTI привела к единственному обновлению.
    ''' Таймер создаётся по требованию</summary>
    Private Sub _ЗапуститьАнтидребезг()
        ' The timer is created on first use, and its Tick handler is attached once.
        If _таймерАвтообновления Is Nothing Then
            _таймерАвтообновления = New Timer()
            _таймерАвтообновления.Interval = 300
            AddHandler _таймерАвтообновления.Tick, AddressOf _АнтидребезгTick
        End If
        ' Stop followed by Start restarts the 300 ms countdown, so changes at 0, 100 and 200 ms
        ' give one tick at about 500 ms.
        _таймерАвтообновления.Stop()
        _таймерАвтообновления.Start()
    End Sub

    ' Тик антидребезга. Если сейчас идёт обновление или открыт мастер - откладываем
    ' и пробуем ещё раз.
    Private Sub _АнтидребезгTick(sender As Object, e As EventArgs)
        ' The timer is stopped first so each tick runs once; every deferral below restarts it
        ' explicitly.
        _таймерАвтообновления.Stop()
        If ГлобДанные.РежимАвтообновления <> 1 Then Exit Sub

        ' Пока открыто окно мастера (дерево видов, выбор счёта, многострочная форма),
        ' автообновление не выполняем
        For Each дочернее As Form In Me.MdiChildren
            ' TypeOf also matches subclasses; while any such window is open the check repeats
            ' every 1000 ms.
            If TypeOf дочернее Is ДеревоВидов OrElse
               TypeOf дочернее Is ВыборСчета OrElse
               TypeOf дочернее Is МногострочнаяФорма Then
                _таймерАвтообновления.Interval = 1000
                _таймерАвтообновления.Start()
                Return
            End If
        Next
        ' Restores the normal debounce interval after an earlier deferral raised it to 1000 ms.
        _таймерАвтообновления.Interval = 300

        ' If a refresh of either kind is running, the check is retried in one second instead of
        ' starting a second refresh.
        If _автообновлениеИдёт OrElse _ленивоеОбновлениеИдёт Then
            _таймерАвтообновления.Interval = 1000
            _таймерАвтообновления.Start()
            Return
        End If
        ВыполнитьАвтообновление()
    End Sub

    ''' <summary>Обновляет данные активного дочернего окна после изменения UPTI1,
    ''' в том числе заменой устаревшего окна на более свежее.</summary>
    Private Sub ВыполнитьАвтообновление()
        ' The flag blocks both new ticks and lazy refreshes; Finally clears it even if the refresh
        ' throws.
        _автообновлениеИдёт = True
        Try
            ' После пересчёта возвращаем фокус обновлённому дочернему окну.
            Dim окно As Form = ActiveMdiChild
            If окно IsNot Nothing Then
                ' The refresh may return a different form (the result of ПересчитатьСервер), so
                ' focus goes to the returned form, not to the original one.
                Dim свежее As Form = ОбновитьФормуАвто(окно)
                If свежее IsNot Nothing AndAlso Not свежее.IsDisposed Then свежее.Activate()
            End If
            ' Recorded even when there is no active child, so Upti1_Изм then ignores this same
            ' value.
            _uptiПослеОбновления = Upti.Upti1
        Finally
            _автообновлениеИдёт = False
        End Try
    End Sub

    ''' <summary>Ленивое обновление - при входе дочернего окна в фокус его данные
    ''' могли устареть, пока оно лежало в фоне. Пока идёт выбор для мастера,
    ''' обновление не выполняется.</summary>
    Private Sub ОбновитьПриАктивации(окно As Form)
        ' Skips when refresh is off, when another refresh is running, for a missing or disposed
        ' window, when its data is not stale, or while a wizard selection is in progress.
        If ГлобДанные.РежимАвтообновления <> 1 OrElse _ленивоеОбновлениеИдёт _
            OrElse _автообновлениеИдёт _
            OrElse окно Is Nothing OrElse окно.IsDisposed _
            OrElse Not ОкноУстарело(окно) OrElse ИдётВыборДляМастера() Then Exit Sub

        ' Setting the flag before posting makes other activations ignore this window until the
        ' posted refresh finishes; the Finally inside the lambda clears it.
        _ленивоеОбновлениеИдёт = True
        ' BeginInvoke runs the refresh later, after the current activation message has been
        ' handled.
        Me.BeginInvoke(Sub()
                           Try
                               ОбновитьФормуАвто(окно)
                           Finally
                               _ленивоеОбновлениеИдёт = False
                           End Try
                       End Sub)
    End Sub

    ''' <summary>Устарели ли данные отчётного или журнального дочернего окна</summary>
    Private Shared Function ОкноУстарело(окно As Form) As Boolean
        ' ОтчФорма is matched by exact type, so subclasses of it count as not stale, while
        ' ЖурОпераций is matched with TypeOf and includes subclasses.
        If окно.GetType() Is GetType(ОтчФорма) Then
            Return DirectCast(окно, ОтчФорма).ДанныеУстарели
        ElseIf TypeOf окно Is ЖурОпераций Then
            Return DirectCast(окно, ЖурОпераций).ДанныеУстарели
        Else
            Return False
        End If
    End Function

    ''' <summary>Обновление дочернего окна; возвращает окно со свежими данными.</summary>
    Private Function ОбновитьФормуАвто(дочернее As Form) As Form
        ' A missing or disposed form is returned as it is, and callers check IsDisposed on the
        ' result.
        If дочернее Is Nothing OrElse дочернее.IsDisposed Then Return дочернее

        ' Журнал операций и отчётная форма обновляются каждый своим способом.
        If TypeOf дочернее Is ЖурОпераций Then
            ' The journal refreshes itself in place, so the same form is returned.
            DirectCast(дочернее, ЖурОпераций).Обновить()
            Return дочернее
        End If
        If дочернее.GetType() Is GetType(ОтчФорма) Then
            ' Returns whatever ПересчитатьСервер gives back, which may be a form other than the
            ' one passed in.
            Return DirectCast(дочернее, ОтчФорма).ПересчитатьСервер()
        End If
        Return дочернее
    End Function

    ''' <summary>Изменение UPTI2</summary>
    Private Sub Upti2_Изм(Upti2 As String)
        If Upti2 = "" Then
            Exit Sub
        End If
    End Sub

    ''' <summary>Счетчик интервалов таймера</summary>
    Private Sub UptiTimer_Tick(sender As Object, e As EventArgs) Handles UptiTimer.Tick
        ' Counts ticks and shows the running total in the toolbar text box; the Integer is
        ' converted implicitly to text.
        UptiTimerSumma += 1
        UptiTimerToolStripTextBox.Text = UptiTimerSumma
    End Sub

    ''' <summary>Строки активного отчётного или журнального окна для экспорта
    ''' в файл, иначе Nothing.</summary>
    Private Function СтрокиАктивногоОкна() As List(Of String)
        ' Here TryCast is used, so subclasses of ОтчФорма are also exported, unlike the exact-type
        ' checks above.
        Dim окно = ActiveMdiChild
        Dim отчёт = TryCast(окно, ОтчФорма)
        If отчёт IsNot Nothing Then Return отчёт.СтрокиДляЭкспорта()
        Dim журнал = TryCast(окно, ЖурОпераций)
        If журнал IsNot Nothing Then Return журнал.СтрокиДляЭкспорта()
        ' Nothing covers both "no active child" and a child of any other type.
        Return Nothing
    End Function

    Private Sub ЗаписьВФайлToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ЗаписьВФайлToolStripMenuItem.Click
        ' The script editor saves through its own method, so the export dialog below is shown only
        ' for report and journal windows.
        Dim ред = TryCast(ActiveMdiChild, РедакторСкриптов)
        If ред IsNot Nothing Then ред.СохранитьФайл() : Exit Sub

        Dim строки = СтрокиАктивногоОкна()
        ' A Nothing result and an empty list both produce the same warning, shown with 4000 as its
        ' duration argument, and no dialog opens.
        If строки Is Nothing OrElse строки.Count = 0 Then
            Уведомления.Показать("В активном окне нет строк.", "Запись в файл",
                                    Уведомления.ВидУведомления.Внимание, 4000)
            Exit Sub
        End If

        ' The filter has six entries; FilterIndex is 1-based and is mapped to an encoding after
        ' the dialog closes.
        Using диалог As New SaveFileDialog()
            ' Выбор типа файла при записи: текст cp866 как CLW32, UTF-8, cp1251,
            ' отчётная форма, остальное - cp866.
            диалог.Filter = "Текст DOS/CP866, как CLW32 (*.txt)|*.txt|" &
                            "Текст UTF-8 (*.txt)|*.txt|" &
                            "Текст Windows-1251 — без псевдографики (*.txt)|*.txt|" &
                            "Отчётная форма DOS/CP866 (*.rpt)|*.rpt|" &
                            "Отчётная форма UTF-8 (*.rpt)|*.rpt|" &
                            "Все файлы, CP866 (*.*)|*.*"
            диалог.FilterIndex = _экспортФильтрИндекс
            диалог.FileName = "report.txt"
            диалог.RestoreDirectory = True
            If диалог.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' Stores the chosen filter in a field, so the next export in this session opens on the
            ' same file type.
            _экспортФильтрИндекс = диалог.FilterIndex
            ' Кодировка следует выбранному типу:
            ' 1 — текст cp866 как CLW32, 2 — текст UTF-8, 3 — текст cp1251, 4 — отчётная форма cp866,
            ' 5 - отчётная форма UTF-8.
            Dim кодировка As Encoding
            ' Entries 1, 4 and 6 fall into Case Else and use code page 866; for example, choosing
            ' "Отчётная форма UTF-8" (entry 5) selects UTF-8.
            Select Case диалог.FilterIndex
                ' StreamWriter writes the UTF-8 preamble (BOM) at the start of the file when it is
                ' given Encoding.UTF8.
                Case 2, 5 : кодировка = Encoding.UTF8
                Case 3 : кодировка = Encoding.GetEncoding(1251)
                Case Else : кодировка = Encoding.GetEncoding(866)
            End Select
            Try
                ' False overwrites an existing file, and WriteLine ends every line with
                ' Environment.NewLine.
                Using w = New IO.StreamWriter(диалог.FileName, False, кодировка)
                    For Each строка In строки
                        w.WriteLine(строка)
                    Next
                End Using
                Уведомления.Показать(IO.Path.GetFileName(диалог.FileName) & " — строк: " &
                                     строки.Count.ToString(), "Файл записан", Уведомления.ВидУведомления.Успех, 4000)
            Catch ошибка As Exception
                ' Any failure to open or write the file is reported in a message box; the success
                ' notification is shown only after the Using block has closed the writer.
                MessageBox.Show("Ошибка записи в файл:" & Environment.NewLine &
                                ошибка.Message, "Запись в файл",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>Начало задания печати - снимок строк и сброс указателя на первую страницу.</summary>
    Private Sub Печать_НачалоДокумента(sender As Object, e As PrintEventArgs)
        ' Copying into a new list means later changes to _строкиПечатиИсточник do not shift pages
        ' during the job, and resetting _индексПечати makes a repeated print or preview start
        ' again from the first line.
        _строкиПечати = New List(Of String)(_строкиПечатиИсточник)
        _индексПечати = 0
    End Sub

End Class
