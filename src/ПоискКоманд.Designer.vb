Partial Class ПоискКоманд
    Inherits System.Windows.Forms.Form

    Private ReadOnly _поле As New TextBox()
    Private ReadOnly _список As New ListBox()
End Class
