''' <summary>
''' Holds process-wide state in Shared fields, each exposed through a Shared property whose getter
''' and setter only read or replace the field, with no checks, so every caller sees the last value
''' written. The list properties hand out the live instance rather than a copy, so adding to or
''' clearing a returned list changes what all other callers see. The two date fields take their
''' starting values from application settings when the class is first used. СброситьДанныеВхода
''' empties four lists and writes the nine string fields back to their initializer literals, leaving
''' every other field as it was.
''' </summary>
Friend Class ГлобДанные
    ''' <summary>
    ''' Has no initializer, so it starts at 0 until НомерВыделеннойСтроки is set; nothing here
    ''' checks it against the bounds of any list.
    ''' </summary>
    Private Shared _фномерВыделеннойСтроки As Integer
    Private Shared _фГодБазы As Integer = 0
    ''' <summary>
    ''' This field and the next are read from My.Settings once, when the shared initializers run;
    ''' later changes to the settings reach them only if НачальнаяДата or КонечнаяДата is assigned
    ''' again.
    ''' </summary>
    Private Shared _фНачДата As Date = My.Settings.НачалоПериода
    Private Shared _фКонДата As Date = My.Settings.КонецПериода
    ''' <summary>
    ''' Starts as an empty string, while the next three fields start as Nothing, so a test for ""
    ''' and a test for Nothing give different answers for them until they are set.
    ''' </summary>
    Private Shared _фМеткаДанных As String = ""
    Private Shared _фЛогин As String = Nothing
    Private Shared _фПароль As String = Nothing
    Private Shared _фКатОбмена As String = Nothing
    ''' <summary>
    ''' Each list here is created once, when the type is initialized; if a setter later stores
    ''' Nothing in _фПользователи, _фКолОперацийМесяц or _фВыбранныеПользователи, the Clear calls in
    ''' СброситьДанныеВхода throw a NullReferenceException.
    ''' </summary>
    Private Shared _фДерево As List(Of String) = New List(Of String)
    Private Shared _фПрото As List(Of String) = New List(Of String)
    Private Shared _фПользователи As List(Of String) = New List(Of String)
    ''' <summary>
    ''' An untyped ArrayList, unlike the neighbouring List(Of String) fields, so its items come back
    ''' as Object and readers must cast them.
    ''' </summary>
    Private Shared _фВыбранныеПользователи As ArrayList = New ArrayList
    Private Shared _фКолОперацийМесяц As List(Of String) = New List(Of String)
    ''' <summary>
    ''' These values and the Sys strings below are written again by СброситьДанныеВхода, so a
    ''' default changed here must also be changed there.
    ''' </summary>
    Private Shared _фДиррДерево As String = "T"
    Private Shared _фДиррФ As String = "F"
    Private Shared _фSys000 As String = "__sys000"
    Private Shared _фSys001 As String = "__sys001"
    Private Shared _фSys002 As String = "__sys002"
    Private Shared _фSys003 As String = "__sys003"
    Private Shared _фSys004 As String = "__sys004"
    Private Shared _фSys005 As String = "__sys005"
    Private Shared _фSys006 As String = "__sys006"
    ''' <summary>
    ''' A Public field that ОжиданСервера also exposes; both reach the same storage, so a write
    ''' through either is seen through the other.
    ''' </summary>
    Public Shared _фОжиданСервера As Integer = 10000
    Private Shared _фПрогрессЗапроса As Integer = 0
    Private Shared _фСтрокиПоиска As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Starts at 1 rather than the Integer default of 0, and СброситьДанныеВхода does not restore
    ''' it.
    ''' </summary>
    Private Shared _фРежимАвтообновления As Integer = 1

    ''' <summary>
    ''' Public fields with no property wrapper; СброситьДанныеВхода empties СтартовыеЗапросы but
    ''' leaves the contents of СтрокиПоискаЖурнала in place.
    ''' </summary>
    Public Shared СтартовыеЗапросы As New List(Of String)
    Public Shared СтрокиПоискаЖурнала As New List(Of String)

    Public Shared Property ГодБазы As Integer
        Get
            Return _фГодБазы
        End Get
        Set(ByVal Value As Integer)
            _фГодБазы = Value
        End Set
    End Property
    Public Shared Property НачальнаяДата As Date
        Get
            Return _фНачДата
        End Get
        Set(ByVal Value As Date)
            _фНачДата = Value
        End Set
    End Property
    Public Shared Property КонечнаяДата As Date
        Get
            Return _фКонДата
        End Get
        Set(ByVal Value As Date)
            _фКонДата = Value
        End Set
    End Property
    Public Shared Property МеткаДанных As String
        Get
            Return _фМеткаДанных
        End Get
        Set(ByVal Value As String)
            _фМеткаДанных = Value
        End Set
    End Property
    Public Shared Property Логин As String
        Get
            Return _фЛогин
        End Get
        Set(ByVal Value As String)
            _фЛогин = Value
        End Set
    End Property
    Public Shared Property Пароль As String
        Get
            Return _фПароль
        End Get
        Set(ByVal Value As String)
            _фПароль = Value
        End Set
    End Property
    Public Shared Property КатОбмена As String
        Get
            Return _фКатОбмена
        End Get
        Set(ByVal Value As String)
            _фКатОбмена = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter swaps the whole list reference; code still holding the previous instance keeps
    ''' its old contents and sees no later changes.
    ''' </summary>
    Public Shared Property Дерево As List(Of String)
        Get
            Return _фДерево
        End Get
        Set(ByVal Value As List(Of String))
            _фДерево = Value
        End Set
    End Property
    Public Shared Property Прото As List(Of String)
        Get
            Return _фПрото
        End Get
        Set(ByVal Value As List(Of String))
            _фПрото = Value
        End Set
    End Property
    Public Shared Property Пользователи As List(Of String)
        Get
            Return _фПользователи
        End Get
        Set(ByVal Value As List(Of String))
            _фПользователи = Value
        End Set
    End Property
    Public Shared Property ВыбранныеПользователи As ArrayList
        Get
            Return _фВыбранныеПользователи
        End Get
        Set(ByVal Value As ArrayList)
            _фВыбранныеПользователи = Value
        End Set
    End Property
    Public Shared Property КолОперацийМесяц As List(Of String)
        Get
            Return _фКолОперацийМесяц
        End Get
        Set(ByVal Value As List(Of String))
            _фКолОперацийМесяц = Value
        End Set
    End Property
    Public Shared Property ДиррДерево As String
        Get
            Return _фДиррДерево
        End Get
        Set(ByVal Value As String)
            _фДиррДерево = Value
        End Set
    End Property
    Public Shared Property ДиррФ As String
        Get
            Return _фДиррФ
        End Get
        Set(ByVal Value As String)
            _фДиррФ = Value
        End Set
    End Property
    Public Shared Property Sys000 As String
        Get
            Return _фSys000
        End Get
        Set(ByVal Value As String)
            _фSys000 = Value
        End Set
    End Property
    Public Shared Property Sys001 As String
        Get
            Return _фSys001
        End Get
        Set(ByVal Value As String)
            _фSys001 = Value
        End Set
    End Property
    Public Shared Property Sys002 As String
        Get
            Return _фSys002
        End Get
        Set(ByVal Value As String)
            _фSys002 = Value
        End Set
    End Property
    Public Shared Property Sys003 As String
        Get
            Return _фSys003
        End Get
        Set(ByVal Value As String)
            _фSys003 = Value
        End Set
    End Property
    Public Shared Property Sys004 As String
        Get
            Return _фSys004
        End Get
        Set(ByVal Value As String)
            _фSys004 = Value
        End Set
    End Property
    Public Shared Property Sys005 As String
        Get
            Return _фSys005
        End Get
        Set(ByVal Value As String)
            _фSys005 = Value
        End Set
    End Property
    Public Shared Property Sys006 As String
        Get
            Return _фSys006
        End Get
        Set(ByVal Value As String)
            _фSys006 = Value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted, including zero or negative values, with no range check.
    ''' </summary>
    Public Shared Property ОжиданСервера As Integer
        Get
            Return _фОжиданСервера
        End Get
        Set(ByVal Value As Integer)
            _фОжиданСервера = Value
        End Set
    End Property
    Public Shared Property ПрогрессЗапроса As Integer
        Get
            Return _фПрогрессЗапроса
        End Get
        Set(ByVal Value As Integer)
            _фПрогрессЗапроса = Value
        End Set
    End Property
    Public Shared Property СтрокиПоиска As List(Of String)
        Get
            Return _фСтрокиПоиска
        End Get
        Set(ByVal Value As List(Of String))
            _фСтрокиПоиска = Value
        End Set
    End Property
    Public Shared Property НомерВыделеннойСтроки As Integer
        Get
            Return _фномерВыделеннойСтроки
        End Get
        Set(value As Integer)
            _фномерВыделеннойСтроки = value
        End Set
    End Property

    ''' <summary>
    ''' Clear empties each list in place, so references taken earlier from the getters also become
    ''' empty. ГодБазы, the dates, МеткаДанных, Логин, Пароль, КатОбмена, Дерево, Прото,
    ''' СтрокиПоиска, ПрогрессЗапроса, ОжиданСервера and НомерВыделеннойСтроки keep their values.
    ''' </summary>
    Public Shared Sub СброситьДанныеВхода()
        _фПользователи.Clear()
        _фКолОперацийМесяц.Clear()
        _фВыбранныеПользователи.Clear()
        СтартовыеЗапросы.Clear()
        ' These writes repeat the field initializers, so the strings return to their start-up
        ' values even after a setter has changed them.
        _фДиррДерево = "T"
        _фДиррФ = "F"
        _фSys000 = "__sys000"
        _фSys001 = "__sys001"
        _фSys002 = "__sys002"
        _фSys003 = "__sys003"
        _фSys004 = "__sys004"
        _фSys005 = "__sys005"
        _фSys006 = "__sys006"
    End Sub

    ''' <summary>
    ''' The setter takes any Integer with no check, and this value survives СброситьДанныеВхода.
    ''' </summary>
    Public Shared Property РежимАвтообновления As Integer
        Get
            Return _фРежимАвтообновления
        End Get
        Set(value As Integer)
            _фРежимАвтообновления = value
        End Set
    End Property
End Class
