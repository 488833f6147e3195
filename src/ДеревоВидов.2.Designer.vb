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

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ДеревоTreeView = New TreeView()
        StatusStrip1 = New StatusStrip()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        ПутьTextBox = New TextBox()
        ПанельКнопокДерева = New ToolStrip()
        КнопкаРазвернуть = New ToolStripButton()
        КнопкаСвернуть = New ToolStripButton()
        StatusStrip1.SuspendLayout()
        ПанельКнопокДерева.SuspendLayout()
        SuspendLayout()
        ' 
        ' ДеревоTreeView
        ' 
        ДеревоTreeView.Dock = DockStyle.Fill
        ДеревоTreeView.HideSelection = False
        ДеревоTreeView.Location = New Point(0, 0)
        ДеревоTreeView.Name = "ДеревоTreeView"
        ДеревоTreeView.Size = New Size(520, 431)
        ДеревоTreeView.TabIndex = 0
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Items.AddRange(New ToolStripItem() {ToolStripStatusLabel1})
        StatusStrip1.Location = New Point(0, 431)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(520, 22)
        StatusStrip1.TabIndex = 1
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(0, 17)
        ' 
        ' ПутьTextBox
        ' 
        ПутьTextBox.Dock = DockStyle.Bottom
        ПутьTextBox.Location = New Point(0, 361)
        ПутьTextBox.Multiline = True
        ПутьTextBox.Name = "ПутьTextBox"
        ПутьTextBox.ReadOnly = True
        ПутьTextBox.ScrollBars = ScrollBars.Vertical
        ПутьTextBox.Size = New Size(520, 70)
        ПутьTextBox.TabIndex = 2
        ' 
        ' ПанельКнопокДерева
        ' 
        ПанельКнопокДерева.GripStyle = ToolStripGripStyle.Hidden
        ПанельКнопокДерева.Items.AddRange(New ToolStripItem() {КнопкаРазвернуть, КнопкаСвернуть})
        ПанельКнопокДерева.Location = New Point(0, 0)
        ПанельКнопокДерева.Name = "ПанельКнопокДерева"
        ПанельКнопокДерева.Size = New Size(520, 25)
        ПанельКнопокДерева.TabIndex = 3
        ' 
        ' КнопкаРазвернуть
        ' 
        КнопкаРазвернуть.DisplayStyle = ToolStripItemDisplayStyle.Text
        КнопкаРазвернуть.Name = "КнопкаРазвернуть"
        КнопкаРазвернуть.Size = New Size(120, 22)
        КнопкаРазвернуть.Text = "Развернуть дерево"
        КнопкаРазвернуть.ToolTipText = "Раскрыть все ветви до конечных видов операций"
        ' 
        ' КнопкаСвернуть
        ' 
        КнопкаСвернуть.DisplayStyle = ToolStripItemDisplayStyle.Text
        КнопкаСвернуть.Name = "КнопкаСвернуть"
        КнопкаСвернуть.Size = New Size(110, 22)
        КнопкаСвернуть.Text = "Свернуть дерево"
        КнопкаСвернуть.ToolTipText = "Свернуть все ветви к верхнему уровню"
        ' 
        ' ДеревоВидов
        ' 
        AutoScaleDimensions = New SizeF(7F, 14F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(520, 453)
        Controls.Add(ДеревоTreeView)
        Controls.Add(ПутьTextBox)
        Controls.Add(StatusStrip1)
        Controls.Add(ПанельКнопокДерева)
        Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(204))
        Name = "ДеревоВидов"
        StartPosition = FormStartPosition.Manual
        Text = "Виды операций"
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ПанельКнопокДерева.ResumeLayout(False)
        ПанельКнопокДерева.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
