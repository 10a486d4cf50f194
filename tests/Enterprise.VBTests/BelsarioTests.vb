Imports System.IO
Imports Xunit

' BELSARIO.exe (020) scoring Office 2013 answers through VelteFen (002), on the same kind of job as LANNOVEX's.
Partial Public Class LannovexTests
    ''' <summary>
    ''' Copies the program and its library into the job folder and runs that copy under mono with an
    ''' eleven-field command line. The test fails if the run doesn't exit within two minutes.
    ''' </summary>
    Private Shared Sub RunBelsario(ByVal job As Job, ByVal mode As String, ByVal subject As String, ByVal f5 As String, ByVal f8 As String, ByVal f9 As String, Optional ByVal f10 As String = "", Optional ByVal keyEnd As String = "")
        For Each f As String In {"BELSARIO.exe", "VelteFen.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(job.Dir, f), True)
        Next
        ' keyEnd is added after the slashes are turned into backslashes. "\ " therefore gives a
        ' key folder ending in a backslash and a space. The student folder always ends in "\".
        Dim cmd As String = String.Join("|", mode, "A123456789", "Tester", subject, "C01", f5, job.AnsDir.Replace("/", "\") & keyEnd, job.StuDir.Replace("/", "\") & "\", f8, f9, f10)
        ' Split at its spaces (keyEnd): given whole, it reaches Command() in quotes.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(job.Dir, "BELSARIO.exe") & """ '" & cmd.Replace(" ", "' '") & "'") With {.UseShellExecute = False, .WorkingDirectory = job.Dir}
        ' With MONO_IOMAP=all, mono resolves the backslash paths and mismatched letter case
        ' against the real files.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("BELSARIO.exe did not finish")
            End If
        End Using
    End Sub

    <Fact>
    Public Sub Belsario_Excel_N_RightAnswersEarnTheirPoints_WrongOnes0()
        ' The key's points are 3 and 5, which makes 8. The student's B2 formula 1+2 is not the
        ' key's SUM(1,2), so only the 3 points for A1 are earned.
        Dim job As New Job("EX101", "EX2013")
        MakeXlsx(Path.Combine(job.AnsDir, "EXA01.xlsx"), "Total", "SUM(1,2)")
        job.Key("EXA01", "EXA01.xlsx",
                "1|1|3|1|1|Sheet1|A1|cell|Value",
                "1|2|5|1|1|Sheet1|B2|cell|Formula")
        MakeXlsx(Path.Combine(job.StuDir, "EXA01.xlsx"), "Total", "1+2")

        ' Mode N writes Score.txt into the student folder and a row into TQCscore.mdb's STD_Score,
        ' with f8 as the file number.
        RunBelsario(job, "N", "EXCEL2013", "", "101", "ClassA")

        Assert.Contains("本題原始配分:8，實得總分為3", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
        Dim row As DataRow = job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score").Rows(0)
        Assert.Equal({"EXCEL 2013", "101", "8", "3"}, {row("AP"), row("FileNum"), row("SourceScore"), row("FinalScore")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub Belsario_Word_Y_ScalesThePointsToTheExamTotal()
        ' The key's points are 1 and 3, which makes 4. Bold matches, but size 24 is not 28, so 1
        ' point is earned.
        Dim job As New Job("WP101", "WP2013")
        MakeDocx(Path.Combine(job.AnsDir, "WPA01.docx"), True, "28")
        job.Key("WPA01", "WPA01.docx",
                "1|1|1|1|WPA01.docx|字型|1|Bold",
                "1|2|3|1|WPA01.docx|字型|1|Size")
        MakeDocx(Path.Combine(job.StuDir, "WPA01.docx"), True, "24")

        ' Mode Y scales by the exam total 80 given in f8: 1 / 4 × 80 = 20. The score goes to
        ' Temp/ans.mdb's OAANS with the exam place (f9) and exam number (f10).
        RunBelsario(job, "Y", "WORD2013", "101", "80", "1234567", "110000001")

        Assert.Contains("本題原始配分:4，實得總分為1，經配分調整後實得總分為20", File.ReadAllText(Path.Combine(job.Dir, "T3OAScore.Log"), System.Text.Encoding.Default))
        Dim row As DataRow = job.Rows("Temp/ans.mdb", "SELECT * FROM OAANS").Rows(0)
        Assert.Equal({"1234567", "110000001", "101", "20", "Y"}, {row("ExamplaceNo"), row("ExamNo"), row("ExamID"), row("Score"), row("Status")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    <Fact>
    Public Sub Belsario_PowerPoint_Y_ScoresThroughCSFPPT2013()
        Dim job As New Job("PP101", "PP2013")
        MakePptx(Path.Combine(job.AnsDir, "PPA01.pptx"), 45, "Sales")
        ' Name matches. Rotation 30 against the key's 45 does not, so 3 of 5 points are earned,
        ' and scaling to 100 gives 60.
        job.Key("PPA01", "PPA01.pptx",
                "1|1|2|1|1|文字方塊|Sales|Rotation",
                "1|2|3|1|1|文字方塊|Sales|Name")
        MakePptx(Path.Combine(job.StuDir, "PPA01.pptx"), 30, "Sales")

        RunBelsario(job, "Y", "POWERPOINT2013", "101", "100", "1234567", "110000001")

        Assert.Contains("本題原始配分:5，實得總分為3，經配分調整後實得總分為60", File.ReadAllText(Path.Combine(job.Dir, "T3OAScore.Log"), System.Text.Encoding.Default))
        Assert.Equal("60", Convert.ToString(job.Rows("Temp/ans.mdb", "SELECT Score FROM OAANS").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Belsario_Access_N_ComparesTheFieldsOfTheDatabases()
        Dim job As New Job("AC101", "AC2013")
        Sqlite(Path.Combine(job.AnsDir, "ACA01.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10), Total DOUBLE);")
        ' Grade's size is TEXT(10) in both databases. Total's type is DOUBLE in the key and TEXT
        ' in the answer, so 3 of 5 points are earned.
        job.Key("ACA01", "ACA01.accdb",
                "1|1|3|1|1|Score|field|Grade|Size",
                "1|2|2|1|1|Score|field|Total|Type")
        Sqlite(Path.Combine(job.StuDir, "ACA01.accdb"), "CREATE TABLE Score (ID INTEGER PRIMARY KEY, Grade TEXT(10), Total TEXT(20));")

        RunBelsario(job, "N", "ACCESS2013", "", "101", "ClassA")

        Dim row As DataRow = job.Rows("TQCscore.mdb", "SELECT * FROM STD_Score").Rows(0)
        Assert.Equal({"ACCESS 2013", "5", "3"}, {row("AP"), row("SourceScore"), row("FinalScore")}.Select(Function(v) Convert.ToString(v)))
    End Sub

    ''' <summary>
    ''' The first case lists only a .potx in the key. The second adds "\ " to the key folder, a path
    ''' with a space, which RunBelsario splits into quoted words.
    ''' </summary>
    <Theory>
    <InlineData("PPA01.potx", "")>
    <InlineData("PPA01.pptx", "\ ")>
    Public Sub Belsario_PowerPoint_N_ScoresAKeyListingOnlyATemplate_AndAKeyFolderGivenWithSpaces(ByVal answerFile As String, ByVal keyEnd As String)
        Dim job As New Job("PP101", "PP2013")
        MakePptx(Path.Combine(job.AnsDir, answerFile), 45, "Sales")
        job.Key("PPA01", answerFile,
                "1|1|2|1|1|文字方塊|Sales|Rotation",
                "1|2|3|1|1|文字方塊|Sales|Name")
        MakePptx(Path.Combine(job.StuDir, answerFile), 30, "Sales")

        RunBelsario(job, "N", "POWERPOINT2013", "", "101", "ClassA", "", keyEnd)

        Assert.Contains("本題原始配分:5，實得總分為3", File.ReadAllText(Path.Combine(job.StuDir, "Score.txt"), System.Text.Encoding.Default))
    End Sub
End Class
