Imports BrameTo
Imports LANNOVEX_rsa

''' <summary>
''' Form with two tabs. Tab 0 scores one question by running a BrameTo scoring class over student
''' files and encoded standard answers. Tab 1 encodes or decodes answer files. Each tab keeps its
''' settings in a comma-separated text file next to the executable: belvifen_score.txt for tab 0 and
''' belvifen_encode.txt for tab 1. Each file is written before its action runs and read back on load
''' or when the user switches tabs.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' Progress window of the latest scoring run. Button6_Click replaces it with a new instance
    ''' each run and hands its dt table to the scorer for messages.
    ''' </summary>
    Dim pg As progress
    ''' <summary>
    ''' Restores tab 0 from the first line of belvifen_score.txt. Its five comma-separated fields
    ''' are product tag, question number, standard answer file, score-key file and score folder, in
    ''' the order write_score_log writes them. For example
    ''' "ex2013,3,C:\a\q3.xls_,C:\a\q3.ans,C:\Belvifen\" checks ex2013 and fills the four text
    ''' boxes. A missing file leaves ex2013 checked, and so does any exception, such as a line with
    ''' fewer than five fields. Boxes filled before the failing field keep their new text.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tab.SelectedIndex = 0

        ' Default score folder, kept only when the settings file cannot supply the fifth field.
        Me.txtScoreFile.Text = "C:\Belvifen\"
        Dim ss As String = Application.StartupPath & "\belvifen_score.txt"
        Try
            If System.IO.File.Exists(ss) Then
                Dim sr As New System.IO.StreamReader(ss)
                ' Split on commas, so a path that contains a comma shifts every later field.
                Dim sss() As String = sr.ReadLine.Split(",")
                ' Only the four known tags select a product; an unknown tag leaves the current
                ' selection as it is.
                If sss(0) = "ex2013" Then
                    ex2013.Checked = True
                End If
                If sss(0) = "wd2013" Then
                    wd2013.Checked = True
                End If
                If sss(0) = "ppt2013" Then
                    ppt2013.Checked = True
                End If
                If sss(0) = "access2013" Then
                    access2013.Checked = True
                End If
                num.Text = sss(1).ToString
                txtAnsFile.Text = sss(2).ToString
                txtAnsFile1.Text = sss(3).ToString
                Me.txtScoreFile.Text = sss(4).ToString
                sr.Close()
            Else
                Me.ex2013.Checked = True

            End If
        Catch ex As Exception
            Me.ex2013.Checked = True

        End Try

    End Sub

    ''' <summary>
    ''' Re-reads the saved settings whenever the user switches tabs, so each tab shows what was last
    ''' used for it. Index 1 reads belvifen_encode.txt, which write_log writes as mode, direction
    ''' and file type, e.g. "anw,decode,word". Read errors are swallowed and the controls stay as
    ''' they were.
    ''' </summary>
    Private Sub tab_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tab.SelectedIndexChanged
        If tab.SelectedIndex = 1 Then
            Dim str As String = Application.StartupPath & "\belvifen_encode.txt"
            Try
                If System.IO.File.Exists(str) Then
                    Dim sr As New System.IO.StreamReader(str)
                    Dim ss() As String = sr.ReadLine.Split(",")
                    ' Any first field other than "anw" selects answer mode, and any second field
                    ' other than "encode" selects decode.
                    If ss(0) = "anw" Then
                        anw.Checked = True
                    Else
                        answer.Checked = True
                    End If

                    If ss(1) = "encode" Then
                        encode.Checked = True
                    Else
                        decode.Checked = True
                    End If
                    If ss(2) = "excel" Then
                        excel.Checked = True
                    End If
                    If ss(2) = "word" Then
                        word.Checked = True
                    End If
                    If ss(2) = "ppt" Then
                        ppt.Checked = True
                    End If
                    If ss(2) = "access" Then
                        access.Checked = True
                    End If

                    sr.Close()
                Else
                    ' No settings file yet, so the defaults are encode, Excel and anw mode.
                    encode.Checked = True
                    excel.Checked = True
                    anw.Checked = True
                End If
            Catch ex As Exception

            End Try
        End If
        ' Same parsing as on load, except that a read error keeps the current controls instead of
        ' forcing ex2013.
        If tab.SelectedIndex = 0 Then
            Dim str As String = Application.StartupPath & "\belvifen_score.txt"
            Try
                If System.IO.File.Exists(str) Then
                    Dim sr As New System.IO.StreamReader(str)
                    Dim ss() As String = sr.ReadLine.Split(",")
                    If ss(0) = "ex2013" Then
                        ex2013.Checked = True
                    End If
                    If ss(0) = "wd2013" Then
                        wd2013.Checked = True
                    End If
                    If ss(0) = "ppt2013" Then
                        ppt2013.Checked = True
                    End If
                    If ss(0) = "access2013" Then
                        access2013.Checked = True
                    End If
                    num.Text = ss(1).ToString
                    txtAnsFile.Text = ss(2).ToString
                    txtAnsFile1.Text = ss(3).ToString
                    Me.txtScoreFile.Text = ss(4).ToString
                    sr.Close()
                Else
                    Me.ex2013.Checked = True
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Picks the source file with a filter that matches the current choices. In anw mode, encode
    ''' takes .anw and decode takes .ans. In answer mode, encode takes the normal Office extension
    ''' and decode takes its encoded form, whose last letter becomes an underscore (xlsx becomes
    ''' xls_). The chosen file's folder becomes the default target folder.
    ''' </summary>
    Private Sub btnoFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnoFile.Click
        Dim ofd As New OpenFileDialog()
        If anw.Checked Then
            If encode.Checked Then
                ofd.Filter = "anw files (*.anw)|*.anw"
            Else
                ofd.Filter = "ans files (*.ans)|*.ans"
            End If
        Else
            ' Each later If that matches overwrites the filter set by an earlier one.
            If excel.Checked And encode.Checked Then
                ofd.Filter = "xlsx files (*.xlsx)|*.xlsx"
            End If
            If excel.Checked And decode.Checked Then
                ofd.Filter = "xls_ files (*.xls_)|*.xls_"
            End If

            If word.Checked And encode.Checked Then
                ofd.Filter = "docx files (*.docx)|*.docx"
            End If
            If word.Checked And decode.Checked Then
                ofd.Filter = "doc_ files (*.doc_)|*.doc_"
            End If

            If ppt.Checked And encode.Checked Then
                ofd.Filter = "pptx files (*.pptx)|*.pptx|potx files (*.potx)|*.potx|thmx files (*.thmx)|*.thmx"
            End If
            If ppt.Checked And decode.Checked Then
                ofd.Filter = "ppt_ files (*.ppt_)|*.ppt_"
            End If

            If access.Checked And encode.Checked Then
                ofd.Filter = "accdb files (*.accdb)|*.accdb"
            End If
            If access.Checked And decode.Checked Then
                ofd.Filter = "accd_ files (*.accd_)|*.accd_"
            End If
        End If


        ofd.ShowDialog()

        ' FileName stays empty when the dialog is cancelled, so a cancel leaves both boxes
        ' unchanged.
        If Not ofd.FileName = "" Then
            SrcFile.Text = ofd.FileName
            Dim fi As System.IO.FileInfo
            fi = New System.IO.FileInfo(SrcFile.Text)
            ' The trailing backslash matters because code_answer appends the file name straight
            ' onto TagFolder.Text.
            TagFolder.Text = fi.DirectoryName & "\"
        End If

    End Sub

    ''' <summary>
    ''' The path from the folder browser has no trailing separator; btnExec_Click adds one before
    ''' use.
    ''' </summary>
    Private Sub btnoFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnoFolder.Click
        Dim fbd As New FolderBrowserDialog()

        fbd.ShowDialog()
        If Not fbd.SelectedPath = "" Then
            TagFolder.Text = fbd.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Runs tab 1's encode or decode after checking that the source file and the target folder both
    ''' exist. It saves the settings through write_log and splits the source path into folder and
    ''' file name. Answer mode then goes through code_answer and the XOR routines below. anw mode
    ''' goes through the anw class, with mode 1 to encode and 2 to decode.
    ''' </summary>
    Private Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click
        If SrcFile.Text = "" Then
            MessageBox.Show("請指定來源檔")
            Exit Sub
        End If
        If Not System.IO.File.Exists(SrcFile.Text) Then
            MessageBox.Show("檔案不存在")
            Exit Sub

        End If
        If TagFolder.Text = "" Then
            MessageBox.Show("請指定編碼後位置")
            Exit Sub
        End If
        ' Makes sure the folder ends in a backslash, because code_answer, EnCoderFiles and
        ' DeCoderFiles build output paths by plain concatenation of folder and file name.
        If Not TagFolder.Text.EndsWith("\") Then
            TagFolder.Text += "\"

        End If

        If Not System.IO.Directory.Exists(TagFolder.Text) Then
            MessageBox.Show("編碼後位置不存在")
            Exit Sub

        End If

        ' Settings are saved before any work is done, so they are kept even if the operation then
        ' fails.
        write_log()

        Dim fi As System.IO.FileInfo
        fi = New System.IO.FileInfo(SrcFile.Text)
        Dim dname As String = ""
        ' DirectoryName ends in a separator only for a drive root such as "C:\". Adding one
        ' elsewhere gives a prefix that Replace can strip: "D:\work\q1.xlsx" yields dname
        ' "D:\work\" and fname "q1.xlsx".
        If Not fi.DirectoryName.Substring(fi.DirectoryName.Length - 1) = "\" Then
            dname = fi.DirectoryName & System.IO.Path.DirectorySeparatorChar

        Else
            dname = fi.DirectoryName

        End If
        ' Replace removes every occurrence of the folder text, not only the leading one.
        Dim fname As String = SrcFile.Text.Replace(dname, "")

        If answer.Checked Then
            code_answer(fname, dname)

        End If

        If anw.Checked Then


            ' Encoding names the output by replacing "anw" with "ans" in the file name, so
            ' "q1.anw" becomes "q1.ans"; decoding swaps the other way. The selected file type is
            ' passed to the anw constructor as a string.
            If encode.Checked Then
                Dim aInstance As anw = Nothing
                If excel.Checked Then
                    aInstance = New anw(1, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("anw", "ans"), "excel")
                End If

                If access.Checked Then
                    aInstance = New anw(1, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("anw", "ans"), "access")
                End If
                If word.Checked Then
                    aInstance = New anw(1, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("anw", "ans"), "word")

                End If
                If ppt.Checked Then
                    aInstance = New anw(1, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("anw", "ans"), "ppt")


                End If

                ' An exec_code of 0 marks failure, and err_msg carries the reason shown to the
                ' user.
                If aInstance.exec_code = 0 Then
                    MessageBox.Show(aInstance.err_msg)
                Else
                    MessageBox.Show("編碼完成")

                End If
            End If


            If decode.Checked Then
                Dim aInstance As anw = Nothing
                If excel.Checked Then
                    aInstance = New anw(2, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("ans", "anw"), "excel")
                End If

                If access.Checked Then
                    aInstance = New anw(2, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("ans", "anw"), "access")
                End If
                If word.Checked Then
                    aInstance = New anw(2, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("ans", "anw"), "word")

                End If
                If ppt.Checked Then
                    aInstance = New anw(2, SrcFile.Text, TagFolder.Text & "\" & fname.Replace("ans", "anw"), "ppt")


                End If
                If aInstance.exec_code = 0 Then
                    MessageBox.Show(aInstance.err_msg)
                    Exit Sub
                Else
                    MessageBox.Show("解碼完成")
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Saves tab 1's settings as one line "mode,direction,type", e.g. "answer,encode,ppt",
    ''' overwriting belvifen_encode.txt. tab_SelectedIndexChanged reads the fields back in this
    ''' order. The type has no trailing comma because it is the last field.
    ''' </summary>
    Public Sub write_log()
        Dim str As String = Application.StartupPath & "\belvifen_encode.txt"
        Dim sw As New System.IO.StreamWriter(str)
        Dim s As String = ""
        If anw.Checked Then
            s = "anw,"

        Else
            s = "answer,"
        End If
        If encode.Checked Then
            s = s + "encode,"

        Else
            s = s + "decode,"
        End If
        If excel.Checked Then
            s = s + "excel"
        End If
        If word.Checked Then
            s = s + "word"
        End If
        If ppt.Checked Then
            s = s + "ppt"
        End If
        If access.Checked Then
            s = s + "access"
        End If
        sw.WriteLine(s)
        sw.Close()

    End Sub
    ''' <summary>
    ''' Saves tab 0's settings as "product,number,answerFile,keyFile,scoreFolder", overwriting
    ''' belvifen_score.txt. This is the exact field order that Form1_Load and
    ''' tab_SelectedIndexChanged read back. If no product is checked, the line starts with the
    ''' number instead and every field is read one place off.
    ''' </summary>
    Public Sub write_score_log()
        Dim str As String = Application.StartupPath & "\belvifen_score.txt"
        Dim sw As New System.IO.StreamWriter(str)
        Dim s As String = ""
        If ex2013.Checked Then
            s = "ex2013,"

        End If
        If wd2013.Checked Then
            s = "wd2013,"
        End If
        If ppt2013.Checked Then
            s = "ppt2013,"

        End If
        If access2013.Checked Then
            s = "access2013,"

        End If
        s = s + num.Text + ","
        s = s + txtAnsFile.Text + ","
        s = s + txtAnsFile1.Text + ","
        s = s + txtScoreFile.Text
        sw.WriteLine(s)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Maps the chosen file type to a file-name prefix and an extension. It then calls EnCoderFiles
    ''' or DeCoderFiles for the single file sFileName in sFileFolder, writing into TagFolder. The
    ''' prefixes EXA, WPA, PPA and ACA only matter when allFile is True, which these calls never
    ''' pass.
    ''' </summary>
    Public Sub code_answer(ByVal sFileName As String, ByVal sFileFolder As String)
        If excel.Checked Then

            If encode.Checked Then
                ' For Excel the extension is taken from the file name itself: "q1.xlsx" gives
                ' "xlsx", which EnCoderFiles turns into "xls_".
                Dim k As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                EnCoderFiles("EXA", k, sFileFolder, sFileName, TagFolder.Text, False)

            Else

                ' Removes an earlier decoded .xlsx of the same name from the target folder before
                ' decoding.
                If System.IO.File.Exists(TagFolder.Text & sFileName.Replace("xls_", "xlsx")) Then

                    System.IO.File.Delete(TagFolder.Text & sFileName.Replace("xls_", "xlsx"))

                End If

                DeCoderFiles("EXA", "xls_", "xlsx", sFileFolder, sFileName, TagFolder.Text, False)

            End If

        End If
        If word.Checked Then

            If encode.Checked Then
                Dim k As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)

                EnCoderFiles("WPA", "docx", sFileFolder, sFileName, TagFolder.Text, False)

            Else
                DeCoderFiles("WPA", "doc_", "docx", sFileFolder, sFileName, TagFolder.Text, False)

            End If

        End If
        If ppt.Checked Then
            If encode.Checked Then
                Dim k As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)

                ' PowerPoint accepts three extensions; a file with any other extension produces no
                ' output.
                If k = "pptx" Then

                    EnCoderFiles("PPA", "pptx", sFileFolder, sFileName, TagFolder.Text, False)

                ElseIf k = "potx" Then
                    EnCoderFiles("PPA", "potx", sFileFolder, sFileName, TagFolder.Text, False)

                ElseIf k = "thmx" Then
                    EnCoderFiles("PPA", "thmx", sFileFolder, sFileName, TagFolder.Text, False)


                End If

            Else

                ' The output extension is chosen from the encoded one. pot_ goes back to potx and
                ' thm_ to thmx; anything else is treated as ppt_ and goes back to pptx.
                Dim k As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                If k = "pot_" Then
                    DeCoderFiles("PPA", "pot_", "potx", sFileFolder, sFileName, TagFolder.Text, False)
                ElseIf k = "thm_" Then
                    DeCoderFiles("PPA", "thm_", "thmx", sFileFolder, sFileName, TagFolder.Text, False)
                Else
                    DeCoderFiles("PPA", "ppt_", "pptx", sFileFolder, sFileName, TagFolder.Text, False)
                End If

            End If

        End If
        If access.Checked Then

            If encode.Checked Then
                Dim k As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                EnCoderFiles("ACA", "accdb", sFileFolder, sFileName, TagFolder.Text, False)

            Else
                DeCoderFiles("ACA", "accd_", "accdb", sFileFolder, sFileName, TagFolder.Text, False)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Encodes each source by XOR with one random key byte and stores the key itself as the second
    ''' byte of the output, so the output is one byte longer than the input. With allFile False,
    ''' only SrcFolder &amp; Sourcefile is processed. With True, every file in SrcFolder matching
    ''' prefix*.extension is processed. Shows "OK" once at the end. DeCoderFiles reverses this
    ''' layout.
    ''' </summary>
    Public Sub EnCoderFiles(ByVal FilnamePrefix As String, ByVal Extension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim aFiles As String() = Nothing
        If allFile = False Then

            ' ReDim aFiles(1) creates two slots. The second stays Nothing, and the loop's Exit For
            ' check stops on it.
            ReDim aFiles(1)
            aFiles(0) = SrcFolder & Sourcefile

        Else

            aFiles = System.IO.Directory.GetFiles(SrcFolder, FilnamePrefix & "*." & Extension)


        End If

        Dim j As Integer = 0
        For j = 0 To aFiles.Length - 1
            If aFiles(j) Is Nothing Then
                Exit For
            End If

            ' Re-seeds Rnd from the current second before every file.
            Randomize(Second(Now))
            ' Rnd returns a value in [0,1), so Rnd times 250 lies below 250 and the conversion to
            ' Byte rounds it to 0 through 250. Adding 3 gives a key between 3 and 253.
            Dim RandomByte As Byte = (Rnd() * &HFA) + 3


            Dim EncodeFile As String = aFiles(j).Replace(SrcFolder, "")
            ' The encoded extension keeps all but the last letter and adds "_", so "potx" becomes
            ' "pot_" and the target name swaps ".potx" for ".pot_".
            Dim vvv As String = Extension.Substring(0, Extension.Length - 1) + "_"
            Dim TargetEncodeFile As String = TargetFolder & EncodeFile.Replace("." & Extension, "." & vvv)



            ' The target is opened with FileMode.CreateNew, which throws if the file exists, so
            ' any earlier output is deleted first.
            If System.IO.File.Exists(TargetEncodeFile) Then

                System.IO.File.Delete(TargetEncodeFile)

            End If


            Dim sFile As New System.IO.FileStream(aFiles(j), System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim suBinaryReader As New System.IO.BinaryReader(sFile)

            Dim tFile As New System.IO.FileStream(TargetEncodeFile, System.IO.FileMode.CreateNew)
            Dim tuBinaryWriter As New System.IO.BinaryWriter(tFile)
            suBinaryReader.BaseStream.Position = 0
            Dim i As Integer = 0
            Dim oB, eB As Byte

            Try
                ' Trace with key 0x10 and input bytes 0x41 0x42. At i=0 it writes 0x41 Xor 0x10 =
                ' 0x51. At i=1 it writes the key 0x10 without reading. At i=2 it writes 0x42 Xor
                ' 0x10 = 0x52. The output is 0x51 0x10 0x52. The loop ends only when ReadByte
                ' throws EndOfStreamException; an empty input throws on the first read and leaves
                ' an empty output with no key byte.
                Do
                    If i = 1 Then
                        tuBinaryWriter.Write(RandomByte)

                    Else
                        Dim bBinaryStream As Integer = suBinaryReader.ReadByte
                        eB = bBinaryStream

                        oB = eB Xor RandomByte
                        tuBinaryWriter.Write(oB)

                    End If
                    i = i + 1
                Loop Until False
            Catch ex As System.IO.EndOfStreamException

            Finally
                ' Closing in Finally releases both files even when some other exception escapes.
                suBinaryReader.Close()
                tuBinaryWriter.Close()

            End Try
        Next
        MessageBox.Show("OK")

    End Sub
    ''' <summary>
    ''' Reverses EnCoderFiles. The first byte is XORed with the second byte, which is the key. Every
    ''' byte after the key is XORed with it as well, so the written file is one byte shorter than
    ''' the source. eExtension is the encoded extension and dExtension the restored one, e.g. "ppt_"
    ''' and "pptx". Source selection by allFile works as in EnCoderFiles.
    ''' </summary>
    Public Sub DeCoderFiles(ByVal FilnamePrefix As String, ByVal eExtension As String, ByVal dExtension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim aFiles As String() = Nothing
        If allFile = False Then

            ReDim aFiles(1)
            aFiles(0) = SrcFolder & Sourcefile

        Else
            aFiles = System.IO.Directory.GetFiles(SrcFolder, FilnamePrefix & "*." & eExtension)


        End If

        Dim j As Integer = 0
        For j = 0 To aFiles.Length - 1
            If aFiles(j) Is Nothing Then
                Exit For
            End If
            Dim DecodeFile As String = aFiles(j).Replace(SrcFolder, "")
            Dim TargetDecodeFile As String = TargetFolder & DecodeFile.Replace("." & eExtension, "." & dExtension)
            ' When the decoded name equals the source, e.g. because the file lacks the encoded
            ' extension so Replace changed nothing, the file is not deleted. In that case the
            ' CreateNew below throws instead of destroying the input.
            If TargetDecodeFile <> aFiles(j) AndAlso System.IO.File.Exists(TargetDecodeFile) Then
                System.IO.File.Delete(TargetDecodeFile)
            End If

            Dim sFile As New System.IO.FileStream(aFiles(j), System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim suBinaryReader As New System.IO.BinaryReader(sFile)
            Dim tFile As New System.IO.FileStream(TargetDecodeFile, System.IO.FileMode.CreateNew)
            Dim tuBinaryWriter As New System.IO.BinaryWriter(tFile)

            Try
            suBinaryReader.BaseStream.Position = 0
            Dim oB, eB As Byte
            ' Decoding 0x51 0x10 0x52 sets oB to 0x51 and eB to 0x10 and writes 0x41; the loop
            ' then writes 0x52 Xor 0x10 = 0x42. A source shorter than two bytes throws here, and
            ' the output stays empty.
            oB = suBinaryReader.ReadByte
            eB = suBinaryReader.ReadByte
            tuBinaryWriter.Write(oB Xor eB)


                Do
                    Dim bBinaryStream As Integer = suBinaryReader.ReadByte
                    oB = bBinaryStream Xor eB
                    tuBinaryWriter.Write(oB)
                Loop Until False
            Catch ex As System.IO.EndOfStreamException

            Finally
                suBinaryReader.Close()
                tuBinaryWriter.Close()

            End Try
        Next

        MessageBox.Show("OK")
    End Sub

    ''' <summary>
    ''' Scores one question on tab 0. It checks that all four boxes are filled, saves them through
    ''' write_score_log and opens a progress window. It confirms the score-key file exists, gets the
    ''' comma-separated answer file names that the key file lists through an anw object, and derives
    ''' their encoded names. Every encoded standard answer must exist beside txtAnsFile. The BrameTo
    ''' class for the checked product then scores the files in the score folder, and the results go
    ''' into score.txt in that folder.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If num.Text = "" Then
            MessageBox.Show("請輸入題號")
            Exit Sub
        End If
        If txtScoreFile.Text = "" Then
            MessageBox.Show("請指定做答檔")
            Exit Sub
        End If
        If txtAnsFile.Text = "" Then
            MessageBox.Show("請指定標準答案檔")
            Exit Sub
        End If
        If txtAnsFile1.Text = "" Then
            MessageBox.Show("請指定核分檔")
            Exit Sub
        End If
        write_score_log()

        Cursor.Current = Cursors.WaitCursor

        Dim aFiles() As String = Nothing
        Dim sFilesStr As String = ""
        Dim rans As String = ""
        Dim sFiles As String = ""

        Dim idx As Integer = -1
        If access2013.Checked Then

            rans = txtAnsFile1.Text
            pg = New progress
            pg.lab.Text = "本次評分題號：Access 2013 第 " & num.Text & "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try

            pg.Show()
            ' set_data returns a row index; later calls pass it back to update the status of the
            ' same check.
            idx = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            If Not System.IO.File.Exists(rans) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", idx, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", idx, False)
            End If


            Dim aa As New anw
            aa.SrcFile = rans
            ' files yields names such as "q1.xlsx,q2.xlsx", and the replace turns them into the
            ' encoded standard answer names "q1.xls_,q2.xls_". sFiles keeps the plain names, which
            ' are later passed as the files under the score folder.
            sFiles = aa.files
            sFilesStr = sFiles.Replace("accdb", "accd_")
            aFiles = sFilesStr.Split(",")


        End If
        If ex2013.Checked Then

            rans = txtAnsFile1.Text
            pg = New progress
            ' Excel and PowerPoint runs disable the window's three buttons, and every branch
            ' enables them again once scoring succeeds.
            pg.b1.Enabled = False
            pg.b2.Enabled = False
            pg.b3.Enabled = False
            pg.lab.Text = "本次評分題號：Excel 2013 第 " & num.Text & "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try

            pg.Show()
            idx = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            If Not System.IO.File.Exists(rans) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", idx, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", idx, False)
            End If
            Dim aa As New anw
            aa.SrcFile = rans
            sFiles = aa.files
            sFilesStr = sFiles.Replace("xlsx", "xls_")
            aFiles = sFilesStr.Split(",")

        End If
        If ppt2013.Checked Then

            rans = txtAnsFile1.Text
            pg = New progress
            pg.b1.Enabled = False
            pg.b2.Enabled = False
            pg.b3.Enabled = False
            pg.lab.Text = "本次評分題號：powerPoint 2013 第 " & num.Text & "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try

            pg.Show()
            idx = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            If Not System.IO.File.Exists(rans) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", idx, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", idx, False)
            End If
            Dim aa As New anw
            aa.SrcFile = rans
            sFiles = aa.files
            sFilesStr = sFiles.Replace("pptx", "ppt_")
            sFilesStr = sFilesStr.Replace("potx", "pot_")
            sFilesStr = sFilesStr.Replace("thmx", "thm_")

            aFiles = sFilesStr.Split(",")

        End If
        If wd2013.Checked Then

            rans = txtAnsFile1.Text
            pg = New progress
            pg.lab.Text = "本次評分題號：Word 2013 第 " & num.Text & "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try

            pg.Show()
            idx = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            ' For Word, every "-1" is removed from the key-file path before the existence check,
            ' so "D:\q\w01-1.ans" becomes "D:\q\w01.ans". The stripped path is also what the
            ' scorer receives as ansFile.
            rans = rans.Replace("-1", "")
            If Not System.IO.File.Exists(rans) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", idx, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", idx, False)
            End If

            Dim aa As New anw
            aa.SrcFile = rans
            sFiles = aa.files

            sFilesStr = sFiles.Replace("docx", "doc_")

            aFiles = sFilesStr.Split(",")

        End If

        ' Each encoded standard answer must sit in the folder of txtAnsFile; the first missing one
        ' ends the run with the progress window left open.
        Dim i As Integer
        For i = 0 To aFiles.Length - 1
            Dim fi As New System.IO.FileInfo(txtAnsFile.Text)
            Dim dName As String = fi.Directory.FullName
            idx = pg.set_data("檢查標準答案檔是否存在", "開始檢查", 0, True)
            If Not System.IO.File.Exists(dName & "\" & aFiles(i)) Then
                pg.set_data("檢查核分檔是否存在", "標準答案檔不存在", idx, False)
                Exit Sub

            End If

        Next
        Dim sw As System.IO.StreamWriter = Nothing
        ' Marks the last row added by the check loop as done.
        pg.set_data("檢查核分檔是否存在", "完成", idx, False)

        Dim root As String = ""
        root = txtScoreFile.Text

        ' Each product branch works the same way. It opens score.txt directly under the score
        ' folder and writes a header with the question number and date. It then configures the
        ' scorer, calls execScore, and appends outputStr followed by the original and obtained
        ' scores. On an exception, the message and stack trace are shown and whichever of writer
        ' and scorer exist are closed.
        If access2013.Checked Then
            Dim r_obj As BrameTo.CSFACCESS2016 = Nothing
            Try
                pg.root = root
                sw = New System.IO.StreamWriter(root & "score.txt")
                sw.WriteLine("本次評分題號：Access 2013 第 " & num.Text & "  題")
                sw.WriteLine("評分日期:" + DateTime.Now.ToString("yyyy/MM/dd"))


                r_obj = New BrameTo.CSFACCESS2016


                ' Folders come from FileInfo(...).Directory.FullName. For the score folder
                ' "C:\Belvifen\" this gives "C:\Belvifen"; for the answer file it gives the folder
                ' that contains it.
                r_obj.AppPath = Application.StartupPath + "\"
                r_obj.sAcdbPath = New System.IO.FileInfo(txtScoreFile.Text).Directory.FullName
                r_obj.aAcdbPath = New System.IO.FileInfo(txtAnsFile.Text).Directory.FullName
                r_obj.sAcdbFile = sFiles
                r_obj.aAcdbFile = sFilesStr
                r_obj.ansFile = rans
                ' The scorer reports its messages into the progress window's table.
                r_obj.msg_dt = pg.dt
                r_obj.execScore()

                sw.WriteLine(r_obj.outputStr)
                sw.WriteLine("本題原始配分:" & r_obj.eScore & "，實得總分為" & r_obj.Score)
                sw.Close()
                r_obj.Close()
                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True

                ' The wait cursor is reset here only on success.
                Cursor.Current = Cursors.Default

            Catch ex As Exception
                MessageBox.Show(ex.Message)
                MessageBox.Show(ex.StackTrace)
                If sw IsNot Nothing Then sw.Close()
                If r_obj IsNot Nothing Then r_obj.Close()
            End Try
        End If


        ' Same steps as the Access branch, using the Excel scoring class and its Xlsx properties.
        If ex2013.Checked Then
            Dim r_obj As BrameTo.CSFEXCEL2016 = Nothing
            Try
                pg.root = root
                sw = New System.IO.StreamWriter(root & "score.txt")
                sw.WriteLine("本次評分題號：Excel 2013 第 " & num.Text & "  題")
                sw.WriteLine("評分日期:" + DateTime.Now.ToString("yyyy/MM/dd"))

                r_obj = New BrameTo.CSFEXCEL2016

                r_obj.AppPath = Application.StartupPath + "\"
                r_obj.sXlsxPath = New System.IO.FileInfo(txtScoreFile.Text).Directory.FullName
                r_obj.aXlsxPath = New System.IO.FileInfo(txtAnsFile.Text).Directory.FullName
                r_obj.sXlsxFile = sFiles
                r_obj.aXlsxFile = sFilesStr
                r_obj.ansFile = rans
                r_obj.msg_dt = pg.dt
                r_obj.execScore()

                sw.WriteLine(r_obj.outputStr)
                sw.WriteLine("本題原始配分:" & r_obj.eScore & "，實得總分為" & r_obj.Score)
                sw.Close()
                r_obj.Close()
                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True

                Cursor.Current = Cursors.Default
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                MessageBox.Show(ex.StackTrace)
                If sw IsNot Nothing Then sw.Close()
                If r_obj IsNot Nothing Then r_obj.Close()
            End Try

        End If
        ' Same steps as the Access branch, using the PowerPoint scoring class.
        If ppt2013.Checked Then

            Dim r_obj As BrameTo.CSFPPT2016 = Nothing
            Try
                pg.root = root

                sw = New System.IO.StreamWriter(root & "score.txt")
                sw.WriteLine("本次評分題號：PowerPoint 2013 第 " & num.Text & "  題")
                sw.WriteLine("評分日期:" + DateTime.Now.ToString("yyyy/MM/dd"))

                r_obj = New BrameTo.CSFPPT2016

                r_obj.AppPath = Application.StartupPath + "\"
                r_obj.sPptxPath = New System.IO.FileInfo(txtScoreFile.Text).Directory.FullName
                r_obj.aPptxPath = New System.IO.FileInfo(txtAnsFile.Text).Directory.FullName
                r_obj.sPptxFile = sFiles
                r_obj.aPptxFile = sFilesStr
                r_obj.ansFile = rans
                r_obj.msg_dt = pg.dt
                r_obj.execScore()

                sw.WriteLine(r_obj.outputStr)
                sw.WriteLine("本題原始配分:" & r_obj.eScore & "，實得總分為" & r_obj.Score)
                sw.Close()
                r_obj.Close()

                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True
                Cursor.Current = Cursors.Default
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                MessageBox.Show(ex.StackTrace)
                If sw IsNot Nothing Then sw.Close()
                If r_obj IsNot Nothing Then r_obj.Close()
            End Try

        End If

        ' Same steps as the Access branch, using the Word scoring class and the "-1"-stripped key
        ' path.
        If wd2013.Checked Then
            Dim r_obj As BrameTo.CSFWORD2016 = Nothing
            Try
                pg.root = root

                sw = New System.IO.StreamWriter(root & "score.txt")
                sw.WriteLine("本次評分題號：Word 2013 第 " & num.Text & "  題")
                sw.WriteLine("評分日期:" + DateTime.Now.ToString("yyyy/MM/dd"))

                r_obj = New BrameTo.CSFWORD2016

                r_obj.AppPath = Application.StartupPath + "\"
                r_obj.sDocxPath = New System.IO.FileInfo(txtScoreFile.Text).Directory.FullName
                r_obj.aDocxPath = New System.IO.FileInfo(txtAnsFile.Text).Directory.FullName
                r_obj.sDocxFile = sFiles
                r_obj.aDocxFile = sFilesStr
                r_obj.ansFile = rans
                r_obj.msg_dt = pg.dt
                r_obj.execScore()

                sw.WriteLine(r_obj.outputStr)
                sw.WriteLine("本題原始配分:" & r_obj.eScore & "，實得總分為" & r_obj.Score)
                sw.Close()
                r_obj.Close()

                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True
                Cursor.Current = Cursors.Default
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                MessageBox.Show(ex.StackTrace)
                If sw IsNot Nothing Then sw.Close()
                If r_obj IsNot Nothing Then r_obj.Close()
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Picks the encoded standard answer file for the checked product, then derives the score-key
    ''' path by replacing the encoded extension with "ans", so "D:\q\e03.xls_" becomes
    ''' "D:\q\e03.ans". Replace acts on the whole path, so the same text in a folder name is changed
    ''' too.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        System.IO.Directory.SetCurrentDirectory(Application.StartupPath)
        Dim odf As New OpenFileDialog
        If ex2013.Checked Then
            odf.Filter = "(*.xls_)|*.xls_"

        End If
        If wd2013.Checked Then
            odf.Filter = "(*.doc_)|*.doc_"

        End If
        If ppt2013.Checked Then
            odf.Filter = "(*.ppt_)|*.ppt_"

        End If
        If access2013.Checked Then
            odf.Filter = "(*.accd_)|*.accd_"

        End If
        Dim ss As DialogResult = odf.ShowDialog()
        If Not ss = DialogResult.Cancel Then
            If Not odf.FileName = "" Then
                txtAnsFile.Text = odf.FileName
                If ex2013.Checked Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("xls_", "ans")

                End If
                If wd2013.Checked Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("doc_", "ans")
                End If
                If ppt2013.Checked Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("ppt_", "ans")

                End If
                If access2013.Checked Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("accd_", "ans")

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Overrides the derived score-key path with any file the user picks.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        System.IO.Directory.SetCurrentDirectory(Application.StartupPath)
        Dim odf As New OpenFileDialog
        Dim ss As DialogResult = odf.ShowDialog()
        If Not ss = DialogResult.Cancel Then
            If Not odf.FileName = "" Then
                txtAnsFile1.Text = odf.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the score folder and appends a backslash, because scoring writes root &amp;
    ''' "score.txt" without adding one.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        System.IO.Directory.SetCurrentDirectory(Application.StartupPath)
        Dim odf As New FolderBrowserDialog
        Dim ss As DialogResult = odf.ShowDialog()
        If Not ss = DialogResult.Cancel Then
            If Not odf.SelectedPath = "" Then
                txtScoreFile.Text = odf.SelectedPath & "\"
            End If
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Changing mode or direction clears source and target, since the filter in btnoFile_Click
    ''' depends on both and a path picked under the old choice may not fit the new one.
    ''' </summary>
    Private Sub decode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles decode.CheckedChanged
        If decode.Checked Then
            SrcFile.Text = ""
            TagFolder.Text = ""

        End If
    End Sub

    Private Sub encode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles encode.CheckedChanged
        If encode.Checked Then
            SrcFile.Text = ""
            TagFolder.Text = ""

        End If
    End Sub
    Private Sub anw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles anw.CheckedChanged
        If anw.Checked Then
            SrcFile.Text = ""
            TagFolder.Text = ""

        End If
    End Sub

    Private Sub answer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles answer.CheckedChanged
        If answer.Checked Then
            SrcFile.Text = ""
            TagFolder.Text = ""

        End If
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Dim obj As New file_version
        obj.ShowDialog()

    End Sub

    Private Sub TabPage1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage1.Click

    End Sub

    Private Sub wd2013_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles wd2013.CheckedChanged

    End Sub

    Private Sub ex2013_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ex2013.CheckedChanged


    End Sub
End Class
