' Grades forms and reports of an Access database through the Interop application object _ac2,
' using class-wide state (objName, objType, objSub, objSubName, propertyName, num and the
' _StrScore array) that the caller sets before each check. Each CompareN method takes a target
' control (or, for Compare8, scans a report), tests one rule, writes one line to _Log, and returns
' a Boolean. Failure lines begin with "error", and exceptions are caught, logged and turned into
' False. Compare12 and Compare7 open the object in design view and locate a reference control
' through getControl. getFrmControl finds a control on a form by control type and property value.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Partial Public Class CSFACCESS2016

#Region "變數宣告"

#End Region

#Region "Public Function"

#Region "比對資料(物件,資料庫)"

    '比對表單或是報表物件，針對數值方面，拿座標和大小作比對(座標為many-one，例:width+左方位置)
    Public Function Compare12(ByVal o2 As Object) As Boolean

        ' o2 is resolved by the caller, so Nothing here means the control under test was not found
        ' and the message names objSubName.
        If o2 Is Nothing Then
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        Else
            Try
                Dim fro As Object = Nothing
                ' objType "5" is a report and "4" a form, opened in design view so layout
                ' properties can be read; any other value leaves fro as Nothing, which is rejected
                ' below.
                If objType = "5" Then
                    _ac2.DoCmd.OpenReport(objName, Access.AcView.acViewDesign)
                    fro = _ac2.Reports(objName)
                ElseIf objType = "4" Then
                    _ac2.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                    fro = _ac2.Forms(objName)
                End If
                If fro Is Nothing Then
                    _Log.WriteLine("error:找不到報表或表單")
                    Return False
                End If

                ' The reference control is looked up with the key "0," followed by _StrScore(9).
                Dim control As String = "0," & _StrScore(9).Trim
                Dim o1 As Object = getControl(fro, control)
                If o1 Is Nothing Then
                    _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
                    Return False
                End If

                ' Both values are read late-bound with the same propertyName, so o1 and o2 must
                ' both expose it.
                Dim str1 As String = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                Dim str2 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

                Dim int1, int2 As Double

                ' int1 is an offset: "x" derives it from o1's size minus 80 (width when
                ' _StrScore(11) is "4", height when "2"), otherwise _StrScore(10) holds a literal
                ' number.
                If _StrScore(10).ToLower = "x" Then
                    If _StrScore(11) = "4" Then
                        int1 = Convert.ToDouble(o1.width) - 80
                    ElseIf _StrScore(11) = "2" Then
                        int1 = Convert.ToDouble(o1.height) - 80
                    End If
                Else
                    int1 = Convert.ToDouble(_StrScore(10).ToLower)
                End If

                ' In mode "4" the minimum is offset plus o1's property; e.g. o1 Width 1000, Left
                ' 500 with "x" gives int1 920 and int2 1420, so o2's value must be at least 1420.
                ' Otherwise int2 keeps its default 0.
                If _StrScore(11) = "4" Then
                    int2 = int1 + Convert.ToDouble(str1)
                ElseIf _StrScore(11) = "2" Then
                End If

                ' The bound is inclusive, so a value exactly equal to int2 passes.
                If Convert.ToDouble(str2) >= int2 Then
                    Dim a As Boolean = True
                    _Log.WriteLine(num & objName & "設定正確")
                    Return a
                Else
                    Dim a As Boolean = False
                    _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的位置必須大於" & int2 & ",目前是" & str2)
                    Return a
                End If
            Catch ex As Exception
                Dim a As Boolean = False
                _Log.WriteLine("error" & ex.Message)
                Return a
            End Try
        End If

    End Function

    '比對表單或是報表物件，拿座標和大小作比對(many-one,many-many)
    Public Function Compare7(ByVal o2 As Object) As Boolean

        If o2 Is Nothing Then
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        Else
            Try
                Dim fro As Object = Nothing
                If objType = "5" Then
                    _ac2.DoCmd.OpenReport(objName, Access.AcView.acViewDesign)
                    fro = _ac2.Reports(objName)
                ElseIf objType = "4" Then
                    _ac2.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings)
                    fro = _ac2.Forms(objName)
                End If
                ' fro is not checked here, so a failure to find the form or report surfaces as an
                ' exception handled by the Catch.
                Dim control As String = "0," & _StrScore(9).Trim
                Dim o1 As Object = getControl(fro, control)
                If o1 Is Nothing Then
                    _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
                    Return False
                End If
                ' Left/Top must fall strictly inside a band of ±_StrScore(10) around o1's value;
                ' e.g. o1 Left 1000 and tolerance 50 accept 951 to 1049, and exactly 950 fails.
                ' Any other propertyName matches no branch, so the function ends with Boolean's
                ' default False and logs nothing.
                If propertyName = "Left" Or propertyName = "Top" Then
                    Dim str1 As String = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                    Dim str2 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
                    Dim int1, int2, int3, int4, int5 As Double
                    int1 = Convert.ToDouble(_StrScore(10).Trim)     'many-many，在這裡加減值
                    int2 = Convert.ToDouble(str1)
                    int3 = Convert.ToDouble(str2)
                    int4 = int2 - int1
                    int5 = int2 + int1
                    If int3 > int4 And int3 < int5 Then
                        Dim a As Boolean = True
                        _Log.WriteLine(num & objName & "設定正確")
                        Return a
                    Else
                        Dim a As Boolean = False
                        _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的位置必須大於" & int4 & "及小於" & int5 & ",目前是" & int3)
                        Return a
                    End If
                ElseIf propertyName = "右方位置" Then
                    Dim str1 As String = CallByName(o1, "left", CallType.Get).ToString.ToLower
                    Dim str2 As String = CallByName(o2, "left", CallType.Get).ToString.ToLower
                    Dim int1, int2, int3, int4, int5 As Double
                    int1 = Convert.ToDouble(str1) + o1.Width   'many-many，在這裡加減值
                    int2 = Convert.ToDouble(str2) + o2.Width
                    int3 = Convert.ToDouble(_StrScore(10).Trim)
                    int4 = int1 - int3
                    int5 = int1 + int3
                    If int2 > int4 And int2 < int5 Then
                        Dim a As Boolean = True
                        _Log.WriteLine(num & objName & "設定正確")
                        Return a
                    Else
                        Dim a As Boolean = False
                        _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的右方位置必須大於" & int4 & "及小於" & int5 & ",目前是" & int2)
                        Return a
                    End If
                End If
            Catch ex As Exception
                Dim a As Boolean = False
                _Log.WriteLine("error" & ex.Message)
                Return a
            End Try
        End If
    End Function

    '比對是否有必要之物
    Public Function Compare8() As Boolean
        Dim bresult As Boolean = False
        Dim objctrolltype As Integer
        Try
            ' Preview rather than design view, so each control's value holds the rendered text
            ' such as dates and page numbers.
            _ac2.DoCmd.OpenReport(objName, Access.AcView.acViewPreview)
            Dim rp As Object = _ac2.Reports(objName)
            ' objSub is "controlTypeKey,sectionNumber"; arr(0) goes through getControlType and
            ' arr(1) is matched against each control's Section.
            Dim arr() As String = objSub.Split(",")
            objctrolltype = getControlType(arr(0))
            Dim i As Integer = 0
            Dim int1 As Integer = rp.controls.count - 1
            For i = 0 To int1
                If rp.controls(i).Section = Convert.ToInt32(arr(1)) Then
                    If rp.controls(i).controltype = objctrolltype Then
                        Dim strvalue As String = rp.controls(i).value
                        If objSubName = "年月日" Then
                            ' The three formats accept today's date with a zero-padded month and
                            ' day, an unpadded month, or both unpadded. A "/" in a custom format
                            ' is replaced by the current culture's date separator.
                            Dim dateType1 As String = DateTime.Today.ToString("yyyy/MM/dd")
                            Dim dateType2 As String = DateTime.Today.ToString("yyyy/M/dd")
                            Dim dateType3 As String = DateTime.Today.ToString("yyyy/M/d")
                            If strvalue.IndexOf(dateType1) > -1 Or strvalue.IndexOf(dateType2) > -1 Or strvalue.IndexOf(dateType3) > -1 Then
                                bresult = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return bresult
                            End If
                        ElseIf objSubName = "第1頁，共1頁" Then
                            ' Spaces are removed before matching, so spacing inside the text is
                            ' ignored, but every other character, including the full-width comma,
                            ' must match exactly.
                            If strvalue.Replace(" ", "").IndexOf(objSubName) > -1 Then
                                bresult = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return bresult
                            End If
                        End If
                    End If
                End If
            Next
            ' Reached only when no control of that type in that section matched; bresult is still
            ' False.
            _Log.WriteLine(num & objName & "設定錯誤")
        Catch ex As Exception
            bresult = False
            _Log.WriteLine("error" & ex.Message)
        End Try
        Return bresult
    End Function

    '比對表單的屬性值，利用二進制取得真實值
    Public Function Compare9(ByVal o2 As Object) As Boolean
        Dim bresult As Boolean = False
        If o2 Is Nothing Then
            bresult = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            ' The property must convert to an integer; anything else raises an exception handled
            ' below.
            Dim O2template As Long = Convert.ToInt32(CallByName(o2, propertyName, CallType.Get).ToString.ToLower)
            ' _StrScore(9) is "mask,expected".
            Dim score() As String = _StrScore(9).Trim.Split(",")
            Dim score1 As Long = Convert.ToInt32(score(0))
            Dim score2 As Long = Convert.ToInt32(score(1))
            ' Bitwise And isolates the masked bits; e.g. property 6, mask 4, expected 4 gives 6
            ' And 4 = 4 and passes, while expected 0 would require that bit to be clear.
            If Convert.ToString(O2template And score1) = Convert.ToString(score2) Then
                bresult = True
                _Log.WriteLine(num & objName & "設定正確")
                Return bresult
            Else
                bresult = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & score1 & "的比對結果不等於" & score2)
                Return bresult
            End If
        Catch ex As Exception
            bresult = False
            _Log.WriteLine("error" & ex.Message)
            Return bresult
        End Try
    End Function

    '針對屬性值作關鍵字比對，關鍵字是不能出現的
    Public Function Compare10(ByVal o2 As Object) As Boolean
        Dim bresult As Boolean = False
        If o2 Is Nothing Then
            bresult = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            ' Lowercased and stripped of brackets so that "[Field]" matches the keyword "field".
            Dim pps As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            pps = pps.Replace("[", "")
            pps = pps.Replace("]", "")
            ' objSubName is a comma-separated keyword list whose order matters for the position
            ' check.
            Dim pssarr() As String = objSubName.ToLower.Split(",")
            Dim tmpint(pssarr.Length - 1) As Integer
            Dim i As Integer = 0
            For i = 0 To pssarr.Length - 1
                If i > 0 Then
                    ' Each search starts at the previous keyword's position, so the positions
                    ' follow the list order. If the previous keyword was absent, its -1 becomes
                    ' the start index, which String.IndexOf rejects with an exception that ends in
                    ' the Catch.
                    tmpint(i) = pps.IndexOf(pssarr(i).ToString.ToLower, tmpint(i - 1))
                Else
                    tmpint(i) = pps.IndexOf(pssarr(i).ToString.ToLower)
                End If
            Next
            '檢查過濾條件，檢查Source_03(Score1.dt)，看是不是No，再看是不是有值(屬性值有值就是錯的)
            If _StrScore.Length >= 10 Then
                ' "No" as the tenth score entry turns the check into a forbidden-word test: the
                ' first keyword found anywhere fails it.
                If _StrScore(9).Trim = "No" Then
                    For i = 0 To pssarr.Length - 1
                        If pps.IndexOf(pssarr(i)) > -1 Then
                            bresult = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & pssarr(i) & "必須不存在")
                            Return bresult
                        End If
                    Next
                End If
            End If
            '判斷位置
            If tmpint.Length >= 2 Then
                ' Adjacent positions must not decrease; e.g. "a and b" with keywords "b,a" yields
                ' 6 then -1, so it fails, while "a,b" yields 0 then 6 and passes.
                For i = 0 To tmpint.Length - 2
                    If tmpint(i) > tmpint(i + 1) Then
                        bresult = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & pssarr(i) & "的位置不對")
                        Return bresult
                    End If
                Next
            End If
            ' With a single keyword and no "No" rule, nothing above can fail, so it passes whether
            ' or not the keyword occurs.
            bresult = True
            _Log.WriteLine(num & objName & "設定正確")
            Return bresult
        Catch ex As Exception
            bresult = False
            _Log.WriteLine("error" & ex.Message)
            Return bresult
        End Try
    End Function

#End Region

#Region "取得Form上的控制項"

    ''' <summary>
    ''' src is "controlTypeKey,propertyKey,expectedValue"; the first control matching both type and
    ''' value is returned, or Nothing if none matches.
    ''' </summary>
    Public Function getFrmControl(ByVal frm As Object, ByVal src As String) As Object
        Dim ctrlRtn As Object = Nothing
        Dim ctrlNumber As Integer = 0
        Dim srcArray() As String = src.Split(",")

        For ctrlNumber = 0 To frm.controls.count - 1
            If frm.controls(ctrlNumber).controltype = getControlType(srcArray(0)) Then
                ' The property key is translated to a real property name by getPropertyName before
                ' the late-bound read.
                Dim ctrlPropertyName As String = getPropertyName(srcArray(1).ToString.Trim)

                ' The control's value is lowercased but srcArray(2) is only trimmed, so the
                ' expected value must be given in lowercase to match.
                If CallByName(frm.controls(ctrlNumber), ctrlPropertyName, CallType.Get).ToString.ToLower = srcArray(2).ToString.Trim Then
                    ctrlRtn = frm.controls(ctrlNumber)
                    Return ctrlRtn
                End If

            End If
        Next

        Return ctrlRtn
    End Function

#End Region

#End Region

End Class
