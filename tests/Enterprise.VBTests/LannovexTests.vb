Imports System.IO
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports A = DocumentFormat.OpenXml.Drawing
Imports P = DocumentFormat.OpenXml.Presentation
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports X = DocumentFormat.OpenXml.Spreadsheet
Imports XDR = DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports Xunit

''' <summary>LANNOVEX.exe (003) scoring Office 2016 answers through BrameTo (004) from its command line.</summary>
Public Class LannovexTests
    ''' <summary>A copy of the program's folder, with an answer folder (key, answer copy) and a student folder.</summary>
    Private Class Job
        ''' <summary>
        ''' Dir is a fresh temporary copy of the program, and AnsDir and StuDir lie under its ans
        ''' and stu folders, named by the constructor's two arguments.
        ''' </summary>
        Public ReadOnly Dir, AnsDir, StuDir As String

        Public Sub New(ByVal ansFolder As String, ByVal stuFolder As String)
            ' A new GUID in "N" form gives every test its own folder, so runs never see each
            ' other's keys, logs or databases.
            Dir = Path.Combine(Path.GetTempPath(), "lnx_" & Guid.NewGuid().ToString("N"))
            ' Each name is copied from the test's output folder, which must therefore hold all of
            ' them; "Temp/ans.mdb" is the only one in a subfolder.
            For Each f As String In {"LANNOVEX.exe", "BrameTo.dll", "rsa.dll", "progress.dll", "Jet.dll", "Microsoft.Office.Interop.dll",
                                     "DocumentFormat.OpenXml.dll", "txt_err.xml", "txt_data.xml", "item_exel.xml", "TQCscore.mdb", "Temp/ans.mdb"}
                ' The parent folder is created first because File.Copy throws when the target
                ' folder does not exist; this matters only for Temp/ans.mdb, since the others go
                ' straight into Dir.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Dir, f)))
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(Dir, f))
            Next
            ' Example: New Job("EX101", "EX2016") gives Dir/ans/EX101 and Dir/stu/EX2016, which
            ' Run later passes as the key and student folders.
            AnsDir = Path.Combine(Dir, "ans", ansFolder)
            StuDir = Path.Combine(Dir, "stu", stuFolder)
            Directory.CreateDirectory(AnsDir)
            Directory.CreateDirectory(StuDir)
        End Sub

        ''' <summary>The key encoded through rsa, and each answer file it lists (in AnsDir) encoded through Module1.EnCoderFiles.</summary>
        Public Sub Key(ByVal name As String, ByVal answerFile As String, ByVal ParamArray records() As String)
            ' The key source is written to Dir, not AnsDir, so only the encoded .ans file lands in
            ' the answer folder.
            Dim anw As String = Path.Combine(Dir, name & ".anw")
            ' Line one of the key lists the answer files, comma-separated, and each following line
            ' is one pipe-separated scoring record. Across the tests the third field is the
            ' record's points, e.g. 3 and 5 sum to the 8 the first test expects.
            File.WriteAllLines(anw, New String() {answerFile}.Concat(records))
            ' The encoder must report exec_code 1, or the test stops here before any answer file
            ' is encoded.
            Assert.Equal(1, New LANNOVEX_rsa.anw(1, anw, Path.Combine(AnsDir, name & ".ans"), "").exec_code)
            ' The encoder ends with a message box; a timer on this thread closes it.
            Using t As New Timer With {.Interval = 100}
                ' A Windows Forms timer ticks only while this thread pumps messages, which happens
                ' inside the modal box, so the handler runs while EnCoderFiles is still waiting.
                AddHandler t.Tick, Sub()
                                       ' ToList copies the open forms first, since closing a form
                                       ' changes Application.OpenForms during the loop.
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           f.Close()
                                       Next
                                   End Sub
                t.Start()
                ' Each comma-separated name is encoded in turn. Names must carry an extension,
                ' because Substring(1) drops the dot and throws on an empty extension.
                For Each f As String In answerFile.Split(","c)
                    LANNOVEX.Module1.EnCoderFiles("", Path.GetExtension(f).Substring(1), AnsDir & "/", f, AnsDir & "/", False)
                    ' Deleting the plain file after encoding leaves only encoded output in AnsDir;
                    ' the answer-copy test then removes that output too.
                    File.Delete(Path.Combine(AnsDir, f))
                Next
            End Using
        End Sub

        ''' <summary>Runs LANNOVEX.exe with "mode|ID|name|subject|class|lib no|key folder|student folder|f8|f9|exam no" (\ paths).</summary>
        Public Sub Run(ByVal mode As String, ByVal subject As String, ByVal f5 As String, ByVal f8 As String, ByVal f9 As String, Optional ByVal f10 As String = "")
            ' The program takes Windows-style paths, so every slash becomes a backslash.
            Dim win As Func(Of String, String) = Function(p) p.Replace("/", "\")
            ' ID, name and class are fixed, so the asserted database rows can check A123456789.
            ' The student folder gets a trailing backslash and the key folder does not. Example:
            ' Run("N", "EXCEL2016", "", "101", "ClassA") yields
            ' N|A123456789|Tester|EXCEL2016|C01||, then the two folders, then 101|ClassA| with an
            ' empty last field.
            Dim cmd As String = String.Join("|", mode, "A123456789", "Tester", subject, "C01", f5, win(AnsDir), win(StuDir) & "\", f8, f9, f10)
            ' The whole command is one quoted argument, so the pipes reach the program intact. The
            ' working folder is Dir, where the tests later look for logs and databases.
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Dir, "LANNOVEX.exe") & """ """ & cmd & """") With {.UseShellExecute = False, .WorkingDirectory = Dir}
            ' MONO_IOMAP=all lets Mono resolve backslash paths and mismatched letter case against
            ' the file system.
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p As Process = Process.Start(info)
                ' The wait is at most 120000 ms, two minutes. The exit code is not checked, so
                ' each test judges the run only by the files it leaves.
                If Not p.WaitForExit(120000) Then
                    ' The process is killed before throwing, so none outlives the failed test.
                    p.Kill()
                    Throw New TimeoutException("LANNOVEX.exe did not finish")
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Reads every row of a query into a detached DataTable that callers can index after the
        ''' connection closes; db is relative to Dir, e.g. "TQCscore.mdb" or "Temp/ans.mdb".
        ''' </summary>
        Public Function Rows(ByVal db As String, ByVal sql As String) As DataTable
            Using cn As New Jet.JetConnection("Data Source=" & Path.Combine(Dir, db))
                cn.Open()
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = sql
                Dim t As New DataTable
                ' Load consumes the whole reader before the Using block closes the connection.
                t.Load(cmd.ExecuteReader())
                Return t
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Builds a one-sheet workbook: A1 holds a1 as inline text, and B2 holds b2Formula with b2 as
    ''' its cached value. The default "3" fits both SUM(1,2) and 1+2, so tests can differ in formula
    ''' text alone or, as the tolerance test does with "3.4", in value alone.
    ''' </summary>
    Private Shared Sub MakeXlsx(ByVal file As String, ByVal a1 As String, ByVal b2Formula As String, Optional ByVal b2 As String = "3")
        Using doc = SpreadsheetDocument.Create(file, SpreadsheetDocumentType.Workbook)
            Dim wb = doc.AddWorkbookPart()
            wb.Workbook = New X.Workbook()
            Dim ws = wb.AddNewPart(Of WorksheetPart)()
            ' The formula text is stored without a leading "=", as the spreadsheet format
            ' requires.
            ws.Worksheet = New X.Worksheet(New X.SheetData(
                New X.Row(New X.Cell With {.CellReference = "A1", .DataType = X.CellValues.InlineString, .InlineString = New X.InlineString(New X.Text(a1))}) With {.RowIndex = 1},
                New X.Row(New X.Cell With {.CellReference = "B2", .CellFormula = New X.CellFormula(b2Formula), .CellValue = New X.CellValue(b2)}) With {.RowIndex = 2}))
            ' The sheet list is appended after the worksheet part exists, because its Id is that
            ' part's relationship id.
            wb.Workbook.AppendChild(New X.Sheets(New X.Sheet With {.Name = "Sheet1", .SheetId = 1, .Id = wb.GetIdOfPart(ws)}))
        End Using
    End Sub

    ''' <summary>Adds to the first sheet a picture whose corners both lie in the cell at 0-based column and row.</summary>
    Private Shared Sub AddPicture(ByVal file As String, ByVal col As Integer, ByVal row As Integer)
        Using doc = SpreadsheetDocument.Open(file, True)
            ' Builds a from- or to-marker. Both get the same column and row with zero offsets, so
            ' the picture's two corners fall into one cell; for example, column 1 and row 1 give
            ' B2.
            Dim marker = Function(m As OpenXmlCompositeElement) As OpenXmlCompositeElement
                             m.Append(New XDR.ColumnId(col.ToString()), New XDR.ColumnOffset("0"), New XDR.RowId(row.ToString()), New XDR.RowOffset("0"))
                             Return m
                         End Function
            ' The drawing part is added to the first worksheet only.
            doc.WorkbookPart.WorksheetParts.First().AddNewPart(Of DrawingsPart)().WorksheetDrawing = New XDR.WorksheetDrawing(New XDR.TwoCellAnchor(
                marker(New XDR.FromMarker()), marker(New XDR.ToMarker()),
                New XDR.Picture(New XDR.NonVisualPictureProperties(New XDR.NonVisualDrawingProperties With {.Id = 2, .Name = "Picture 1"}, New XDR.NonVisualPictureDrawingProperties()),
                                New XDR.BlipFill(), New XDR.ShapeProperties()), New XDR.ClientData()))
        End Using
    End Sub

    ''' <summary>
    ''' Writes one paragraph, "Annual report", whose run is bold or not and sized in half-points:
    ''' "28" is 14 pt and "24" is 12 pt.
    ''' </summary>
    Private Shared Sub MakeDocx(ByVal file As String, ByVal bold As Boolean, ByVal halfPoints As String)
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            ' OnOffValue(False) writes an explicit not-bold setting rather than leaving Bold out.
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(
                New W.RunProperties(New W.Bold With {.Val = New OnOffValue(bold)}, New W.FontSize With {.Val = halfPoints}), New W.Text("Annual report")))))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a one-slide presentation holding one titled shape whose rotation is given in whole
    ''' degrees.
    ''' </summary>
    Private Shared Sub MakePptx(ByVal file As String, ByVal rotation As Integer, ByVal title As String)
        Using doc = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
            Dim pres = doc.AddPresentationPart()
            Dim slide = pres.AddNewPart(Of SlidePart)()
            ' The group shape properties come first in the shape tree, as PresentationML requires,
            ' with id 1 for the tree and 2 for the title shape.
            slide.Slide = New P.Slide(New P.CommonSlideData(New P.ShapeTree(
                New P.NonVisualGroupShapeProperties(New P.NonVisualDrawingProperties With {.Id = 1, .Name = ""}, New P.NonVisualGroupShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                New P.GroupShapeProperties(),
                New P.Shape(New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties With {.Id = 2, .Name = "Title 1"}, New P.NonVisualShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                            New P.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = 914400, .Cy = 914400}) With {.Rotation = rotation * 60000}),
                            New P.TextBody(New A.BodyProperties(), New A.Paragraph(New A.Run(New A.Text(title))))))))
            ' 256 is the lowest slide id PresentationML allows, and the relationship id ties the
            ' list to the slide part made above.
            pres.Presentation = New P.Presentation(New P.SlideIdList(New P.SlideId With {.Id = 256, .RelationshipId = pres.GetIdOfPart(slide)}))
        End Using
    End Sub

    ''' <summary>
    ''' Runs the sqlite3 command line on file, creating it if needed, and waits so the database
    ''' exists before the key is encoded or the program runs.
    ''' </summary>
    Private Shared Sub Sqlite(ByVal file As String, ByVal sql As String)
        ' Quotes wrap both arguments so paths and SQL with spaces stay one argument each.
        Using p As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & file & """ """ & sql & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub Excel_N_RightAnswersEarnTheirPoints_WrongOnes0()
        ' Record one compares A1's value for 3 points, and record two compares B2's formula for 5.
        ' The candidate keeps "Total" but writes 1+2 for SUM(1,2), so the result is 3 of 8 points.
        Dim job As New Job("EX101", "EX2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA01.xlsx"), "Total", "SUM(1,2)")
        job.Key("EXA01", "EXA01.xlsx",
                "1|1|3|1|1|Sheet1|A1|cell|Value",
                "1|2|5|1|1|Sheet1|B2|cell|Formula")
        MakeXlsx(Path.Combine(job.StuDir, "EXA01.xlsx"), "Total", "1+2")

        ' Mode N with an empty f5 passes "101" and "ClassA" as f8 and f9; the asserted FileNum is
        ' that 101.
        job.Run("N", "EXCEL2016", "", "101", "ClassA")

        ' Score.txt is read with Encoding.Default, the same decoding every test uses for the
        ' program's text output.
        Dim score As String = File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default)
        Assert.Contains("本題原始配分:8，實得總分為3", score)
        ' The first STD_Score row holds the subject with a space before the year as AP, plus the
        ' points.
        Dim row As DataRow = job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score").Rows(0)
        Assert.Equal({"EXCEL 2016", "101", "A123456789", "8", "3"}, {row("AP"), row("FileNum"), row("ID"), row("SourceScore"), row("FinalScore")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub Word_Y_ScalesThePointsToTheExamTotalRoundingHalfUp()
        ' Bold matches, but the key's size is 28 half-points against the candidate's 24, so the
        ' Bold record earns 1 point and the Size record 0.
        Dim job As New Job("WP101", "WP2016")
        MakeDocx(Path.Combine(job.AnsDir, "WPA01.docx"), True, "28")
        job.Key("WPA01", "WPA01.docx",
                "1|1|1|1|WPA01.docx|字型|1|Bold",
                "1|2|1|1|WPA01.docx|字型|1|Size")
        MakeDocx(Path.Combine(job.StuDir, "WPA01.docx"), True, "24")

        ' Mode Y passes f5 "101", 75 as the exam total, then 1234567 and 110000001, which reappear
        ' in OAANS as the place and exam numbers.
        job.Run("Y", "WORD2016", "101", "75", "1234567", "110000001")

        ' 1 of 2 points, scaled to 75: 37.5 rounds to 38.
        Dim log As String = File.ReadAllText(Path.Combine(job.Dir, "T3OAScore.Log"), System.Text.Encoding.Default)
        Assert.Contains("本題原始配分:2，實得總分為1，經配分調整後實得總分為38", log)
        ' Under Y, the test reads the result from T3OAScore.Log in Dir and from Temp/ans.mdb.
        Dim row As DataRow = job.Rows("Temp/ans.mdb", "SELECT * FROM OAANS").Rows(0)
        Assert.Equal({"1234567", "110000001", "A123456789", "101", "38", "Y"}, {row("ExamplaceNo"), row("ExamNo"), row("ID"), row("ExamID"), row("Score"), row("Status")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub PowerPoint_N_AZeroPointRecordIsAPrerequisiteOfTheNextScoredOne()
        Dim job As New Job("PP101", "PP2016")
        MakePptx(Path.Combine(job.AnsDir, "PPA01.pptx"), 45, "Sales")
        ' Points 0, 4 and 2 total 6, and the candidate's rotation of 0 against the key's 45 fails
        ' record 1.
        job.Key("PPA01", "PPA01.pptx",
                "1|1|0|1|1|文字方塊|Sales|Rotation",
                "1|2|4|1|1|文字方塊|Sales|Name",
                "1|3|2|1|1|文字方塊|Sales|Name")
        MakePptx(Path.Combine(job.StuDir, "PPA01.pptx"), 0, "Sales")

        job.Run("N", "POWERPOINT2016", "", "101", "ClassA")

        ' Record 2 is right but follows the failed 0-point record 1; record 3 follows a scored record.
        Dim score As String = File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default)
        Assert.Contains("本題原始配分:6，實得總分為2", score)
    End Sub

    <Fact>
    Public Sub PowerPoint_N_AKeyOfATemplateAloneIsScored()
        ' The same kind of one-record key, built on a .potx file with equal rotation and title,
        ' earns 2 of 2 points.
        Dim job As New Job("PP101", "PP2016")
        MakePptx(Path.Combine(job.AnsDir, "PPA01.potx"), 45, "Sales")
        job.Key("PPA01", "PPA01.potx", "1|1|2|1|1|文字方塊|Sales|Rotation")
        MakePptx(Path.Combine(job.StuDir, "PPA01.potx"), 45, "Sales")

        job.Run("N", "POWERPOINT2016", "", "101", "ClassA")

        Assert.Contains("本題原始配分:2，實得總分為2", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub PowerPoint_N_ATwoFileKeyComparesEachAnswerFileWithTheCandidatesOwn()
        Dim job As New Job("PP301", "PP2016")
        ' The two answer files differ in rotation and title, 45 with Sales and 30 with Costs, and
        ' the candidate's copies match each. The records name their file in a last field, so both
        ' pass for 2 plus 3 points.
        MakePptx(Path.Combine(job.AnsDir, "PP301-A.pptx"), 45, "Sales")
        MakePptx(Path.Combine(job.AnsDir, "PP301-B.pptx"), 30, "Costs")
        job.Key("PPA01", "PP301-A.pptx,PP301-B.pptx",
                "1|1|2|1|1|文字方塊|Sales|Rotation|PP301-A.pptx",
                "1|2|3|12|1|文字方塊|Costs|Rotation|PP301-B.pptx")
        MakePptx(Path.Combine(job.StuDir, "PP301-A.pptx"), 45, "Sales")
        MakePptx(Path.Combine(job.StuDir, "PP301-B.pptx"), 30, "Costs")

        job.Run("N", "POWERPOINT2016", "", "301", "ClassA")

        ' Four presentations are open: the answers are 1 and 2, the candidate's files 3 and 4.
        Assert.Contains("本題原始配分:5，實得總分為5", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Access_N_ComparesTheFieldsOfTheDatabases()
        Dim job As New Job("AC101", "AC2016")
        ' The key's Total is DOUBLE and the candidate's is TEXT(20), so the Type record loses its
        ' 2 points, while Grade's equal size keeps its 3.
        Sqlite(Path.Combine(job.AnsDir, "ACA01.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10), Total DOUBLE);")
        job.Key("ACA01", "ACA01.accdb",
                "1|1|3|1|1|Score|field|Grade|Size",
                "1|2|2|1|1|Score|field|Total|Type")
        Sqlite(Path.Combine(job.StuDir, "ACA01.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10), Total TEXT(20));")

        job.Run("N", "ACCESS2016", "", "101", "ClassA")

        Dim row As DataRow = job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score").Rows(0)
        Assert.Equal({"ACCESS 2016", "5", "3"}, {row("AP"), row("SourceScore"), row("FinalScore")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub Excel_CompareModes_2ContainsEveryPart_4WithinTheTolerance()
        Dim job As New Job("EX102", "EX2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA02.xlsx"), "Total", "SUM(1,2)")
        ' Record 1 passes on A1 "Total" for 2 points and record 2, "Sum", fails. B2's 3.4 is 0.4
        ' from the key's 3, inside 0.5 but not 0.1, so 4 points pass and 1 fails: 6 of 10.
        job.Key("EXA02", "EXA02.xlsx",
                "1|1|2|2|1|Sheet1|A1|cell|Value|tot^AL",
                "1|2|3|2|1|Sheet1|A1|cell|Value|Sum",
                "1|3|4|4|1|Sheet1|B2|cell|Value|0.5",
                "1|4|1|4|1|Sheet1|B2|cell|Value|0.1")
        MakeXlsx(Path.Combine(job.StuDir, "EXA02.xlsx"), "Total", "1+2", "3.4")

        job.Run("N", "EXCEL2016", "", "102", "ClassA")

        Assert.Contains("本題原始配分:10，實得總分為6", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub MO_ScoresEveryKeyOfTheFolderAndSavesTheSumOnce()
        ' Answer folder MO1 holds two keys. EX101 passes its A1 check for 3, but EX201 sees "Sum"
        ' against "Total" and loses 5, so 3 of 8 is saved as a single row under the whole-suite
        ' AP.
        Dim job As New Job("MO1", "MO2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EX101.xlsx"), "Total", "SUM(1,2)")
        job.Key("EX101", "EX101.xlsx", "1|1|3|1|1|Sheet1|A1|cell|Value")
        MakeXlsx(Path.Combine(job.AnsDir, "EX201.xlsx"), "Total", "SUM(1,2)")
        job.Key("EX201", "EX201.xlsx", "1|1|5|1|1|Sheet1|A1|cell|Value")
        MakeXlsx(Path.Combine(job.StuDir, "EX101.xlsx"), "Total", "1+2")
        MakeXlsx(Path.Combine(job.StuDir, "EX201.xlsx"), "Sum", "1+2")

        job.Run("N", "EXCEL2016", "", "101", "ClassA")

        Dim score As String = File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default)
        Assert.Contains("本題原始配分:8，實得總分為3", score)
        Dim rows As DataTable = job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal({"Microsoft Office 2016", "8", "3"}, {rows.Rows(0)("AP"), rows.Rows(0)("SourceScore"), rows.Rows(0)("FinalScore")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub AMissingKeyIsLoggedWithTheCommand()
        Dim job As New Job("EX101", "EX2016")

        ' No key was written, so the program finds nothing to score in AnsDir.
        job.Run("N", "EXCEL2016", "", "101", "ClassA")

        ' The daily log is named by today's date and repeats the command as received.
        Dim log As String = File.ReadAllText(Path.Combine(job.Dir, Date.Now.ToString("yyyyMMdd") & ".log"), System.Text.Encoding.Default)
        Assert.Contains("參考資料:N|A123456789|Tester|EXCEL2016", log)
        Assert.False(File.Exists(Path.Combine(job.StuDir, "Score.txt")))
    End Sub

    <Fact>
    Public Sub AMissingAnswerCopyIsLogged_AndNotScored()
        Dim job As New Job("EX101", "EX2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA01.xlsx"), "Total", "SUM(1,2)")
        job.Key("EXA01", "EXA01.xlsx", "1|1|3|1|1|Sheet1|A1|cell|Value")
        ' Removes the file named EXA01.xls_ that encoding left in AnsDir, so the key exists but
        ' its answer file does not.
        File.Delete(Path.Combine(job.AnsDir, "EXA01.xls_"))
        MakeXlsx(Path.Combine(job.StuDir, "EXA01.xlsx"), "Total", "1+2")

        job.Run("N", "EXCEL2016", "", "101", "ClassA")

        Assert.Contains("錯誤訊息:標準答案檔不存在", File.ReadAllText(Path.Combine(job.Dir, Date.Now.ToString("yyyyMMdd") & ".log"), System.Text.Encoding.Default))
        Assert.False(File.Exists(Path.Combine(job.StuDir, "Score.txt")))
        ' Besides the log entry, nothing reaches STD_Score.
        Assert.Equal(0, job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score").Rows.Count)
    End Sub

    <Fact>
    Public Sub Access_N_Mode26_TheSettingMustHoldTheExpectedValue()
        Dim job As New Job("AC102", "AC2016")
        ' Both records probe Grade's size, expecting 20 for 3 points and 10 for 2. The candidate's
        ' field is TEXT(10), so only the second passes: 2 of 5.
        Sqlite(Path.Combine(job.AnsDir, "ACA02.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(20));")
        job.Key("ACA02", "ACA02.accdb",
                "1|1|3|26|1|Score|field|Grade|Size|20",
                "1|2|2|26|1|Score|field|Grade|Size|10")
        Sqlite(Path.Combine(job.StuDir, "ACA02.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10));")

        job.Run("N", "ACCESS2016", "", "102", "ClassA")

        Assert.Contains("本題原始配分:5，實得總分為2", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Access_N_TheRecordsetOfAnEmptyTableCounts0Records()
        Dim job As New Job("AC103", "AC2016")
        ' Both databases get the same empty table, so the record count is 0 in each and the
        ' 3-point check passes.
        For Each db As String In {Path.Combine(job.AnsDir, "ACA03.accdb"), Path.Combine(job.StuDir, "ACA03.accdb")}
            Sqlite(db, "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10));")
        Next
        job.Key("ACA03", "ACA03.accdb", "1|1|3|1|2|Score|recordset||RecordCount")

        job.Run("N", "ACCESS2016", "", "103", "ClassA")

        Assert.Contains("本題原始配分:3，實得總分為3", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Access_N_Mode3_TheRowFoundMustBeTheOnlyOneOfItsKey()
        Dim job As New Job("AC104", "AC2016")
        ' The shared table has one row per name. The candidate adds a second row with the first
        ' name, so record 1 no longer finds a single match and loses 3, while record 2 keeps its
        ' 2.
        Dim table As String = "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Name TEXT(10), Grade TEXT(1)); INSERT INTO Score VALUES (1, 'Amy', 'A'), (2, 'Bob', 'B');"
        Sqlite(Path.Combine(job.AnsDir, "ACA04.accdb"), table)
        job.Key("ACA04", "ACA04.accdb",
                "1|1|3|3|1|Score|Name|Amy|Grade",
                "1|2|2|3|1|Score|Name|Bob|Grade")
        Sqlite(Path.Combine(job.StuDir, "ACA04.accdb"), table & " INSERT INTO Score VALUES (3, 'Amy', 'A');")

        job.Run("N", "ACCESS2016", "", "104", "ClassA")

        Assert.Contains("本題原始配分:5，實得總分為2", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Excel_N_ARangeReachingTwoLetterColumnsIsComparedCellByCell()
        Dim job As New Job("EX103", "EX2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA03.xlsx"), "Total", "SUM(1,2)")
        ' Both ranges cross from one-letter into two-letter columns, A1:AB2 and Z1:AA2, and the
        ' candidate's sheet matches, so 5 of 5.
        job.Key("EXA03", "EXA03.xlsx", "1|1|3|1|1|Sheet1|A1:AB2|cell|Value", "1|2|2|1|1|Sheet1|Z1:AA2|cell|Value")
        MakeXlsx(Path.Combine(job.StuDir, "EXA03.xlsx"), "Total", "1+2")

        job.Run("N", "EXCEL2016", "", "103", "ClassA")

        Assert.Contains("本題原始配分:5，實得總分為5", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    ''' <summary>
    ''' Each row gives two answer files and two records whose points total 8, once as 3 and 5 and
    ''' once as 3.5 and 4.5.
    ''' </summary>
    <Theory>
    <InlineData("EXCEL2016", "EXA01.xlsx", "EXB01.xlsx", "1|1|3|1|1|Sheet1|A1|cell|Value|EXA01.xlsx", "1|2|5|1|1|Sheet1|A1|cell|Value|EXB01.xlsx")>
    <InlineData("EXCEL2016", "EXA01.xlsx", "EXB01.xlsx", "1|1|3.5|1|1|Sheet1|A1|cell|Value|EXA01.xlsx", "1|2|4.5|1|1|Sheet1|A1|cell|Value|EXB01.xlsx")>
    <InlineData("POWERPOINT2016", "PPA01.pptx", "PPB01.pptx", "1|1|3|1|1|文字方塊|Sales|Rotation|PPA01.pptx", "1|2|5|1|1|文字方塊|Sales|Rotation|PPB01.pptx")>
    Public Sub ATwoFileKeyWhoseSecondFileIsMissingStillTotalsEveryRecord(ByVal subject As String, ByVal first As String, ByVal second As String, ByVal record1 As String, ByVal record2 As String)
        Dim job As New Job("MX101", "MX2016")
        ' The candidate gets only the first file, identical to the key's. The asserted 0 of 8
        ' shows that without the second file the first record's points are lost as well.
        For Each f As String In {Path.Combine(job.AnsDir, first), Path.Combine(job.AnsDir, second), Path.Combine(job.StuDir, first)}
            If subject = "EXCEL2016" Then MakeXlsx(f, "Total", "SUM(1,2)") Else MakePptx(f, 45, "Sales")
        Next
        job.Key("MXA01", first & "," & second, record1, record2)

        job.Run("N", subject, "", "101", "ClassA")

        Assert.Contains("本題原始配分:8，實得總分為0", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Word_N_Mode4_FindsTheKeyFilesTextInTheCandidatesFile()
        Dim job As New Job("WP101", "WP2016")
        MakeDocx(Path.Combine(job.AnsDir, "WPA01.docx"), True, "28")
        ' The record is worth 4 points and names part.txt. That file is written to AnsDir only
        ' after Key has run, so it stays plain and is not deleted by the encoding loop.
        job.Key("WPA01", "WPA01.docx", "1|1|4|4|WPA01.docx|part.txt|1|Name")
        ' A .docx is a zip, whose part names stand in it as plain text.
        File.WriteAllText(Path.Combine(job.AnsDir, "part.txt"), "word/document.xml")
        MakeDocx(Path.Combine(job.StuDir, "WPA01.docx"), True, "28")

        job.Run("N", "WORD2016", "", "101", "ClassA")

        Assert.Contains("本題原始配分:4，實得總分為4", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub PowerPoint_N_ARecordOfSevenFieldsIsScored()
        Dim job As New Job("PP102", "PP2016")
        MakePptx(Path.Combine(job.AnsDir, "PPA02.pptx"), 45, "Sales")
        ' The first record has only seven fields and names Costs, which no slide holds. Yet the
        ' asserted 5 of 5 counts its 2 points as earned alongside the Rotation record's 3.
        job.Key("PPA02", "PPA02.pptx", "1|1|2|10|1|文字方塊|Costs", "1|2|3|1|1|文字方塊|Sales|Rotation")
        MakePptx(Path.Combine(job.StuDir, "PPA02.pptx"), 45, "Sales")

        job.Run("N", "POWERPOINT2016", "", "102", "ClassA")

        Assert.Contains("本題原始配分:5，實得總分為5", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Excel_N_APictureCountsForTheCellItLiesIn()
        Dim job As New Job("EX104", "EX2016")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA04.xlsx"), "Total", "SUM(1,2)")
        ' Both records check for an image, B2 for 2 points and D4 for 3.
        job.Key("EXA04", "EXA04.xlsx", "1|1|2|3|1|Sheet1|B2|cell|has_image", "1|2|3|3|1|Sheet1|D4|cell|has_image")
        MakeXlsx(Path.Combine(job.StuDir, "EXA04.xlsx"), "Total", "1+2")
        ' Column 1, row 1 is B2, so only the 2-point record passes: 2 of 5.
        AddPicture(Path.Combine(job.StuDir, "EXA04.xlsx"), 1, 1)

        job.Run("N", "EXCEL2016", "", "104", "ClassA")

        ' B2 and D4 are both empty, so a check by the cells' values would find the picture in D4 too.
        Assert.Contains("本題原始配分:5，實得總分為2", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Access_N_ATwoFileKeyOpensEachDatabaseInTurn()
        Dim job As New Job("AC105", "AC2016")
        ' The answer and student folders both get the two databases with one identical schema.
        For Each db As String In {"ACA05-A.accdb", "ACA05-B.accdb"}
            Sqlite(Path.Combine(job.AnsDir, db), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10));")
            Sqlite(Path.Combine(job.StuDir, db), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10));")
        Next
        ' A single Type record over a two-file key; the asserted 3 of 3 shows it is met with both
        ' databases in place.
        job.Key("ACA05", "ACA05-A.accdb,ACA05-B.accdb", "1|1|3|1|1|Score|field|Grade|Type")

        job.Run("N", "ACCESS2016", "", "105", "ClassA")

        Assert.Contains("本題原始配分:3，實得總分為3", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub Access_N_Mode21_TheRecordsOfTheConditionAreProbed()
        Dim job As New Job("AC106", "AC2016")
        ' The key's only row has ID 1, and the candidate's table is empty.
        Sqlite(Path.Combine(job.AnsDir, "ACA06.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10)); INSERT INTO Score VALUES (1, 'A');")
        ' The record asks that Grade be B where ID=2, worth 2 points.
        job.Key("ACA06", "ACA06.accdb", "1|1|2|21|1|Score|ID=2|Grade|B")
        Sqlite(Path.Combine(job.StuDir, "ACA06.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10));")

        job.Run("N", "ACCESS2016", "", "106", "ClassA")

        ' No record has ID 2: the check fails and its points count in the total.
        Assert.Contains("本題原始配分:2，實得總分為0", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub
End Class
