Partial Public Class ОкноОбновления
    Inherits Form

    Private ReadOnly _состояние As Label
    Private ReadOnly _кнПроверить, _кнПерезапуск, _кнЗакрыть As Button
End Class
