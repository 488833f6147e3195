Partial Class ПоискКоманд
    Inherits Form

End Class
