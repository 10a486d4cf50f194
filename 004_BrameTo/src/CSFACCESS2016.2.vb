' Resolves one object in one of two Access databases (a table definition, recordset, query
' definition, form, report, relation, import/export specification, macro or module) and can return
' a member of it. sType picks the stored database and application pair (_db1/_ac1 or _db2/_ac2).
' objType, objName, objSub, objSubName and compare come from shared class state, so they must be
' set before each call. Form and report cases open the object through the application's DoCmd,
' which changes the state of the open application. Any exception is logged with num and the method
' returns Nothing.
Imports System.IO
Imports Microsoft.Office.Interop
Partial Public Class CSFACCESS2016
    Public Function [getObject](ByVal sType As Integer, Optional cell As Integer = 0) As Object
        Dim _db As Access.Dao.Database, _objl As Object
        Dim _ac As Access.Application
        Dim rtn As Object = Nothing
        ' For an sType other than 1 or 2, _db and _ac stay Nothing, so any branch that uses them
        ' throws and the Catch returns Nothing.
        If sType = 1 Then
            _db = _db1
            _ac = _ac1
        ElseIf sType = 2 Then
            _db = _db2
            _ac = _ac2
        End If
        _objl = Nothing
        Try
            If objType = 1 Then
                ' Tables
                _objl = _db.TableDefs(objName)
                ' objSub chooses what to return. "X" gives the TableDef itself, "field" and
                ' "index" look up by name in objSubName, "fields_count" looks up by position
                ' (objSubName parsed as an integer), and "fields" gives the whole collection.
                Select Case objSub
                    Case "X"
                        rtn = _objl
                    Case "field"
                        rtn = _objl.fields(objSubName)
                    Case "fields"
                        rtn = _objl.fields
                    Case "fields_count"
                        rtn = _objl.fields(CInt(objSubName))
                    Case "index"
                        rtn = _objl.indexes(objSubName)
                    Case Else
                        ' A compound objSub of "index,field" pairs with objSubName
                        ' "IndexName,FieldName". For example, objSubName "PK,ID" returns
                        ' indexes("PK").fields("ID"). Any other comma form leaves rtn as Nothing.
                        If objSub.IndexOf(",") > -1 Then
                            Dim objSuba() As String = objSub.Split(",")
                            Dim objSubNamea() As String = objSubName.Split(",")
                            If objSuba(0) = "index" Then
                                Dim bb2 = Nothing
                                bb2 = _objl.indexes(objSubNamea(0))
                                If objSuba(1) = "field" Then
                                    rtn = bb2.fields(objSubNamea(1))
                                End If
                            End If
                        End If
                End Select
            ElseIf objType = 2 Then
                ' Query and SQL
                If objName.ToLower.IndexOf("select") > -1 Then
                    _objl = _db.OpenRecordSet(objName)
                Else
                    _objl = _db.OpenRecordSet("select * from " & objName)
                End If

                Select Case objSub
                    Case "field"
                        rtn = _objl.fields(objSubName)
                    Case "fields_count"
                        rtn = _objl.fields(CInt(objSubName))
                    Case "fields"
                        rtn = _objl.fields
                    Case "recordset"
                        ' Opens a second recordset from the first, then closes the first. MoveLast
                        ' followed by MoveFirst fully populates the result so its RecordCount is
                        ' complete. The BOF And EOF test skips the moves on an empty set, where
                        ' they would fail.
                        rtn = _objl.openrecordset
                        _objl.Close()
                        If Not (rtn.BOF And rtn.EOF) Then
                            rtn.movelast()
                            rtn.movefirst()
                        End If
                    Case Else
                        rtn = _objl
                End Select
            ElseIf objType = 3 Then
                ' Querydefs
                _objl = _db.QueryDefs(objName)
                Select Case objSub
                    Case "field"
                        rtn = _objl.fields(objSubName)
                    Case "fields_count"
                        rtn = _objl.fields(CInt(objSubName))
                    Case "fields"
                        rtn = _objl.fields
                    Case "parameter"
                        ' Parameters are looked up by position, not by name.
                        rtn = _objl.parameters(CInt(objSubName))
                    Case Else
                        rtn = _objl
                End Select
            ElseIf objType = 4 Then
                ' Forms
                _ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                _objl = _ac.Forms(objName)
                'Fields Design View
                Select Case objSub
                    Case "section"
                        rtn = _objl.Section(CInt(objSubName))
                    Case "cancel_section"
                        rtn = _objl
                    Case "X"
                        rtn = _objl
                    Case Else
                        rtn = getControl(_objl)
                End Select
            ElseIf objType = 5 Then
                ' Report
                _ac.DoCmd.OpenReport(objName, Access.AcView.acViewDesign)
                _objl = _ac.Reports(objName)
                Select Case objSub
                    Case "X"
                        rtn = _objl
                    Case "grouplevel"
                        rtn = _objl.grouplevel(CInt(objSubName))
                    Case "section"
                        rtn = _objl.section(CInt(objSubName))
                    Case "printer"
                        rtn = _objl.printer
                    Case Else
                        ' When compare is "25", objSub has the form "type,index" and objSubName is
                        ' split at its first comma only. For example, objSub "a,2" with objSubName
                        ' "A,B,C" passes getControlType("a"), 2, "A" and "B,C" to getControl_part.
                        If (compare = "25") Then
                            Dim ctlType As String
                            ctlType = getControlType(objSub.Split(",")(0))
                            rtn = getControl_part(_objl, ctlType, CInt(objSub.Split(",")(1)), objSubName.Split(",")(0), objSubName.Substring(objSubName.IndexOf(",") + 1))
                        Else
                            rtn = getControl(_objl)
                        End If
                End Select
            ElseIf objType = 7 Then
                Dim tmp As Integer
                ' A numeric objName picks a relation by position. Any other value picks it by
                ' name.
                If Integer.TryParse(objName, tmp) Then
                    _objl = _db.Relations(CInt(objName))
                Else
                    _objl = _db.Relations(objName)
                End If

                ' objSub values other than these two leave rtn as Nothing.
                Select Case objSub
                    Case "X"
                        rtn = _objl
                    Case "fields_count"
                        rtn = _objl.fields(CInt(objSubName))
                End Select
            ElseIf objType = 8 Then
                ' open table
                _objl = _db.OpenRecordSet(objName)
                Select Case objSub
                    Case "X"
                        rtn = _objl
                End Select
            ElseIf objType = 9 Then
                'modul event
                _ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                _ac.DoCmd.OpenModule(objSub)
                rtn = _ac.Modules(objSub).Lines(1, 100)
            ElseIf objType = 10 Then
                ' open table
                If objName.ToLower.IndexOf("select") > -1 Then
                    ' Type 10 acts only on SQL text containing "select"; any other objName returns
                    ' Nothing. The value of field objSub in the current row must itself expose
                    ' Fields, which are indexed by objSubName. An empty recordset is closed and
                    ' Nothing is returned.
                    Dim objRS As Object = _db.OpenRecordSet(objName)
                    If objSub = "recordset" Then
                        rtn = objRS
                    Else
                        If objRS.Recordcount > 0 Then
                            _objl = objRS(objSub).Value.Fields(CInt(objSubName))
                            rtn = _objl
                        Else
                            objRS.Close()
                            rtn = Nothing
                        End If
                    End If
                End If
            ElseIf objType = 11 Then
                ' import Export setting 
                rtn = _ac.CurrentProject.ImportExportSpecifications(CInt(objName))
            ElseIf objType = 12 Then
                ' popup form 
                is_modal = False
                _ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                _ac.Forms(objName).PopUp = True
                ' is_modal is first set to False so it has a defined value if opening fails. It
                ' then records the form's original Modal setting before PopUp is forced on and
                ' Modal is forced off.
                is_modal = _ac.Forms(objName).Modal
                _ac.Forms(objName).Modal = False
                ' The form is closed with a save so the PopUp and Modal changes apply when it is
                ' reopened in normal view.
                _ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSaveYes)
                _ac.DoCmd.OpenForm(objName, Access.AcFormView.acNormal, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                _objl = _ac.Forms(objName)
                'Fields Design View
                Select Case objSub
                    ' In this branch and in type 13, the section and cancel keys are the literal
                    ' strings shown, not the English keys used by type 4.
                    Case "區段"
                        rtn = (_objl.Section(CInt(objSubName)))
                    Case "X"
                        rtn = _objl
                    Case Else
                        rtn = getControl(_objl)
                End Select
            ElseIf objType = 13 Then
                ' Opens the form in normal view as it is stored, without changing its design
                ' first.
                _ac.DoCmd.OpenForm(objName, Access.AcFormView.acNormal, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                _objl = _ac.Forms(objName)
                'Fields Design View
                Select Case objSub
                    Case "區段"
                        rtn = (_objl.Section(CInt(objSubName)))
                    Case "取消區段"
                        rtn = (_objl)
                    Case "X"
                        rtn = _objl
                    Case Else
                        rtn = getControl(_objl)
                End Select
            ElseIf objType = 14 Then
                rtn = _ac.CurrentProject.AllMacros(objName)
            ElseIf objType = 15 Then
                _ac.DoCmd.OpenModule(objName)
                rtn = _ac.Modules(objName)
            ElseIf objType = 16 Then
                _ac.DoCmd.OpenModule(objName)
                rtn = _ac.Modules(objName).Lines(1, 100)
            End If
            Return rtn
        Catch ex As Exception
            ' Every failure becomes Nothing, so a caller cannot tell an error apart from a case
            ' that left rtn unset.
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return Nothing
        End Try

    End Function

End Class
