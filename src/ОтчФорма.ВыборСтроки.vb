Partial Public Class ОтчФорма
    ''' <summary>
    ''' Runs only when no earlier handler marked the key handled, and only on a selected row.
    ''' </summary>
    Private Sub ОтчФормаListBoxEnter_KeyDown(sender As Object, e As KeyEventArgs) Handles ОтчФормаListBox.KeyDown
        If Not e.Handled Then
            If e.KeyCode = Keys.Return AndAlso ОтчФормаListBox.SelectedIndex >= 0 Then
                Dim выделеннаяСтрока As Object = ОтчФормаListBox.SelectedItem

                ПрямоВыполнитьЗапросИзОтчетнойФормы(CStr(выделеннаяСтрока))
            End If
        End If
    End Sub

    '...Двойной щелчок по строке ListBox Отчётной Формы
    Private Sub ОтчФормаListBox_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ОтчФормаListBox.MouseDoubleClick
        If e.Button = MouseButtons.Left Then
            Dim ind = ОтчФормаListBox.IndexFromPoint(e.Location)
            If ind >= 0 Then
                ОтчФормаListBox.SelectedIndex = ind
                ' Keyed Return lines of the row run first; only without them is a form opened by
                ' the first word.
                If Not ОбработатьКлавишуУпрСтрок("Return") Then
                    ПрямоВыполнитьЗапросИзОтчетнойФормы(CStr(ОтчФормаListBox.SelectedItem))
                End If
            End If
        End If
    End Sub

    '...Строка без упрстрок: открываем форму по первому слову строки
    Private Sub ПрямоВыполнитьЗапросИзОтчетнойФормы(выделеннаяСтрока As String)
        '...Проверка отсутствия упрстрок у строки
        If _a(ОтчФормаListBox.SelectedIndex).GetUpperBound(0) = 0 Then
            ' Applies only to rows without control lines. Example: "5301 Касса" opens "R 5301"; a
            ' row starting with a space has an empty first word and opens nothing.
            Dim арСтр() As String = выделеннаяСтрока.Split(" ")
            'Проверка наличия запроса в строке
            If арСтр(0) <> "" Then
                Dim Запрос As String = арСтр(0)
                Запрос = Запрос.Trim
                Запрос = "R " & Запрос
                Dim ОчФорм As New ОтчФорма With {.ЗапросДляОтчФормы = Запрос, .КонтекстОперации = КонтекстОперации, .MdiParent = Main, .Text = "Формы на Сервере"}
                ОчФорм.Show()
            End If
        End If
    End Sub
End Class
