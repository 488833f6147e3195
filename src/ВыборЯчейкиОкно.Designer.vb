Partial Friend Class ВыборЯчейкиОкно
    Inherits Form

    Private ReadOnly _список As New ListBox()
End Class
