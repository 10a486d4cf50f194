' Grades Word documents against answer documents through Word automation, logging each check and
' keeping a per-question result history. StartWord12 must create the shared Word instance before
' DecodeOpenFile decodes each comma-separated answer file into a working copy and opens it there.
' The Compare methods then read values from pairs of Word objects, using the shared fields num,
' objType and propertyName and the parsed _StrScore fields, and write a line to _Log for each
' result. getCharacter and getCell walk a hyphen-separated index range across successive calls
' through _tmp_index and _is_end. Close shuts Word down, releases it and deletes the decoded
' copies.
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class CSFWORD2016

    ''' <summary>
    ''' Word instance shared by every method. StartWord12 creates it lazily and Close quits and
    ''' releases it.
    ''' </summary>
    Private _wd As Word.Application
    Private _sDocxPath As String
    Private _sDocxFile As String
    Private _aDocxFile As String
    Private _aDocxPath As String
    ''' <summary>
    ''' Names of the decoded answer copies, derived in DecodeOpenFile and reused by delTempFile and
    ''' Close to find the files to delete.
    ''' </summary>
    Private _dDocxFile As String
    Private _dDocxPath As String
    Private _ansFile As String

    Private _fileCount As Integer = 0
    Private _currentFile As String
    ''' <summary>
    ''' Result records of the form "num,res,score,errMsg" appended by addScoreHistory. Assigning
    ''' sDocxFile clears them.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' Parsed fields of the current check. Methods read fixed slots: index 7, index 8, the last two
    ''' entries, and getStart scans from index 10 on.
    ''' </summary>
    Private _StrScore() As String
    ''' <summary>
    ''' These class-level fields carry the context of the current check. Every log line is built
    ''' from num, objType and propertyName, and addScoreHistory records thisScore and errMsg.
    ''' </summary>
    Dim num As String
    Dim errMsg As String
    Dim thisScore As String
    Dim compare As String
    Dim objGet As String
    Dim objType As String
    Dim objData As String
    Dim propertyName As String
    Private _outputStr As String
    Private _Score As Integer = 0
    Private _eScore As Integer = 0
    ''' <summary>
    ''' Log that every Compare method writes to. It must be open before any Compare call, because
    ''' some writes happen outside a Try block.
    ''' </summary>
    Private _Log As System.IO.StreamWriter
    Dim sFile() As String
    ''' <summary>
    ''' File names in sDocxPath that Close deletes during cleanup.
    ''' </summary>
    Dim sFilecopy() As String
    ''' <summary>
    ''' Overwritten by each DecodeAnswer call, so after the loop it holds only the result for the
    ''' last file.
    ''' </summary>
    Private _tag_file As String = ""
    Public AnsPath As String = ""
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    Public msg_dt As DataTable = Nothing
    ''' <summary>
    ''' Cursor into a hyphen range shared by getCharacter and getCell. A value of -1 means no range
    ''' is in progress.
    ''' </summary>
    Private _tmp_index As Integer = -1
    Private _go_next As Boolean = True
    ''' <summary>
    ''' Set to True when a range walk reaches its end and the cursor is reset to -1.
    ''' </summary>
    Private _is_end As Boolean = False
    Public progress As ProgressBar
    Public examin_number As String = ""

    Public ReadOnly Property Score As Integer
        Get
            Return _Score
        End Get
    End Property


    Public ReadOnly Property eScore As Integer
        Get
            Return _eScore
        End Get
    End Property
    Public ReadOnly Property outputStr As String
        Get
            Return _outputStr
        End Get
    End Property

    Public Property sDocxFile() As String
        Get
            Return _sDocxFile
        End Get
        Set(ByVal value As String)
            ' Assigning a new file starts a new question: score, error score, output text and
            ' history are all reset before the name is stored.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            '處理第二個以後的題目-----------------------------------
            If Not _ScoreHistory Is Nothing Then _ScoreHistory = Nothing
            '----------------------------------------------------

            _sDocxFile = value
        End Set
    End Property

    Public Property aDocxFile() As String
        Get
            Return _aDocxFile
        End Get
        Set(ByVal value As String)
            _aDocxFile = value
        End Set
    End Property
    Public Property sDocxPath() As String
        Get
            Return _sDocxPath
        End Get
        Set(ByVal value As String)
            _sDocxPath = value
        End Set
    End Property

    Public Property aDocxPath() As String
        Get
            Return _aDocxPath
        End Get
        Set(ByVal value As String)
            _aDocxPath = value
        End Set
    End Property

    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal value As String)
            _ansFile = value
        End Set
    End Property
    Public Sub StartWord12()

        ' Repeated calls reuse the one Word instance instead of starting another.
        If _wd Is Nothing Then
            _wd = New Microsoft.Office.Interop.Word.Application
        End If

    End Sub
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        ' The first call allocates a single slot. Later calls grow the array only when the last
        ' slot is filled, so an empty last entry is overwritten rather than skipped.
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            If _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
                ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
            End If
        End If
        ' The num parameter shadows the num field here, while thisScore and errMsg come from the
        ' fields. For example, num "3" and res "True" with thisScore "5" give "3,True,5," when
        ' errMsg is empty.
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg

    End Sub
    Public Sub DecodeOpenFile()
        Dim sDocxFileArray() As String
        Dim aDocxFileArray() As String
        Dim dDocxFileArray() As String
        Dim i As Integer
        ' For example, "ans.doc_" becomes "ans.xxxx". Because the decoded names come from the
        ' answer names, the two arrays split below always have the same length.
        _dDocxFile = _aDocxFile.Replace(".doc_", ".xxxx")


        If Not _aDocxPath.EndsWith("\") Then _aDocxPath &= "\"
        AnsFilePath = _aDocxPath


        ' All three lists are comma-separated and matched by index. The student list is used here
        ' only when there is exactly one answer file.
        aDocxFileArray = _aDocxFile.Split(",")
        dDocxFileArray = _dDocxFile.Split(",")
        sDocxFileArray = _sDocxFile.Split(",")
        _fileCount = aDocxFileArray.Length
        If _fileCount = 1 Then
            _currentFile = sDocxFileArray(0)
        End If
        For i = 0 To aDocxFileArray.Length - 1

            '先將解密的目標檔砍掉
            File.Delete(AnsFilePath & "\" & dDocxFileArray(i))

            _tag_file = utility.DecodeAnswer(_aDocxPath & "\" & aDocxFileArray(i), AnsFilePath & "\" & dDocxFileArray(i))
            ' Opens the copy in the shared Word instance. StartWord12 must run first, or _wd is
            ' Nothing and this call throws.
            _wd.Documents.Open(AnsFilePath & "\" & dDocxFileArray(i))
        Next

    End Sub
    Public Sub delTempFile()
        Dim aDocxFileArray() As String
        Dim dDocxFileArray() As String
        Dim i As Integer

        If Not _aDocxPath.EndsWith("\") Then _aDocxPath &= "\"
        AnsFilePath = _aDocxPath


        aDocxFileArray = _aDocxFile.Split(",")
        ' Depends on _dDocxFile having been set by DecodeOpenFile. If it has not been set, Split
        ' is called on Nothing and throws.
        dDocxFileArray = _dDocxFile.Split(",")

        For i = 0 To aDocxFileArray.Length - 1

            '先將解密的目標檔砍掉
            File.Delete(AnsFilePath & "\" & dDocxFileArray(i))


        Next

    End Sub
    ''' <summary>
    ''' Passes only when the object is Nothing, so it checks that an expected item is absent. Any
    ''' non-null object fails.
    ''' </summary>
    Public Function Compare16(ByVal o2 As Object) As Boolean

        Dim res As Boolean = False
        Try

            If o2 Is Nothing Then
                res = True
                _Log.WriteLine(num & objType & "正確")
            Else
                _Log.WriteLine("error" & num & objType)
            End If
            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
        End Try


        Return res
    End Function

    Public Function Compare17(ByVal sFile As String) As Boolean


        Dim res As Boolean = False

        ' Dir returns an empty string when the path does not exist, so a missing student file
        ' fails before FileInfo is created.
        If Dir(_sDocxPath & "\" & sFile) = "" Then
            _Log.WriteLine(num & "error.not found" & _sDocxPath & "\" & sFile)
            Return False
        End If

        Dim fInfo As New System.IO.FileInfo(_sDocxPath & "\" & sFile)

        Try

            ' With eight or more fields, the last two give a lower bound and a width, and the size
            ' must lie strictly between them. For example, "...,5000,2000" accepts sizes 5001 to
            ' 6999. With fewer fields, the size only has to exceed the last field.
            If _StrScore.Count >= 8 Then

                If fInfo.Length > Convert.ToInt32(_StrScore(_StrScore.Length - 2)) And fInfo.Length < (Convert.ToInt32(_StrScore(_StrScore.Length - 2)) + Convert.ToInt32(_StrScore(_StrScore.Length - 1))) Then
                    _Log.WriteLine(num & objType & "正確")

                    Return True
                Else
                    _Log.WriteLine(num & "error，file size is not correct")
                    Return False

                End If
            Else

                If fInfo.Length > Convert.ToInt32(_StrScore(_StrScore.Length - 1)) Then
                    _Log.WriteLine(num & objType & "正確")

                    Return True
                Else
                    _Log.WriteLine(num & "error，file size is not correct")
                    Return False

                End If

            End If


        Catch ex As Exception

            ' A field that is not an integer makes Convert.ToInt32 throw, and the check fails
            ' here.
            _Log.WriteLine(num & "error")
            Return False
        End Try


        Return res
    End Function
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean

        Dim c As Double = diss
        Dim res As Boolean = False

        Try
            Dim strO1 As String = CallByName(o1, propertyName, CallType.Get).ToString
            Dim strO2 As String = CallByName(o2, propertyName, CallType.Get).ToString
            ' Passes when the two numeric values differ by at most diss. For example, o1=12.0,
            ' o2=12.4 and diss=0.5 give 12.9>=12 and 11.9<=12, so the result is True. A value that
            ' is not numeric throws and returns False.
            If Convert.ToDouble(strO2) + c >= CDbl(strO1) And Convert.ToDouble(strO2) - c <= CDbl(strO1) Then
                res = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

            End If

            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
        End Try


        Return res
    End Function

    Public Function Compare10(ByVal o1 As Object) As Boolean
        Dim res As Boolean = False
        Dim strO1 As String

        Try
            ' Quotes are removed and both sides are lowercased before the search. For example, o1
            ' text <w:t val="Title"> becomes <w:t val=title>, which contains a field 7 value of
            ' "Title".
            strO1 = o1.ToString().Replace("""", "").ToLower
            If strO1.IndexOf(_StrScore(7).Trim.ToLower) > -1 Then
                res = True
                _Log.WriteLine(num & objType & "." & propertyName & " is in xml")
            Else
                res = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & " is not in xml")

            End If

            Return res


        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim res As Boolean = False
        Dim strO1 As String
        Dim strO2 As String

        Try
            strO1 = ""
            strO2 = ""
            ' CallByName takes a plain member name, not an indexed call. These two names are
            ' therefore read with direct late-bound Information calls.
            If Me.propertyName = "Information(1)" Then
                strO1 = o1.Information(1)
                strO2 = o2.Information(1)

            ElseIf Me.propertyName = "Information(2)" Then
                strO1 = o1.Information(2)
                strO2 = o2.Information(2)

            Else
                strO1 = CallByName(o1, propertyName, CallType.Get).ToString
                strO2 = CallByName(o2, propertyName, CallType.Get).ToString
            End If


            ' Addresses are normalised to backslashes. Then only the last segment, including its
            ' leading backslash, is compared. If there is no backslash, the whole string is used.
            If Me.propertyName = "Address" Then
                strO1 = strO1.Replace("/", "\")
                strO2 = strO2.Replace("/", "\")

                Dim LastO1 As String = strO1.Substring(Math.Max(strO1.LastIndexOf("\"), 0))
                Dim LastO2 As String = strO2.Substring(Math.Max(strO2.LastIndexOf("\"), 0))

                ' When the answer address ends in a backslash, its last segment is just "\". In
                ' that case the full answer address must contain the student value. For example,
                ' "C:/docs/a.htm" vs "a.htm" gives "\a.htm", which contains "a.htm", so the check
                ' passes.
                If LastO1 = "\" Then
                    If strO1.IndexOf(strO2) > -1 Then
                        res = True
                        _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

                    End If
                Else
                    If LastO1.IndexOf(LastO2) > -1 Then
                        res = True
                        _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

                    End If
                End If
                Return res
            End If

            Dim length1 As Integer = strO1.Trim.Length
            Dim length2 As Integer = strO2.Trim.Length

            ' Other properties must match exactly after trimming, and the comparison is
            ' case-sensitive.
            If strO2.Trim = strO1.Trim Then

                res = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

            Else

                res = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1.Trim & " ; " & objType & "." & propertyName & "=" & strO2.Trim)


            End If


            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function
    Public Function Compare12(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim res As Boolean = False
        Dim strO1 As String
        Dim strO2 As String

        Try
            strO1 = ""
            strO2 = ""

            strO1 = CallByName(o1, propertyName, CallType.Get).ToString
            strO2 = CallByName(o2, propertyName, CallType.Get).ToString


            Dim length1 As Integer = strO1.Trim.Length
            Dim length2 As Integer = strO2.Trim.Length

            ' Unlike Compare1, the values are not trimmed, and the comparison is case-sensitive.
            ' Any whitespace difference fails.
            If String.Compare(strO2, strO1, False) = 0 Then

                res = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

            Else

                res = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1.Trim & " ; " & objType & "." & propertyName & "=" & strO2.Trim)


            End If


            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function
    Public Function Compare13(ByVal o1 As Object, ByVal pwd As String) As Boolean

        Dim res As Boolean = False

        Try
            ' Passes when Unprotect with the given password does not throw. On success the object
            ' is left unprotected.
            o1.Unprotect(pwd)
            res = True
            _Log.WriteLine("保護設定正確")


            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function
    Public Function compare15(ByVal o1 As Object, ByVal txt As String, ByVal style_name As String) As Boolean

        Dim res As Boolean = False

        Try
            ' Find works on a Range, so a whole document is replaced by its Content range first.
            If TypeName(o1).ToString = "DocumentClass" Then
                o1 = o1.Content

            End If
            ' The style filter restricts Find to text in that style. If a Range was passed in, a
            ' successful Execute moves that range onto the found text.
            o1.find.Style = Convert.ToString(style_name)
            o1.Find.Execute(txt)
            If o1.Find.Found Then
                res = True
                _Log.WriteLine(num & objType & " is correct:txt=" & txt & ",style=" & style_name)
                Return res


            End If
        Catch ex As Exception
            ' Any error, such as an unknown style name, is swallowed and falls through to the
            ' failure log below.
            ex.ToString()

        End Try
        res = False
        _Log.WriteLine(num & objType & " is incorrect:txt=" & txt & ",style=" & style_name)
        Return res

    End Function
    Public Function Compare14(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim res As Boolean = False
        Dim strO1 As String
        Dim strO2 As String

        Try
            strO1 = ""
            strO2 = ""

            strO1 = CallByName(o1, propertyName, CallType.Get).ToString
            strO2 = CallByName(o2, propertyName, CallType.Get).ToString


            Dim length1 As Integer = strO1.Trim.Length
            Dim length2 As Integer = strO2.Trim.Length

            ' Only the first character code of each trimmed value is compared. For example,
            ' "Arial" and "Abc" both give 65 and pass. An empty value makes Asc throw, and the
            ' check returns False.
            If Asc(strO2.Trim) = Asc(strO1.Trim) Then

                res = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

            Else

                res = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1.Trim & " ; " & objType & "." & propertyName & "=" & strO2.Trim)


            End If


            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function

    Public Function Compare3(ByVal o1 As Object, ByVal o2 As Object, ByVal str As String) As Boolean


        Dim res As Boolean = False
        Dim strO1 As String
        Dim strO2 As String

        Dim x As Object
        Try

            Try
                ' With "x", the expected value is field 8 rather than a property of o2.
                If str <> "x" Then
                    strO2 = CallByName(o2, propertyName, CallType.Get).ToString
                Else
                    strO2 = _StrScore(8).Trim
                End If

                ' Passes as soon as any item in the collection o1 has a matching property. With
                ' "var", the property is read from the item's Code object instead.
                For Each x In o1

                    If str = "var" Then
                        strO1 = CallByName(x.Code, propertyName, CallType.Get).ToString
                    ElseIf str = "" Or str = "x" Then
                        strO1 = CallByName(x, propertyName, CallType.Get).ToString
                    End If
                    If strO1 = strO2 Then

                        res = True
                        Exit For

                    End If

                Next
            Catch
                res = False
            End Try

            If res = True Then
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
            End If


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
        End Try


        Return res
    End Function
    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean
        Dim res As Boolean = False
        Try

            ' Reads a file whose name has ".docx" replaced by ".abcd" in the student folder. It
            ' then checks whether that text contains the whole text of the answer file.
            sFile = sFile.Replace(".docx", ".abcd")
            ' _aDocxPath already ends in a backslash (DecodeOpenFile adds it); _sDocxPath gets one here.
            Dim fr As New IO.StreamReader(File.Open(_sDocxPath & "\" & sFile, FileMode.Open))
            Dim jpgr As New IO.StreamReader(File.Open(_aDocxPath & jpg, FileMode.Open))

            Dim strsDocx As String = fr.ReadToEnd
            Dim strjpg As String = jpgr.ReadToEnd
            If strsDocx.IndexOf(strjpg) > -1 Then
                res = True
            End If
            jpgr.Close()
            fr.Close()
            ' The log line is written whether or not the contents matched, so only the return
            ' value shows the result.
            _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)


            Return res


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try


        Return res
    End Function

    Public Function getStart() As Integer


        Dim i, anum As Integer

        anum = 10
        ' Scans fields from index 10 and stops at the first one that is not an integer, returning
        ' that index. For example, fields 10 and 11 of "3" and "x" return 11. If every field
        ' parses, it returns the value of the last one. With no field at index 10, it returns 10.
        For i = 10 To _StrScore.Length - 1 Step 1


            Try
                anum = Convert.ToInt32(_StrScore(i))
            Catch ex As Exception
                anum = i
                Exit For
            End Try


        Next

        Return anum
    End Function
    Public Function Compare7(ByVal o1 As Object, ByVal o2 As Object, ByVal iType As Integer) As Boolean
        Dim res As Boolean = False
        Dim strO1 As String
        Dim strO2 As String

        Try


            ' Compares the Information value for the given selector. The log labels it with
            ' propertyName, not with iType.
            strO1 = o1.information(iType)
            strO2 = o2.information(iType)
            If strO1 = strO2 Then
                res = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)

            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & strO1 & " ; " & objType & "." & propertyName & "=" & strO2)
            End If


        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
        End Try


        Return res
    End Function
    Public Function Compare9(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim res As Boolean = False
        Dim str1 As String
        Dim str2 As String
        Try
            ' Reads the same built-in document property by index from both documents. Nothing is
            ' logged unless reading it throws.
            str1 = o1.BuiltInDocumentProperties(14).Value.ToString
            str2 = o2.BuiltInDocumentProperties(14).Value.ToString
            If str1 = str2 Then
                res = True

            End If

        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
        End Try


        Return res
    End Function
    Public Function getCharacter(ByVal fileName As String, ByVal paragraph As Object) As Object

        Dim res As Boolean = False
        Dim tmp As Object = Nothing
        Dim tmp_index() As String
        Dim ia As Integer
        ' Field 8 is either a single integer, which selects that 1-based character directly, or a
        ' range "a-b" that is walked across calls.
        Dim b As Boolean = Integer.TryParse(_StrScore(8), ia)
        If b = True Then
            tmp = paragraph.Range.Characters(Convert.ToInt32(_StrScore(8)))
            Return tmp
        Else
            tmp_index = _StrScore(8).Split("-")
            ' The first call of a range sets the cursor to its start. Later calls advance it only
            ' for wpa01.docx, and it is clamped to the end below.
            If _tmp_index = -1 Then


                _tmp_index = Convert.ToInt32(tmp_index(0))


                _is_end = False
            Else
                'ex 1-3_4-6

                _is_end = False
                ' work_file=wpa1.docx
                If fileName.ToLower = "wpa01.docx" Then
                    _tmp_index += 1
                End If


            End If
            If _tmp_index > Convert.ToInt32(tmp_index(1)) Then
                _tmp_index = Convert.ToInt32(tmp_index(1))
            End If
            tmp = paragraph.Range.Characters(Convert.ToInt32(_tmp_index))
            ' For wpa01.docx the cursor is never reset, so calls with "2-4" return characters 2,
            ' 3, 4, 4 and so on. For other files it does not advance, so the range ends on the
            ' first call only when the start equals the end, as in "3-3".
            If _tmp_index = Convert.ToInt32(tmp_index(1)) And fileName.ToLower <> "wpa01.docx" Then
                _tmp_index = -1
                _is_end = True

            End If

            Return tmp
        End If
        Return tmp

    End Function

    Public Function getCell(ByVal fileName As String, ByVal tb As Object, ByVal cell_index As Integer, ByVal in_table_index As Integer, ByVal cells As String) As Object


        Dim res As Boolean = False
        Dim tmp As Object = Nothing
        Dim ia As Integer
        Dim tmp_index() As String
        ' Same range walk as getCharacter, driven by the cells argument. Here the cursor advances
        ' for both wpa01.docx and wpa02.docx.
        Dim b As Boolean = Integer.TryParse(cells, ia)
        If b = True Then
            ' A non-negative in_table_index selects a nested table inside tb before the cell is
            ' taken.
            If in_table_index > -1 Then
                tmp = tb.tables(in_table_index).Range.cells(Convert.ToInt32(cells))
            Else
                tmp = tb.Range.cells(Convert.ToInt32(cells))
            End If

            Return tmp
        Else
            tmp_index = cells.Split("-")

            If _tmp_index = -1 Then


                _tmp_index = Convert.ToInt32(tmp_index(0))
                _is_end = False

            Else
                'ex 1-3_4-6

                _is_end = False
                ' work_file=wpa1.docx
                If fileName.ToLower = "wpa01.docx" Or fileName.ToLower = "wpa02.docx" Then
                    _tmp_index += 1
                End If


            End If

            If _tmp_index > Convert.ToInt32(tmp_index(1)) Then
                _tmp_index = Convert.ToInt32(tmp_index(1))
            End If
            If in_table_index > -1 Then
                tmp = tb.tables(in_table_index).Range.cells(Convert.ToInt32(_tmp_index))
            Else
                tmp = tb.Range.cells(Convert.ToInt32(_tmp_index))
            End If
            If _tmp_index = Convert.ToInt32(tmp_index(1)) And (fileName.ToLower <> "wpa01.docx" And fileName.ToLower <> "wpa02.docx") Then
                _tmp_index = -1
                _is_end = True

            End If
            Return tmp

        End If
        Return tmp

    End Function

    Public Function getHShape(ByVal o As Object, ByVal txt As String) As Object

        Dim tmp As Object = Nothing
        Dim aa As Integer
        ' Returns the first shape, using 1-based Word indexes, whose alternative text matches txt
        ' ignoring case. Returns Nothing when no shape matches.
        Dim _sum As Integer = o.Shapes.Count
        For aa = 1 To _sum Step 1

            If o.Shapes(aa).AlternativeText.ToLower = txt.ToLower Then
                tmp = o.Shapes(aa)
                Exit For

            End If
        Next
        Return tmp

    End Function

    Public Function getPropertyName(ByVal src As String) As String
        ' Returns the input name unchanged.
        Dim res As String = src


        Return res
    End Function
    Public Sub Close()
        Dim i As Integer

        ' Documents are closed before Word quits. Releasing the COM object and running the garbage
        ' collector and finalizers lets Word let go of the files, so they can then be deleted.
        closeDocuments()

        _wd.Quit()
        Marshal.FinalReleaseComObject(_wd)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Empty loop that only spends time before deletion starts.
        For i = 0 To 99999
        Next
        delTempFile()

        Try
            ' Repeats the delete while Dir still finds the file.
            Do While Dir(AnsPath & _dDocxFile) <> ""
                File.Delete(AnsPath & _dDocxFile)
            Loop
            For i = 0 To sFilecopy.Length - 1

                Do While Dir(sDocxPath & "\" & sFilecopy(i)) <> ""
                    ' A name ending in "docx" is not deleted. Instead every "docx" in the name is
                    ' replaced by "accd", and the loop checks that new name. For example, "a.docx"
                    ' becomes "a.accd", which is then deleted while it exists.
                    If sFilecopy(i).Substring(InStrRev(sFilecopy(i), ".")) = "docx" Then
                        sFilecopy(i) = Replace(sFilecopy(i), "docx", "accd")
                    Else
                        File.Delete(sDocxPath & "\" & sFilecopy(i))
                    End If
                Loop

            Next
        Catch

        End Try

    End Sub
End Class
