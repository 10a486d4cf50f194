' Finds objects in open presentations, and in an Excel workbook, so that their properties can be
' checked against expected values. Most helpers treat fileName as an index into _pt.Presentations.
' They read the shared field objIndex to choose where to search: a positive value is a slide
' number, while zero and negative values select a master or layout. Results come back as
' late-bound Objects, or Nothing when nothing matches, and callers can pass them on to
' select_object or getMainSequence. Compare14 opens a workbook instead, reaches a cell, table or
' theme colour, and compares one property with an expected string held in _StrScore.
Imports Microsoft.Office.Interop
Imports System.IO

Partial Public Class CSFPPT2016

    ''' <summary>
    ''' Returns True only when the property named in _StrScore(7) reads, after trimming, the same as
    ''' _StrScore(8). An exception goes to the Catch, and the function then returns its default of
    ''' False.
    ''' </summary>
    Public Function Compare14() As Boolean

        Dim _excel As New Microsoft.Office.Interop.Excel.Application
        Try
            ' Here objIndex serves as the workbook's file name under _sPptxPath, not as a slide
            ' number.
            _excel.Workbooks.Open(_sPptxPath & "\" & objIndex)

            Dim obj As Object = Nothing
            ' objType has the form "kind,member". Without a comma, obj stays Nothing and the "not
            ' found" branch is logged. With a comma but an unknown kind, obj remains the workbook
            ' itself.
            If objType.IndexOf(",") > -1 Then
                Dim arr() As String = objType.Split(",")
                obj = _excel.Workbooks(1)
                Select Case arr(0)
                    Case "cell"
                        ' Example: objType "cell,font" with _StrScore(6) "B2" walks to
                        ' Range("B2").Font. Any member other than "font" leaves the range itself
                        ' as the target.
                        obj = obj.sheets(1).range(_StrScore(6).Trim)

                        If arr(1) = "font" Then
                            obj = obj.font
                        End If
                    Case "table"
                        ' _StrScore(6) must parse as an integer here, or Convert throws and the
                        ' function returns False.
                        obj = obj.sheets(1).ListObjects(Convert.ToInt32(_StrScore(6).Trim))


                        If arr(1) = "style" Then
                            obj = obj.TableStyle
                        End If
                    Case "themecolor"
                        obj = obj.Theme.ThemeColorScheme(Convert.ToInt32(_StrScore(6).Trim))
                End Select
            End If
            If obj IsNot Nothing Then
                ' The property is read by late binding with CallByName, using the lower-cased name
                ' from _StrScore(7). The value is then turned into a string for comparison.
                Dim val As String = CallByName(obj, _StrScore(7).Trim.ToLower(), CallType.Get).ToString
                If val.Trim = _StrScore(8).Trim Then
                    Return True
                Else
                    _Log.WriteLine(num & "error" & val.Trim & " not equal " & _StrScore(8).Trim)
                    Return False
                End If
            Else
                _Log.WriteLine(num & "error:not found " & objType)
                Return False
            End If

        Catch ex As Exception
            Dim str = ex.Message
        Finally
            Dim cnt As Integer = _excel.Workbooks.Count
            ' Closes every open workbook without saving (argument 0), always taking the first one
            ' because the collection shrinks on each close. Excel is then quit, so no instance
            ' survives a failed comparison.
            Do While _excel.Workbooks.Count <> 0
                CType(_excel.Workbooks(1), Excel._Workbook).Close(0)
            Loop
            _excel.Quit()
        End Try

    End Function


    ''' <summary>
    ''' Searches only on a slide (objIndex &gt; 0) and returns the first hyperlink whose display
    ''' text contains txt. The match is case-sensitive. Any other objIndex gives Nothing.
    ''' </summary>
    Public Function getHyperlinkObj(ByVal fileName As String, ByVal txt As String)

        Dim v As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks(i).TextToDisplay.IndexOf(txt) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Hyperlinks(i)
                    Exit For
                End If
            Next
        End If

        Return v
    End Function

    ''' <summary>
    ''' Matches shapes by a case-insensitive substring of Name. A positive objIndex searches that
    ''' slide. -1 searches the slide master, -2 a named custom layout, -3 the handout master and -4
    ''' the notes master. Any other value returns Nothing. There is no Try, so COM errors reach the
    ''' caller.
    ''' </summary>
    Public Function getShapeObjbyName(ByVal fileName As String, ByVal txt As String)

        Dim v As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -2 Then
            Dim layouts As Object = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.CustomLayouts
            Dim cnt As Integer = layouts.Count
            For i = 1 To cnt
                ' Only layouts whose Name equals the last element of _StrScore are searched.
                If layouts(i).Name = _StrScore(_StrScore.Length - 1) Then
                    For j = 1 To layouts(i).Shapes.Count
                        If layouts(i).shapes(j).name.ToLower.IndexOf(txt.ToLower) > -1 Then
                            v = layouts(i).Shapes(j)
                            ' This Exit For leaves only the inner shape loop; the loop over
                            ' layouts keeps running.
                            Exit For
                        End If
                    Next
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -3 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -4 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).NotesMaster.Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -1 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(i)
                    Exit For
                End If
            Next
        End If

        Return v
    End Function

    ''' <summary>
    ''' When txt is "1", the first shape on slide objIndex that holds a chart gives the result.
    ''' Otherwise the chart shape's name must equal txt exactly. Errors such as a bad index give
    ''' Nothing.
    ''' </summary>
    Public Function getChart(ByVal fileName As String, ByVal txt As String)

        Dim resutl As Object = Nothing
        Try
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).HasChart Then
                    If txt = "1" Then
                        resutl = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Chart
                        Exit For
                    ElseIf _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).name = txt Then
                        resutl = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Chart
                        Exit For

                    End If
                End If
            Next
            Return resutl
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' txt is "columns,rows,firstCellText". For example, "3,2,Name" matches a table with 3 columns
    ''' and 2 rows whose cell (1,1) reads "Name" after trimming. Fewer than three parts, or
    ''' non-numeric counts, throw and give Nothing.
    ''' </summary>
    Public Function getTable(ByVal fileName As String, ByVal txt As String)

        Dim vnull As Object = Nothing
        Dim i As Integer
        Dim v As Object
        Dim arr() As String = txt.Split(",")
        Try
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).HasTable Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Table
                    If v.Rows.Count = Convert.ToInt32(arr(1)) And v.Columns.Count = Convert.ToInt32(arr(0)) Then
                        If v.Cell(1, 1).Shape.TextFrame.TextRange.Text.ToString.Trim = arr(2) Then
                            vnull = v
                            Exit For
                        End If
                    End If
                End If
            Next
            Return vnull
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The objIndex parameter hides the field of the same name, so the slide comes from the caller
    ''' here.
    ''' </summary>
    Public Function getMainSequence(ByVal fileName As String, ByVal objIndex As Integer, ByVal o As Object, ByVal get_type As Integer, ByVal get_seq As Integer)

        Dim v As Object = Nothing

        Try

            Dim _name As String = o.name
            ' seq counts the effects that belong to o's shape in timeline order, starting at 1.
            ' With get_seq = 2, the first matching effect is skipped and the second is returned.
            Dim seq As Integer = 1

            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Count

                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i).Shape.Name = _name Then
                    If seq = get_seq Then
                        ' get_type 0 returns the effect itself; any other value returns its
                        ' Timing.
                        If get_type = 0 Then
                            v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i)
                        Else
                            v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i).Timing
                        End If

                        Exit For
                    Else
                        seq = seq + 1
                    End If

                End If
            Next
        Catch ex As Exception

        End Try
        Return v
    End Function
    ''' <summary>
    ''' On a slide, shapes are matched by a case-insensitive substring of AlternativeText. For
    ''' objIndex &lt;= 0, the search passes to getMasterShapeObj, which handles only 0, -1 and -2.
    ''' </summary>
    Public Function getShapeObj(ByVal fileName As String, ByVal txt As String)

        Dim v As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        Else
            v = getMasterShapeObj(fileName, txt, Convert.ToInt32(objIndex))
        End If

        Return v
    End Function

    ''' <summary>
    ''' Activates the presentation's first window and selects slide objIndex before calling
    ''' o.Select. This keeps the selection on the slide that holds the object.
    ''' </summary>
    Public Sub select_object(ByVal fileName As String, ByVal o As Object)

        _pt.Presentations(Convert.ToInt32(fileName)).Windows(1).Activate()
        _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Select()
        o.Select()

    End Sub


    ''' <summary>
    ''' AutoShapeType is compared with the string txt through late binding, so txt carries the
    ''' numeric type. For example, "1" matches a shape whose AutoShapeType is 1. Only slides are
    ''' searched.
    ''' </summary>
    Public Function getAShapeObj(ByVal fileName As String, ByVal txt As String)

        Dim v As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i).AutoShapeType = txt Then
                    v = _pt.Presentations(Convert.ToInt32(fileName)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        End If

        Return v
    End Function

    ''' <summary>
    ''' sType 0 searches the title master, -1 the slide master, and -2 custom layouts named by the
    ''' last element of _StrScore. Matching uses a case-insensitive substring of AlternativeText.
    ''' Other sType values, and any exception, give Nothing.
    ''' </summary>
    Public Function getMasterShapeObj(ByVal fileName As String, ByVal txt As String, ByVal sType As Integer) As Object

        Dim returnObj As Object = Nothing
        Try
            Dim v As Object
            Dim i As Integer
            If sType = 0 Then

                v = _pt.Presentations(Convert.ToInt32(fileName))
                With v
                    For i = 1 To .TitleMaster.Shapes.Count
                        If .TitleMaster.Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                            returnObj = .TitleMaster.Shapes(i)
                            Exit For
                        End If
                    Next
                End With
            ElseIf sType = -1 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                        returnObj = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(i)
                        Exit For
                    End If
                Next
            ElseIf sType = -2 Then

                Dim layouts As Object = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.CustomLayouts
                Dim cnt As Integer = layouts.Count
                For i = 1 To cnt
                    If layouts(i).Name = _StrScore(_StrScore.Length - 1) Then
                        For j = 1 To layouts(i).Shapes.Count
                            If layouts(i).shapes(j).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                                returnObj = layouts(i).Shapes(j)
                                ' As in getShapeObjbyName, only the inner loop ends, so later
                                ' layouts are still checked.
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

            Return returnObj
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
