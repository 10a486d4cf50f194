' Grades settings in an Access report or form by checking control layout and property values.
' Every Compare method reads the same fields: `_ac2` for the Access application,
' `objName`/`objType` for the target object, `propertyName`/`objSubName`/`objSub` for what to
' check, and `_StrScore` for expected values. Each method opens the object, locates controls
' through `getRptControl`, `getControl` or `getFrmControl`, and tests one rule. It logs a line
' prefixed with "error" on failure, or `num` and `objName` with a success note, then returns a
' Boolean. Each method closes the object it opened on its normal exits, and its Catch tries to
' close it as well.
Imports Microsoft.Office.Interop.Access

Partial Public Class AccessScore

    ''' <summary>
    ''' Scans every control on the report and returns the first one whose type and text both match
    ''' `src`; it returns Nothing when none matches.
    ''' </summary>
    Public Function getRptControl(ByVal rpt As Object, ByVal src As String) As Object
        Dim i As Integer = 0
        ' `src` must hold at least two comma-separated parts: a type key for `getControlType`,
        ' then the text to match. Without a comma, `arr(1)` throws.
        Dim arr() As String = src.Split(",")
        For i = 0 To rpt.controls.count - 1
            Dim c As Integer = getControlType(arr(0))
            If rpt.controls(i).controltype = c Then
                ' The values 109 and 100 are Access's text box and label control types. Text boxes
                ' match on ControlSource and labels match on Caption; any other type never
                ' matches.
                If c = 109 Then
                    Debug.Print(rpt.controls(i).controlsource.tolower & "," & arr(1).ToLower)

                    ' Spaces are removed and case is ignored, so a ControlSource of "= Sum([Qty])"
                    ' matches the expected text "=sum([qty])".
                    If Replace(rpt.controls(i).controlsource.tolower, " ", "") = Replace(arr(1).ToLower, " ", "") Then
                        Return rpt.controls(i)
                    End If
                ElseIf c = 100 Then
                    ' A label also matches when its caption has one trailing colon, so "Total:"
                    ' matches an expected "Total".
                    If rpt.controls(i).caption.tolower = arr(1).ToLower Or rpt.controls(i).caption.tolower = arr(1).ToLower & ":" Then
                        Return rpt.controls(i)
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Checks that the `objSub` report controls listed in `_StrScore` from index 9 onward follow
    ''' each other without overlapping, either vertically or horizontally.
    ''' </summary>
    Public Function Compare14() As Boolean
        Dim RestlCompare As Boolean = False
        Try

            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                Dim _Rpt As Object = _ac2.Reports(objName)
                ' Both arrays hold `objSub` entries, one per listed control. When `objSub` is 0
                ' they are empty, no control is checked, and the method reports success.
                Dim oba(Convert.ToInt32(objSub - 1)) As Integer
                Dim obb(Convert.ToInt32(objSub - 1)) As Integer
                Dim i As Integer = 0
                For i = 0 To oba.Length - 1

                    ' The i-th control's type and text come from `_StrScore(i + 9)`. The first
                    ' control that cannot be found ends the check with a failure.
                    Dim obj As Object = getRptControl(_Rpt, _StrScore(i + 9))

                    '若找不到控制項
                    If obj Is Nothing Then

                        _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        RestlCompare = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & _StrScore(i + 9))
                        Compare14 = RestlCompare
                        Exit Function
                    End If

                    ' `oba` holds each control's start position and `obb` its extent on the chosen
                    ' axis. For any other `propertyName` both arrays stay zero and the later
                    ' comparison passes.
                    If propertyName = "Top" Then
                        oba(i) = obj.top
                        obb(i) = obj.height
                    End If
                    If propertyName = "Left" Then
                        oba(i) = obj.Left
                        obb(i) = obj.Width
                    End If
                Next

                If propertyName = "Top" Then
                    ' Each control must start at or after the previous one's end. For example,
                    ' with Top 100 and Height 300, the next Top must be at least 400, so 350
                    ' fails.
                    For i = 1 To obb.Length - 1
                        If oba(i) < oba(i - 1) + obb(i - 1) Then
                            _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            RestlCompare = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Compare14 = RestlCompare
                            Exit Function
                        End If
                    Next
                ElseIf propertyName = "Left" Then

                    For i = 1 To obb.Length - 1
                        If oba(i) < oba(i - 1) + obb(i - 1) Then
                            _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            RestlCompare = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Compare14 = RestlCompare
                            Exit Function
                        End If
                    Next
                End If

            End If
            ' This close runs for any `objType`, not only reports.
            _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            RestlCompare = True
            _Log.WriteLine(num & objName & "設定正確")

            Compare14 = RestlCompare
        Catch ex As Exception
            RestlCompare = False
            _Log.WriteLine("error" & ex.Message)
            ' The close is attempted in its own Try, so a failure to close cannot hide the logged
            ' error.
            Try
                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
            Catch
            End Try
            Compare14 = RestlCompare
        End Try
    End Function
    ''' <summary>
    ''' Opens the report or form and compares one property of the control named `objSubName` with
    ''' `_StrScore(9)`, ignoring case.
    ''' </summary>
    Public Function Compare16() As Boolean
        Dim RestlCompare As Boolean = False
        Try
            Dim obj, objCon As Object
            If objType = "5" Then

                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                objCon = _ac2.Reports(objName)
            Else

                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acNormal)
                objCon = _ac2.Forms(objName)
            End If
            ' Builds the two-part "type,text" key that `getControl` takes, with 0 as the type
            ' part.
            Dim s As String = "0," & objSubName
            obj = getControl(objCon, s)
            If obj Is Nothing Then

                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                RestlCompare = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & objSubName)
                Compare16 = RestlCompare
                Exit Function
            End If
            ' `CallByName` reads the property named by `propertyName` at run time. If the name is
            ' invalid or the value is Nothing, the Catch logs the error.
            Dim res As String = CallByName(obj, propertyName, CallType.Get).ToString.ToLower
            ' For example, a Visible value of "True" becomes "true" and matches an expected
            ' "TRUE".
            If res.ToLower = _StrScore(9).ToLower Then

                RestlCompare = True
                _Log.WriteLine(num & objName & "設定正確")
                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If

                Compare16 = RestlCompare
                Exit Function
            Else
                RestlCompare = False

                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & objSubName & "的" & propertyName & "屬性應是" & _StrScore(9) & "目前是" & res)
                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else

                    _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If

                Compare16 = RestlCompare
                Exit Function
            End If
        Catch ex As Exception
            RestlCompare = False
            _Log.WriteLine("error" & ex.Message)
            Try
                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else
                    _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
            Catch
            End Try
            Compare16 = RestlCompare
        End Try
    End Function

    ''' <summary>
    ''' Checks that the control in `_StrScore(10)` sits after the one in `_StrScore(9)`. Reports use
    ''' Left with a width multiplier, and forms use Top plus height.
    ''' </summary>
    Public Function Compare15() As Boolean
        Dim RestlCompare As Boolean = False

        Try
            Dim obj2, obj1 As Object
            If objType = "5" Then


                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                Dim _Rpt As Object = _ac2.Reports(objName)

                ' The report branch has no Nothing check, so a missing control makes the
                ' late-bound calls below throw, and the Catch handles it.
                obj1 = getRptControl(_Rpt, _StrScore(9))
                obj2 = getRptControl(_Rpt, _StrScore(10))
                If propertyName = "Left" Then

                    Dim a1, d1 As Double
                    ' `_StrScore(7)` scales the first control's width. For example, Left 1000,
                    ' Width 2000 and factor 0.5 give a1 = 2000, so a second Left of 2500 passes
                    ' and 1800 fails.
                    a1 = obj1.left + obj1.width * Convert.ToDouble(_StrScore(7))
                    d1 = obj2.left
                    If d1 >= a1 Then
                        RestlCompare = True
                        _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    Else

                        _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        RestlCompare = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & a1 & ",現在是" & d1)
                        Compare15 = RestlCompare
                        Exit Function
                    End If
                Else
                    ' With any `propertyName` other than Left, the report is closed without a
                    ' check and the method continues to the success lines.
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
            End If

            If objType = "4" Then
                ' The form is opened in design view before its controls are read.
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign)

                Dim objF As Object = _ac2.Forms(objName)
                obj1 = getFrmControl(objF, _StrScore(9))
                obj2 = getFrmControl(objF, _StrScore(10))

                ' Both controls must exist; otherwise the log names both expected entries.
                If obj1 Is Nothing = False And obj2 Is Nothing = False Then

                    If propertyName = "Top" Then

                        ' For example, a first control with Top 500 and Height 300 requires the
                        ' second Top to be at least 800.
                        If obj2.Top >= obj1.top + obj1.height Then
                            RestlCompare = True
                            _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        Else
                            _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            RestlCompare = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & obj1.top + obj1.height & ",現在是" & obj2.Top)
                            Compare15 = RestlCompare
                            Exit Function
                        End If
                    End If
                Else
                    _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    RestlCompare = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "找不到" & _StrScore(9) & "," & _StrScore(10))
                    Compare15 = RestlCompare
                    Exit Function
                End If
            End If

            ' Reached after a passing check, or directly when `objType` is neither "4" nor "5".
            RestlCompare = True
            _Log.WriteLine(num & objName & "設定正確")
            Compare15 = RestlCompare
        Catch ex As Exception
            RestlCompare = False
            _Log.WriteLine("error" & ex.Message)
            ' This Catch closes only reports, never forms.
            Try
                If objType = "5" Then
                    _ac2.DoCmd.Close(AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
            Catch
            End Try
            Compare15 = RestlCompare
        End Try
    End Function
    ''' <summary>
    ''' Checks that every comma-separated term in `_StrScore(9)` appears somewhere in a value of
    ''' `o2`, an object the caller has already located.
    ''' </summary>
    Public Function Compare13(ByVal o2 As Object) As Boolean
        Dim RestlCompare As Boolean = False

        Dim i As Integer = 0

        ' A missing object fails at once and closes nothing.
        If o2 Is Nothing = True Then

            RestlCompare = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)

            Compare13 = False
            Exit Function
        End If

        Try
            Dim res As String

            ' The special `propertyName` "x" tests `o2`'s own `ToString` text instead of one of
            ' its properties.
            If propertyName.ToLower <> "x" Then
                res = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                res = o2.ToString
            End If

            Dim t2 As String = _StrScore(9)
            ' Without a comma, the whole expected text is the one term tested.
            If t2.IndexOf(",") = -1 Then
                t2 = t2 & ","
            End If
            ' Terms are lowercased; for example, "Sum,Price" becomes the terms "sum" and "price".
            Dim StrScore() As String = t2.ToLower.Split(",")
            Dim arr() As String
            i = 0
            arr = res.Split(" ")
            Dim j As Integer
            For j = 0 To StrScore.Length - 1
                ' Each term only needs to appear as a substring: "=sum([price])" contains both
                ' "sum" and "price", so it passes.
                If res.ToLower.IndexOf(StrScore(j)) = -1 Then
                    RestlCompare = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & StrScore(j))
                    Compare13 = RestlCompare
                    Exit Function
                End If
            Next

            ' Only when `objType` equals 9 is a form closed here; otherwise this method leaves the
            ' object open.
            If objType = 9 Then

                _ac2.DoCmd.Close(AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If
            RestlCompare = True
            _Log.WriteLine(num & objName & "設定正確")
            Compare13 = RestlCompare
        Catch ex As Exception
            RestlCompare = False
            _Log.WriteLine("error" & ex.Message)
            Compare13 = RestlCompare
        End Try
    End Function

End Class
