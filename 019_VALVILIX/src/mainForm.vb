' Runs a Windows Forms grader that scores one Office exercise against an answer key. Button1_Click
' checks the inputs and builds the name of a key (.ans) file from a product prefix and the
' category number. It reads a comma-separated file list through getFiles, derives the answer-key
' file names from it, and confirms those files exist. It then fills a product-specific scorer
' (ExcelScore, WordScore, PPTScore or AccessScore), calls execScore, writes the scorer's output
' and totals to score.txt, and opens that file in Notepad. The load handler and the Excel radio
' handler preset the key folder text, and num2_ValueChanged rewrites its last two characters, so
' that text box is state shared by these handlers.
Imports Excel=Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports System.Xml.XPath
Imports System.Runtime.InteropServices.Marshal
Imports System.IO

Public Class mainForm

    Private ExcelApp As Excel.Application

    Public Subject As String


    ''' <summary>
    ''' Grading entry point. The scorer must receive every path and file name before execScore runs,
    ''' and it must be read before Close, because both the report and the Notepad launch depend on
    ''' those values.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim ansFile, sourceFile As String
        Dim ansFileList() As String
        Dim i As Integer
        Dim insFileName As String

        ' The rest of the handler runs only while the selected tab's caption equals this literal.
        ' On any other tab the click does nothing.
        If eType.SelectedTab.Text = "單題" Then
                ' Zero means not set for both spinners. num1 is formatted into the key file name
                ' and num2 only into the report title, yet both are required before any file work
                ' starts.
                If num1.Value = 0 Then
                    MessageBox.Show("請輸入類別")
                    Exit Sub
                End If

                If num2.Value = 0 Then
                    MessageBox.Show("請輸入題號")
                    Exit Sub
                End If


                If txtScoreFile.Text = "" Then
                    MessageBox.Show("請指定做答檔路徑")
                    Exit Sub
                End If

                If txtAnsFile.Text = "" Then
                    MessageBox.Show("請指定標準答案檔路徑")
                    Exit Sub
                End If
                ' insFileName is reset so that it has a defined value before the product-specific
                ' blocks below replace it.
                insFileName = ""

            ' The key file name is the folder, a product prefix and num1 padded to two digits. For
            ' example, folder C:\K with num1 = 3 gives C:\K\WPA03.ans.
            If W2007.Checked = True Then
                    ansFile = txtAnsFile.Text & "\WPA" & num1.Value.ToString("00") & ".ans"
                    If Not File.Exists(ansFile) Then
                        MessageBox.Show("核分檔不存在")
                        Exit Sub
                    End If
                    ' getFiles returns the source file names as one comma-separated string.
                    ' sourceFile keeps the original extensions and goes to the scorer unchanged.
                    sourceFile = getFiles(ansFile)
                    ' The answer-key names are the source names with the extension text altered,
                    ' so a.docx,b.docx becomes a.doc_,b.doc_. Replace is case-sensitive and
                    ' matches the text anywhere in the string, not only at the end.
                    insFileName = sourceFile.Replace("docx", "doc_")
                    ansFileList = insFileName.Split(",")
                End If


                If E2007.Checked = True Then

                    ansFile = txtAnsFile.Text & "\EXA" & num1.Value.ToString("00") & ".ans"
                    If Not File.Exists(ansFile) Then
                        MessageBox.Show("核分檔不存在")
                        Exit Sub
                    End If
                    sourceFile = getFiles(ansFile)
                    insFileName = sourceFile.Replace("xlsx", "xls_")
                    ansFileList = insFileName.Split(",")
                End If


                If P2007.Checked = True Then
                    ansFile = txtAnsFile.Text & "\PPA" & num1.Value.ToString("00") & ".ans"
                    If Not File.Exists(ansFile) Then
                        MessageBox.Show("核分檔不存在")
                        Exit Sub
                    End If
                    sourceFile = getFiles(ansFile)
                    insFileName = sourceFile.Replace("pptx", "ppt_")
                    ansFileList = insFileName.Split(",")
                End If


                If access.Checked = True Then
                    ansFile = txtAnsFile.Text & "\ACA" & num1.Value.ToString("00") & ".ans"
                    If Not File.Exists(ansFile) Then
                        MessageBox.Show("核分檔不存在")
                        Exit Sub
                    End If
                    sourceFile = getFiles(ansFile)
                    insFileName = sourceFile.Replace("accdb", "accd_")
                    ansFileList = insFileName.Split(",")
                End If

                ' Each derived key file must exist in the answer folder before grading starts. The
                ' first missing one stops the click with a message and writes no score file.
                For i = 0 To ansFileList.Length - 1

                    If Not File.Exists(txtAnsFile.Text & "\" & ansFileList(i)) Then
                        MessageBox.Show("標準答案檔不存在")
                        Exit Sub
                    End If
                Next


                Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Dim currentPath As String

                ' AppSettings returns Nothing for a missing key, and If(...) then falls back to
                ' the first three characters of the executable path. For D:\Tools\app.exe that is
                ' D:\, so score.txt lands at that drive root.
                currentPath = If(Configuration.ConfigurationManager.AppSettings("ScoreFolder"), Application.ExecutablePath.Substring(0, 3))


                If E2007.Checked = True Then

                    ' The writer opens before Try and overwrites any earlier score.txt. A failure
                    ' to open it happens before the scorer is created.
                    Dim xScore As New StreamWriter(currentPath & "score.txt")
                    ' The title puts num2 before num1, so num2 = 3 and num1 = 1 gives question
                    ' 0301.
                    xScore.WriteLine("本次評分題號：Excel 2010 第 " & num2.Value.ToString("00") & num1.Value.ToString("00") & " 題")
                    xScore.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

                    Dim ExcelStack As ExcelScore = New ExcelScore
                    Try

                    ' The 'a' members receive the answer folder and the key names derived above.
                    ' The 's' members receive the submission folder and the original source names.
                    ExcelStack.aXlsxPath = txtAnsFile.Text
                    ExcelStack.sXlsxPath = txtScoreFile.Text
                    ExcelStack.sXlsxFile = sourceFile
                    ExcelStack.aXlsxFile = insFileName
                    ExcelStack.ansFile = ansFile

                    ExcelStack.execScore()
                    xScore.WriteLine(ExcelStack.outputStr)
                    xScore.WriteLine("本題原始配分:" & ExcelStack.eScore & "，實得總分為" & ExcelStack.Score)
                    Finally
                        xScore.Close()
                        ExcelStack.Close()
                    End Try

                    ' Shell starts Notepad and returns its process id without waiting, so the form
                    ' stays usable while the report is open.
                    Dim result = Shell("notepad.exe " & currentPath & "score.txt", AppWinStyle.NormalFocus)

                End If


                If W2007.Checked = True Then

                    Dim xScore As New StreamWriter(currentPath & "score.txt")

                    ' This title puts num1 before num2, unlike the other products, so num1 = 1 and
                    ' num2 = 3 gives 0103.
                    xScore.WriteLine("本次評分題號：Word 2010 第 " & num1.Value.ToString("00") & num2.Value.ToString("00") & " 題")
                    xScore.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

                    Dim WordStack As WordScore = New WordScore
                    Try

                    WordStack.ansFile = ansFile
                    WordStack.aDocxPath = txtAnsFile.Text
                    WordStack.sDocxPath = txtScoreFile.Text
                    WordStack.sDocxFile = sourceFile
                    WordStack.aDocxFile = insFileName
                    WordStack.execScore()
                    xScore.WriteLine(WordStack.outputStr)
                    xScore.WriteLine("本題原始配分:" & WordStack.eScore & "，實得總分為" & WordStack.Score)
                    Finally
                        xScore.Close()
                        WordStack.Close()
                    End Try

                    Dim result = Shell("notepad.exe " & currentPath & "score.txt", AppWinStyle.NormalFocus)

                End If


                If P2007.Checked = True Then

                    Dim xScore As New StreamWriter(currentPath & "score.txt")

                    xScore.WriteLine("本次評分題號：PowerPoint 2010 第 " & num2.Value.ToString("00") & num1.Value.ToString("00") & " 題")
                    xScore.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))
                    ' The PowerPoint scorer is filled with the same paths and names in the same
                    ' pattern as the Excel branch.
                    Dim pptStack As PPTScore = New PPTScore
                    Try
                    pptStack.aPptxPath = txtAnsFile.Text
                    pptStack.sPptxPath = txtScoreFile.Text
                    pptStack.sPptxFile = sourceFile
                    pptStack.aPptxFile = insFileName
                    pptStack.ansFile = ansFile
                    pptStack.execScore()
                    xScore.WriteLine(pptStack.outputStr)
                    xScore.WriteLine("本題原始配分:" & pptStack.eScore & "，實得總分為" & pptStack.Score)
                    Finally
                        xScore.Close()
                        pptStack.Close()
                    End Try
                    Dim result = Shell("notepad.exe " & currentPath & "score.txt", AppWinStyle.NormalFocus)

                End If


                If access.Checked = True Then
                    ' Access results go to the configured share folder, or c:\share\ when the
                    ' setting is absent. This replaces the score folder chosen above for this
                    ' branch only.
                    currentPath = If(Configuration.ConfigurationManager.AppSettings("ShareFolder"), "c:\share\")

                    Dim xScore As New StreamWriter(currentPath & "score.txt")

                    xScore.WriteLine("本次評分題號：Access 2010 第 " & num2.Value.ToString("00") & num1.Value.ToString("00") & " 題")
                    xScore.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

                    ' The Access scorer takes the submission path first, but all its members are
                    ' set before execScore, so the order of assignments does not matter.
                    Dim accessStack As AccessScore = New AccessScore
                    Try

                    accessStack.sAcdbPath = txtScoreFile.Text
                    accessStack.aAcdbPath = txtAnsFile.Text
                    accessStack.sAcdbFile = sourceFile
                    accessStack.aAcdbFile = insFileName
                    accessStack.ansFile = ansFile
                    accessStack.execScore()
                    xScore.WriteLine(accessStack.outputStr)
                    xScore.WriteLine("本題原始配分:" & accessStack.eScore & "，實得總分為" & accessStack.Score)
                    Finally
                        xScore.Close()
                        accessStack.Close()
                    End Try
                    Dim result = Shell("notepad.exe " & currentPath & "score.txt", AppWinStyle.NormalFocus)

                End If

                ' The cursor is restored only when every branch finished without an exception.
                Windows.Forms.Cursor.Current = Cursors.Default
            End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Closing the main form ends the application's message loop.
        Me.Close()
    End Sub

    Private Sub num1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles num1.ValueChanged

    End Sub

    Private Sub num2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles num2.ValueChanged
        If txtAnsFile.Text <> "" Then

            ' The last two characters of the answer-folder text are replaced by num2 in two
            ' digits, so ...\MSP-1001 with num2 = 5 becomes ...\MSP-1005. The text must be at
            ' least two characters long, or Substring throws.
            txtAnsFile.Text = txtAnsFile.Text.Substring(0, txtAnsFile.Text.Length - 2) & num2.Value.ToString("00")
        End If

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' The dialog starts from the executable's path, and the chosen folder becomes the
        ' submission folder. A cancel or an empty selection leaves the current text unchanged.
        oFolder.SelectedPath = Application.ExecutablePath
        If oFolder.ShowDialog() <> DialogResult.OK Then Exit Sub
        If oFolder.SelectedPath = "" Then
            Exit Sub
        End If
        txtScoreFile.Text = oFolder.SelectedPath
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objFile As New FileInfo(txtScoreFile.Text)
        Dim defaultPath, defaultName As String
        defaultPath = ""

        If objFile.DirectoryName.Substring(objFile.DirectoryName.Length - 1) <> "\" Then
            defaultPath = objFile.DirectoryName & "\"
        Else
            defaultPath = objFile.DirectoryName
        End If

        defaultName = txtScoreFile.Text.Replace(defaultPath, "")
        Dim xAnsFile = defaultName.Substring(0, defaultName.IndexOf(".")) & ".ans"

        Dim sourceFile As New StreamReader(xAnsFile)
        Dim nSeed As Integer = 0

        Dim strLine As String
        Dim sLine As String
        Dim Seed As Integer
        Dim baseSeed As Integer
        Dim ansFileList() As String

        Do
            strLine = sourceFile.ReadLine()
            If nSeed = 0 Then
                Seed = 123
                sLine = decodeChar(strLine, Seed)
                baseSeed = Convert.ToInt32(sLine)
            Else
                If nSeed > 1 Then

                    Seed = baseSeed Mod 32768L
                    sLine = decodeChar(strLine, Seed)

                    ansFileList = sLine.Split("|")
                    MessageBox.Show(ansFileList.Length)
                End If
            End If
            nSeed += 1
        Loop Until strLine Is Nothing

    End Sub

    Private Sub txtfn_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        oFolder.SelectedPath = Application.ExecutablePath
        If oFolder.ShowDialog() <> DialogResult.OK Then Exit Sub
        If oFolder.SelectedPath = "" Then
            Exit Sub
        End If
        ' The chosen folder replaces the answer-folder text, which num2_ValueChanged later edits
        ' by its last two characters.
        txtAnsFile.Text = oFolder.SelectedPath
    End Sub

    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' PowerPoint is the default product, and the answer folder is preset to match it, ending
        ' in a two-digit suffix that num2 can rewrite.
        P2007.Checked = True
        txtAnsFile.Text = If(Configuration.ConfigurationManager.AppSettings("ShareFolder"), "C:\Share\") & "Office2010\PowerPoint\MSP-1001"
        ' The submission folder defaults to the share root taken from configuration, or C:\Share\
        ' when the setting is absent.
        txtScoreFile.Text = If(Configuration.ConfigurationManager.AppSettings("ShareFolder"), "C:\Share\")
    End Sub

    Private Sub Button4_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim f1 As StreamReader = New StreamReader(File.Open("D:\Data\基金會\Word題目\WD07CAI.BELVIFEN\MSW-0702\WPD02.gif", FileMode.Open))
        Dim s1 As String = f1.ReadToEnd()
        Dim f2 As StreamReader = New StreamReader(File.Open("D:\Data\基金會\Word題目\WD07CAI.BELVIFEN\MSW-0702\WPA04.docx", FileMode.Open))
        Dim s2 As String = f2.ReadToEnd()
        Dim n As Integer = s2.IndexOf(s1)
    End Sub

    Private Sub txtAnsFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAnsFile.TextChanged

    End Sub

    Private Sub Button4_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ExcelApp As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application()
        ExcelApp.DisplayAlerts = False
        ExcelApp.Visible = True
        ExcelApp.Workbooks.Open("c:\exa011.xlsx")
        ExcelApp.Workbooks.Open("D:\Data\基金會\Excel 2007\MSE-0703\exa01.xlsx")
        Dim tmp1 = ExcelApp.Workbooks.Item(1).Sheets("血壓記錄表").range("C2").FormatConditions(2)
        Dim tmp2 = ExcelApp.Workbooks.Item(1).Sheets("血壓記錄表").range("C2").FormatConditions(2)

        MessageBox.Show(tmp1.Equals(tmp2))
    End Sub

    Private Sub access_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles access.CheckedChanged

    End Sub

    Private Sub E2007_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles E2007.CheckedChanged
        ' The folder is reset only when Excel becomes checked, not when it is cleared, so
        ' switching away keeps the Excel path until another handler changes it.
        If E2007.Checked = True Then
            txtAnsFile.Text = If(Configuration.ConfigurationManager.AppSettings("ShareFolder"), "C:\Share\") & "Office2010\Excel_2010\MSE-0701"
        End If
    End Sub

    Private Sub Button4_Click_3(sender As Object, e As EventArgs) Handles Button4.Click
        ' This is the handler bound to Button4, and it only shows the text of the test resource
        ' string.
        MessageBox.Show(My.Resources.rsc.test)
    End Sub
End Class
