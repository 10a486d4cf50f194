Imports System.IO
Partial Public Class CSFPPT2016
    Private prop_name As New List(Of String)(New String() {"AlternativeText"})
    Private prop_value As New List(Of String)(New String() {"描述:"})
    Private check_once As Boolean = True
    ''' <summary>
    ''' Reads the property named by propertyName through late binding and returns it trimmed.
    ''' </summary>
    Public Function get_value(ByVal o As Object) As String
        Dim s_value As String = ""
        Dim s_temp_value As String
        If prop_name.Count = 1 Then
            ' For the configured names, the matching prefix is stripped and a Nothing value gives
            ' "".
            If propertyName = prop_name.Item(0).ToString Then
                If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                    s_value = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value.Item(0).ToString, "").Trim
                Else
                    s_value = ""
                End If
            Else
                If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                    s_value = CallByName(o, propertyName, CallType.Get).ToString.Trim
                Else
                    s_value = ""
                End If
            End If
        ElseIf prop_name.Count = 0 Then
            s_value = CallByName(o, propertyName, CallType.Get).ToString.Trim

        ElseIf prop_name.Count > 1 Then
            s_temp_value = ""
            For i As Integer = 0 To prop_name.Count - 1
                If propertyName = prop_name.Item(i).ToString Then
                    If s_temp_value = "" Then
                        If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                            s_temp_value = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value.Item(i).ToString, "").Trim

                            ' With check_once set, the first matching name decides the value.
                            If check_once Then
                                s_value = s_temp_value
                                Exit For
                            End If

                        End If
                    Else
                        s_temp_value = s_temp_value.Replace(prop_value.Item(i).ToString, "").Trim
                    End If
                End If
            Next
            s_value = s_temp_value
        End If

        Return s_value

    End Function
    ''' <summary>
    ''' The property named in field 7 of the object that getObject(sType) gives equals value (both
    ''' trimmed, as text).
    ''' </summary>
    Public Function Compare11(ByVal sType As Integer, ByVal value As String) As Boolean
        Try
            Dim v As String = get_value(getObject(get_ppt_index(sType)))
            If v = value.Trim Then Return True
            _Log.WriteLine(num & "error:" & objType & "." & propertyName & "=" & v & " not equal " & value.Trim)
        Catch ex As Exception
            _Log.WriteLine(num & "error:" & objType & "." & propertyName & " " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>The file named in field 5 was saved in the candidate's folder.</summary>
    Public Function Compare13() As Boolean
        If File.Exists(_sPptxPath & "\" & objType) Then Return True
        _Log.WriteLine(num & "error:not found " & objType)
        Return False
    End Function

    ''' <summary>The property named in field 7 is the same on both objects, compared as text without regard to case or spaces.</summary>
    Public Function Compare15(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Try
            Dim v1 As String = get_value(o1).Replace(" ", "").ToLower
            Dim v2 As String = get_value(o2).Replace(" ", "").ToLower
            If v1 = v2 Then Return True
            _Log.WriteLine(num & "error:" & objType & "." & propertyName & "=" & v2 & " not equal " & v1)
        Catch ex As Exception
            _Log.WriteLine(num & "error:" & objType & "." & propertyName & " " & ex.Message)
        End Try
        Return False
    End Function
End Class
