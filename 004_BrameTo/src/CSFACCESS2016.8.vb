' Grades Access exercises by checking properties in one of two objects handed in, or by comparing
' them, and then tears the session down. Each Compare routine reads its settings from the shared
' _StrScore row, objSubName and propertyName. Each one writes a success or "error" line to _Log,
' prefixed with num, and returns True or False. Close must run last: it closes both database
' handles, quits both instances through _ac1 and _ac2, and then deletes the working copies.
' delTempFile removes the per-exam files listed in the comma-separated file-name fields.
Imports System.IO
Partial Public Class CSFACCESS2016
    Public AppPath As String = ""
    ''' <summary>
    ''' Only delTempFile sets this, copying _aAcdbPath into it, and its loop then deletes files
    ''' under this folder.
    ''' </summary>
    Public AnsFilePath As String = ""

    Private _fileCount As Integer = 0
    Private _Score As Integer = 0
    Private _eScore As Integer = 0
    Private _eType As Integer = 0

    Private is_modal As Boolean = False
    Public AnsPath As String = ""
    Private _err_msg As String = ""
    Public examin_number As String = ""

#Region "屬性比對"

    ''' <summary>
    ''' Checks that the named controls sit in the listed order without overlapping, returning on the
    ''' first failure. _StrScore(10) chooses the axis: 1 means vertical (top/height) and 2 means
    ''' horizontal (left/width). Any other mode falls through and returns the default False. For
    ''' example, if the first control has top 10 and height 20, position becomes 30, so a next
    ''' control with top 25 fails.
    ''' </summary>
    Public Function Compare24(ByVal o2 As Object) As Boolean
        Compare24 = Nothing
        Dim isOK As Boolean = False

        If CDbl(Me._StrScore(10)) = 1 Then
            Dim strControl As String = getControlType(Me.objSubName.Split(",")(0))
            ' _StrScore(9) holds the control names, comma separated, in the order they must
            ' appear.
            Dim k() As String = Me._StrScore(9).Split(",")
            Dim position As Integer = -1
            For i As Integer = 0 To k.Length - 1
                Dim o As Object = getControl_part(o2, strControl, Me.objSubName.Split(",")(1), Me.propertyName, k(i))
                If o Is Nothing Then
                    isOK = False
                    _Log.WriteLine("error" & num & "設定錯誤，因為找不到物件" & k(i))
                    Return isOK
                Else
                    ' The first control only seeds position with its far edge, so a list with one
                    ' name always passes once that control is found.
                    If position = -1 Then
                        position = o.top + o.height
                        isOK = True
                    Else
                        Dim new_position As Integer = o.top + o.height
                        ' Each control is compared only with the bottom edge of the control just
                        ' before it. The next comparison then uses this control's own bottom edge.
                        If o.top < position Then
                            isOK = False
                            _Log.WriteLine("error" & num & "設定錯誤，因為在" & o.name & "旳上方位置:" & o.top & "不可小於" & position)
                            Return isOK
                        Else
                            position = new_position
                            isOK = True
                        End If
                    End If
                End If
            Next
            _Log.WriteLine(num & "設定正確")
            Return (isOK)
        ElseIf CDbl(Me._StrScore(10)) = 2 Then
            ' Same procedure as mode 1, but it uses left and width, so the controls must run from
            ' left to right without overlapping.
            Dim strControl As String = getControlType(Me.objSubName.Split(",")(0))
            Dim k() As String = Me._StrScore(9).Split(",")
            Dim position As Integer = -1
            For i As Integer = 0 To k.Length - 1
                Dim o As Object = getControl_part(o2, strControl, Me.objSubName.Split(",")(1), Me.propertyName, k(i))
                If o Is Nothing Then
                    isOK = False
                    _Log.WriteLine("error" & num & "設定錯誤，因為找不到物件" & k(i))
                    Return isOK
                Else
                    If position = -1 Then
                        position = o.left + o.width
                        isOK = True
                    Else
                        Dim new_position As Integer = o.left + o.width
                        If o.left < position Then
                            isOK = False
                            _Log.WriteLine("error" & num & "設定錯誤，因為在" & o.name & "旳左方位置:" & o.left & "不可小於" & position)
                            Return isOK
                        Else
                            position = new_position
                            isOK = True
                        End If
                    End If
                End If
            Next
            _Log.WriteLine(num & "設定正確")
            Return (isOK)
        End If

    End Function
    ''' <summary>
    ''' Passes only if every keyword in _StrScore(9) appears as a whole word in the property text.
    ''' For example, a value "bold italic" satisfies "italic,bold" but fails "bold,underline". The
    ''' order of the words is ignored and the match ignores case.
    ''' </summary>
    Public Function Compare22(ByVal o2 As Object) As Boolean
        Compare22 = Nothing

        Dim isOK As Boolean = False
        If o2 Is Nothing Then
            isOK = False
            _Log.WriteLine("error" & num & Me.objName & "，因為找不到" & Me.objSubName)
            Return (False)
        Else
            Try
                Dim outPut0 As String
                ' A propertyName of "x", in any case, means o2 itself is converted to text instead
                ' of one of its properties being read.
                If Me.propertyName.ToLower() <> "x" Then
                    outPut0 = CallByName(o2, Me.propertyName, CallType.Get).ToString().ToLower()
                Else
                    outPut0 = o2.ToString()
                End If

                Dim IdStr As String = Me._StrScore(9)

                Dim TypeStr() As String = IdStr.ToLower().Split(",")

                Dim j As Integer = 0
                ' The value is split on single spaces, so a keyword only matches a whole token,
                ' not part of a word.
                Dim oarr() As String = outPut0.Split(" ")
                For j = 0 To TypeStr.Length - 1
                    Dim isNormal As Boolean = False
                    For d = 0 To oarr.Length - 1
                        If oarr(d).ToString.ToLower() = TypeStr(j).ToString.ToLower() Then
                            isNormal = True
                            Exit For
                        End If
                    Next

                    If isNormal = False Then
                        isOK = False
                        _Log.WriteLine("error" & num & Me.objName & "設定錯誤，因為在" & Me.propertyName & "屬性找不到" & TypeStr(j))
                        Return isOK
                    End If
                Next

                isOK = True
                _Log.WriteLine(num & Me.objName & "設定正確")
                Return isOK

            Catch ex As Exception
                isOK = False
                _Log.WriteLine("error" & ex.Message)
                Return isOK
            End Try
        End If
    End Function
    ''' <summary>
    ''' Runs two parameter queries with identical arguments and requires the chosen property of
    ''' their result sets to match as lowercase text.
    ''' </summary>
    Public Function Compare23(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare23 = Nothing
        Dim isOK As Boolean = False
        If o2 Is Nothing Then
            isOK = False
            _Log.WriteLine("error" & num & Me.objName & "，因為找不到" & Me.objSubName)
            Return (False)
        Else
            Try
                Dim subName As String = Me.objSubName

                ' objSubName supplies one argument per query parameter, by position. The literal
                ' "null" is sent as an empty string, and the same value is set on both queries so
                ' that only their definitions can differ.
                For i = 0 To subName.Split(",").Length - 1
                    If subName.Split(",")(i) = "null" Then
                        o1.parameters(i).Value = ""
                        o2.parameters(i).Value = ""
                    Else
                        o1.parameters(i).Value = subName.Split(",")(i)
                        o2.parameters(i).Value = subName.Split(",")(i)
                    End If
                Next

                Dim q1 As Object = o1.openrecordset
                Dim objRecordSet1 As Object
                objRecordSet1 = (o2.openrecordset)

                Dim outPut0 As String = ""
                Dim outPut1 As String = ""
                ' The Finally closes both recordsets even when reading the property throws. The
                ' outer Catch then logs the error.
                Try
                    outPut0 = CallByName(q1, Me.propertyName, CallType.Get).ToString().ToLower()
                    outPut1 = CallByName(objRecordSet1, Me.propertyName, CallType.Get).ToString().ToLower()
                Finally
                    q1.Close()
                    objRecordSet1.Close()
                End Try

                If outPut0 = outPut1 Then
                    isOK = True
                    _Log.WriteLine(num & Me.objName & "設定正確")
                Else
                    isOK = False
                    _Log.WriteLine("error" & num & Me.objName & "設定錯誤，因為在" & outPut0 & "不等於" & outPut1)
                End If

                Return isOK
            Catch ex As Exception
                isOK = False
                _Log.WriteLine("error" & ex.Message)
                Return isOK
            End Try
        End If
    End Function
    ''' <summary>
    ''' Passes when o1's property lies within plus or minus _StrScore(9) of o2's property. For
    ''' example, a tolerance of 0.5 with o2 = 10 gives the range 9.5 to 10.5, so 10.3 passes. Both
    ''' values must convert to numbers, otherwise the Catch returns False.
    ''' </summary>
    Public Function Compare11(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Do
            Dim isOK As Boolean = False
            Dim objValue1 As String = ""
            Dim objValue2 As String = ""

            Try
                Dim difference_value As Double = Convert.ToDouble(Me._StrScore(9))

                objValue1 = CallByName(o1, Me.propertyName, CallType.Get).ToString().ToLower()
                objValue2 = CallByName(o2, Me.propertyName, CallType.Get).ToString().ToLower()

                Dim lowValue As Double = (Convert.ToDouble(objValue2) - difference_value)
                Dim upValue As Double = (Convert.ToDouble(objValue2) + difference_value)

                If Convert.ToDouble(objValue1.Trim()) >= lowValue And Convert.ToDouble(objValue1.Trim()) <= upValue Then
                    isOK = True
                    _Log.WriteLine(num & Me.objType & "." & Me.propertyName & "=" & objValue1 & " ; " & Me.objType & "." & Me.propertyName & "=" & objValue2)
                Else
                    _Log.WriteLine("error" & num & Me.objType & "." & Me.propertyName & "=" & objValue1 & " ; 必須在" & lowValue & "及" & upValue & "之間")
                End If

                Return CBool(isOK)

            Catch ex As Exception
                ' When the error text reports an object that is invalid or no longer set, both
                ' objects are fetched again with getObject and the check restarts. The Do loop
                ' repeats for as long as that message keeps appearing.
                If ex.Message.ToString().IndexOf("物件無效或已不再設定") > -1 Then
                    o1 = Me.getObject(1, 0)
                    o2 = Me.getObject(2, 0)
                    Continue Do
                Else
                    _Log.WriteLine(Me.num & " error =>" & ex.Message)
                    isOK = False
                    Return CBool(isOK)
                End If
            End Try
        Loop
    End Function

#End Region

    Public Sub delTempFile()
        ' A trailing backslash is added because Close builds the file path by joining _dAcdbPath
        ' and _dAcdbFile with no separator.
        If Not _dAcdbPath.EndsWith("\") Then
            _dAcdbPath += "\"
        End If


        AnsFilePath = _aAcdbPath
        Dim aarray() As String = _aAcdbFile.Split(",")
        Dim aarray2() As String = _dAcdbFile.Split(",")


        ' The loop count comes from the _aAcdbFile list, while each deleted name comes from the
        ' _dAcdbFile list at the same index.
        For j As Integer = 0 To aarray.Length - 1
            IO.File.Delete(AnsFilePath & "\" & aarray2(j))
        Next


    End Sub

    ''' <summary>
    ''' Each inner Try lets the teardown go on if one handle's Close throws. Any other failure jumps
    ''' to the empty outer Catch and skips the rest of the steps without a message.
    ''' </summary>
    Public Sub Close()
        Try
            Try
                _db1.Close()
            Catch
            End Try
            Try
                _db2.Close()
            Catch
            End Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(_db1)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(_db2)
            _ac1.CloseCurrentDatabase()
            _ac2.CloseCurrentDatabase()
            ' Both instances quit without saving, so changes made while grading never reach the
            ' files on disk.
            _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac1)
            ' Setting the fields to Nothing drops the managed references, so the collection below
            ' can finalize any wrappers that remain.
            While Not (_ac1 Is Nothing)
                _ac1 = Nothing
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2)
            While Not (_ac2 Is Nothing)
                _ac2 = Nothing
            End While

            ' The collections followed by the wait for finalizers come before the file deletions,
            ' so that the released objects can let go of the files first.
            GC.Collect()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Try
                ' Errors during deletion are swallowed, so a file that is still locked stays on
                ' disk and no error is reported.
                IO.File.Delete(Me._dAcdbPath & Me._dAcdbFile)
                For j As Integer = 0 To sFilecopy.Length - 1
                    IO.File.Delete(Me._sAcdbPath & "\" & sFilecopy(j))
                Next
            Catch ex As Exception

            End Try


        Catch ex As Exception

        End Try


    End Sub

End Class
