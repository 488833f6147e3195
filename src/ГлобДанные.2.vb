''' <summary>
''' Holds program-wide state in Shared fields, so every form or module that uses the class reads and
''' writes one copy for the whole process. Each private field is paired with a Shared property whose
''' getter and setter pass the value straight through, with no checks, conversion or change
''' notification. The period dates are seeded once from the application settings when the class is
''' first used, and the other fields start from the literals below. Lists are handed out by
''' reference, so callers that add or remove items change the shared state directly.
''' </summary>
Friend Class ГлобДанные
    ''' <summary>
    ''' This field has no initializer, so it reads 0 until НомерВыделеннойСтроки is set.
    ''' </summary>
    Private Shared _фномерВыделеннойСтроки As Integer
    Private Shared _фГодБазы As Integer = 0
    ''' <summary>
    ''' Field initializers run once, when the class is first accessed, so later edits to My.Settings
    ''' are not picked up here. Setting НачальнаяДата or КонечнаяДата does not write back to the
    ''' settings.
    ''' </summary>
    Private Shared _фНачДата As Date = My.Settings.НачалоПериода
    Private Shared _фКонДата As Date = My.Settings.КонецПериода
    Private Shared _фМеткаДанных As String = ""
    ''' <summary>
    ''' Логин, Пароль and КатОбмена start as Nothing, while МеткаДанных starts as a string, so code
    ''' that reads these three before they are assigned must handle Nothing.
    ''' </summary>
    Private Shared _фЛогин As String = Nothing
    Private Shared _фПароль As String = Nothing
    Private Shared _фКатОбмена As String = Nothing
    ''' <summary>
    ''' Each list starts empty rather than Nothing, so callers can enumerate it or Add to it without
    ''' a null check.
    ''' </summary>
    Private Shared _фДерево As List(Of String) = New List(Of String)
    Private Shared _фПрото As List(Of String) = New List(Of String)
    Private Shared _фПользователи As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Unlike the other lists here, this is an untyped ArrayList, so items come back as Object and
    ''' need a cast when they are read.
    ''' </summary>
    Private Shared _фВыбранныеПользователи As New ArrayList
    Private Shared _фКолОперацийМесяц As List(Of String) = New List(Of String)
    ''' <summary>
    ''' ДиррДерево and ДиррФ default to these single-letter strings, and their setters accept any
    ''' string, including Nothing.
    ''' </summary>
    Private Shared _фДиррДерево As String = "T"
    Private Shared _фДиррФ As String = "F"
    ''' <summary>
    ''' Sys000 through Sys006 default to these fixed names and can be overwritten like any other
    ''' property.
    ''' </summary>
    Private Shared _фSys000 As String = "__sys000"
    Private Shared _фSys001 As String = "__sys001"
    Private Shared _фSys002 As String = "__sys002"
    Private Shared _фSys003 As String = "__sys003"
    Private Shared _фSys004 As String = "__sys004"
    Private Shared _фSys005 As String = "__sys005"
    Private Shared _фSys006 As String = "__sys006"
    ''' <summary>
    ''' This field is public and also backs ОжиданСервера, so a write through either the field or
    ''' the property changes the same value. It defaults to 10000.
    ''' </summary>
    Public Shared _фОжиданСервера As Integer = 10000
    Private Shared _фПрогрессЗапроса As Integer = 0
    Private Shared _фСтрокиПоиска As List(Of String) = New List(Of String)
    Private Shared _фРежимАвтообновления As Integer = 1

    ''' <summary>
    ''' These are public fields with no property wrapper, so a caller can replace the list reference
    ''' outright as well as edit its items.
    ''' </summary>
    Public Shared СтартовыеЗапросы As List(Of String) = New List(Of String)
    Public Shared СтрокиПоискаЖурнала As List(Of String) = New List(Of String)

    Public Shared Property ГодБазы As Integer
        Get
            Return _фГодБазы
        End Get
        Set(value As Integer)
            _фГодБазы = value
        End Set
    End Property
    ''' <summary>
    ''' The two dates are stored independently, and nothing here keeps НачальнаяДата at or before
    ''' КонечнаяДата.
    ''' </summary>
    Public Shared Property НачальнаяДата As Date
        Get
            Return _фНачДата
        End Get
        Set(value As Date)
            _фНачДата = value
        End Set
    End Property
    Public Shared Property КонечнаяДата As Date
        Get
            Return _фКонДата
        End Get
        Set(value As Date)
            _фКонДата = value
        End Set
    End Property
    Public Shared Property МеткаДанных As String
        Get
            Return _фМеткаДанных
        End Get
        Set(value As String)
            _фМеткаДанных = value
        End Set
    End Property
    Public Shared Property Логин As String
        Get
            Return _фЛогин
        End Get
        Set(value As String)
            _фЛогин = value
        End Set
    End Property
    Public Shared Property Пароль As String
        Get
            Return _фПароль
        End Get
        Set(value As String)
            _фПароль = value
        End Set
    End Property
    Public Shared Property КатОбмена As String
        Get
            Return _фКатОбмена
        End Get
        Set(value As String)
            _фКатОбмена = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the live list, and the setter swaps the reference. A caller still holding
    ''' the old list keeps editing a list that this class no longer returns.
    ''' </summary>
    Public Shared Property Дерево As List(Of String)
        Get
            Return _фДерево
        End Get
        Set(value As List(Of String))
            _фДерево = value
        End Set
    End Property
    Public Shared Property Прото As List(Of String)
        Get
            Return _фПрото
        End Get
        Set(value As List(Of String))
            _фПрото = value
        End Set
    End Property
    Public Shared Property Пользователи As List(Of String)
        Get
            Return _фПользователи
        End Get
        Set(value As List(Of String))
            _фПользователи = value
        End Set
    End Property
    Public Shared Property ВыбранныеПользователи As ArrayList
        Get
            Return _фВыбранныеПользователи
        End Get
        Set(value As ArrayList)
            _фВыбранныеПользователи = value
        End Set
    End Property
    Public Shared Property КолОперацийМесяц As List(Of String)
        Get
            Return _фКолОперацийМесяц
        End Get
        Set(value As List(Of String))
            _фКолОперацийМесяц = value
        End Set
    End Property
    Public Shared Property ДиррДерево As String
        Get
            Return _фДиррДерево
        End Get
        Set(value As String)
            _фДиррДерево = value
        End Set
    End Property
    Public Shared Property ДиррФ As String
        Get
            Return _фДиррФ
        End Get
        Set(value As String)
            _фДиррФ = value
        End Set
    End Property
    Public Shared Property Sys000 As String
        Get
            Return _фSys000
        End Get
        Set(value As String)
            _фSys000 = value
        End Set
    End Property
    Public Shared Property Sys001 As String
        Get
            Return _фSys001
        End Get
        Set(value As String)
            _фSys001 = value
        End Set
    End Property
    Public Shared Property Sys002 As String
        Get
            Return _фSys002
        End Get
        Set(value As String)
            _фSys002 = value
        End Set
    End Property
    Public Shared Property Sys003 As String
        Get
            Return _фSys003
        End Get
        Set(value As String)
            _фSys003 = value
        End Set
    End Property
    Public Shared Property Sys004 As String
        Get
            Return _фSys004
        End Get
        Set(value As String)
            _фSys004 = value
        End Set
    End Property
    Public Shared Property Sys005 As String
        Get
            Return _фSys005
        End Get
        Set(value As String)
            _фSys005 = value
        End Set
    End Property
    Public Shared Property Sys006 As String
        Get
            Return _фSys006
        End Get
        Set(value As String)
            _фSys006 = value
        End Set
    End Property
    ''' <summary>
    ''' The value passes through to the public field unchanged, with no range check, so zero or
    ''' negative values are stored as given.
    ''' </summary>
    Public Shared Property ОжиданСервера As Integer
        Get
            Return _фОжиданСервера
        End Get
        Set(value As Integer)
            _фОжиданСервера = value
        End Set
    End Property
    Public Shared Property ПрогрессЗапроса As Integer
        Get
            Return _фПрогрессЗапроса
        End Get
        Set(value As Integer)
            _фПрогрессЗапроса = value
        End Set
    End Property
    Public Shared Property СтрокиПоиска As List(Of String)
        Get
            Return _фСтрокиПоиска
        End Get
        Set(value As List(Of String))
            _фСтрокиПоиска = value
        End Set
    End Property
    ''' <summary>
    ''' Any integer is stored, including negatives, and nothing here ties the value to a count of
    ''' rows anywhere.
    ''' </summary>
    Public Shared Property НомерВыделеннойСтроки As Integer
        Get
            Return _фномерВыделеннойСтроки
        End Get
        Set(value As Integer)
            _фномерВыделеннойСтроки = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 1, while ПрогрессЗапроса starts at 0, and any integer is accepted.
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
