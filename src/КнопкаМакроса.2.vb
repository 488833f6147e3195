''' <summary>
''' Кнопка панели инструментов, запускающая макрос.
''' </summary>
Friend Class КнопкаМакроса
    Inherits ToolStripButton

End Class
