Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Запись одного макроса
    ''' </summary>
    Private Structure ЗаписьМакроса

        ''' <summary>
        ''' Номер Альт-кода макроса
        ''' </summary>
        Public Альт As Integer

        ''' <summary>
        ''' Название макроса
        ''' </summary>
        Public Название As String

        ''' <summary>
        ''' Команда макроса
        ''' </summary>
        Public Команда As String

    End Structure

    ''' <summary>
    ''' Режим печати: то, как пользователь поступил с <see cref="ОкноПредпросмотраПечати"/>.
    ''' </summary>
    Private Enum РежимПечати As Integer
        ''' <summary>
        ''' Пользователь отменил печать.
        ''' </summary>
        Отмена = 0

        ''' <summary>
        ''' Пользователь запросил печать.
        ''' </summary>
        Печатать = 1

        ''' <summary>
        ''' Только просмотр.
        ''' </summary>
        Просмотр = 2
    End Enum
End Class
