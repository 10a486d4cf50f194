' Grades an Access database by opening the report or form named by objName, finding controls and
' testing a property or layout against expected values read from _StrScore, returning True on a
' match. getRptControl resolves a report control from a "type,key" string for the layout checks.
' All methods share the class fields objType, objName, objSubName, propertyName, num, _StrScore,
' the Access instance _ac2 and the writer _Log. objType "5" selects a report and "4" a form. Each
' outcome is written to _Log as one line, prefixed with "error" on failure, and most paths close
' the opened object before returning.
Imports System.IO
Partial Public Class CSFACCESS2016

    ''' <summary>
    ''' src holds a type name for getControlType, a comma, then a key; the first control in
    ''' collection order whose type and key both match is returned, and the result stays Nothing
    ''' when none matches.
    ''' </summary>
    Public Function getRptControl(rpt As Object, src As String)
        Dim result As Object

        Dim j As Integer = 0

        ' arr(1) is read only once a control of the requested type is reached, so a src without a
        ' comma throws at that point and not before.
        Dim arr() As String = src.Split(",")
        For j = 0 To rpt.controls.count - 1
            Dim ctrlType As Integer = getControlType(arr(0))

            If rpt.controls(j).controltype = ctrlType Then
                If ctrlType = 109 Then
                    ' Text boxes match on their control source, ignoring case and every space, so
                    ' "=[a] + [b]" matches "=[a]+[b]".
                    If Replace(rpt.controls(j).controlsource.tolower, " ", "") = Replace(arr(1).ToLower, " ", "") Then

                        result = rpt.controls(j)
                        Exit For
                    End If
                ElseIf ctrlType = 100 Then
                    ' Captions match ignoring case, either exactly or with one trailing colon, so
                    ' key "Total" finds a caption "total:".
                    If (rpt.controls(j).caption.tolower = arr(1).ToLower) Or (rpt.controls(j).caption.tolower = (arr(1).ToLower & ":")) Then

                        result = rpt.controls(j)
                        Exit For
                    End If

                End If
            End If
        Next


        Return result
    End Function


    ''' <summary>
    ''' Checks that objSub report controls, listed from _StrScore(9) onward, follow one another
    ''' without overlapping along the axis named by propertyName.
    ''' </summary>
    Public Function Compare14() As Boolean
        Dim bl As Boolean = False
        Try
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)

                Dim r As Object = _ac2.Reports(objName)

                ' Both arrays hold objSub entries: a start position and an extent, which are Top
                ' and Height for "Top" or Left and Width for "Left".
                Dim arrTop(objSub - 1), arrHeight(objSub - 1) As Integer
                Dim i As Integer = 0
                For i = 0 To arrTop.Length - 1

                    ' The expected controls start at index 9 of _StrScore, so entry i is read from
                    ' _StrScore(i + 9).
                    Dim o = getRptControl(r, _StrScore(i + 9))

                    ' The first control that cannot be found closes the report and fails the check
                    ' without reading the rest.
                    If o Is Nothing Then
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        bl = False

                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & _StrScore(i + 9))
                        Return bl
                    End If

                    If propertyName = "Top" Then
                        arrTop(i) = o.top
                        arrHeight(i) = o.height
                    End If
                    If propertyName = "Left" Then
                        arrTop(i) = o.Left
                        arrHeight(i) = o.Width
                    End If


                Next
                ' Each control must start at or after the end of the one before it. Example: tops
                ' 0, 500, 800 with heights 400, 400, 300 pass for i = 1 (500 >= 400) but fail for
                ' i = 2 (800 < 900), and the log names _StrScore(11).
                If propertyName = "Top" Then
                    For i = 1 To arrHeight.Length - 1
                        If arrTop(i) < arrTop(i - 1) + arrHeight(i - 1) Then
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            bl = False

                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Return bl

                        End If
                    Next
                ElseIf propertyName = "Left" Then
                    ' Same ordering test as the Top branch, using Left and Width.
                    For i = 1 To arrHeight.Length - 1
                        If arrTop(i) < arrTop(i - 1) + arrHeight(i - 1) Then
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            bl = False

                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Return bl

                        End If
                    Next
                End If
            End If

            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)

            bl = True

            _Log.WriteLine(num & objName & "設定正確")
            Return bl
        Catch ex As Exception
            ' Only a report can be open here, so only that case is closed.
            If objType = "5" Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If

            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function

    ''' <summary>
    ''' Reads the property named by propertyName from control objSubName and compares its text,
    ''' ignoring case, with _StrScore(9). A report is opened in preview when objType is "5", and any
    ''' other type opens a form in normal view.
    ''' </summary>
    Public Function Compare16() As Boolean
        Dim bl As Boolean = False
        Try
            Dim Form As Object
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)

                Form = _ac2.Reports(objName)
            Else


                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acNormal)
                Form = _ac2.Forms(objName)

            End If

            ' The "0," prefix supplies the first comma-separated field of the lookup key ahead of
            ' the control name.
            Dim s = "0," & objSubName
            Dim o = getControl(Form, s)
            If o Is Nothing Then
                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                bl = False

                _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & objSubName)
                Return bl

            End If

            ' CallByName fetches the property by name at run time, so a stored True and an
            ' expected "true" compare equal after lowercasing.
            Dim str As String = CallByName(o, propertyName, CallType.Get).ToString.ToLower
            If str.ToLower = _StrScore(9).ToLower Then
                bl = True

                _Log.WriteLine(num & objName & "設定正確")

                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If

                Return bl
            Else
                bl = False

                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & objSubName & "的" & propertyName & "屬性應是" & _StrScore(9) & "目前是" & str)
                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If

                Return bl

            End If

        Catch ex As Exception
            If objType = "5" Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            Else
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function
    ''' <summary>
    ''' Checks the relative position of two controls, _StrScore(9) and _StrScore(10): horizontally
    ''' on a report or vertically on a form.
    ''' </summary>
    Public Function Compare15() As Boolean
        Dim bl As Boolean = False
        Try
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)

                Dim r As Object = _ac2.Reports(objName)

                Dim o1 = getRptControl(r, _StrScore(9))
                Dim o2 = getRptControl(r, _StrScore(10))
                If propertyName = "Left" Then
                    ' The threshold is a fraction of o1's width given by _StrScore(7). Example:
                    ' Left 1000, Width 2000 and "0.5" give 2000, so o2 must have Left >= 2000.
                    Dim o1Left As Double = o1.Left + (o1.Width * Convert.ToDouble(_StrScore(7)))
                    Dim o2Left As Double = o2.left

                    If o2Left >= o1Left Then
                        bl = True
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    Else
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        bl = False

                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & o1Left & ",現在是" & o2Left)
                        Return bl

                    End If


                End If
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)

            End If

            If objType = "4" Then
                ' The form is opened in design view, and the two controls are looked up with
                ' getFrmControl, not getRptControl.
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign)
                Dim f As Object = _ac2.Forms(objName)
                Dim o1 = getFrmControl(f, _StrScore(9))
                Dim o2 = getFrmControl(f, _StrScore(10))
                If Not o1 Is Nothing And Not o2 Is Nothing Then
                    If propertyName = "Top" Then

                        ' o2 must start at or below o1's bottom edge. Example: o1 Top 300 and
                        ' Height 200 require o2.Top >= 500.
                        If o2.Top >= o1.top + o1.height Then
                            bl = True
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        Else
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            bl = False

                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & o1.top + o1.height & ",現在是" & o2.Top)
                            Return bl

                        End If
                    End If


                Else
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    bl = False

                    ' When both controls are missing, the log names o1's key, because IIf tests o1
                    ' first.
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & IIf(o1 Is Nothing, _StrScore(9), _StrScore(10)))
                    Return bl
                End If
            End If
            ' Reached when no branch reported a failure, including when propertyName matches no
            ' branch, and this is counted as a pass.
            bl = True

            _Log.WriteLine(num & objName & "設定正確")


            Return bl


        Catch ex As Exception
            If objType = "5" Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            ElseIf objType = "4" Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl

        End Try
    End Function

    ''' <summary>
    ''' The caller supplies the object to inspect. Every comma-separated fragment of _StrScore(9)
    ''' must occur somewhere in the lowercased property text, so an order-free partial match is
    ''' enough.
    ''' </summary>
    Public Function Compare13(ByVal o2 As Object) As Boolean
        Dim bl As Boolean = False
        If o2 Is Nothing Then
            bl = False

            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False

        End If

        Try
            Dim str As String
            ' A propertyName of "x" (any case) tests the object's own ToString text instead of a
            ' named property.
            If propertyName.ToLower <> "x" Then
                str = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                str = o2.ToString
            End If
            Dim strScore As String = _StrScore(9)
            ' A lone value such as "bold" becomes "bold," and splits into "bold" and an empty
            ' fragment. The empty fragment is found at index 0, so it never fails the check.
            If strScore.IndexOf(",") = -1 Then
                strScore = strScore & ","
            End If
            Dim ckStr() As String = strScore.ToLower.Split(",")
            Dim i As Integer = 0

            Dim strArr() As String = str.Split(" ")
            For i = 0 To ckStr.Length - 1
                ' The first missing fragment is logged and ends the check.
                If str.ToLower.IndexOf(ckStr(i)) = -1 Then
                    bl = False

                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & ckStr(i))
                    Return bl
                End If

            Next
            If objType = 9 Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If

            bl = True

            _Log.WriteLine(num & objName & "設定正確")
            Return bl

        Catch ex As Exception
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl

        End Try

    End Function

End Class
