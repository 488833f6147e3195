''' <summary>
''' Holds two shared string values that both start as "0". Each setter raises its own shared event
''' with the new value, and only when the assigned value differs from the stored one, so assigning
''' an equal value notifies no one.
''' </summary>
Public Class Upti
    Private Shared _фUpti1 As String = "0"
    Public Shared Property Upti1() As String
        Get
            Return _фUpti1
        End Get
        Set(ByVal value As String)
            If _фUpti1 = value Then Exit Property
            _фUpti1 = value
            RaiseEvent ИзменилсяUPTI1(_фUpti1)
        End Set
    End Property

    Private Shared _фUpti2 As String = "0"
    Public Shared Property Upti2() As String
        Get
            Return _фUpti2
        End Get
        Set(ByVal value As String)
            If _фUpti2 = value Then Exit Property
            _фUpti2 = value
            RaiseEvent ИзменилсяUPTI2(_фUpti2)
        End Set
    End Property

    Public Shared Event ИзменилсяUPTI1(НовыйUpti1 As String)
    Public Shared Event ИзменилсяUPTI2(НовыйUpti2 As String)

End Class
