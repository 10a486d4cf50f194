' Checks objects in one Access database against objects or data in another, or against rule text,
' and writes one log line per check: a line that starts with "error" when the check fails, and the
' value or "設定正確" when it passes. Every check reads shared class state set by the caller before
' the call: the row number num, the names objName, objSub, objSubName, objType and propertyName,
' the rule fields in _StrScore, the recordset source _db1 and the Access application _ac2. Each
' function returns True for a pass. Most functions catch their own exceptions, log the message and
' return False.
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Core
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Partial Public Class CSFACCESS2016

#Region "全域變數宣告"
#End Region


    ''' <summary>
    ''' Passes only if the two queries or tables named by propertyName on o1 and o2 give the same
    ''' number of rows and fields and equal values in each position. Row order matters. Names are
    ''' lowercased before they are opened.
    ''' </summary>
    Public Function Compare28(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim strname1 As String = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
        Dim strname2 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

        ' rst1 is opened outside the Try, so a failure here reaches the caller, and the Finally
        ' below does not run for it.
        Dim rst1 As Object = _db1.OpenRecordset(strname1)
        Dim rst2 As Object = Nothing
        Try
            rst2 = _db1.OpenRecordset(strname2)

            ' A DAO RecordCount only counts the records visited so far. Moving to the last record
            ' and back makes RecordCount the full total before the counts are compared. An empty
            ' recordset is already at EOF and is left where it is.
            If Not rst1.EOF Then
                rst1.MoveLast()
                rst1.MoveFirst()
            End If
            If Not rst2.EOF Then
                rst2.MoveLast()
                rst2.MoveFirst()
            End If

            If rst1.RecordCount <> rst2.RecordCount Then
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為資料來源筆數不同")
                Return False
            End If

            If rst1.Fields.Count <> rst2.Fields.Count Then
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為資料來源欄位數量不同")
                Return False
            End If

            ' Compares field j in one recordset with field j in the other, row by row. Both
            ' cursors move forward together, and the first difference returns False.
            For i = 0 To rst1.RecordCount - 1
                For j = 0 To rst1.Fields.Count - 1
                    If rst1.fields(j).Value <> rst2.fields(j).Value Then
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為資料內容不同")
                        Return False
                    End If
                Next
                rst1.MoveNext()
                rst2.MoveNext()
            Next

            Compare28 = True
            _Log.WriteLine(num & objName & "設定正確")

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        Finally
            ' rst2 can still be Nothing if opening it threw, so only rst2 gets a null check.
            If rst2 IsNot Nothing Then rst2.Close()
            rst1.Close()
        End Try

    End Function


    ''' <summary>
    ''' Passes when field objSubName can't be read from o2, which means the field must not exist. If
    ''' the read succeeds, nothing sets the result, so the function returns False and logs nothing.
    ''' </summary>
    Public Function Compare27(ByVal o2 As Object) As Boolean

        Try

            If o2 Is Nothing Then
                Compare27 = False
                _Log.WriteLine("error" & num & "." & objName & " is not found")
                Exit Function
            End If

            Try
                o2.fields(objSubName)
            Catch ex As Exception
                Compare27 = True
                _Log.WriteLine(num & objName & "設定正確")
                Exit Function
            End Try

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare27 = False
        End Try

    End Function


    ''' <summary>
    ''' Passes when the property value of o2 contains every fragment listed in _StrScore(9),
    ''' ignoring case. str1 is read only for the log line.
    ''' </summary>
    Public Function Compare18(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Compare18 = False
        Dim str1 As String = ""
        Dim str2 As String = ""

        Try

            Dim arrstr As String() = _StrScore(9).Split("^")

            ' When objSub is "N", the value comes from the object's own member through CallByName.
            ' Otherwise it comes from the Properties collection. If that item's string form names
            ' a COM object, its Value is used instead.
            If objSub = "N" Then
                str1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                str2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                str1 = o1.Properties(propertyName).ToString.ToLower
                str2 = o2.Properties(propertyName).ToString.ToLower

                If str1.IndexOf("comobject") > -1 Then

                    str1 = o1.Properties(propertyName).Value.ToString
                    str2 = o2.Properties(propertyName).Value.ToString
                End If
            End If


            ' For example, _StrScore(9) = "Sum^Total" must find both "sum" and "total" in str2.
            ' The first fragment that is missing fails the check.
            For i = 0 To arrstr.Length - 1
                If str2.ToLower.IndexOf(arrstr(i).ToLower) = -1 Then
                    Compare18 = False
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                    Exit Function
                End If
            Next

            Compare18 = True

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare18 = False
        End Try

    End Function


    ''' <summary>
    ''' Compares one property of o1 and o2 as trimmed, lowercased text. The object1 label lets the
    ''' Catch block below restart the whole check with objects fetched again.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean

object1:
        Compare1 = False
        Dim str1 As String = ""
        Dim str2 As String = ""

        ' When rule field 9 exists and equals "No", the check only asks that o2 be absent: Nothing
        ' passes, anything else fails. UBound guards against shorter rule arrays.
        If UBound(_StrScore) >= 9 Then
            If _StrScore(9).Trim = "No" Then
                If o2 Is Nothing Then
                    Compare1 = True
                    _Log.WriteLine(num & objType & "設定正確")
                Else
                    Compare1 = False
                    _Log.WriteLine("error" & num & objType & "錯誤，因為" & o2.Name & "必須不存在")
                End If

                Exit Function
            End If
        End If

        Try

            str1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
            str2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

            ' Captions on any objType other than 4 pass when o1's caption contains o2's. For
            ' example, "order form" contains "form", so it passes. Every other property must match
            ' exactly.
            If propertyName = "Caption" And objType <> 4 Then
                If str1.Trim.IndexOf(str2.Trim) > -1 Then
                    Compare1 = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                Else
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                End If

            Else

                If str1.Trim = str2.Trim Then
                    Compare1 = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                Else
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                End If

            End If

        Catch ex As Exception
            ' Only this message text leads to a retry: both objects are fetched again with
            ' getObject and the check runs again. Any other exception is logged as a failure.
            If ex.Message.ToString.IndexOf("物件無效或已不再設定") > -1 Then
                o1 = getObject(1, 0)
                o2 = getObject(2, 0)
                GoTo object1
            Else
                _Log.WriteLine(num & " error =>" & ex.Message)
                Compare1 = False
            End If

        End Try

    End Function


    ''' <summary>
    ''' Checks a command button's behaviour by pressing it through the keyboard in the visible
    ''' Access window. propertyName holds the form name to look for, and str1 and str2 stay empty,
    ''' so the log shows no values. Any _StrScore(9) other than "1" or "2" returns False.
    ''' </summary>
    Public Function Compare19(ByVal o2 As Object) As Boolean

        If o2 Is Nothing Then
            Compare19 = False
            Exit Function
        Else
            Compare19 = False
        End If


        Dim str1 As String = ""
        Dim str2 As String = ""
        Dim objIndex As String = propertyName

        Select Case _StrScore(9)
            ' Case "1": closes the form, focuses button o2, sends Enter twice and waits two
            ' seconds. It passes only if the button opened the named form again, and then it
            ' closes that form.
            Case "1"
                _ac2.Visible = True
                _ac2.DoCmd.Close(AcObjectType.acForm, objIndex, AcCloseSave.acSavePrompt)
                CType(o2, Microsoft.Office.Interop.Access.CommandButton).SetFocus()
                System.Windows.Forms.SendKeys.Send("{ENTER}")
                System.Windows.Forms.SendKeys.Send("{ENTER}")
                Threading.Thread.Sleep(2000)

                For i = 0 To _ac2.Forms.Count - 1
                    If _ac2.Forms(i).Name = objIndex Then
                        Compare19 = True

                        _Log.WriteLine(num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                        _ac2.DoCmd.Close(AcObjectType.acForm, objIndex, AcCloseSave.acSavePrompt)
                        _ac2.Visible = False
                        Exit Function
                    End If
                Next

                If Compare19 = False Then
                    _Log.WriteLine("error" & num & " 沒有開啟物件 =>" & objIndex)
                    _ac2.Visible = False
                End If

            ' Case "2" expects the button to close forms. It passes when no form is left open. It
            ' fails with a log line when the named form is still open. If other forms are open but
            ' not that one, it returns False with no log line.
            Case "2"
                _ac2.Visible = True
                With CType(o2, Microsoft.Office.Interop.Access.CommandButton)
                    .SetFocus()
                    .SetFocus()
                    .SetFocus()
                End With
                Threading.Thread.Sleep(2000)
                System.Windows.Forms.SendKeys.Send("{ENTER}")
                System.Windows.Forms.SendKeys.Send("{ENTER}")
                System.Windows.Forms.SendKeys.Send("{ENTER}")
                Threading.Thread.Sleep(2000)

                If _ac2.Forms.Count = 0 Then
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                    Compare19 = True
                Else

                    For i = 0 To _ac2.Forms.Count - 1
                        If _ac2.Forms(i).Name = objIndex Then
                            Compare19 = False
                            _Log.WriteLine("error" & num & " 沒有關閉物件 =>" & objIndex)
                            _ac2.Visible = False
                            Exit Function
                        End If
                    Next

                End If
        End Select

        _ac2.Visible = False

    End Function

    ''' <summary>
    ''' Passes when no control on form or report o2 has a given property value, or, in
    ''' cancel_section mode, when a given section no longer exists.
    ''' </summary>
    Public Function Compare20(ByVal o2 As Object) As Boolean

        If o2 Is Nothing Then
            Compare20 = False
            Exit Function
        Else
            Compare20 = True
        End If

        ' Reading Section(n) throws when section n is missing, so an exception here counts as the
        ' pass.
        If _StrScore(6).Trim = "cancel_section" Then
            Try
                o2.Section(Convert.ToInt32(_StrScore(7)))
                Compare20 = False
                _Log.WriteLine("error" & num & objType & ".section" & _StrScore(7) & " is exist")
            Catch ex As Exception
                Compare20 = True
                _Log.WriteLine(num & objType & ".section" & _StrScore(7) & "is not exist")
            End Try

            Exit Function
        End If


        ' _StrScore(8) holds "property,value". For example, "Caption, Total" gives str1 =
        ' "Caption" and str2 = " Total". getPropertyName turns str1 into the member name read from
        ' each control. Controls that lack the member are read as "" and are never a match.
        Dim Strarr() As String = _StrScore(8).Split(",")
        Dim str1 As String = Strarr(0)
        Dim str2 As String = Strarr(1)

        Dim objpro As String = getPropertyName(str1.Trim)

        For i As Integer = 0 To o2.Controls.Count - 1

            Dim str3 As String = ""

            Try
                str3 = CallByName(o2.Controls(i), objpro, CallType.Get).ToString.ToLower
            Catch ex As Exception
                str3 = ""
            End Try

            If str3.ToLower = str2.Trim.ToLower Then
                Compare20 = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
                Exit Function
            End If

        Next

        _Log.WriteLine(num & objType & "." & propertyName & "=" & str1 & " ; " & objType & "." & propertyName & "=" & str2)
    End Function


    ''' <summary>
    ''' Passes when editing the chosen record is refused. That shows a rule such as validation or
    ''' locking stops the write.
    ''' </summary>
    Public Function Compare21(ByVal o2 As Object) As Boolean

        Dim strsql As String = ""

        ' objSub "x" (any case) selects the whole table. Otherwise objSub is added as the WHERE
        ' clause.
        If objSub.ToLower = "x" Then
            strsql = "select * from " & objName
        Else
            strsql = "select * from " & objName & " where " & objSub
        End If


        Dim rst2 As Object = _db1.OpenRecordset(strsql)

        If rst2.RecordCount = 0 Then
            Compare21 = False
            _Log.WriteLine("error" & num & objName & "找不到資料")
            rst2.Close()
            Exit Function
        End If

        ' Writes today's date, or the literal text in propertyName, into field objSubName of the
        ' first record. If the update goes through, no rule stopped it, so the check fails. An
        ' exception is the pass, and the record is left unchanged.
        If rst2.RecordCount >= 1 Then
            Try
                rst2.edit()
                If propertyName = "today" Then
                    rst2(objSubName) = Date.Today.ToString("yyyy/MM/dd")
                Else
                    rst2(objSubName) = propertyName
                End If
                rst2.update()
                Compare21 = False
                _Log.WriteLine("error" & num & objName & "可更新，未設定正確規則")
            Catch ex As Exception
                Compare21 = True
            End Try

        End If

        rst2.Close()

    End Function


    ''' <summary>
    ''' Opens table objName in design view in the visible Access window, copies the current
    ''' selection and closes the table with a save prompt. This only happens when objSub has exactly
    ''' two comma-separated parts.
    ''' </summary>
    Public Function Compare2() As Boolean

        Try
            _ac2.Visible = True
            _ac2.DoCmd.OpenTable(objName, AcView.acViewDesign, AcOpenDataMode.acEdit)
            Dim arrsub() As String = objSub.Split(",")
            Dim i As Integer = 0

            If arrsub.Length = 2 Then
                For i = 0 To CInt(arrsub(0)) - 1
                Next

                For i = 0 To CInt(arrsub(1)) - 1
                Next

                _ac2.DoCmd.RunCommand(AcCommand.acCmdCopy)
                _ac2.DoCmd.Close(AcObjectType.acTable, objName, AcCloseSave.acSavePrompt)
                _ac2.Visible = False
                System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2.DoCmd)


            ElseIf arrsub.Length = 2 Then
            End If

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            ' After a failure the table is closed without saving so it doesn't stay open in design
            ' view. An error while closing is logged on its own line.
            Try
                _ac2.DoCmd.Close(AcObjectType.acTable, objName, AcCloseSave.acSaveNo)
            Catch exClose As Exception
                _Log.WriteLine(num & " error =>" & exClose.Message)
            End Try
            _ac2.Visible = False
        End Try

    End Function

End Class
