Imports System.IO
Imports Xunit

' 019 VALVILIX: the rules its scoring rests on, through its own modules.
Public Class ValvilixTests
    <Fact>
    Public Sub ChineseLabel_ReadsBackTheSameThroughRsaAnd019()
        ' A fresh temporary folder per run keeps the encoded key apart from other tests.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "valvilix_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim plain As String() = {"WPA01.docx", "邊界設定錯誤|WPA01|5|1|WPA01.docx|版面設定||列印方向"}
        File.WriteAllLines(Path.Combine(dir, "WPA01.anw"), plain)
        Dim ans As String = Path.Combine(dir, "WPA01.ans")
        ' Encodes the two-line key with the subject "word"; exec_code 1 marks success.
        Assert.Equal(1, New BELVIFEN_rsa.anw(1, Path.Combine(dir, "WPA01.anw"), ans, "word").exec_code)

        ' A second encoder object, pointed at the encoded file, reads the record back.
        Dim rsa As New BELVIFEN_rsa.anw With {.SrcFile = ans}
        Assert.Equal(plain(1), rsa.get_ans_data(1))
        Dim rows As String() = File.ReadAllLines(ans)
        ' The first line decodes with 123 into a comma list whose first value is the key for the
        ' record lines.
        Dim key As Integer = CInt(VALVILIX.Module1.decodeChar(rows(0), 123).Split(","c)(0))
        Assert.Equal(plain(1), VALVILIX.Module1.decodeChar(rows(2), key))
        ' getFiles returns the plain file line.
        Assert.Equal(plain(0), VALVILIX.Module1.getFiles(ans))
        ' A Chinese character's Big5 code is coded too: the label is not stored as it is.
        Assert.DoesNotContain("邊界", rows(2))
    End Sub

    <Fact>
    Public Sub GetScore_ScalesToTheAllottedPointsRoundingHalfUp()
        ' GetScore scales earned over total points to the allotted points: 45 of 50 out of 20 is
        ' 18, and 7 of 10 out of 15 is 10.5, rounded up to 11.
        Assert.Equal(18.0F, VALVILIX.Module2.GetScore(45, 20, 50))
        Assert.Equal(11.0F, VALVILIX.Module2.GetScore(7, 15, 10))
        ' A total of 0 gives a score of 0.
        Assert.Equal(0.0F, VALVILIX.Module2.GetScore(5, 20, 0))
    End Sub
End Class
