Partial Class Main
    Inherits System.Windows.Forms.Form

    Friend WithEvents ФормыНаСервереГлМеню As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ФормыНаКлиентеToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents СписокЗапросовГлМеню As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ОтчетныйПериодToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ЭкспортExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ЗаписьВФайлToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ПечатьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедакторСкриптовToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедакторToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедНовыйToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедОткрытьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедПереносToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедСохранитьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедСохранитьКакToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедРазд1ToolStripMenuItem As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents РедКомпилироватьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедВыполнитьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедШаблоныToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедНайтиToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедРазд2ToolStripMenuItem As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents РедСинтаксисToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents РедЛинииToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ОпцииToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ПодключКСерверуГлМеню As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ПанельИнструментов As System.Windows.Forms.ToolStrip
    Friend WithEvents ЗапросыСерверуКнопкаМенюИнстр As System.Windows.Forms.ToolStripButton
    Friend WithEvents Опер_ToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PeriodToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents НачПериодаПанельИнстрТекстПоле As System.Windows.Forms.ToolStripLabel
    Friend WithEvents КонПериодаПанельИнстрТекстПоле As System.Windows.Forms.ToolStripLabel
    Friend WithEvents __sys001ToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents windowMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ПомощьToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ПомощьСодержаниеToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ПомощьКлавишиToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ПомощьОПрограммеToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ПомощьРегистрацияToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents МнуВоВесьЭкранToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MnuCascadeToolStripMenuItem As ToolStripMenuItem
End Class
