Partial Class Калькулятор
    Inherits Form

    Private WithEvents _ввод As New TextBox
    Private WithEvents _кнопкаФункции As New Button
    Private _результат As New TextBox
    Private WithEvents _кнопкаПоменять As New Button
    Private _копейки As New Label
    Private WithEvents _ставка As New NumericUpDown
    Private WithEvents _кнопкаПлюсНДС As New Button
    Private WithEvents _кнопкаМинусНДС As New Button
    Private WithEvents _кнопкаНДСвСумме As New Button
    Private WithEvents _списокИстории As New ListBox
    Private WithEvents _кнопкаОчиститьИсторию As New Button
    Private WithEvents _кнопкаПеренести As New Button
    Private WithEvents _кнопкаКопировать As New Button
    Private WithEvents _кнопкаЗакрыть As New Button
    Private _менюФункций As New ContextMenuStrip

End Class
