''' <summary>
'''   Нижний список пунктов меню «Окна»: номер, название окна и пометка активного.
'''   Щелчок по названию переключает на окно, а щелчок по кресту справа закрывает его.
''' </summary>
Friend Module МенюОкон
    Private Const ИмяРазделителя As String = "РазделительСпискаОкон"

    ''' <summary>Заменяет в меню старый список окон свежим.</summary>
    Friend Sub Перестроить(меню As ToolStripMenuItem, окна As Form(), активное As Form)
        If меню Is Nothing Then Return
        Dim пункты As ToolStripItemCollection = меню.DropDownItems
        ' Walking backwards keeps removals from shifting items not yet visited. Only this module's
        ' separator and ПунктОкна items go; the menu's other items stay.
        For индекс As Integer = пункты.Count - 1 To 0 Step -1
            Dim пункт As ToolStripItem = пункты(индекс)
            If TypeOf пункт Is ПунктОкна OrElse пункт.Name = ИмяРазделителя Then
                пункты.RemoveAt(индекс)
                пункт.Dispose()
            End If
        Next

        ' With no windows no separator is added either, so the menu ends where its own items do.
        If окна Is Nothing OrElse окна.Length = 0 Then Return
        пункты.Add(New ToolStripSeparator() With {.Name = ИмяРазделителя})
        Dim номер As Integer = 0
        For Each окно In окна
            If окно Is Nothing OrElse окно.IsDisposed Then Continue For
            номер += 1
            пункты.Add(New ПунктОкна(окно, номер, окно Is активное))
        Next
    End Sub
End Module

''' <summary>
'''   Отдельные пункты нижнего списка: закрываются щелчком по кресту справа и
'''   показывают активное окно пометкой.
''' </summary>
Friend Class ПунктОкна
    Inherits ToolStripMenuItem

    Private ReadOnly _окно As Form
    Private Const ЗнакЗакрытия As String = "  ×  "

    Friend Sub New(окно As Form, номер As Integer, активное As Boolean)
        _окно = окно
        ' The first nine get mnemonics &1..&9, and ampersands in titles are doubled to show
        ' literally: window 3 titled "A&B" reads "&3 A&&B".
        Me.Text = If(номер <= 9, "&" & номер.ToString() & " ", "") & If(окно.Text, "").Replace("&", "&&")
        Checked = активное
        ' This text only draws the close mark on the right; no key is bound.
        ShortcutKeyDisplayString = ЗнакЗакрытия
    End Sub

    Private ReadOnly Property ШиринаЗоныЗакрытия As Integer
        Get
            ' The click zone is twice the measured width of the mark, counted from the item's
            ' right edge.
            Return TextRenderer.MeasureText(ЗнакЗакрытия, Font).Width * 2
        End Get
    End Property

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso e.X >= Width - ШиринаЗоныЗакрытия Then
            ' The item leaves the list even when the window then refuses to close.
            Owner?.Items.Remove(Me)
            If _окно IsNot Nothing AndAlso Not _окно.IsDisposed Then _окно.Close()
        Else
            MyBase.OnMouseUp(e)
        End If
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If _окно IsNot Nothing AndAlso Not _окно.IsDisposed Then _окно.Activate()
    End Sub
End Class
