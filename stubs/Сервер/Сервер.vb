''' Stand-in for the accounting Server that the PRIBEREX client talks to (we don't have it);
''' written from the client's code (its exchange layer, src/МодульФункций.vb, and the requests its windows send), not from any published product.
''' This file: the exchange loop. Start: mono Сервер.exe <exchange directory> <data directory>.
''' UPTI (data stamp, start stamp) is written at start, rewritten in place after each change of
''' data and deleted on exit; the oldest <B>.IN is renamed to <B>.ANS, answered into it in
''' code page 866 and renamed to <B>.OUT.

Module Программа
    Private _обмен As String
    Private _стоп, _естьUpti As Boolean
    Private _штамп As Date
    Private _старт As String
    Public ReadOnly Кп866 As Encoding = Encoding.GetEncoding(866)
    Public ReadOnly Инв As CultureInfo = CultureInfo.InvariantCulture
    Public ReadOnly Пробел As Char() = {" "c}

    Function Main(args() As String) As Integer
        If args.Length < 2 OrElse Not Directory.Exists(args(0)) OrElse Not Directory.Exists(args(1)) Then
            Console.WriteLine("Запуск: mono Сервер.exe <каталог обмена> <каталог данных> (оба каталога должны существовать)")
            Return 2
        End If
        _обмен = Path.GetFullPath(args(0))
        Запрос.КаталогОбмена = _обмен
        Запрос.Данные = New Данные(Path.GetFullPath(args(1)))
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               _стоп = True
                                           End Sub
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) УдалитьUpti()
        ЛовитьСигналы()
        _штамп = Секунды(Date.Now)
        _старт = _штамп.ToString("ddMMHHmmss", Инв)
        ЗаписатьUpti()
        Console.WriteLine("Сервер-заглушка: обмен " & _обмен & ", данные " & Запрос.Данные.Каталог & ". Ctrl+C - остановка.")
        Dim чистка As Date
        While Not _стоп
            Dim вход = ОчереднойЗапрос()
            If вход Is Nothing Then Threading.Thread.Sleep(70) Else Обработать(вход)
            If Date.Now >= чистка Then
                ЧиститьСтарыеОтветы()
                чистка = Date.Now.AddMinutes(1)
            End If
        End While
        УдалитьUpti()
        Console.WriteLine("Сервер-заглушка остановлен.")
        Return 0
    End Function

    ' SIGTERM, SIGINT (Ctrl+C и без терминала) и SIGHUP под Mono; Mono.Posix — через отражение,
    ' чтобы сборка от него не зависела.
    Private Sub ЛовитьСигналы()
        Try
            Dim сб = Reflection.Assembly.Load("Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756")
            For Each имя In {"SIGTERM", "SIGINT", "SIGHUP"}
                Dim сигнал = CType(Activator.CreateInstance(сб.GetType("Mono.Unix.UnixSignal"), [Enum].Parse(сб.GetType("Mono.Unix.Native.Signum"), имя)), Threading.WaitHandle)
                Dim поток As New Threading.Thread(Sub()
                                                      сигнал.WaitOne()
                                                      _стоп = True
                                                  End Sub) With {.IsBackground = True}
                поток.Start()
            Next
        Catch
            ' не Mono — остаются CancelKeyPress и ProcessExit
        End Try
    End Sub

    Private Function Секунды(д As Date) As Date
        Return д.AddTicks(-(д.Ticks Mod TimeSpan.TicksPerSecond))
    End Function

    ' UPTI переписывается на месте: открыть, обрезать, записать — без удаления.
    Private Sub ЗаписатьUpti()
        Dim байты = Encoding.ASCII.GetBytes(_штамп.ToString("ddMMHHmmss", Инв) & vbCrLf & _старт & vbCrLf)
        For попытка = 1 To 5
            Try
                Using fs As New FileStream(Path.Combine(_обмен, "UPTI"), FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
                    fs.SetLength(0)
                    fs.Write(байты, 0, байты.Length)
                End Using
                _естьUpti = True
                Return
            Catch ex As IOException
                Threading.Thread.Sleep(20)
            End Try
        Next
    End Sub

    Private Sub УдалитьUpti()
        If Not _естьUpti Then Return
        _естьUpti = False
        Try
            File.Delete(Path.Combine(_обмен, "UPTI"))
        Catch
        End Try
    End Sub

    ' Самый старый *.IN (именно это расширение; *.TMP не берётся).
    Private Function ОчереднойЗапрос() As String
        Try
            Return New DirectoryInfo(_обмен).GetFiles("*.IN").Where(Function(ф) ф.Extension = ".IN").
                OrderBy(Function(ф) ф.LastWriteTimeUtc).ThenBy(Function(ф) ф.Name).Select(Function(ф) ф.FullName).FirstOrDefault()
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub Обработать(путьIN As String)
        Dim база = Path.Combine(_обмен, Path.GetFileNameWithoutExtension(путьIN))
        Dim ans = база & ".ANS", out = база & ".OUT", req = база & ".REQ"
        Try
            File.Delete(ans)
            File.Move(путьIN, ans)
        Catch
            Return ' клиент успел отозвать запрос
        End Try
        Dim ответ As List(Of String), з As Запрос = Nothing
        Try
            Dim тело As List(Of String) = Nothing
            If File.Exists(req) Then
                тело = ВСтроки(File.ReadAllBytes(req))
                File.Delete(req)
            End If
            з = New Запрос(ВСтроки(File.ReadAllBytes(ans)), тело)
            ответ = з.Выполнить()
        Catch ex As Exception
            ответ = New List(Of String) From {"E-01 Ошибка Сервера: " & ex.Message.Replace(vbCr, " ").Replace(vbLf, " ")}
        End Try
        If ответ.Count = 0 Then ответ.Add(" ")
        Try
            File.WriteAllBytes(ans, ВБайты(ответ))
            File.Delete(out)
            File.Move(ans, out)
        Catch ex As Exception
            Console.WriteLine("Не записан ответ " & out & ": " & ex.Message)
        End Try
        ' Штамп данных строго растёт: два изменения в одну секунду дают +1 с.
        If з IsNot Nothing AndAlso з.Изменены Then
            _штамп = If(Секунды(Date.Now) > _штамп, Секунды(Date.Now), _штамп.AddSeconds(1))
            ЗаписатьUpti()
        End If
        Console.WriteLine(Path.GetFileName(база) & ": " & If(з Is Nothing, "?", з.Ядро) & "  =>  " & ответ(0) & If(ответ.Count > 1, "  (+" & (ответ.Count - 1) & ")", ""))
    End Sub

    ' cp866 по строкам (CRLF или LF, последняя пустая отбрасывается).
    Public Function ВСтроки(байты As Byte()) As List(Of String)
        Return Кп866.GetString(байты).Replace(vbCr, "").TrimEnd(CChar(vbLf)).Split(CChar(vbLf)).ToList()
    End Function

    ' Ответ в cp866; ► и ◄ дерева — байты 0x10 и 0x11.
    Public Function ВБайты(строки As IEnumerable(Of String)) As Byte()
        Return Кп866.GetBytes((String.Join(vbCrLf, строки) & vbCrLf).Replace("►"c, ChrW(16)).Replace("◄"c, ChrW(17)))
    End Function

    ' Ответы старше 30 минут, которые клиент не забрал, удаляются.
    Private Sub ЧиститьСтарыеОтветы()
        Try
            For Each ф In New DirectoryInfo(_обмен).GetFiles("*.OUT").Where(Function(х) х.Extension = ".OUT" AndAlso х.LastWriteTime < Date.Now.AddMinutes(-30))
                ф.Delete()
            Next
        Catch
        End Try
    End Sub

End Module
