' Checks a second Access database (_db2/_ac2) against a reference database (_db1/_ac1) by
' comparing query results, record values, list-control selections and control layout. Each check
' writes one result line to _Log and returns True or False. Every Compare method reads its inputs
' from comma-separated shared fields (objName, objSub, objSubName, propertyName) and labels log
' lines with num, so those fields must be set before the call. Exceptions are caught and logged
' rather than thrown.
Imports Microsoft.Office.Interop.Access
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class AccessScore

#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Pairs objSub(k) with objSubName(k) to build a WHERE clause, runs the same query on both
    ''' databases, and requires exactly one match in _db2. It then compares the listed fields as
    ''' lower-cased strings. Example: objSub "ID,Name" with objSubName "3,Amy" gives " and ID=3 and
    ''' Name='Amy'".
    ''' </summary>
    Public Function Compare3() As Boolean
        Dim pass As Boolean = False
        Dim rs1 = Nothing
        Dim rs2 = Nothing
        Try

            Dim arrObjSub() As String = objSub.Split(",")
            Dim arrObjSubName() As String = objSubName.Split(",")
            Dim arrPropertyName() As String = propertyName.Split(",")
            Dim strWhere = ""
            Dim k = 0
            Dim strsql As String = ""
            ' The test is case-sensitive and requires "select" at position 0, so a query written
            ' as "SELECT ..." gets the "select * from " prefix added.
            If objName.IndexOf("select") = 0 Then
                strsql = objName
            Else
                strsql = "select * from " & objName
            End If
            For k = 0 To arrObjSub.Length - 1
                If (chkInt(arrObjSubName(k))) Then
                    strWhere = strWhere & " and " & arrObjSub(k).ToString & "=" & arrObjSubName(k)
                Else
                    ' A value that already starts with a quote gets only the closing quote, so
                    ' 'Amy becomes ='Amy'.
                    If (arrObjSubName(k).StartsWith("'")) Then
                        strWhere = strWhere & " and " & arrObjSub(k).ToString & "=" & arrObjSubName(k) & "'"
                    Else
                        strWhere = strWhere & " and " & arrObjSub(k).ToString & "='" & arrObjSubName(k) & "'"
                    End If

                End If

            Next
            ' Strips the leading " and " (five characters) left by the first loop pass, leaving
            ' "ID=3 and Name='Amy'".
            strWhere = strWhere.Substring(5)
            rs1 = _db1.OpenRecordset(strsql & " where " & strWhere)
            rs2 = _db2.OpenRecordset(strsql & " where " & strWhere)
            ' DAO's RecordCount counts only the records visited so far, so moving to the last
            ' record makes the count exact before the 0 and >1 checks.
            If Not rs2.EOF Then
                rs2.MoveLast()
                rs2.MoveFirst()
            End If
            If rs2.RecordCount = 0 Then
                pass = False
                Call _Log.WriteLine("error" & num & objName & "找不到" & strWhere)
                Return pass
            ElseIf rs2.RecordCount > 1 Then
                pass = False
                Call _Log.WriteLine("error" & num & objName & "找到" & strWhere & "，但不止一筆")
                Return pass
            End If
            Dim i = 0
            For i = 0 To arrPropertyName.Length - 1
                ' Fields are looked up by name in each recordset, and each comparison uses the
                ' current (first) row. rs1 is compared without a count check of its own.
                If rs1(rs1.Fields(arrPropertyName(i)).Name).Value.ToString.ToLower <> rs2(rs2.Fields(arrPropertyName(i)).Name).Value.ToString.ToLower Then
                    pass = False
                    Call _Log.WriteLine("error" & num & objName & "，因為" & arrPropertyName(i) & "欄位錯誤")
                    Return pass
                End If

            Next

            pass = True
            Call _Log.WriteLine(num & objName & "資料正確")

            Return pass
        Catch ex As Exception
            pass = False
            Call _Log.WriteLine(ex.ToString)
            Return pass
        Finally
            ' Closing and releasing the COM recordsets lets Access drop its references. The rs2
            ' loop runs at most once because it sets rs2 to Nothing.
            If rs1 IsNot Nothing Then
                rs1.Close()
            End If
            If rs1 IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rs1)
            End If
            rs1 = Nothing

            Do While Not rs2 Is Nothing
                rs2.Close()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rs2)
                rs2 = Nothing
            Loop
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the text converts to a 64-bit integer, e.g. "42" or "-7". "3.5", "abc" and
    ''' "" throw and return False. Compare3 uses it to decide whether a value goes into the WHERE
    ''' clause unquoted.
    ''' </summary>
    Public Function chkInt(ByVal data As String) As Boolean
        Try
            Dim aa As Long = Convert.ToInt64(data) '確認資料格式為數字
            Return True
        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Compares one record, chosen by position, across the whole table objName. objSub holds the
    ''' 1-based record number, and propertyName lists the fields to compare as lower-cased strings.
    ''' </summary>
    Public Function Compare4() As Boolean
        Dim pass As Boolean = False
        Dim rs1 = Nothing
        Dim rs2 = Nothing

        Try
            Dim arrPropertyName() As String = propertyName.Split(",")
            Dim i = 0
            Dim sPath As String = "select * from " & objName
            rs1 = _db1.OpenRecordset(sPath)
            rs2 = _db2.OpenRecordset(sPath)
            Dim intRecord As Integer = Convert.ToInt32(objSub)
            ' Move is relative to the first record, so objSub "3" gives Move(2) and lands on the
            ' third record. Only rs2 is checked for running past the end.
            rs1.Move(intRecord - 1)
            rs2.Move(intRecord - 1)
            If rs2.EOF = True Then
                pass = False
                Call _Log.WriteLine("error" & num & objName & "，因為移動記錄時錯誤")
                Return pass
            End If
            For i = 0 To arrPropertyName.Length - 1
                If rs1(arrPropertyName(i)).Value.ToString.ToLower <> rs2(arrPropertyName(i)).Value.ToString.ToLower Then
                    pass = False
                    Call _Log.WriteLine("error" & num & objName & "，因為" & arrPropertyName(i) & "欄位資料錯誤")
                    Return pass
                End If

            Next

            pass = True
            Call _Log.WriteLine(num & objName & "第" & intRecord & "筆資料正確")

            Return pass
        Catch ex As Exception
            pass = False
            Call _Log.WriteLine(ex.ToString)
            Return pass
        Finally
            If rs1 IsNot Nothing Then
                rs1.Close()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rs1)
            End If
            rs1 = Nothing

            Do While Not rs2 Is Nothing
                rs2.Close()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rs2)
                rs2 = Nothing
            Loop

        End Try

    End Function
    ''' <summary>
    ''' Opens form objName in both Access instances and gets a control from each via getControl.
    ''' Both form recordsets are advanced to the same record, and both lists select the same row.
    ''' The value of the control named by propertyName is then compared.
    ''' </summary>
    Public Function Compare5() As Boolean
        Dim pass As Boolean = False
        Try
            _ac2.DoCmd.OpenForm(objName, AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
            Dim frms2 = _ac2.Forms(objName)
            Dim ctrl2 = getControl(frms2)
            If ctrl2 Is Nothing Then
                pass = False
                Call _Log.WriteLine("error" & num & objName & "，因為找不到" & objSub)
                Return pass
            End If

            ' The second database is opened and checked first, so if its control is missing the
            ' method returns without opening the form in _ac1.
            _ac1.DoCmd.OpenForm(objName, AcFormView.acNormal, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
            Dim frms1 = _ac1.Forms(objName)
            Dim ctrl1 = getControl(frms1)
            Dim arrpropertyName() As String = propertyName.Split(",")
            frms1.Recordset.Movefirst()
            frms2.Recordset.Movefirst()
            ' Only the first character of propertyName is read as the number of MoveNext steps.
            ' "2,..." advances two records, ending on the third.
            Dim intRecordCount As Integer = Convert.ToInt32(propertyName.Substring(0, 1))
            Dim i As Integer
            For i = 1 To intRecordCount
                frms1.Recordset.MoveNext()
                frms2.Recordset.MoveNext()
            Next
            Dim c1 = getControl(frms1, propertyName)
            Dim c2 = getControl(frms2, propertyName)
            If c2 Is Nothing Then
                pass = False
                Call _Log.WriteLine("error" & num & objName & "，因為找不到" & arrpropertyName(4) & arrpropertyName(1))
                Return pass
            End If

            ' Element 0 of propertyName serves as the row index into both lists. It sets the value
            ' from itemdata and marks the row as selected before c1 and c2 are compared.
            ctrl1.value = ctrl1.itemdata(Convert.ToInt32(arrpropertyName(0)))
            ctrl1.selected(Convert.ToInt32(arrpropertyName(0))) = True
            ctrl2.value = ctrl2.itemdata(Convert.ToInt32(arrpropertyName(0)))
            ctrl2.selected(Convert.ToInt32(arrpropertyName(0))) = True
            If c1.value.ToString.ToLower = c2.value.ToString.ToLower Then
                pass = True
                Call _Log.WriteLine(num & objName & "設定正確")
                Return pass
            End If
            pass = False
            Call _Log.WriteLine(num & objName & "設定錯誤")
            Return pass

        Catch ex As Exception
            Call _Log.WriteLine(ex.ToString)
            Return pass
        End Try
    End Function
    ''' <summary>
    ''' Opens report (objType "5") or form (objType "4") in design view in _ac2 only. It looks up
    ''' each control named in objSubName and requires them to follow one another without overlap.
    ''' The check is horizontal when _StrScore has length 9 and vertical otherwise.
    ''' </summary>
    Public Function Compare6() As Boolean
        Dim pass As Boolean = False
        Try
            Dim sign = Nothing
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, AcView.acViewDesign)
                sign = _ac2.Reports(objName)
            ElseIf objType = "4" Then
                _ac2.DoCmd.OpenForm(objName, AcFormView.acDesign, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)
                sign = _ac2.Forms(objName)
            End If
            ' Any other objType leaves sign as Nothing and fails here.
            If sign Is Nothing Then
                Call _Log.WriteLine("error:找不到報表或表單")
                Return False
            End If
            Dim arrobjSubName = objSubName.Split(",")
            If _StrScore.Length = 9 Then
                Dim ctrl_left(arrobjSubName.Length - 1) As Integer
                Dim ctrl_Width(arrobjSubName.Length - 1) As Integer
                Dim i As Integer = 0
                For i = 0 To arrobjSubName.Length - 1
                    ' The lookup key sent to getControl is
                    ' "index,objSub,propertyName,controlName".
                    Dim strsand As String = i & "," & objSub & "," & propertyName & "," & arrobjSubName(i)
                    Dim ctrl_X = getControl(sign, strsand)
                    If ctrl_X Is Nothing Then
                        pass = False
                        Call _Log.WriteLine("error" & num & objName & "，因為找不到" & arrobjSubName(i))
                        Return False
                    End If

                    ctrl_left(i) = ctrl_X.left
                    ctrl_Width(i) = ctrl_X.width
                Next
                ' Only adjacent pairs are checked, in the order listed in objSubName. Lefts 0 and
                ' 1000 with a first width of 1200 give 1200 > 1000, which fails and names the
                ' second control. Edges that exactly touch pass.
                For i = 0 To ctrl_left.Length - 2
                    If ctrl_left(i) + ctrl_Width(i) > ctrl_left(i + 1) Then
                        pass = False
                        Call _Log.WriteLine("error" & num & objName & "，因為" & arrobjSubName(i + 1) & "的位置不對")
                        Return False
                    End If
                Next

            Else
                Dim ctrl_top(arrobjSubName.Length - 1) As Integer
                Dim ctrl_height(arrobjSubName.Length - 1) As Integer
                Dim i As Integer = 0
                For i = 0 To arrobjSubName.Length - 1
                    Dim strsand As String = i & "," & objSub & "," & propertyName & "," & arrobjSubName(i)
                    Dim ctrl_X = getControl(sign, strsand)
                    If ctrl_X Is Nothing Then
                        pass = False
                        Call _Log.WriteLine("error" & num & objName & "，因為找不到" & arrobjSubName(i))
                        Return False
                    End If

                    ctrl_top(i) = ctrl_X.top
                    ctrl_height(i) = ctrl_X.height
                Next
                ' Same rule applied vertically: the top plus height of each control must not
                ' exceed the top of the next control.
                For i = 0 To ctrl_top.Length - 2
                    If ctrl_top(i) + ctrl_height(i) > ctrl_top(i + 1) Then
                        pass = False
                        Call _Log.WriteLine("error" & num & objName & "，因為" & arrobjSubName(i + 1) & "的位置不對")
                        Return False
                    End If
                Next

            End If

            pass = True
            Call _Log.WriteLine(num & objName & "設定正確")
            Return pass
        Catch ex As Exception
            pass = False
            Call _Log.WriteLine("error" & ex.Message)
            Return pass
        End Try

    End Function


End Class
