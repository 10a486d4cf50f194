Imports System.Diagnostics
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports P = DocumentFormat.OpenXml.Presentation
Imports A = DocumentFormat.OpenXml.Drawing

' VALVILIX.exe (019) as its users start it: Module2.MAIN scores an answer made for the run against a key made
' with rsa/ and an answer copy in the XOR form that Module1.DecodeAnswer reads.
Public Class ValvilixRunTests
    ''' <summary>
    ''' Each test instance gets its own temporary folder, named with a fresh GUID, so runs do not
    ''' share the program copy, its databases or its logs.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "valvilix_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' A fresh copy of VALVILIX's output folder (no logs of earlier runs), its TQCscore.mdb and Temp\ans.mdb emptied.
        Dim output As String = AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "Enterprise.VBTests"), Path.Combine("019_VALVILIX", "src"))
        ' Files ending in .log or .txt are skipped, so the checks on T3Oascore.log, wolog.log or
        ' score.txt read only what this run writes.
        For Each file As String In Directory.GetFiles(output, "*", SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith(".log") AndAlso Not f.EndsWith(".txt"))
            ' The path relative to the output folder keeps subfolders such as Temp. Both
            ' separators are trimmed because a leading one would make Path.Combine treat the rest
            ' as rooted and drop _dir.
            Dim target As String = Path.Combine(_dir, file.Substring(output.Length).TrimStart("/"c, "\"c))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        ' Emptying both score tables lets the whole-table comparisons in the tests see only the
        ' rows this run adds.
        Rows("TQCscore.mdb", "delete from STD_Score")
        Rows("Temp/ans.mdb", "delete from OAANS")
        ' keys and cand are the key and candidate folders passed in each run's argument string;
        ' MakeKey writes into keys.
        Directory.CreateDirectory(Path.Combine(_dir, "keys"))
        Directory.CreateDirectory(Path.Combine(_dir, "cand"))
    End Sub

    ''' <summary>The key: the answer file list, then its records, encoded by rsa/; the answer copy beside it (comma lists for several files).</summary>
    Private Sub MakeKey(ByVal ans As String, ByVal answer As String, ByVal copy As String, ByVal ParamArray records As String())
        ' The plain key is written as key.anw in the test folder. Its first line joins the answer
        ' files' names without their folders, e.g. "WPA01.docx,WPA02.docx", and each record
        ' follows on its own line.
        Dim anw As String = Path.Combine(_dir, "key.anw")
        IO.File.WriteAllLines(anw, {String.Join(",", answer.Split(","c).Select(AddressOf Path.GetFileName))}.Concat(records).ToArray())
        ' The rsa/ encoder writes the encoded key into keys under the name ans. The test goes no
        ' further unless it reports exec_code 1.
        Assert.Equal(1, New BELVIFEN_rsa.anw(1, anw, Path.Combine(_dir, "keys", ans), "").exec_code)
        ' The n-th copy name goes with the n-th answer path, so answer must list at least as many
        ' files as copy does.
        For n As Integer = 0 To copy.Split(","c).Length - 1
            Dim b As Byte() = IO.File.ReadAllBytes(answer.Split(","c)(n))
            ' A VB array bound is its last index, so coded holds b.Length + 1 bytes, one more than
            ' the answer file. Each answer file must have at least one byte, since b(0) is read.
            Dim coded(b.Length) As Byte
            ' The first byte is XORed with 90 and a plain 90 byte is put after it; every later
            ' byte follows, XORed with 90. For the bytes {80, 75} the copy is {10, 90, 17}.
            coded(0) = b(0) Xor 90 : coded(1) = 90
            For i As Integer = 1 To b.Length - 1
                coded(i + 1) = b(i) Xor 90
            Next
            IO.File.WriteAllBytes(Path.Combine(_dir, "keys", copy.Split(","c)(n)), coded)
        Next
    End Sub

    ''' <summary>Runs VALVILIX.exe; with answerBoxes, a message box it shows is answered with Enter (xdotool).</summary>
    Private Sub Run(ByVal args As String, Optional ByVal answerBoxes As Boolean = False)
        ' Both the program path and the argument string are quoted. The pipe-separated arguments
        ' therefore reach the program as one argument, even when _dir holds spaces.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(_dir, "VALVILIX.exe") & """ """ & args & """") With {.UseShellExecute = False, .WorkingDirectory = _dir}
        ' MONO_IOMAP=all lets Mono resolve paths whose case or separators differ from the files on
        ' disk, as the Windows-style paths in the program expect.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' With answerBoxes set, Enter is sent once a second until the program exits; xdotool
            ' types into whichever window has focus. Without answerBoxes the loop body never runs.
            While answerBoxes AndAlso Not p.WaitForExit(1000)
                Process.Start("xdotool", "key Return").WaitForExit()
            End While
            ' The program gets 120 seconds; after the Enter loop it has already exited, so this
            ' returns at once. A hung program is killed, and the test fails with its arguments.
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("VALVILIX.exe " & args)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs sql against a database in the test folder and returns every row as text. Fields are
    ''' joined by "|" and each row ends with a line feed, e.g. "EP01|E001|A123|1|8|Y" &amp; vbLf.
    ''' Statements that return no rows, such as delete or create, give "".
    ''' </summary>
    Private Function Rows(ByVal db As String, ByVal sql As String) As String
        Using cn As New Jet.JetConnection("Data Source=" & Path.Combine(_dir, db))
            cn.Open()
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sql
            Using r = cmd.ExecuteReader()
                Dim text As String = ""
                While r.Read()
                    For i As Integer = 0 To r.FieldCount - 1
                        ' The invariant culture keeps numbers free of a local decimal separator,
                        ' so the expected strings hold on any machine.
                        text &= Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture) & If(i < r.FieldCount - 1, "|", vbLf)
                    Next
                End While
                Return text
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads a log or score file that the program wrote, by its path relative to the test folder.
    ''' </summary>
    Private Function Text(ByVal file As String) As String
        Return IO.File.ReadAllText(Path.Combine(_dir, file))
    End Function

    ''' <summary>A1 and A2 of Sheet1; with table, A1:A2 is a table of that style.</summary>
    Private Shared Sub Workbook(ByVal file As String, ByVal a1 As String, ByVal a2 As Double, Optional ByVal table As S.TableStyleInfo = Nothing)
        ' A1 is written as an inline string and A2 as a plain number cell, so the workbook needs
        ' no shared string table.
        Using doc = SpreadsheetDocument.Create(file, SpreadsheetDocumentType.Workbook)
            Dim wb = doc.AddWorkbookPart()
            wb.Workbook = New S.Workbook()
            Dim ws = wb.AddNewPart(Of WorksheetPart)()
            ws.Worksheet = New S.Worksheet(New S.SheetData(
                New S.Row(New S.Cell With {.CellReference = "A1", .DataType = S.CellValues.InlineString, .InlineString = New S.InlineString(New S.Text(a1))}) With {.RowIndex = 1UI},
                New S.Row(New S.Cell With {.CellReference = "A2", .CellValue = New S.CellValue(a2.ToString())}) With {.RowIndex = 2UI}))
            If table IsNot Nothing Then
                Dim tp = ws.AddNewPart(Of TableDefinitionPart)()
                ' The table's single column is named after A1's text, which is its header cell.
                ' Its style info is the caller's, so key and candidate can differ in the band
                ' flags alone.
                tp.Table = New S.Table(New S.TableColumns(New S.TableColumn With {.Id = 1UI, .Name = a1}) With {.Count = 1UI}, table) With {.Id = 1UI, .Name = "Table1", .DisplayName = "Table1", .Reference = "A1:A2"}
                ws.Worksheet.Append(New S.TableParts(New S.TablePart With {.Id = ws.GetIdOfPart(tp)}) With {.Count = 1UI})
            End If
            ' The sheet is bound to its worksheet part by the relationship id created when the
            ' part was added.
            wb.Workbook.AppendChild(New S.Sheets(New S.Sheet With {.Id = wb.GetIdOfPart(ws), .SheetId = 1UI, .Name = "Sheet1"}))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a one-paragraph Word document. Only the Orient attribute and the top margin vary
    ''' between calls; the page width and height are the same every time.
    ''' </summary>
    Private Shared Sub Document(ByVal file As String, ByVal landscape As Boolean, ByVal topMargin As Integer)
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text("Hello"))),
                New W.SectionProperties(New W.PageSize With {.Width = 16838UI, .Height = 11906UI, .Orient = If(landscape, W.PageOrientationValues.Landscape, W.PageOrientationValues.Portrait)},
                                        New W.PageMargin With {.Top = topMargin, .Bottom = 1440, .Left = 1800UI, .Right = 1800UI})))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a presentation with the given number of slides, each holding only the required group
    ''' shape properties in its shape tree.
    ''' </summary>
    Private Shared Sub Presentation(ByVal file As String, ByVal slides As Integer)
        Using doc = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
            Dim pp = doc.AddPresentationPart()
            pp.Presentation = New P.Presentation()
            Dim ids As New P.SlideIdList()
            For i As Integer = 1 To slides
                Dim sp = pp.AddNewPart(Of SlidePart)()
                sp.Slide = New P.Slide(New P.CommonSlideData(New P.ShapeTree(
                    New P.NonVisualGroupShapeProperties(New P.NonVisualDrawingProperties With {.Id = 1UI, .Name = ""}, New P.NonVisualGroupShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                    New P.GroupShapeProperties())))
                ' Slide ids start at 256, the lowest value PresentationML allows, so slide i gets
                ' 255 + i.
                ids.Append(New P.SlideId With {.Id = CUInt(255 + i), .RelationshipId = pp.GetIdOfPart(sp)})
            Next
            ' The slide id list must come before the slide size in the presentation element, so
            ' the three are appended in this order.
            pp.Presentation.Append(ids, New P.SlideSize With {.Cx = 9144000, .Cy = 6858000}, New P.NotesSize With {.Cx = 6858000, .Cy = 9144000})
        End Using
    End Sub

    <Fact>
    Public Sub Excel_Y_SavesTheScoreScaledToTheAllottedPoints()
        Workbook(Path.Combine(_dir, "EXA01.xlsx"), "Total", 5)
        MakeKey("EXA01.ans", Path.Combine(_dir, "EXA01.xlsx"), "EXA01.xls_", "標題錯誤|1|4|1|1|Sheet1|A1|儲存格|資料", "數值錯誤|2|6|1|1|Sheet1|A1:A2|儲存格|資料")
        ' The key has A2 = 5 and the candidate has 6. Record 1 (4 points) is right and record 2 (6
        ' points) is wrong: 4 of 10 points, scaled to the allotted 20, gives 8.
        Workbook(Path.Combine(_dir, "cand", "EXA01.xlsx"), "Total", 6)

        ' The sixth argument field is the item and the ninth is the allotted points. The folder
        ' paths carry trailing slashes.
        Run("Y|A123|Amy|Excel|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        Assert.Contains("第1題:設定正確，得4分", Text("T3Oascore.log"))
        Assert.Contains("第2題:數值錯誤", Text("T3Oascore.log"))
        Assert.Equal("EP01|E001|A123|1|8|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Y_WhenTheScoreCannotBeSavedARowWithScore0AndStatusNIsTried()
        Workbook(Path.Combine(_dir, "EXA01.xlsx"), "Total", 5)
        MakeKey("EXA01.ans", Path.Combine(_dir, "EXA01.xlsx"), "EXA01.xls_", "標題錯誤|1|4|1|1|Sheet1|A1|儲存格|資料")
        Workbook(Path.Combine(_dir, "cand", "EXA01.xlsx"), "Total", 5)
        ' The trigger aborts any insert whose Status is 'Y', so the normal save fails while a row
        ' with status N can still go in.
        Rows("Temp/ans.mdb", "CREATE TRIGGER busy BEFORE INSERT ON OAANS WHEN NEW.Status = 'Y' BEGIN SELECT RAISE(ABORT, 'database is locked'); END")

        ' answerBoxes dismisses the message box shown for the failed save, so the program can go
        ' on to its fallback row.
        Run("Y|A123|Amy|Excel|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001", True)

        Assert.Equal("EP01|E001|A123|1|0|N" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Word_CCU1_AZeroPointRecordThatFailsCostsTheNextRecordItsPoints()
        ' The key document is landscape and the candidate's is portrait, with the same top margin
        ' in both.
        Document(Path.Combine(_dir, "WPA01.docx"), True, 1440)
        ' Record 1 checks orientation for 0 points. Record 2 checks the top margin in mode 2 with
        ' a tolerance field of 1, for 5 points. Record 3 checks orientation again for 3 points.
        MakeKey("WPA01.ans", Path.Combine(_dir, "WPA01.docx"), "WPA01.doc_",
                "版面方向錯誤|1|0|1|WPA01.docx|版面設定||列印方向", "上邊界錯誤|2|5|2|WPA01.docx|版面設定||TopMargin|1", "方向錯誤|3|3|1|WPA01.docx|版面設定||列印方向")
        Document(Path.Combine(_dir, "cand", "WPA01.docx"), False, 1440)

        ' The CCU1 form of the arguments has its own field layout and writes cand/score.txt and a
        ' STD_Score row in TQCscore.mdb, not an OAANS row.
        Run("CCU1|A123|Amy|Word|1|1|" & _dir & "/keys/|" & _dir & "/cand/|F1|T1")

        ' Record 2 is right, but record 1 before it (0 points) is not: it scores nothing and tells record 1's message.
        Assert.Contains("第2題:版面方向錯誤", Text("cand/score.txt"))
        ' Record 3 fails on its own orientation mismatch, so no record earns points.
        Assert.Contains("第3題:方向錯誤", Text("cand/score.txt"))
        Assert.StartsWith("Word 2010|F1|A123|Amy|8|0|T1|", Rows("TQCscore.mdb", "select * from STD_Score"))
    End Sub

    <Theory>
    <InlineData("Word", "WPA0{0}.docx", "WPA0{0}.doc_", "方向錯誤|1|3|1|WPA01.docx|版面設定||列印方向")>
    <InlineData("PowerPoint", "PPA0{0}.pptx", "PPA0{0}.ppt_", "投影片數錯誤|1|5|1|1|投影片數||Count")>
    Public Sub AMissingSecondFileLeavesTheFirstInPlace(ByVal subject As String, ByVal file As String, ByVal copy As String, ByVal record As String)
        ' Both numbered files are built for the key, but only the first is placed in cand, so the
        ' candidate lacks the key's second file.
        For Each f In {String.Format(file, 1), String.Format(file, 2), "cand/" & String.Format(file, 1)}
            If subject = "Word" Then Document(Path.Combine(_dir, f), True, 1440) Else Presentation(Path.Combine(_dir, f), 3)
        Next
        ' Both answer paths and both copy names are passed as comma lists, e.g.
        ' WPA01.docx,WPA02.docx with WPA01.doc_,WPA02.doc_. The key's file line therefore names
        ' both files.
        MakeKey(Path.ChangeExtension(String.Format(file, 1), "ans"), Path.Combine(_dir, String.Format(file, 1)) & "," & Path.Combine(_dir, String.Format(file, 2)), String.Format(copy, 1) & "," & String.Format(copy, 2), record)

        Run("Y|A123|Amy|" & subject & "|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        Assert.Contains("找不到" & String.Format(file, 2) & "檔案，無法評分", Text("T3Oascore.log"))
        ' After the run, the first candidate file is still in cand under its own name.
        Assert.True(IO.File.Exists(Path.Combine(_dir, "cand", String.Format(file, 1))))
    End Sub

    <Theory>
    <InlineData("Word", "WPA01.docx", "WPA01.doc_", "方向錯誤|1|3|1|WPA01.docx|版面設定||列印方向", "上邊界錯誤|2|5|2|WPA01.docx|版面設定||TopMargin")>
    <InlineData("PowerPoint", "PPA01.pptx", "PPA01.ppt_", "投影片數錯誤|1|5|1|1|投影片數||Count", "投影片數錯誤|2|5|2|1|投影片數||Count")>
    Public Sub WhenARecordThrowsTheDebugLogKeepsTheRecordsBeforeIt(ByVal subject As String, ByVal file As String, ByVal copy As String, ByVal record1 As String, ByVal record2 As String)
        ' Key and candidate files are built the same way, so record 1 matches.
        For Each f In {file, "cand/" & file}
            If subject = "Word" Then Document(Path.Combine(_dir, f), True, 1440) Else Presentation(Path.Combine(_dir, f), 3)
        Next
        ' Record 2 is a mode-2 check without its tolerance field.
        MakeKey(Path.ChangeExtension(file, "ans"), Path.Combine(_dir, file), copy, record1, record2)

        ' answerBoxes dismisses the message box raised when record 2 throws, so the run can end.
        Run("Y|A123|Amy|" & subject & "|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001", True)

        ' wolog.log still holds record 1's line, which was written before record 2 threw.
        Assert.Contains("第1題:", Text("wolog.log"))
    End Sub

    <Fact>
    Public Sub PowerPoint_Y_ScoresTheSlideCount()
        Presentation(Path.Combine(_dir, "PPA01.pptx"), 3)
        MakeKey("PPA01.ans", Path.Combine(_dir, "PPA01.pptx"), "PPA01.ppt_", "投影片數錯誤|1|5|1|1|投影片數||Count")
        ' Both presentations have 3 slides, so the single 5-point record is right: 5 of 5, scaled
        ' to the allotted 10, gives 10.
        Presentation(Path.Combine(_dir, "cand", "PPA01.pptx"), 3)

        Run("Y|A123|Amy|PowerPoint|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|10|EP01|E001")

        Assert.Contains("第1題:設定正確，得5分", Text("T3Oascore.log"))
        Assert.Equal("EP01|E001|A123|1|10|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Access_Y_ComparesFieldTypes()
        ' Each database starts as an empty file, which the Jet connection then opens and fills
        ' with a Students table. Only the Score column's type differs: DOUBLE in the key, INTEGER
        ' for the candidate.
        For Each db In {Path.Combine(_dir, "ACA01.accdb"), Path.Combine(_dir, "cand", "ACA01.accdb")}
            IO.File.WriteAllBytes(db, {})
            Using cn As New Jet.JetConnection("Data Source=" & db)
                cn.Open()
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = "CREATE TABLE Students (ID INTEGER PRIMARY KEY, Name TEXT(50), Score " & If(db.Contains("cand"), "INTEGER", "DOUBLE") & ")"
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Record 1 checks Name's type, which is the same in both, for 4 points. Record 2 checks
        ' Score's type, which differs, for 6 points: 4 of 10, scaled to 20, gives 8.
        MakeKey("ACA01.ans", Path.Combine(_dir, "ACA01.accdb"), "ACA01.accd_", "欄位型態錯誤|1|4|1|1|Students|欄位|Name|Type", "分數欄位型態錯誤|2|6|1|1|Students|欄位|Score|Type")

        Run("Y|A123|Amy|Access|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        Assert.Contains("第1題:設定正確，得4分", Text("T3Oascore.log"))
        Assert.Contains("第2題:分數欄位型態錯誤", Text("T3Oascore.log"))
        Assert.Equal("EP01|E001|A123|1|8|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Access_Y_ATwoFileKeyOpensEachDatabaseInTurn()
        ' All four databases hold the same table, so the key's one record passes against each pair
        ' of files.
        For Each db In {"ACA01.accdb", "ACA02.accdb", "cand/ACA01.accdb", "cand/ACA02.accdb"}
            IO.File.WriteAllBytes(Path.Combine(_dir, db), {})
            Using cn As New Jet.JetConnection("Data Source=" & Path.Combine(_dir, db))
                cn.Open()
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = "CREATE TABLE Students (ID INTEGER PRIMARY KEY, Name TEXT(50))"
                cmd.ExecuteNonQuery()
            End Using
        Next
        MakeKey("ACA01.ans", Path.Combine(_dir, "ACA01.accdb") & "," & Path.Combine(_dir, "ACA02.accdb"), "ACA01.accd_,ACA02.accd_", "欄位型態錯誤|1|4|1|1|Students|欄位|Name|Type")

        Run("Y|A123|Amy|Access|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        ' Full marks: 4 of 4 points, scaled to the allotted 20.
        Assert.Equal("EP01|E001|A123|1|20|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Access_Y_Mode3_TheRowFoundMustBeTheOnlyOneOfItsKey()
        For Each db In {Path.Combine(_dir, "ACA01.accdb"), Path.Combine(_dir, "cand", "ACA01.accdb")}
            IO.File.WriteAllBytes(db, {})
            Using cn As New Jet.JetConnection("Data Source=" & db)
                cn.Open()
                Dim cmd = cn.CreateCommand()
                ' The candidate gets a third row that repeats Amy with the same score. Amy's name
                ' is then no longer unique there, while Bob's still is.
                cmd.CommandText = "CREATE TABLE Students (ID INTEGER PRIMARY KEY, Name TEXT(50), Score INTEGER); INSERT INTO Students VALUES (1, 'Amy', 90), (2, 'Bob', 80)" & If(db.Contains("cand"), ", (3, 'Amy', 90)", "")
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Both records are mode 3, found by Name with Score compared. Record 1 fails on the
        ' duplicate Amy even though her score matches.
        MakeKey("ACA01.ans", Path.Combine(_dir, "ACA01.accdb"), "ACA01.accd_", "Amy重複|1|4|3|1|Students|Name|Amy|Score", "Bob分數錯誤|2|6|3|1|Students|Name|Bob|Score")

        Run("Y|A123|Amy|Access|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        Assert.Contains("第1題:Amy重複", Text("T3Oascore.log"))
        Assert.Contains("第2題:設定正確，得6分", Text("T3Oascore.log"))
    End Sub

    <Fact>
    Public Sub Excel_Y_KeywordsDataInARangeTwoLetterColumnsAndTableBandsAreScored()
        ' bands builds a table style with banded columns always on and banded rows as given: off
        ' for the key, on for the candidate.
        Dim bands = Function(rows As Boolean) New S.TableStyleInfo With {.Name = "TableStyleMedium2", .ShowRowStripes = rows, .ShowColumnStripes = True}
        Workbook(Path.Combine(_dir, "EXA01.xlsx"), "Total", 5, bands(False))
        ' Four records worth 1 + 2 + 3 + 4 = 10 points; all of them right, scaled to the allotted
        ' 10, gives 10.
        MakeKey("EXA01.ans", Path.Combine(_dir, "EXA01.xlsx"), "EXA01.xls_",
                "關鍵字錯誤|1|1|2|1|Sheet1|A1|儲存格|資料|EXA01.xlsx|Total", "無資料|2|2|3|1|Sheet1|A1:A2|儲存格|有資料",
                "範圍錯誤|3|3|1|1|Sheet1|A1:AB2|儲存格|資料", "帶狀欄錯誤|4|4|1|1|Sheet1|1|table|帶狀欄")
        Workbook(Path.Combine(_dir, "cand", "EXA01.xlsx"), "Total", 5, bands(True))

        Run("Y|A123|Amy|Excel|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|10|EP01|E001")

        ' A single keyword, a number in a range, columns up to AB and banded columns (on in both; banded rows are not).
        For i As Integer = 1 To 4
            Assert.Contains("第" & i & "題:設定正確", Text("T3Oascore.log"))
        Next
        Assert.Equal("EP01|E001|A123|1|10|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    ''' <summary>One slide with a shape of the given name and alternative text "logo"; the slide master's title reads as PowerPoint's does.</summary>
    Private Shared Sub LogoSlide(ByVal file As String, ByVal name As String)
        Using doc = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
            Dim pp = doc.AddPresentationPart()
            pp.Presentation = New P.Presentation()
            pp.AddNewPart(Of SlideMasterPart)().SlideMaster = New P.SlideMaster(New P.CommonSlideData(New P.ShapeTree(
                New P.Shape(New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties With {.Id = 2UI, .Name = "Title 1"}, New P.NonVisualShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                            New P.ShapeProperties(), New P.TextBody(New A.BodyProperties(), New A.Paragraph(New A.Run(New A.Text("Click to edit Master title style"))))))))
            Dim sp = pp.AddNewPart(Of SlidePart)()
            ' The shape is 1270000 EMU square at the origin in both files, so key and candidate
            ' differ only in its name.
            sp.Slide = New P.Slide(New P.CommonSlideData(New P.ShapeTree(
                New P.Shape(New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties With {.Id = 2UI, .Name = name, .Description = "logo"}, New P.NonVisualShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                            New P.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = 1270000, .Cy = 1270000}))))))
            ' The presentation lists one slide, with id 256.
            pp.Presentation.Append(New P.SlideIdList(New P.SlideId With {.Id = 256UI, .RelationshipId = pp.GetIdOfPart(sp)}), New P.SlideSize With {.Cx = 9144000, .Cy = 6858000})
        End Using
    End Sub

    <Fact>
    Public Sub PowerPoint_Y_FindsMasterTextInAnyCaseAndChecksEachPictureEntryAndEveryFile()
        LogoSlide(Path.Combine(_dir, "PPA01.pptx"), "Logo")
        MakeKey("PPA01.ans", Path.Combine(_dir, "PPA01.pptx"), "PPA01.ppt_",
                "母片標題錯誤|1|5|1|-1|文字方塊,區域|Master title|資料", "圖片名稱錯誤|2|5|3|1|替代圖片|logo|寬度|名稱", "投影片圖檔錯誤|3|5|7|1|PPA01||")
        ' The key's shape is named Logo and the candidate's Picture 2, while both keep the
        ' description "logo".
        LogoSlide(Path.Combine(_dir, "cand", "PPA01.pptx"), "Picture 2")
        ' Each image file is a single byte. The key folder has Slide1 and Slide2 images, but the
        ' candidate's has only Slide1.
        For Each png As String In {"keys/PPA01/Slide1.PNG", "keys/PPA01/Slide2.PNG", "cand/PPA01/Slide1.PNG"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(_dir, png)))
            IO.File.WriteAllBytes(Path.Combine(_dir, png), {1})
        Next

        Run("Y|A123|Amy|PowerPoint|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|15|EP01|E001")

        ' The master title is searched by "Master title"; the picture has the right size but not the name; Slide2.PNG is missing.
        Assert.Contains("第1題:設定正確，得5分", Text("T3Oascore.log"))
        Assert.Contains("第2題:圖片名稱錯誤", Text("T3Oascore.log"))
        Assert.Contains("第3題:投影片圖檔錯誤", Text("T3Oascore.log"))
        ' Only record 1's 5 of 15 points are earned; scaled to the allotted 15, that stays 5.
        Assert.Equal("EP01|E001|A123|1|5|Y" & vbLf, Rows("Temp/ans.mdb", "select * from OAANS"))
    End Sub

    <Fact>
    Public Sub Y_TheLogNamesATwoDigitItemAsGiven()
        ' Item 12 in the arguments goes with the EXA12 key and files.
        Workbook(Path.Combine(_dir, "EXA12.xlsx"), "Total", 5)
        MakeKey("EXA12.ans", Path.Combine(_dir, "EXA12.xlsx"), "EXA12.xls_", "標題錯誤|1|4|1|1|Sheet1|A1|儲存格|資料")
        Workbook(Path.Combine(_dir, "cand", "EXA12.xlsx"), "Total", 5)

        Run("Y|A123|Amy|Excel|P1|12|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001")

        ' The log names the item with both digits, with a space on each side.
        Assert.Contains(" EXA12 ", Text("T3Oascore.log"))
    End Sub

    <Fact>
    Public Sub Y_WhenScoringThrowsTheLogKeepsWhatWasWritten()
        Workbook(Path.Combine(_dir, "EXA01.xlsx"), "Total", 5)
        MakeKey("EXA01.ans", Path.Combine(_dir, "EXA01.xlsx"), "EXA01.xls_", "標題錯誤|1|4|1|1|Sheet1|A1|儲存格|資料")
        ' The candidate's file is empty: opening it throws.
        IO.File.WriteAllBytes(Path.Combine(_dir, "cand", "EXA01.xlsx"), {})

        ' answerBoxes dismisses any message box shown after the failure, so the run can end.
        Run("Y|A123|Amy|Excel|P1|1|" & _dir & "/keys/|" & _dir & "/cand/|20|EP01|E001", True)

        ' The item's header line was written before the failure, and it survives in the log.
        Assert.Contains(" EXA01 ", Text("T3Oascore.log"))
        ' No score row is saved when scoring fails.
        Assert.Equal("", Rows("Temp/ans.mdb", "select * from OAANS"))
        ' The scorer was closed: it removed the copy it made of the candidate's file.
        Assert.False(IO.File.Exists(Path.Combine(_dir, "cand", "EXA01.abcd")))
    End Sub
End Class
