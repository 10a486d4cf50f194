' Reads the answer file to recover the score fields, then shuts down the Excel session and deletes
' the working workbook copies before closing the progress window. DecodeAnw takes a number from
' the first line and uses it to set the decoding position for every later line.
Imports Microsoft.Office.Interop
Imports system.IO

Partial Public Class ExcelScore


    Sub DecodeAnw()
        Dim sr As New System.IO.StreamReader(_ansFile)
        Dim AStr As String
        Dim ir As Integer
        Dim ans As Integer
        Dim StrAns As String
        Dim pos As Integer

        ir = 0
        Do
            AStr = sr.ReadLine()
            If ir = 0 Then
                pos = 123
                StrAns = decodeChar(AStr, pos)
                ans = Convert.ToInt32(StrAns)
            ElseIf ir > 0 Then
                ' The first line's number, reduced modulo 32768, becomes the position for later
                ' lines; for example, 40000 gives 7232.
                pos = ans Mod 32768L
                StrAns = decodeChar(AStr, pos)
                ' Each later line replaces _StrScore, so the last line decoded decides the result.
                _StrScore = StrAns.Split("|")
            End If
            ir += 1
        Loop While Not AStr Is Nothing

        sr.Close()
    End Sub

    Sub Close()

        closeWorkbook()

        eProgress.Text = "正在結束作業..."
        Application.DoEvents()

        _ex.Quit()
        Runtime.InteropServices.Marshal.FinalReleaseComObject(_ex)
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim k As Integer = 0
        Do Until k = 1000000
            k += 1
        Loop

        ' A failed deletion shows the exception and skips all deletions after it.
        Try
            File.Delete(AnsPath & _dXlsxFile)
            Dim i As Integer
            For i = 0 To sFilecopy.Length - 1
                File.Delete(_sXlsxPath & "\" & sFilecopy(i))
            Next
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Application.DoEvents()
        eProgress.Close()
        Application.DoEvents()

    End Sub

    Sub chgProgressText()
    End Sub


End Class
