''' <summary>
''' Лицензия программы: регистрационный ключ, выданный разработчиком на номер этого компьютера
''' (<see cref="ОтпечатокКомпьютера.Номер"/>) и срок. Ключ — две части в Base64 через точку:
''' текст «номер|гггг-ММ-дд» (без даты — бессрочный) и его подпись RSA-SHA256 закрытым ключом разработчика.
''' В программе только открытый ключ. Принятый ключ хранится в файле PRIBEREX.ключ рядом с файлом настроек.
''' </summary>
Public NotInheritable Class Лицензия

    ''' <summary>Итог проверки ключа; всё, кроме Годен, — отказ, который объясняет <see cref="Пояснение"/>.</summary>
    Public Enum Состояние
        Годен
        Испорчен
        ДругойКомпьютер
        СрокИстёк
        ПодписьНеверна
    End Enum

    Private Const ИмяФайла As String = "PRIBEREX.ключ"

    ''' <summary>Открытый ключ разработчика (модуль RSA-2048, Base64; экспонента 65537).</summary>
    Private Const МодульКлюча As String =
        "s7K6wmRwNcFwjzNkMU4tSRY/2EmrkyEYSJfwS37KXScYmDs6Cr48zVPtS4aAvG2BGUwBypDwElk3YFkn7bziQWNkmtcYeuG95mYUxrWYkUhsleCmjBvbRpIscmiF9Ey2MJdQlg+8pfB0oVXJjd10gjGrOEXutBqJWQO1uTUsPs+wCsr2h/6Pbw28Fq4djkH7oynrciGJfKrPE7Xffms+DDXQnMiWc30sjFMGAKR5r5arFZGFKX5rbuNOkRaE7lCNggtDOz6/ST83MrQ8J5Np8f8yusQ2Qt71hFoCpB1dl3Qdq7Owm4kTE69NR5xGQIbRpCPvRMI8PukDN8lSFEAs5Q=="

    ''' <summary>Лицензирование действует: без ключа работает отсчёт демо-времени.</summary>
    Public Shared ReadOnly Property Настроена As Boolean = True

    ''' <summary>Сохранённый ключ годен на этом компьютере сейчас.</summary>
    Public Shared ReadOnly Property Зарегистрирована As Boolean
        Get
            Return Проверить(Прочитать(), Nothing) = Состояние.Годен
        End Get
    End Property

    ''' <summary>Срок действия сохранённого годного ключа; Nothing — ключа нет или он бессрочный.</summary>
    Public Shared ReadOnly Property ГоденДо As Date?
        Get
            Dim срок As Date? = Nothing
            If Проверить(Прочитать(), срок) <> Состояние.Годен Then Return Nothing
            Return срок
        End Get
    End Property

    Private Shared ReadOnly Property ПутьФайла As String
        Get
            Return IO.Path.Combine(ФайлНастроек.РабочийКаталог, ИмяФайла)
        End Get
    End Property

    ''' <summary>Текст сохранённого ключа; "" — ключа нет.</summary>
    Public Shared Function Прочитать() As String
        Try
            If IO.File.Exists(ПутьФайла) Then Return IO.File.ReadAllText(ПутьФайла).Trim()
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>Проверяет введённый ключ и, если он годен, сохраняет его.</summary>
    Public Shared Function Применить(ключ As String) As Состояние
        Dim результат = Проверить(ключ, Nothing)
        If результат = Состояние.Годен Then IO.File.WriteAllText(ПутьФайла, ключ.Trim())
        Return результат
    End Function

    Public Shared Function Пояснение(с As Состояние) As String
        Select Case с
            Case Состояние.Годен
                Return "Регистрационный ключ принят."
            Case Состояние.ДругойКомпьютер
                Return "Ключ выдан для другого компьютера: номер в ключе не совпадает с номером этого компьютера."
            Case Состояние.СрокИстёк
                Return "Срок действия ключа истёк."
            Case Состояние.ПодписьНеверна
                Return "Ключ не подлинный: подпись разработчика не сходится."
            Case Else
                Return "Ключ не распознан. Вставьте его целиком, как он получен от разработчика."
        End Select
    End Function

    ''' <summary>
    ''' Проверка по порядку: вид ключа → номер компьютера → срок → подпись, чтобы каждый отказ назывался по существу.
    ''' </summary>
    Private Shared Function Проверить(ключ As String, ByRef годенДо As Date?) As Состояние
        ' Ключ могли вставить с переносами строк — пробелы не в счёт
        Dim части = New String(If(ключ, "").Where(Function(з) Not Char.IsWhiteSpace(з)).ToArray()).Split("."c)
        If части.Length <> 2 Then Return Состояние.Испорчен
        Dim данные, подпись As Byte()
        Dim поля As String()
        Try
            данные = Convert.FromBase64String(части(0))
            подпись = Convert.FromBase64String(части(1))
            поля = System.Text.Encoding.UTF8.GetString(данные).Split("|"c)
        Catch ex As FormatException
            Return Состояние.Испорчен
        End Try
        Dim срок As Date
        If поля.Length <> 2 OrElse подпись.Length = 0 Then Return Состояние.Испорчен
        If поля(1) <> "" AndAlso Not Date.TryParseExact(поля(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture,
                                                        Globalization.DateTimeStyles.None, срок) Then Return Состояние.Испорчен

        If поля(0) <> ОтпечатокКомпьютера.Номер Then Return Состояние.ДругойКомпьютер
        If поля(1) <> "" AndAlso срок < Date.Today Then Return Состояние.СрокИстёк

        Using rsa As New System.Security.Cryptography.RSACryptoServiceProvider()
            rsa.ImportParameters(New System.Security.Cryptography.RSAParameters With {
                                 .Modulus = Convert.FromBase64String(МодульКлюча), .Exponent = {1, 0, 1}})
            Try
                If Not rsa.VerifyData(данные, подпись, System.Security.Cryptography.HashAlgorithmName.SHA256,
                                      System.Security.Cryptography.RSASignaturePadding.Pkcs1) Then Return Состояние.ПодписьНеверна
            Catch ex As System.Security.Cryptography.CryptographicException
                Return Состояние.ПодписьНеверна
            End Try
        End Using

        If поля(1) <> "" Then годенДо = срок
        Return Состояние.Годен
    End Function

End Class
