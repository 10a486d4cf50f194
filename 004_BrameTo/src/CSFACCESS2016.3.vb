' Finds controls on an Access object by section, control-type code and a property value, and
' checks property settings against expected values, logging each outcome to _Log. The getControl
' overloads and getControl_part share one scan: walk src.controls, keep controls in the wanted
' section whose controltype equals the code from getControlType, read the named property through
' CallByName, lowercase it and compare it with the target text. The first overload reads its
' search terms from the class fields objSub and objSubName. Several paths and both Compare
' functions also read _StrScore and propertyName, so these fields must be set before calling.
Imports System.IO
Imports System.IO.StreamReader
Partial Public Class CSFACCESS2016


    ''' <summary>
    ''' objSub is read as "type,section[,selector]" and objSubName as "property,value[,...]". Both
    ''' are lowercased and split on commas, so fewer than two fields in either throws on index 1.
    ''' Returns the first qualifying control or related object, or Nothing when none matches.
    ''' </summary>
    Public Function getControl(ByVal src As Object) As Object
        Dim re As Object = Nothing
        Dim strObjSub() As String = objSub.ToLower.Split(",")
        Dim strObjSubName() As String = objSubName.ToLower.Split(",")

        Dim DataLen As Integer = 0
        Dim ctlType As Integer = getControlType(strObjSub(0))
        Dim pname As String = getPropertyName(strObjSubName(0))

        For DataLen = 0 To src.controls.count - 1

            If src.controls(DataLen).Section = Convert.ToInt32(strObjSub(1)) Then

                If src.controls(DataLen).controltype = ctlType Then
                    ' The property value is lowercased, loses a trailing colon, then loses
                    ' brackets, commas and spaces, so a caption like "[Name]:" compares as "name".
                    Dim cv As String = CallByName(src.controls(DataLen), pname, CallType.Get).ToString.ToLower()
                    If cv.Length > 0 Then
                        If (cv.Substring(cv.Length - 1) = ":") Then cv = cv.Substring(0, cv.Length - 1)
                    End If
                    cv = cv.Replace("[", "")
                    cv = cv.Replace("]", "")
                    cv = cv.Replace(",", "")
                    cv = cv.Replace(" ", "")
                    ' The target gets the same bracket and space removal; commas are already gone
                    ' from the split. Rewriting it on every pass gives the same result each time.
                    strObjSubName(1) = strObjSubName(1).Replace("[", "")
                    strObjSubName(1) = strObjSubName(1).Replace("]", "")
                    strObjSubName(1) = strObjSubName(1).Replace(" ", "")
                    Dim objindex As Integer = -1
                    ' With exactly two name fields, controlsource must match exactly unless the
                    ' last _StrScore entry is "part", which allows containment. Other properties,
                    ' and three name fields, match by containment. Any other field count leaves
                    ' objindex at -1, so nothing matches. Because IndexOf("") is 0, an empty
                    ' target matches the first candidate.
                    If strObjSubName.Length = 2 Then
                        '控制項名稱[,控制項][,控制項]
                        If pname.ToLower = "controlsource" Then '如果要選擇的屬性是controlsource
                            If _StrScore(_StrScore.Length - 1).ToLower = "part" Then
                                If cv.IndexOf(strObjSubName(1).Trim()) > -1 Then
                                    objindex = 0
                                End If
                            Else
                                If cv = strObjSubName(1).Trim Then '但是如果不是tag tabstrip...針對不同物件天值作判斷
                                    objindex = 0
                                End If
                            End If
                        Else
                            objindex = cv.IndexOf(strObjSubName(1))
                        End If
                        '控制項名稱[,控制項][,控制項]
                    ElseIf strObjSubName.Length = 3 Then
                        objindex = cv.IndexOf(strObjSubName(1))
                    End If

                    ' Example: objSub "label,0" and objSubName "caption,[Name]" give type 100,
                    ' section 0 and target "name". A caption "Name:" becomes "name", objindex is
                    ' 0, and with only two objSub fields the label itself is returned.
                    If objindex > -1 Then
                        '判斷是否需要回傳
                        If strObjSub.Length = 2 Then
                            '控制項名稱,組件名
                            re = src.controls(DataLen)
                            Return re
                        End If

                        ' A third objSub field picks a related object instead. The page,
                        ' format_condition and tab selectors use _StrScore(9) as an integer index.
                        ' An unlisted selector keeps the loop running, so a later control may
                        ' still match.
                        Select Case strObjSub(2)
                            Case "pages" '如果為tabcontrol物件時需往父一層物件傳遞
                                re = src.controls(DataLen).Pages
                                Return re
                            Case "page" '如果為tabcontrol物件時需往父一層物件傳遞
                                re = src.controls(DataLen).Pages(Convert.ToInt32(_StrScore(9)))
                                Return re
                            Case "top_level"
                                re = src.controls(DataLen).parent
                                Return re
                            Case "format_condition"
                                re = src.controls(DataLen).FormatConditions(Convert.ToInt32(_StrScore(9)))
                                Return re
                            Case "tab"
                                re = src.controls(DataLen).Tabs(Convert.ToInt32(_StrScore(9)))
                                Return re
                        End Select

                    End If
                End If
            End If
        Next
        Return re
    End Function


    ''' <summary>
    ''' data fields are 1 type, 2 section, 3 property and 4 expected value; field 0 is not read. The
    ''' type goes to getControlType without lowercasing, so it must already be lowercase. Matching
    ''' is exact equality after lowercasing, with no bracket or space removal.
    ''' </summary>
    Public Function getControl(ByVal src As Object, ByVal data As String) As Object
        Dim re As Object = Nothing
        Dim strObjCtl As String() = data.Split(",") '以逗號分隔取得objSetting的第一欄位和第二欄位(控制項名稱)
        Dim ctlType As Integer = getControlType(strObjCtl(1))
        Dim pname As String = getPropertyName(strObjCtl(3))

        Dim DataLen As Integer = 0
        For DataLen = 0 To src.controls.count - 1

            If src.controls(DataLen).Section = Convert.ToInt32(strObjCtl(2)) Then '組件屬於那個區段
                If src.controls(DataLen).controltype = ctlType Then
                    Dim cv As String = CallByName(src.controls(DataLen), pname, CallType.Get).ToString.ToLower()
                    ' The ASCII colon is checked first, then the full-width one, so both "name:"
                    ' and "name：" reduce to "name".
                    If cv.Length > 0 AndAlso (cv.Substring(cv.Length - 1) = ":") Then cv = cv.Substring(0, cv.Length - 1)
                    If cv.Length > 0 AndAlso (cv.Substring(cv.Length - 1) = "：") Then cv = cv.Substring(0, cv.Length - 1)
                    If cv = strObjCtl(4).ToLower Then
                        re = src.controls(DataLen)
                        Return re
                    End If
                End If
            End If
        Next
        Return re
    End Function

    ''' <summary>
    ''' data holds "^"-separated pieces, and a control matches when every piece occurs in its
    ''' lowercased property value. The pieces are not lowercased, so they must already be lowercase.
    ''' Returns the first match in the section, or Nothing when src is Nothing or no control
    ''' matches.
    ''' </summary>
    Public Function getControl_part(ByVal src As Object, ByVal ctltype As String, ByVal section As Integer, ByVal pname As String, ByVal data As String) As Object
        '========取得控制件===物件的tag是由兩個以上的組件名共用=================
        Dim reCtrl As Object = Nothing
        Dim strContrlName As String() = data.Split("^")
        Dim i As Integer = 0
        Dim objindex As Boolean = False
        If src Is Nothing Then
            Return Nothing
        End If

        For i = 0 To src.controls.count - 1
            If src.controls(i).Section = section Then
                objindex = False
                If src.controls(i).controltype = ctltype Then
                    Dim cv As String = CallByName(src.controls(i), pname, CallType.Get).ToString.ToLower()
                    ' Trace with one piece: j=0 sets objindex to True, the loop ends, and the
                    ' check after the loop returns the control. With "name^id" against "name id":
                    ' j=0 sets True, then j=1 is last and found, so it returns at once. A missing
                    ' piece resets objindex and exits, skipping the control.
                    For j As Integer = 0 To strContrlName.Length - 1
                        '1.姊教職字串未曾在屬性中出現
                        If cv.IndexOf(strContrlName(j).ToString) = -1 Then
                            objindex = False
                            Exit For
                        End If
                        '2.姊教職字串第一次在屬性中出現
                        If cv.IndexOf(strContrlName(j).ToString) > -1 And objindex = False Then
                            objindex = True
                        ElseIf cv.IndexOf(strContrlName(j).ToString) > -1 And objindex AndAlso j = strContrlName.Length - 1 Then
                            '3.姊教職字串最後一次曾在屬性中出現
                            reCtrl = src.controls(i)
                            Return reCtrl
                        End If
                    Next
                    '4.姊教職字串已在屬性中全部出現
                    If objindex Then
                        reCtrl = src.controls(i)
                        Return reCtrl
                    End If
                End If
            End If

        Next
        Return Nothing
    End Function
    '=========================end 取得控制件================================================

    '====取得控制件的類型==================================================================
    Public Function getControlType(ByVal data As String) As Integer
        ' Maps lowercase type names to the codes compared with controltype. Matching is
        ' case-sensitive, and an unlisted name falls through to the Integer default of 0.
        Select Case data
            Case "textbox"
                Return 109
            Case "label"
                Return 100
            Case "combobox"
                Return 111
            Case "checkbox"
                Return 106
            Case "subform"
                Return 112
            Case "rectangle"
                Return 101
            Case "tab"
                Return 123
            Case "image"
                Return 103
            Case "btn"
                Return 104
            Case "browse"
                Return 129
        End Select
    End Function
    '====取得使用者想改變的屬性-中文轉英文================================================
    Public Function getPropertyName(ByVal src As String) As String
        ' The input is returned unchanged, so callers must supply a property name that CallByName
        ' can resolve.
        Return src
    End Function

    ''' <summary>
    ''' Reads Properties(propertyName) from both objects, then lowercases and trims them before
    ''' comparing. Both values are logged, prefixed with "error" on a mismatch. Any exception is
    ''' logged, and the function then ends returning the default False.
    ''' </summary>
    Public Function Compare17(ByVal o1 As Object, o2 As Object) As Boolean
        '控制項對應屬性相同
        '傳入兩個組件，表單物件及表單欄位，比較屬性設定是否相同
        '用於checked17
        Dim canPass As Boolean = False
        Dim doy1, doy2 As String
        doy1 = ""
        doy2 = ""
        Try
            doy1 = o1.Properties(propertyName).Value.ToString.ToLower
            doy2 = o2.Properties(propertyName).Value.ToString.ToLower
            If doy1.Trim = doy2.Trim Then
                canPass = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & doy1 & " ; " & objType & "." & propertyName & "=" & doy2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & doy1 & " ; " & objType & "." & propertyName & "=" & doy2)
            End If
            Return canPass
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            canPass = False
        End Try

    End Function


    '表單屬性設定正確
    '用於checked26
    Public Function Compare26(ByVal o2 As Object) As Boolean
        ' _StrScore(9) holds comma-separated expected fragments. Each must appear in the
        ' lowercased property value; the first missing fragment is logged and False is returned.
        Dim tmp As Boolean = False
        Try
            Dim doy2 As String = o2.Properties(propertyName).Value.ToString.ToLower
            Dim validValu As String = _StrScore(9)
            ' A single value gets a trailing comma, so "yes" splits into {"yes",""}. IndexOf("")
            ' is 0, so the empty entry never fails.
            If validValu.IndexOf(",") = -1 Then
                validValu = validValu & ","
            End If
            Dim strvalid() As String = validValu.ToLower.Split(",")
            Dim i As Integer = 0
            Dim tmpY() As String = doy2.Split(" ")
            For i = 0 To strvalid.Length - 1  '比對傳入的每一個設定值
                If doy2.ToLower.IndexOf(strvalid(i)) = -1 Then
                    tmp = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & strvalid(i))
                    Return tmp
                End If
            Next
            ' Only when every fragment was found and objType is 9 does it close form objName with
            ' acSavePrompt. A failed check leaves the form open.
            If objType = 9 Then
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If
            tmp = True
            _Log.WriteLine(num & objName & "設定正確")
            Return tmp
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            tmp = False
            Return tmp
        End Try

    End Function

End Class
