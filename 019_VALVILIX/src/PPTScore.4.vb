' Checks PowerPoint objects against each other and writes one log line per check through _Log,
' prefixing failures with "error" or ending them with "錯誤". Each CompareN returns True on a match
' and False on a mismatch; every one except Compare6 also returns False on a caught exception.
' Compare1 and Compare2 read the class-level propertyName, and Compare3 overwrites it before each
' get_value call, so it no longer holds the caller's value afterwards. Compare3 walks the shapes
' of one slide or one named layout, Compare4 searches a file beside the presentation for an image
' file's text, and Compare6 compares array upper bounds.
Imports System.IO
Imports System.Threading
Imports Microsoft.Office.Interop
Partial Public Class PPTScore

    ''' <summary>
    ''' Numeric comparison with a tolerance of diss on either side, reading the property named by
    ''' propertyName from both objects through late-bound CallByName. For example, with diss 2 and
    ''' values "100" and "101.5", 103.5 &gt;= 100 and 99.5 &lt;= 100 both hold, so the result is
    ''' True.
    ''' </summary>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean
        Dim dissipation As Double = diss
        Compare2 = False
        Try
            ' Every call waits 1.5 seconds before reading the properties.
            System.Threading.Thread.Sleep(1500)
            Dim sValue1 As String = CallByName(o1, propertyName, CallType.Get).ToString
            Dim sValue2 As String = CallByName(o2, propertyName, CallType.Get).ToString
            ' sValue1 stays a String, so VB converts it to Double for each comparison; a
            ' non-numeric value throws and lands in the Catch.
            If CDbl(sValue2) + dissipation >= sValue1 And CDbl(sValue2) - dissipation <= sValue1 Then
                Compare2 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
            End If
            Return Compare2
        Catch ex As Exception
            ' Any failure in the reads or conversions is logged here and reported as False by the
            ' final Return.
            _Log.WriteLine(num & " error =>" & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' String comparison of the values that get_value returns for both objects, with a special case
    ''' for SourceFullName.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare1 = False
        Try
            Dim sValue1 As String = get_value(o1), sValue2 As String = get_value(o2)

            ' For a linked source path, only the part from the last backslash onward must appear
            ' in the second value. For example, "C:\a\pic.png" becomes "\pic.png", which matches
            ' "D:\x\pic.png".
            If propertyName = "SourceFullName" Then
                ' A first value with no backslash gives LastIndexOf -1, and Substring(-1) throws
                ' into the Catch, so the result is False.
                sValue1 = sValue1.Substring(sValue1.LastIndexOf("\"))
                If sValue2.IndexOf(sValue1) > -1 Then
                    Compare1 = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
                Else
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
                End If
                ' Exit Function returns whatever Compare1 was set to above.
                Exit Function
            End If
            ' Leading and trailing whitespace is ignored on both sides, but case is not.
            If sValue1.Trim = sValue2.Trim Then
                Compare1 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & sValue1 & " ; " & objType & "." & propertyName & "=" & sValue2)
            End If
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare1 = False
            Exit Function
        End Try
        Return Compare1
    End Function
    ''' <summary>
    ''' Only objType "替代圖片" is checked; any other type returns False without logging. The object o2
    ''' is tested against each shape in turn, and the first shape that passes every property rule
    ''' logs "正確" and returns True.
    ''' </summary>
    Public Function Compare3(ByVal o2 As Object) As Boolean
        Compare3 = False
        Try
            ' Entries of _StrScore before index 7 are not read as property rules.
            Dim iIndex As Integer = 7
            If objType = "替代圖片" Then
                Dim oSlides As Object, oCount As Integer
                If objIndex > 0 Then '順序指定一頁
                    oSlides = _pt.Presentations(1).Slides(CInt(objIndex)).Shapes
                    ' With a slide number, every entry from index 7 to the end is a rule.
                    oCount = _StrScore.Length - 1

                ElseIf objIndex = -2 Then '指定版型
                    Dim oLayouts As Object = _pt.Presentations(1).SlideMaster.CustomLayouts
                    For iSN As Integer = 1 To oLayouts.Count
                        ' The layout is found by comparing its Name with the last _StrScore entry,
                        ' so that entry is excluded from the rules below.
                        If oLayouts(iSN).Name = _StrScore(_StrScore.Length - 1) Then
                            oSlides = oLayouts(iSN).Shapes
                        End If
                    Next
                    oCount = _StrScore.Length - 2
                End If

                ' If neither branch assigned oSlides (no matching layout, or another objIndex),
                ' oSlides.Count throws and the Catch logs "錯誤".
                For iSN As Integer = 1 To oSlides.Count '依序查投影片
                    Dim o1 As Object = oSlides(iSN), bCheck As Boolean = False

                    ' The rules are evaluated in order, and the first failure leaves the loop with
                    ' bCheck False. When the range is empty, bCheck stays False and the shape
                    ' never matches.
                    For iNo As Integer = iIndex To oCount '投影片的內容 

                        If _StrScore(iNo).IndexOf(",") = -1 Then
                            Dim s_objProName As String = _StrScore(iNo), sValue2 As String = "", sValue1 As String = ""

                            ' The name "按下滑鼠" is looked up as "動作" instead.
                            If s_objProName = "按下滑鼠" = False Then
                                propertyName = getPropertyName(s_objProName) : sValue2 = get_value(o2) : sValue1 = get_value(o1)
                            Else
                                s_objProName = "動作" : propertyName = getPropertyName(s_objProName) : sValue2 = get_value(o2) : sValue1 = get_value(o1)
                            End If

                            If s_objProName = "上方位置" Or s_objProName = "左邊位置" Or s_objProName = "高度" Or s_objProName = "寬度" Then
                                ' Position and size allow a difference of 2 either way: 100
                                ' against 101.5 passes, and 100 against 103 fails.
                                If CDbl(sValue2) + 2 >= CDbl(sValue1) And CDbl(sValue2) - 2 <= CDbl(sValue1) Then
                                    bCheck = True
                                Else
                                    bCheck = False : Exit For
                                End If
                            Else
                                If sValue2 <> sValue1 Then
                                    bCheck = False : Exit For
                                Else
                                    bCheck = True
                                End If
                            End If

                        Else
                            ' A comma rule names a sub-object first, then its indexes and finally
                            ' the property name. For example, "儲存格區域,2,3,X" reads property X from
                            ' the text range of row 2, cell 3 of the table on each shape.
                            Dim arrStr As String() = _StrScore(iNo).Trim.Split(",")
                            Dim s_objProName As String = arrStr(0), sValue2 As Object, sValue1 As Object, sPropName As String
                            If s_objProName = "播放音效" Then
                                sPropName = arrStr(2)
                                sValue1 = o1.ActionSettings(CInt(arrStr(1))).SoundEffect
                                ' 如果是 Nothing 會出錯
                                sValue2 = o2.ActionSettings(CInt(arrStr(1))).SoundEffect
                            End If
                            If s_objProName = "播放" Then
                                sPropName = arrStr(2)
                                sValue1 = o1.ActionSettings(CInt(arrStr(1)))
                                ' 如果是 Nothing 會出錯
                                sValue2 = o2.ActionSettings(CInt(arrStr(1)))
                            End If
                            If s_objProName = "表格列數" Then
                                sPropName = arrStr(1)
                                sValue1 = o1.Table.Rows
                                ' 如果是 Nothing 會出錯
                                sValue2 = o2.Table.Rows
                            End If
                            If s_objProName = "表格欄數" Then
                                sPropName = arrStr(1)
                                sValue1 = o1.Table.columns
                                ' 如果是 Nothing 會出錯
                                sValue2 = o2.Table.columns
                            End If
                            If s_objProName = "表格樣式" Then
                                sPropName = arrStr(1)
                                sValue1 = o1.Table.Style
                                ' 如果是 Nothing 會出錯
                                sValue2 = o2.Table.Style
                            End If
                            If s_objProName = "儲存格區域" Then
                                sPropName = arrStr(3)
                                sValue1 = o1.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange
                                sValue2 = o2.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange
                            End If
                            If s_objProName = "儲存格區域字型" Then
                                sPropName = arrStr(3)
                                sValue1 = o1.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange.Font
                                sValue2 = o2.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange.Font
                            End If

                            If s_objProName = "儲存格區域段落" Then
                                sPropName = arrStr(3)
                                sValue1 = o1.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange.ParagraphFormat
                                sValue2 = o2.Table.rows(CInt(arrStr(1))).cells(CInt(arrStr(2))).Shape.TextFrame.TextRange.ParagraphFormat
                            End If

                            ' OLE objects are compared only when the second field is "Object", and
                            ' the property name comes from the fourth field.
                            If s_objProName = "OLE物件" Then
                                If arrStr(1) = "Object" Then
                                    sPropName = arrStr(3)
                                    sValue2 = o2.OLEFormat.Object
                                    sValue1 = o1.OLEFormat.Object
                                End If
                            End If
                            propertyName = getPropertyName(sPropName)
                            ' The variable names are swapped relative to the objects, but the
                            ' equality test below is symmetric.
                            Dim s_V1 As String = get_value(sValue2), s_V2 As String = get_value(sValue1)
                            If s_V1 <> s_V2 Then
                                bCheck = False : Exit For
                            Else
                                bCheck = True
                            End If
                        End If
                    Next
                    ' bCheck is True here only if the last rule evaluated passed, which means
                    ' every rule passed.
                    If bCheck = True Then
                        _Log.WriteLine(num & objType & ".=正確") : Compare3 = True : Exit Function
                    End If
                Next
                _Log.WriteLine(num & objType & ".=錯誤")
            End If
        Catch ex As Exception
            _Log.WriteLine(num & objType & ".=錯誤")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The sFile argument is always replaced by _sPptxFile. The function looks for the image file's
    ''' text, minus its first four characters, anywhere in the text of the companion file.
    ''' </summary>
    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean
        Compare4 = False
        Dim sr As StreamReader = Nothing, JpgStr As StreamReader = Nothing
        Try

            If sFile <> _sPptxFile Then
                sFile = _sPptxFile
            End If

            ' The companion file has the same name as the presentation with ".pptx" replaced by
            ' ".abcd", and it sits in _sPptxPath.
            sFile = sFile.Replace(".pptx", ".abcd")

            sr = New StreamReader(File.Open(_sPptxPath & "\" & sFile, FileMode.Open))
            ' No separator is inserted here, so _aPptxPath must end with one or jpg must start
            ' with one.
            JpgStr = New StreamReader(File.Open(_aPptxPath & jpg, FileMode.Open))
            Dim NstrCotent As String = sr.ReadToEnd(), istr As String = JpgStr.ReadToEnd
            ' Both branches drop the same four leading characters. An image shorter than four
            ' characters makes Substring throw, and the function returns False.
            If jpg.EndsWith("gif") Then
                istr = istr.Substring(4, istr.Length - 4)
            Else
                istr = istr.Substring(4, istr.Length - 4)
            End If

            If NstrCotent.IndexOf(istr) > -1 Then
                Compare4 = True
            Else
                Compare4 = False
            End If
            JpgStr.Close()
            sr.Close()
            If Compare4 = True Then
                _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)
            Else
                _Log.WriteLine(num & " error =>找不到" & jpg)
            End If
        Catch ex As Exception
            ' Both readers are closed on failure as well, so the files are not left open.
            If JpgStr IsNot Nothing Then JpgStr.Close()
            If sr IsNot Nothing Then sr.Close()
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Succeeds when both arguments are arrays with the same upper bound, such as two three-element
    ''' arrays that both have UBound 2. There is no Try, so a non-array argument raises an exception
    ''' to the caller.
    ''' </summary>
    Public Function Compare6(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare6 = False
        If UBound(o1) = UBound(o2) Then
            _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)
            Compare6 = True
            Exit Function
        Else
            _Log.WriteLine(num & objType & "error." & propertyName & " ; " & objType & "." & propertyName)
            Compare6 = False
            Exit Function
        End If
    End Function

End Class
