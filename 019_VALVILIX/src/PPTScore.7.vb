' Finds a text-bearing shape on one of a presentation's masters and shuts down the PowerPoint
' session. getMasterTextObj turns fileName into an index into the open presentations, searches the
' master chosen by sType, and returns the first shape whose text contains sText, ignoring case;
' otherwise it returns Nothing. Close runs closePresentations before quitting the application and
' releasing the COM object, and deletes the answer and copied files only after that release and a
' forced garbage collection.
#Const let01 = -1
#If let01 Then
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Drawing.Color
Imports System.Math

#End If
Imports System.IO

Partial Public Class PPTScore

    '------------------------------------------------------------------------------
    '   Function: getMasterTextObj - 取得母片的文字方塊
    '   Input:sType 0:TitleMaster 
    '               -1:SlideMaster
    '               -2:CustomLayouts
    '               -3:HandoutMaster
    '------------------------------------------------------------------------------
    Public Function getMasterTextObj(ByVal fileName As String, ByVal sType As Integer, ByVal sText As String) As Object
        ' Stays Nothing when no shape matches, when sType is not one of the four codes, or when
        ' any step throws.
        Dim ob As Object = Nothing
        Try
            Dim iMaster As Integer = 0
            Dim iCer As Integer = 0
            If sType = 0 Then 'TitleMaster
                ' A presentation without a title master skips the search and ends in Nothing.
                If CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).HasTitleMaster Then
                    With _pt.Presentations(Convert.ToInt32(fileName)).TitleMaster
                        For iMaster = 1 To .Shapes.Count
                            If .Shapes(iMaster).HasTextFrame Then
                                ' sText is trimmed and lowered before matching. An empty sText
                                ' matches the first shape that has a text frame.
                                If .Shapes(iMaster).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim.ToLower) > -1 Then
                                    Return .Shapes(iMaster)
                                End If
                            End If
                        Next
                    End With
                End If
            ElseIf sType = -1 Then 'SlideMaster
                For iMaster = 1 To CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).SlideMaster.Shapes.Count
                    If CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).SlideMaster.Shapes(iMaster).HasTextFrame Then
                        ' Here sText is lowered but not trimmed, so any spaces around it must also
                        ' appear in the trimmed shape text. The handout branch below does the
                        ' same.
                        If CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).SlideMaster.Shapes(iMaster).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            Return CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).SlideMaster.Shapes(iMaster)
                        End If
                    End If
                Next
            ElseIf sType = -2 Then 'CustomLayouts
                With (CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).SlideMaster.CustomLayouts)
                    For iMaster = 1 To .count
                        ' Only layouts whose Name equals the last element of _StrScore are
                        ' searched. If _StrScore is empty, index -1 throws and the Catch leads to
                        ' Nothing.
                        If .Item(iMaster).Name = _StrScore(_StrScore.Length - 1) Then
                            For iCer = 1 To .Item(iMaster).shapes.count
                                If .Item(iMaster).Shapes.Item(iCer).HasTextFrame Then
                                    If .Item(iMaster).shapes(iCer).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim.ToLower) > -1 Then
                                        Return .Item(iMaster).Shapes.Item(iCer)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End With
            ElseIf sType = -3 Then 'HandoutMaster
                For iMaster = 1 To CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).HandoutMaster.Shapes.Count
                    If CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).HandoutMaster.Shapes(iMaster).HasTextFrame Then
                        If CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).HandoutMaster.Shapes(iMaster).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.ToLower) > -1 Then
                            Return CType(_pt.Presentations(Convert.ToInt32(fileName)), Presentation).HandoutMaster.Shapes(iMaster)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' A fileName that Convert.ToInt32 cannot parse also ends here, because the exception is
        ' swallowed.
        Return ob
    End Function
    Public Sub Close()
        '結束 PowerPoint

        Me.closePresentations()
        eProgress.Text = "正在結束作業..."
        ' DoEvents lets the form repaint so the new progress text shows before Quit blocks the
        ' thread.
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        _pt.Quit()
        ' Releases every runtime reference to the application object, so _pt must not be used
        ' after this.
        Marshal.FinalReleaseComObject(_pt)

        ' Collecting and waiting for finalizers clears leftover COM wrappers before the files are
        ' deleted.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        Dim da As Integer = 0
        ' Counts to ten million, which delays the deletes by however long the loop takes.
        Do While da <> 10000000
            da = da + 1
        Loop
        Try
            ' AnsFilePath and _dPptxFile are joined with no separator, so AnsFilePath must already
            ' end in one.
            File.Delete(AnsFilePath & _dPptxFile)
            ' All deletes share one Try, so the first failure skips the files after it.
            For x As Integer = 0 To sFilecopy.Length - 1
                File.Delete(_sPptxPath & "\" & sFilecopy(x))
            Next
        Catch

        End Try
        ' The progress form is closed last, after it has shown the closing message.
        eProgress.Close()

    End Sub
End Class
