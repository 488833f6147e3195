Namespace My

    Partial Friend Class MyApplication

        ' Применяет подготовленное обновление (или откатывает неудачное) до создания главного окна;
        ' True — программа перезапущена или запуск надо прервать.
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            e.Cancel = ОбновлениеПрограммы.ПрименитьПриЗапуске()
        End Sub
    End Class
End Namespace
