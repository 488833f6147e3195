<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ОтчПериод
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
        Me.МесяцLabel = New System.Windows.Forms.Label()
        Me.МесяцListBox = New System.Windows.Forms.ListBox()
        Me.ГодБазыLabel = New System.Windows.Forms.Label()
        Me.ЧислоLabel = New System.Windows.Forms.Label()
        Me.КалендарьДней = New PRIBEREX.ПолеДней()
        Me.ФлагПериодаLabel = New System.Windows.Forms.Label()
        Me.ПериодLabel = New System.Windows.Forms.Label()
        Me.ИтогОперацийLabel = New System.Windows.Forms.Label()
        Me.ПользователиLabel = New System.Windows.Forms.Label()
        Me.ПользователиListBox = New System.Windows.Forms.ListBox()
        Me.ОперацииВсехCheckBox = New System.Windows.Forms.CheckBox()
        Me.ОперацииСвернутоCheckBox = New System.Windows.Forms.CheckBox()
        Me.БыстроМесяцButton = New System.Windows.Forms.Button()
        Me.БыстроКварталButton = New System.Windows.Forms.Button()
        Me.БыстроГодButton = New System.Windows.Forms.Button()
        Me.БыстроСНачалаГодаButton = New System.Windows.Forms.Button()
        Me.ПодтвердитьButton = New System.Windows.Forms.Button()
        Me.ОтменитьButton = New System.Windows.Forms.Button()
        Me.ПодсказкаLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'МесяцLabel
        '
        Me.МесяцLabel.AutoSize = True
        Me.МесяцLabel.Location = New System.Drawing.Point(12, 9)
        Me.МесяцLabel.Name = "МесяцLabel"
        Me.МесяцLabel.Size = New System.Drawing.Size(41, 13)
        Me.МесяцLabel.TabIndex = 0
        Me.МесяцLabel.Text = "Месяц"
        '
        'МесяцListBox
        '
        Me.МесяцListBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.МесяцListBox.IntegralHeight = False
        Me.МесяцListBox.ItemHeight = 18
        Me.МесяцListBox.Location = New System.Drawing.Point(12, 28)
        Me.МесяцListBox.Name = "МесяцListBox"
        Me.МесяцListBox.Size = New System.Drawing.Size(200, 222)
        Me.МесяцListBox.TabIndex = 1
        '
        'ГодБазыLabel
        '
        Me.ГодБазыLabel.AutoSize = True
        Me.ГодБазыLabel.Location = New System.Drawing.Point(224, 9)
        Me.ГодБазыLabel.Name = "ГодБазыLabel"
        Me.ГодБазыLabel.Size = New System.Drawing.Size(26, 13)
        Me.ГодБазыLabel.TabIndex = 2
        Me.ГодБазыLabel.Text = "Год"
        '
        'ЧислоLabel
        '
        Me.ЧислоLabel.AutoSize = True
        Me.ЧислоLabel.Location = New System.Drawing.Point(224, 30)
        Me.ЧислоLabel.Name = "ЧислоLabel"
        Me.ЧислоLabel.Size = New System.Drawing.Size(37, 13)
        Me.ЧислоLabel.TabIndex = 3
        Me.ЧислоLabel.Text = "Число"
        '
        'КалендарьДней
        '
        Me.КалендарьДней.BackColor = System.Drawing.SystemColors.Window
        Me.КалендарьДней.Location = New System.Drawing.Point(224, 48)
        Me.КалендарьДней.Name = "КалендарьДней"
        Me.КалендарьДней.Size = New System.Drawing.Size(204, 154)
        Me.КалендарьДней.TabIndex = 4
        '
        'ФлагПериодаLabel
        '
        Me.ФлагПериодаLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ФлагПериодаLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ФлагПериодаLabel.Location = New System.Drawing.Point(224, 208)
        Me.ФлагПериодаLabel.Name = "ФлагПериодаLabel"
        Me.ФлагПериодаLabel.Size = New System.Drawing.Size(204, 21)
        Me.ФлагПериодаLabel.TabIndex = 5
        Me.ФлагПериодаLabel.Text = "Начало периода"
        Me.ФлагПериодаLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ПериодLabel
        '
        Me.ПериодLabel.Location = New System.Drawing.Point(224, 233)
        Me.ПериодLabel.Name = "ПериодLabel"
        Me.ПериодLabel.Size = New System.Drawing.Size(204, 16)
        Me.ПериодLabel.TabIndex = 6
        Me.ПериодLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ИтогОперацийLabel
        '
        Me.ИтогОперацийLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ИтогОперацийLabel.Location = New System.Drawing.Point(224, 251)
        Me.ИтогОперацийLabel.Name = "ИтогОперацийLabel"
        Me.ИтогОперацийLabel.Size = New System.Drawing.Size(204, 16)
        Me.ИтогОперацийLabel.TabIndex = 7
        Me.ИтогОперацийLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ПользователиLabel
        '
        Me.ПользователиLabel.AutoSize = True
        Me.ПользователиLabel.Location = New System.Drawing.Point(440, 9)
        Me.ПользователиLabel.Name = "ПользователиLabel"
        Me.ПользователиLabel.Size = New System.Drawing.Size(80, 13)
        Me.ПользователиLabel.TabIndex = 8
        Me.ПользователиLabel.Text = "Пользователи"
        '
        'ПользователиListBox
        '
        Me.ПользователиListBox.FormattingEnabled = True
        Me.ПользователиListBox.Location = New System.Drawing.Point(440, 28)
        Me.ПользователиListBox.Name = "ПользователиListBox"
        Me.ПользователиListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ПользователиListBox.Size = New System.Drawing.Size(130, 199)
        Me.ПользователиListBox.TabIndex = 9
        '
        'ОперацииВсехCheckBox
        '
        Me.ОперацииВсехCheckBox.AutoSize = True
        Me.ОперацииВсехCheckBox.Location = New System.Drawing.Point(440, 233)
        Me.ОперацииВсехCheckBox.Name = "ОперацииВсехCheckBox"
        Me.ОперацииВсехCheckBox.Size = New System.Drawing.Size(107, 17)
        Me.ОперацииВсехCheckBox.TabIndex = 10
        Me.ОперацииВсехCheckBox.Text = "Операции всех"
        Me.ОперацииВсехCheckBox.UseVisualStyleBackColor = True
        '
        'ОперацииСвернутоCheckBox
        '
        Me.ОперацииСвернутоCheckBox.AutoSize = True
        Me.ОперацииСвернутоCheckBox.Location = New System.Drawing.Point(440, 256)
        Me.ОперацииСвернутоCheckBox.Name = "ОперацииСвернутоCheckBox"
        Me.ОперацииСвернутоCheckBox.Size = New System.Drawing.Size(130, 17)
        Me.ОперацииСвернутоCheckBox.TabIndex = 11
        Me.ОперацииСвернутоCheckBox.Text = "Операции свернуто"
        Me.ОперацииСвернутоCheckBox.UseVisualStyleBackColor = True
        '
        'БыстроМесяцButton
        '
        Me.БыстроМесяцButton.Location = New System.Drawing.Point(12, 276)
        Me.БыстроМесяцButton.Name = "БыстроМесяцButton"
        Me.БыстроМесяцButton.Size = New System.Drawing.Size(100, 26)
        Me.БыстроМесяцButton.TabIndex = 12
        Me.БыстроМесяцButton.Text = "Месяц"
        Me.БыстроМесяцButton.UseVisualStyleBackColor = True
        '
        'БыстроКварталButton
        '
        Me.БыстроКварталButton.Location = New System.Drawing.Point(116, 276)
        Me.БыстроКварталButton.Name = "БыстроКварталButton"
        Me.БыстроКварталButton.Size = New System.Drawing.Size(100, 26)
        Me.БыстроКварталButton.TabIndex = 13
        Me.БыстроКварталButton.Text = "Квартал"
        Me.БыстроКварталButton.UseVisualStyleBackColor = True
        '
        'БыстроГодButton
        '
        Me.БыстроГодButton.Location = New System.Drawing.Point(220, 276)
        Me.БыстроГодButton.Name = "БыстроГодButton"
        Me.БыстроГодButton.Size = New System.Drawing.Size(100, 26)
        Me.БыстроГодButton.TabIndex = 14
        Me.БыстроГодButton.Text = "Год"
        Me.БыстроГодButton.UseVisualStyleBackColor = True
        '
        'БыстроСНачалаГодаButton
        '
        Me.БыстроСНачалаГодаButton.Location = New System.Drawing.Point(324, 276)
        Me.БыстроСНачалаГодаButton.Name = "БыстроСНачалаГодаButton"
        Me.БыстроСНачалаГодаButton.Size = New System.Drawing.Size(104, 26)
        Me.БыстроСНачалаГодаButton.TabIndex = 15
        Me.БыстроСНачалаГодаButton.Text = "С начала года"
        Me.БыстроСНачалаГодаButton.UseVisualStyleBackColor = True
        '
        'ПодтвердитьButton
        '
        Me.ПодтвердитьButton.Location = New System.Drawing.Point(12, 312)
        Me.ПодтвердитьButton.Name = "ПодтвердитьButton"
        Me.ПодтвердитьButton.Size = New System.Drawing.Size(200, 28)
        Me.ПодтвердитьButton.TabIndex = 16
        Me.ПодтвердитьButton.Text = "Подтвердить"
        Me.ПодтвердитьButton.UseVisualStyleBackColor = True
        '
        'ОтменитьButton
        '
        Me.ОтменитьButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ОтменитьButton.Location = New System.Drawing.Point(224, 312)
        Me.ОтменитьButton.Name = "ОтменитьButton"
        Me.ОтменитьButton.Size = New System.Drawing.Size(204, 28)
        Me.ОтменитьButton.TabIndex = 17
        Me.ОтменитьButton.Text = "Отменить"
        Me.ОтменитьButton.UseVisualStyleBackColor = True
        '
        'ПодсказкаLabel
        '
        Me.ПодсказкаLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ПодсказкаLabel.Location = New System.Drawing.Point(12, 348)
        Me.ПодсказкаLabel.Name = "ПодсказкаLabel"
        Me.ПодсказкаLabel.Size = New System.Drawing.Size(558, 32)
        Me.ПодсказкаLabel.TabIndex = 18
        '
        'ОтчПериод
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ОтменитьButton
        Me.ClientSize = New System.Drawing.Size(584, 388)
        Me.Controls.Add(Me.ПодсказкаLabel)
        Me.Controls.Add(Me.ОтменитьButton)
        Me.Controls.Add(Me.ПодтвердитьButton)
        Me.Controls.Add(Me.БыстроСНачалаГодаButton)
        Me.Controls.Add(Me.БыстроГодButton)
        Me.Controls.Add(Me.БыстроКварталButton)
        Me.Controls.Add(Me.БыстроМесяцButton)
        Me.Controls.Add(Me.ОперацииСвернутоCheckBox)
        Me.Controls.Add(Me.ОперацииВсехCheckBox)
        Me.Controls.Add(Me.ПользователиListBox)
        Me.Controls.Add(Me.ПользователиLabel)
        Me.Controls.Add(Me.ИтогОперацийLabel)
        Me.Controls.Add(Me.ПериодLabel)
        Me.Controls.Add(Me.ФлагПериодаLabel)
        Me.Controls.Add(Me.КалендарьДней)
        Me.Controls.Add(Me.ЧислоLabel)
        Me.Controls.Add(Me.ГодБазыLabel)
        Me.Controls.Add(Me.МесяцListBox)
        Me.Controls.Add(Me.МесяцLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ОтчПериод"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Отчетный период"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents МесяцLabel As Label
    Friend WithEvents МесяцListBox As ListBox
    Friend WithEvents ГодБазыLabel As Label
    Friend WithEvents ЧислоLabel As Label
    Friend WithEvents КалендарьДней As ПолеДней
    Friend WithEvents ФлагПериодаLabel As Label
    Friend WithEvents ПериодLabel As Label
    Friend WithEvents ИтогОперацийLabel As Label
    Friend WithEvents ПользователиLabel As Label
    Friend WithEvents ПользователиListBox As ListBox
    Friend WithEvents ОперацииВсехCheckBox As CheckBox
    Friend WithEvents ОперацииСвернутоCheckBox As CheckBox
    Friend WithEvents БыстроМесяцButton As Button
    Friend WithEvents БыстроКварталButton As Button
    Friend WithEvents БыстроГодButton As Button
    Friend WithEvents БыстроСНачалаГодаButton As Button
    Friend WithEvents ПодтвердитьButton As Button
    Friend WithEvents ОтменитьButton As Button
    Friend WithEvents ПодсказкаLabel As Label
End Class
