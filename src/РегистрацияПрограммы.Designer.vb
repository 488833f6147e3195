<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class РегистрацияПрограммы
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.НомерПодпись = New System.Windows.Forms.Label()
        Me.НомерПоле = New System.Windows.Forms.TextBox()
        Me.КопироватьКнопка = New System.Windows.Forms.Button()
        Me.ИмяПодпись = New System.Windows.Forms.Label()
        Me.ИмяПоле = New System.Windows.Forms.TextBox()
        Me.ПояснениеПодпись = New System.Windows.Forms.Label()
        Me.КлючПодпись = New System.Windows.Forms.Label()
        Me.КлючПоле = New System.Windows.Forms.TextBox()
        Me.ВставитьКнопка = New System.Windows.Forms.Button()
        Me.ИзФайлаКнопка = New System.Windows.Forms.Button()
        Me.СостояниеПодпись = New System.Windows.Forms.Label()
        Me.ЗарегистрироватьКнопка = New System.Windows.Forms.Button()
        Me.ЗакрытьКнопка = New System.Windows.Forms.Button()
        Me.ФайлКлючаДиалог = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'НомерПодпись
        '
        Me.НомерПодпись.AutoSize = True
        Me.НомерПодпись.Location = New System.Drawing.Point(12, 15)
        Me.НомерПодпись.Name = "НомерПодпись"
        Me.НомерПодпись.Size = New System.Drawing.Size(163, 15)
        Me.НомерПодпись.TabIndex = 0
        Me.НомерПодпись.Text = "Номер этого компьютера:"
        '
        'НомерПоле
        '
        Me.НомерПоле.Font = New System.Drawing.Font("Consolas", 12.0!)
        Me.НомерПоле.Location = New System.Drawing.Point(15, 36)
        Me.НомерПоле.Name = "НомерПоле"
        Me.НомерПоле.ReadOnly = True
        Me.НомерПоле.Size = New System.Drawing.Size(320, 26)
        Me.НомерПоле.TabIndex = 1
        '
        'КопироватьКнопка
        '
        Me.КопироватьКнопка.Location = New System.Drawing.Point(345, 36)
        Me.КопироватьКнопка.Name = "КопироватьКнопка"
        Me.КопироватьКнопка.Size = New System.Drawing.Size(110, 26)
        Me.КопироватьКнопка.TabIndex = 2
        Me.КопироватьКнопка.Text = "Копировать"
        Me.КопироватьКнопка.UseVisualStyleBackColor = True
        '
        'ИмяПодпись
        '
        Me.ИмяПодпись.AutoSize = True
        Me.ИмяПодпись.Location = New System.Drawing.Point(12, 72)
        Me.ИмяПодпись.Name = "ИмяПодпись"
        Me.ИмяПодпись.Size = New System.Drawing.Size(163, 15)
        Me.ИмяПодпись.TabIndex = 11
        Me.ИмяПодпись.Text = "Имя этого компьютера:"
        '
        'ИмяПоле
        '
        Me.ИмяПоле.Font = New System.Drawing.Font("Consolas", 12.0!)
        Me.ИмяПоле.Location = New System.Drawing.Point(15, 93)
        Me.ИмяПоле.Name = "ИмяПоле"
        Me.ИмяПоле.ReadOnly = True
        Me.ИмяПоле.Size = New System.Drawing.Size(320, 26)
        Me.ИмяПоле.TabIndex = 12
        '
        'ПояснениеПодпись
        '
        Me.ПояснениеПодпись.Location = New System.Drawing.Point(12, 128)
        Me.ПояснениеПодпись.Name = "ПояснениеПодпись"
        Me.ПояснениеПодпись.Size = New System.Drawing.Size(560, 36)
        Me.ПояснениеПодпись.TabIndex = 3
        Me.ПояснениеПодпись.Text = "Кнопка «Копировать» кладёт в буфер обмена номер и имя этого компьютера — отправь" &
    "те их разработчику. Полученный регистрационный ключ вставьте в поле ниже."
        '
        'КлючПодпись
        '
        Me.КлючПодпись.AutoSize = True
        Me.КлючПодпись.Location = New System.Drawing.Point(12, 170)
        Me.КлючПодпись.Name = "КлючПодпись"
        Me.КлючПодпись.Size = New System.Drawing.Size(143, 15)
        Me.КлючПодпись.TabIndex = 4
        Me.КлючПодпись.Text = "Регистрационный ключ:"
        '
        'КлючПоле
        '
        Me.КлючПоле.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.КлючПоле.Location = New System.Drawing.Point(15, 191)
        Me.КлючПоле.Multiline = True
        Me.КлючПоле.Name = "КлючПоле"
        Me.КлючПоле.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.КлючПоле.Size = New System.Drawing.Size(440, 100)
        Me.КлючПоле.TabIndex = 5
        '
        'ВставитьКнопка
        '
        Me.ВставитьКнопка.Location = New System.Drawing.Point(462, 191)
        Me.ВставитьКнопка.Name = "ВставитьКнопка"
        Me.ВставитьКнопка.Size = New System.Drawing.Size(110, 26)
        Me.ВставитьКнопка.TabIndex = 6
        Me.ВставитьКнопка.Text = "Из буфера"
        Me.ВставитьКнопка.UseVisualStyleBackColor = True
        '
        'ИзФайлаКнопка
        '
        Me.ИзФайлаКнопка.Location = New System.Drawing.Point(462, 223)
        Me.ИзФайлаКнопка.Name = "ИзФайлаКнопка"
        Me.ИзФайлаКнопка.Size = New System.Drawing.Size(110, 26)
        Me.ИзФайлаКнопка.TabIndex = 7
        Me.ИзФайлаКнопка.Text = "Из файла…"
        Me.ИзФайлаКнопка.UseVisualStyleBackColor = True
        '
        'СостояниеПодпись
        '
        Me.СостояниеПодпись.Location = New System.Drawing.Point(12, 301)
        Me.СостояниеПодпись.Name = "СостояниеПодпись"
        Me.СостояниеПодпись.Size = New System.Drawing.Size(560, 34)
        Me.СостояниеПодпись.TabIndex = 8
        '
        'ЗарегистрироватьКнопка
        '
        Me.ЗарегистрироватьКнопка.Location = New System.Drawing.Point(320, 343)
        Me.ЗарегистрироватьКнопка.Name = "ЗарегистрироватьКнопка"
        Me.ЗарегистрироватьКнопка.Size = New System.Drawing.Size(135, 30)
        Me.ЗарегистрироватьКнопка.TabIndex = 9
        Me.ЗарегистрироватьКнопка.Text = "Зарегистрировать"
        Me.ЗарегистрироватьКнопка.UseVisualStyleBackColor = True
        '
        'ЗакрытьКнопка
        '
        Me.ЗакрытьКнопка.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ЗакрытьКнопка.Location = New System.Drawing.Point(462, 343)
        Me.ЗакрытьКнопка.Name = "ЗакрытьКнопка"
        Me.ЗакрытьКнопка.Size = New System.Drawing.Size(110, 30)
        Me.ЗакрытьКнопка.TabIndex = 10
        Me.ЗакрытьКнопка.Text = "Закрыть"
        Me.ЗакрытьКнопка.UseVisualStyleBackColor = True
        '
        'ФайлКлючаДиалог
        '
        Me.ФайлКлючаДиалог.Filter = "Файл с регистрационным ключом (*.txt;*.ключ)|*.txt;*.ключ|Все файлы (*.*)|*.*"
        Me.ФайлКлючаДиалог.Title = "Файл с регистрационным ключом"
        '
        'РегистрацияПрограммы
        '
        Me.AcceptButton = Me.ЗарегистрироватьКнопка
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ЗакрытьКнопка
        Me.ClientSize = New System.Drawing.Size(584, 389)
        Me.Controls.Add(Me.ИмяПоле)
        Me.Controls.Add(Me.ИмяПодпись)
        Me.Controls.Add(Me.ЗакрытьКнопка)
        Me.Controls.Add(Me.ЗарегистрироватьКнопка)
        Me.Controls.Add(Me.СостояниеПодпись)
        Me.Controls.Add(Me.ИзФайлаКнопка)
        Me.Controls.Add(Me.ВставитьКнопка)
        Me.Controls.Add(Me.КлючПоле)
        Me.Controls.Add(Me.КлючПодпись)
        Me.Controls.Add(Me.ПояснениеПодпись)
        Me.Controls.Add(Me.КопироватьКнопка)
        Me.Controls.Add(Me.НомерПоле)
        Me.Controls.Add(Me.НомерПодпись)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "РегистрацияПрограммы"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Регистрация программы"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents НомерПодпись As Label
    Friend WithEvents НомерПоле As TextBox
    Friend WithEvents КопироватьКнопка As Button
    Friend WithEvents ИмяПодпись As Label
    Friend WithEvents ИмяПоле As TextBox
    Friend WithEvents ПояснениеПодпись As Label
    Friend WithEvents КлючПодпись As Label
    Friend WithEvents КлючПоле As TextBox
    Friend WithEvents ВставитьКнопка As Button
    Friend WithEvents ИзФайлаКнопка As Button
    Friend WithEvents СостояниеПодпись As Label
    Friend WithEvents ЗарегистрироватьКнопка As Button
    Friend WithEvents ЗакрытьКнопка As Button
    Friend WithEvents ФайлКлючаДиалог As OpenFileDialog
End Class
