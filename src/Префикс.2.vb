' Builds a prefix string from the stored login and password, a settings code and the global start
' and end dates written as letters, with "·" separators.
Imports System.Globalization

Public Class Префикс
    Public Shared Function ПрефиксЗапр()
        ' The precision code is 1 for commas plus 2 for kopecks, giving 0 to 3; with both on it is
        ' Chr(51), "3".
        Dim ТочностьПодстановки As Integer = 0
        If My.Settings.ЧислаСЗапятыми Then
            ТочностьПодстановки += 1
        End If
        If My.Settings.ЧислаСКопейками Then
            ТочностьПодстановки += 2
        End If
        Dim Расширение As String = "·6" & Chr(48 + ТочностьПодстановки) & If(My.Settings.ХранитьПервичные, "1", "0")

        Dim МесяцОбр As Char = ChrW(ГлобДанные.НачальнаяДата.Month + 64)
        Dim МесяцКн As Char = ChrW(ГлобДанные.КонечнаяДата.Month + 64)

        Dim Календарь As New GregorianCalendar()
        ' A base year of 0 falls back to 2000, which matters only for February's length.
        Dim Год = If(ГлобДанные.ГодБазы = 0, 2000, ГлобДанные.ГодБазы)
        Dim ДнейВМесяце = Календарь.GetDaysInMonth(Год, ГлобДанные.КонечнаяДата.Month)

        ' A day becomes a letter (1 → "A"), and an open edge becomes "@": the 1st of the start
        ' month, or the last day of the end month (30 June → "@", 29 June → "]").
        Dim ДеньОбр As Char = If(Not ГлобДанные.НачальнаяДата.Day = 1, ChrW(ГлобДанные.НачальнаяДата.Day + 64), "@"c)
        Dim ДеньКнОпт As Char = If(Not ГлобДанные.КонечнаяДата.Day = ДнейВМесяце, ChrW(ГлобДанные.КонечнаяДата.Day + 64), "@"c)

        Return ГлобДанные.Логин & "·" & ГлобДанные.Пароль & Расширение & МесяцОбр & "2" & МесяцКн & ДеньОбр & ДеньКнОпт &
            "·"
    End Function

End Class
