' Locates shapes in open PowerPoint presentations through COM interop and also shuts PowerPoint
' down and deletes working files. Each lookup takes a presentation index passed as a string, which
' Convert.ToInt32 turns into a number for _pt.Presentations. It matches text, alternative text or
' a shape name and returns the first hit or Nothing, and exceptions are swallowed. A slide index
' above zero searches that slide, while zero or a negative index is passed to getMasterTextObj,
' which uses it to pick a master. Close must run last: it quits the application, releases the COM
' object and then calls delTempFile.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.IO

Partial Public Class CSFPPT2016

#Region "群組物件取得"
    ''' <summary>
    ''' Walks the slide's top-level shapes and the items inside each group, returning the first item
    ''' whose AlternativeText equals sText ignoring case. The whole text must match, and neither
    ''' side is trimmed. sIndex of zero or less, no match, or any COM error all give Nothing.
    ''' </summary>
    Public Function getShape_from_group(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If sIndex > 0 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                For iIndex = 1 To iShapeCount
                    Dim iGroupCount As Integer = 0
                    ' Reading GroupItems on a shape that isn't a group fails, so the empty Catch
                    ' leaves the count at 0 and the inner loop is skipped for that shape.
                    Try
                        iGroupCount = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems.Count
                    Catch
                    End Try
                    For gIndex As Integer = 1 To iGroupCount
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex).AlternativeText.ToLower = sText.ToLower Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex)
                            Return rtnObj
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            Return Nothing
        End Try

        Return rtnObj
    End Function

    ''' <summary>
    ''' Same walk as getShape_from_group, but it tests the group item's text frame and needs sText
    ''' only as a case-insensitive substring of the trimmed text. Items without a text frame are
    ''' skipped. Because rtnObj is set only just before returning, an exception midway always yields
    ''' Nothing.
    ''' </summary>
    Public Function getTextObj_from_group(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If sIndex > 0 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                For iIndex = 1 To iShapeCount
                    Dim iGroupCount As Integer = 0
                    Try
                        iGroupCount = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems.Count
                    Catch
                    End Try
                    For gIndex As Integer = 1 To iGroupCount
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex).HasTextFrame Then
                            If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                                rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex)
                                Return rtnObj
                            End If
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            Dim errMsg As String = ex.Message
        End Try

        Return rtnObj
    End Function
    ''' <summary>
    ''' Searches only inside top-level shapes whose Name equals shape_name exactly, including case.
    ''' GroupItems.Count is not guarded here, so a non-group shape with that name throws, and the
    ''' outer Catch abandons the remaining shapes and returns Nothing.
    ''' </summary>
    Public Function getTextObj_from_group(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String, ByVal shape_name As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If sIndex > 0 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).Name = shape_name Then
                        Dim iGroupCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems.Count
                        For gIndex As Integer = 1 To iGroupCount
                            If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex).HasTextFrame Then
                                If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                                    rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).GroupItems(gIndex)
                                    Return rtnObj
                                End If
                            End If
                        Next
                    End If

                Next
            End If

        Catch ex As Exception
        End Try

        Return rtnObj
    End Function

#End Region

#Region "備忘稿"
    ''' <summary>
    ''' Searches the shapes on the slide's notes page for a trimmed, lower-cased text containing
    ''' sText. There is no sIndex &gt; 0 check, so an index outside the slide range fails inside
    ''' Slides and the Catch returns Nothing.
    ''' </summary>
    Public Function getNoteTextObj(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).HasNotesPage Then
                Dim iShapeCount As Integer
                iShapeCount = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(iIndex).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).NotesPage.Shapes(iIndex)
                            Return rtnObj
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        Return rtnObj
    End Function
#End Region

#Region "取出文本物件-Version1"
    ''' <summary>
    ''' Needs the whole trimmed text to equal trimmed sText ignoring case; "Title" matches " title "
    ''' but not "Title 1". When sIndex is zero or less, it delegates to getMasterTextObj, which uses
    ''' substring matching instead of equality.
    ''' </summary>
    Public Function getTextObj1(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If sIndex > 0 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower = sText.Trim.ToLower Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex)
                            Return rtnObj
                        End If
                    End If
                Next
            Else
                rtnObj = getMasterTextObj(fileName, sIndex, sText)
            End If

        Catch ex As Exception
        End Try

        Return rtnObj
    End Function
#End Region

#Region "取出文本物件"
    ''' <summary>
    ''' Substring match where sText is lower-cased but not trimmed. So sText "title " fails against
    ''' shape text " Title ", because the trimmed "title" does not contain the trailing space. For
    ''' sIndex of zero or less it goes to getMasterTextObj.
    ''' </summary>
    Public Function getTextObj(ByVal fileName As String, ByVal sIndex As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0

            If sIndex > 0 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).Slides(sIndex).Shapes(iIndex)
                            Return rtnObj
                        End If
                    End If
                Next
            Else
                rtnObj = getMasterTextObj(fileName, sIndex, sText)
            End If

        Catch ex As Exception
        End Try

        Return rtnObj
    End Function
#End Region

#Region "取得母片物件"
    ''' <summary>
    ''' sType chooses the master to search: 0 is the title master (only if HasTitleMaster), -1 the
    ''' slide master, -2 a custom layout, -3 the handout master. Any other value returns Nothing.
    ''' The trimming and case rules differ from branch to branch, as noted below.
    ''' </summary>
    Public Function getMasterTextObj(ByVal fileName As String, ByVal sType As Integer, ByVal sText As String)
        Dim rtnObj As Object = Nothing
        Try
            Dim iIndex As Integer = 0
            Dim iIndex2 As Integer = 0
            Dim shape_tmp As Object
            Dim ll_shapescount As Integer
            If sType = 0 Then
                If _pt.Presentations(Convert.ToInt32(fileName)).HasTitleMaster Then
                    shape_tmp = _pt.Presentations(Convert.ToInt32(fileName)).TitleMaster
                    ll_shapescount = shape_tmp.Shapes.Count
                    For iIndex = 1 To ll_shapescount
                        If shape_tmp.Shapes(iIndex).HasTextFrame Then
                            ' sText is trimmed and lower-cased before matching.
                            If shape_tmp.Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim.ToLower) > -1 Then
                                rtnObj = shape_tmp.Shapes(iIndex)
                                Return rtnObj
                            End If
                        End If
                    Next
                End If
            ElseIf sType = -1 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(iIndex).HasTextFrame Then
                        ' sText is lower-cased like the shape text, but not trimmed.
                        If _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.Shapes(iIndex)
                            Return rtnObj
                        End If
                    End If
                Next
            ElseIf sType = -2 Then
                ' Despite its name, this holds the late-bound CustomLayouts collection itself; its
                ' count is read on the next line.
                Dim iLayoutCount As Object = _pt.Presentations(Convert.ToInt32(fileName)).SlideMaster.CustomLayouts
                Dim ic As Integer = iLayoutCount.count
                For iIndex = 1 To ic
                    ' Only layouts whose name equals the last element of the _StrScore array are
                    ' searched. If _StrScore is empty, the index is -1, which throws, and the
                    ' Catch returns Nothing.
                    If iLayoutCount(iIndex).Name = _StrScore(_StrScore.Length - 1) Then
                        Dim shapeCount As Integer = iLayoutCount(iIndex).shapes.count
                        For iIndex2 = 1 To shapeCount
                            If iLayoutCount(iIndex).Shapes(iIndex2).HasTextFrame Then
                                ' A trimmed sText starting with "master" is compared with
                                ' lower-cased shape text and skips to the next shape on a miss.
                                ' Any other sText falls to the case-sensitive test below, so
                                ' "Body" matches "Body text" but not "body text".
                                If sText.Trim.StartsWith("master") Then
                                    If Not iLayoutCount(iIndex).shapes(iIndex2).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim) > -1 Then
                                        Continue For
                                    End If
                                    rtnObj = iLayoutCount(iIndex).Shapes(iIndex2)
                                    Return rtnObj
                                End If
                                If iLayoutCount(iIndex).shapes(iIndex2).TextFrame.TextRange.Text.Trim.IndexOf(sText.Trim) > -1 Then
                                    rtnObj = iLayoutCount(iIndex).Shapes(iIndex2)
                                    Return rtnObj
                                End If
                            End If
                        Next
                    End If

                Next
            ElseIf sType = -3 Then
                Dim iShapeCount As Integer = _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes.Count
                For iIndex = 1 To iShapeCount
                    If _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(iIndex).HasTextFrame Then
                        ' The prefix test trims sText, but IndexOf uses sText untrimmed. So "
                        ' master title" with a leading space only matches text containing that
                        ' space. Other sText values are matched case-sensitively.
                        If sText.Trim.StartsWith("master title") Then
                            If _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(iIndex).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText) > -1 Then
                                rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(iIndex)
                                Return rtnObj
                            End If
                            Continue For
                        End If
                        If _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(iIndex).TextFrame.TextRange.Text.Trim.IndexOf(sText) > -1 Then
                            rtnObj = _pt.Presentations(Convert.ToInt32(fileName)).HandoutMaster.Shapes(iIndex)
                            Return rtnObj
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        Return rtnObj
    End Function
#End Region

    ''' <summary>
    ''' Adds a trailing backslash to _aPptxPath and stores the result in AnsFilePath. It then
    ''' deletes the files named in _dPptxFile from that folder and the _delFile entries from
    ''' _sPptxPath. The early return on a null _delFile still leaves AnsFilePath set.
    ''' </summary>
    Public Sub delTempFile()
        Try
            Dim i As Integer = 0

            If Not _aPptxPath.EndsWith("\") Then
                _aPptxPath += "\"
            End If
            AnsFilePath = _aPptxPath
            Dim sCopyFile() As String = _aPptxFile.Split(",")
            Dim sDelFile() As String = _dPptxFile.Split(",")

            If _delFile Is Nothing Then Return
            Dim sDelTemp() As String = _delFile.Split(",")
            ' The loop bound comes from the _aPptxFile list but indexes _dPptxFile. _dPptxFile
            ' needs at least as many entries, or the exception ends the method silently.
            For i = 0 To sCopyFile.Length - 1
                System.IO.File.Delete(AnsFilePath & "\" & sDelFile(i))
            Next

            ' Starting at 1 means the first comma-separated entry of _delFile is never deleted.
            For i = 1 To sDelTemp.Length - 1
                System.IO.File.Delete(_sPptxPath & "\" & sDelTemp(i))
            Next


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The order matters: presentations are closed before Quit, and the COM object is released
    ''' before delTempFile tries to delete files.
    ''' </summary>
    Public Sub Close()
        closePresentations()

        _pt.Quit()
        ' FinalReleaseComObject drops the runtime wrapper's reference count to zero. The forced
        ' collection and the wait for finalizers then release any other wrappers still holding
        ' PowerPoint objects.
        Marshal.FinalReleaseComObject(_pt)
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

        Dim i As Int32
        ' The empty loop does no work; it only spends time before delTempFile runs.
        For i = 0 To 9999999

        Next
        Me.delTempFile()
    End Sub

#Region "fnRenScorePoint"
    'insert the examLib into PPXX   
    Public Function fnRenScorePoint(strScorePoint, strExamLibNo)
        ' If the value starts with "PP" in any case and characters 3–4 are numeric, those two
        ' characters become the last two digits of "00" plus the trimmed strExamLibNo. For
        ' example, "PP-07abc" with library "3" gives "PP-" & "03" & "abc" = "PP-03abc", and
        ' library "123" gives "23". Values shorter than five characters throw in Substring.
        If strScorePoint.Substring(0, 2).ToUpper = "PP" Then
            If IsNumeric(strScorePoint.Substring(3, 2)) Then
                strScorePoint = strScorePoint.Substring(0, 3) & Right("00" & Trim(strExamLibNo), 2) & strScorePoint.Substring(5, strScorePoint.Length - 5)
            End If

        End If
        Return strScorePoint
    End Function
#End Region

End Class
