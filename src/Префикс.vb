''' <summary>
''' Builds a request prefix string from a login, a password, number-format settings and the period's
''' start and end dates. ПроверяемыйВход lets a caller supply credentials to use in place of
''' ГлобДанные.
''' </summary>
Public Class ПроверяемыйВход
    Public Логин As String
    Public Пароль As String
    Public КатОбмена As String
End Class

Public Class Префикс
    ''' <summary>
    ''' When вход is Nothing, the login and password come from ГлобДанные. The dates always do.
    ''' </summary>
    Public Shared Function ПрефиксЗапр(Optional вход As ПроверяемыйВход = Nothing)
        ' Commas add 1 and kopecks add 2, so the value is 0 to 3. Chr(48 + n) turns it into the
        ' digit "0" to "3".
        Dim суффикс As Integer = 0
        If My.Settings.ЧислаСЗапятыми Then суффикс += 1
        If My.Settings.ЧислаСКопейками Then суффикс += 2
        Dim Str_Suffics As String = "·6" & Chr(48 + суффикс) & If(My.Settings.ХранитьПервичные, "1", "0")
        Dim Префикс As String = If(вход IsNot Nothing, вход.Логин, ГлобДанные.Логин) & "·" & If(вход IsNot Nothing, вход.Пароль, ГлобДанные.Пароль) & Str_Suffics
        Префикс &= ChrW(ГлобДанные.НачальнаяДата.Month + 64)
        Префикс &= "2"
        Префикс &= ChrW(ГлобДанные.КонечнаяДата.Month + 64)
        '<Начальная дата>=Ч(ДЕНЬ(0)+ЕсЛи(ДЕНЬ(0)=1;63;64))
        '<Конечная дата>=Ч(ДЕНЬ(0)+ЕсЛи(ДЕНЬ(0)=ДЕНЬМесяца(ДЕНЬ(0);МЕСЯЦ(0);ГОД(0));63;64))
        '64=код "@": первый или последний день месяца
        Dim кал As New System.Globalization.GregorianCalendar()
        ' A ГодБазы of 0 falls back to 2000, a leap year. For February, day 29 then counts as the
        ' last day and becomes "@".
        Dim рабГод As Integer = If(ГлобДанные.ГодБазы = 0, 2000, ГлобДанные.ГодБазы)
        ' The end day's month length is taken from this working year, not from КонечнаяДата's own
        ' year. The start and end months are encoded as ChrW(month + 64), so March gives "C".
        Dim днейВмесяцеБазы As Integer = кал.GetDaysInMonth(рабГод, ГлобДанные.КонечнаяДата.Month)
        Префикс &= If(ГлобДанные.НачальнаяДата.Day = 1, "@", ChrW(ГлобДанные.НачальнаяДата.Day + 64))
        Префикс &= If(ГлобДанные.КонечнаяДата.Day = днейВмесяцеБазы, "@", ChrW(ГлобДанные.КонечнаяДата.Day + 64))

        ПрефиксЗапр = Префикс & "·"
    End Function
End Class
