<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Регистрация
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

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.userNameTextBox = New System.Windows.Forms.TextBox()
        Me.pwdTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.EnterButton = New System.Windows.Forms.Button()
        Me.CancButton = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.BoxPathTextBox = New System.Windows.Forms.TextBox()
        Me.BoxPathOpenFileDialogButton = New System.Windows.Forms.Button()
        Me.BoxPathFolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.UserNameCheckBox = New System.Windows.Forms.CheckBox()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'userNameTextBox
        '
        Me.userNameTextBox.Location = New System.Drawing.Point(90, 40)
        Me.userNameTextBox.Margin = New System.Windows.Forms.Padding(2)
        Me.userNameTextBox.Name = "userNameTextBox"
        Me.userNameTextBox.Size = New System.Drawing.Size(133, 20)
        Me.userNameTextBox.TabIndex = 2
        '
        'pwdTextBox
        '
        Me.pwdTextBox.Location = New System.Drawing.Point(90, 70)
        Me.pwdTextBox.Margin = New System.Windows.Forms.Padding(2)
        Me.pwdTextBox.MaxLength = 10
        Me.pwdTextBox.Name = "pwdTextBox"
        Me.pwdTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pwdTextBox.Size = New System.Drawing.Size(133, 20)
        Me.pwdTextBox.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 16)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Каталог"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 43)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Пользователь"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 71)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Пароль"
        '
        'EnterButton
        '
        Me.EnterButton.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.EnterButton.Location = New System.Drawing.Point(90, 107)
        Me.EnterButton.Margin = New System.Windows.Forms.Padding(2)
        Me.EnterButton.Name = "EnterButton"
        Me.EnterButton.Size = New System.Drawing.Size(132, 24)
        Me.EnterButton.TabIndex = 4
        Me.EnterButton.Text = "Регистрация"
        Me.EnterButton.UseVisualStyleBackColor = True
        '
        'CancButton
        '
        Me.CancButton.Location = New System.Drawing.Point(238, 107)
        Me.CancButton.Margin = New System.Windows.Forms.Padding(2)
        Me.CancButton.Name = "CancButton"
        Me.CancButton.Size = New System.Drawing.Size(62, 24)
        Me.CancButton.TabIndex = 5
        Me.CancButton.Text = "Отмена"
        Me.CancButton.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.AllowMerge = False
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel, Me.ToolStripProgressBar})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 137)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 9, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(331, 31)
        Me.StatusStrip1.TabIndex = 6
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.AutoSize = False
        Me.ToolStripStatusLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripStatusLabel.Font = New System.Drawing.Font("Tahoma", 7.0!)
        Me.ToolStripStatusLabel.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(264, 26)
        Me.ToolStripStatusLabel.Text = "                                                                              "
        '
        'ToolStripProgressBar
        '
        Me.ToolStripProgressBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripProgressBar.AutoSize = False
        Me.ToolStripProgressBar.Name = "ToolStripProgressBar"
        Me.ToolStripProgressBar.Size = New System.Drawing.Size(67, 25)
        '
        'BoxPathTextBox
        '
        Me.BoxPathTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.BoxPathTextBox.Location = New System.Drawing.Point(90, 11)
        Me.BoxPathTextBox.Margin = New System.Windows.Forms.Padding(2)
        Me.BoxPathTextBox.Name = "BoxPathTextBox"
        Me.BoxPathTextBox.Size = New System.Drawing.Size(268, 20)
        Me.BoxPathTextBox.TabIndex = 1
        '
        'BoxPathOpenFileDialogButton
        '
        Me.BoxPathOpenFileDialogButton.Location = New System.Drawing.Point(364, 8)
        Me.BoxPathOpenFileDialogButton.Margin = New System.Windows.Forms.Padding(2)
        Me.BoxPathOpenFileDialogButton.Name = "BoxPathOpenFileDialogButton"
        Me.BoxPathOpenFileDialogButton.Size = New System.Drawing.Size(74, 25)
        Me.BoxPathOpenFileDialogButton.TabIndex = 7
        Me.BoxPathOpenFileDialogButton.Text = "Обзор"
        Me.BoxPathOpenFileDialogButton.UseVisualStyleBackColor = True
        '
        'BoxPathFolderBrowserDialog
        '
        Me.BoxPathFolderBrowserDialog.Description = "Выбирайте Каталог обмена с Сервером"
        Me.BoxPathFolderBrowserDialog.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'UserNameCheckBox
        '
        Me.UserNameCheckBox.AutoSize = True
        Me.UserNameCheckBox.Location = New System.Drawing.Point(238, 43)
        Me.UserNameCheckBox.Margin = New System.Windows.Forms.Padding(2)
        Me.UserNameCheckBox.Name = "UserNameCheckBox"
        Me.UserNameCheckBox.Size = New System.Drawing.Size(82, 17)
        Me.UserNameCheckBox.TabIndex = 8
        Me.UserNameCheckBox.Text = "Запомнить"
        Me.UserNameCheckBox.UseVisualStyleBackColor = True
        '
        'Регистрация
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(452, 168)
        Me.Controls.Add(Me.UserNameCheckBox)
        Me.Controls.Add(Me.BoxPathOpenFileDialogButton)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.CancButton)
        Me.Controls.Add(Me.EnterButton)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pwdTextBox)
        Me.Controls.Add(Me.BoxPathTextBox)
        Me.Controls.Add(Me.userNameTextBox)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "Регистрация"
        Me.ShowIcon = False
        Me.Text = "Подключение к Серверу"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
