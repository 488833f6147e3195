Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.3.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(Global.PRIBEREX.ПортативныйПровайдерНастроек))> _
    Partial Public NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "Поддержка автоматического сохранения My.Settings"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property НачалоПериода() As Date
            Get
                Return CType(Me("НачалоПериода"), Date)
            End Get
            Set(ByVal value As Date)
                Me("НачалоПериода") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property КонецПериода() As Date
            Get
                Return CType(Me("КонецПериода"), Date)
            End Get
            Set(ByVal value As Date)
                Me("КонецПериода") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1300")> _
        Public Property ШирГлОкна() As Integer
            Get
                Return CType(Me("ШирГлОкна"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ШирГлОкна") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("800")> _
        Public Property ВысГлОкна() As Integer
            Get
                Return CType(Me("ВысГлОкна"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ВысГлОкна") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property ЛевГлОкна() As Integer
            Get
                Return CType(Me("ЛевГлОкна"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ЛевГлОкна") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property ВерхГлОкна() As Integer
            Get
                Return CType(Me("ВерхГлОкна"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ВерхГлОкна") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1300")> _
        Public Property ШирДочФормы() As Integer
            Get
                Return CType(Me("ШирДочФормы"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ШирДочФормы") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("800")> _
        Public Property ВысДочФормы() As Integer
            Get
                Return CType(Me("ВысДочФормы"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ВысДочФормы") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property МаксГлОкно() As Byte
            Get
                Return CType(Me("МаксГлОкно"), Byte)
            End Get
            Set(ByVal value As Byte)
                Me("МаксГлОкно") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property МаксДочОкно() As Byte
            Get
                Return CType(Me("МаксДочОкно"), Byte)
            End Get
            Set(ByVal value As Byte)
                Me("МаксДочОкно") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property РаскладкаОкон() As Byte
            Get
                Return CType(Me("РаскладкаОкон"), Byte)
            End Get
            Set(ByVal value As Byte)
                Me("РаскладкаОкон") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("9")> _
        Public Property ПечатьРазмерШрифта() As Integer
            Get
                Return CType(Me("ПечатьРазмерШрифта"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьРазмерШрифта") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Courier New")> _
        Public Property ПечатьШрифт() As String
            Get
                Return CType(Me("ПечатьШрифт"), String)
            End Get
            Set(ByVal value As String)
                Me("ПечатьШрифт") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property ПечатьПринтер() As String
            Get
                Return CType(Me("ПечатьПринтер"), String)
            End Get
            Set(ByVal value As String)
                Me("ПечатьПринтер") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ПечатьАльбомная() As Boolean
            Get
                Return CType(Me("ПечатьАльбомная"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ПечатьАльбомная") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property ПечатьАвтоПодбор() As Boolean
            Get
                Return CType(Me("ПечатьАвтоПодбор"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ПечатьАвтоПодбор") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ПечатьПредпросмотр() As Boolean
            Get
                Return CType(Me("ПечатьПредпросмотр"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ПечатьПредпросмотр") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1")> _
        Public Property ПечатьКопий() As Integer
            Get
                Return CType(Me("ПечатьКопий"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьКопий") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("800")> _
        Public Property РедСкрШирина() As Integer
            Get
                Return CType(Me("РедСкрШирина"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("РедСкрШирина") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("600")> _
        Public Property РедСкрВысота() As Integer
            Get
                Return CType(Me("РедСкрВысота"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("РедСкрВысота") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property РедСкрМаксОкно() As Byte
            Get
                Return CType(Me("РедСкрМаксОкно"), Byte)
            End Get
            Set(ByVal value As Byte)
                Me("РедСкрМаксОкно") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ЧислаСЗапятыми() As Boolean
            Get
                Return CType(Me("ЧислаСЗапятыми"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ЧислаСЗапятыми") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property ЧислаСКопейками() As Boolean
            Get
                Return CType(Me("ЧислаСКопейками"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ЧислаСКопейками") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ХранитьПервичные() As Boolean
            Get
                Return CType(Me("ХранитьПервичные"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ХранитьПервичные") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ОперацииСвернуто() As Boolean
            Get
                Return CType(Me("ОперацииСвернуто"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ОперацииСвернуто") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("30000")> _
        Public Property ОжиданиеОтветаМс() As Integer
            Get
                Return CType(Me("ОжиданиеОтветаМс"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ОжиданиеОтветаМс") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1")> _
        Public Property РежимАвтообновления() As Integer
            Get
                Return CType(Me("РежимАвтообновления"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("РежимАвтообновления") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("255, 0, 0")> _
        Public Property ЦветСинтаксиса() As Global.System.Drawing.Color
            Get
                Return CType(Me("ЦветСинтаксиса"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("ЦветСинтаксиса") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("176, 176, 176")> _
        Public Property ЦветКомментария() As Global.System.Drawing.Color
            Get
                Return CType(Me("ЦветКомментария"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("ЦветКомментария") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("255, 200, 200")> _
        Public Property ЦветФонаОшибки() As Global.System.Drawing.Color
            Get
                Return CType(Me("ЦветФонаОшибки"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("ЦветФонаОшибки") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ТёмнаяТемаРедактора() As Boolean
            Get
                Return CType(Me("ТёмнаяТемаРедактора"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ТёмнаяТемаРедактора") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ТёмнаяТема() As Boolean
            Get
                Return CType(Me("ТёмнаяТема"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ТёмнаяТема") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property Тема() As String
            Get
                Return CType(Me("Тема"), String)
            End Get
            Set(ByVal value As String)
                Me("Тема") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property НомераСтрокРедактора() As Boolean
            Get
                Return CType(Me("НомераСтрокРедактора"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("НомераСтрокРедактора") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Courier New, 9pt")> _
        Public Property ШрифтРедактора() As Global.System.Drawing.Font
            Get
                Return CType(Me("ШрифтРедактора"), Global.System.Drawing.Font)
            End Get
            Set(ByVal value As Global.System.Drawing.Font)
                Me("ШрифтРедактора") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Courier New, 9pt")> _
        Public Property ШрифтОтчФормы() As Global.System.Drawing.Font
            Get
                Return CType(Me("ШрифтОтчФормы"), Global.System.Drawing.Font)
            End Get
            Set(ByVal value As Global.System.Drawing.Font)
                Me("ШрифтОтчФормы") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Courier New, 8pt")> _
        Public Property ШрифтЖурнала() As Global.System.Drawing.Font
            Get
                Return CType(Me("ШрифтЖурнала"), Global.System.Drawing.Font)
            End Get
            Set(ByVal value As Global.System.Drawing.Font)
                Me("ШрифтЖурнала") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("39")> _
        Public Property ПечатьПолеЛево() As Integer
            Get
                Return CType(Me("ПечатьПолеЛево"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьПолеЛево") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("39")> _
        Public Property ПечатьПолеВерх() As Integer
            Get
                Return CType(Me("ПечатьПолеВерх"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьПолеВерх") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("39")> _
        Public Property ПечатьПолеПраво() As Integer
            Get
                Return CType(Me("ПечатьПолеПраво"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьПолеПраво") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("39")> _
        Public Property ПечатьПолеНиз() As Integer
            Get
                Return CType(Me("ПечатьПолеНиз"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("ПечатьПолеНиз") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property ОпределенияКлавиш() As String
            Get
                Return CType(Me("ОпределенияКлавиш"), String)
            End Get
            Set(ByVal value As String)
                Me("ОпределенияКлавиш") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property АргументыФильтры() As String
            Get
                Return CType(Me("АргументыФильтры"), String)
            End Get
            Set(ByVal value As String)
                Me("АргументыФильтры") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property ИзбранныеКоманды() As String
            Get
                Return CType(Me("ИзбранныеКоманды"), String)
            End Get
            Set(ByVal value As String)
                Me("ИзбранныеКоманды") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property НедавниеКоманды() As String
            Get
                Return CType(Me("НедавниеКоманды"), String)
            End Get
            Set(ByVal value As String)
                Me("НедавниеКоманды") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property ИсторияПолей() As String
            Get
                Return CType(Me("ИсторияПолей"), String)
            End Get
            Set(ByVal value As String)
                Me("ИсторияПолей") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("20")> _
        Public Property СтавкаНДС() As String
            Get
                Return CType(Me("СтавкаНДС"), String)
            End Get
            Set(ByVal value As String)
                Me("СтавкаНДС") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property ГодыБаз() As String
            Get
                Return CType(Me("ГодыБаз"), String)
            End Get
            Set(ByVal value As String)
                Me("ГодыБаз") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property GigaChatКлючАвторизации() As String
            Get
                Return CType(Me("GigaChatКлючАвторизации"), String)
            End Get
            Set(ByVal value As String)
                Me("GigaChatКлючАвторизации") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("GIGACHAT_API_PERS")> _
        Public Property GigaChatScope() As String
            Get
                Return CType(Me("GigaChatScope"), String)
            End Get
            Set(ByVal value As String)
                Me("GigaChatScope") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.PRIBEREX.My.MySettings
            Get
                Return Global.PRIBEREX.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
