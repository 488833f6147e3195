<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ОтчФорма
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
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms.
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ОтчФорма))
        Me.ОтчФормаStatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Обновить = New System.Windows.Forms.ToolStripStatusLabel()
        Me.HelpLabel = New System.Windows.Forms.Label()
        Me.ReportPanel = New System.Windows.Forms.Panel()
        Me.ВопрФормы = New System.Windows.Forms.Button()
        Me.ПоискCheckBox = New System.Windows.Forms.CheckBox()
        Me.ПоискComboBox = New System.Windows.Forms.ComboBox()
        Me.ПоискComboBox2 = New System.Windows.Forms.ComboBox()
        Me.СвязкаButton = New System.Windows.Forms.Button()
        Me.ГлавПанельОтчФормы = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ПоискButton = New System.Windows.Forms.Button()
        Me.ОчиститьButton = New System.Windows.Forms.Button()
        Me.РегистрCheckBox = New System.Windows.Forms.CheckBox()
        Me.ПодсказкиПоиска = New System.Windows.Forms.ToolTip(Me.components)
        Me.КолСтрокToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.СтатусПоискаToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ОтчФормаStatusStrip.SuspendLayout()
        Me.ReportPanel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ОтчФормаStatusStrip
        '
        Me.ОтчФормаStatusStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ОтчФормаStatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel, Me.Обновить, Me.КолСтрокToolStripStatusLabel, Me.СтатусПоискаToolStripStatusLabel})
        Me.ОтчФормаStatusStrip.Location = New System.Drawing.Point(3, 381)
        Me.ОтчФормаStatusStrip.Name = "ОтчФормаStatusStrip"
        Me.ОтчФормаStatusStrip.Size = New System.Drawing.Size(945, 22)
        Me.ОтчФормаStatusStrip.TabIndex = 0
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Font = New System.Drawing.Font("Arial Narrow", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(16, 17)
        Me.ToolStripStatusLabel.Text = "   "
        '
        'Обновить
        '
        Me.Обновить.Font = New System.Drawing.Font("Arial Narrow", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Обновить.Margin = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.Обновить.Name = "Обновить"
        Me.Обновить.Size = New System.Drawing.Size(28, 22)
        Me.Обновить.Text = "       "
        '
        'HelpLabel
        '
        Me.HelpLabel.AutoSize = True
        Me.HelpLabel.BackColor = System.Drawing.SystemColors.Control
        Me.HelpLabel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.HelpLabel.Location = New System.Drawing.Point(3, 4)
        Me.HelpLabel.Name = "HelpLabel"
        Me.HelpLabel.Size = New System.Drawing.Size(273, 14)
        Me.HelpLabel.TabIndex = 0
        Me.HelpLabel.Text = "                                      "
        '
        'ReportPanel
        '
        Me.ReportPanel.Controls.Add(Me.ВопрФормы)
        Me.ReportPanel.Controls.Add(Me.HelpLabel)
        Me.ReportPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ReportPanel.Location = New System.Drawing.Point(3, 356)
        Me.ReportPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.ReportPanel.MaximumSize = New System.Drawing.Size(0, 25)
        Me.ReportPanel.MinimumSize = New System.Drawing.Size(0, 25)
        Me.ReportPanel.Name = "ReportPanel"
        Me.ReportPanel.Size = New System.Drawing.Size(945, 25)
        Me.ReportPanel.TabIndex = 4
        '
        'ВопрФормы
        '
        Me.ВопрФормы.Dock = System.Windows.Forms.DockStyle.Right
        Me.ВопрФормы.Location = New System.Drawing.Point(912, 0)
        Me.ВопрФормы.Name = "ВопрФормы"
        Me.ВопрФормы.Size = New System.Drawing.Size(33, 25)
        Me.ВопрФормы.TabIndex = 13
        Me.ВопрФормы.Text = "?"
        Me.ВопрФормы.UseVisualStyleBackColor = True
        Me.ВопрФормы.Visible = False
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
        'ГлавПанельОтчФормы
        '
        Me.ГлавПанельОтчФормы.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ГлавПанельОтчФормы.Name = "ГлавПанельОтчФормы"
        Me.ГлавПанельОтчФормы.TabIndex = 5
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ПоискCheckBox)
        Me.Panel1.Controls.Add(Me.РегистрCheckBox)
        Me.Panel1.Controls.Add(Me.ОчиститьButton)
        Me.Panel1.Controls.Add(Me.ПоискButton)
        Me.Panel1.Controls.Add(Me.ПоискComboBox2)
        Me.Panel1.Controls.Add(Me.СвязкаButton)
        Me.Panel1.Controls.Add(Me.ПоискComboBox)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(3)
        Me.Panel1.Size = New System.Drawing.Size(945, 28)
        Me.Panel1.TabIndex = 6
        '
        'ПоискButton
        '
        Me.ПоискButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ПоискButton.Dock = System.Windows.Forms.DockStyle.Left
        Me.ПоискButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ПоискButton.Image = CType(resources.GetObject("ПоискButton.Image"), System.Drawing.Image)
        Me.ПоискButton.Location = New System.Drawing.Point(347, 3)
        Me.ПоискButton.Margin = New System.Windows.Forms.Padding(0)
        Me.ПоискButton.Name = "ПоискButton"
        Me.ПоискButton.Padding = New System.Windows.Forms.Padding(3)
        Me.ПоискButton.Size = New System.Drawing.Size(25, 22)
        Me.ПоискButton.TabIndex = 4
        Me.ПоискButton.UseVisualStyleBackColor = True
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
        Me.ПодсказкиПоиска.SetToolTip(Me.ОчиститьButton, "Очистить строку поиска")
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
        'КолСтрокToolStripStatusLabel
        '
        Me.КолСтрокToolStripStatusLabel.Name = "КолСтрокToolStripStatusLabel"
        Me.КолСтрокToolStripStatusLabel.Size = New System.Drawing.Size(28, 17)
        Me.КолСтрокToolStripStatusLabel.Text = "       "
        '
        'СтатусПоискаToolStripStatusLabel
        '
        Me.СтатусПоискаToolStripStatusLabel.Font = New System.Drawing.Font("Arial Narrow", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.СтатусПоискаToolStripStatusLabel.ForeColor = System.Drawing.Color.Firebrick
        Me.СтатусПоискаToolStripStatusLabel.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.СтатусПоискаToolStripStatusLabel.Name = "СтатусПоискаToolStripStatusLabel"
        Me.СтатусПоискаToolStripStatusLabel.Size = New System.Drawing.Size(0, 17)
        Me.СтатусПоискаToolStripStatusLabel.Text = ""
        '
        'ОтчФорма
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(951, 406)
        Me.Controls.Add(Me.ГлавПанельОтчФормы)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ReportPanel)
        Me.Controls.Add(Me.ОтчФормаStatusStrip)
        Me.Font = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ОтчФорма"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Отчетная Форма"
        Me.ОтчФормаStatusStrip.ResumeLayout(False)
        Me.ОтчФормаStatusStrip.PerformLayout()
        Me.ReportPanel.ResumeLayout(False)
        Me.ReportPanel.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ОтчФормаStatusStrip As StatusStrip
    Friend WithEvents HelpLabel As Label
    Friend WithEvents ReportPanel As Panel
    Friend WithEvents ГлавПанельОтчФормы As Panel
    Friend WithEvents Обновить As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel As ToolStripStatusLabel
    Friend WithEvents ПоискButton As Button
    Friend WithEvents ОчиститьButton As Button
    Friend WithEvents РегистрCheckBox As CheckBox
    Friend WithEvents ПодсказкиПоиска As ToolTip
    Friend WithEvents ВопрФормы As Button
    Friend WithEvents ПоискComboBox As ComboBox
    Friend WithEvents ПоискComboBox2 As ComboBox
    Friend WithEvents СвязкаButton As Button
    Friend WithEvents ПоискCheckBox As CheckBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents КолСтрокToolStripStatusLabel As ToolStripStatusLabel
    Friend WithEvents СтатусПоискаToolStripStatusLabel As ToolStripStatusLabel
End Class
