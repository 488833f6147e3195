Imports System.Collections.Specialized
Imports System.Configuration

''' <summary>
''' Хранит My.Settings в файле настроек рабочего каталога (<see cref="ФайлНастроек"/>): каждую настройку под именем
''' её свойства. Несохранённая настройка в файл не попадает, поэтому ФайлНастроек.Прочитать(имя) Is Nothing
''' по-прежнему значит «не сохранялась».
''' </summary>
Public Class ПортативныйПровайдерНастроек
    Inherits SettingsProvider

    Public Overrides Property ApplicationName As String = "PRIBEREX"

    Public Overrides Sub Initialize(name As String, config As NameValueCollection)
        ' Mono вызывает Initialize с пустым именем, а базовый класс его не принимает.
        MyBase.Initialize(If(String.IsNullOrEmpty(name), NameOf(ПортативныйПровайдерНастроек), name), config)
    End Sub

    Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim значения As New SettingsPropertyValueCollection
        For Each свойство As SettingsProperty In collection
            Dim значение As New SettingsPropertyValue(свойство)
            Dim текст As String = ФайлНастроек.Прочитать(свойство.Name)
            ' Без сохранённого значения действует значение по умолчанию.
            If текст IsNot Nothing Then значение.SerializedValue = текст
            значение.IsDirty = False
            значения.Add(значение)
        Next
        Return значения
    End Function

    Public Overrides Sub SetPropertyValues(context As SettingsContext, collection As SettingsPropertyValueCollection)
        ' Mono пишет размер шрифта в текущей культуре («9,5pt» под ru-RU), а читает в инвариантной:
        ' значения пишутся под инвариантной культурой.
        Dim культура = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        For Each значение As SettingsPropertyValue In collection
            If значение.IsDirty OrElse ФайлНастроек.Прочитать(значение.Name) IsNot Nothing Then
                ФайлНастроек.Записать(значение.Name, CStr(значение.SerializedValue))
            End If
        Next
        Threading.Thread.CurrentThread.CurrentCulture = культура
        ФайлНастроек.Сохранить()
    End Sub
End Class
