Partial Public Class РедакторСкриптов
    Inherits Form

    Private ReadOnly _редактор As New RichTextBox
    Private ReadOnly _статус As New StatusStrip
    Private ReadOnly _лблПозиция As New ToolStripStatusLabel
    Private ReadOnly _лблВставка As New ToolStripStatusLabel
    Private ReadOnly _лблЛинии As New ToolStripStatusLabel
    Private ReadOnly _лблФайл As New ToolStripStatusLabel
    Private ReadOnly _лблКомпиляция As New ToolStripStatusLabel
    Private ReadOnly _панельКнопок As New ToolStrip
    Private ReadOnly _панельНомеров As New ПолосаНомеров
    Private ReadOnly _кнопкаТема As New КнопкаПереключатель("Тема")
    Private ReadOnly _кнопкаНомера As New КнопкаПереключатель("№ строк")

    ''' <summary>Панель вкладок открытых редакторов.</summary>
    Private ReadOnly _панельВкладок As New ToolStrip

End Class
