Public Class Upti

    ''' <summary>
    ''' Срабатывает при изменении UPTI1 (дата данных).
    ''' </summary>
    ''' <param name="НовыйUpti1">Новое значение UPTI1.</param>
    Public Shared Event ИзменилсяUPTI1(НовыйUpti1 As String)

    ''' <summary>
    ''' Срабатывает при изменении UPTI2 (момент запуска).
    ''' </summary>
    ''' <param name="НовыйUpti2">Новое значение UPTI2.</param>
    Public Shared Event ИзменилсяUPTI2(НовыйUpti2 As String)

    Private Shared _данныеИзменились As Boolean
    Private Shared _запускИзменился As Boolean
    ''' <summary>
    ''' Starting at "0" means that assigning "0" first raises no event and sets no flag.
    ''' </summary>
    Private Shared _фUpti1 As String = "0"
    Private Shared _фUpti2 As String = "0"

    ''' <summary>
    ''' Последнее ПРИНЯТОЕ значение UPTI1 — обновляется только более новыми значениями,
    ''' задействуется для определения, являются ли новые Upti1 более новыми.
    ''' </summary>
    Private Shared _последнееUpti1 As String = Nothing

    ''' <summary>
    ''' Последнее непустое значение UPTI2 — не перезаписывается пустой строкой,
    ''' задействуется для определения, изменился ли запуск.
    ''' </summary>
    Private Shared _последнееUpti2 As String = Nothing

    ''' <summary>
    ''' Сбрасывает накопленные опорные значения UPTI1 и UPTI2.
    ''' </summary>
    Public Shared Sub СброситьПринятое()
        ' Only the references are cleared. Assigning the value already held still does nothing,
        ' because the setters react only to a change.
        _последнееUpti1 = Nothing
        _последнееUpti2 = Nothing
    End Sub

    ''' <summary>
    ''' Строит ключ сравнения из UPTI1: меняет местами первые две пары цифр.
    ''' </summary>
    ''' <param name="значение">Текст Upti1 из строки отчёта, 10 цифр.</param>
    ''' <returns>Ключ сравнения или Nothing, если формат не подошёл.</returns>
    Private Shared Function КлючВремени(значение As String) As String
        If значение Is Nothing Then Return Nothing
        Dim с As String = значение.Trim()
        If с.Length <> 10 Then Return Nothing
        For Each _с In с
            If Not Char.IsDigit(_с) Then Return Nothing
        Next
        ' Swapping the first two pairs lets ordinal order follow the value: "1203456789" becomes
        ' "0312456789".
        Return с.Substring(2, 2) & с.Substring(0, 2) & с.Substring(4)
    End Function

    ''' <summary>
    ''' Определяет, новее ли значение Upti1 последнего принятого.
    ''' </summary>
    ''' <param name="значение">Значение Upti1 переданное для проверки.</param>
    ''' <returns>True, если это новые данные.</returns>
    Private Shared Function ЭтоНовыеДанные(значение As String) As Boolean
        ' An empty value or Nothing never counts as new data.
        If значение = "" Then Return False
        ' The first non-empty value after start or reset is always new.
        If _последнееUpti1 Is Nothing Then Return True
        If значение = _последнееUpti1 Then Return False
        Dim новыйКлюч = КлючВремени(значение)
        Dim прежнийКлюч = КлючВремени(_последнееUpti1)
        ' Если ключ вообще не распознался — формат сломался.
        ' Лучше лишний раз показать данные, чем их пропустить.
        If новыйКлюч Is Nothing OrElse прежнийКлюч Is Nothing Then Return True
        ' Only a strictly greater key is newer. An older value returns False.
        Return String.CompareOrdinal(новыйКлюч, прежнийКлюч) > 0
    End Function

    Public Shared ReadOnly Property ДанныеИзменились As Boolean
        Get
            Return _данныеИзменились
        End Get
    End Property
    Public Shared ReadOnly Property ЗапускИзменился As Boolean
        Get
            Return _запускИзменился
        End Get
    End Property

    Public Shared Property Upti1 As String
        Get
            Return _фUpti1
        End Get
        Set(value As String)
            ' The event fires on any change, even to an older value. In that case the flag reads
            ' False and the reference stays where it was.
            If _фUpti1 <> value Then
                _фUpti1 = value
                ' ДанныеИзменились: новое значение новее ранее принятого.
                _данныеИзменились = ЭтоНовыеДанные(value)
                If _данныеИзменились Then _последнееUpti1 = value
                RaiseEvent ИзменилсяUPTI1(_фUpti1)
            End If
        End Set
    End Property

    Public Shared Property Upti2 As String
        Get
            Return _фUpti2
        End Get
        Set(value As String)
            If _фUpti2 <> value Then
                _фUpti2 = value
                ' The value is compared with the last non-empty one, so X, then "", then X again
                ' does not count as a new launch.
                _запускИзменился = (value <> "" AndAlso value <> _последнееUpti2)
                If value <> "" Then _последнееUpti2 = value
                RaiseEvent ИзменилсяUPTI2(_фUpti2)
            End If
        End Set
    End Property

End Class
