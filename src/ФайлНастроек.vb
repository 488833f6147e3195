Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Файл настроек PRIBEREX.настройки.xml в рабочем каталоге базы (каталоге, из которого запущена программа):
''' и ключи самой программы, и My.Settings (через <see cref="ПортативныйПровайдерНастроек"/>).
''' Отсутствующий ключ читается как Nothing — по этому программа узнаёт, что значение ещё не сохранялось.
''' </summary>
Public Class ФайлНастроек

    Private Const ИмяФайла As String = "PRIBEREX.настройки.xml"

    Private Shared ReadOnly _рабочийКаталог As String = Environment.CurrentDirectory
    Private Shared ReadOnly _замок As New Object
    Private Shared _значения As Dictionary(Of String, String)
    Private Shared _сообщение As String

    ''' <summary>Рабочий каталог базы: каталог, из которого запущена программа.</summary>
    Public Shared ReadOnly Property РабочийКаталог As String
        Get
            Return _рабочийКаталог
        End Get
    End Property

    ''' <summary>Полный путь файла настроек.</summary>
    Public Shared ReadOnly Property Путь As String
        Get
            Return System.IO.Path.Combine(_рабочийКаталог, ИмяФайла)
        End Get
    End Property

    ''' <summary>Сообщение о неудачном чтении файла; Nothing, если файл прочитан или его ещё нет.</summary>
    Public Shared ReadOnly Property СообщениеОЧтении As String
        Get
            Загрузить()
            Return _сообщение
        End Get
    End Property

    Public Shared Function Прочитать(ключ As String) As String
        SyncLock _замок
            Загрузить()
            Dim значение As String = Nothing
            _значения.TryGetValue(ключ, значение)
            Return значение
        End SyncLock
    End Function

    Public Shared Sub Записать(ключ As String, значение As String)
        SyncLock _замок
            Загрузить()
            _значения(ключ) = If(значение, "")
        End SyncLock
    End Sub

    Public Shared Sub Сохранить()
        SyncLock _замок
            Загрузить()
            Dim корень As New XElement("Настройки",
                                       _значения.Select(Function(п) New XElement("Настройка", New XAttribute("ключ", п.Key), п.Value)))
            Dim временный As String = Путь & ".tmp"
            корень.Save(временный)
            If File.Exists(Путь) Then File.Delete(Путь)
            File.Move(временный, Путь)
        End SyncLock
    End Sub

    Private Shared Sub Загрузить()
        If _значения IsNot Nothing Then Return
        _значения = New Dictionary(Of String, String)
        If Not File.Exists(Путь) Then Return
        Try
            For Each элемент In XElement.Load(Путь).Elements("Настройка")
                _значения(CStr(элемент.Attribute("ключ"))) = элемент.Value
            Next
        Catch ex As Exception
            _значения.Clear()
            _сообщение = "Файл настроек " & Путь & " не прочитан (" & ex.Message & "). Действуют настройки по умолчанию."
        End Try
    End Sub
End Class
