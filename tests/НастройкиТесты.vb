Imports System.IO
Imports System.Reflection

''' <summary>Хранение настроек в PRIBEREX.настройки.xml и буквы периода в префиксе запроса.</summary>
Public Class НастройкиТесты

    ' Сбрасывает прочитанное ФайлНастроек, чтобы следующее чтение шло из файла, как при новом запуске.
    Private Shared Sub ЗабытьПрочитанное()
        GetType(ФайлНастроек).GetField("_значения", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub НастройкиПереживаютПерезапускАНесохранённаяОтсутствует()
        File.Delete(ФайлНастроек.Путь)
        ЗабытьПрочитанное()
        Настройки.Default.Reload()
        Настройки.Default.ШирДочФормы = 1234
        Настройки.Default.ТёмнаяТема = True
        Настройки.Default.ШрифтЖурнала = New Font("DejaVu Sans", 9.5F)    ' размер с дробью — в инвариантной записи
        Настройки.Default.Save()
        Assert.True(File.Exists(ФайлНастроек.Путь))

        ЗабытьПрочитанное()
        Настройки.Default.Reload()

        Assert.Equal(1234, Настройки.Default.ШирДочФормы)
        Assert.True(Настройки.Default.ТёмнаяТема)
        Assert.Equal(9.5F, Настройки.Default.ШрифтЖурнала.Size)
        Assert.Equal("1234", ФайлНастроек.Прочитать("ШирДочФормы"))
        Assert.Null(ФайлНастроек.Прочитать("ЛевГлОкна"))
        Assert.Equal(0, Настройки.Default.ЛевГлОкна)
    End Sub

    <Fact>
    Public Sub ПрефиксНесётБуквыПериодаИФлагиОпций()
        ГлобДанные.Логин = "ADMIN" : ГлобДанные.Пароль = "1"
        ГлобДанные.ГодБазы = 2026
        Настройки.Default.ЧислаСЗапятыми = True
        Настройки.Default.ЧислаСКопейками = False
        Настройки.Default.ХранитьПервичные = True
        ГлобДанные.НачальнаяДата = New Date(2026, 3, 5)
        ГлобДанные.КонечнаяДата = New Date(2026, 4, 20)
        Assert.Equal("ADMIN·1·611C2DET·", Префикс.ПрефиксЗапр())

        ГлобДанные.НачальнаяДата = New Date(2026, 2, 1)
        ГлобДанные.КонечнаяДата = New Date(2026, 2, 28)
        Настройки.Default.ЧислаСЗапятыми = False
        Настройки.Default.ЧислаСКопейками = True
        Настройки.Default.ХранитьПервичные = False
        Assert.Equal("ADMIN·1·620B2B@@·", Префикс.ПрефиксЗапр())
    End Sub
End Class
