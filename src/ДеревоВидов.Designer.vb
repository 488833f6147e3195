<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ДеревоВидов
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

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ДеревоTreeView = New System.Windows.Forms.TreeView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ПутьTextBox = New System.Windows.Forms.TextBox()
        Me.ПанельКнопокДерева = New System.Windows.Forms.ToolStrip()
        Me.КнопкаРазвернуть = New System.Windows.Forms.ToolStripButton()
        Me.КнопкаСвернуть = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip1.SuspendLayout()
        Me.ПанельКнопокДерева.SuspendLayout()
        Me.SuspendLayout()
        '
        'ДеревоTreeView
        '
        Me.ДеревоTreeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ДеревоTreeView.HideSelection = False
        Me.ДеревоTreeView.Location = New System.Drawing.Point(0, 0)
        Me.ДеревоTreeView.Name = "ДеревоTreeView"
        Me.ДеревоTreeView.Size = New System.Drawing.Size(520, 431)
        Me.ДеревоTreeView.TabIndex = 0
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 431)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(520, 22)
        Me.StatusStrip1.TabIndex = 1
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'ПутьTextBox
        '
        Me.ПутьTextBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ПутьTextBox.Location = New System.Drawing.Point(0, 361)
        Me.ПутьTextBox.Multiline = True
        Me.ПутьTextBox.Name = "ПутьTextBox"
        Me.ПутьTextBox.ReadOnly = True
        Me.ПутьTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ПутьTextBox.Size = New System.Drawing.Size(520, 70)
        Me.ПутьTextBox.TabIndex = 2
        '
        'ПанельКнопокДерева
        '
        Me.ПанельКнопокДерева.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ПанельКнопокДерева.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.КнопкаРазвернуть, Me.КнопкаСвернуть})
        Me.ПанельКнопокДерева.Location = New System.Drawing.Point(0, 0)
        Me.ПанельКнопокДерева.Name = "ПанельКнопокДерева"
        Me.ПанельКнопокДерева.Size = New System.Drawing.Size(520, 25)
        Me.ПанельКнопокДерева.TabIndex = 3
        '
        'КнопкаРазвернуть
        '
        Me.КнопкаРазвернуть.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.КнопкаРазвернуть.Name = "КнопкаРазвернуть"
        Me.КнопкаРазвернуть.Size = New System.Drawing.Size(120, 22)
        Me.КнопкаРазвернуть.Text = "Развернуть дерево"
        Me.КнопкаРазвернуть.ToolTipText = "Раскрыть все ветви до конечных видов операций"
        '
        'КнопкаСвернуть
        '
        Me.КнопкаСвернуть.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.КнопкаСвернуть.Name = "КнопкаСвернуть"
        Me.КнопкаСвернуть.Size = New System.Drawing.Size(110, 22)
        Me.КнопкаСвернуть.Text = "Свернуть дерево"
        Me.КнопкаСвернуть.ToolTipText = "Свернуть все ветви к верхнему уровню"
        '
        'ДеревоВидов
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 453)
        Me.Controls.Add(Me.ДеревоTreeView)
        Me.Controls.Add(Me.ПутьTextBox)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ПанельКнопокДерева)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Name = "ДеревоВидов"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Виды операций"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ПанельКнопокДерева.ResumeLayout(False)
        Me.ПанельКнопокДерева.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ДеревоTreeView As System.Windows.Forms.TreeView
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ПутьTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ПанельКнопокДерева As System.Windows.Forms.ToolStrip
    Friend WithEvents КнопкаРазвернуть As System.Windows.Forms.ToolStripButton
    Friend WithEvents КнопкаСвернуть As System.Windows.Forms.ToolStripButton
End Class
