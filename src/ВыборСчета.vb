''' <summary>
''' Форма выбора счёта для отчётов. В строке списка счёт отделяется пробелом от остального наименования.
''' </summary>
Public Class ВыборСчета
    Inherits ОтчФорма
    ''' <summary>
    ''' Only its first word is matched against the list.
    ''' </summary>
    Public СчётПоУмолчанию As String = ""
    Private _списокПоказан As Boolean = False
    ''' <summary>Событие выбора счёта, передаёт счёт без остального наименования.</summary>
    Public Event СчетИзменился(новСчет As String)

    Private Sub ОтчФормаНаВопрос_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = ЗначкиОкон.ЗначокВыбораСчёта()
        If String.IsNullOrEmpty(Text) Then
            Text = "Вопрос Формы"
        End If
    End Sub

    ''' <summary>Форма работает только как выборка.</summary>
    Protected Overrides ReadOnly Property ТолькоВыборка As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Sub ПриПоказеСписка()
        ' Ставит фокус на список и позиционирует на СчётПоУмолчанию после появления формы.
        If _списокПоказан Then Return
        ' Runs once per form, so later calls do not move focus or selection again.
        _списокПоказан = True
        ' Фокус ставится после обработки очереди сообщений окна.
        Me.BeginInvoke(New MethodInvoker(AddressOf ФокусНаСписок))
    End Sub

    Private Sub ФокусНаСписок()
        ' Runs from the message queue after the form appears. Any failure is swallowed and the
        ' form stays open without a preselected row.
        Try
            If Me.ОтчФормаListBox Is Nothing OrElse Me.ОтчФормаListBox.IsDisposed Then Return
            Me.Activate()
            Me.ОтчФормаListBox.Select()
            Me.ОтчФормаListBox.Focus()
            ПозиционироватьНаСчёт()
        Catch
        End Try
    End Sub

    ''' <summary>Находит в списке строку с выбранным по умолчанию счётом и делает её выделенной.</summary>
    Private Sub ПозиционироватьНаСчёт()
        Dim счёт = If(СчётПоУмолчанию, "").Trim()
        If счёт = "" Then Return
        счёт = счёт.Split(" "c)(0)
        ' The first matching row wins. The comparison ignores case.
        For i = 0 To Me.ОтчФормаListBox.Items.Count - 1
            Dim с = ИзвлечьСчётИзСтроки(Me.ОтчФормаListBox.Items(i).ToString())
            If с = "" Then Continue For
            If String.Equals(с, счёт, StringComparison.OrdinalIgnoreCase) Then
                Me.ОтчФормаListBox.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As System.Windows.Forms.Keys) As Boolean
        ' Enter выбирает текущую строку.
        If keyData = Keys.Enter OrElse keyData = Keys.Enter Then
            ' Returns True only when an account was taken; otherwise Enter goes on to the base
            ' handling. Modified keys such as Shift+Enter never match.
            If ВыбратьТекущуюСтроку() Then Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub _отчФормаListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ОтчФормаListBox.KeyDown
        ' Enter в списке выбирает текущую строку.
        If e.KeyCode = Keys.Enter AndAlso ВыбратьТекущуюСтроку() Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>Извлекает счёт (до первого пробела) из выбранной строки списка.</summary>
    Private Function ИзвлечьСчёт() As String
        If Me.ОтчФормаListBox Is Nothing OrElse Me.ОтчФормаListBox.SelectedItem Is Nothing Then Return ""
        Return ИзвлечьСчётИзСтроки(Me.ОтчФормаListBox.SelectedItem.ToString())
    End Function

    ''' <summary>Извлекает счёт (до первого пробела) из строки списка. Отрезает начальный символ псевдографики и всё после '│'.</summary>
    Private Shared Function ИзвлечьСчётИзСтроки(текст As String) As String
        Dim с As String = If(текст, "").Split(" "c)(0)
        If с = "" Then Return ""
        ' U+2500–U+257F is the Unicode Box Drawing block. One leading box character is cut, then
        ' everything from '│' onward: "├10│Name x" gives "10".
        If AscW(с.Substring(0, 1)) >= &H2500 AndAlso AscW(с.Substring(0, 1)) <= &H257F Then
            с = с.Substring(1)
            If с.IndexOf("│", StringComparison.Ordinal) > -1 Then с = с.Split("│"c)(0)
            If с = "" Then Return ""
            ' A second box character marks a drawing-only row such as "────", which yields no
            ' account.
            If AscW(с.Substring(0, 1)) >= &H2500 AndAlso AscW(с.Substring(0, 1)) <= &H257F Then Return ""
        End If
        Return с
    End Function

    ''' <summary>Если выбранная строка содержит счёт, сообщает его и закрывает форму.</summary>
    Private Function ВыбратьТекущуюСтроку() As Boolean
        Dim счёт = ИзвлечьСчёт()
        ' An empty result means no selection or a non-account row, and Enter is then left
        ' unhandled.
        If счёт = "" Then Return False
        ' Handlers run before Close and receive only the account code.
        RaiseEvent СчетИзменился(счёт)
        Close()
        Return True
    End Function

End Class
