<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ЗапросыКСерверуФорма
    Inherits System.Windows.Forms.Form

    'Override Dispose to clean up the component list.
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

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.окноДляТекстаЗапроса = New System.Windows.Forms.TextBox()
        Me.КнопкаОтпрЗапрос = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.ИсторияЗапросов = New System.Windows.Forms.ListBox()
        Me.КнопкаЗакрытьОкноЗапросовСерверу = New System.Windows.Forms.Button()
        Me.ReqestBottomPanel = New System.Windows.Forms.Panel()
        Me.TopPanel.SuspendLayout()
        Me.ReqestBottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'окноДляТекстаЗапроса
        '
        Me.окноДляТекстаЗапроса.AllowDrop = True
        Me.окноДляТекстаЗапроса.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.окноДляТекстаЗапроса.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.окноДляТекстаЗапроса.Location = New System.Drawing.Point(89, 4)
        Me.окноДляТекстаЗапроса.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.окноДляТекстаЗапроса.Name = "окноДляТекстаЗапроса"
        Me.окноДляТекстаЗапроса.Size = New System.Drawing.Size(227, 21)
        Me.окноДляТекстаЗапроса.TabIndex = 0
        '
        'КнопкаОтпрЗапрос
        '
        Me.КнопкаОтпрЗапрос.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.КнопкаОтпрЗапрос.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.КнопкаОтпрЗапрос.Location = New System.Drawing.Point(319, 3)
        Me.КнопкаОтпрЗапрос.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.КнопкаОтпрЗапрос.Name = "КнопкаОтпрЗапрос"
        Me.КнопкаОтпрЗапрос.Size = New System.Drawing.Size(76, 24)
        Me.КнопкаОтпрЗапрос.TabIndex = 1
        Me.КнопкаОтпрЗапрос.Text = "Отправить"
        Me.КнопкаОтпрЗапрос.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(2, 7)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Строка запроса"
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.окноДляТекстаЗапроса)
        Me.TopPanel.Controls.Add(Me.КнопкаОтпрЗапрос)
        Me.TopPanel.Controls.Add(Me.Label1)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(395, 28)
        Me.TopPanel.TabIndex = 4
        '
        'ИсторияЗапросов
        '
        Me.ИсторияЗапросов.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ИсторияЗапросов.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ИсторияЗапросов.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ИсторияЗапросов.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ИсторияЗапросов.FormattingEnabled = True
        Me.ИсторияЗапросов.ItemHeight = 15
        Me.ИсторияЗапросов.Location = New System.Drawing.Point(0, 28)
        Me.ИсторияЗапросов.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ИсторияЗапросов.Name = "ИсторияЗапросов"
        Me.ИсторияЗапросов.Size = New System.Drawing.Size(395, 338)
        Me.ИсторияЗапросов.TabIndex = 2
        '
        'КнопкаЗакрытьОкноЗапросовСерверу
        '
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.КнопкаЗакрытьОкноЗапросовСерверу.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Location = New System.Drawing.Point(327, 0)
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Name = "КнопкаЗакрытьОкноЗапросовСерверу"
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Size = New System.Drawing.Size(65, 21)
        Me.КнопкаЗакрытьОкноЗапросовСерверу.TabIndex = 5
        Me.КнопкаЗакрытьОкноЗапросовСерверу.Text = "Выход"
        Me.КнопкаЗакрытьОкноЗапросовСерверу.UseVisualStyleBackColor = True
        '
        'ReqestBottomPanel
        '
        Me.ReqestBottomPanel.Controls.Add(Me.КнопкаЗакрытьОкноЗапросовСерверу)
        Me.ReqestBottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ReqestBottomPanel.Location = New System.Drawing.Point(0, 345)
        Me.ReqestBottomPanel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ReqestBottomPanel.Name = "ReqestBottomPanel"
        Me.ReqestBottomPanel.Size = New System.Drawing.Size(395, 21)
        Me.ReqestBottomPanel.TabIndex = 6
        '
        'ЗапросыКСерверуФорма
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.КнопкаЗакрытьОкноЗапросовСерверу
        Me.ClientSize = New System.Drawing.Size(395, 366)
        Me.Controls.Add(Me.ReqestBottomPanel)
        Me.Controls.Add(Me.ИсторияЗапросов)
        Me.Controls.Add(Me.TopPanel)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "ЗапросыКСерверуФорма"
        Me.ShowIcon = False
        Me.Text = "Запросы к Серверу"
        Me.TopPanel.ResumeLayout(False)
        Me.TopPanel.PerformLayout()
        Me.ReqestBottomPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
