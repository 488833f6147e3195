''' <summary>
''' A selection-only form built on ОтчФорма (ТолькоВыборка is True) for choosing an account from the
''' base form's list box. When the base form first shows the list, focusing the list and
''' preselecting СчётПоУмолчанию are deferred through BeginInvoke. Pressing Enter in the form or the
''' list box extracts the account from the selected line, raises СчетИзменился with it and closes
''' the form. The account is the first space-delimited token, with a leading box-drawing character
''' (U+2500–U+257F) removed and the text cut at "│".
''' </summary>
Public Class ВыборСчета
    Inherits ОтчФорма
    Public Event СчетИзменился(новСчет As String)
    Public СчётПоУмолчанию As String = ""
    ''' <summary>
    ''' Makes ПриПоказеСписка act only on its first call, so a later list refresh does not move
    ''' focus or reset the user's selection.
    ''' </summary>
    Private _списокПоказан As Boolean = False

    Private Sub ОтчФормаНаВопрос_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = ЗначкиОкон.ЗначокВыбораСчёта()
        If String.IsNullOrEmpty(Me.Text) Then Me.Text = "Вопрос Формы"
    End Sub

    Protected Overrides ReadOnly Property ТолькоВыборка() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub ПриПоказеСписка()
        If _списокПоказан Then Return
        _списокПоказан = True
        ' Фокус на список и позиционирование — через BeginInvoke,
        ' т.к. окно ещё не видимо в момент заполнения списка
        Me.BeginInvoke(New Windows.Forms.MethodInvoker(AddressOf ФокусНаСписок))
    End Sub

    Private Sub ФокусНаСписок()
        Try
            ' The deferred call can run after the list box has been disposed, so in that case it
            ' does nothing.
            If ОтчФормаListBox IsNot Nothing AndAlso Not ОтчФормаListBox.IsDisposed Then
                Me.Activate()
                ОтчФормаListBox.Select()
                ОтчФормаListBox.Focus()
                ПозиционироватьНаСчёт()
            End If
        Catch
        End Try
    End Sub

    Private Sub ПозиционироватьНаСчёт()
        Dim сч As String = If(СчётПоУмолчанию, "").Trim()
        If сч = "" Then Exit Sub
        сч = сч.Split(" "c)(0)
        For i = 0 To ОтчФормаListBox.Items.Count - 1
            Dim сч_из_i As String = ИзвлечьСчётИзСтроки(ОтчФормаListBox.Items(i).ToString())
            If сч_из_i <> "" AndAlso String.Equals(сч_из_i, сч, StringComparison.OrdinalIgnoreCase) Then
                ОтчФормаListBox.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Windows.Forms.Message, keyData As Windows.Forms.Keys) As Boolean
        ' Enter is handled here before the list box sees it. When no account can be extracted, the
        ' key goes on to the base handling.
        If keyData = Keys.Enter OrElse keyData = Windows.Forms.Keys.Return Then
            If ВыбратьТекущуюСтроку() Then Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub _отчФормаListBox_KeyDown(sender As Object, e As Windows.Forms.KeyEventArgs) Handles ОтчФормаListBox.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Return Then
            If ВыбратьТекущуюСтроку() Then e.Handled = True
        End If
    End Sub

    Private Function ИзвлечьСчёт() As String
        If ОтчФормаListBox Is Nothing OrElse ОтчФормаListBox.SelectedItem Is Nothing Then Return ""
        Return ИзвлечьСчётИзСтроки(ОтчФормаListBox.SelectedItem.ToString())
    End Function

    Private Shared Function ИзвлечьСчётИзСтроки(текст As String) As String
        Dim счёт As String = (If(текст, "")).Split(" "c)(0)
        If счёт = "" Then Return ""
        ' For example "├60.01│Name" loses "├" and is cut at "│", giving "60.01". If a second
        ' box-drawing character follows, the result is "", so separator lines cannot be selected.
        If AscW(счёт.Substring(0, 1)) >= 9472 AndAlso AscW(счёт.Substring(0, 1)) <= 9599 Then
            счёт = счёт.Substring(1)
            If счёт.IndexOf("│", StringComparison.Ordinal) > -1 Then счёт = счёт.Split("│"c)(0)
            If счёт = "" Then Return ""
            If AscW(счёт.Substring(0, 1)) >= 9472 AndAlso AscW(счёт.Substring(0, 1)) <= 9599 Then Return ""
        End If
        Return счёт
    End Function

    Private Function ВыбратьТекущуюСтроку() As Boolean
        Dim новСчет As String = ИзвлечьСчёт()
        If новСчет = "" Then Return False
        ' The event is raised before Close, so subscribers receive the account while the form is
        ' still open.
        RaiseEvent СчетИзменился(новСчет)
        Me.Close()
        Return True
    End Function

End Class
