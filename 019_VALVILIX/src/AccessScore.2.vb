' Resolves a DAO or Access object from one of two open database and application pairs, chosen by
' sType. The kind of object comes from the class field objType, its name from objName, and the
' part to return from objSub and objSubName, so these fields must be set before each call. Tables,
' recordsets, queries and relations are read through the DAO Database. Forms, reports, modules and
' import/export specifications go through the Access Application, which opens the object first.
' Any exception is logged and makes the result Nothing.
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Access

Imports System.IO

Partial Public Class AccessScore

    Public Function getObject(ByVal sType As Integer, Optional ByVal cell As Integer = 0) As Object
        Dim obj As Object = Nothing
        Dim objList As String = ""

        Dim db As Database
        Dim ac As Microsoft.Office.Interop.Access.Application

        Dim row As Object

        ' sType 1 selects the first pair and 2 the second; no other value assigns db or ac.
        If sType = 1 Then
            db = _db1
            ac = _ac1

        ElseIf sType = 2 Then
            db = _db2
            ac = _ac2
        End If

        row = Nothing

        Try
            ' Type 1 is a table definition. 欄位 looks up a field by the name in objSubName, 欄位數 by
            ' the position parsed from objSubName, and 欄數 returns the whole Fields collection.
            If objType = 1 Then
                row = db.TableDefs.Item(objName)

                Select Case objSub
                    Case "X"
                        obj = row
                    Case "欄位"
                        obj = row.fields(objSubName)
                    Case "欄數"
                        obj = row.fields
                    Case "欄位數"
                        obj = row.fields(Convert.ToInt32(objSubName))
                    Case "索引"
                        obj = row.indexes(objSubName)
                    Case Else
                        ' A comma-joined objSub pairs with a comma-joined objSubName. For example,
                        ' 索引,欄位 with PK,ID returns field ID of index PK.
                        If objSub.IndexOf(",") > -1 Then
                            Dim temp() As String = objSub.Split(",")
                            Dim temp1() As String = objSubName.Split(",")

                            If temp(0) = "索引" Then
                                Dim tableIndex As Object = Nothing
                                tableIndex = row.indexes(temp1(0))

                                If temp(1) = "欄位" Then
                                    obj = tableIndex.fields(temp1(1))
                                End If
                            End If
                        End If
                End Select
            ElseIf objType = 2 Then

                ' Any objName that contains select, in any case, is run as SQL unchanged. Any
                ' other name is treated as a table or query, so Orders becomes select * from
                ' Orders.
                If objName.ToLower.IndexOf("select") > -1 Then
                    row = db.OpenRecordset(objName)
                Else
                    row = db.OpenRecordset("select * from " & objName)
                End If
                Select Case objSub
                    Case "欄位"
                        obj = row.fields(objSubName)
                    Case "欄位數"
                        obj = row.fields(Convert.ToInt32(objSubName))
                    Case "欄數"
                        obj = row.fields
                    Case "記錄集"
                        ' 記錄集 opens a second recordset from the first and closes the first, so
                        ' only the new one is returned.
                        obj = row.openrecordset
                        row.close()
                        ' MoveLast then MoveFirst makes DAO's RecordCount cover every row and puts
                        ' the cursor back on the first one. An empty recordset is returned as it is.
                        If Not obj.EOF Then
                            obj.movelast()
                            obj.movefirst()
                        End If
                    Case Else
                        obj = row
                End Select
            ElseIf objType = 3 Then
                ' Type 3 is a saved query. 參數 returns the parameter at the position given in
                ' objSubName.
                row = db.QueryDefs.Item(objName)

                Select Case objSub
                    Case "欄位"
                        obj = row.fields(objSubName)
                    Case "欄位數"
                        obj = row.fields(Convert.ToInt32(objSubName))
                    Case "欄數"
                        obj = row.fields
                    Case "參數"
                        obj = row.parameters(Convert.ToInt32(objSubName))
                    Case Else
                        obj = row
                End Select
            ElseIf objType = 4 Then
                ' Forms are opened in design view so that their layout can be read. 區段 returns the
                ' section whose number is in objSubName. Other sub-kinds are resolved by
                ' getControl on the form.
                ac.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                row = ac.Forms.Item(objName)


                Select Case objSub
                    Case "區段"
                        obj = row.Section(Convert.ToInt32(objSubName))
                    Case "取消區段"
                        obj = row
                    Case "X"
                        obj = row
                    Case Else
                        ' 代入函數
                        obj = getControl(row)
                End Select
            ElseIf objType = 5 Then
                ' Reports are also opened in design view. 分組 returns a grouping level by number,
                ' and 列印 returns the report's Printer.
                ac.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                row = ac.Reports.Item(objName)

                Select Case objSub
                    Case "X"
                        obj = row

                    Case "分組"
                        obj = row.GroupLevel(Convert.ToInt32(objSubName))

                    Case "區段"
                        obj = row.Section(Convert.ToInt32(objSubName))

                    Case "列印"
                        obj = row.Printer

                    Case Else
                        obj = getControl(row)
                End Select

            ElseIf objType = 7 Then
                ' Relations are looked up by position, so objName must hold a number here.
                row = db.Relations.Item(Convert.ToInt32(objName))
                Select Case objSub
                    Case "X"
                        obj = row
                    Case "欄位數"
                        obj = row.fields(Convert.ToInt32(objSubName))
                End Select
            ElseIf objType = 8 Then
                row = db.OpenRecordset(objName)
                Select Case objSub
                    Case "X"
                        obj = row
                End Select
            ElseIf objType = 9 Then
                ac.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

                ac.DoCmd.OpenModule(objSub)
                obj = ac.Modules(objSub).Lines(1, 100)

            ElseIf objType = 10 Then
                ' Type 10 reads only the first row of the query. The field named objSub holds a
                ' nested recordset, and the field at position objSubName within it is returned. If
                ' there are no rows, the recordset is closed and Nothing is returned.
                If objName.ToLower.IndexOf("select") > -1 Then

                    Dim rs As Object = db.OpenRecordset(objName)
                    If rs.EOF Then
                        rs.Close()
                    Else
                        row = rs(objSub).Value.Fields(Convert.ToInt32(objSubName))

                        obj = row
                    End If
                End If
            ElseIf objType = 11 Then
                ' The import/export specification is taken by the index held in objName.
                obj = ac.CurrentProject.ImportExportSpecifications.Item(Convert.ToInt32(objName))

            ElseIf objType = 12 Then

                ' Type 12 makes the form a non-modal pop-up, saves that change in design view,
                ' then reopens the form in normal view. is_modal keeps the Modal setting the form
                ' had before the change.
                is_modal = False

                ac.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

                ac.Forms(objName).PopUp = True

                is_modal = ac.Forms(objName).Modal

                ac.Forms(objName).Modal = False

                ac.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSaveYes)

                ac.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                row = ac.Forms.Item(objName)

                Select Case objSub
                    Case "區段"
                        obj = row.Section(Convert.ToInt32(objSubName))
                    Case "X"
                        obj = row
                    Case Else
                        ' 代入函數
                        obj = getControl(row)
                End Select

            ElseIf objType = 13 Then
                ' Type 13 opens the form in normal view as it is, with no design changes.
                ac.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                row = ac.Forms.Item(objName)
                Select Case objSub
                    Case "區段"
                        obj = row.Section(Convert.ToInt32(objSubName))

                    Case "取消區段"
                        obj = row
                    Case "X"
                        obj = row
                    Case Else
                        ' 代入函數
                        obj = getControl(row)
                End Select
            Else
            End If

            getObject = obj
        Catch ex As Exception
            ' The failure is logged with num and the exception message, and the caller gets
            ' Nothing instead of an exception.
            _Log.WriteLine(num & " error =>" & ex.Message)
            getObject = Nothing
        End Try
    End Function

End Class
