<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tab = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.lc = New System.Windows.Forms.TextBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAnsFile1 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.num = New System.Windows.Forms.TextBox()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtAnsFile = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtScoreFile = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.access2013 = New System.Windows.Forms.RadioButton()
        Me.ppt2013 = New System.Windows.Forms.RadioButton()
        Me.wd2013 = New System.Windows.Forms.RadioButton()
        Me.ex2013 = New System.Windows.Forms.RadioButton()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.btnoFolder = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TagFolder = New System.Windows.Forms.TextBox()
        Me.btnoFile = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SrcFile = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.btnExec = New System.Windows.Forms.Button()
        Me.subject = New System.Windows.Forms.GroupBox()
        Me.access = New System.Windows.Forms.RadioButton()
        Me.ppt = New System.Windows.Forms.RadioButton()
        Me.word = New System.Windows.Forms.RadioButton()
        Me.excel = New System.Windows.Forms.RadioButton()
        Me.code_type = New System.Windows.Forms.GroupBox()
        Me.decode = New System.Windows.Forms.RadioButton()
        Me.encode = New System.Windows.Forms.RadioButton()
        Me.target = New System.Windows.Forms.GroupBox()
        Me.answer = New System.Windows.Forms.RadioButton()
        Me.anw = New System.Windows.Forms.RadioButton()
        Me.tab.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.subject.SuspendLayout()
        Me.code_type.SuspendLayout()
        Me.target.SuspendLayout()
        Me.SuspendLayout()
        '
        'tab
        '
        Me.tab.Controls.Add(Me.TabPage1)
        Me.tab.Controls.Add(Me.TabPage2)
        Me.tab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tab.Location = New System.Drawing.Point(0, 0)
        Me.tab.Name = "tab"
        Me.tab.SelectedIndex = 0
        Me.tab.Size = New System.Drawing.Size(450, 444)
        Me.tab.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.txtScoreFile)
        Me.TabPage1.Controls.Add(Me.txtAnsFile1)
        Me.TabPage1.Controls.Add(Me.num)
        Me.TabPage1.Controls.Add(Me.txtAnsFile)
        Me.TabPage1.Controls.Add(Me.Button7)
        Me.TabPage1.Controls.Add(Me.lc)
        Me.TabPage1.Controls.Add(Me.Button4)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Button5)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Button1)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.Button2)
        Me.TabPage1.Controls.Add(Me.Button6)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(442, 418)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "評分"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(190, 342)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(69, 29)
        Me.Button7.TabIndex = 46
        Me.Button7.Text = "版本"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'lc
        '
        Me.lc.Location = New System.Drawing.Point(139, 111)
        Me.lc.Name = "lc"
        Me.lc.Size = New System.Drawing.Size(198, 22)
        Me.lc.TabIndex = 45
        Me.lc.Text = "c:\"
        Me.lc.Visible = False
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(353, 230)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(30, 27)
        Me.Button4.TabIndex = 44
        Me.Button4.Text = "..."
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(67, 217)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 12)
        Me.Label3.TabIndex = 43
        Me.Label3.Text = "核分檔"
        '
        'txtAnsFile1
        '
        Me.txtAnsFile1.AcceptsReturn = True
        Me.txtAnsFile1.Location = New System.Drawing.Point(70, 233)
        Me.txtAnsFile1.Name = "txtAnsFile1"
        Me.txtAnsFile1.Size = New System.Drawing.Size(278, 22)
        Me.txtAnsFile1.TabIndex = 42
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(68, 139)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 12)
        Me.Label4.TabIndex = 41
        Me.Label4.Text = "題號"
        '
        'num
        '
        Me.num.Location = New System.Drawing.Point(69, 154)
        Me.num.Name = "num"
        Me.num.Size = New System.Drawing.Size(279, 22)
        Me.num.TabIndex = 40
        Me.num.Text = "101"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(352, 190)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(30, 27)
        Me.Button5.TabIndex = 39
        Me.Button5.Text = "..."
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(67, 178)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 12)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "標準答案檔"
        '
        'txtAnsFile
        '
        Me.txtAnsFile.AcceptsReturn = True
        Me.txtAnsFile.Location = New System.Drawing.Point(69, 193)
        Me.txtAnsFile.Name = "txtAnsFile"
        Me.txtAnsFile.Size = New System.Drawing.Size(278, 22)
        Me.txtAnsFile.TabIndex = 37
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(352, 273)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(30, 29)
        Me.Button1.TabIndex = 36
        Me.Button1.Text = "..."
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtScoreFile
        '
        Me.txtScoreFile.Location = New System.Drawing.Point(69, 277)
        Me.txtScoreFile.Name = "txtScoreFile"
        Me.txtScoreFile.ReadOnly = True
        Me.txtScoreFile.Size = New System.Drawing.Size(279, 22)
        Me.txtScoreFile.TabIndex = 34
        Me.txtScoreFile.Text = "c:\"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(67, 262)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 12)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "做答檔"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.access2013)
        Me.GroupBox1.Controls.Add(Me.ppt2013)
        Me.GroupBox1.Controls.Add(Me.wd2013)
        Me.GroupBox1.Controls.Add(Me.ex2013)
        Me.GroupBox1.Location = New System.Drawing.Point(47, 27)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(354, 63)
        Me.GroupBox1.TabIndex = 33
        Me.GroupBox1.TabStop = False
        '
        'access2013
        '
        Me.access2013.AutoSize = True
        Me.access2013.Location = New System.Drawing.Point(263, 21)
        Me.access2013.Name = "access2013"
        Me.access2013.Size = New System.Drawing.Size(54, 16)
        Me.access2013.TabIndex = 3
        Me.access2013.TabStop = True
        Me.access2013.Text = "Access"
        Me.access2013.UseVisualStyleBackColor = True
        '
        'ppt2013
        '
        Me.ppt2013.AutoSize = True
        Me.ppt2013.Location = New System.Drawing.Point(154, 21)
        Me.ppt2013.Name = "ppt2013"
        Me.ppt2013.Size = New System.Drawing.Size(76, 16)
        Me.ppt2013.TabIndex = 2
        Me.ppt2013.TabStop = True
        Me.ppt2013.Text = "PowerPoint"
        Me.ppt2013.UseVisualStyleBackColor = True
        '
        'wd2013
        '
        Me.wd2013.AutoSize = True
        Me.wd2013.Location = New System.Drawing.Point(83, 21)
        Me.wd2013.Name = "wd2013"
        Me.wd2013.Size = New System.Drawing.Size(50, 16)
        Me.wd2013.TabIndex = 1
        Me.wd2013.TabStop = True
        Me.wd2013.Text = "Word"
        Me.wd2013.UseVisualStyleBackColor = True
        '
        'ex2013
        '
        Me.ex2013.AutoSize = True
        Me.ex2013.Location = New System.Drawing.Point(16, 21)
        Me.ex2013.Name = "ex2013"
        Me.ex2013.Size = New System.Drawing.Size(49, 16)
        Me.ex2013.TabIndex = 0
        Me.ex2013.TabStop = True
        Me.ex2013.Text = "Excel"
        Me.ex2013.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(295, 342)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(69, 29)
        Me.Button2.TabIndex = 32
        Me.Button2.Text = "關閉"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(87, 342)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(69, 29)
        Me.Button6.TabIndex = 31
        Me.Button6.Text = "評分"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.btnoFolder)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.TagFolder)
        Me.TabPage2.Controls.Add(Me.btnoFile)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.SrcFile)
        Me.TabPage2.Controls.Add(Me.Button3)
        Me.TabPage2.Controls.Add(Me.btnExec)
        Me.TabPage2.Controls.Add(Me.subject)
        Me.TabPage2.Controls.Add(Me.code_type)
        Me.TabPage2.Controls.Add(Me.target)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(442, 418)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "編解碼"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'btnoFolder
        '
        Me.btnoFolder.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.btnoFolder.Location = New System.Drawing.Point(316, 297)
        Me.btnoFolder.Name = "btnoFolder"
        Me.btnoFolder.Size = New System.Drawing.Size(27, 25)
        Me.btnoFolder.TabIndex = 25
        Me.btnoFolder.Text = "..."
        Me.btnoFolder.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(70, 285)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(113, 12)
        Me.Label2.TabIndex = 24
        Me.Label2.Text = "指定執行後儲存位置"
        '
        'TagFolder
        '
        Me.TagFolder.Location = New System.Drawing.Point(72, 301)
        Me.TagFolder.Name = "TagFolder"
        Me.TagFolder.Size = New System.Drawing.Size(243, 22)
        Me.TagFolder.TabIndex = 23
        '
        'btnoFile
        '
        Me.btnoFile.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.btnoFile.Location = New System.Drawing.Point(316, 248)
        Me.btnoFile.Name = "btnoFile"
        Me.btnoFile.Size = New System.Drawing.Size(27, 25)
        Me.btnoFile.TabIndex = 22
        Me.btnoFile.Text = "..."
        Me.btnoFile.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(70, 236)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "指定檔案"
        '
        'SrcFile
        '
        Me.SrcFile.Location = New System.Drawing.Point(72, 250)
        Me.SrcFile.Name = "SrcFile"
        Me.SrcFile.Size = New System.Drawing.Size(243, 22)
        Me.SrcFile.TabIndex = 20
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(222, 353)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(88, 29)
        Me.Button3.TabIndex = 19
        Me.Button3.Text = "關閉"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'btnExec
        '
        Me.btnExec.Location = New System.Drawing.Point(95, 353)
        Me.btnExec.Name = "btnExec"
        Me.btnExec.Size = New System.Drawing.Size(88, 29)
        Me.btnExec.TabIndex = 18
        Me.btnExec.Text = "執行"
        Me.btnExec.UseVisualStyleBackColor = True
        '
        'subject
        '
        Me.subject.Controls.Add(Me.access)
        Me.subject.Controls.Add(Me.ppt)
        Me.subject.Controls.Add(Me.word)
        Me.subject.Controls.Add(Me.excel)
        Me.subject.Location = New System.Drawing.Point(72, 167)
        Me.subject.Name = "subject"
        Me.subject.Size = New System.Drawing.Size(273, 53)
        Me.subject.TabIndex = 17
        Me.subject.TabStop = False
        Me.subject.Text = "科目"
        '
        'access
        '
        Me.access.AutoSize = True
        Me.access.Location = New System.Drawing.Point(200, 21)
        Me.access.Name = "access"
        Me.access.Size = New System.Drawing.Size(54, 16)
        Me.access.TabIndex = 3
        Me.access.TabStop = True
        Me.access.Text = "Access"
        Me.access.UseVisualStyleBackColor = True
        '
        'ppt
        '
        Me.ppt.AutoSize = True
        Me.ppt.Location = New System.Drawing.Point(143, 21)
        Me.ppt.Name = "ppt"
        Me.ppt.Size = New System.Drawing.Size(42, 16)
        Me.ppt.TabIndex = 2
        Me.ppt.TabStop = True
        Me.ppt.Text = "PPT"
        Me.ppt.UseVisualStyleBackColor = True
        '
        'word
        '
        Me.word.AutoSize = True
        Me.word.Location = New System.Drawing.Point(86, 21)
        Me.word.Name = "word"
        Me.word.Size = New System.Drawing.Size(50, 16)
        Me.word.TabIndex = 1
        Me.word.TabStop = True
        Me.word.Text = "Word"
        Me.word.UseVisualStyleBackColor = True
        '
        'excel
        '
        Me.excel.AutoSize = True
        Me.excel.Location = New System.Drawing.Point(20, 21)
        Me.excel.Name = "excel"
        Me.excel.Size = New System.Drawing.Size(49, 16)
        Me.excel.TabIndex = 0
        Me.excel.TabStop = True
        Me.excel.Text = "Excel"
        Me.excel.UseVisualStyleBackColor = True
        '
        'code_type
        '
        Me.code_type.Controls.Add(Me.decode)
        Me.code_type.Controls.Add(Me.encode)
        Me.code_type.Location = New System.Drawing.Point(72, 98)
        Me.code_type.Name = "code_type"
        Me.code_type.Size = New System.Drawing.Size(238, 53)
        Me.code_type.TabIndex = 16
        Me.code_type.TabStop = False
        Me.code_type.Text = "編解碼"
        '
        'decode
        '
        Me.decode.AutoSize = True
        Me.decode.Location = New System.Drawing.Point(125, 21)
        Me.decode.Name = "decode"
        Me.decode.Size = New System.Drawing.Size(47, 16)
        Me.decode.TabIndex = 1
        Me.decode.TabStop = True
        Me.decode.Text = "解碼"
        Me.decode.UseVisualStyleBackColor = True
        '
        'encode
        '
        Me.encode.AutoSize = True
        Me.encode.Location = New System.Drawing.Point(20, 21)
        Me.encode.Name = "encode"
        Me.encode.Size = New System.Drawing.Size(47, 16)
        Me.encode.TabIndex = 0
        Me.encode.TabStop = True
        Me.encode.Text = "編碼"
        Me.encode.UseVisualStyleBackColor = True
        '
        'target
        '
        Me.target.Controls.Add(Me.answer)
        Me.target.Controls.Add(Me.anw)
        Me.target.Location = New System.Drawing.Point(72, 27)
        Me.target.Name = "target"
        Me.target.Size = New System.Drawing.Size(238, 53)
        Me.target.TabIndex = 15
        Me.target.TabStop = False
        Me.target.Text = "目的"
        '
        'answer
        '
        Me.answer.AutoSize = True
        Me.answer.Location = New System.Drawing.Point(125, 21)
        Me.answer.Name = "answer"
        Me.answer.Size = New System.Drawing.Size(83, 16)
        Me.answer.TabIndex = 1
        Me.answer.TabStop = True
        Me.answer.Text = "標準答案檔"
        Me.answer.UseVisualStyleBackColor = True
        '
        'anw
        '
        Me.anw.AutoSize = True
        Me.anw.Location = New System.Drawing.Point(20, 21)
        Me.anw.Name = "anw"
        Me.anw.Size = New System.Drawing.Size(59, 16)
        Me.anw.TabIndex = 0
        Me.anw.TabStop = True
        Me.anw.Text = "核分檔"
        Me.anw.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 444)
        Me.Controls.Add(Me.tab)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BELSARIO"
        Me.tab.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.subject.ResumeLayout(False)
        Me.subject.PerformLayout()
        Me.code_type.ResumeLayout(False)
        Me.code_type.PerformLayout()
        Me.target.ResumeLayout(False)
        Me.target.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tab As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents btnoFolder As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TagFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnoFile As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SrcFile As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents btnExec As System.Windows.Forms.Button
    Friend WithEvents subject As System.Windows.Forms.GroupBox
    Friend WithEvents access As System.Windows.Forms.RadioButton
    Friend WithEvents ppt As System.Windows.Forms.RadioButton
    Friend WithEvents word As System.Windows.Forms.RadioButton
    Friend WithEvents excel As System.Windows.Forms.RadioButton
    Friend WithEvents code_type As System.Windows.Forms.GroupBox
    Friend WithEvents decode As System.Windows.Forms.RadioButton
    Friend WithEvents encode As System.Windows.Forms.RadioButton
    Friend WithEvents target As System.Windows.Forms.GroupBox
    Friend WithEvents answer As System.Windows.Forms.RadioButton
    Friend WithEvents anw As System.Windows.Forms.RadioButton
    Friend WithEvents lc As System.Windows.Forms.TextBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAnsFile1 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents num As System.Windows.Forms.TextBox
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtAnsFile As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtScoreFile As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents access2013 As System.Windows.Forms.RadioButton
    Friend WithEvents ppt2013 As System.Windows.Forms.RadioButton
    Friend WithEvents wd2013 As System.Windows.Forms.RadioButton
    Friend WithEvents ex2013 As System.Windows.Forms.RadioButton
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button

End Class
