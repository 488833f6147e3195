Partial Friend Class ВыборЯчейкиОкно
End Class
