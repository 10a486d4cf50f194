' Finds a control on a late-bound form-like object by section number, control type and the text of
' one of its properties, and returns the control or one of its sub-objects. Both getControl
' overloads walk src.controls in index order and return the first hit, or Nothing if none passes.
' The first takes its criteria from the fields objSub and objSubName and matches loosely on
' cleaned-up text; the second takes a comma-separated string and needs an exact match.
' getControlType turns the type label into the integer compared with each control's controltype.
Imports System.Drawing
Imports ppt = Microsoft.Office.Interop.PowerPoint
Partial Public Class AccessScore

#Region "getControl"
    ''' <summary>
    ''' Criteria come from objSub (type, section, optional selector) and objSubName (property,
    ''' text). Both are lowercased before splitting, so the Chinese labels pass through unchanged.
    ''' Each needs at least two comma-separated entries, because index 1 of both is read.
    ''' </summary>
    Public Function getControl(ByVal src As Object) As Object
        Dim controlType As Integer
        Dim PropertyName As String
        Dim IndexOf As Integer
        Dim ReturnStr As String

        Dim ObjValue As Object = Nothing
        Dim form As Object

        Dim arrSub As String() = objSub.ToLower.Split(",")
        Dim arrSubName As String() = objSubName.ToLower.Split(",")

        Dim colIndex As Integer = 0

        controlType = getControlType(arrSub(0))
        PropertyName = getPropertyName(arrSubName(0))

        For colIndex = 0 To src.controls.count - 1
            form = src.controls(colIndex)

            If form.Section = Convert.ToInt32(arrSub(1)) Then

                If form.controltype = controlType Then
                    form = src.controls(colIndex)

                    ' The property is read late-bound by name. Example: "Total Score:" becomes
                    ' "total score", loses its trailing colon, then loses brackets, commas and
                    ' spaces, giving "totalscore".
                    ReturnStr = CallByName(form, PropertyName, CallType.Get).ToString.ToLower()
                    If ReturnStr.Length > 0 Then
                        If ReturnStr.Substring(ReturnStr.Length - 1) = ":" Then
                            ReturnStr = ReturnStr.Substring(0, ReturnStr.Length - 1)
                        End If
                    End If

                    ReturnStr = ReturnStr.Replace("[", "")
                    ReturnStr = ReturnStr.Replace("]", "")
                    ReturnStr = ReturnStr.Replace(",", "")
                    ReturnStr = ReturnStr.Replace(" ", "")

                    ' The search text is cleaned the same way, and no commas can remain after the
                    ' split. Repeating this on every candidate control does no harm, since the
                    ' cleanup is idempotent.
                    arrSubName(1) = arrSubName(1).Replace("[", "")
                    arrSubName(1) = arrSubName(1).Replace("]", "")
                    arrSubName(1) = arrSubName(1).Replace(" ", "")

                    IndexOf = -1

                    ' With two name entries, ControlSource needs exact equality while other
                    ' properties accept a substring. Three entries always use a substring. Any
                    ' other count leaves IndexOf at -1, so no control matches.
                    If arrSubName.Length = 2 Then
                        If PropertyName = "ControlSource" Then
                            If ReturnStr = arrSubName(1).Trim Then
                                IndexOf = 0
                            End If
                        Else
                            IndexOf = ReturnStr.IndexOf(arrSubName(1))
                        End If
                    ElseIf arrSubName.Length = 3 Then
                        IndexOf = ReturnStr.IndexOf(arrSubName(1))
                    End If

                    If IndexOf > -1 Then
                        ' Two criteria entries return the control itself; a third entry picks a
                        ' sub-object, and the indexed ones take their index from _StrScore(9). An
                        ' unrecognised selector returns nothing here, and the loop moves on to the
                        ' next control.
                        If arrSub.Length = 2 Then
                            form = src.controls(colIndex)
                            ObjValue = form
                            Return ObjValue
                        Else

                            Dim propertystr As String
                            propertystr = arrSub(2)

                            If propertystr = "頁數" Then
                                form = src.controls(colIndex)
                                ObjValue = form.Pages
                                Return ObjValue
                            ElseIf propertystr = "頁" Then
                                form = src.controls(colIndex)
                                ObjValue = form.Pages(Convert.ToInt32(_StrScore(9)))
                                Return ObjValue
                            ElseIf propertystr = "上層" Then
                                form = src.controls(colIndex)
                                ObjValue = form.parent
                                Return ObjValue
                            ElseIf propertystr = "格式條件" Then
                                form = src.controls(colIndex)
                                ObjValue = form.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                Return ObjValue
                            ElseIf propertystr = "頁籤" Then
                                form = src.controls(colIndex)
                                ObjValue = form.Tabs(Convert.ToInt32(_StrScore(9)))
                                Return ObjValue
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Nothing when no control passed every test.
        Return ObjValue
    End Function

    ''' <summary>
    ''' Entry 0 of data is never read; entries 1 to 4 give the type, section, property name and
    ''' expected text, so data needs at least five entries. Matching is exact, with no bracket or
    ''' space removal.
    ''' </summary>
    Public Function getControl(ByVal src As Object, ByVal data As String) As Object
        Dim controlType As Integer
        Dim PropertyName As String
        Dim ReturnStr As String

        Dim ObjValue As Object = Nothing
        Dim form As Object

        Dim arrSub As String() = data.Split(",")

        controlType = getControlType(arrSub(1))
        PropertyName = getPropertyName(arrSub(3))

        Dim colIndex As Integer = 0

        For colIndex = 0 To src.controls.count - 1
            form = src.controls(colIndex)

            If form.Section = Convert.ToInt32(arrSub(2)) Then

                If form.controltype = controlType Then
                    form = src.controls(colIndex)

                    ReturnStr = CallByName(form, PropertyName, CallType.Get).ToString.ToLower()
                    If ReturnStr.Length > 0 Then
                        If ReturnStr.Substring(ReturnStr.Length - 1) = ":" Then
                            ReturnStr = ReturnStr.Substring(0, ReturnStr.Length - 1)
                        End If
                    End If

                    ' The ASCII colon is stripped before the full-width one, so "x：:" ends as "x",
                    ' but "x:：" ends as "x:".
                    If ReturnStr.Length > 0 Then
                        If ReturnStr.Substring(ReturnStr.Length - 1) = "：" Then
                            ReturnStr = ReturnStr.Substring(0, ReturnStr.Length - 1)
                        End If
                    End If

                    ' Only the expected text needs lowercasing here, because the property text was
                    ' lowercased when it was read.
                    If ReturnStr = arrSub(4).ToLower Then

                        form = src.controls(colIndex)
                        ObjValue = form
                        Return ObjValue

                    End If
                End If
            End If
        Next

        Return ObjValue
    End Function

    Public Function getControlType(ByVal data As String) As Integer
        Dim controlType As Integer
        ' Labels not listed leave the default 0, so the search then matches only controls whose
        ' controltype is 0.
        Select Case data
            Case "文字方塊" : controlType = 109
            Case "標籤" : controlType = 100
            Case "組合方塊" : controlType = 111
            Case "核取方塊" : controlType = 106
            Case "子表單" : controlType = 112
            Case "矩形" : controlType = 101
            Case "索引標籤" : controlType = 123
            Case "圖形" : controlType = 103
            Case "按鈕" : controlType = 104
            Case "巡覽" : controlType = 129
        End Select

        Return controlType
    End Function

#End Region 'getControl

End Class
