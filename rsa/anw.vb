Imports System.Text.RegularExpressions

Namespace BELVIFEN_rsa
    ''' <summary>
    ''' Reads an encoded answer key (.ans): row 0 "key,count" coded with key 123, row 1 the answer file
    ''' list, then one record a row, rows 1 on coded with the key. New(1, ...) encodes a plain key
    ''' (.anw: the file list, then the records) into an .ans; New(2, ...) decodes it back.
    ''' </summary>
    Public Class anw
        Private _SrcFile As String = ""
        Private _lines As Integer
        Private _exec_code As Integer
        Private _err_msg As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal mode As Integer, ByVal src As String, ByVal dst As String, ByVal subject As String)
            Try
                Dim rows As String()
                If mode = 1 Then
                    Dim plain As String() = File.ReadAllLines(src)
                    Dim key As Integer, tries As Integer, rnd As New Random()
                    ' A key whose coding reads every row back: a Chinese character may code to a Big5
                    ' code that names no character.
                    Do
                        key = rnd.Next(1, 32768)
                        tries += 1
                    Loop While ((key + 21) And 63) = 0 OrElse (tries < 1000 AndAlso Array.Exists(plain, Function(p) decodeChar(decodeChar(p, key), key) <> p))
                    rows = New String(plain.Length) {}
                    rows(0) = decodeChar(key & "," & (plain.Length - 1), 123)
                    For i As Integer = 0 To plain.Length - 1
                        rows(i + 1) = decodeChar(plain(i), key)
                    Next
                Else
                    Dim coded As String() = ReadRows(src)
                    rows = New String(coded.Length - 2) {}
                    Array.Copy(coded, 1, rows, 0, rows.Length)
                End If
                File.WriteAllLines(dst, rows)
                _exec_code = 1
            Catch ex As Exception
                _exec_code = 0
                _err_msg = ex.Message
            End Try
        End Sub

        ''' <summary>The .ans file read.</summary>
        Public Property SrcFile() As String
            Get
                Return _SrcFile
            End Get
            Set(ByVal value As String)
                _SrcFile = value
            End Set
        End Property

        ''' <summary>1 when New(mode, ...) encoded or decoded the key, 0 when it failed (err_msg says why).</summary>
        Public ReadOnly Property exec_code() As Integer
            Get
                Return _exec_code
            End Get
        End Property

        Public ReadOnly Property err_msg() As String
            Get
                Return _err_msg
            End Get
        End Property

        ''' <summary>The answer files the key scores, comma-separated.</summary>
        Public ReadOnly Property files() As String
            Get
                Return ReadRows(_SrcFile)(1)
            End Get
        End Property

        ''' <summary>How many rows after its first the record last read took up.</summary>
        Public ReadOnly Property lines() As Integer
            Get
                Return _lines
            End Get
        End Property

        ''' <summary>
        ''' The record at position i (1 is the first after the file list). A record runs on over the
        ''' rows that don't start a record ("number|"); lines counts them. Nothing past the last record.
        ''' </summary>
        Public Function get_ans_data(ByVal i As Integer) As String
            Dim rows As String() = ReadRows(_SrcFile)
            _lines = 0
            If i < 1 OrElse i + 1 >= rows.Length OrElse rows(i + 1) = "" Then Return Nothing
            Dim record As String = rows(i + 1)
            Do While i + 2 + _lines < rows.Length AndAlso rows(i + 2 + _lines) <> "" AndAlso Not Regex.IsMatch(rows(i + 2 + _lines), "^\s*\d+\s*\|")
                record &= vbCrLf & rows(i + 2 + _lines)
                _lines += 1
            Loop
            Return record
        End Function

        ''' <summary>The rows of an .ans file, decoded.</summary>
        Private Shared Function ReadRows(ByVal ans As String) As String()
            Dim rows As New List(Of String)
            Using sr As New StreamReader(New FileStream(ans, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Dim row As String = sr.ReadLine()
                Do While row IsNot Nothing
                    rows.Add(row)
                    row = sr.ReadLine()
                Loop
            End Using
            rows(0) = decodeChar(rows(0), 123)
            Dim key As Integer = CInt(rows(0).Split(","c)(0))
            For n As Integer = 1 To rows.Count - 1
                rows(n) = decodeChar(rows(n), key)
            Next
            Return rows.ToArray()
        End Function

        ''' <summary>
        ''' Maps each of 0-9, ?-Z and a-z to a 6-bit value, XORs it with the low 6 bits of (key + 21)
        ''' Mod 32768 and maps it back; a Chinese character's two-byte Big5 code (code page 950) has
        ''' the same bits XORed; other characters stay, and one Big5 lacks counts as "?". The same
        ''' call encodes and decodes.
        ''' </summary>
        Private Shared Function decodeChar(ByVal SrcData As String, ByVal key As Integer) As String
            Dim mask As Integer = ((key Mod 32768) + 21) Mod 32768 And 63
            Dim big5 As Encoding = Encoding.GetEncoding(950)
            Dim chars As Char() = SrcData.ToCharArray()
            For n As Integer = 0 To chars.Length - 1
                Dim b As Byte() = big5.GetBytes(chars, n, 1)
                If b.Length = 2 Then
                    b(1) = CByte(b(1) Xor mask)
                    chars(n) = big5.GetChars(b)(0)
                    Continue For
                End If
                Dim c As Integer = b(0)
                Dim ch As Integer
                Select Case c
                    Case 48 To 57 : ch = c - 48
                    Case 63 To 90 : ch = c - 53
                    Case 97 To 122 : ch = c - 59
                    Case Else : Continue For
                End Select
                ch = ch Xor mask
                chars(n) = ChrW(If(ch < 10, ch + 48, If(ch < 38, ch + 53, ch + 59)))
            Next
            Return New String(chars)
        End Function
    End Class
End Namespace
