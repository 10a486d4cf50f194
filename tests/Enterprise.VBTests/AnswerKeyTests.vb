Imports System.IO
Imports Xunit

Public Class AnswerKeyTests
    ''' <summary>
    ''' Each call makes a new folder under the temp path. The two key.anw files of one test
    ''' therefore never overwrite each other, and tests never share files.
    ''' </summary>
    Private Shared Function TempFile(ByVal name As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "anw_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub Encode_ThenReadRecordsSpanningRows_AndDecodeBack()
        ' Row 0 is the file list. The rows "second row" and "third row" don't start with a number
        ' and a bar, so they run on as part of record 2.
        Dim plain As String() = {"EX.xlsx,EX-1.xlsx", "1|EX103|5|1|0|Sheet1|A1|cell|textvalue|Total", "2|EX103|2|1|0|Sheet1|A1|cell|textvalue|first row", "second row", "third row", "3|EX103|1|1|0|Sheet1|B1|cell|textvalue|Sum"}
        Dim anwFile As String = TempFile("key.anw")
        File.WriteAllLines(anwFile, plain)
        Dim ansFile As String = Path.ChangeExtension(anwFile, "ans")

        Assert.Equal(1, New BELVIFEN_rsa.anw(1, anwFile, ansFile, "excel").exec_code)
        ' The record text "Total" is not in the .ans file, which shows that the rows were coded.
        Assert.DoesNotContain("Total", File.ReadAllText(ansFile))

        Dim key As New BELVIFEN_rsa.anw
        key.SrcFile = ansFile
        Assert.Equal("EX.xlsx,EX-1.xlsx", key.files)
        Assert.Equal(plain(1), key.get_ans_data(1))
        Assert.Equal(0, key.lines)
        ' Positions index rows, not records. Record 2 takes up rows 2 to 4 and sets lines to 2, so
        ' the next record is read at position 5, not 3. Position 6 lies past the last row and
        ' gives Nothing.
        Assert.Equal(plain(2) & vbCrLf & plain(3) & vbCrLf & plain(4), key.get_ans_data(2))
        Assert.Equal(2, key.lines)
        Assert.Equal(plain(5), key.get_ans_data(5))
        Assert.Null(key.get_ans_data(6))

        Dim decoded As String = TempFile("key.anw")
        Assert.Equal(1, New BELVIFEN_rsa.anw(2, ansFile, decoded, "excel").exec_code)
        Assert.Equal(plain, File.ReadAllLines(decoded))
    End Sub

    <Fact>
    Public Sub Encode_AMissingSourceGivesExecCode0AndTheReason()
        Dim missing As String = TempFile("none.anw")

        ' The constructor catches the missing file itself. The test sees no exception, only
        ' exec_code 0 and a message that names the file.
        Dim result As New BELVIFEN_rsa.anw(1, missing, missing & ".ans", "word")

        Assert.Equal(0, result.exec_code)
        Assert.Contains("none.anw", result.err_msg)
    End Sub
End Class
