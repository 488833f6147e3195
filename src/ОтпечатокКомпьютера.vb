''' <summary>
''' Номер этого компьютера для регистрации программы: отпечаток машины (machine-id системы, а где его нет —
''' имя компьютера, пользователь и платформа), свёрнутый SHA-256 и показанный группами по четыре знака.
''' На одной машине от запуска к запуску не меняется.
''' Класс, а не модуль: член модуля Номер перехватил бы переменные циклов «For номер».
''' </summary>
Public NotInheritable Class ОтпечатокКомпьютера

    Public Shared ReadOnly Property Номер As String = Вычислить()

    Private Shared Function Вычислить() As String
        Dim источник As String = ""
        For Each файл In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
            Try
                If IO.File.Exists(файл) Then источник = IO.File.ReadAllText(файл).Trim()
            Catch
            End Try
            If источник <> "" Then Exit For
        Next
        If источник = "" Then
            источник = Environment.MachineName & "|" & Environment.UserName & "|" & Environment.OSVersion.Platform.ToString()
        End If
        Dim хеш As Byte()
        Using sha = System.Security.Cryptography.SHA256.Create()
            хеш = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes("PRIBEREX|" & источник))
        End Using
        Dim знаки As String = BitConverter.ToString(хеш, 0, 10).Replace("-", "")
        Return String.Join("-", Enumerable.Range(0, 5).Select(Function(i) знаки.Substring(i * 4, 4)))
    End Function

End Class
