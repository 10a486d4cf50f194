' Looks up shapes in an open PowerPoint presentation by case-insensitive substring match. Slide
' shapes, grouped shapes and notes-page shapes are matched on their text frames, while master and
' layout shapes are matched on their alternative text. Each function finds the presentation by
' converting fileName to an integer index into _pt.Presentations and walks the shape collection
' with 1-based indexes. It returns the first hit as a late-bound Object. A missing index, an
' unsuitable shape or no match at all yields Nothing.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports office = Microsoft.Office.Core
Partial Public Class PPTScore
    ''' <summary>
    ''' sType picks the collection searched: 0 is the title master, -1 the slide master, and -2 the
    ''' custom layouts whose Name equals the last entry of _StrScore. Any other value searches
    ''' nothing and returns Nothing.
    ''' </summary>
    Public Function getMasterShapeObj(ByVal fileName As String, ByVal txt As String, ByVal sType As Int32) As Object
        Dim i, c As Integer
        Dim pr As Object = Nothing
        Dim ps As Object
        Try
            If sType = 0 Then
                pr = _pt.Presentations(Convert.ToInt32(fileName))
                For c = 1 To pr.TitleMaster.Shapes.Count
                    If pr.TitleMaster.Shapes(c).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                        getMasterShapeObj = pr.TitleMaster.Shapes(c)
                        Exit For
                    End If
                Next
            ElseIf sType = -1 Then
                For c = 1 To _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(c).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                        getMasterShapeObj = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(c)
                        Exit For
                    End If
                Next
            ElseIf sType = -2 Then
                ps = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.CustomLayouts
                For c = 1 To ps.Count
                    ' The name comparison is case-sensitive, unlike the text match. An empty
                    ' _StrScore makes the index -1, and the resulting exception is caught below,
                    ' returning Nothing.
                    If ps(c).Name = _StrScore(_StrScore.Length - 1) Then
                        For i = 1 To ps(c).Shapes.Count
                            If ps(c).shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                                getMasterShapeObj = ps(c).Shapes(i)
                                ' This Exit For leaves only the shape loop. The layout loop keeps
                                ' running, so a match in a later layout with the same name
                                ' replaces this result.
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            ' Returns whatever was assigned to the function name, which is Nothing when no shape
            ' matched.
            Exit Function
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getTextObj_from_group(ByVal fileName As String, ByVal sIndex As Int32, ByVal sText As String, ByVal shape_name As String) As Object
        Dim c, c1 As Integer
        Try
            c = 0
            ' An sIndex of zero or below returns Nothing here, whereas getTextObj hands such
            ' indexes on.
            If sIndex > 0 Then
                For c = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).Name = shape_name Then
                        ' Reading GroupItems on a shape that is not a group raises an error. The
                        ' empty Catch turns that into Nothing and abandons the remaining shapes.
                        For c1 = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).GroupItems.Count
                            If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).GroupItems(c1).HasTextFrame Then
                                ' The shape text is trimmed and lowercased, but sText is only
                                ' lowercased. So "Score " never matches text ending in "Score",
                                ' and an empty sText matches the first item with a text frame
                                ' because IndexOf("") is 0.
                                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).GroupItems(c1).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                                    getTextObj_from_group = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).GroupItems(c1)
                                    Exit Function
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function getNoteTextObj(ByVal fileName As String, ByVal sIndex As Int32, ByVal sText As String) As Object
        Dim c As Integer
        Try
            c = 0
            ' sIndex is not range-checked here. An index outside the slide collection throws, and
            ' the function returns Nothing.
            If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).HasNotesPage Then
                For c = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(c).HasTextFrame Then
                        ' Uses the same matching rule as the group search, with trimmed,
                        ' lowercased placeholder text searched for the lowercased sText.
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(c).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            getNoteTextObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(c)
                            Exit Function
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function getTextObj(ByVal fileName As String, ByVal sIndex As Int32, ByVal sText As String) As Object
        Dim c As Integer
        Try
            c = 0
            ' Positive indexes are searched among the slide's own shapes. Zero or negative indexes
            ' go to getMasterTextObj with unchanged arguments.
            If sIndex > 0 Then
                For c = 1 To _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            getTextObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(c)
                            Exit Function
                        End If
                    End If
                Next
            Else
                getTextObj = getMasterTextObj(fileName, sIndex, sText)
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
