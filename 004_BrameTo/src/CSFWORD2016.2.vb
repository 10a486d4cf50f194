Imports System.IO

Partial Public Class CSFWORD2016
    ''' <summary>Closes every open document without saving, from the last down.</summary>
    Public Sub closeDocuments()
        ' Counting down keeps the remaining indices valid as each Close shrinks the Documents
        ' collection. Counting up would skip documents or run past the end.
        For i As Integer = _wd.Documents.Count To 1 Step -1
            _wd.Documents.Item(i).Close(False)
        Next
    End Sub

    ''' <summary>
    ''' Starts Word, opens the decoded answers and the candidate files, then grades each record of
    ''' the answer key (fields: 0 error code, 1 item, 2 points, 3 rule, 4 file, 5 object, 6 index or
    ''' name, 7 property, then the rule's extra fields). A missing candidate file stops grading
    ''' with the key's full points as the possible total.
    ''' </summary>
    Public Sub execScore()
        ' The decoded answer documents must be open in the same Word instance as the candidate
        ' files, because getObject with sType 2 looks them up by their ".xxxx" names.
        StartWord12()
        DecodeOpenFile()

        ' The reader only shows where the key ends. Each record's text comes from
        ' rsa.get_ans_data(s), so s, not the reader's position, picks the record.
        Dim sr As New StreamReader(_ansFile)
        Dim line As String
        Dim s As Integer = 0
        _Log = New StreamWriter(AppPath & "\" & utility.log_DebugLog, True)
        _Log.WriteLine("本次評分題號：WORD 2016 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

        ' Each Split gives its own array, so renaming entries in sFilecopy leaves the names in
        ' sFile unchanged.
        sFile = _sDocxFile.Split(",")
        sFilecopy = _sDocxFile.Split(",")
        Dim methodIndex As Integer = -1
        Dim rsa As New BELVIFEN2016_rsa.anw
        rsa.SrcFile = _ansFile
        Dim ans_value As String

        ' Every listed file must exist. The first missing one ends the whole run without grading
        ' anything.
        For n As Integer = 0 To sFile.Length - 1
            If File.Exists(_sDocxPath & "\" & sFile(n)) Then
                ' The copy with ".abcd" is what Compare4 reads as plain bytes.
                sFilecopy(n) = sFilecopy(n).Replace(".docx", ".abcd")
                methodIndex = utility.set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                File.Copy(_sDocxPath & "\" & sFile(n), _sDocxPath & "\" & sFilecopy(n), True)
                _wd.Documents.Open(_sDocxPath & "\" & sFile(n))
                utility.set_data("開啟學生做答檔", "開啟成功", methodIndex, False, msg_dt)
            Else
                utility.set_data("開啟學生做答檔", "開啟失敗", methodIndex, False, msg_dt)
                _outputStr = utility.get_txt(2, sFile(n))
                Do
                    line = sr.ReadLine()
                    ' s goes up by one for this ReadLine and then by rsa.lines for the record just
                    ' read. This keeps it on the next record's line number.
                    s += 1
                    If line = "" Or line Is Nothing Then Exit Do
                    ans_value = rsa.get_ans_data(s)
                    If ans_value Is Nothing OrElse ans_value = "" Then Exit Do
                    s += rsa.lines
                    ' Only the possible total grows here; _Score is untouched. For example,
                    ' records worth 2, 3 and 5 points leave _eScore at 10 with nothing scored.
                    _eScore += Convert.ToInt32(ans_value.Split("|")(2).Trim)
                Loop
                _Log.Close()
                sr.Close()
                Return
            End If
        Next

        ' The reader is still at its first line, because it is only read in the branch that
        ' returns. Only s has to restart.
        s = 0
        If Not progress Is Nothing Then
            ' GetTotalLines counts one more than the lines, which covers the final ReadLine that
            ' returns Nothing. Math.Min keeps Value in range, since s also jumps by rsa.lines.
            progress.Maximum = utility.GetTotalLines(_ansFile)
            progress.Value = 0
        End If
        Do
            line = sr.ReadLine()
            s += 1
            If Not progress Is Nothing Then progress.Value = Math.Min(s, progress.Maximum)
            If line = "" Or line Is Nothing Then Exit Do
            ans_value = rsa.get_ans_data(s)
            If ans_value Is Nothing OrElse ans_value = "" Then Exit Do
            s += rsa.lines
            ' A record without "|" has no fields and is skipped, but its lines are already counted
            ' in s.
            If ans_value.IndexOf("|") = -1 Then Continue Do

            _StrScore = ans_value.Split("|")
            ' The message for error code field 0 gets field 5 (the object) in place of <1> and the
            ' raw field 7 in place of <2>.
            errMsg = utility.get_err_txt(_StrScore(0)).Replace("<1>", _StrScore(5)).Replace("<2>", _StrScore(7))
            num = "第" & _StrScore(1).Trim & "題:"
            thisScore = _StrScore(2).Trim
            compare = _StrScore(3).Trim
            objGet = _StrScore(4).Trim
            objType = _StrScore(5).Trim
            objData = _StrScore(6).Trim
            propertyName = getPropertyName(_StrScore(7).Trim)
            ' With several candidate files, each record names its own file in field 4. With one
            ' file, _currentFile keeps its earlier value.
            If _fileCount > 1 Then _currentFile = objGet
            ' A message starting with an apostrophe (or none) skips the record.
            If errMsg = "" OrElse errMsg.Substring(0, 1) = "'" Then Continue Do

            methodIndex = utility.set_data("評分" & num, "評分中", 0, True, msg_dt)
            Dim res As Boolean = False
            Select Case compare
                Case "1"
                    res = Compare1(getObject(1), getObject(2))
                Case "2"
                    res = Compare2(getObject(1), getObject(2), Convert.ToDouble(_StrScore(8).Trim))
                ' Codes 2 and 8 run the same Compare2 and differ only in where the number comes
                ' from: field 8 for code 2, field 10 for code 8.
                Case "8"
                    res = Compare2(getObject(1), getObject(2), Convert.ToDouble(_StrScore(10).Trim))
                Case "3"
                    res = Compare3(getObject(1), getObject(2), objGet)
                Case "4"
                    res = Compare4(objGet, objType)
                Case "7"
                    ' Any field 7 not listed below leaves iType at 0 for Compare7.
                    Dim iType As Integer = 0
                    Select Case _StrScore(7).Trim
                        Case "頁碼" : iType = 1
                        Case "結束頁碼" : iType = 3
                        Case "在表格" : iType = 12
                        Case "欄號" : iType = 17
                        Case "列號" : iType = 14
                    End Select
                    res = Compare7(getObject(1), getObject(2), iType)
                Case "9"
                    res = Compare9(getObject(1), getObject(2))
                Case "10"
                    res = Compare10(getObject(1))
                Case "12"
                    res = Compare12(getObject(1), getObject(2))
                Case "13"
                    res = Compare13(getObject(1), _StrScore(8).Trim)
                Case "14"
                    res = Compare14(getObject(1), getObject(2))
                Case "15"
                    res = compare15(getObject(1), _StrScore(8).Trim, _StrScore(9).Trim)
                Case "16"
                    res = Compare16(getObject(1))
                Case "17"
                    res = Compare17(objGet)
            End Select
            utility.set_data("評分第" & num & "題", "評分完成", methodIndex, False, msg_dt)

            addScoreHistory(num, res.ToString)
            ' Points are added whether the record passed or failed, so _eScore ends as the
            ' possible total and _Score as the earned part.
            _eScore += Convert.ToInt32(thisScore)
            ' A scored record passes only if the zero-point records just before it passed too.
            Dim b As Boolean = res And Convert.ToInt32(thisScore) > 0
            ' The walk starts at the entry before the current one. It stops at the first entry
            ' whose third field is not "0". For example, with history A (5 points, passed), B (0
            ' points, False), then C (3 points, passed), B makes b False, and C's error message is
            ' written instead of its 3 points.
            If b AndAlso _ScoreHistory.Length > 1 Then
                For i As Integer = _ScoreHistory.Length - 2 To 0 Step -1
                    Dim h() As String = _ScoreHistory(i).Split(",")
                    If h(2) <> "0" Then Exit For
                    If h(1).ToLower = "false" Then
                        b = False
                        Exit For
                    End If
                Next
            End If
            If b Then
                _Score += Convert.ToInt32(thisScore)
                _outputStr += num & utility.get_txt(6, thisScore) & vbCrLf
            ElseIf Convert.ToInt32(thisScore) > 0 Then
                _outputStr += num & errMsg & vbCrLf
            End If
        Loop While Not line Is Nothing

        _Log.Close()
        sr.Close()
    End Sub

    ''' <summary>
    ''' The Word object a record names, from the candidate's document (sType 1, the record's file or
    ''' the single candidate file) or the decoded answer (sType 2, the same name ending ".xxxx").
    ''' objType picks the object; objData is its index or name. Nothing when it is not there.
    ''' </summary>
    Public Function getObject(ByVal sType As Integer) As Object
        Try
            ' With several files, or no current file yet, the record's field 4 names the document.
            ' For sType 2, "report.docx" becomes "report.xxxx".
            Dim docName As String = If(_fileCount > 1 OrElse _currentFile Is Nothing, objGet, _currentFile)
            If sType = 2 Then docName = Path.GetFileNameWithoutExtension(docName) & ".xxxx"
            Dim doc As Object = _wd.Documents.Item(docName)
            Select Case objType
                Case "文件", "document"
                    Return doc
                Case "內容", "content"
                    Return doc.Content
                Case "版面設定", "pagesetup"
                    Return doc.PageSetup
                Case "節", "section"
                    ' objData is taken as a number here and in the other indexed cases, so a name
                    ' in that field throws and is logged below.
                    Return doc.Sections(Convert.ToInt32(objData)).PageSetup
                Case "摘要資訊", "property"
                    Return doc.BuiltInDocumentProperties(objData)
                Case "段落", "paragraph"
                    Return doc.Paragraphs(Convert.ToInt32(objData))
                Case "段落文字", "paragraph_text"
                    Return doc.Paragraphs(Convert.ToInt32(objData)).Range
                Case "字型", "font"
                    Return doc.Paragraphs(Convert.ToInt32(objData)).Range.Font
                Case "字元", "character"
                    Return getCharacter(docName, doc.Paragraphs(Convert.ToInt32(objData)))
                Case "表格", "table"
                    Return doc.Tables(Convert.ToInt32(objData))
                Case "儲存格", "cell"
                    ' Cell lookups also read field 8 of the record, which only cell records need.
                    Return getCell(docName, doc.Tables(Convert.ToInt32(objData)), 0, -1, _StrScore(8).Trim)
                Case "圖案", "shape"
                    Return getHShape(doc, objData)
            End Select
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
        End Try
        Return Nothing
    End Function
End Class
