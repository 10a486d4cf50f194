' Checks objects in two Access instances against each other: table rows found by key values or by
' record position, combobox selections on forms, and the non-overlapping layout of form or report
' controls. Every Compare function reads shared settings (objName, objSub, objSubName,
' propertyName, num and others) that are set before the call. Each writes one outcome line to _Log
' and returns True only when the check passes. Table checks query both _db1 and _db2 and release
' their DAO recordsets in Finally blocks. Form checks drive _ac1 and _ac2 through DoCmd and
' getControl.
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class CSFACCESS2016
#Region "Compare type 3 (table use keyword)"
    ''' <summary>
    ''' Pairs each key column in objSub with the value at the same position in objSubName. It runs
    ''' the same filtered query on both databases and requires exactly one match in _db2. It then
    ''' compares every field listed in propertyName between the current rows, ignoring case.
    ''' </summary>
    Public Function Compare3() As Boolean
        Dim result = False  'Success
        Dim r1 = Nothing
        Dim r2 = Nothing

        Try
            Dim strSub() As String = objSub.Split(",")
            Dim strSubName() As String = objSubName.Split(",")
            Dim strPro() As String = propertyName.Split(",")

            Dim condition As String = ""
            Dim index As Integer = 0
            Dim selectStr As String = ""
            ' Only a lowercase "select" at position 0 marks objName as a full query. "SELECT ..."
            ' or a table name such as "Orders" gets the prefix, giving "select * from Orders".
            If objName.IndexOf("select") = 0 Then
                selectStr = objName
            Else
                selectStr = "select * from " + objName
            End If

            For index = 0 To strSub.Length - 1
                ' Numeric values stay unquoted: key ID with value 12 gives " and replace([ID],'
                ' ','')=12". A value that already starts with a quote, such as 'A B, has its
                ' spaces stripped and gets a closing quote, giving ='AB'. Any other value is
                ' wrapped in quotes. Spaces are removed from the column side as well, so stored
                ' spaces never block a match.
                If chkInt(strSubName(index)) Then   '值為數值型態
                    condition = condition & " and replace([" & strSub(index).ToString & "],' ','')=" & strSubName(index)
                ElseIf strSubName(index).StartsWith("'") Then '字串，但有單引號
                    condition = condition & " and replace([" & strSub(index).ToString & "],' ','')=" & strSubName(index).Replace(" ", "").Trim & "'"
                Else
                    condition = condition & " and replace([" & strSub(index).ToString & "],' ','')='" & strSubName(index).Replace(" ", "").Trim & "'"
                End If
            Next
            ' Removes the leading " and " (5 characters). Split always returns at least one
            ' element, so at least one clause exists.
            condition = condition.Substring(5)
            r1 = _db1.OpenRecordset(selectStr + " where " + condition)
            r2 = _db2.OpenRecordset(selectStr + " where " + condition)

            ''''''''''''''''''''''''''''''''
            If r2.RecordCount = 0 Then
                ' No matching row in the second database counts as a failure, and the condition is
                ' logged.
                result = False
                _Log.WriteLine("error" & num & objName & "找不到" & condition)
                Return result
            End If

            ' A DAO RecordCount only counts the rows visited so far. MoveLast makes it the full
            ' count, and MoveFirst puts the cursor back on the row to compare.
            r2.MoveLast()
            r2.MoveFirst()
            If r2.RecordCount > 1 Then
                result = False
                _Log.WriteLine("error" & num & objName & "找到" & condition & "，但不止一筆")
                Return result
            End If
            ''''''''''''''''''''''''''''''''

            For index = 0 To strPro.Length - 1
                ' Field names lose Chr(0) characters and surrounding spaces before lookup. Values
                ' are compared as lowercase strings, so "ABC" and "abc" are equal. The first
                ' differing field ends the loop and is named in the log.
                If r1(r1.Fields(strPro(index).Replace(Chr(0), "").Trim).Name).Value.ToString.ToLower <> r2(r2.Fields(strPro(index).Replace(Chr(0), "").Trim).Name).Value.ToString.ToLower Then
                    result = False
                    _Log.WriteLine("error" & num & objName & "，因為" & r1.Fields(strPro(index).Replace(Chr(0), "").Trim).Name & "欄位錯誤")
                    Return result
                End If
            Next

            result = True
            _Log.WriteLine(num & objName & "資料正確")
            Return result

        Catch ex As Exception
            ' Any failure ends up here and is logged with its full text, including a missing field
            ' and a key list longer than its value list.
            result = False
            _Log.WriteLine(ex.ToString)
            Return result
        Finally '釋放資源
            ' Finally runs on every Return above, so whichever recordsets were opened get closed
            ' and their COM references released.
            If r1 IsNot Nothing Then
                r1.Close()
            End If
            If r1 IsNot Nothing Then
                Marshal.ReleaseComObject(r1)
            End If
            r1 = Nothing
            ' Sets r2 to Nothing inside the body, so it runs at most once.
            Do Until r2 Is Nothing
                r2.Close()
                Marshal.ReleaseComObject(r2)
                r2 = Nothing
            Loop
        End Try
    End Function
    ''' <summary>
    ''' Returns True when Convert.ToInt64 accepts the text: "12" and "-7" pass. "1.5", "abc", "" and
    ''' values beyond the Int64 range throw and give False.
    ''' </summary>
    Public Function chkInt(ByVal data As String) As Boolean
        Try
            Convert.ToInt64(data)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Compare type 4 (table use number)"
    ''' <summary>
    ''' objSub holds a 1-based record position. Both full tables are opened, moved to that row, and
    ''' the fields in propertyName are compared without regard to case.
    ''' </summary>
    Public Function Compare4() As Boolean
        Dim result = False  'Success
        Dim r1 = Nothing
        Dim r2 = Nothing

        Try
            Dim strPro() As String = propertyName.Split(",")
            Dim selectStr As String = "select * from " + objName
            r1 = _db1.OpenRecordset(selectStr)
            r2 = _db2.OpenRecordset(selectStr)
            Dim const_step = Convert.ToInt32(objSub)
            ' Move counts from the first record, so objSub "3" moves by 2 and lands on the third
            ' record.
            r1.Move(const_step - 1)
            r2.Move(const_step - 1)
            ''''''''''''''''''''''''''''''''
            If r2.EOF = True Then
                ' Past the end of the second table's rows, the check fails. Running past the end
                ' of the first table instead surfaces as an exception in the comparison.
                result = False
                _Log.WriteLine("error" & num & objName & "，因為移動記錄時錯誤")
                Return result
            End If
            ''''''''''''''''''''''''''''''''
            Dim index As Integer = 0
            ' Field names are used exactly as split and are not trimmed. A space after a comma
            ' therefore makes the lookup throw, and the check fails through Catch.
            For index = 0 To strPro.Length - 1
                '如果欄位值不一至
                If r1(strPro(index)).Value.ToString.ToLower <> r2(strPro(index)).Value.ToString.ToLower Then
                    result = False
                    _Log.WriteLine("error" & num & objName & "，因為" & strPro(index) & "欄位資料錯誤")
                    Return result
                End If
            Next
            result = True
            _Log.WriteLine(num & objName & "第" & const_step & "筆資料正確")
            Return result
        Catch ex As Exception
            result = False
            _Log.WriteLine(ex.ToString)
            Return result
        Finally '釋放資源
            If r1 IsNot Nothing Then
                r1.Close()
                Marshal.ReleaseComObject(r1)
            End If
            r1 = Nothing
            Do Until r2 Is Nothing
                r2.Close()
                Marshal.ReleaseComObject(r2)
                r2 = Nothing
            Loop
        End Try
    End Function
#End Region

#Region "Compare type 5 (Form or Report combobox selected value default)"
    ''' <summary>
    ''' Opens the same form in both instances and applies the same combobox item to each. It steps
    ''' both recordsets to the same row, then compares the values of the control that propertyName
    ''' locates on each form.
    ''' </summary>
    Public Function Compare5() As Boolean 'The combobox selected value of the form or report
        Dim result = False  'Success
        Try
            _ac2.DoCmd.OpenForm(objName, AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
            Dim form1 = _ac2.Forms(objName)
            Dim co11 = getControl(form1)
            If co11 Is Nothing Then
                result = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & objSub)
                Return result
            End If

            _ac1.DoCmd.OpenForm(objName, AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
            Dim form2 = _ac1.Forms(objName)
            Dim co21 = getControl(form2)


            Dim strPro() As String = propertyName.Split(",")
            form2.Recordset.Movefirst() '第一筆
            form1.Recordset.Movefirst() '第一筆
            ' Only the first character of propertyName gives the number of MoveNext steps: "2,..."
            ' reaches the third record, while "12,..." takes one step.
            Dim rnumc As Integer = Convert.ToInt32(propertyName.Substring(0, 1))
            For i = 1 To rnumc
                form2.Recordset.MoveNext()
                form1.Recordset.MoveNext()
            Next
            '---------------------------------------------------
            Dim co1 = getControl(form2, propertyName)
            Dim co2 = getControl(form1, propertyName)
            If co2 Is Nothing Then
                result = False
                ' The log text reads elements 4 and 1, so propertyName needs at least five
                ' comma-separated parts. Fewer parts throw and leave result False.
                _Log.WriteLine("error" & num & objName & "，因為找不到" & strPro(4) & strPro(1))
                Return result
            End If
            ' strPro(0) is the item index on both forms. The value is set from that item's bound
            ' data and the row is marked selected before the two controls are read.
            co21.value = co21.itemdata(Convert.ToInt32(strPro(0)))
            co21.selected(Convert.ToInt32(strPro(0))) = True
            co11.value = co11.itemdata(Convert.ToInt32(strPro(0)))
            co11.selected(Convert.ToInt32(strPro(0))) = True
            '-----------------------------------------
            If (co1.value.ToString.ToLower = co2.value.ToString.ToLower) Then
                result = True
                _Log.WriteLine(num & objName & "設定正確")
                Return result
            Else
                result = False
                _Log.WriteLine(num & objName & "設定錯誤")
                Return result
            End If
        Catch ex As Exception
            ' Result stays False, so the Return below reports failure.
            _Log.WriteLine(ex.ToString)
        End Try
        Return result
    End Function
#End Region

#Region "Compare type 29 (Form or Report combobox selected value stored)"  'The combobox selected value of the form or report
    ''' <summary>
    ''' Works only in _ac2. It selects combobox item strPro(0), saves, requeries the combobox, and
    ''' compares its value to the control that propertyName locates on the current record.
    ''' </summary>
    Public Function Compare29() As Boolean 'The combobox selected value of the form or report
        Dim result = False  'Success
        Try
            _ac2.DoCmd.OpenForm(objName, AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
            Dim form1 = _ac2.Forms(objName)
            Dim co11 = getControl(form1) 'form default value
            If co11 Is Nothing Then
                result = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & objSub)
                Return result
            End If

            Dim strPro() As String = propertyName.Split(",")
            form1.Recordset.Movefirst() '第一筆
            ' As in Compare5, only the first character of propertyName sets how many records to
            ' advance.
            Dim rnumc As Integer = Convert.ToInt32(propertyName.Substring(0, 1))
            For i = 1 To rnumc
                form1.Recordset.MoveNext()
            Next

            Dim co21 = getControl(form1, propertyName)
            If co21 Is Nothing Then
                result = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & strPro(4) & strPro(1))
                Return result
            End If
            co11.value = co11.itemdata(Convert.ToInt32(strPro(0)))
            co11.selected(Convert.ToInt32(strPro(0))) = True
            '-----------------------------------------
            _ac2.DoCmd.RunCommand(AcCommand.acCmdSave)
            co11.requery()
            If (co11.value.ToString.ToLower = co21.value.ToString.ToLower) Then
                result = True
                _Log.WriteLine(num & objName & "設定正確")
                Return result
            Else
                result = False
                _Log.WriteLine(num & objName & "設定錯誤")
                Return result
            End If
        Catch ex As Exception
            _Log.WriteLine(ex.ToString)
        End Try
        Return result
    End Function
#End Region

#Region "Compare type 6 (Form or Report control format default)"
    ''' <summary>
    ''' objType "5" opens a report and "4" opens a form, both in design view in _ac2. Any other type
    ''' leaves co as Nothing and fails.
    ''' </summary>
    Public Function Compare6() As Boolean
        Try
            Dim co As Object = Nothing
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, AcView.acViewDesign, , , AcWindowMode.acWindowNormal)
                co = _ac2.Reports(objName)
            ElseIf objType = "4" Then
                _ac2.DoCmd.OpenForm(objName, AcFormView.acDesign, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
                co = _ac2.Forms(objName)
            End If
            If co Is Nothing Then
                _Log.WriteLine("error:找不到報表或表單")
                Return False
            End If
            '------------------------------------------------------
            Dim strName() As String = objSubName.Split(",")
            ' A _StrScore of length 9 selects the horizontal check on left and width. Any other
            ' length checks top and height.
            If _StrScore.Length = 9 Then
                Dim ileft(strName.Length - 1), iwidth(strName.Length - 1) As Integer
                Dim j, i As Integer
                For i = 0 To strName.Length - 1
                    ' getControl receives "index,objSub,propertyName,name" for each name in
                    ' objSubName, in list order.
                    Dim propertyChk As String = CStr(i) + "," + objSub + "," + propertyName + "," + strName(i)
                    Dim co1 = getControl(co, propertyChk)
                    If co1 Is Nothing Then
                        _Log.WriteLine("error" & num & objName & "，因為找不到" & strName(i))
                        Return False
                    End If
                    ileft(i) = co1.left
                    iwidth(i) = co1.width
                Next

                ' Neighbouring controls in list order must not overlap. With left 100 and width
                ' 500, the first control ends at 600. A next left of 550 fails and names the
                ' second control, while 600 or more passes. A single name skips this loop.
                For j = 0 To ileft.Length - 2
                    If ileft(j) + iwidth(j) > ileft(j + 1) Then
                        _Log.WriteLine("error" & num & objName & "，因為" & strName(j + 1) & "的位置不對")
                        Return False
                    End If
                Next
            Else
                Dim itop(strName.Length - 1), iheight(strName.Length - 1) As Integer
                Dim i, j As Integer
                For i = 0 To strName.Length - 1
                    Dim propertyChk As String = CStr(i) + "," + objSub + "," + propertyName + "," + strName(i)
                    Dim co1 = getControl(co, propertyChk)
                    If co1 Is Nothing Then
                        _Log.WriteLine("error" & num & objName & "，因為找不到" & strName(i))
                        Return False
                    End If
                    itop(i) = co1.top
                    iheight(i) = co1.height
                Next

                ' The same rule applied vertically: each control's top plus height must not pass
                ' the next control's top.
                For j = 0 To itop.Length - 2
                    If itop(j) + iheight(j) > itop(j + 1) Then
                        _Log.WriteLine("error" & num & objName & "，因為" & strName(j + 1) & "的位置不對")
                        Return False
                    End If
                Next
            End If

            '-------------------------------------------------------------
            Dim result = True  'Success
            _Log.WriteLine(num & objName & "設定正確")
            Return result
            '--------------------------------------------------------------
        Catch ex As Exception
            Dim result = False  'error
            ' Logs only the exception message, not the full text that the other methods write.
            _Log.WriteLine("error" & ex.Message)
            Return result
        End Try
    End Function
#End Region
End Class
