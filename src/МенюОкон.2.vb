''' <summary>
''' Перестраивает подменю «Окна»: открытые окна добавляются после разделителя,
''' отмеченный галочкой пункт — активное окно. Пункты создаются из
''' <see cref="ПунктОкна"/> и умеют закрывать своё окно кликом по «крестику» справа.
''' </summary>
Friend Module МенюОкон
    Private Const ИмяРазделителя As String = "РазделительСпискаОкон"

    ''' <summary>Пересобирает все пункты <see cref="ПунктОкна"/> и разделитель в подменю <c>Окна</c>.</summary>
    ''' <param name="меню">Подменю «Окна».</param>
    ''' <param name="окна">Открытые окна.</param>
    ''' <param name="активное">Форма, отмечаемая галочкой у её пункта; <c>Nothing</c> — галочка не ставится.</param>
    Friend Sub Перестроить(меню As ToolStripMenuItem, окна() As Form, активное As Form)
        If меню Is Nothing Then Return

        ' Убираем свои прошлые элементы; штатные пункты не трогаем.
        Dim коллекция = меню.DropDownItems
        ' Iterating backwards keeps RemoveAt from shifting items not yet visited.
        For i As Integer = коллекция.Count - 1 To 0 Step -1
            Dim элемент As ToolStripItem = коллекция(i)
            ' Own items are recognised by type or separator name, so the menu's fixed items
            ' survive every rebuild.
            If TypeOf элемент Is ПунктОкна OrElse элемент.Name = ИмяРазделителя Then
                коллекция.RemoveAt(i)
                элемент.Dispose()
            End If
        Next

        ' With no windows no separator is added, so the menu does not end in a bare separator.
        If окна Is Nothing OrElse окна.Length = 0 Then Return

        коллекция.Add(New ToolStripSeparator() With {.Name = ИмяРазделителя})

        ' Only live forms are counted, so skipped or disposed forms leave no gaps in the
        ' numbering.
        Dim номер As Integer = 0
        For Each форма In окна
            If форма Is Nothing OrElse форма.IsDisposed Then Continue For
            номер += 1
            коллекция.Add(New ПунктОкна(форма, номер, форма Is активное))
        Next
    End Sub
End Module

''' <summary>
''' Пункт подменю «Окна», соответствующий одному открытому окну. Клик по основной части пункта
''' активирует окно; клик по области «крестика» справа (области сочетания клавиш)
''' удаляет пункт и закрывает окно.
''' </summary>
Friend Class ПунктОкна
    Inherits ToolStripMenuItem

    Private Const ЗнакЗакрытия As String = "  ×  "

    Private ReadOnly _окно As Form

    Friend Sub New(окно As Form, номер As Integer, активное As Boolean)
        _окно = окно
        ' Only windows 1–9 get an "&n" access key. "&" in the title is doubled to show literally:
        ' window 3 titled "A&B" becomes "&3 A&&B".
        Text = (If(номер <= 9, "&" & номер.ToString() & " ", "")) & (If(окно.Text, "")).Replace("&", "&&")
        Checked = активное
        ' The shortcut area is used only to draw the close mark; no key is bound.
        ShortcutKeyDisplayString = ЗнакЗакрытия
    End Sub

    Private ReadOnly Property ШиринаЗоныЗакрытия As Integer
        Get
            ' The hit zone is twice the mark's measured width in the item's current font.
            Return TextRenderer.MeasureText(ЗнакЗакрытия, Font).Width * 2
        End Get
    End Property

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso e.X >= Width - ШиринаЗоныЗакрытия Then
            ' The entry is removed before the window closes, so the menu never lists a closing
            ' window. Owner can be Nothing if the item is already detached.
            Owner?.Items.Remove(Me)
            If _окно IsNot Nothing AndAlso Not _окно.IsDisposed Then _окно.Close()
        Else
            ' Right-clicks and clicks left of the zone keep normal behaviour, which leads to
            ' OnClick activating the window.
            MyBase.OnMouseUp(e)
        End If
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If _окно IsNot Nothing AndAlso Not _окно.IsDisposed Then _окно.Activate()
    End Sub
End Class
