Partial Class ОткрытьПоСсылке
    Inherits System.Windows.Forms.Form

    Private ReadOnly _поле As New TextBox()
End Class
