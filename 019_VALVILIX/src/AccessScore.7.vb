' Scoring checks for Access forms and reports: each Compare method reads a property from a
' candidate control or report, decides pass or fail, writes one result line to _Log and returns
' True or False. Compare12 and Compare7 first open the reference object named objName in design
' view through _ac2, locate the reference control with getControl, then compare numeric positions
' using a tolerance from _StrScore(10). Compare8 previews the report itself and searches section
' text, Compare9 tests bit flags and Compare10 tests keyword order. They share objName, objType,
' objSubName, objSub, propertyName, num and the _StrScore fields, which must be set before a call.
' In the Compare methods any exception is caught, logged with its message and turned into False;
' getFrmControl is a plain lookup of the first form control matching a type, property and value.
Imports System.IO

Partial Public Class AccessScore

    ''' <summary>
    ''' Passes when the candidate's value for propertyName is at least the reference control's value
    ''' plus a tolerance; o2 is the candidate control, and the reference comes from the object named
    ''' objName.
    ''' </summary>
    Public Function Compare12(ByVal o2 As Object) As Boolean
        Dim obj_right As Object
        Dim score_right As Boolean = False
        Dim src_rights As String
        Dim tolerance As Double
        Dim ck_value As Double

        If o2 Is Nothing Then
            score_right = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            obj_right = Nothing
            ' objType "5" opens a report and "4" a form, both in design view so control properties
            ' can be read; any other type leaves obj_right Nothing and the check fails just below.
            If objType = "5" Then  '報表
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                obj_right = _ac2.Reports(objName)
            ElseIf objType = "4" Then '表單
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, )
                obj_right = _ac2.Forms(objName)
            End If

            If obj_right Is Nothing Then
                _Log.WriteLine("error:找不到報表或表單")
                Return False
            End If

            src_rights = "0," & _StrScore(9).Trim
            Dim rightControl = getControl(obj_right, src_rights)

            If rightControl Is Nothing Then
                score_right = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
                Return False
            End If

            ' Both values are read by name through late binding and converted to Double further
            ' down, so a non-numeric property ends in the catch and returns False.
            Dim ck_str As String = CallByName(rightControl, propertyName, CallType.Get).ToString.ToLower
            Dim copy_str As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower()
            ' When field 10 is "x", the tolerance is the reference control's size less 80: width
            ' when field 11 is "4", height when it is "2"; any other field 11 leaves tolerance at
            ' 0, so the candidate only has to reach the reference value.
            If _StrScore(10).ToLower = "x" Then
                If _StrScore(11) = "4" Then
                    tolerance = Convert.ToDouble(rightControl.width) - 80
                ElseIf _StrScore(11) = "2" Then
                    tolerance = Convert.ToDouble(rightControl.height) - 80
                End If
            Else
                tolerance = Convert.ToDouble(_StrScore(10).ToLower)
            End If
            ' Example: with field 10 = "x", a reference width of 1000 and a reference value of
            ' 500, the tolerance is 920, so the candidate needs at least 1420 (by height alike).
            ck_value = tolerance + Convert.ToDouble(ck_str)

            ' The test is inclusive: a candidate exactly equal to ck_value passes.
            If Convert.ToDouble(copy_str) >= ck_value Then
                score_right = True
                _Log.WriteLine(num & objName & "設定正確")
                Return score_right
            Else
                score_right = False
                _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的位置必須大於" & ck_value & ",目前是" & copy_str)
                Return score_right
            End If

        Catch ex As Exception
            score_right = False
            _Log.WriteLine("error" & ex.Message)
            Return score_right
        End Try
    End Function

    ''' <summary>
    ''' Passes when the candidate's position lies strictly inside plus or minus the field-10
    ''' tolerance around the reference control's position. Example: reference Left 1000 and
    ''' tolerance 50 give the open range 950 to 1050, so 950 itself fails.
    ''' </summary>
    Public Function Compare7(ByVal o2 As Object) As Boolean
        Dim obj_right As Object
        Dim score_right As Boolean = False
        Dim src_rights As String

        Dim copy_left As Double
        Dim ck_left As Double
        Dim copy_left2 As Double
        Dim ck_left2 As Double

        If o2 Is Nothing Then
            score_right = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            obj_right = Nothing
            If objType = "5" Then  '報表
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                obj_right = _ac2.Reports(objName)
            ElseIf objType = "4" Then '表單
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, )
                obj_right = _ac2.Forms(objName)
            End If

            src_rights = "0," & _StrScore(9).Trim
            Dim rightControl = getControl(obj_right, src_rights)


            If rightControl Is Nothing Then
                score_right = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
                Return False
            End If

            ' For Left or Top the property is compared directly; a propertyName matching neither
            ' this nor the right-edge case skips both branches, and the function returns False
            ' without logging.
            If propertyName = "Left" Or propertyName = "Top" Then
                Dim ck_left_str As String = CallByName(rightControl, propertyName, CallType.Get).ToString.ToLower
                Dim left_str As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower()
                Dim tolerance As Double
                tolerance = Convert.ToDouble(_StrScore(10).Trim)
                ck_left = Convert.ToDouble(ck_left_str)
                copy_left = Convert.ToDouble(left_str)
                ' ck_left2 and copy_left2 hold the lower and upper bounds, both centred on the
                ' reference value rather than the candidate's.
                ck_left2 = ck_left - tolerance
                copy_left2 = ck_left + tolerance
                If copy_left > ck_left2 And copy_left < copy_left2 Then
                    score_right = True
                    _Log.WriteLine(num & objName & "設定正確")
                    Return score_right
                Else
                    score_right = False
                    _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的位置必須大於" & ck_left2 & "及小於" & copy_left2 & ",目前是" & copy_left)
                    Return score_right
                End If
            ElseIf propertyName = "右方位置" Then
                ' The right edge is left plus Width for each control, e.g. left 500 and width 300
                ' give 800; that edge then gets the same window test as Left and Top.
                Dim ck_left_str As String = CallByName(rightControl, "left", CallType.Get).ToString.ToLower
                Dim left_str As String = CallByName(o2, "left", CallType.Get).ToString.ToLower()
                ck_left = Convert.ToDouble(ck_left_str) + rightControl.Width
                copy_left = Convert.ToDouble(left_str) + o2.Width
                Dim tolerance As Double
                tolerance = Convert.ToDouble(_StrScore(10).Trim)
                ck_left2 = ck_left - tolerance
                copy_left2 = ck_left + tolerance
                If copy_left > ck_left2 And copy_left < copy_left2 Then
                    score_right = True
                    _Log.WriteLine(num & objName & "設定正確")
                    Return score_right
                Else
                    score_right = False
                    _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的右方位置必須大於" & ck_left2 & "及小於" & copy_left2 & ",目前是" & copy_left)
                    Return score_right
                End If
            End If

        Catch ex As Exception
            score_right = False
            _Log.WriteLine("error" & ex.Message)
            Return score_right
        End Try
    End Function

    ''' <summary>
    ''' Checks that a control in one section of the report shows either today's date or the page
    ''' text 第1頁，共1頁; objSub carries the control type and the section number separated by a comma.
    ''' </summary>
    Public Function Compare8() As Boolean
        Dim obj_right As Object
        Dim score_right As Boolean = False

        Dim rightc_arr() As String
        Dim rightC_Type As Integer
        Dim i As Integer = 0


        Try

            ' Preview view is used here, unlike the design view of the other checks, because this
            ' check reads each control's value.
            _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
            obj_right = _ac2.Reports(objName)

            rightc_arr = objSub.Split(",")
            rightC_Type = getControlType(rightc_arr(0))

            Dim label7_str As String
            Dim date_str As String
            Dim date_str2 As String
            Dim date_str3 As String
            ' Returns on the first control of the right section and type whose text passes; others
            ' are skipped, and the error is logged only when none pass.
            For i = 0 To obj_right.controls.count - 1
                If obj_right.controls(i).Section = Convert.ToInt32(rightc_arr(1)) Then
                    If obj_right.controls(i).controltype = rightC_Type Then
                        label7_str = obj_right.controls(i).value
                        If objSubName = "年月日" Then
                            ' The three patterns accept a padded month and day, an unpadded month,
                            ' or both unpadded; a padded month with an unpadded day is not among
                            ' them. The / in these format strings stands for the current culture's
                            ' date separator.
                            date_str = Date.Today.ToString("yyyy/MM/dd")
                            date_str2 = Date.Today.ToString("yyyy/M/dd")
                            date_str3 = Date.Today.ToString("yyyy/M/d")
                            If label7_str.IndexOf(date_str) > -1 Or label7_str.IndexOf(date_str2) > -1 Or label7_str.IndexOf(date_str3) > -1 Then
                                score_right = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return score_right
                            End If
                        ElseIf objSubName = "第1頁，共1頁" Then
                            ' Spaces are removed before searching, so a value such as 第 1 頁，共 1 頁
                            ' still matches.
                            If label7_str.Replace(" ", "").IndexOf(objSubName) > -1 Then
                                score_right = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return score_right
                            End If
                        End If
                    End If
                End If
            Next
            _Log.WriteLine(num & objName & "設定錯誤")
            Return score_right
        Catch ex As Exception
            score_right = False
            _Log.WriteLine("error" & ex.Message)
            Return score_right
        End Try

    End Function   '確認報表頁首的年月日

    ''' <summary>
    ''' Treats field 9 as "mask,expected": the check passes when the candidate's integer property
    ''' ANDed with the mask equals the expected number. Example: value 7 with field 9 "4,4" gives 7
    ''' And 4 = 4, a pass, while value 3 gives 0 and fails.
    ''' </summary>
    Public Function Compare9(ByVal o2 As Object) As Boolean
        Dim score_right As Boolean = False
        Dim ck_right As Long
        Dim copy_right As String
        Dim copy_right_arr() As String
        Dim copy_right1 As Long
        Dim copy_right2 As Long

        If o2 Is Nothing Then
            score_right = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            '檢查設定時，must屬性值必須是指定的數值
            '例如：單欄位設定must的值=0、多欄位設定must的值=0,7
            '亂數欄位的must可設定為上述2種其中一種
            copy_right = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

            ck_right = Convert.ToInt32(copy_right)
            copy_right_arr = _StrScore(9).Trim.Split(",")
            copy_right1 = Convert.ToInt32(copy_right_arr(0))
            copy_right2 = Convert.ToInt32(copy_right_arr(1))

            ' Both sides become strings only for comparison; numerically this is an equality test.
            If Convert.ToString(ck_right And copy_right1) = Convert.ToString(copy_right2) Then
                score_right = True
                _Log.WriteLine(num & objName & "設定正確")
                Return score_right
            Else
                score_right = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & copy_right1 & "的比對結果不等於" & copy_right2)
                Return score_right
            End If
        Catch ex As Exception
            score_right = False
            _Log.WriteLine("error" & ex.Message)
            Return score_right
        End Try

    End Function

    ''' <summary>
    ''' Checks that the keywords listed in objSubName occur in the candidate's property text in the
    ''' given order, ignoring case.
    ''' </summary>
    Public Function Compare10(ByVal o2 As Object) As Boolean
        Dim score_right As Boolean = False
        Dim src_rights As String
        Dim ck_right() As String
        Dim copy_right1() As Integer

        If o2 Is Nothing Then
            score_right = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            '要檢查的項目會用逗號分開
            'SQL語法要一行寫完不可以斷行，否則一行一行讀完後會跟使用者寫的資料比對不一致，導致一直得到設定錯誤的結果


            '檢查SQL的順序，必須依照出題者要求的順序
            '例如：出題者希望 Select->Where->Order By
            '傳入的參數會變成"Select,Where,Order By"
            src_rights = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            ' Keywords are not trimmed, so a space after a comma in objSubName becomes part of the
            ' searched text.
            ck_right = objSubName.ToLower.Split(",")
            ReDim copy_right1(ck_right.Length - 1)
            Dim ck_index As Integer = 0
            For ck_index = 0 To ck_right.Length - 1
                If ck_index > 0 Then
                    ' Each search starts at the previous match index, so found positions never
                    ' move backward. Example: in "select a from t where x" with "select,where",
                    ' select is at 0 and where at 16. A missing keyword yields -1, and a following
                    ' search starting at -1 throws, which the catch turns into False.
                    copy_right1(ck_index) = src_rights.IndexOf((ck_right(ck_index).ToString).ToLower, copy_right1(ck_index - 1))
                Else
                    copy_right1(ck_index) = src_rights.IndexOf((ck_right(ck_index).ToString).ToLower)
                End If
            Next
            If copy_right1.Length >= 2 Then
                For ck_index = 0 To copy_right1.Length - 2
                    ' Only a strictly greater earlier index fails, so equal positions, as when the
                    ' same keyword is listed twice, pass.
                    If copy_right1(ck_index) > copy_right1(ck_index + 1) Then
                        score_right = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & ck_right(ck_index) & "的位置不對")
                        Return score_right
                    End If
                Next
            End If
            score_right = True
            _Log.WriteLine(num & objName & "設定正確")
            Return score_right
        Catch ex As Exception
            score_right = False
            _Log.WriteLine("error" & ex.Message)
            Return score_right

        End Try

    End Function

    ''' <summary>
    ''' Returns the first control on frm whose type matches the first field of src and whose
    ''' property, named by the second field through getPropertyName, equals the third field; Nothing
    ''' when none does.
    ''' </summary>
    Public Function getFrmControl(ByVal frm As Object, ByVal src As String) As Object
        Dim o2 As Object = Nothing
        ' These locals hide the num and propertyName that the Compare methods read, so this lookup
        ' leaves that shared state unchanged.
        Dim num As Integer = 0
        Dim src_type As Integer
        Dim propertyName As String
        Dim propertyString As String
        Dim arr_right2() As String = src.Split(",")

        For num = 0 To frm.controls.count - 1
            src_type = getControlType(arr_right2(0))
            If frm.controls(num).controltype = src_type Then
                propertyName = getPropertyName(arr_right2(1).ToString.Trim)
                ' The property text is lowercased but the expected value is only trimmed, so the
                ' third field of src must be written in lower case to match.
                propertyString = CallByName(frm.controls(num), propertyName, CallType.Get).ToString.ToLower
                If propertyString = arr_right2(2).ToString.Trim Then
                    o2 = frm.controls(num)
                    Return o2
                End If
            End If
        Next
        Return o2
    End Function  '取得表單控件
End Class
