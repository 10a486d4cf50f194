Imports System.Globalization
Imports System.IO

''' <summary>
''' Helpers the Office 2016 scorers share: answer-copy decoding, the debug log's name, the progress
''' rows (the window's DataTable), the answer-key line count and the message tables (txt_err.xml,
''' txt_data.xml, item_exel.xml beside the program), chosen by the current culture.
''' </summary>
Public Module utility
    Public log_DebugLog As String = "wolog.log"

    ''' <summary>
    ''' Decodes an answer copy (byte 0 is the first byte XOR the key, byte 1 the key, then each byte
    ''' XOR the key) into tag, replacing an old copy, and returns tag.
    ''' </summary>
    Public Function DecodeAnswer(ByVal src As String, ByVal tag As String) As String
        If File.Exists(tag) Then File.Delete(tag)
        Dim data() As Byte = File.ReadAllBytes(src)
        Dim key As Byte = data(1)
        Dim out(data.Length - 2) As Byte
        out(0) = data(0) Xor key
        For i As Integer = 2 To data.Length - 1
            out(i - 1) = data(i) Xor key
        Next
        File.WriteAllBytes(tag, out)
        Return tag
    End Function

    ''' <summary>Adds a progress row (append) and returns its id, or sets the result of row id and returns -1.</summary>
    Public Function set_data(ByVal body As String, ByVal result As String, ByVal id As Integer, ByVal append As Boolean, ByVal dt As DataTable) As Integer
        If dt Is Nothing Then Return 0
        If append Then
            Dim i As Integer
            Try
                i = Convert.ToInt32(dt.Compute("max(id)", "")) + 1
            Catch ex As Exception
                i = 1
            End Try
            Dim row As DataRow = dt.NewRow
            row("id") = i
            row("項目") = body
            row("結果") = result
            dt.Rows.Add(row)
            Return i
        End If
        For Each row As DataRow In dt.Select("id=" & id)
            row("結果") = result
        Next
        Return -1
    End Function

    ''' <summary>The number of ReadLine calls that reach the end of the file (lines + 1).</summary>
    Public Function GetTotalLines(ByVal file As String) As Integer
        Return System.IO.File.ReadAllLines(file).Length + 1
    End Function

    Private Function GetTable(ByVal name As String) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".xml"))
        Return ds.Tables(name)
    End Function

    ''' <summary>The row's text in the culture's language (txt_tw, txt_eng, else txt_cn); "" when no row has that key.</summary>
    Private Function Lookup(ByVal table As String, ByVal filter As String) As String
        Dim rows() As DataRow = GetTable(table).Select(filter)
        If rows.Length = 0 Then Return ""
        Select Case CultureInfo.CurrentCulture.LCID
            Case 1028 : Return rows(0)("txt_tw").ToString
            Case 1033 : Return rows(0)("txt_eng").ToString
            Case Else : Return rows(0)("txt_cn").ToString
        End Select
    End Function

    Public Function get_err_txt(ByVal id As Integer) As String
        Return Lookup("txt_err", "id='" & id & "'")
    End Function

    Public Function get_txt(ByVal id As Integer, ByVal replace_str As String) As String
        Return Lookup("txt_data", "id='" & id & "'").Replace("<1>", replace_str)
    End Function

    Public Function txt(ByVal id As Integer) As String
        Return get_txt(id, "")
    End Function

    Public Function get_obj_attribute_txt(ByVal xml_file_name As String, ByVal str As String, ByVal e_type As Integer) As String
        If CultureInfo.CurrentCulture.LCID = 1033 Then Return str
        Return Lookup(xml_file_name, "item_eng='" & str.Replace("'", "''") & "'")
    End Function
End Module

Namespace csfutility130
    ''' <summary>The same message table under the name the 2013 scorers' helper library had.</summary>
    Public Class utility
        Public Shared Function get_txt(ByVal id As Integer, ByVal replace_str As String) As String
            Return Global.BrameTo.utility.get_txt(id, replace_str)
        End Function
    End Class
End Namespace
