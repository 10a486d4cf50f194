' Each method runs one graded check: it either compares a property read from two objects, taking
' o1 as the reference and o2 as the one checked, or drives a live Access instance in _ac2 with
' keystrokes and then inspects the result. The checks share class state set elsewhere:
' propertyName, objType, objName, num, objSub, objSubName and the split score row _StrScore, whose
' fields at indexes 6 to 9 pick the mode and hold the expected values. Every outcome is written to
' _Log, and failure lines start with "error". The methods that send keystrokes show Access, and
' some hide the eProgress form, while they work, so the keys reach Access.
Imports VALVILIX.DocCore
Imports VALVILIX.DetectorCompare
Partial Public Class AccessScore


    ''' <summary>
    ''' Reads the Value of the named entry in each object's Properties collection and lowercases
    ''' both. The check passes on equality after trimming, so "Yes " against "yes" passes. Any
    ''' exception is logged, and the method then ends with its default False.
    ''' </summary>
    Public Function Compare17(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim bRtn As Boolean = False
        Dim strV1 As String = ""
        Dim strV2 As String = ""
        Try
            strV1 = o1.Properties(propertyName).Value.ToString.ToLower()
            strV2 = o2.Properties(propertyName).Value.ToString.ToLower()
            If strV1.Trim() = strV2.Trim() Then
                bRtn = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
            End If
            Return bRtn

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)

            bRtn = False
        End Try
    End Function

    ''' <summary>
    ''' Passes when o2's value contains every "^"-separated fragment of _StrScore(9), ignoring case;
    ''' o1's value appears only in the log. For example, the fragments "a^b" pass against "xaby",
    ''' but against "xay" the loop stops at "b" and fails.
    ''' </summary>
    Public Function Compare18(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim bRtn As Boolean = False
        Dim strV1 As String = ""
        Dim strV2 As String = ""
        Try
            Dim arrV As String() = _StrScore(9).Split("^")
            ' When objSub is "N", propertyName is read as a direct member through late-bound
            ' CallByName. Any other objSub reads it through the Properties collection instead.
            If objSub = "N" Then

                strV1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower()
                strV2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower()
            Else

                strV1 = o1.Properties(propertyName).ToString.ToLower()
                strV2 = o2.Properties(propertyName).ToString.ToLower()
                If strV1.IndexOf("comobject") > -1 Then
                    strV1 = o1.Properties(propertyName).Value.ToString
                    strV2 = o2.Properties(propertyName).Value.ToString
                End If
            End If

            For i As Integer = 0 To arrV.Length - 1
                If strV2.ToLower().IndexOf(arrV(i).ToLower()) = -1 Then
                    bRtn = False
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                    Return bRtn
                End If
            Next
            bRtn = True
            Return bRtn
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)

            bRtn = False
        End Try

    End Function
    ''' <summary>
    ''' Compares a property read by late binding. The While loop runs again only when the exception
    ''' message contains the specific text tested below: both objects are fetched anew with
    ''' getObject and the read is retried. Any other exception logs, leaves the loop and returns
    ''' False.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim bRtn As Boolean = False
        Dim bC As Boolean = False
        Dim strV1 As String = ""
        Dim strV2 As String = ""
        While True

            bC = False
            strV1 = ""
            strV2 = ""


            ' When the score row has at least ten fields and the tenth is "No", the check is only
            ' that o2 is absent. Nothing passes and any object fails, and o1 is never read.
            If _StrScore.Length >= 10 Then
                If _StrScore(9).Trim() = "No" Then
                    If o2 Is Nothing Then
                        bC = True
                        _Log.WriteLine(num & objType & "設定正確")
                        Return bC
                    Else
                        bC = False
                        _Log.WriteLine("error" & num & objType & "錯誤，因為" & o2.Name & "必須不存在")
                        Return bC
                    End If
                End If
            End If

            Try

                strV1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower()
                strV2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower()
                ' For Caption on any objType other than 4, the reference only has to contain the
                ' checked text, so "order form" against "order" passes. Every other property needs
                ' equality after trimming.
                If propertyName = "Caption" And objType <> 4 Then
                    If strV1.Trim().IndexOf(strV2.Trim()) > -1 Then
                        bC = True
                        _Log.WriteLine(num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                    End If
                Else
                    If strV1.Trim() = strV2.Trim() Then
                        bC = True
                        _Log.WriteLine(num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                    End If
                End If


                bRtn = False


                Return bC
            Catch ex As Exception
                If ex.Message.ToString.IndexOf("物件無效或已不再設定") > -1 Then
                    o1 = getObject(1, 0)
                    o2 = getObject(2, 0)

                    bRtn = True
                Else
                    _Log.WriteLine(num & " error =>" & ex.Message)
                    bC = False
                    Exit While

                End If

            Finally

            End Try

        End While
        Return bC

    End Function
    ''' <summary>
    ''' Presses a command button on a form in Access by giving it focus and sending Enter
    ''' keystrokes, then checks which forms are open. Mode "1" in _StrScore(9) first closes the form
    ''' named by propertyName and passes only if the press reopens it. Mode "2" passes only when no
    ''' form is open after the press. Any other mode returns False.
    ''' </summary>
    Public Function Compare19(ByVal o2 As Object) As Boolean
        If o2 Is Nothing Then
            Return False
        End If
        Dim bRtn As Boolean = False
        Dim strV1 As String = ""
        Dim strV2 As String = ""
        Dim pName As String = propertyName
        Dim score As String = _StrScore(9)
        If score = "1" Then

            '關閉窗體
            _ac2.Visible = True
            ' Closing the form first means that finding it open afterwards proves the button
            ' opened it.
            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, pName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            Dim oBtn As Microsoft.Office.Interop.Access.CommandButton = CType(o2, Microsoft.Office.Interop.Access.CommandButton)
            oBtn.SetFocus()
            System.Windows.Forms.SendKeys.Send("{ENTER}")
            System.Windows.Forms.SendKeys.Send("{ENTER}")
            ' SendKeys only queues keys to the foreground window, so the pause gives Access time
            ' to act on them before _ac2.Forms is scanned.
            System.Threading.Thread.Sleep(2000)
            For j As Integer = 0 To _ac2.Forms.Count - 1
                If (_ac2.Forms(j).Name = pName) Then
                    bRtn = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)

                    ' The reopened form is closed again so Access is left without it once the
                    ' check has passed.
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, pName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    _ac2.Visible = False
                    Return bRtn
                End If
            Next
            If (bRtn = False) Then

                _Log.WriteLine("error" & num & " 沒有開啟物件 =>" & pName)
                _ac2.Visible = False
            End If
        ElseIf score = "2" Then
            ' Hiding the progress form keeps it from taking the keystrokes meant for the Access
            ' button.
            My.Forms.eProgress.Visible = False
            _ac2.Visible = True
            Dim oBtn As Microsoft.Office.Interop.Access.CommandButton = CType(o2, Microsoft.Office.Interop.Access.CommandButton)
            oBtn.SetFocus()
            oBtn.SetFocus()
            oBtn.SetFocus()
            System.Threading.Thread.Sleep(2000)

            System.Windows.Forms.SendKeys.Send("{ENTER}")
            System.Windows.Forms.SendKeys.Send("{ENTER}")
            System.Windows.Forms.SendKeys.Send("{ENTER}")
            System.Threading.Thread.Sleep(2000)
            If (_ac2.Forms.Count = 0) Then

                _Log.WriteLine(num & objType & "." & propertyName & "=" & strV1 & " ; " & objType & "." & propertyName & "=" & strV2)
                bRtn = True
            Else
                ' If any form is still open, one more Enter is sent. The check fails only if a
                ' form named pName is found, but bRtn stays False on this branch either way.
                System.Windows.Forms.SendKeys.Send("{ENTER}")

                For j As Integer = 0 To _ac2.Forms.Count - 1
                    If (_ac2.Forms(j).Name = pName) Then
                        bRtn = False
                        _Log.WriteLine("error" & num & " 沒有關閉物件 =>" & pName)
                        _ac2.Visible = False

                        Return bRtn
                    End If
                Next
            End If

        End If
        _ac2.Visible = False
        Return bRtn

    End Function

    ''' <summary>
    ''' Has two modes chosen by _StrScore(6). The "取消區段" mode passes when o2.Section for the index
    ''' in _StrScore(7) throws, meaning that section is gone. Otherwise _StrScore(7) holds
    ''' "name,value": the name is mapped through getPropertyName, and the check passes only when no
    ''' control of o2 has that property equal to the value, ignoring case.
    ''' </summary>
    Public Function Compare20(ByVal o2 As Object) As Boolean
        If o2 Is Nothing Then
            Return False
        End If
        Dim bRtn As Boolean

        Dim asplitArr As String()
        Dim sub2_1 As Object
        Dim Val1_1 As String
        Dim Val1_2 As String
        Dim Val1_3 As Object
        Dim ssubValue As String
        bRtn = True
        If _StrScore(6).Trim() = "取消區段" Then
            Try

                sub2_1 = o2.Section(Convert.ToInt32(_StrScore(7)))
                bRtn = False
                _Log.WriteLine("error" & num & objType & ".區段" & _StrScore(7) & "存在")
            Catch ex As Exception
                bRtn = True
                _Log.WriteLine(num & objType & ".區段" & _StrScore(7) & "不存在")
            End Try
            Return bRtn
        End If
        ' At least two comma-separated parts are needed. With fewer, asplitArr(1) throws, and
        ' nothing here catches it.
        asplitArr = _StrScore(7).Split(",")
        Val1_1 = asplitArr(0)
        Val1_2 = asplitArr(1)


        Val1_3 = getPropertyName(Val1_1.Trim())
        For i As Integer = 0 To o2.Controls.Count - 1
            ssubValue = ""
            Try
                ' A control without the property counts as an empty value, so it never matches a
                ' non-empty expected value. For example, "Name,btnOk" fails as soon as one
                ' control's mapped property reads "btnok".
                ssubValue = CallByName(o2.Controls(i), Val1_3, CallType.Get).ToString.ToLower()
            Catch ex As Exception

                ssubValue = ""
            End Try

            If ssubValue.ToLower() = Val1_2.Trim().ToLower() Then
                bRtn = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & Val1_1 & " ; " & objType & "." & propertyName & "=" & Val1_2)
                Return bRtn
            End If

        Next
        _Log.WriteLine(num & objType & "." & propertyName & "=" & Val1_1 & " ; " & objType & "." & propertyName & "=" & Val1_2)

        Return bRtn
    End Function

    Public Function Compare21(ByVal o2 As Object) As Boolean
        If o2 Is Nothing Then
            Return False
        End If
    End Function
    ''' <summary>
    ''' Opens table objName in design view and walks the field grid with keystrokes. It then copies
    ''' the focused text to the clipboard and compares it with objSubName. objSub sets the path:
    ''' "rows,count" or "rows,x,count" with three parts. Any other shape of objSub, or an unknown
    ''' _StrScore(8), returns False.
    ''' </summary>
    Public Function Compare2() As Boolean
        Dim bRtn As Boolean = False
        Try
            My.Forms.eProgress.Visible = False

            _ac2.Visible = True
            _ac2.DoCmd.OpenTable(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            Dim arrVal() As String
            arrVal = objSub.Split(",")
            Dim ssubCount As Integer = 0
            If arrVal.Length = 2 Then
                ' Each DOWN moves one field row, so "2,3" lands on the third field and then goes
                ' three rows down in the other pane reached by F6.
                For ssubCount = 0 To CInt(arrVal(0)) - 1
                    System.Windows.Forms.SendKeys.SendWait("{DOWN}")
                Next

                ' F6 moves focus from the field grid to the other pane of the design view, where
                ' the next DOWN presses move.
                System.Windows.Forms.SendKeys.SendWait("{F6}")
                For ssubCount = 0 To CInt(arrVal(1)) - 1
                    System.Windows.Forms.SendKeys.SendWait("{DOWN}")
                Next

                _ac2.DoCmd.RunCommand(Microsoft.Office.Interop.Access.AcCommand.acCmdCopy)
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acTable, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                _ac2.Visible = False
                System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2.DoCmd)

                Dim sText As String = System.Windows.Forms.Clipboard.GetText()
                If (sText.ToLower() = objSubName.ToLower()) Then
                    bRtn = True
                    _Log.WriteLine(num & objName & "." & propertyName & "=" & sText & " ; 等於" & objSubName)
                    Return bRtn
                Else
                    bRtn = False
                    _Log.WriteLine("error" & num & objName & "." & propertyName & "=" & sText & " ; 應等於" & objSubName)
                    Return bRtn
                End If


            ElseIf arrVal.Length = 3 Then

                For ssubCount = 0 To CInt(arrVal(0)) - 1
                    System.Windows.Forms.SendKeys.SendWait("{DOWN}")
                Next

                System.Windows.Forms.SendKeys.SendWait("{F6}")
                ' On the three-part path the focus is moved with Shift+Tab, Right and Tab before
                ' the DOWN presses. Only arrVal(0) and arrVal(2) are read.
                System.Windows.Forms.SendKeys.SendWait("+{Tab}")
                System.Windows.Forms.SendKeys.SendWait("{Right}")
                System.Windows.Forms.SendKeys.SendWait("{Tab}")
                For ssubCount = 0 To CInt(arrVal(2)) - 1
                    System.Windows.Forms.SendKeys.SendWait("{DOWN}")
                Next
                _ac2.DoCmd.RunCommand(Microsoft.Office.Interop.Access.AcCommand.acCmdCopy)
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acTable, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                _ac2.Visible = False
                System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2.DoCmd)
                Dim sText As String = System.Windows.Forms.Clipboard.GetText()
                ' _StrScore(8) "x" needs an exact match, ignoring case. "1" only needs the copied
                ' text to contain objSubName.
                If _StrScore(8).Trim().ToLower() = "x" Then

                    If (sText.ToLower() = objSubName.ToLower()) Then
                        bRtn = True
                        _Log.WriteLine(num & objName & "." & propertyName & "=" & sText & " ; 等於" & objSubName)
                        Return bRtn
                    Else
                        bRtn = False
                        _Log.WriteLine("error" & num & objName & "." & propertyName & "=" & sText & " ; 應等於" & objSubName)
                        Return bRtn
                    End If
                ElseIf _StrScore(8).Trim() = "1" Then
                    If sText.ToLower().IndexOf(objSubName.ToLower()) > -1 Then
                        bRtn = True
                        _Log.WriteLine(num & objName & "." & propertyName & "=" & sText & " ; 等於" & objSubName)
                        Return bRtn
                    Else
                        bRtn = False
                        _Log.WriteLine("error" & num & objName & "." & propertyName & "=" & sText & " ; 應等於" & objSubName)
                        Return bRtn
                    End If
                End If

            End If
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            bRtn = False
            ' On failure the table is closed with acSaveNo, so edits made by stray keystrokes are
            ' not kept. This close has its own Try, so its failure is logged rather than thrown.
            Try
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acTable, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSaveNo)
            Catch exClose As Exception
                _Log.WriteLine(num & " error =>" & exClose.Message)
            End Try
            _ac2.Visible = False
        Finally
            ' The Finally block shows the progress form again on every exit, including the early
            ' Returns above.
            My.Forms.eProgress.Visible = True

        End Try

    End Function

End Class
