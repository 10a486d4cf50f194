' Checks answer files and folders on disk, and finds PowerPoint objects (hyperlinks, shapes,
' charts, tables) in presentations opened through the Presentations collection of _pt. The file
' and folder checks write a line to _Log, prefixed with num and objType, on success and on some
' failures. The object finders share the objIndex field, which picks where to search: a value
' above zero is a slide number, while -1, -2 and -4 pick the slide master, a custom layout and the
' notes master. Their fileName argument is not a name: it is converted to an integer and used as
' the index into Presentations. Each finder returns the first match, or Nothing when no object
' matches.
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports System.Data.OleDb
Imports Microsoft.Office.Interop

Partial Public Class PPTScore

#Region "OK"
    Public Function Compare5(ByVal sFile As String) As Boolean
        ' Dir gives back the first file that matches the combined path, or an empty string when
        ' none exists, so sFile may also be a wildcard pattern.
        Dim Path As String = Dir(_sPptxPath & "\" & sFile)
        If Path = "" Then
            Return False
        Else
            ' Only success is logged; a missing file returns False without writing to the log.
            _Log.WriteLine(num & objType & "正確")
            Return True
        End If
    End Function

    ''' <summary>
    ''' 比對兩資料夾內的檔案數目、內容。
    ''' </summary>
    Public Function Compare7(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim blnResult As Boolean = False
        Dim cmpDirTag As DirectoryInfo = New DirectoryInfo(pathSrc)
        ' A missing pathSrc folder fails without any log line, unlike a missing pathTag.
        If Not cmpDirTag.Exists Then
            blnResult = False
            Return blnResult
        End If
        Dim cmpDirSrc As DirectoryInfo = New DirectoryInfo(pathTag)
        If Not cmpDirSrc.Exists Then
            blnResult = False
            _Log.WriteLine(num & objType & "error." & "找不到" & pathTag)
            Return blnResult
        End If
        Dim files1() As FileInfo = cmpDirTag.GetFiles()
        Dim files2() As FileInfo = cmpDirSrc.GetFiles()

        Dim i1, j1 As Integer
        Dim found As Boolean
        ' Every file directly inside pathSrc must have a file with the same name in pathTag; case
        ' is ignored, so a.txt matches A.TXT. Extra files in pathTag, file contents and subfolders
        ' are not checked. For example, pathSrc {a.txt} and pathTag {A.TXT, b.txt} pass, and an
        ' empty pathSrc passes at once.
        For i1 = 0 To files1.Length - 1
            Dim s1 As String = files1(i1).Name
            found = False
            For j1 = 0 To files2.Length - 1
                Dim s2 As String = files2(j1).Name
                If String.Equals(s1, s2, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    Exit For
                End If

            Next j1
            ' The first unmatched name is logged and stops the scan, so the log shows at most one
            ' missing file.
            If found <> True Then
                _Log.WriteLine(num & objType & "error." & "找不到" & s1)
                Return False
            End If
        Next i1
        _Log.WriteLine(num & objType & "內容正確")
        blnResult = True
        Return blnResult
    End Function

    Public Function Compare9(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim blnResult As Boolean = False

        ' The result depends only on whether pathTag names an existing file.
        Dim cmpDirSrc As FileInfo = New FileInfo(pathTag)
        If Not cmpDirSrc.Exists Then
            blnResult = False
            _Log.WriteLine(num & objType & "error." & "找不到" & pathTag)
            Return blnResult
        End If

        _Log.WriteLine(num & objType & "內容正確")
        blnResult = True
        Return blnResult

    End Function

    Public Function getHyperlinkObj(ByVal fileName As String,
                           ByVal txt As String) As Object
        Dim ResultObj As Object = Nothing
        ' Hyperlinks are searched only on a slide; master index values return Nothing.
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks.Count
                ' Matches when the lowercased display text contains txt as given, and the loop
                ' stops at the first such hyperlink.
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks.Item(i).TextToDisplay.ToLower.IndexOf(txt) > -1 Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks.Item(i)
                    Exit For
                End If
            Next
        End If
        Return ResultObj
    End Function

    Public Function getShapeObjbyName(ByVal fileName As String,
                          ByVal txt As String) As Object
        Dim ResultObj As Object = Nothing
        ' Shape names are matched as case-insensitive substrings. Any objIndex other than a
        ' positive number or -1, -2 or -4 returns Nothing.
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -2 Then
            Dim layoutCount As Object = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.CustomLayouts
            For i As Integer = 1 To layoutCount.Count
                ' Only layouts whose name equals the last element of _StrScore are searched, so
                ' _StrScore must be set before this runs.
                If layoutCount(i).Name = _StrScore(_StrScore.Length - 1) Then
                    For j As Integer = 1 To layoutCount(i).Shapes.Count
                        If layoutCount(i).shapes(j).name.ToLower.IndexOf(txt.ToLower) > -1 Then
                            ResultObj = layoutCount(i).Shapes(j)
                            Exit For
                        End If
                    Next
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -4 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes.Item(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes.Item(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -1 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Item(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Item(i)
                    Exit For
                End If
            Next
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' 取得圖表物件
    ''' </summary>
    ''' <param name="fileName">檔案名稱</param>
    ''' <param name="txt">物件名稱或編號</param>
    Public Function getChart(ByVal fileName As String,
                              ByVal txt As String) As Object
        Dim ResultObj As Object = Nothing
        Try
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).HasChart Then
                    ' A txt of "1" takes the first shape that has a chart. Any other txt must
                    ' equal the shape name exactly, case included.
                    If txt = "1" Then
                        ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).Chart
                        Exit For
                    ElseIf _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).Name = txt Then
                        ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).Chart
                        Exit For
                    End If
                End If
            Next
            Return ResultObj
        Catch ex As Exception
            ' Any COM or conversion error, such as a bad presentation or slide index, returns
            ' Nothing rather than throwing.
            Return Nothing
        End Try
    End Function

#End Region
#Region "ref- 102.10.30"
    Public Function getTable(ByVal fileName As String,
                             ByVal txt As String) As Object
        '41,3,TestHorizontalOrder
        Dim ResultObj As Object = Nothing
        ' txt holds the column count, the row count and the top-left cell text. For example,
        ' "41,3,TestHorizontalOrder" matches a table with 41 columns and 3 rows whose cell (1,1)
        ' reads TestHorizontalOrder once trimmed.
        Dim parts = txt.Split(",")
        Dim tbl As Object
        Try
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).HasTable Then
                    tbl = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).Table
                    ' Shape size is checked before cell text, so a table is only read when its
                    ' dimensions already fit.
                    If tbl.Rows.Count = Convert.ToInt32(parts(1)) And tbl.Columns.Count = Convert.ToInt32(parts(0)) Then
                        If tbl.Cell(1, 1).Shape.TextFrame.TextRange.Text.ToString.Trim = parts(2) Then
                            ResultObj = tbl
                            Exit For
                        End If
                    End If
                End If
            Next
            Return ResultObj
        Catch ex As Exception
            ' A txt with fewer than three parts, or with non-numeric counts, fails once the first
            ' table is reached and returns Nothing.
            Return Nothing
        End Try
    End Function

    Public Function getShapeObj(ByVal fileName As String,
                          ByVal txt As String) As Object
        Dim ResultObj As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                ' Shapes are found by their alternative text, not their name: a case-insensitive
                ' substring match.
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i)
                    Exit For
                End If
            Next
        Else
            ' Zero or negative objIndex values go to getMasterShapeObj with the numeric index,
            ' which searches the master views.
            ResultObj = getMasterShapeObj(fileName, txt, Convert.ToInt32(objIndex))
        End If

        Return ResultObj
    End Function

    Public Function getAShapeObj(ByVal fileName As String,
                          ByVal txt As String) As Object
        Dim ResultObj As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                ' AutoShapeType is numeric, so the late-bound comparison converts txt to a number;
                ' txt must be a numeric string such as "1". Only slides are searched.
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i).AutoShapeType = txt Then
                    ResultObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Item(i)
                    Exit For
                End If
            Next
        End If

        Return ResultObj
    End Function
#End Region

End Class
