' Compares one property, read from two objects, and writes the outcome to _Log. Compare2 treats
' the two values as numbers and accepts them when they differ by no more than a tolerance.
' Compare1 compares them as trimmed text, with special handling for indexed properties and for a
' path-valued property. Both methods take the property name from the class member propertyName
' rather than from a parameter, so it must be set before either is called. Each log line is
' prefixed with num and objType, and a mismatch line starts with "error".
Imports CSF2016_rsa
Imports Microsoft.Office.Interop
Imports System.IO

Partial Public Class CSFPPT2016
    ''' <summary>
    ''' Returns its argument unchanged.
    ''' </summary>
    Public Function getPropertyName(ByVal src As String) As String

        Return src
    End Function
    ''' <summary>
    ''' The match is inclusive on both sides. For example, with sour = 10 and diss = 0.5, a des of
    ''' 10.5 passes and 10.6 fails.
    ''' </summary>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean
        Dim dis As Double = diss
        Dim result As Boolean = False
        Try
            ' Waits 1.5 seconds before reading either value, so every call costs at least that
            ' long.
            Threading.Thread.Sleep(1500)
            ' Reads the property by name through late binding. A missing member, or a Nothing
            ' value reaching ToString, raises an exception that lands in the Catch.
            Dim des As String = CallByName(o1, propertyName, CallType.Get).ToString()
            Dim sour As String = CallByName(o2, propertyName, CallType.Get).ToString()

            ' If either string does not parse as a number, the conversion throws and the method
            ' returns False.
            If Convert.ToDouble(sour) + dis >= CDbl(des) And Convert.ToDouble(sour) - dis <= CDbl(des) Then
                result = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
            End If
            Return result
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            result = False
            Return result
        End Try
    End Function
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim result As Boolean = False
        Try
            Dim des As String = ""
            Dim sour As String = ""

            ' CallByName would treat a string such as "Name(2)" as the member's whole name, so
            ' these indexed forms are matched explicitly and called with their index through late
            ' binding.
            If propertyName = "Name(2)" Then
                des = o1.Name(2)
                sour = o2.Name(2)

            ElseIf propertyName = "Name(3)" Then
                des = o1.Name(3)
                sour = o2.Name(3)
            ElseIf propertyName = "FirstSlide(2)" Then
                des = o1.FirstSlide(2)
                sour = o2.FirstSlide(2)
            ElseIf propertyName = "FirstSlide(3)" Then
                des = o1.FirstSlide(3)
                sour = o2.FirstSlide(3)
            ElseIf propertyName = "SlidesCount(2)" Then
                des = o1.SlidesCount(2)
                sour = o2.SlidesCount(2)
            ElseIf propertyName = "SlidesCount(3)" Then
                des = o1.SlidesCount(3)
                sour = o2.SlidesCount(3)
            ElseIf propertyName = "SlideIDs(1)" Then
                des = o1.SlideIDs(1)
                sour = o2.SlideIDs(1)
            ElseIf propertyName = "SlideIDs(2)" Then
                des = o1.SlideIDs(2)
                sour = o2.SlideIDs(2)
            ElseIf propertyName = "SlideIDs(3)" Then
                des = o1.SlideIDs(3)
                sour = o2.SlideIDs(3)
            ElseIf propertyName = "SlideIDs(4)" Then
                des = o1.SlideIDs(4)
                sour = o2.SlideIDs(4)
            ElseIf propertyName = "SlideIDs(5)" Then
                des = o1.SlideIDs(5)
                sour = o2.SlideIDs(5)
            ElseIf propertyName = "SlideIDs(6)" Then
                des = o1.SlideIDs(6)
                sour = o2.SlideIDs(6)
            ElseIf propertyName = "SlideIDs(7)" Then
                des = o1.SlideIDs(7)
                sour = o2.SlideIDs(7)
            ElseIf propertyName = "SlideIDs(8)" Then
                des = o1.SlideIDs(8)
                sour = o2.SlideIDs(8)
            ElseIf propertyName = "SlideIDs(9)" Then
                des = o1.SlideIDs(9)
                sour = o2.SlideIDs(9)
            ElseIf propertyName = "SlideIDs(10)" Then
                des = o1.SlideIDs(10)
                sour = o2.SlideIDs(10)
            Else
                ' Reached for any other name, which must be a plain readable property.
                des = CallByName(o1, propertyName, CallType.Get).ToString()
                sour = CallByName(o2, propertyName, CallType.Get).ToString()
            End If

            If propertyName = "SourceFullName" Then
                ' Keeps the text from the last backslash onward, so "C:\a\b.pptx" becomes
                ' "\b.pptx", and the check passes if sour contains it. A value with no backslash
                ' makes Substring throw, and the result is False.
                des = des.Substring(des.LastIndexOf("\"))
                If sour.IndexOf(des) > -1 Then
                    result = True
                    _Log.WriteLine(num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
                Else
                    _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
                End If
            ElseIf des.Trim() = sour.Trim() Then
                result = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + des + " ; " + objType + "." + propertyName + "=" + sour)
            End If

            Return result
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            result = False
        End Try
        Return result
    End Function

End Class
