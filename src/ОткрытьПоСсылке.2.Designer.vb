Partial Class ОткрытьПоСсылке
    Inherits Form

End Class
