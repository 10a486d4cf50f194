Imports System.IO
Imports System
Imports System.io.BinaryReader
Imports System.text
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Windows.Forms.MessageBox
Imports VB = Microsoft.VisualBasic

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports BRIRARIXScore
''' <summary>
''' Drives a two-tab tool: one tab encodes or decodes answer files, and the other scores a
''' submission against a stored answer. On the coding tab, btnExec_Click checks the chosen paths and
''' saves the options with write_log. It then either XORs the file itself through code_answer,
''' EnCoderFiles and DeCoderFiles, or hands the file to BRIRARIX_rsa.anw. On the scoring tab,
''' Button6_Click saves its fields with write_score_log, reads the answer file list from the scoring
''' file, confirms each coded answer file exists, and runs the matching BRIRARIXScore scorer, which
''' writes score.txt and fills the progress form. Each tab's settings round-trip through a one-line
''' comma-separated text file in the startup folder, reloaded at load and on each tab switch.
''' </summary>
Public Class Form2

    ''' <summary>
    ''' Progress window for the current scoring run. Button6_Click replaces it on each run, clears
    ''' its dt table, reports each check through set_data, and passes dt to the scorer as msg_dt, so
    ''' it must exist before any check is logged.
    ''' </summary>
    Private pg As progress

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts on the scoring tab; switching tabs later is what reloads each tab's saved
        ' settings.
        tab.SelectedIndex = 0
        ' Default result folder, kept only when the saved settings file is missing or fails before
        ' field 4 is read.
        txtScoreFile.Text = "E:\office2016商務\Belvifen\"
        Try
            ' The settings line is written by write_score_log as type,question number,coded answer
            ' file,scoring file,result folder; for example "wd2013,3,Q3.doc_,Q3.ans,R\" fills all
            ' four text fields and checks wd2013.
            Dim score_log As String = Application.StartupPath + "\belvifen_score.txt"
            If (File.Exists(score_log)) Then
                Dim objReader As New StreamReader(score_log)
                Dim score_data As String()
                ' Any failure here jumps to the Catch, which still checks ex2013. Examples are an
                ' empty file making ReadLine return Nothing, or a line with fewer than five
                ' fields. Fields copied before the failure keep their loaded values.
                score_data = objReader.ReadLine.Split(","c)
                ' An unknown type in field 0 leaves all three type options unchecked.
                If score_data(0) = "ex2013" Then
                    ex2013.Checked = True
                End If
                If score_data(0) = "wd2013" Then
                    wd2013.Checked = True
                End If
                If score_data(0) = "ppt2013" Then
                    ppt2013.Checked = True
                End If
                num.Text = score_data(1).ToString
                txtAnsFile.Text = score_data(2).ToString
                txtAnsFile1.Text = score_data(3).ToString
                txtScoreFile.Text = score_data(4).ToString
                objReader.Close()
            Else
                ex2013.Checked = True
            End If
        Catch Ex As Exception
            ex2013.Checked = True
        End Try
    End Sub

    Private Sub tab_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tab.SelectedIndexChanged
        ' Index 1 is the coding tab; its settings come from write_log's line, such as
        ' "anw,decode,word".
        If (tab.SelectedIndex = 1) Then
            Dim Logname As String = Application.StartupPath + "\belvifen_encode.txt"
            Try
                If (File.Exists(Logname)) Then
                    Dim objReader As New StreamReader(Logname)
                    Dim Result As String() = objReader.ReadLine.Split(","c)
                    ' Anything other than "anw", including write_log's "answer", selects the
                    ' answer-file mode; likewise, any field 1 other than "encode" selects decode.
                    If (Result(0) = "anw") Then
                        anw.Checked = True
                    Else
                        answer.Checked = True
                    End If
                    If (Result(1) = "encode") Then
                        encode.Checked = True
                    Else
                        decode.Checked = True
                    End If
                    ' Field 2 holds whichever of excel, word or ppt was checked when saved; if it
                    ' was empty, none of the three is checked here.
                    If (Result(2) = "excel") Then
                        excel.Checked = True
                    End If
                    If (Result(2) = "word") Then
                        word.Checked = True
                    End If
                    If (Result(2) = "ppt") Then
                        ppt.Checked = True
                    End If
                    objReader.Close()
                Else
                    ' Without a saved file, the coding tab falls back to encoding an anw file in
                    ' excel mode.
                    encode.Checked = True
                    excel.Checked = True
                    anw.Checked = True
                End If
            Catch Ex As Exception
            End Try
        End If
        ' Index 0 repeats the load-time parsing, so fields saved by a scoring run appear after
        ' switching back. Errors are swallowed, leaving whatever was already shown.
        If tab.SelectedIndex = 0 Then
            Dim Logname As String = Application.StartupPath + "\belvifen_score.txt"
            Try
                If (File.Exists(Logname)) Then
                    Dim objReader As New StreamReader(Logname)
                    Dim Result As String() = objReader.ReadLine.Split(","c)
                    If Result(0) = "ex2013" Then
                        ex2013.Checked = True
                    End If
                    If Result(0) = "wd2013" Then
                        wd2013.Checked = True
                    End If
                    If Result(0) = "ppt2013" Then
                        ppt2013.Checked = True
                    End If
                    num.Text = Result(1).ToString
                    txtAnsFile.Text = Result(2).ToString
                    txtAnsFile1.Text = Result(3).ToString
                    txtScoreFile.Text = Result(4).ToString
                    objReader.Close()
                Else
                    ex2013.Checked = True
                End If
            Catch Ex As Exception
            End Try
        End If
    End Sub

    Private Sub btnoFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnoFile.Click

        Dim openfile As New OpenFileDialog()
        ' The filter follows the mode. Anw mode offers .anw to encode and .ans to decode. Answer
        ' mode offers the plain file to encode, or to decode its coded form, whose last extension
        ' letter is an underscore.
        If (anw.Checked = True) Then
            If (encode.Checked = True) Then
                openfile.Filter = "anw files (*.anw)|*.anw"
            Else
                openfile.Filter = "ans files (*.ans)|*.ans"
            End If
        Else
            If (excel.Checked = True And encode.Checked = True) Then
                openfile.Filter = "xlsx files (*.xlsx)|*.xlsx"
            End If
            If (excel.Checked = True And decode.Checked = True) Then
                openfile.Filter = "xls_ files (*.xls_)|*.xls_"
            End If
            If (word.Checked = True And encode.Checked = True) Then
                openfile.Filter = "docx files (*.docx)|*.docx"
            End If
            If (word.Checked = True And decode.Checked = True) Then
                openfile.Filter = "doc_ files (*.doc_)|*.doc_"
            End If
            ' For ppt encoding, three extensions are offered, and code_answer later picks the
            ' coded extension from the chosen file's suffix.
            If (ppt.Checked = True And encode.Checked = True) Then
                openfile.Filter = "pptx files (*.pptx)|*.pptx|potx files (*.potx)|*.potx|thmx files (*.thmx)|*.thmx"
            End If
            If (ppt.Checked = True And decode.Checked = True) Then
                openfile.Filter = "ppt_ files (*.ppt_)|*.ppt_"
            End If
        End If
        ' The dialog result is ignored; a cancelled dialog leaves FileName empty, so the test
        ' below keeps the earlier paths.
        openfile.ShowDialog()
        If openfile.FileName <> "" Then
            SrcFile.Text = openfile.FileName
            Dim ff As New FileInfo(SrcFile.Text)
            ' The target folder defaults to the source file's own folder, with the trailing
            ' backslash that btnExec_Click expects.
            TagFolder.Text = ff.DirectoryName + "\"
        End If

    End Sub

    Private Sub btnoFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnoFolder.Click
        Dim openfile As New FolderBrowserDialog()
        openfile.ShowDialog()
        If openfile.SelectedPath <> "" Then
            TagFolder.Text = openfile.SelectedPath
        End If

    End Sub

    Private Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click
        ' Checks run in order and stop at the first failure, so nothing is saved or written unless
        ' the source file and the target folder both exist.
        If SrcFile.Text = "" Then
            MessageBox.Show("請指定來源檔")
            Exit Sub
        End If

        If Not File.Exists(SrcFile.Text) Then
            MessageBox.Show("檔案不存在")
            Exit Sub
        End If

        If TagFolder.Text = "" Then
            MessageBox.Show("請指定編碼後位置")
            Exit Sub
        End If
        ' The trailing backslash is needed because EnCoderFiles and DeCoderFiles build target
        ' paths by plain concatenation with the bare file name.
        If Not TagFolder.Text.EndsWith("\") Then
            TagFolder.Text += "\"
        End If
        If Not Directory.Exists(TagFolder.Text) Then
            MessageBox.Show("編碼後位置不存在")
            Exit Sub
        End If


        ' Options are saved before any coding work, so they persist even if coding then fails.
        write_log()

        Dim ff As FileInfo = New FileInfo(SrcFile.Text)
        Dim FileLoc As String = ""
        Dim FileName As String
        ' FileLoc always ends in the separator, and FileName is the source path with that folder
        ' removed; for example, "C:\x\Q1.xlsx" gives FileLoc "C:\x\" and FileName "Q1.xlsx".
        If (ff.DirectoryName.Substring(ff.DirectoryName.Length - 1) <> "\") Then
            FileLoc = ff.DirectoryName + Path.DirectorySeparatorChar
        Else
            FileLoc = ff.DirectoryName
        End If
        FileName = SrcFile.Text.Replace(FileLoc, "")

        ' Answer mode does the XOR coding locally; anw mode below delegates to BRIRARIX_rsa.anw.
        If (answer.Checked = True) Then
            code_answer(FileName, FileLoc)
        End If

        If (anw.Checked = True) Then
            ' Mode 1 is passed when encoding and mode 2 when decoding. The output name swaps "anw"
            ' for "ans", or back, so "Q1.anw" encodes to "Q1.ans". The last checked of excel, word
            ' and ppt decides the type string.
            If (encode.Checked = True) Then
                Dim p1 As BRIRARIX_rsa.anw
                p1 = Nothing
                If (excel.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(1, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("anw", "ans"), "excel")
                End If
                If (word.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(1, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("anw", "ans"), "word")
                End If
                If (ppt.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(1, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("anw", "ans"), "ppt")
                End If
                ' An exec_code result of 0 means failure, and err_msg is shown instead of the
                ' success message.
                If p1.exec_code() = 0 Then
                    MessageBox.Show(p1.err_msg)
                Else
                    MessageBox.Show("編碼完成")
                End If
            End If
            If (decode.Checked = True) Then
                Dim p1 As BRIRARIX_rsa.anw
                p1 = Nothing
                If (excel.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(2, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("ans", "anw"), "excel")
                End If
                If (word.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(2, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("ans", "anw"), "word")
                End If
                If (ppt.Checked = True) Then
                    p1 = New BRIRARIX_rsa.anw(2, SrcFile.Text, TagFolder.Text + "\" + FileName.Replace("ans", "anw"), "ppt")
                End If
                If p1.exec_code() = 0 Then
                    MessageBox.Show(p1.err_msg)
                    Exit Sub
                Else
                    MessageBox.Show("解碼完成")
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Saves the coding tab's options as one line, for example "answer,decode,ppt", which
    ''' tab_SelectedIndexChanged splits on commas. The new StreamWriter replaces the previous line.
    ''' </summary>
    Sub write_log()
        Dim log As String = Application.StartupPath + "\belvifen_encode.txt"
        Dim objWriter As New StreamWriter(log)
        Dim msg As String = ""
        If (anw.Checked = True) Then
            msg = "anw,"
        Else
            msg = "answer,"
        End If
        If (encode.Checked = True) Then
            msg = msg + "encode,"
        Else
            msg = msg + "decode,"
        End If
        If (excel.Checked = True) Then
            msg = msg + "excel"
        End If
        If (word.Checked = True) Then
            msg = msg + "word"
        End If
        If (ppt.Checked = True) Then
            msg = msg + "ppt"
        End If
        objWriter.WriteLine(msg)
        objWriter.Close()
    End Sub


    ''' <summary>
    ''' Saves the scoring tab's fields in the five-field order that Form1_Load reads. Because the
    ''' reader splits on every comma, a comma inside the number or a path would shift the later
    ''' fields.
    ''' </summary>
    Sub write_score_log()
        Dim log As String = Application.StartupPath + "\belvifen_score.txt"
        Dim objWriter As New StreamWriter(log)
        Dim msg As String = ""
        ' If none of the three types is checked, the line starts with the question number, and the
        ' reader then finds no known type.
        If (ex2013.Checked = True) Then
            msg = "ex2013,"
        End If
        If (wd2013.Checked = True) Then
            msg = "wd2013,"
        End If
        If (ppt2013.Checked = True) Then
            msg = "ppt2013,"
        End If
        msg = msg + num.Text + ","

        msg = msg + txtAnsFile.Text + ","
        msg = msg + txtAnsFile1.Text + ","
        msg = msg + txtScoreFile.Text
        objWriter.WriteLine(msg)
        objWriter.Close()
    End Sub
    ''' <summary>
    ''' Picks the prefix and extensions for EnCoderFiles or DeCoderFiles from the checked type. It
    ''' always works in single-file mode (allFile False) and writes into TagFolder.
    ''' </summary>
    Sub code_answer(ByVal sFileName As String, ByVal sFileFolder As String)
        If (excel.Checked = True) Then
            If (encode.Checked = True) Then
                ' For excel the real suffix is passed, so the coded name swaps its last letter for
                ' an underscore, as "xlsx" becomes "xls_".
                Dim suffix As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                EnCoderFiles("EXA", suffix, sFileFolder, sFileName, TagFolder.Text, False)
            Else
                ' An earlier decoded file of the same name is removed first.
                If File.Exists(TagFolder.Text + sFileName.Replace("xls_", "xlsx")) Then
                    File.Delete(TagFolder.Text + sFileName.Replace("xls_", "xlsx"))
                End If
                DeCoderFiles("EXA", "xls_", "xlsx", sFileFolder, sFileName, TagFolder.Text, False)

            End If
        End If
        If (word.Checked = True) Then
            If (encode.Checked = True) Then
                Dim suffix As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                ' Word always passes "docx" as the extension to replace when naming the coded
                ' file.
                EnCoderFiles("WPA", "docx", sFileFolder, sFileName, TagFolder.Text, False)
            Else

                DeCoderFiles("WPA", "doc_", "docx", sFileFolder, sFileName, TagFolder.Text, False)

            End If
        End If
        If (ppt.Checked = True) Then
            If (encode.Checked = True) Then
                Dim suffix As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                ' Only pptx, potx and thmx are encoded; any other suffix produces no output.
                If suffix = "pptx" Then
                    EnCoderFiles("PPA", "pptx", sFileFolder, sFileName, TagFolder.Text, False)
                ElseIf suffix = "potx" Then
                    EnCoderFiles("PPA", "potx", sFileFolder, sFileName, TagFolder.Text, False)
                ElseIf suffix = "thmx" Then
                    EnCoderFiles("PPA", "thmx", sFileFolder, sFileName, TagFolder.Text, False)
                End If
            Else
                ' Decoding picks the restored extension from the coded suffix; anything other than
                ' pot_ or thm_ is treated as ppt_ and restored to pptx.
                Dim suffix As String = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
                If suffix = "pot_" Then
                    DeCoderFiles("PPA", "pot_", "potx", sFileFolder, sFileName, TagFolder.Text, False)
                ElseIf suffix = "thm_" Then
                    DeCoderFiles("PPA", "thm_", "thmx", sFileFolder, sFileName, TagFolder.Text, False)
                Else
                    DeCoderFiles("PPA", "ppt_", "pptx", sFileFolder, sFileName, TagFolder.Text, False)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes a copy of each input file in which every original byte is XORed with one random key
    ''' byte, and the key itself is stored as the second byte. DeCoderFiles reverses this layout. In
    ''' folder mode (allFile True), the inputs are the files in SrcFolder matching
    ''' prefix*.extension.
    ''' </summary>
    Public Sub EnCoderFiles(ByVal FilnamePrefix As String, ByVal Extension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim Wordlist As String()
        Dim freader As FileStream
        Dim fwriter As FileStream
        Dim breader As BinaryReader
        Dim bwriter As BinaryWriter
        If (allFile) = False Then
            ' ReDim (1) makes two slots; only slot 0 is filled, and the Nothing in slot 1 stops
            ' the loop after one file.
            ReDim Wordlist(1)
            Wordlist(0) = SrcFolder + Sourcefile
        Else
            Wordlist = Directory.GetFiles(SrcFolder, FilnamePrefix + "*." + Extension)
        End If
        Dim Index As Integer = 0
        Dim key As Byte
        Dim secureByte As Byte
        For Index = 0 To Wordlist.Length - 1
            If Wordlist(Index) Is Nothing Then
                Exit For
            End If
            ' A fresh key is drawn for each file.
            Using rng As New RNGCryptoServiceProvider()
                Dim keyBuffer(0) As Byte
                rng.GetBytes(keyBuffer)
                ' Mod binds tighter than +, so the key is 3 plus the random byte mod 251. It
                ' ranges from 3 to 253 and is never 0; for example, a random 255 gives 3 + 4 = 7.
                key = CByte(3 + keyBuffer(0) Mod 251)
            End Using

            Dim FileRoot As String = Wordlist(Index).Replace(SrcFolder, "")
            ' The coded extension replaces the last character with an underscore, as "pptx"
            ' becomes "ppt_". The output keeps the input's name relative to SrcFolder, placed
            ' under TargetFolder.
            Dim eExtension As String = Extension.Substring(0, Extension.Length - 1) + "_"
            Dim CodingFile = TargetFolder + FileRoot.Replace("." + Extension, "." + eExtension)
            ' FileMode.CreateNew below throws if the file already exists, hence the delete first.
            If File.Exists(CodingFile) Then
                File.Delete((CodingFile))
            End If

            freader = New FileStream(Wordlist(Index), FileMode.Open,
            FileAccess.Read)
            breader = New BinaryReader(freader)
            fwriter = New FileStream(CodingFile,
            FileMode.CreateNew)
            bwriter = New BinaryWriter(fwriter)


            breader.BaseStream.Position = 0
            Dim i = 0
            Try
                ' i counts output bytes. Position 1 receives the key without consuming input, and
                ' every other position gets the next input byte XOR key. With key 0x10 and input
                ' 0x41 0x42, the output is 0x51 0x10 0x52. The loop ends only when ReadByte throws
                ' EndOfStreamException, so an empty input yields an empty file with no key.
                While (True)
                    If i = 1 Then

                        bwriter.Write(key)
                    Else

                        secureByte = CByte(breader.ReadByte() Xor key)
                        bwriter.Write(secureByte)
                    End If
                    i += 1
                End While

            Catch Ex As EndOfStreamException

            Finally
                ' Closing the reader and writer in Finally also closes their FileStreams, whether
                ' the loop ended at end of file or another exception propagates.
                breader.Close()
                bwriter.Close()
            End Try

        Next Index
        ' One message is shown per call, after all listed files.
        MessageBox.Show("OK")
    End Sub
    ''' <summary>
    ''' Reverses EnCoderFiles: byte 0 XOR byte 1 restores the first original byte, and every byte
    ''' after the key is XORed with the key byte. In folder mode, the inputs are files in SrcFolder
    ''' matching prefix*.eExtension, and outputs take dExtension.
    ''' </summary>
    Public Sub DeCoderFiles(ByVal FilnamePrefix As String, ByVal eExtension As String, ByVal dExtension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim Wordlist As String()
        Dim freader As FileStream
        Dim fwriter As FileStream
        Dim breader As BinaryReader
        Dim bwriter As BinaryWriter
        If (allFile) = False Then
            ' Same two-slot array as EnCoderFiles; the empty second slot ends the loop.
            ReDim Wordlist(1)
            Wordlist(0) = SrcFolder + Sourcefile
        Else
            Wordlist = Directory.GetFiles(SrcFolder, FilnamePrefix + "*." + eExtension)
        End If
        Dim Index As Integer = 0
        Dim key1 As Byte
        Dim key2 As Byte
        Dim secureByte As Byte

        For Index = 0 To Wordlist.Length - 1
            If Wordlist(Index) Is Nothing Then
                Exit For
            End If
            Dim FileRoot As String = Wordlist(Index).Replace(SrcFolder, "")
            Dim dCodingFile = TargetFolder + FileRoot.Replace("." + eExtension, "." + dExtension)
            freader = New FileStream(Wordlist(Index), FileMode.Open,
            FileAccess.Read)
            breader = New BinaryReader(freader)
            ' FileMode.Create overwrites any existing output.
            fwriter = New FileStream(dCodingFile, FileMode.Create)

            bwriter = New BinaryWriter(fwriter)


            breader.BaseStream.Position = 0
            Try
                ' With coded bytes 0x51 0x10 0x52, key2 is 0x10 and the first output byte is 0x51
                ' XOR 0x10 = 0x41, then 0x52 XOR 0x10 = 0x42. An input shorter than two bytes hits
                ' EndOfStreamException before anything is written.
                key1 = breader.ReadByte()
                key2 = breader.ReadByte()
                bwriter.Write(CByte(key1 Xor key2))
                While (True)
                    secureByte = CByte(breader.ReadByte() Xor key2)
                    bwriter.Write(secureByte)
                End While

            Catch Ex As EndOfStreamException

            Finally
                breader.Close()
                bwriter.Close()
            End Try

        Next Index
        MessageBox.Show("OK")
    End Sub

    ''' <summary>
    ''' Scoring run: validates the four fields and saves them. For the checked type, it reads the
    ''' comma-separated answer file list from the scoring file (txtAnsFile1) and turns each name
    ''' into its coded form. It then confirms that every coded file exists beside txtAnsFile before
    ''' scoring.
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

        ' Fields are saved only after all four are non-empty.
        write_score_log()
        Cursor.Current = Cursors.WaitCursor
        Dim files() As String = Nothing
        Dim all As String = ""
        Dim af As String = ""
        Dim sourcefiles As String = ""
        Dim index As Integer = -1

        If ex2013.Checked = True Then
            af = txtAnsFile1.Text

            pg = New progress
            ' The progress form's three buttons stay disabled until scoring succeeds, when they
            ' are enabled below.
            pg.b1.Enabled = False
            pg.b2.Enabled = False
            pg.b3.Enabled = False
            pg.lab.Text = "本次評分題號：Excel 2016商務 第 " + num.Text + "  題"
            Try
                ' Clearing dt is wrapped so that an error there does not stop the run.
                pg.dt.Clear()
            Catch ex As Exception

            End Try


            pg.Show()
            ' set_data returns a row index, which the follow-up call passes back so the same row
            ' is updated with the result.
            index = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            If Not File.Exists(af) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", index, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", index, False)
            End If


            Dim anwp As BRIRARIX_rsa.anw = New BRIRARIX_rsa.anw()
            anwp.SrcFile = af
            ' The files property returns the answer's file names separated by commas. sourcefiles
            ' keeps the original extensions for the submission side, while all holds the coded
            ' names; for example, "Q1.xlsx,Q1b.xlsx" becomes "Q1.xls_,Q1b.xls_".
            sourcefiles = anwp.files
            all = sourcefiles.Replace("xlsx", "xls_")
            files = all.Split(","c)

        End If
        If ppt2013.Checked = True Then
            af = txtAnsFile1.Text
            pg = New progress
            pg.b1.Enabled = False
            pg.b2.Enabled = False
            pg.b3.Enabled = False
            pg.lab.Text = "本次評分題號：powerPoint 2016商務 第 " + num.Text + "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try


            pg.Show()
            index = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            If Not File.Exists(af) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", index, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", index, False)
            End If

            Dim anwp As BRIRARIX_rsa.anw = New BRIRARIX_rsa.anw()
            anwp.SrcFile = af
            sourcefiles = anwp.files
            all = sourcefiles.Replace("pptx", "ppt_")
            all = all.Replace("potx", "pot_")
            all = all.Replace("thmx", "thm_")
            files = all.Split(","c)
        End If
        If wd2013.Checked = True Then
            af = txtAnsFile1.Text
            pg = New progress
            ' Unlike the other two branches, this one leaves the progress buttons enabled
            ' throughout.
            pg.lab.Text = "本次評分題號：Word 2016商務 第 " + num.Text + "  題"
            Try
                pg.dt.Clear()
            Catch ex As Exception

            End Try
            pg.Show()
            index = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
            ' A scoring file name containing "-1." is reduced to its base name, so "Q5-1.ans" is
            ' looked up as "Q5.ans".
            af = af.Replace("-1.", ".")
            If Not File.Exists(af) Then
                pg.set_data("檢查核分檔是否存在", "核分檔不存在", index, False)
                Exit Sub
            Else
                pg.set_data("檢查核分檔是否存在", "完成", index, False)
            End If
            Dim anwp As BRIRARIX_rsa.anw = New BRIRARIX_rsa.anw()
            anwp.SrcFile = af
            sourcefiles = anwp.files
            all = sourcefiles.Replace("docx", "doc_")
            files = all.Split(","c)
        End If

        ' Every coded answer file must sit in the same folder as txtAnsFile; the first missing one
        ' stops the run, with its row marked in the progress form.
        For i As Integer = 0 To files.Length - 1
            Dim ff As FileInfo = New FileInfo(txtAnsFile.Text)
            Dim rp = ff.Directory.FullName
            index = pg.set_data("檢查標準答案檔是否存在", "開始檢查", 0, True)
            If Not File.Exists(rp + "\" + files(i)) Then

                pg.set_data("檢查核分檔是否存在", "標準答案檔不存在", index, False)
                Exit Sub
            End If
        Next
        pg.set_data("檢查核分檔是否存在", "完成", index, False)
        Dim objWriter As StreamWriter = Nothing
        Dim rpath As String = ""
        ' The result folder is joined to "score.txt" by plain concatenation, so it needs the
        ' trailing backslash that Button1_Click supplies.
        rpath = txtScoreFile.Text
        If ex2013.Checked = True Then
            Dim rf As BRIRARIXScore.CSFEXCEL2021 = Nothing
            Try
                pg.root = rpath
                objWriter = New StreamWriter(rpath + "score.txt")
                objWriter.WriteLine("本次評分題號：Excel 2013 第 " + num.Text + "  題")
                objWriter.WriteLine("評分日期:" + Date.Now.ToString("yyyy/MM/dd"))
                ' The scorer gets student paths from txtScoreFile's folder with the
                ' original-extension list, and answer paths from txtAnsFile's folder with the
                ' coded list. It also gets the scoring file and the progress table for its
                ' messages. outputStr, eScore and Score are read only after execScore.
                rf = New BRIRARIXScore.CSFEXCEL2021
                rf.AppPath = Application.StartupPath + "\"
                rf.sXlsxPath = New FileInfo(txtScoreFile.Text).Directory.FullName
                rf.aXlsxPath = New FileInfo(txtAnsFile.Text).Directory.FullName

                rf.sXlsxFile = sourcefiles
                rf.aXlsxFile = all
                rf.ansFile = af
                rf.msg_dt = pg.dt
                rf.execScore()
                objWriter.WriteLine(rf.outputStr)
                objWriter.WriteLine("本題原始配分:" + CStr(rf.eScore) + "，實得總分為" + CStr(rf.Score))
                objWriter.Close()
                rf.Close()
                rf = Nothing

                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True
                ' Invokes the progress form's Button6 handler once scoring has finished and
                ' score.txt is closed.
                pg.Button6_Click(Me, New System.EventArgs())
                Cursor.Current = Cursors.Default

            Catch Ex As Exception
                ' On failure, the scorer and writer are closed if they were created, and the
                ' message and stack trace are shown; score.txt may be left partly written.
                Cursor.Current = Cursors.Default
                If rf IsNot Nothing Then
                    rf.Close()
                End If
                MessageBox.Show(Ex.Message)
                MessageBox.Show(Ex.StackTrace)
                If objWriter IsNot Nothing Then
                    objWriter.Close()
                End If
            End Try

        End If
        If ppt2013.Checked = True Then
            ' Same sequence as the spreadsheet branch, with the CSFPPT2021 scorer and its Pptx
            ' properties.
            Dim rf As BRIRARIXScore.CSFPPT2021 = Nothing
            Try
                pg.root = rpath
                objWriter = New StreamWriter(rpath + "score.txt")
                objWriter.WriteLine("本次評分題號：PowerPoint 2013 第 " + num.Text + "  題")
                objWriter.WriteLine("評分日期:" + Date.Now.ToString("yyyy/MM/dd"))
                rf = New BRIRARIXScore.CSFPPT2021
                rf.AppPath = Application.StartupPath + "\"
                rf.sPptxPath = New FileInfo(txtScoreFile.Text).Directory.FullName
                rf.aPptxPath = New FileInfo(txtAnsFile.Text).Directory.FullName

                rf.sPptxFile = sourcefiles
                rf.aPptxFile = all
                rf.ansFile = af
                rf.msg_dt = pg.dt
                rf.execScore()
                objWriter.WriteLine(rf.outputStr)
                objWriter.WriteLine("本題原始配分:" + CStr(rf.eScore) + "，實得總分為" + CStr(rf.Score))
                objWriter.Close()
                rf.Close()
                rf = Nothing
                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True
                pg.Button6_Click(Me, New System.EventArgs())

                Cursor.Current = Cursors.Default
            Catch Ex As Exception
                Cursor.Current = Cursors.Default
                If rf IsNot Nothing Then
                    rf.Close()
                End If
                MessageBox.Show(Ex.Message)
                MessageBox.Show(Ex.StackTrace)
                If objWriter IsNot Nothing Then
                    objWriter.Close()
                End If
            End Try
        End If
        If wd2013.Checked = True Then
            ' Same sequence with the CSFWORD2021 scorer; af here is the scoring file name after
            ' the "-1." reduction above.
            Dim rf As BRIRARIXScore.CSFWORD2021 = Nothing
            Try
                pg.root = rpath

                objWriter = New StreamWriter(rpath + "score.txt")
                objWriter.WriteLine("本次評分題號：Word 2016 第 " + num.Text + "  題")
                objWriter.WriteLine("評分日期:" + Date.Now.ToString("yyyy/MM/dd"))
                rf = New BRIRARIXScore.CSFWORD2021
                rf.AppPath = Application.StartupPath + "\"
                rf.sDocxPath = New FileInfo(txtScoreFile.Text).Directory.FullName
                rf.aDocxPath = New FileInfo(txtAnsFile.Text).Directory.FullName
                rf.sDocxFile = sourcefiles
                rf.aDocxFile = all
                rf.ansFile = af
                rf.msg_dt = pg.dt
                rf.execScore()
                objWriter.WriteLine(rf.outputStr)
                objWriter.WriteLine("本題原始配分:" + CStr(rf.eScore) + "，實得總分為" + CStr(rf.Score))

                objWriter.Close()
                rf.Close()
                rf = Nothing
                pg.lab.Text += "，評分完成"
                pg.b1.Enabled = True
                pg.b2.Enabled = True
                pg.b3.Enabled = True
                pg.Button6_Click(Me, New System.EventArgs())
                Cursor.Current = Cursors.Default
            Catch Ex As Exception
                Cursor.Current = Cursors.Default
                If rf IsNot Nothing Then
                    rf.Close()
                End If
                MessageBox.Show(Ex.Message)
                MessageBox.Show(Ex.StackTrace)
                If objWriter IsNot Nothing Then
                    objWriter.Close()
                End If
            End Try
        End If

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        ' Dialogs start from the startup folder.
        Directory.SetCurrentDirectory(Application.StartupPath)
        Dim ff As New OpenFileDialog()
        If (ex2013.Checked = True) Then
            ff.Filter = "(*.xls_)|*.xls_"
        End If
        If (wd2013.Checked = True) Then
            ff.Filter = "(*.doc_)|*.doc_"
        End If
        If (ppt2013.Checked = True) Then
            ff.Filter = "(*.ppt_)|*.ppt_"
        End If

        ' Choosing a coded answer file also fills the scoring file path by replacing the coded
        ' extension with "ans", so "Q3.doc_" gives "Q3.ans". Replace acts on every occurrence in
        ' the full path.
        If ff.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            If ff.FileName <> "" Then
                txtAnsFile.Text = ff.FileName
                If ex2013.Checked = True Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("xls_", "ans")
                End If
                If wd2013.Checked = True Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("doc_", "ans")
                End If
                If ppt2013.Checked = True Then
                    txtAnsFile1.Text = txtAnsFile.Text.Replace("ppt_", "ans")
                End If
            End If
        End If
    End Sub
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Directory.SetCurrentDirectory(Application.StartupPath)
        Dim ff As New OpenFileDialog()
        If ff.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            If ff.FileName <> "" Then
                ' Sets the scoring file directly, overriding the name derived in Button5_Click.
                txtAnsFile1.Text = ff.FileName

            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Directory.SetCurrentDirectory(Application.StartupPath)
        Dim ff As New FolderBrowserDialog()
        If ff.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            If ff.SelectedPath <> "" Then
                ' The trailing backslash is required because Button6_Click appends "score.txt" to
                ' this path.
                txtScoreFile.Text = ff.SelectedPath + "\"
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
    ''' Each of these four handlers clears both paths when its option becomes checked. btnExec_Click
    ''' then refuses to run until a file is picked again, under the dialog filter that matches the
    ''' new options.
    ''' </summary>
    Private Sub decode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles decode.CheckedChanged
        If (decode.Checked = True) Then
            SrcFile.Text = ""
            TagFolder.Text = ""
        End If
    End Sub

    Private Sub encode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles encode.CheckedChanged
        If (encode.Checked = True) Then
            SrcFile.Text = ""
            TagFolder.Text = ""
        End If
    End Sub

    Private Sub anw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles anw.CheckedChanged
        If (anw.Checked = True) Then
            SrcFile.Text = ""
            TagFolder.Text = ""
        End If
    End Sub


    Private Sub answer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles answer.CheckedChanged
        If (answer.Checked = True) Then
            SrcFile.Text = ""
            TagFolder.Text = ""
        End If
    End Sub


    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' Opens the file_version form modally.
        Dim frm As New file_version()
        frm.ShowDialog()

    End Sub

    Private Sub TabPage1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage1.Click

    End Sub

    ''' <summary>
    ''' Empty; the type options are read only when Button5_Click, Button6_Click or write_score_log
    ''' run.
    ''' </summary>
    Private Sub wd2013_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles wd2013.CheckedChanged

    End Sub

    Private Sub ex2013_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ex2013.CheckedChanged

    End Sub
End Class
