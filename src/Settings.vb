Imports System.Configuration

''' <summary>
''' Параметры appSettings в конфигурационном файле программы: режим и связка поиска, учёт регистра,
''' запомненное имя пользователя.
''' </summary>
Public Class Settings

    ''' <summary>Значение ключа. Ненайденный ключ читается как "False": вызывающие сравнивают значение
    ''' и с True, и с "0".</summary>
    Public Shared Function ReadSetting(key As String) As String
        Return If(ConfigurationManager.AppSettings(key), "False")
    End Function

    Public Shared Sub AddUpdateAppSettings(key As String, value As String)
        Dim файл As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim параметры As KeyValueConfigurationCollection = файл.AppSettings.Settings
        If параметры(key) Is Nothing Then
            параметры.Add(key, value)
        Else
            параметры(key).Value = value
        End If
        файл.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection(файл.AppSettings.SectionInformation.Name)
    End Sub
End Class
