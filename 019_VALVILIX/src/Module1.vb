' Decodes files scrambled with two XOR schemes: a per-character cipher on text lines in
' decodeChar, and a single-byte key over whole binary files in DecodeAnswer. It also drives an
' Excel instance kept in the shared field ex. Score first starts Excel through StartExcel12, then
' reads the .ans file line by line, writes a header to Score.txt and quits Excel at the end;
' ExitApp quits it from elsewhere. In both Score and getFiles the first line, decoded with key
' 123, yields the number used as the key for the later lines, so it must be read first.
Imports Microsoft.Office.Interop
Imports system.IO

Module Module1
    ''' <summary>
    ''' Set only by StartExcel12; Score and ExitApp test it for Nothing before quitting it.
    ''' </summary>
    Public ex As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Any exception from creating or showing Excel is swallowed and reported as False, leaving ex
    ''' as it was.
    ''' </summary>
    Public Function StartExcel12() As Boolean
        Try
            ex = New Excel.Application
            ex.Visible = True
            StartExcel12 = True
        Catch
            StartExcel12 = False
        End Try
    End Function

    Public Sub Score(ByVal ScoreFile As String, ByVal srcFolder As String)
        If StartExcel12() = False Then
            MessageBox.Show("啟動excel時發生錯誤")
        Else
            ' A ScoreFile with no extension gets ".ans" appended.
            Dim ansfilename = Path.ChangeExtension(ScoreFile, ".ans")
            If File.Exists(ansfilename) = False Then
                MessageBox.Show("找不到檔案，無法評分，請重新操作")
            Else
                Dim FileName As String
                ' The first three characters of a path like "C:\app\x.exe" are "C:\", so Score.txt
                ' goes in the root of the drive holding the executable; StreamWriter overwrites an
                ' existing file there.
                FileName = Application.ExecutablePath.Substring(0, 3) + "Score.txt"
                Dim sw As New StreamWriter(FileName)
                sw.WriteLine("試卷編號：")
                ' The year is written in the Minguo calendar, the Gregorian year minus 1911.
                sw.WriteLine("評分日期：" & "民國" & DateTime.Today.Year - 1911 & "年" & DateTime.Today.Month & "月" & DateTime.Today.Day & "日")
                sw.WriteLine("")
                sw.WriteLine("檔案：" + ScoreFile)

                Dim strInput As String
                Dim SrCol As Integer
                Dim temp As String
                Dim linenumber As Integer

                Dim sr As New System.IO.StreamReader(ansfilename)
                Dim n As Integer = 0
                Do
                    strInput = sr.ReadLine()
                    If strInput Is Nothing Then
                        Exit Do
                    End If
                    If n = 0 Then
                        SrCol = 123
                        temp = decodeChar(strInput, SrCol)
                        linenumber = Convert.ToInt32(temp)
                    ElseIf n > 1 Then
                        ' Every later line must decode into at least nine "|"-separated fields, or
                        ' the indexing throws.
                        SrCol = linenumber Mod 32768
                        temp = decodeChar(strInput, SrCol)
                        Dim ss As String() = temp.Split("|"c)
                        Dim 年级 As String = ss(0).Trim
                        Dim 班级 As String = ss(1).Trim
                        Dim 座號 As String = ss(2).Trim
                        Dim 姓名 As String = ss(3).Trim
                        Dim 評分開始時間 As String = ss(4).Trim
                        Dim 年級 As String = ss(5).Trim
                        Dim 科目 As String = ss(6).Trim
                        Dim 評分員姓名 As String = ss(7).Trim
                        Dim 評分處理時間 As String = ss(8).Trim
                    End If

                    n = n + 1
                Loop Until strInput Is Nothing
                sr.Close()
                sw.Close()
            End If
        End If

        ' Runs on every path, including a missing .ans file, so Excel is quit whenever ex is set.
        If ex Is Nothing = False Then
            ex.Quit()
        End If

    End Sub
    Public Sub ExitApp()
        If ex Is Nothing = False Then
            ex.Quit()
        End If

    End Sub

    ''' <summary>
    ''' Maps each of 0-9, ?-Z and a-z to a 6-bit value, XORs it with the low 6 bits of (key + 21)
    ''' Mod 32768, and maps it back. A Chinese character's Big5 code has the same low 6 bits XORed.
    ''' Spaces and other characters are left as they are. Example: key
    ''' 100 gives 121 And 63 = 57, so "5" (5) becomes 5 Xor 57 = 60, which is "w".
    ''' </summary>
    Function decodeChar(ByVal SrcData As String, ByVal key As Integer) As String
        decodeChar = SrcData

        Dim C, CH, ichar, iKey As Integer
        Dim icount As Integer
        Dim dKey#
        dKey = 0.123456
        Dim cons0 As Integer = 21
        iKey = key
        For icount = 1 To SrcData.Length
            ' The character's code in the Big5 code page (950), as Asc gives it there: a Chinese
            ' character is two bytes, read as a negative 16-bit number.
            Dim big5() As Byte = Text.Encoding.GetEncoding(950).GetBytes(Mid(SrcData, icount, 1))
            C = If(big5.Length = 2, big5(0) * 256 + big5(1) - 65536, big5(0))
            Select Case C
                Case 48 To 57
                    CH = C - 48
                Case 63 To 90
                    CH = C - 53
                Case 97 To 122
                    CH = C - 59
                Case Is < 0
                    CH = C
                Case Else
                    CH = -1
            End Select
            ' The three ranges cover exactly the 64 values 0 to 63, so XOR with a 6-bit mask
            ' always lands back in one of them. A negative Big5 code changes only its low 6 bits
            ' and stays negative. XOR is its own inverse, so the same key both scrambles and
            ' restores.
            If C <> 32 And CH <> -1 Then
                dKey = (iKey + cons0) Mod 32768
                CH = CH Xor CInt(dKey And 63)
                ichar = CH
                Select Case ichar
                    Case 0 To 9
                        C = CH + 48
                    Case 10 To 37
                        C = CH + 53
                    Case 38 To 63
                        C = CH + 59

                    Case Is < 0
                        C = CH
                End Select
                ' The Mid statement replaces one character in place, so the result keeps the
                ' length of SrcData.
                Mid(decodeChar, icount, 1) = If(C < 0, Text.Encoding.GetEncoding(950).GetString({CByte((C >> 8) And 255), CByte(C And 255)}), Chr(C))
            End If
        Next
    End Function


    Public Sub DecodeAnswer(ByVal src As String, ByVal tag As String)
        Dim fout As Byte
        Dim finfo As New FileInfo(src)
        Dim Folder As String = finfo.DirectoryName
        If File.Exists(tag) = True Then
            File.Delete(tag)
        End If
        Dim StreamIn As New FileStream(src, FileMode.Open, FileAccess.Read)
        Dim BinIn As New BinaryReader(StreamIn)

        Dim StreamOut As New FileStream(tag, FileMode.CreateNew)
        Dim BinOut As New BinaryWriter(StreamOut)

        Dim bfirst As Byte
        Dim byte1, byte2 As Byte
        BinIn.BaseStream.Position = 0
        ' The second byte is the key. The output is bfirst Xor byte1, then each later byte Xor
        ' byte1, so it is one byte shorter than the input; for example, bytes 41 07 45 give 46 42.
        ' The source needs at least two bytes.
        bfirst = BinIn.ReadByte()
        byte1 = BinIn.ReadByte()
        BinOut.Write(bfirst Xor byte1)
        ' The only end-of-file signal is EndOfStreamException; Exit Sub in the Catch still runs
        ' Finally, which closes both files.
        Try
            Do
                byte2 = BinIn.ReadByte()
                fout = byte2 Xor byte1
                BinOut.Write(fout)
            Loop
        Catch ex As EndOfStreamException
            Exit Sub
        Finally
            BinIn.Close()
            BinOut.Close()
        End Try
    End Sub
    Public Function getFiles(ByVal fileName As String) As String
        getFiles = ""
        Dim strInput As String
        Dim col As Integer
        Dim sr As New System.IO.StreamReader(fileName)
        Dim n As Integer
        Dim iFile As Integer
        Dim str As String
        Dim struFiles As String
        Do
            strInput = sr.ReadLine()
            ' n starts at 0 by default. The first line, decoded with 123, must contain a comma,
            ' and the number before it becomes the key; for example, "57,..." gives key 57.
            If n = 0 Then
                col = 123
                str = decodeChar(strInput, col)
                struFiles = str.Substring(0, str.IndexOf(","))
                iFile = Convert.ToInt32(struFiles)
            ElseIf n = 1 Then
                col = iFile Mod 32768
                ' Returns the whole second decoded line. The file needs at least two lines, or
                ' ReadLine passes Nothing to decodeChar.
                getFiles = decodeChar(strInput, col)
                Exit Do
            End If
            n = n + 1
        Loop
        sr.Close()
    End Function
End Module
