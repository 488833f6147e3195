' Keeps three independently versioned update parts up to date: the program executable with its
' neighbouring files, the work-folder files of a base, and the Excel templates. Проверить runs in
' the background. It collects parts from manifests in the repository root, in the "bases/<code>"
' subfolder and in the local Обновление folder, keeps the newest needed part of each name, then
' downloads it, checks its SHA-256 and parks it in a "готово" folder. At the next start,
' ПрименитьПриЗапуске rolls back a failing version, installs the parked base parts and swaps the
' program. Later, ЗавершитьЗапуск clears the first-run marker and returns messages for the user.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Обновление программы, форм базы и шаблонов Excel.
'''
''' Обновляются три независимые ЧАСТИ, у каждой своя версия:
'''   программа  – exe программы и файлы рядом с ним (номер версии + дата);
'''   формы      – файлы рабочего каталога базы. Их версия хранится в настройках
'''                (ключ ВерсияФорм);
'''   шаблоны    – шаблоны Excel. Их версия записана в файле версия_шаблонов.txt
'''                в каталоге шаблонов.
'''
''' Части описаны в манифестах manifest.xml: в корне репозитория, в подпапке
''' «bases/<код базы>» и в папке «Обновление» рабочего каталога базы.
''' Репозиторий — обычный адрес http(s) или публичная папка Яндекс.Диска.
''' От источника нужны всего два действия — прочитать текст и скачать файл.
'''
''' Проверка идёт в фоне: новые пакеты скачиваются, сверяются по SHA-256 и
''' ждут следующего запуска. При запуске формы и шаблоны ставятся на место,
''' а программа заменяется так: работающий exe переименовывается в PRIBEREX.old.exe,
''' новый встаёт на его место, прежние файлы сохраняются с суффиксом .old-priberex,
''' после чего запускается новый процесс.
'''
''' ОТКАТ ПРИ НЕУДАЧЕ: новая версия получает метку первого запуска со счётчиком.
''' Если она два раза не дошла до главного окна, exe переименовывается в
''' PRIBEREX.bad.exe, возвращаются PRIBEREX.old.exe и прежние файлы, а версия
''' запоминается как неудачная и больше не скачивается.
''' </summary>
Public NotInheritable Class ОбновлениеПрограммы

    ''' <summary>Имена частей обновления.</summary>
    Public Const ИмяПрограммы As String = "программа"

    Public Const ИмяФорм As String = "формы"

    Public Const ИмяШаблонов As String = "шаблоны"
    ''' <summary>Репозиторий обновлений по умолчанию, если в настройках своего нет.</summary>
    Private Const АдресПоУмолчанию As String = "https://disk.yandex.ru/d/PLACEHOLDER"

    Private Const ИмяМанифеста As String = "manifest.xml"

    Private Const ИмяКаталога As String = "Обновление"

    Private Const ИмяЗагрузки As String = "загрузка"

    Private Const ИмяГотово As String = "готово"

    Private Const ИмяРаспаковки As String = "распаковано"

    Private Const ИмяПервогоЗапуска As String = "первый_запуск.txt"

    Private Const ИмяОтката As String = "откат.txt"

    Private Const ИмяНеудачнойВерсии As String = "неудачная_версия.txt"

    Private Const ИмяОшибкиПрименения As String = "ошибка_применения.txt"

    Private Const ИмяОтметкиШаблонов As String = "версия_шаблонов.txt"

    Private Const ИмяЖурнала As String = "PRIBEREX_update.log"

    Private Const КлючКодБазы As String = "КодБазы"

    Private Const КлючАдреса As String = "АдресОбновлений"

    Private Const КлючВерсииФорм As String = "ВерсияФорм"

    Private Const АргументПерезапуска As String = "/перезапуск"

    ''' <summary>
    ''' Manifest reads and the Yandex Disk address lookups use this short limit, so a slow or
    ''' unreachable source costs only about three seconds per request.
    ''' </summary>
    Private Const ТаймаутМанифестаМс As Integer = 3000

    ''' <summary>
    ''' Package bodies can be large, so their transfer gets two minutes both for the connection and
    ''' for each read or write.
    ''' </summary>
    Private Const ТаймаутЗагрузкиМс As Integer = 120000

    ''' <summary>
    ''' How long a process started with the restart argument waits for the previous instance to exit
    ''' before it gives up replacing files.
    ''' </summary>
    Private Const ОжиданиеПрежнегоМс As Integer = 5000

    ''' <summary>
    ''' The first-run counter must reach this value before a rollback happens. The new version
    ''' writes 1 on its first start and 2 on its second, so the third start rolls back.
    ''' </summary>
    Private Const ЗапусковДоОтката As Integer = 2

    ''' <summary>
    ''' Upper bound for ДождатьсяНовогоПроцесса. A new process that is still alive after this time
    ''' is treated as started.
    ''' </summary>
    Private Const ОжиданиеЗапускаНовогоМс As Integer = 15000

    ''' <summary>
    ''' Set only by ЗавершитьЗапуск when the first-run marker was present, and exposed through
    ''' ПерваяЗагрузкаНовойВерсии.
    ''' </summary>
    Private Shared _перваяЗагрузкаНовойВерсии As Boolean

    ''' <summary>
    ''' 0 means idle and 1 means a check is running. It is changed only through Interlocked, so two
    ''' threads cannot both enter Проверить.
    ''' </summary>
    Private Shared _идётПроверка As Integer

    ''' <summary>
    ''' Ensures the TLS 1.2 flag is added to ServicePointManager only once per process.
    ''' </summary>
    Private Shared _протоколЗадан As Boolean

    ''' <summary>
    ''' Program files replaced during an install are kept under their own name plus this suffix
    ''' until ЗавершитьЗапуск deletes them or a rollback restores them.
    ''' </summary>
    Private Const СуффиксКопии As String = ".old-priberex"

    ''' <summary>
    ''' Captured once, so the running exe keeps the same path string even after it has been renamed
    ''' on disk.
    ''' </summary>
    Private Shared ReadOnly ПутьExe As String = Application.ExecutablePath

    Private Shared ReadOnly КаталогExe As String = Path.GetDirectoryName(ПутьExe)

    ''' <summary>
    ''' The previous exe is renamed to this name during a swap, and it is the file a rollback moves
    ''' back.
    ''' </summary>
    Private Shared ReadOnly СтарыйExe As String = Path.Combine(КаталогExe, "PRIBEREX.old.exe")

    ''' <summary>
    ''' A version that failed to start is moved aside to this name, and ЗавершитьЗапуск deletes it
    ''' after reporting the rollback.
    ''' </summary>
    Private Shared ReadOnly ПлохойExe As String = Path.Combine(КаталогExe, "PRIBEREX.bad.exe")

    ''' <summary>
    ''' Holds the program's own markers (first run, rollback, failed version, install error) and its
    ''' download and "готово" folders, all next to the exe.
    ''' </summary>
    Private Shared ReadOnly КаталогПрограммы As String = Path.Combine(КаталогExe, ИмяКаталога)

    ''' <summary>
    ''' Messages gathered by ПрименитьЧастьБазы during startup. ЗавершитьЗапуск hands them over and
    ''' clears the list.
    ''' </summary>
    Private Shared ReadOnly _сообщенияЗапуска As List(Of String) = New List(Of String)()

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Computed on every read, because the work folder comes from ФайлНастроек.РабочийКаталог and
    ''' is not fixed when the class loads.
    ''' </summary>
    Private Shared ReadOnly Property КаталогБазы As String
        Get
            Return Path.Combine(ФайлНастроек.РабочийКаталог, ИмяКаталога)
        End Get
    End Property


    ''' <summary>Истина, если это первый запуск только что установленной версии.</summary>
    Public Shared ReadOnly Property ПерваяЗагрузкаНовойВерсии As Boolean
        Get
            Return _перваяЗагрузкаНовойВерсии
        End Get
    End Property


    Public Shared ReadOnly Property ТекущаяВерсия As Version
        Get
            Return My.Application.Info.Version
        End Get
    End Property

    Public Shared ReadOnly Property ДатаВерсии As String
        Get
            Try
                ' The informational version attribute carries the release date text shown next to
                ' the program version. It is an empty string when the attribute is missing or
                ' cannot be read.
                Dim attr = TryCast(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), GetType(AssemblyInformationalVersionAttribute)), AssemblyInformationalVersionAttribute)
                Return If(attr Is Nothing, "", attr.InformationalVersion)
            Catch
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>Номер версии в виде «3.06».</summary>
    Public Shared Function ТекстВерсии(в As Version) As String
        If в Is Nothing Then Return "?"
        ' Minor is padded to two digits, so Version 3.6 gives "3.06" and 3.12 gives "3.12". Build
        ' and revision are dropped.
        Return в.Major.ToString() & "." & в.Minor.ToString("00")
    End Function


    Public Shared Function ТекстВерсии(строка As String) As String
        Dim в As Version = Nothing
        ' A null argument is treated as empty for parsing. If parsing fails, text that is not a
        ' version is returned unchanged, and only null becomes "?".
        If Not Version.TryParse(If(строка, "").Trim(), в) Then
            If строка Is Nothing Then Return "?"
            Return строка
        End If

        ' For example, " 3.6 " parses after trimming and comes out as "3.06".
        Return ТекстВерсии(в)
    End Function

    ''' <summary>Код базы данного пользователя из файла настроек.</summary>
    Public Shared ReadOnly Property КодБазы As String
        Get
            ' A missing key yields an empty string, so callers can test for "" instead of Nothing.
            Return If(ФайлНастроек.Прочитать(КлючКодБазы), "").Trim()
        End Get
    End Property

    ''' <summary>Адрес репозитория обновлений из файла настроек или адрес по умолчанию.
    ''' Обычный адрес (не Яндекс.Диск) заканчивается символом /.</summary>
    Public Shared ReadOnly Property Адрес As String
        Get
            Dim значение = If(ФайлНастроек.Прочитать(КлючАдреса), "").Trim()
            If значение = "" Then значение = АдресПоУмолчанию
            If значение <> "" AndAlso Not ЭтоЯндексДиск(значение) AndAlso Not значение.EndsWith("/") Then значение &= "/"
            Return значение
        End Get
    End Property

    ''' <summary>Где ведём журнал обновления — в каталоге временных файлов.</summary>
    Public Shared ReadOnly Property ПутьЖурнала As String
        Get
            Return Path.Combine(Path.GetTempPath(), ИмяЖурнала)
        End Get
    End Property

    Private Shared Sub Журнал(текст As String)
        Try
            ' Any failure to write the log is swallowed, so logging can never interrupt a check or
            ' an install.
            File.AppendAllText(ПутьЖурнала, DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & "  " & текст & Environment.NewLine)
        Catch
        End Try
    End Sub

#Region "Манифест"

    Private Shared Function РазобратьМанифест(текст As String) As List(Of Часть)
        ' An XML syntax error throws from Parse. ДобавитьИзМанифеста catches it and reports the
        ' manifest as damaged.
        Dim части As List(Of Часть) = New List(Of Часть)()
        Dim корень = XDocument.Parse(текст).Root
        If корень Is Nothing Then Return части

        For Each э In корень.Elements("Часть")
            ' Elements missing a name, file or version come back as Nothing from ИзXml and are
            ' skipped, so a partly valid manifest still gives its good entries.
            Dim ч = Часть.ИзXml(э)
            If ч IsNot Nothing Then части.Add(ч)
        Next

        Return части
    End Function

    Private Shared Function ЭтоЯндексДиск(адрес As String) As Boolean
        ' Detection is a case-insensitive substring test on the address, so any address containing
        ' either fragment is routed to the Yandex Disk source.
        Return адрес.IndexOf("disk.yandex.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse адрес.IndexOf("yadi.sk", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

#End Region

#Region "Проверка обновлений в фоне"

    Private Shared Function ОбщийЗапрос(адрес As String, таймаутМс As Integer) As HttpWebRequest
        ' На разных серверах набор приемлемых протоколов может различаться,
        ' старое .NET Framework включает TLS 1.2 только по желанию.
        If Not _протоколЗадан Then
            Try
                ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Catch
            End Try

            _протоколЗадан = True
        End If

        ' Every source shares this setup, so the UserAgent and the no-cache policy also apply to
        ' the Yandex Disk API calls and the final file downloads.
        Dim запрос = CType(WebRequest.Create(адрес), HttpWebRequest)
        запрос.Timeout = таймаутМс
        запрос.ReadWriteTimeout = таймаутМс
        запрос.UserAgent = "PRIBEREX/" & ТекущаяВерсия.ToString()
        ' Актуальность проверяется по номеру, кеш не нужен: иначе сервер или
        ' прокси может отдать ответ из кеша, и мы получим старую версию.
        запрос.CachePolicy = New Cache.HttpRequestCachePolicy(Cache.HttpRequestCacheLevel.NoCacheNoStore)
        Return запрос
    End Function


    Public Shared Sub ПроверитьВФоне(готово As Action(Of Состояние))
        ' The callback runs on the thread-pool thread that did the check, not on the caller's
        ' thread. It receives the same Состояние that Проверить returns.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim состояние = Проверить()
                                         готово?.Invoke(состояние)
                                     End Sub)
    End Sub


    Public Shared Function Проверить() As Состояние
        Dim состояние = New Состояние()
        ' Запуск двух проверок одновременно бессмыслен: обе скачивали бы
        ' одни и те же файлы в одни каталоги, а затем мешали бы друг другу.
        If Interlocked.CompareExchange(_идётПроверка, 1, 0) <> 0 Then
            состояние.СейчасПроверяется = True
            ' A concurrent call returns at once with СейчасПроверяется set and an empty Готовые
            ' list. It does not wait for the running check.
            Return состояние
        End If

        Try
            Dim ошибки As List(Of String) = New List(Of String)()
            ' Source failures do not abort the check. They are collected and joined into
            ' ОшибкаСети, while parts from the sources that did answer are still processed.
            Dim части = СобратьЧасти(ошибки)
            If ошибки.Count > 0 Then состояние.ОшибкаСети = String.Join("; ", ошибки)
            For Each имя In {ИмяПрограммы, ИмяФорм, ИмяШаблонов}
                ' Из нескольких подходящих частей с одним именем (например репозиторий
                ' и папка базы) берём самую новую.
                Dim лучшая As Часть = Nothing
                For Each ч In части
                    ' НужнаЛи filters out parts that are not newer than what is installed or that
                    ' were marked as failed. Новее then keeps the highest version, so with the
                    ' repository offering forms 11 and the local folder offering 12, the local one
                    ' wins.
                    If ч.Имя = имя AndAlso НужнаЛи(ч) AndAlso ч.Новее(лучшая) Then
                        лучшая = ч
                    End If
                Next

                If лучшая Is Nothing Then Continue For
                Try
                    ' Only a successfully downloaded or already parked part is reported as ready.
                    ' Failures are logged and simply do not appear in Готовые.
                    If ПодготовитьЧасть(лучшая) Then состояние.Готовые.Add(лучшая)
                Catch ex As Exception
                    ' Сбой загрузки или испорченный пакет части не мешает обновить остальные части.
                    Журнал("Часть «" & имя & "» " & лучшая.ВерсияТекст() & " из " & лучшая.Источник.Описание & ": " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' Сбой обновления не мешает программе.
            Журнал("Проверка: " & ex.Message)
            состояние.ОшибкаСети = ex.Message
        Finally
            ' Reset in Finally, so even an unexpected exception cannot leave the check permanently
            ' blocked.
            Interlocked.Exchange(_идётПроверка, 0)
        End Try
        Return состояние
    End Function


    Private Shared Function СобратьЧасти(ошибки As List(Of String)) As List(Of Часть)
        Dim части As List(Of Часть) = New List(Of Часть)()

        ' В корне репозитория — общий манифест, в подпапке «bases/<код базы>» —
        ' частные обновления только для своей базы.
        Dim адресРепозитория = Адрес
        If адресРепозитория <> "" Then
            ' The root and the per-base manifests share one source object, so a part's Папка
            ' decides where its file is fetched from.
            Dim источник As Источник = If(ЭтоЯндексДиск(адресРепозитория), CType(New ИсточникЯндексДиск(адресРепозитория), Источник), New ИсточникHttps(адресРепозитория))
            ДобавитьИзМанифеста(источник, "", части, ошибки)

            Dim код = КодБазы
            ' The base code is URL-escaped as a single path segment, so a slash or space in it
            ' cannot change the folder structure of the address.
            If код <> "" Then ДобавитьИзМанифеста(источник, "bases/" & Uri.EscapeDataString(код) & "/", части, ошибки)
        End If

        ' Ещё папка обновлений в рабочем каталоге базы (ручная заливка).
        ДобавитьИзМанифеста(New ИсточникПапка(КаталогБазы), "", части, ошибки)
        Return части
    End Function

    ''' <summary>Читает манифест и добавляет его части к общему списку. Недостижимый и испорченный манифест пропускается: отдельный источник не мешает обновлению из других.</summary>
    Private Shared Sub ДобавитьИзМанифеста(источник As Источник, папка As String, части As List(Of Часть), ошибки As List(Of String))
        ' Sources return Nothing both when the manifest is absent and when the request failed.
        ' Only a non-null ПоследняяОшибка separates the two cases.
        Dim текст = источник.ПрочитатьТекст(папка & ИмяМанифеста)
        If текст Is Nothing Then
            ' Отсутствие манифеста не является ни ошибкой, ни обновлением.
            ' Сбоем считается только реальная ошибка подключения.
            If источник.ПоследняяОшибка IsNot Nothing Then
                Журнал("Манифест " & источник.Описание & папка & ": " & источник.ПоследняяОшибка)
                ошибки.Add(источник.ПоследняяОшибка)
            End If

            Return
        End If

        Try
            ' Each part remembers which source and subfolder it came from, because the package
            ' file is later fetched relative to that manifest.
            For Each ч In РазобратьМанифест(текст)
                ч.Источник = источник
                ч.Папка = папка
                части.Add(ч)
            Next
        Catch ex As Exception
            Журнал("Манифест " & источник.Описание & папка & " не разбирается: " & ex.Message)
            ошибки.Add("манифест испорчен: " & ex.Message)
        End Try
    End Sub


    Private Shared Function НужнаЛи(ч As Часть) As Boolean
        Select Case ч.Имя
            Case ИмяПрограммы
                ' A program version that does not parse as a Version is never needed.
                Dim версия = ч.ВерсияПрограммы()
                If версия Is Nothing OrElse версия <= ТекущаяВерсия Then Return False

                ' The failed-version marker holds one version written by a rollback. Only that
                ' exact version is skipped, so a later release is downloaded normally.
                Dim неудачная = ПрочитатьФайл(Path.Combine(КаталогПрограммы, ИмяНеудачнойВерсии))
                Dim неудачная_версия As Version = Nothing
                If неудачная IsNot Nothing AndAlso
                   Version.TryParse(неудачная.Trim(), неудачная_версия) AndAlso
                   неудачная_версия = версия Then
                    ' Неудачная версия не загружается второй раз: она уже была скачана,
                    ' поставлена и при запуске не дошла до главного окна.
                    Return False
                End If

                Return True
            Case ИмяФорм
                ' Forms compare as integers against the ВерсияФорм setting. A missing or
                ' non-numeric setting counts as 0, and so does a non-numeric manifest version, so
                ' such a part is never needed.
                Return ч.ВерсияЧисло() > ЦелоеИзНастроек(КлючВерсииФорм)
            Case ИмяШаблонов
                Dim каталог = КаталогШаблонов()
                ' Without a usable CL.DIR there is nowhere to install templates, so they are not
                ' downloaded at all.
                If каталог Is Nothing Then Return False

                Return ч.ВерсияЧисло() > ВерсияШаблонов(каталог)
            Case Else
                Return False
        End Select
    End Function


    Private Shared Function КаталогДляЧасти(имя As String) As String
        ' Program packages are parked beside the exe, and forms and templates in the base's work
        ' folder, so different bases sharing one program keep separate base packages.
        Return If(имя = ИмяПрограммы, КаталогПрограммы, КаталогБазы)
    End Function


    Private Shared Function ПодготовитьЧасть(ч As Часть) As Boolean
        ' Each part has one description file named after the part in the "готово" folder. Its
        ' presence and the archive named in it are what ПрименитьПриЗапуске later looks for.
        Dim каталог As String = Path.Combine(КаталогДляЧасти(ч.Имя), ИмяГотово)
        Dim путьОписания As String = Path.Combine(каталог, ч.Имя & ".xml")
        Dim путьАрхива As String = Path.Combine(каталог, ч.Файл)

        Dim известная = ПрочитатьОписание(путьОписания)
        ' The parked package is reused only if its archive still exists and the server's part is
        ' not newer. Otherwise the new package is downloaded again.
        If известная IsNot Nothing AndAlso File.Exists(Path.Combine(каталог, известная.Файл)) AndAlso Not ч.Новее(известная) Then
            ' Пакет этой части уже скачан и ждёт запуска, новее на сервере не стало.
            ' Берём версию и дату из описания уже скачанного пакета.
            ч.Версия = известная.Версия
            ч.Дата = известная.Дата
            Return True
        End If

        Dim загрузка As String = Path.Combine(КаталогДляЧасти(ч.Имя), ИмяЗагрузки)
        ' Downloads land in a separate folder first, so a half-transferred file is never taken for
        ' a parked package.
        Directory.CreateDirectory(загрузка)
        Directory.CreateDirectory(каталог)

        Dim скачан As String = Path.Combine(загрузка, ч.Файл)
        ч.Источник.Скачать(ч.Папка & ч.Файл, скачан)
        ' The hash is lowercase hex, compared case-insensitively with the trimmed manifest value.
        ' A part with no sha256 attribute compares against an empty string, never matches, and
        ' fails every time.
        If Not String.Equals(Sha256Файла(скачан), If(ч.Sha256, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            ' Файл испорчен при передаче; при следующей проверке он будет скачан заново.
            File.Delete(скачан)
            Throw New InvalidDataException("контрольная сумма не совпала (файл испорчен при передаче)")
        End If

        ' The older parked archive may have a different file name, so it is removed explicitly
        ' before the new one is moved in.
        If известная IsNot Nothing Then
            УдалитьТихо(Path.Combine(каталог, известная.Файл))
        End If

        If File.Exists(путьАрхива) Then File.Delete(путьАрхива)
        File.Move(скачан, путьАрхива)
        ' The description is written after the archive has been moved, so a description without
        ' its archive only arises when the archive is later removed. The apply code treats that
        ' case as nothing to install.
        Call New XDocument(ч.ВXml()).Save(путьОписания)
        Журнал("Скачано: " & ч.Имя & " " & ч.ВерсияТекст() & " из " & ч.Источник.Описание)

        Return True
    End Function

#End Region

#Region "Применение обновлений (при запуске программы)"

    ''' <summary>Пункты при каждом запуске: откат плохой версии, установка готовых
    ''' частей базы и замена программы (потом перезапуск). Возвращает Истина, если
    ''' запущен новый процесс программы и текущий надо закрыть.</summary>
    Public Shared Function ПрименитьПриЗапуске() As Boolean
        Try
            ' A rollback restarts the previous exe, so the current process must exit before
            ' touching base parts or the program.
            If ОткатитьЕслиНужно() Then Return True
        Catch ex As Exception
            Журнал("Откат: " & ex.Message)
        End Try


        ' Base parts are installed before the program swap. They do not depend on the exe, and a
        ' restart after the swap would otherwise postpone them.
        Try
            ПрименитьЧастьБазы(ИмяФорм)
            ПрименитьЧастьБазы(ИмяШаблонов)
        Catch ex As Exception
            Журнал("Части базы: " & ex.Message)
        End Try

        Try
            ' Each stage has its own Try, so a failed base install still lets the program swap
            ' run, and no exception ever reaches the caller.
            Return ПрименитьПрограмму()
        Catch ex As Exception
            Журнал("Замена программы: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>Откатывает новую версию, если она несколько раз не дошла до главного окна.</summary>
    Private Shared Function ОткатитьЕслиНужно() As Boolean
        Dim путьПервогоЗапуска = Path.Combine(КаталогПрограммы, ИмяПервогоЗапуска)
        Dim код = ПрочитатьФайл(путьПервогоЗапуска)
        If код Is Nothing Then Return False

        ' Счётчик запусков хранится в файле первого запуска после версии:
        Dim части = код.Trim().Split("|"c)
        Dim свежая = части(0)
        Dim попыток = 0
        If части.Length > 1 Then Integer.TryParse(части(части.Length - 1), попыток)
        ' The rollback needs the previous exe. If it is gone, the counter only keeps growing and
        ' the current version keeps running.
        If попыток >= ЗапусковДоОтката AndAlso File.Exists(СтарыйExe) Then
            Журнал("Версия " & свежая & " не дошла до главного окна " & попыток & " раз(а) — откат")
            УдалитьТихо(ПлохойExe)
            ' The running exe can be renamed but not overwritten, so the failing version is moved
            ' aside first and the previous exe is put back under the live name.
            File.Move(ПутьExe, ПлохойExe)
            File.Move(СтарыйExe, ПутьExe)
            ОбработатьКопии(True)
            ' Writing the failed version stops НужнаЛи from downloading it again. The rollback
            ' file lets ЗавершитьЗапуск in the restored version tell the user.
            File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяНеудачнойВерсии), свежая)
            File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяОтката), свежая)
            File.Delete(путьПервогоЗапуска)
            Перезапустить()
            Return True
        End If

        ' Ещё одна попытка запуска свежей версии: увеличиваем счётчик.
        File.WriteAllText(путьПервогоЗапуска, свежая & "|" & (попыток + 1))
        Return False
    End Function

    ''' <summary>Заменяет программу скачанной новой версией и запускает её.</summary>
    Private Shared Function ПрименитьПрограмму() As Boolean
        Dim готовая As String = Path.Combine(КаталогПрограммы, ИмяГотово)
        Dim путьОписания As String = Path.Combine(готовая, ИмяПрограммы & ".xml")

        Dim ч = ПрочитатьОписание(путьОписания)
        ' Nothing is parked for the program, or its description could not be read (an unreadable
        ' description is deleted by ПрочитатьОписание).
        If ч Is Nothing Then Return False
        Dim путьАрхива As String = Path.Combine(готовая, ч.Файл)
        If Not File.Exists(путьАрхива) Then
            ' Архива нет — описание больше не нужно.
            File.Delete(путьОписания)
            Return False
        End If

        Dim версия = ч.ВерсияПрограммы()
        ' A parked package that is not newer than the running version is discarded, for example
        ' after the user installed the same version by other means.
        If версия Is Nothing OrElse версия <= ТекущаяВерсия Then
            ' Устарел: эта или более новая версия уже установлена.
            File.Delete(путьАрхива)
            File.Delete(путьОписания)
            Return False
        End If

        ' Пока работает другой экземпляр программы, её файлы заменять нельзя.
        If ДругойЭкземплярРаботает(If(Environment.GetCommandLineArgs().Contains(АргументПерезапуска), ОжиданиеПрежнегоМс, 0)) Then
            Журнал("Версия " & ч.ВерсияТекст() & " отложена: работает другой экземпляр программы")
            Return False
        End If

        Dim распаков_свежий As String = Path.Combine(готовая, ИмяРаспаковки)
        УдалитьКаталогТихо(распаков_свежий)
        Распаковать(путьАрхива, распаков_свежий)

        Dim имяExe = Path.GetFileName(ПутьExe)
        Dim свежийExe = Path.Combine(распаков_свежий, имяExe)
        ' A package without an exe of the running exe's name cannot be installed. It is deleted so
        ' it is not retried on every start.
        If Not File.Exists(свежийExe) Then
            File.Delete(путьАрхива)
            File.Delete(путьОписания)
            Throw New FileNotFoundException("в архиве " & ч.Файл & " нет " & имяExe)
        End If

        Try
            ' Работающий exe нельзя перезаписать, но можно переименовать.
            УдалитьТихо(СтарыйExe)
            ' The old name is cleared first because File.Move does not overwrite. If the second
            ' move fails, the catch block puts the previous exe back.
            File.Move(ПутьExe, СтарыйExe)
            File.Move(свежийExe, ПутьExe)
        Catch ex As Exception
            If Not File.Exists(ПутьExe) AndAlso File.Exists(СтарыйExe) Then
                ' Прежний exe уже переименован, а новый на место не встал: возвращаем прежний.
                File.Move(СтарыйExe, ПутьExe)
            End If

            ' The message is stored on disk and shown by ЗавершитьЗапуск, because this code runs
            ' before any window exists. The package is kept, so the swap is retried at the next
            ' start.
            File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяОшибкиПрименения),
                              "Не удалось установить версию " & ч.ВерсияТекст() & ": " & ex.Message &
                              " Проверьте права на запись в каталог программы " & КаталогExe & ".")
            Throw
        End Try

        Try
            ' The exe has already been moved out of the extraction folder, so this loop moves only
            ' the other files. Their relative paths are rebuilt by cutting the extraction folder
            ' prefix plus its separator.
            For Each путь In Directory.GetFiles(распаков_свежий, "*", SearchOption.AllDirectories)
                ПодменитьСКопией(путь, Path.Combine(КаталогExe, путь.Substring(распаков_свежий.Length + 1)))
            Next
        Catch ex As Exception
            ' Заменить остальные файлы не удалось: возвращаем прежнюю версию.
            ОбработатьКопии(True)
            УдалитьТихо(ПутьExe)
            If File.Exists(СтарыйExe) Then
                File.Move(СтарыйExe, ПутьExe)
            End If

            File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяОшибкиПрименения),
                              "Не удалось установить версию " & ч.ВерсияТекст() & ": " & ex.Message &
                              " Проверьте, что файлы в каталоге программы " & КаталогExe & " не заняты и доступны на запись.")
            File.Delete(путьАрхива)
            File.Delete(путьОписания)
            УдалитьКаталогТихо(распаков_свежий)
            Throw
        End Try


        ' Метка первого запуска новой версии со счётчиком запусков.
        Dim путьПервогоЗапуска = Path.Combine(КаталогПрограммы, ИмяПервогоЗапуска)
        ' A zero count marks a version that has been installed but not yet started. The new
        ' process raises it to 1 in ОткатитьЕслиНужно, which is what ДождатьсяНовогоПроцесса waits
        ' for.
        File.WriteAllText(путьПервогоЗапуска, ч.Версия & "|0")
        УдалитьТихо(Path.Combine(КаталогПрограммы, ИмяОшибкиПрименения))

        File.Delete(путьАрхива)
        File.Delete(путьОписания)
        УдалитьКаталогТихо(распаков_свежий)
        Журнал("Программа заменена: " & ТекстВерсии(ТекущаяВерсия) & " → " & ч.ВерсияТекст())

        ' Запускаем новую версию.
        Dim новый As Process = Nothing
        Try
            новый = Перезапустить()
        Catch ex As Exception
            Журнал("Запуск версии " & ч.ВерсияТекст() & ": " & ex.Message)
        End Try

        ' Ждём, пока новая версия отметит свой запуск.
        If новый IsNot Nothing AndAlso ДождатьсяНовогоПроцесса(новый, путьПервогоЗапуска) Then
            Return True
        End If

        ' Новая версия не запустилась: возвращаем прежнюю.
        Журнал("Версия " & ч.ВерсияТекст() & " не запустилась — возвращена " & ТекстВерсии(ТекущаяВерсия))
        УдалитьТихо(ПлохойExe)
        ' This process restores the previous exe itself instead of waiting for a rollback at a
        ' later start. Returning False then lets the old version continue.
        File.Move(ПутьExe, ПлохойExe)
        File.Move(СтарыйExe, ПутьExe)
        ОбработатьКопии(True)

        ' Неудачную версию больше не скачиваем.
        File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяНеудачнойВерсии), ч.Версия)
        File.WriteAllText(Path.Combine(КаталогПрограммы, ИмяОтката), ч.Версия)

        УдалитьТихо(путьПервогоЗапуска)
        Return False
    End Function


    Private Shared Function ДождатьсяНовогоПроцесса(новый As Process, метка As String) As Boolean
        Dim до_когда = DateTime.Now.AddMilliseconds(ОжиданиеЗапускаНовогоМс)
        While True
            Dim счет = ПрочитатьФайл(метка)
            ' Any count other than 0 means the new process ran ОткатитьЕслиНужно. A deleted marker
            ' is not taken as success here, but the process-alive check and the deadline still
            ' decide.
            If счет IsNot Nothing AndAlso Not счет.Trim().EndsWith("|0", StringComparison.Ordinal) Then
                Return True
            End If

            Try
                ' An early exit within the waiting time counts as a failed start.
                If новый.HasExited Then Return False
            Catch
                ' Состояние процесса узнать нельзя — считаем, что он запустился.
                Return True
            End Try

            ' A process that is still running after the waiting time is accepted as started.
            ' Polling every 200 ms gives up to about 75 rounds.
            If DateTime.Now >= до_когда Then Return True
            Thread.Sleep(200)
        End While
    End Function

    ''' <summary>Ставит скачанную часть базы (формы или шаблоны) на место.</summary>
    Private Shared Sub ПрименитьЧастьБазы(имя As String)
        Dim готовая = Path.Combine(КаталогБазы, ИмяГотово)
        Dim путьОписания As String = Path.Combine(готовая, имя & ".xml")

        Dim ч = ПрочитатьОписание(путьОписания)
        If ч Is Nothing Then Return
        Dim путьАрхива As String = Path.Combine(готовая, ч.Файл)
        ' The archive is gone, so the description is dropped and nothing is installed.
        If Not File.Exists(путьАрхива) Then
            File.Delete(путьОписания)
            Return
        End If

        ' Куда ставится часть.
        Dim назначение As String
        If имя = ИмяФорм Then
            назначение = ФайлНастроек.РабочийКаталог
            ' Forms are compared with the ВерсияФорм setting, the same rule НужнаЛи used, so a
            ' package made stale by a later install is discarded.
            If ч.ВерсияЧисло() <= ЦелоеИзНастроек(КлючВерсииФорм) Then
                ' Устарел: эта или более новая версия уже установлена.
                File.Delete(путьАрхива)
                File.Delete(путьОписания)
                Return
            End If
        Else
            ' Шаблоны ставятся в каталог шаблонов.
            назначение = КаталогШаблонов()
            ' With no template folder the package stays parked and is tried again at the next
            ' start.
            If назначение Is Nothing Then Return
            If ч.ВерсияЧисло() <= ВерсияШаблонов(назначение) Then
                ' Устарел: эта или более новая версия уже установлена.
                File.Delete(путьАрхива)
                File.Delete(путьОписания)
                Return
            End If
            ' Каталога шаблонов может ещё не быть.
            Directory.CreateDirectory(назначение)
        End If

        ' Архив распаковывается во временную папку, файлы затем переносятся на место.
        ' Архив и описание удаляются только после успешной установки.
        Dim распаков As String = Path.Combine(готовая, "распаковано_" & имя)
        УдалитьКаталогТихо(распаков)
        Распаковать(путьАрхива, распаков)
        Try
            ' ЗаменитьФайл overwrites files in place and keeps no backup copies, so a base part
            ' has no rollback. Files not in the package are left untouched.
            For Each путь In Directory.GetFiles(распаков, "*", SearchOption.AllDirectories)
                ЗаменитьФайл(путь, Path.Combine(назначение, путь.Substring(распаков.Length + 1)))
            Next

            ' The new version is recorded only after every file has been copied. After a partial
            ' failure the stale check does not fire, and the whole package is installed again next
            ' time.
            If имя = ИмяФорм Then
                ФайлНастроек.Записать(КлючВерсииФорм, CStr(ч.ВерсияЧисло()))
                ФайлНастроек.Сохранить()
                _сообщенияЗапуска.Add("Формы базы обновлены до версии " & ч.ВерсияТекст() & ".")
            Else
                File.WriteAllText(Path.Combine(назначение, ИмяОтметкиШаблонов), CStr(ч.ВерсияЧисло()))
                _сообщенияЗапуска.Add("Шаблоны Excel обновлены до версии " & ч.ВерсияТекст() & ".")
            End If

            Журнал("Установлено: " & имя & " " & ч.ВерсияТекст() & " → " & назначение)
            ' The archive and description are deleted only on success. After an error they stay in
            ' "готово" for another attempt, while Finally always removes the extraction folder.
            File.Delete(путьАрхива)
            File.Delete(путьОписания)
        Catch ex As Exception
            Журнал("Установка «" & имя & "» в " & назначение & ": " & ex.Message)
        Finally
            УдалитьКаталогТихо(распаков)
        End Try
    End Sub

#End Region

#Region "Отметки запуска"

    ''' <summary>Вызывается, когда программа дошла до главного окна: снимает метку первого
    ''' запуска, убирает временные файлы и возвращает сообщения для пользователя.</summary>
    Public Shared Function ЗавершитьЗапуск() As List(Of String)
        ' Meant to be called once the main window is reached. It is the step that proves a new
        ' version started, because it deletes the first-run marker before a third start could
        ' trigger a rollback.
        Dim сообщения As List(Of String) = New List(Of String)()
        Try
            ' Был откат неудачной новой версии.
            Dim откат = Path.Combine(КаталогПрограммы, ИмяОтката)
            Dim неудачная = ПрочитатьФайл(откат)
            ' The rollback file holds the version that failed. ТекстВерсии formats it, for example
            ' "3.6" becomes "3.06".
            If неудачная IsNot Nothing Then
                сообщения.Add("Обновление до версии " & ТекстВерсии(неудачная) & " не удалось: новая программа не запускалась. " &
                           "Возвращена версия " & ТекстВерсии(ТекущаяВерсия) & ". Подробности — в " & ПутьЖурнала)
                УдалитьТихо(откат)
                УдалитьТихо(ПлохойExe)
            End If

            ' Новая версия успешно запустилась.
            Dim первый As String = Path.Combine(КаталогПрограммы, ИмяПервогоЗапуска)
            ' Only the existence of the marker matters here, not its count. Reaching this point
            ' means the version in the marker started successfully.
            If File.Exists(первый) Then
                _перваяЗагрузкаНовойВерсии = True
                сообщения.Add("Программа обновлена до версии " & ТекстВерсии(ТекущаяВерсия) & ".")
                УдалитьТихо(первый)
                Журнал("Версия " & ТекстВерсии(ТекущаяВерсия) & " запустилась")
            End If

            ' Прежние файлы больше не нужны.
            УдалитьТихо(СтарыйExe)
            ОбработатьКопии(False)

            ' Ошибка установки при прошлом запуске.
            Dim ошибка_применения = Path.Combine(КаталогПрограммы, ИмяОшибкиПрименения)
            Dim текст_ошибки = ПрочитатьФайл(ошибка_применения)
            If текст_ошибки IsNot Nothing Then
                сообщения.Add(текст_ошибки)
                УдалитьТихо(ошибка_применения)
            End If

            сообщения.AddRange(_сообщенияЗапуска)
            ' Clearing prevents the same startup messages from being returned twice if this method
            ' is called again.
            _сообщенияЗапуска.Clear()
        Catch ex As Exception
            Журнал("Завершение запуска: " & ex.Message)
        End Try

        Return сообщения
    End Function

#End Region

#Region "Шаблоны Excel"

    ''' <summary>Куда ставятся шаблоны. Nothing, если CL.DIR нет или путь в нём не подходит.</summary>
    Public Shared Function КаталогШаблонов() As String
        Try
            Dim путьКаталогов As String = Path.Combine(ФайлНастроек.РабочийКаталог, "CL.DIR")
            If Not File.Exists(путьКаталогов) Then Return Nothing
            Dim текст As String
            ' CL.DIR is read in code page 866, and only its first line is used.
            Using rd = New StreamReader(путьКаталогов, Encoding.GetEncoding(866))
                текст = If(rd.ReadLine(), "").Trim()
            End Using

            ' В CL.DIR указан каталог с каталогами, его имя оканчивается на «_»;
            ' шаблоны лежат в одноимённом каталоге с «-» на конце.
            текст = текст.TrimEnd("\"c, "/"c)
            ' For example "C:\DATA\CAT_\" is trimmed to "C:\DATA\CAT_" and gives "C:\DATA\CAT-". A
            ' line that does not end in "_", or is shorter than two characters, gives Nothing.
            If текст.Length < 2 OrElse Not текст.EndsWith("_") Then Return Nothing
            Return текст.Substring(0, текст.Length - 1) & "-"
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Отметка версии шаблонов лежит в каталоге шаблонов.</summary>
    Private Shared Function ВерсияШаблонов(каталог As String) As Integer
        Dim текст As String = ПрочитатьФайл(Path.Combine(каталог, ИмяОтметкиШаблонов))
        Dim значение As Integer
        ' A missing or unparsable marker counts as version 0, so any positive package version is
        ' newer.
        If текст Is Nothing OrElse Not Integer.TryParse(текст.Trim(), значение) Then Return 0
        Return значение
    End Function

    Private Shared Function ЦелоеИзНастроек(ключ As String) As Integer
        Dim значение As Integer
        ' A missing key and a non-numeric value both read as 0.
        If Not Integer.TryParse(If(ФайлНастроек.Прочитать(ключ), "").Trim(), значение) Then Return 0
        Return значение
    End Function


#End Region

#Region "Файлы"
    Private Shared Function ПрочитатьОписание(путь As String) As Часть
        Try
            ' A missing description is the normal "nothing parked" case. A description that fails
            ' to load is deleted below, so it does not block later downloads.
            If Not File.Exists(путь) Then Return Nothing
            Return Часть.ИзXml(XDocument.Load(путь).Root)
        Catch
            УдалитьТихо(путь)
            Return Nothing
        End Try
    End Function

    Private Shared Function ПрочитатьФайл(путь As String) As String
        Try
            If Not File.Exists(путь) Then Return Nothing
            ' Returns Nothing for a missing or unreadable file, so callers treat both the same as
            ' "no marker".
            Return File.ReadAllText(путь, Encoding.UTF8)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Sha256Файла(путь As String) As String
        Using sha = SHA256.Create(), поток = File.OpenRead(путь)
            ' Produces 64 lowercase hex characters, in the same form as the manifest's sha256
            ' value after trimming.
            Return BitConverter.ToString(sha.ComputeHash(поток)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub Распаковать(архив As String, каталог As String)

        Directory.CreateDirectory(каталог)
        ' Имя в архиве вида «../..» не должно выводить файл за пределы каталога распаковки.
        Dim корень = Path.GetFullPath(каталог).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Using файл = File.OpenRead(архив), zip = New ZipArchive(файл, ZipArchiveMode.Read)
            For Each элемент In zip.Entries
                ' Directory entries have an empty Name and are skipped, because the folders are
                ' created from the file paths below.
                If элемент.Name = "" Then Continue For
                Dim путь = Path.GetFullPath(Path.Combine(каталог, элемент.FullName.Replace("/"c, Path.DirectorySeparatorChar)))
                ' Names such as "../a" resolve outside the extraction folder, and the whole
                ' extraction stops with an exception.
                If Not путь.StartsWith(корень, StringComparison.OrdinalIgnoreCase) Then _
                    Throw New InvalidDataException("недопустимое имя в архиве: " & элемент.FullName)

                Directory.CreateDirectory(Path.GetDirectoryName(путь))
                Using из = элемент.Open(), в_файл = New FileStream(путь, FileMode.Create, FileAccess.Write)
                    из.CopyTo(в_файл)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Заменяет файл назначения через временную копию рядом с ним.</summary>
    Private Shared Sub ЗаменитьФайл(источник As String, назначение As String)
        Directory.CreateDirectory(Path.GetDirectoryName(назначение))
        ' The process id in the temporary name keeps two processes writing the same file from
        ' clashing.
        Dim временный As String = назначение & ".tmp" & Process.GetCurrentProcess().Id
        File.Copy(источник, временный, True)
        ' A new file can simply be moved into place. File.Replace needs an existing destination.
        If Not File.Exists(назначение) Then
            File.Move(временный, назначение)
            Return
        End If

        Try
            ' No backup file is requested, and metadata errors are ignored.
            File.Replace(временный, назначение, Nothing, True)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is PlatformNotSupportedException
            ' If File.Replace is not available or fails with an IO error, the file is overwritten
            ' with a plain copy.
            File.Copy(временный, назначение, True)
            File.Delete(временный)
        End Try
    End Sub


    Private Shared Sub ПодменитьСКопией(источник As String, назначение As String)
        ' Прежний файл сохраняется с суффиксом копии, чтобы его можно было вернуть при откате.
        Directory.CreateDirectory(Path.GetDirectoryName(назначение))
        ' Both steps are moves, so the file leaves the extraction folder and the previous file is
        ' kept as "name.old-priberex" for ОбработатьКопии.
        If File.Exists(назначение) Then
            Dim копия As String = назначение & СуффиксКопии
            УдалитьТихо(копия)
            File.Move(назначение, копия)
        End If

        File.Move(источник, назначение)
    End Sub


    Private Shared Sub ОбработатьКопии(вернуть As Boolean)
        ' The search goes through every subfolder of the exe folder, the update folder included.
        ' Copies there are restored or deleted too.
        For Each путь In Directory.GetFiles(КаталогExe, "*" & СуффиксКопии, SearchOption.AllDirectories)
            Try
                If вернуть Then
                    ' The suffix is cut off to recover the original path. Whatever file now sits
                    ' there is deleted first, because File.Move does not overwrite.
                    Dim оригинал = путь.Substring(0, путь.Length - СуффиксКопии.Length)
                    УдалитьТихо(оригинал)
                    File.Move(путь, оригинал)
                Else
                    File.Delete(путь)
                End If
            Catch
            End Try
        Next
    End Sub


    Private Shared Function ДругойЭкземплярРаботает(ждатьМс As Integer) As Boolean
        Dim имя = Path.GetFileNameWithoutExtension(ПутьExe)
        Dim свой = Process.GetCurrentProcess().Id
        Dim до_когда = DateTime.Now.AddMilliseconds(ждатьМс)
        While True
            Dim занят = False
            For Each соседний In Process.GetProcessesByName(имя)
                Try
                    If соседний.Id = свой Then Continue For
                    ' Only processes running the same exe path count. A same-named program started
                    ' from another folder does not block the swap.
                    If String.Equals(соседний.MainModule.FileName, ПутьExe, StringComparison.OrdinalIgnoreCase) Then занят = True
                Catch
                    ' Процесс недоступен для изучения — считаем, что экземпляр работает.
                    занят = True
                Finally
                    соседний.Dispose()
                End Try
            Next

            If Not занят Then Return False
            ' With a zero waiting time the deadline is already reached on the first pass, so a
            ' busy result returns at once.
            If DateTime.Now >= до_когда Then Return True
            Thread.Sleep(500)
        End While
    End Function


    ''' <summary>Запускает программу заново с теми же аргументами и меткой перезапуска.
    ''' Возвращает новый процесс.</summary>
    Public Shared Function Перезапустить() As Process
        Dim аргументы As List(Of String) = New List(Of String)()
        For Each с In Environment.GetCommandLineArgs().Skip(1)
            ' The exe path (the first argument) is skipped and an earlier restart flag is dropped,
            ' so the flag appears only once. Arguments containing spaces are put in quotes again.
            If с <> АргументПерезапуска Then аргументы.Add(If(с.Contains(" "), """" & с & """", с))
        Next

        аргументы.Add(АргументПерезапуска)
        ' The child runs in the work folder. UseShellExecute is False, so the exe path is started
        ' directly.
        Return Process.Start(New ProcessStartInfo(ПутьExe, String.Join(" ", аргументы)) With {
                                 .WorkingDirectory = ФайлНастроек.РабочийКаталог,
                                 .UseShellExecute = False})

    End Function

    Private Shared Sub УдалитьТихо(путь As String)
        Try
            If File.Exists(путь) Then File.Delete(путь)
        Catch
        End Try
    End Sub

    Private Shared Sub УдалитьКаталогТихо(путь As String)
        Try
            ' Recursive delete. Any failure, such as a locked file, is ignored, and the next
            ' install clears the folder again first.
            If Directory.Exists(путь) Then Directory.Delete(путь, True)
        Catch
        End Try
    End Sub

#End Region


    ''' <summary>Часть обновления: описание из манифеста.</summary>
    Public Class Часть
        ''' <summary>
        ''' Always lowercase after ИзXml, so it compares directly with the ИмяПрограммы, ИмяФорм and
        ''' ИмяШаблонов constants.
        ''' </summary>
        Public Имя As String

        ''' <summary>
        ''' The program uses a dotted version such as "3.6". Forms and templates use a plain integer
        ''' such as "12".
        ''' </summary>
        Public Версия As String

        Public Дата As String

        Public Файл As String

        Public Sha256 As String

        ''' <summary>
        ''' Set only from a manifest. ВXml does not save it, so parts read back from a description
        ''' have an empty folder and no source.
        ''' </summary>
        Public Папка As String = ""

        Public Источник As Источник


        Public Function ВерсияПрограммы() As Version
            Dim в As Version = Nothing
            Dim текст = If(Версия, "").Trim()
            Return If(Version.TryParse(текст, в), в, Nothing)
        End Function

        Public Function ВерсияЧисло() As Integer
            Dim значение As Integer
            Return If(Integer.TryParse(If(Версия, "").Trim(), значение), значение, 0)
        End Function

        Public Function ВерсияТекст() As String
            ' For the program this gives, for example, "3.06 от <date>", or just "3.06" without a
            ' date. Other parts show their integer, with 0 for a non-numeric version.
            If Имя = ИмяПрограммы Then Return ТекстВерсии(ВерсияПрограммы()) & If(String.IsNullOrEmpty(Дата), "", " от " & Дата)
            Return CStr(ВерсияЧисло())
        End Function

        Public Function Новее(другая As Часть) As Boolean
            ' Anything is newer than no part, which lets the selection loop in Проверить start
            ' from Nothing.
            If другая Is Nothing Then Return True
            If Имя = ИмяПрограммы Then
                Dim моя = ВерсияПрограммы()
                Dim чужая = другая.ВерсияПрограммы()
                ' A program part whose version does not parse is never newer. One that parses
                ' beats an unparsable one.
                Return моя IsNot Nothing AndAlso (чужая Is Nothing OrElse моя > чужая)
            End If

            Return ВерсияЧисло() > другая.ВерсияЧисло()
        End Function


        ''' <summary>
        ''' Only the five manifest attributes are written, and ИзXml reads back the same ones, so a
        ''' description file round-trips the part.
        ''' </summary>
        Public Function ВXml() As XElement
            Return New XElement("Часть",
                                New XAttribute("имя", If(Имя, "")),
                                New XAttribute("версия", If(Версия, "")),
                                New XAttribute("дата", If(Дата, "")),
                                New XAttribute("файл", If(Файл, "")),
                                New XAttribute("sha256", If(Sha256, "")))
        End Function

        Public Shared Function ИзXml(э As XElement) As Часть
            If э Is Nothing Then Return Nothing
            Dim ч As Часть = New Часть() With {
                .Имя = Атрибут(э, "имя").ToLowerInvariant(),
                .Версия = Атрибут(э, "версия"),
                .Дата = Атрибут(э, "дата"),
                .Файл = Атрибут(э, "файл"),
                .Sha256 = Атрибут(э, "sha256")
            }
            ' Name, file and version are required. A missing sha256 is allowed here but fails the
            ' hash check when downloaded.
            If ч.Имя = "" OrElse ч.Файл = "" OrElse ч.Версия = "" Then Return Nothing
            Return ч
        End Function

        Private Shared Function Атрибут(э As XElement, имя As String) As String
            Dim а = э.Attribute(имя)
            ' A missing attribute becomes an empty string, and values are trimmed.
            Return If(а Is Nothing, "", а.Value.Trim())
        End Function
    End Class


    ''' <summary>Откуда получаем файлы обновления: манифест и пакеты частей.</summary>
    Public MustInherit Class Источник

        Public MustOverride ReadOnly Property Описание As String


        ''' <summary>
        ''' Reset by ПрочитатьТекст. It stays Nothing when a text is simply absent, and holds the
        ''' message when the source could not be reached.
        ''' </summary>
        Public ПоследняяОшибка As String


        Public MustOverride Function ПрочитатьТекст(относительный As String) As String


        Public MustOverride Sub Скачать(относительный As String, назначение As String)
    End Class


    ''' <summary>Репозиторий по обычному адресу http(s).</summary>
    Private Class ИсточникHttps
        Inherits Источник

        Private ReadOnly _адрес As String

        Public Sub New(адрес As String)
            _адрес = адрес
        End Sub

        Public Overrides ReadOnly Property Описание As String
            Get
                Return _адрес
            End Get
        End Property

        Private Function Запрос(относительный As String, таймаутМс As Integer) As HttpWebRequest
            Return ОбщийЗапрос(_адрес & относительный, таймаутМс)
        End Function

        Public Overrides Function ПрочитатьТекст(относительный As String) As String
            ПоследняяОшибка = Nothing
            Try
                ' A non-success HTTP status surfaces as a WebException from GetResponse, which is
                ' handled below.
                Using ответ = Запрос(относительный, ТаймаутМанифестаМс).GetResponse(), чтец = New StreamReader(ответ.GetResponseStream(), Encoding.UTF8)
                    Return чтец.ReadToEnd()
                End Using
            Catch ex As WebException
                ' Нет манифеста в папке — обычное дело, не ошибка.
                Dim реакция = TryCast(ex.Response, HttpWebResponse)
                ' A 404 means the folder has no manifest. ПоследняяОшибка stays Nothing, so no
                ' network error is reported.
                If реакция IsNot Nothing AndAlso реакция.StatusCode = HttpStatusCode.NotFound Then _
                    Return Nothing
                ПоследняяОшибка = ex.Message
                Return Nothing
            Catch ex As Exception
                ' Сервер недоступен или ответил ошибкой.
                ПоследняяОшибка = ex.Message
                Return Nothing
            End Try
        End Function

        Public Overrides Sub Скачать(относительный As String, назначение As String)
            ' Errors are not caught here. They propagate to Проверить, which logs them per part.
            Using ответ = Запрос(относительный, ТаймаутЗагрузкиМс).GetResponse()
                Using поток = ответ.GetResponseStream(), файл = New FileStream(назначение, FileMode.Create, FileAccess.Write)
                    поток.CopyTo(файл)
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>Репозиторий на Яндекс.Диске по публичной ссылке: прямой адрес файла
    ''' сначала запрашивается через API cloud-api.yandex.net.</summary>
    Private Class ИсточникЯндексДиск
        Inherits Источник

        Private Const АдресAPI As String = "https://cloud-api.yandex.net/v1/disk/public/resources/download"

        Private ReadOnly _ссылка As String

        Public Sub New(ссылка As String)
            ' The link is stored without a trailing slash, because it is sent as the public_key
            ' parameter.
            _ссылка = ссылка.TrimEnd("/"c)
        End Sub

        Public Overrides ReadOnly Property Описание As String
            Get
                Return "Яндекс.Диск " & _ссылка
            End Get
        End Property

        Private Function АдресФайла(относительный As String, таймаутМс As Integer) As String
            ' Both values are escaped as query data, and the relative path gets a leading "/", so
            ' "bases/K/manifest.xml" is sent as "/bases/K/manifest.xml".
            Dim адрес_api As String = АдресAPI & "?public_key=" & Uri.EscapeDataString(_ссылка) & "&path=" & Uri.EscapeDataString("/" & относительный)
            Try
                Dim ответ As String
                Using запрос = ОбщийЗапрос(адрес_api, таймаутМс).GetResponse(), чтец = New StreamReader(запрос.GetResponseStream(), Encoding.UTF8)
                    ответ = чтец.ReadToEnd()
                End Using

                ' The JSON reply is not parsed. The first "href" string value is taken by pattern,
                ' and escaped slashes are then turned back into plain ones.
                Dim совпадение = Text.RegularExpressions.Regex.Match(ответ, """href""\s*:\s*""(?<а>[^""]+)""")
                If Not совпадение.Success Then
                    ПоследняяОшибка = "Яндекс.Диск ответил без адреса файла"
                    Return Nothing
                End If

                Return совпадение.Groups("а").Value.Replace("\/", "/")
            Catch ex As WebException
                ' Файла нет в папке — не ошибка.
                Dim реакция = TryCast(ex.Response, HttpWebResponse)
                ' A 404 from the API means the file does not exist, which is treated like an
                ' absent manifest and leaves ПоследняяОшибка unset.
                If реакция IsNot Nothing AndAlso реакция.StatusCode = HttpStatusCode.NotFound Then Return Nothing
                ПоследняяОшибка = ex.Message
                Return Nothing
            Catch ex As Exception
                ПоследняяОшибка = ex.Message
                Return Nothing
            End Try
        End Function

        Public Overrides Function ПрочитатьТекст(относительный As String) As String
            ПоследняяОшибка = Nothing
            Dim адрес As String = АдресФайла(относительный, ТаймаутМанифестаМс)
            ' Nothing here means either no file or an API failure. АдресФайла has already set
            ' ПоследняяОшибка in the failure case.
            If адрес Is Nothing Then Return Nothing
            Try
                Using запрос = ОбщийЗапрос(адрес, ТаймаутМанифестаМс).GetResponse(), чтец = New StreamReader(запрос.GetResponseStream(), Encoding.UTF8)
                    Return чтец.ReadToEnd()
                End Using
            Catch ex As Exception
                ПоследняяОшибка = ex.Message
                Return Nothing
            End Try
        End Function

        Public Overrides Sub Скачать(относительный As String, назначение As String)
            ПоследняяОшибка = Nothing
            ' The address lookup uses the short timeout, and only the transfer itself gets the
            ' long download timeout.
            Dim адрес = АдресФайла(относительный, ТаймаутМанифестаМс)
            ' A lookup failure or an absent file becomes an exception, because downloading a
            ' listed part must either succeed or fail.
            If адрес Is Nothing Then _
                Throw New FileNotFoundException("в папке Яндекс.Диска нет файла " & относительный &
                                                If(ПоследняяОшибка Is Nothing, "", ": " & ПоследняяОшибка))
            Using запрос = ОбщийЗапрос(адрес, ТаймаутЗагрузкиМс).GetResponse()
                Using поток = запрос.GetResponseStream(), файл = New FileStream(назначение, FileMode.Create, FileAccess.Write)
                    поток.CopyTo(файл)
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>Локальная папка с теми же файлами, что и в репозитории.</summary>
    Private Class ИсточникПапка
        Inherits Источник

        Private ReadOnly _папка As String

        Public Sub New(папка As String)
            _папка = папка
        End Sub

        Public Overrides ReadOnly Property Описание As String
            Get
                Return _папка
            End Get
        End Property

        Private Function Путь(относительный As String) As String
            ' Relative names use "/" as in the repository and are converted to local separators.
            Return Path.Combine(_папка, относительный.Replace("/"c, Path.DirectorySeparatorChar))
        End Function

        Public Overrides Function ПрочитатьТекст(относительный As String) As String
            ПоследняяОшибка = Nothing
            Dim путьФайла As String = Путь(относительный)
            ' A missing file is the normal "no manifest" case and sets no error.
            If Not File.Exists(путьФайла) Then Return Nothing
            Try
                Return File.ReadAllText(путьФайла, Encoding.UTF8)
            Catch ex As Exception
                ПоследняяОшибка = ex.Message
                Return Nothing
            End Try
        End Function

        Public Overrides Sub Скачать(относительный As String, назначение As String)
            ' Copies rather than moves, so the locally supplied package stays in its folder for
            ' other uses.
            File.Copy(Путь(относительный), назначение, True)
        End Sub
    End Class

    ''' <summary>Итог проверки: готовые к применению обновления.</summary>
    Public Class Состояние
        ''' <summary>
        ''' Filled only by Проверить, in the order program, forms, templates.
        ''' </summary>
        Public ReadOnly Готовые As List(Of Часть) = New List(Of Часть)()

        ''' <summary>
        ''' Holds the joined source errors, or the message of an unexpected failure. Parts may still
        ''' be ready when it is set.
        ''' </summary>
        Public ОшибкаСети As String

        Public СейчасПроверяется As Boolean


        Public Function Сообщение() As String
            ' Returns Nothing when nothing is ready, so the caller can skip showing any message.
            If Готовые.Count = 0 Then Return Nothing
            Dim программа = Готовые.FirstOrDefault(Function(ч) ч.Имя = ИмяПрограммы)
            Dim новее As List(Of String) = New List(Of String)()
            For Each ч In Готовые
                If ч.Имя = ИмяФорм Then новее.Add("формы базы (" & ч.ВерсияТекст() & ")")
                If ч.Имя = ИмяШаблонов Then новее.Add("шаблоны Excel (" & ч.ВерсияТекст() & ")")
            Next

            Dim строка = New StringBuilder()
            If программа IsNot Nothing Then
                строка.Append("Доступна версия ").Append(программа.ВерсияТекст()).Append(".")
                ' For example, with program 3.06 and forms 12 ready, this gives "Доступна версия
                ' 3.06. Также новые формы базы (12)." followed by the restart hint.
                If новее.Count > 0 Then строка.Append(" Также новые ").Append(String.Join(" и ", новее)).Append(".")
            Else
                строка.Append("Новые ").Append(String.Join(" и ", новее)).Append(".")
            End If

            строка.Append(" Перезапустите программу, чтобы обновиться.")
            Return строка.ToString()
        End Function
    End Class

End Class
