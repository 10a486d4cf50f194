' Scores Access answers by reading a named property from objects and checking it against the
' expected value in _StrScore(9), logging a correct or "error" line for each check. Compare22
' needs every comma-separated expected token to appear as a word in one object's property, and
' Compare11 checks a numeric property of o1 against o2 within a tolerance. Close shuts both Access
' sessions and their DAO databases, then deletes the working copies of the files.
Imports Microsoft.Office.Core
Imports System
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.DataSet
Imports ADODB
Imports Microsoft.Office.Interop

Partial Public Class AccessScore
    Dim _fileCount As Integer = 0
    Dim _Score As Integer = 0
    Dim _eScore As Integer = 0
    ' '宣告一個 Log文字檔
    Dim is_modal As Boolean = False

    ''' <summary>
    ''' Returns False and logs the missing sub-object when o2 is Nothing, before any property is
    ''' read.
    ''' </summary>
    Public Function Compare22(ByVal o2 As Object) As Boolean
        Dim flag22 As Boolean = False
        If o2 Is Nothing Then
            flag22 = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            Dim valuetoCehck As String
            ' A property name of "x" (in any case) means the object's own ToString is checked
            ' instead of a property.
            If propertyName.ToLower() <> "x" Then
                valuetoCehck = Microsoft.VisualBasic.CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                valuetoCehck = o2.ToString
            End If


            Dim sheet As String = _StrScore(9)

            ' Each comma-separated expected token must match a space-separated word in any order,
            ' ignoring case; for example "a,b" against "B c A" passes, while "a,d" fails on "d".
            Dim sheets As String() = sheet.ToLower.Split(","c)
            Dim ni As Integer = 0
            Dim values As String() = valuetoCehck.Split(" "c)
            For ni = 0 To sheets.Length - 1
                Dim bCurrSheet As Boolean = False
                Dim i As Integer
                For i = 0 To values.Length - 1
                    If values(i).ToString().ToLower = sheets(ni).ToString().ToLower Then
                        bCurrSheet = True
                        Exit For
                    End If
                Next

                ' The first expected token with no matching word ends the check at once, and the
                ' log names that token.
                If bCurrSheet = False Then
                    flag22 = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & sheets(ni))
                    Return flag22
                End If
            Next
            flag22 = True
            _Log.WriteLine(num & objName & "設定正確")
            Return flag22
        Catch ex2 As Exception
            flag22 = False
            _Log.WriteLine("error" & ex2.Message)
            Return flag22
        End Try
    End Function
    Public Function Compare11(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare11 = False
        Dim flag11 As Boolean
        Do


            flag11 = False
            Dim value1 As String = ""
            Dim value2 As String = ""

            Try
                ' _StrScore(9) is the allowed numeric tolerance here, so a non-numeric setting
                ' fails at once through the catch.
                Dim valueTocheck As Double = Convert.ToDouble((_StrScore(9)))
                value1 = Microsoft.VisualBasic.CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                value2 = Microsoft.VisualBasic.CallByName(o2, propertyName, CallType.Get).ToString.ToLower
                Dim value3 As Double = Convert.ToDouble(value2) - valueTocheck
                Dim value4 As Double = Convert.ToDouble(value2) + valueTocheck

                ' Passes when o1's value lies in the closed range around o2's; with a tolerance of
                ' 0.5 and o2 = "10", any o1 value from 9.5 to 10.5 passes.
                If Convert.ToDouble(value1.Trim) >= value3 And Convert.ToDouble(value1.Trim) <= value4 Then
                    flag11 = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & value1 & " ; " & objType & "." & propertyName & "=" & value2)
                Else
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & value1 & " ; " & "必須在" & value3 & "及" & value4 & "之間")
                End If
                Compare11 = False
                Return flag11
            Catch ex1 As Exception
                ' When the message says the object is invalid or no longer set, both objects are
                ' fetched again with getObject and the loop repeats the comparison. Any other
                ' error is logged and the loop ends with False.
                If (ex1.Message.ToString).IndexOf("物件無效或已不再設定") > -1 Then


                    o1 = getObject(1, 0)
                    o2 = getObject(2, 0)
                    Compare11 = True
                    Continue Do
                End If
                _Log.WriteLine(num & " error =>" & ex1.Message)
                flag11 = False
                Exit Do
            Finally

            End Try


        Loop

        Return flag11
    End Function
    Public Sub Close()
        eProgress.Text = "正在結束作業..."
        Application.DoEvents()
        Try
            ' Each database Close sits in its own Try, so a failure on one still lets the other
            ' close and the Access sessions quit.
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


            ' Both Access sessions quit without saving changes.
            _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac1)
            Do While (Not _ac1 Is Nothing)
                _ac1 = Nothing
            Loop
            System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2)
            Do While (Not _ac2 Is Nothing)
                _ac2 = Nothing
            Loop

            GC.Collect()

            Application.DoEvents()
            eProgress.Close()
            Application.DoEvents()
            ' Collecting and waiting for finalizers after the COM objects are released gives them
            ' a chance to let go of the files before the deletes below.
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' Removes the destination database and every copied source file, and any delete error
            ' is ignored.
            Try
                System.IO.File.Delete(_dAcdbPath & _dAcdbFile)
                Dim i As Integer
                For i = 0 To sFilecopy.Length - 1

                    System.IO.File.Delete(_sAcdbPath + "\" + sFilecopy(i))
                Next
            Catch
            End Try
        Catch ex As Exception
        End Try
    End Sub
End Class
