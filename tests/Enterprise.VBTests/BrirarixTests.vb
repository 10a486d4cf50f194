Imports System.IO
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports A = DocumentFormat.OpenXml.Drawing
Imports P = DocumentFormat.OpenXml.Presentation
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports X = DocumentFormat.OpenXml.Spreadsheet
Imports Xunit

' Windows Forms are driven in the test process: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>BRIRARIX.exe (005) scoring Office 2021 answers from its command line; the Form2 screens of LANNOVEX (003) and BRIRARIX.</summary>
Public Class BrirarixTests
    ''' <summary>Key records by file prefix: the first item of each answer is right, the second only in the key's own file.</summary>
    Private Shared ReadOnly Records As New Dictionary(Of String, String()) From {
        {"EX", {"1|1|3|1|1|Sheet1|A1|cell|Value", "1|2|5|1|1|Sheet1|B2|cell|Formula"}},
        {"WP", {"1|1|1|1|WPA01.docx|字型|1|Bold", "1|2|1|1|WPA01.docx|字型|1|Size"}},
        {"PP", {"1|1|4|1|1|文字方塊|Sales|Name", "1|2|2|1|1|文字方塊|Sales|Rotation"}},
        {"AC", {"1|1|3|1|1|Score|field|Grade|Size"}}}

    ''' <summary>
    ''' Each call gives a fresh folder, so one test's copied programs, keys and logs never meet
    ''' another's.
    ''' </summary>
    Private Shared Function NewDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "brx_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Runs a handler that ends with message boxes, closing each as it opens (a timer on this thread).</summary>
    Private Shared Sub CloseBoxes(ByVal handler As Action)
        ' This is a Windows Forms timer, so it ticks on this thread while the handler's modal
        ' boxes pump messages. Without it, the first box would block the test forever.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   ' Boxes are matched by type name. ToList copies the matches
                                   ' first, because closing a form changes Application.OpenForms
                                   ' while the loop runs.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(b) b.GetType().Name = "MessageBoxForm").ToList()
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            handler()
        End Using
    End Sub

    ''' <summary>
    ''' Writes a minimal answer file for the extension. key True gives the key's version and False
    ''' the student's. The two differ in one item: B2's formula, the font size (28 against 24) or
    ''' the shape's rotation (45 degrees against 0). Any other extension, such as accdb, writes
    ''' nothing.
    ''' </summary>
    Private Shared Sub Make(ByVal file As String, ByVal key As Boolean)
        Select Case Path.GetExtension(file)
            Case ".xlsx"
                Using doc = SpreadsheetDocument.Create(file, SpreadsheetDocumentType.Workbook)
                    Dim wb = doc.AddWorkbookPart()
                    wb.Workbook = New X.Workbook()
                    Dim ws = wb.AddNewPart(Of WorksheetPart)()
                    ' A1 holds the inline text "Total" in both versions. B2 caches the value 3
                    ' either way, so only the formula text tells the versions apart.
                    ws.Worksheet = New X.Worksheet(New X.SheetData(
                        New X.Row(New X.Cell With {.CellReference = "A1", .DataType = X.CellValues.InlineString, .InlineString = New X.InlineString(New X.Text("Total"))}) With {.RowIndex = 1},
                        New X.Row(New X.Cell With {.CellReference = "B2", .CellFormula = New X.CellFormula(If(key, "SUM(1,2)", "1+2")), .CellValue = New X.CellValue("3")}) With {.RowIndex = 2}))
                    wb.Workbook.AppendChild(New X.Sheets(New X.Sheet With {.Name = "Sheet1", .SheetId = 1, .Id = wb.GetIdOfPart(ws)}))
                End Using
            Case ".docx"
                Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
                    doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(
                        New W.RunProperties(New W.Bold(), New W.FontSize With {.Val = If(key, "28", "24")}), New W.Text("Annual report")))))
                End Using
            ' A .potx gets the same presentation content as a .pptx, only under the template's
            ' extension.
            Case ".pptx", ".potx"
                Using doc = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
                    Dim pres = doc.AddPresentationPart()
                    Dim slide = pres.AddNewPart(Of SlidePart)()
                    ' Rotation is counted in 60000ths of a degree, so the key's 45 is stored as
                    ' 2700000.
                    slide.Slide = New P.Slide(New P.CommonSlideData(New P.ShapeTree(
                        New P.NonVisualGroupShapeProperties(New P.NonVisualDrawingProperties With {.Id = 1, .Name = ""}, New P.NonVisualGroupShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                        New P.GroupShapeProperties(),
                        New P.Shape(New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties With {.Id = 2, .Name = "Title 1"}, New P.NonVisualShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                                    New P.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = 914400, .Cy = 914400}) With {.Rotation = If(key, 45, 0) * 60000}),
                                    New P.TextBody(New A.BodyProperties(), New A.Paragraph(New A.Run(New A.Text("Sales"))))))))
                    ' The slide id starts at 256, the lowest the presentation format allows.
                    pres.Presentation = New P.Presentation(New P.SlideIdList(New P.SlideId With {.Id = 256, .RelationshipId = pres.GetIdOfPart(slide)}))
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' In root: the key folder ans/XX0101 (XXA01.ans made through rsa, the answer copy through 005's Form2 encoder)
    ''' and the student folder stu/XX2021 with the candidate's answer. Returns both folders.
    ''' </summary>
    Private Shared Function Exam(ByVal root As String, ByVal prefix As String, ByVal ext As String) As String()
        Dim ansDir As String = Path.Combine(root, "ans", prefix & "0101"), stuDir As String = Path.Combine(root, "stu", prefix & "2021")
        Directory.CreateDirectory(ansDir)
        Directory.CreateDirectory(stuDir)
        Dim name As String = prefix & "A01." & ext
        ' The plain key's first row is the answer file's name, as its file list, followed by the
        ' prefix's records. Mode 1 codes it into XXA01.ans in the key folder and must report
        ' exec_code 1.
        File.WriteAllLines(Path.Combine(root, "key.anw"), {name}.Concat(Records(prefix)))
        Assert.Equal(1, New BRIRARIX_rsa.anw(1, Path.Combine(root, "key.anw"), Path.Combine(ansDir, prefix & "A01.ans"), "").exec_code)
        ' Access gets no answer files, only the key, so in the Access case the program finds
        ' nothing to score.
        If ext <> "accdb" Then
            Make(Path.Combine(root, name), True)
            ' EnCoderFiles writes the coded answer copy (EXA01.xls_ for Excel, as the later tests
            ' use it) into the key folder. It ends with message boxes, so it runs inside
            ' CloseBoxes. Both folders are passed with a trailing "/".
            CloseBoxes(Sub() Call New BRIRARIX.Form2().EnCoderFiles("", ext, root & "/", name, ansDir & "/", False))
            ' The student's copy is made after encoding and differs from the key in its one item.
            Make(Path.Combine(stuDir, name), False)
        End If
        Return {ansDir, stuDir}
    End Function

    Private Shared Function Find(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        ' Searches child controls at every depth and takes the first match. A name that isn't
        ' there throws IndexOutOfRangeException.
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Excel is 3 of 8 points. PowerPoint is 4 of 6, with Name right and Rotation wrong. Access
    ''' writes the ScoreControl() message to tmpDebug.Log and leaves STD_Score empty.
    ''' </summary>
    <Theory>
    <InlineData("N", "EXCEL", "EX", "xlsx", "stu/EX2021/Score.txt", "本題原始配分:8，實得總分為3", "SELECT FinalScore FROM STD_Score", "3")>
    <InlineData("Y", "WORD", "WP", "docx", "T3OAScore.Log", "本題原始配分:2，實得總分為1，經配分調整後實得總分為38", "SELECT Score FROM OAANS", "38")>
    <InlineData("N", "POWERPOINT", "PP", "pptx", "stu/PP2021/Score.txt", "本題原始配分:6，實得總分為4", "SELECT FinalScore FROM STD_Score", "4")>
    <InlineData("N", "ACCESS", "AC", "accdb", "tmpDebug.Log", "系統訊息:ScoreControl()", "SELECT COUNT(*) FROM STD_Score", "0")>
    Public Sub CommandLine_ScoresExcelWordPowerPoint_AccessIsLoggedNotScored(ByVal mode As String, ByVal subject As String, ByVal prefix As String, ByVal ext As String,
                                                                            ByVal log As String, ByVal expected As String, ByVal sql As String, ByVal value As String)
        Dim root As String = NewDir()
        ' The program runs from its own copy in root, beside its libraries, XML files and both
        ' databases. Its results therefore land in root's TQCscore.mdb and Temp/ans.mdb.
        For Each f As String In {"BRIRARIX.exe", "BrameTo.dll", "rsa.dll", "progress.dll", "Jet.dll", "Microsoft.Office.Interop.dll",
                                 "DocumentFormat.OpenXml.dll", "txt_err.xml", "txt_data.xml", "item_exel.xml", "TQCscore.mdb", "Temp/ans.mdb"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, f)))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(root, f))
        Next
        Dim dirs As String() = Exam(root, prefix, ext)
        ' mode|ID|name|subject|class|lib no (Y)|key folder|student folder|lib name (N) or full score (Y)|class or exam place|seat
        Dim cmd As String = String.Join("|", mode, "A123456789", "Tester", subject, "C01", "101", dirs(0).Replace("/", "\"), dirs(1).Replace("/", "\"),
                                        If(mode = "Y", "75", "101"), "1234567", "110000001")
        ' The whole command is passed as one quoted argument. This works because these folders
        ' hold no spaces.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(root, "BRIRARIX.exe") & """ """ & cmd & """") With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(120000), "BRIRARIX.exe did not finish")
        End Using

        Assert.Contains(expected, File.ReadAllText(Path.Combine(root, log), Text.Encoding.Default))
        ' Mode Y stores its score in Temp/ans.mdb's OAANS and mode N in TQCscore.mdb's STD_Score.
        ' The Theory's sql picks the table and column.
        Using cn As New Jet.JetConnection("Data Source=" & Path.Combine(root, If(mode = "Y", "Temp/ans.mdb", "TQCscore.mdb")))
            cn.Open()
            Dim c = cn.CreateCommand()
            c.CommandText = sql
            Assert.Equal(value, Convert.ToString(c.ExecuteScalar()))
        End Using
    End Sub

    <Theory>
    <InlineData(GetType(LANNOVEX.Form2))>
    <InlineData(GetType(BRIRARIX.Form2))>
    Public Sub Form2_ScoresOneAnswer_KeepsItsFields_AndTheProgressButtonsOpenTheScoreFileAndTheLog(ByVal form2 As Type)
        Dim root As String = NewDir()
        Dim dirs As String() = Exam(root, "EX", "xlsx")
        ' This machine's opener, xdg-open, played by a script that notes what it is asked to open.
        File.WriteAllText(Path.Combine(root, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & root & "/opened""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(root, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", root & ":" & Environment.GetEnvironmentVariable("PATH"))

        Dim f As Form = CType(Activator.CreateInstance(form2), Form)
        f.Show()
        ' ex2013 is the radio button the test picks for the Excel subject.
        Find(Of RadioButton)(f, "ex2013").Checked = True
        Find(Of TextBox)(f, "num").Text = "101"
        ' txtAnsFile is the coded answer copy and txtAnsFile1 the coded key, both in the key
        ' folder.
        Find(Of TextBox)(f, "txtAnsFile").Text = Path.Combine(dirs(0), "EXA01.xls_")
        Find(Of TextBox)(f, "txtAnsFile1").Text = Path.Combine(dirs(0), "EXA01.ans")
        Find(Of TextBox)(f, "txtScoreFile").Text = dirs(1) & "\"   ' as its folder picker ends it
        ' Button6 scores the answer, and the boxes it ends with are closed as they open.
        CloseBoxes(Sub() Find(Of Button)(f, "Button6").PerformClick())

        Assert.Contains("本題原始配分:8，實得總分為3", File.ReadAllText(Path.Combine(dirs(1), "score.txt")))
        ' This is the progress window the scoring left open, the latest one if there are several.
        Dim pg As progress = Application.OpenForms.OfType(Of progress)().Last()
        ' b1 and b2 hand score.txt and wolog.log to the opener, which runs apart from the test.
        ' The loop waits up to 50 × 100 ms, five seconds, for the log's path to show up.
        pg.b1.PerformClick()
        pg.b2.PerformClick()
        Dim opened As String = Path.Combine(root, "opened")
        For i As Integer = 1 To 50
            If File.Exists(opened) AndAlso File.ReadAllText(opened).Contains("wolog.log") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The student folder was typed with a trailing "\", yet the path expected here is that
        ' folder plus "/score.txt".
        Assert.Contains(dirs(1) & "/score.txt" & vbLf, File.ReadAllText(opened))
        Assert.Contains(Path.Combine(Application.StartupPath, "wolog.log") & vbLf, File.ReadAllText(opened))
        ' The next Form2 starts with the fields of the last scoring (belvifen_score.txt).
        Dim again As Form = CType(Activator.CreateInstance(form2), Form)
        again.Show()
        Assert.Equal(Path.Combine(dirs(0), "EXA01.ans"), Find(Of TextBox)(again, "txtAnsFile1").Text)
        ' Closing all three windows keeps them out of Application.OpenForms, which CloseBoxes and
        ' the progress lookup of later tests search.
        For Each w As Form In {pg, f, again}
            w.Close()
        Next
    End Sub

    <Theory>
    <InlineData(GetType(LANNOVEX.Form2))>
    <InlineData(GetType(BRIRARIX.Form2))>
    Public Sub Form2_EncodesThenDecodes_AnAnswerCopyAndAKey_BackToTheOriginalBytes(ByVal form2 As Type)
        Dim root As String = NewDir()
        Dim enc As String = Path.Combine(root, "enc"), dec As String = Path.Combine(root, "dec")
        Directory.CreateDirectory(enc)
        Directory.CreateDirectory(dec)
        ' Uses 300 bytes running 0 to 255 and on, so the round trip is checked on every byte value
        ' rather than on a real workbook.
        File.WriteAllBytes(Path.Combine(root, "EXA01.xlsx"), Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray())
        ' The key has one record, and its file list names the workbook.
        File.WriteAllText(Path.Combine(root, "EXA01.anw"), "EXA01.xlsx" & vbLf & Records("EX")(0) & vbLf)

        Dim f As Form = CType(Activator.CreateInstance(form2), Form)
        f.Show()
        ' The second tab holds the encoder and decoder.
        Find(Of TabControl)(f, "tab").SelectedIndex = 1
        Find(Of RadioButton)(f, "excel").Checked = True
        ' Each step takes the previous step's output. The workbook is coded to EXA01.xls_ in enc
        ' and decoded into dec under its own name. The key goes from .anw to .ans and back in the
        ' same way.
        For Each s As String() In {({"answer", "encode", root, "EXA01.xlsx", enc}), ({"answer", "decode", enc, "EXA01.xls_", dec}),
                                   ({"anw", "encode", root, "EXA01.anw", enc}), ({"anw", "decode", enc, "EXA01.ans", dec})}
            Find(Of RadioButton)(f, s(0)).Checked = True
            Find(Of RadioButton)(f, s(1)).Checked = True
            Find(Of TextBox)(f, "SrcFile").Text = Path.Combine(s(2), s(3))
            ' The target folder is given with a trailing "/", as in the scoring test.
            Find(Of TextBox)(f, "TagFolder").Text = s(4) & "/"
            CloseBoxes(Sub() Find(Of Button)(f, "btnExec").PerformClick())
        Next
        f.Close()

        For Each name As String In {"EXA01.xlsx", "EXA01.anw"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(root, name)), File.ReadAllBytes(Path.Combine(dec, name)))
        Next
        ' The coded copy differs from the source, and the coded key doesn't contain the sheet
        ' name. Both show that coding took place rather than a plain copy.
        Assert.NotEqual(File.ReadAllBytes(Path.Combine(root, "EXA01.xlsx")), File.ReadAllBytes(Path.Combine(enc, "EXA01.xls_")))
        Assert.DoesNotContain("Sheet1", File.ReadAllText(Path.Combine(enc, "EXA01.ans")))
    End Sub

    ''' <summary>Runs a copy of BRIRARIX.exe in root with "N|ID|name|subject|class|101|key folder|student folder|101|class" (\ paths), split at its spaces: given whole, a field with spaces reaches Command() in quotes.</summary>
    Private Shared Sub RunBrirarix(ByVal root As String, ByVal subject As String, ByVal keyFolder As String, ByVal stuFolder As String)
        For Each f As String In {"BRIRARIX.exe", "BrameTo.dll", "rsa.dll", "progress.dll", "Jet.dll", "Microsoft.Office.Interop.dll",
                                 "DocumentFormat.OpenXml.dll", "txt_err.xml", "txt_data.xml", "item_exel.xml", "TQCscore.mdb", "Temp/ans.mdb"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, f)))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(root, f))
        Next
        Dim cmd As String = String.Join("|", "N", "A123456789", "Tester", subject, "C01", "101", keyFolder.Replace("/", "\"), stuFolder.Replace("/", "\"), "101", "ClassA")
        ' Each space closes and reopens a single-quoted word, so a field with spaces reaches the
        ' program in pieces rather than wrapped in quotes.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(root, "BRIRARIX.exe") & """ '" & cmd.Replace(" ", "' '") & "'") With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' A hung run is killed, and a nonzero exit code fails the test as well, so a crash
            ' counts the same as a timeout.
            If Not p.WaitForExit(120000) Then p.Kill()
            Assert.True(p.HasExited AndAlso p.ExitCode = 0, "BRIRARIX.exe did not finish")
        End Using
    End Sub

    ''' <summary>
    ''' A key listing only a .potx is scored as a .pptx key would be: Name earns 4 points and
    ''' Rotation misses 2. "\ " adds a backslash and a space to the key folder.
    ''' </summary>
    <Theory>
    <InlineData("POWERPOINT", "PP", "potx", "", "本題原始配分:6，實得總分為4")>
    <InlineData("EXCEL", "EX", "xlsx", "\ ", "本題原始配分:8，實得總分為3")>
    Public Sub CommandLine_ScoresAKeyListingOnlyATemplate_AndAKeyFolderGivenWithSpaces(ByVal subject As String, ByVal prefix As String, ByVal ext As String,
                                                                                      ByVal keyEnd As String, ByVal expected As String)
        Dim root As String = NewDir()
        Dim dirs As String() = Exam(root, prefix, ext)
        RunBrirarix(root, subject, dirs(0) & keyEnd, dirs(1))
        Assert.Contains(expected, File.ReadAllText(Path.Combine(dirs(1), "Score.txt"), Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub CommandLine_AMissingAnswerCopy_IsLogged_AndNothingIsScoredOrSaved()
        Dim root As String = NewDir()
        Dim dirs As String() = Exam(root, "EX", "xlsx")
        ' Without the coded answer copy, the program writes the missing-answer message to
        ' tmpDebug.Log and writes no Score.txt.
        File.Delete(Path.Combine(dirs(0), "EXA01.xls_"))
        RunBrirarix(root, "EXCEL", dirs(0), dirs(1))
        Assert.Contains("標準答案檔不存在", File.ReadAllText(Path.Combine(root, "tmpDebug.Log"), Text.Encoding.Default))
        Assert.False(File.Exists(Path.Combine(dirs(1), "Score.txt")))
    End Sub

    <Theory>
    <InlineData(GetType(LANNOVEX.Form2))>
    <InlineData(GetType(BRIRARIX.Form2))>
    Public Sub Form2_DecodesATemplateCopyTwiceIntoTheSameFolder_BackToTheTemplate(ByVal form2 As Type)
        Dim root As String = NewDir()
        Dim enc As String = Path.Combine(root, "enc"), dec As String = Path.Combine(root, "dec")
        Directory.CreateDirectory(enc)
        Directory.CreateDirectory(dec)
        ' These are the same template bytes as in the encode test, under a .potx name.
        File.WriteAllBytes(Path.Combine(root, "PPA01.potx"), Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray())

        Dim f As Form = CType(Activator.CreateInstance(form2), Form)
        f.Show()
        Find(Of TabControl)(f, "tab").SelectedIndex = 1
        Find(Of RadioButton)(f, "ppt").Checked = True
        Find(Of RadioButton)(f, "answer").Checked = True
        ' The copy is decoded twice into the same folder. After the second run, dec/PPA01.potx
        ' must still equal the template byte for byte.
        For Each s As String() In {({"encode", Path.Combine(root, "PPA01.potx"), enc}), ({"decode", Path.Combine(enc, "PPA01.pot_"), dec}),
                                   ({"decode", Path.Combine(enc, "PPA01.pot_"), dec})}
            Find(Of RadioButton)(f, s(0)).Checked = True
            Find(Of TextBox)(f, "SrcFile").Text = s(1)
            Find(Of TextBox)(f, "TagFolder").Text = s(2) & "/"
            CloseBoxes(Sub() Find(Of Button)(f, "btnExec").PerformClick())
        Next
        f.Close()

        Assert.Equal(File.ReadAllBytes(Path.Combine(root, "PPA01.potx")), File.ReadAllBytes(Path.Combine(dec, "PPA01.potx")))
    End Sub
End Class
