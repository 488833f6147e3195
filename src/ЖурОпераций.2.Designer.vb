<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ЖурОпераций
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.СтатусПоискаToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ГлавПанельЖурналаОпераций = New System.Windows.Forms.Panel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ЗагЖурОперацийToolStripLabel = New System.Windows.Forms.ToolStripLabel()
        Me.ПанельПоиска = New System.Windows.Forms.Panel()
        Me.ПоискComboBox = New System.Windows.Forms.ComboBox()
        Me.СвязкаButton = New System.Windows.Forms.Button()
        Me.ПоискComboBox2 = New System.Windows.Forms.ComboBox()
        Me.ПоискButton = New System.Windows.Forms.Button()
        Me.ОчиститьButton = New System.Windows.Forms.Button()
        Me.РегистрCheckBox = New System.Windows.Forms.CheckBox()
        Me.ПоискCheckBox = New System.Windows.Forms.CheckBox()
        Me.ПодсказкиПоиска = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.ПанельПоиска.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3, Me.СтатусПоискаToolStripStatusLabel})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 453)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(912, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(109, 17)
        Me.ToolStripStatusLabel1.Text = "                                  "
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(120, 17)
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(120, 17)
        Me.ToolStripStatusLabel3.Text = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'СтатусПоискаToolStripStatusLabel
        '
        Me.СтатусПоискаToolStripStatusLabel.ForeColor = System.Drawing.Color.Firebrick
        Me.СтатусПоискаToolStripStatusLabel.Name = "СтатусПоискаToolStripStatusLabel"
        Me.СтатусПоискаToolStripStatusLabel.Size = New System.Drawing.Size(0, 17)
        '
        'ГлавПанельЖурналаОпераций
        '
        Me.ГлавПанельЖурналаОпераций.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ГлавПанельЖурналаОпераций.Location = New System.Drawing.Point(0, 0)
        Me.ГлавПанельЖурналаОпераций.Name = "ГлавПанельЖурналаОпераций"
        Me.ГлавПанельЖурналаОпераций.Size = New System.Drawing.Size(912, 453)
        Me.ГлавПанельЖурналаОпераций.TabIndex = 2
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ЗагЖурОперацийToolStripLabel})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(912, 25)
        Me.ToolStrip1.TabIndex = 3
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ЗагЖурОперацийToolStripLabel
        '
        Me.ЗагЖурОперацийToolStripLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ЗагЖурОперацийToolStripLabel.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.ЗагЖурОперацийToolStripLabel.Name = "ЗагЖурОперацийToolStripLabel"
        Me.ЗагЖурОперацийToolStripLabel.Size = New System.Drawing.Size(0, 22)
        '
        'ПанельПоиска
        '
        Me.ПанельПоиска.Controls.Add(Me.ПоискCheckBox)
        Me.ПанельПоиска.Controls.Add(Me.РегистрCheckBox)
        Me.ПанельПоиска.Controls.Add(Me.ОчиститьButton)
        Me.ПанельПоиска.Controls.Add(Me.ПоискButton)
        Me.ПанельПоиска.Controls.Add(Me.ПоискComboBox2)
        Me.ПанельПоиска.Controls.Add(Me.СвязкаButton)
        Me.ПанельПоиска.Controls.Add(Me.ПоискComboBox)
        Me.ПанельПоиска.Dock = System.Windows.Forms.DockStyle.Top
        Me.ПанельПоиска.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ПанельПоиска.Location = New System.Drawing.Point(0, 0)
        Me.ПанельПоиска.Name = "ПанельПоиска"
        Me.ПанельПоиска.Padding = New System.Windows.Forms.Padding(3)
        Me.ПанельПоиска.Size = New System.Drawing.Size(912, 28)
        Me.ПанельПоиска.TabIndex = 4
        '
        'ПоискComboBox
        '
        Me.ПоискComboBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.ПоискComboBox.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ПоискComboBox.FormattingEnabled = True
        Me.ПоискComboBox.Location = New System.Drawing.Point(3, 3)
        Me.ПоискComboBox.MaxLength = 20
        Me.ПоискComboBox.Name = "ПоискComboBox"
        Me.ПоискComboBox.Size = New System.Drawing.Size(150, 22)
        Me.ПоискComboBox.TabIndex = 1
        Me.ПодсказкиПоиска.SetToolTip(Me.ПоискComboBox, "Первая строка поиска")
        '
        'СвязкаButton
        '
        Me.СвязкаButton.Dock = System.Windows.Forms.DockStyle.Left
        Me.СвязкаButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.СвязкаButton.Location = New System.Drawing.Point(153, 3)
        Me.СвязкаButton.Margin = New System.Windows.Forms.Padding(0)
        Me.СвязкаButton.Name = "СвязкаButton"
        Me.СвязкаButton.Size = New System.Drawing.Size(44, 22)
        Me.СвязкаButton.TabIndex = 2
        Me.СвязкаButton.Text = "И"
        Me.СвязкаButton.UseVisualStyleBackColor = True
        Me.ПодсказкиПоиска.SetToolTip(Me.СвязкаButton, "Связка двух строк поиска: И — нужны обе, ИЛИ — достаточно любой")
        '
        'ПоискComboBox2
        '
        Me.ПоискComboBox2.Dock = System.Windows.Forms.DockStyle.Left
        Me.ПоискComboBox2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ПоискComboBox2.FormattingEnabled = True
        Me.ПоискComboBox2.Location = New System.Drawing.Point(197, 3)
        Me.ПоискComboBox2.MaxLength = 20
        Me.ПоискComboBox2.Name = "ПоискComboBox2"
        Me.ПоискComboBox2.Size = New System.Drawing.Size(150, 22)
        Me.ПоискComboBox2.TabIndex = 3
        Me.ПодсказкиПоиска.SetToolTip(Me.ПоискComboBox2, "Вторая строка поиска (можно оставить пустой)")
        '
        'ПоискButton
        '
        Me.ПоискButton.Dock = System.Windows.Forms.DockStyle.Left
        Me.ПоискButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ПоискButton.Font = New System.Drawing.Font("Segoe UI Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ПоискButton.Location = New System.Drawing.Point(347, 3)
        Me.ПоискButton.Margin = New System.Windows.Forms.Padding(0)
        Me.ПоискButton.Name = "ПоискButton"
        Me.ПоискButton.Size = New System.Drawing.Size(25, 22)
        Me.ПоискButton.TabIndex = 4
        Me.ПоискButton.Text = "🔍"
        Me.ПоискButton.UseVisualStyleBackColor = True
        Me.ПодсказкиПоиска.SetToolTip(Me.ПоискButton, "Найти следующую строку (Ctrl+↓)")
        '
        'ОчиститьButton
        '
        Me.ОчиститьButton.Dock = System.Windows.Forms.DockStyle.Left
        Me.ОчиститьButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ОчиститьButton.Font = New System.Drawing.Font("Segoe UI Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ОчиститьButton.Location = New System.Drawing.Point(372, 3)
        Me.ОчиститьButton.Margin = New System.Windows.Forms.Padding(0)
        Me.ОчиститьButton.Name = "ОчиститьButton"
        Me.ОчиститьButton.Size = New System.Drawing.Size(25, 22)
        Me.ОчиститьButton.TabIndex = 5
        Me.ОчиститьButton.Text = "✕"
        Me.ОчиститьButton.UseVisualStyleBackColor = True
        Me.ПодсказкиПоиска.SetToolTip(Me.ОчиститьButton, "Очистить строки поиска")
        '
        'РегистрCheckBox
        '
        Me.РегистрCheckBox.AutoSize = True
        Me.РегистрCheckBox.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.РегистрCheckBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.РегистрCheckBox.Location = New System.Drawing.Point(397, 3)
        Me.РегистрCheckBox.Name = "РегистрCheckBox"
        Me.РегистрCheckBox.Padding = New System.Windows.Forms.Padding(3)
        Me.РегистрCheckBox.Size = New System.Drawing.Size(160, 22)
        Me.РегистрCheckBox.TabIndex = 6
        Me.РегистрCheckBox.Text = "Учитывать регистр (Aa)"
        Me.РегистрCheckBox.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.РегистрCheckBox.UseCompatibleTextRendering = True
        Me.РегистрCheckBox.UseVisualStyleBackColor = True
        Me.ПодсказкиПоиска.SetToolTip(Me.РегистрCheckBox, "Различать заглавные и строчные буквы при поиске и выборке")
        '
        'ПоискCheckBox
        '
        Me.ПоискCheckBox.AutoSize = True
        Me.ПоискCheckBox.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ПоискCheckBox.Checked = True
        Me.ПоискCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ПоискCheckBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.ПоискCheckBox.Location = New System.Drawing.Point(557, 3)
        Me.ПоискCheckBox.Name = "ПоискCheckBox"
        Me.ПоискCheckBox.Padding = New System.Windows.Forms.Padding(3)
        Me.ПоискCheckBox.Size = New System.Drawing.Size(69, 22)
        Me.ПоискCheckBox.TabIndex = 7
        Me.ПоискCheckBox.Text = "Поиск "
        Me.ПоискCheckBox.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ПоискCheckBox.UseCompatibleTextRendering = True
        Me.ПоискCheckBox.UseVisualStyleBackColor = True
        '
        'ЖурОпераций
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(912, 475)
        Me.Controls.Add(Me.ГлавПанельЖурналаОпераций)
        Me.Controls.Add(Me.ПанельПоиска)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Font = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.KeyPreview = True
        Me.Name = "ЖурОпераций"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Журнал Операций"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ПанельПоиска.ResumeLayout(False)
        Me.ПанельПоиска.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
