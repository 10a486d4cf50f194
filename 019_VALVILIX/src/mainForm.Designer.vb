<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainForm
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim t1 As System.Windows.Forms.TabPage
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtAnsFile = New System.Windows.Forms.TextBox()
        Me.num1 = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtScoreFile = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.num2 = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ScoreFile = New System.Windows.Forms.OpenFileDialog()
        Me.eType = New System.Windows.Forms.TabControl()
        Me.t2 = New System.Windows.Forms.TabPage()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.oFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.access = New System.Windows.Forms.RadioButton()
        Me.P2007 = New System.Windows.Forms.RadioButton()
        Me.W2007 = New System.Windows.Forms.RadioButton()
        Me.E2007 = New System.Windows.Forms.RadioButton()
        Me.Button4 = New System.Windows.Forms.Button()
        t1 = New System.Windows.Forms.TabPage()
        t1.SuspendLayout()
        CType(Me.num1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.eType.SuspendLayout()
        Me.t2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        't1
        '
        t1.Controls.Add(Me.Button5)
        t1.Controls.Add(Me.Label7)
        t1.Controls.Add(Me.txtAnsFile)
        t1.Controls.Add(Me.num1)
        t1.Controls.Add(Me.Label1)
        t1.Controls.Add(Me.Button3)
        t1.Controls.Add(Me.Label3)
        t1.Controls.Add(Me.txtScoreFile)
        t1.Controls.Add(Me.Label6)
        t1.Controls.Add(Me.Label2)
        t1.Controls.Add(Me.num2)
        t1.Controls.Add(Me.Label4)
        t1.Location = New System.Drawing.Point(4, 21)
        t1.Name = "t1"
        t1.Padding = New System.Windows.Forms.Padding(3)
        t1.Size = New System.Drawing.Size(331, 190)
        t1.TabIndex = 0
        t1.Text = "單題"
        t1.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(295, 83)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(30, 27)
        Me.Button5.TabIndex = 17
        Me.Button5.Text = "..."
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 71)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(89, 12)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "標準答案檔路徑"
        '
        'txtAnsFile
        '
        Me.txtAnsFile.AcceptsReturn = True
        Me.txtAnsFile.Location = New System.Drawing.Point(12, 86)
        Me.txtAnsFile.Name = "txtAnsFile"
        Me.txtAnsFile.Size = New System.Drawing.Size(278, 22)
        Me.txtAnsFile.TabIndex = 15
        Me.txtAnsFile.Text = "D:\Data\基金會\PPT\MSP-0701"
        '
        'num1
        '
        Me.num1.Location = New System.Drawing.Point(56, 28)
        Me.num1.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.num1.Name = "num1"
        Me.num1.Size = New System.Drawing.Size(45, 22)
        Me.num1.TabIndex = 3
        Me.num1.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("新細明體", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label1.Location = New System.Drawing.Point(30, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(20, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "第"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(295, 132)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(30, 29)
        Me.Button3.TabIndex = 14
        Me.Button3.Text = "..."
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("新細明體", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label3.Location = New System.Drawing.Point(107, 30)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "類"
        '
        'txtScoreFile
        '
        Me.txtScoreFile.Location = New System.Drawing.Point(12, 137)
        Me.txtScoreFile.Name = "txtScoreFile"
        Me.txtScoreFile.Size = New System.Drawing.Size(279, 22)
        Me.txtScoreFile.TabIndex = 12
        Me.txtScoreFile.Text = "c:\"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 122)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(65, 12)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "做答檔路徑"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("新細明體", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label2.Location = New System.Drawing.Point(143, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(20, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "第"
        '
        'num2
        '
        Me.num2.Location = New System.Drawing.Point(169, 28)
        Me.num2.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.num2.Name = "num2"
        Me.num2.Size = New System.Drawing.Size(45, 22)
        Me.num2.TabIndex = 4
        Me.num2.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("新細明體", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label4.Location = New System.Drawing.Point(220, 34)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "題"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(129, 341)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(69, 29)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "評分"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(221, 341)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(69, 29)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "關閉"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ScoreFile
        '
        Me.ScoreFile.FileName = "OpenFileDialog1"
        '
        'eType
        '
        Me.eType.Controls.Add(t1)
        Me.eType.Controls.Add(Me.t2)
        Me.eType.Location = New System.Drawing.Point(48, 105)
        Me.eType.Name = "eType"
        Me.eType.SelectedIndex = 0
        Me.eType.Size = New System.Drawing.Size(339, 215)
        Me.eType.TabIndex = 17
        '
        't2
        '
        Me.t2.Controls.Add(Me.Button7)
        Me.t2.Controls.Add(Me.Button6)
        Me.t2.Controls.Add(Me.Label8)
        Me.t2.Controls.Add(Me.TextBox2)
        Me.t2.Controls.Add(Me.Label5)
        Me.t2.Controls.Add(Me.TextBox1)
        Me.t2.Location = New System.Drawing.Point(4, 21)
        Me.t2.Name = "t2"
        Me.t2.Padding = New System.Windows.Forms.Padding(3)
        Me.t2.Size = New System.Drawing.Size(331, 190)
        Me.t2.TabIndex = 1
        Me.t2.Text = "整回(未完成)"
        Me.t2.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(288, 70)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(25, 23)
        Me.Button7.TabIndex = 5
        Me.Button7.Text = "..."
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(288, 21)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(25, 23)
        Me.Button6.TabIndex = 4
        Me.Button6.Text = "..."
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(24, 74)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(89, 12)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "標準答案檔路徑"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(123, 71)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(159, 22)
        Me.TextBox2.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(28, 26)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(89, 12)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "學生做答檔路徑"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(123, 23)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(159, 22)
        Me.TextBox1.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.access)
        Me.GroupBox1.Controls.Add(Me.P2007)
        Me.GroupBox1.Controls.Add(Me.W2007)
        Me.GroupBox1.Controls.Add(Me.E2007)
        Me.GroupBox1.Location = New System.Drawing.Point(48, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(331, 81)
        Me.GroupBox1.TabIndex = 18
        Me.GroupBox1.TabStop = False
        '
        'access
        '
        Me.access.AutoSize = True
        Me.access.Location = New System.Drawing.Point(16, 59)
        Me.access.Name = "access"
        Me.access.Size = New System.Drawing.Size(81, 16)
        Me.access.TabIndex = 3
        Me.access.TabStop = True
        Me.access.Text = "Access 2010"
        Me.access.UseVisualStyleBackColor = True
        '
        'P2007
        '
        Me.P2007.AutoSize = True
        Me.P2007.Location = New System.Drawing.Point(223, 21)
        Me.P2007.Name = "P2007"
        Me.P2007.Size = New System.Drawing.Size(103, 16)
        Me.P2007.TabIndex = 2
        Me.P2007.TabStop = True
        Me.P2007.Text = "PowerPoint 2007"
        Me.P2007.UseVisualStyleBackColor = True
        '
        'W2007
        '
        Me.W2007.AutoSize = True
        Me.W2007.Location = New System.Drawing.Point(124, 21)
        Me.W2007.Name = "W2007"
        Me.W2007.Size = New System.Drawing.Size(77, 16)
        Me.W2007.TabIndex = 1
        Me.W2007.TabStop = True
        Me.W2007.Text = "Word 2007"
        Me.W2007.UseVisualStyleBackColor = True
        '
        'E2007
        '
        Me.E2007.AutoSize = True
        Me.E2007.Location = New System.Drawing.Point(16, 21)
        Me.E2007.Name = "E2007"
        Me.E2007.Size = New System.Drawing.Size(76, 16)
        Me.E2007.TabIndex = 0
        Me.E2007.TabStop = True
        Me.E2007.Text = "Excel 2007"
        Me.E2007.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(314, 92)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 23)
        Me.Button4.TabIndex = 19
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'mainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 404)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.eType)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Name = "mainForm"
        Me.Text = "評分"
        t1.ResumeLayout(False)
        t1.PerformLayout()
        CType(Me.num1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.eType.ResumeLayout(False)
        Me.t2.ResumeLayout(False)
        Me.t2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ScoreFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtScoreFile As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents eType As System.Windows.Forms.TabControl
    Friend WithEvents t2 As System.Windows.Forms.TabPage
    Friend WithEvents num1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents num2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtAnsFile As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents oFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents P2007 As System.Windows.Forms.RadioButton
    Friend WithEvents W2007 As System.Windows.Forms.RadioButton
    Friend WithEvents E2007 As System.Windows.Forms.RadioButton
    Friend WithEvents access As System.Windows.Forms.RadioButton
    Friend WithEvents Button4 As System.Windows.Forms.Button
End Class
