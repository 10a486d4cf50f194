Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Threading

Partial Public Class CSFPPT2016
    ''' <summary>
    ''' Resolves the descriptor held in objType, objIndex, objData and _StrScore into one PowerPoint
    ''' object or collection for the checker; sType chooses the presentation. Returns Nothing when
    ''' no case matches, the target is absent, or any step fails.
    ''' </summary>
    Public Function getObject(ByVal sType As Integer) As Object
        Dim obj As Object = Nothing
        Dim nPPTIndex As Integer
        Dim FormatSet As Boolean = False
        Try
            FormatSet = False
            nPPTIndex = 0
            ' sType is an index that get_ppt_index gives: 1 or 2 with two presentations open, 1 to 4
            ' with four (answers first, then the candidate's). Any other value leaves the index at 0,
            ' which is outside the 1-based Presentations collection, so every lookup that uses it
            ' fails and the method returns Nothing.
            If sType >= 1 And sType <= 4 Then
                nPPTIndex = sType
            End If
            ' objIndex codes used throughout: above 0 is a slide number, 0 the title master, -1
            ' the slide master, -2 the custom layout whose name equals the last _StrScore element,
            ' and -3 the handout master. Each case accepts only the codes it lists; any other code
            ' leaves obj as Nothing or makes a later call fail.
            Select Case objType
                Case "文件"
                    obj = _pt.Presentations.Item(nPPTIndex)
                Case "文字方塊"
                    obj = getTextObj(nPPTIndex, Convert.ToInt32(objIndex), objData)
                Case "列印"
                    obj = _pt.Presentations.Item(nPPTIndex).PageSetup
                Case "放映設定"
                    obj = _pt.Presentations.Item(nPPTIndex).SlideShowSettings
                Case "投影片數"
                    obj = _pt.Presentations.Item(nPPTIndex).Slides
                Case "母片數"
                    ' The collection itself is returned so a checker can count layouts. 母片 below
                    ' picks one layout by its 1-based position in objData.
                    obj = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                Case "母片"
                    obj = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts.Item(Convert.ToInt32(objData))
                Case "放映設定1"
                    Dim s1 As Object
                    s1 = _pt.Presentations.Item(nPPTIndex).SlideShowSettings
                    Dim ss() As String = objType.Split(",")
                    Select Case ss(1)
                        Case "自訂放映"
                            obj = s1.NamedSlideShows
                        Case "自訂放映影片"
                            ' The named show position comes from _StrScore(8) here, but from
                            ' _StrScore(6) in the composite 放映設定1 case.
                            obj = s1.NamedSlideShows(Convert.ToInt32(_StrScore(8)))
                    End Select
                Case "圖片數"
                    If Convert.ToInt32(objIndex) > 0 Then
                        obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Shapes
                    ElseIf Convert.ToInt32(objIndex) = 0 Then
                        Dim v1 As Object = _pt.Presentations.Item(nPPTIndex)
                        obj = v1.TitleMaster.Shapes
                    ElseIf Convert.ToInt32(objIndex) = -2 Then
                        Dim v1 As Object = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                        For i As Integer = 1 To v1.Count
                            ' The layout name must equal the last _StrScore element exactly. The
                            ' first match wins, and no match leaves obj as Nothing.
                            If v1(i).Name = _StrScore(_StrScore.Length - 1) Then
                                obj = v1(i).Shapes
                                Exit For
                            End If
                        Next
                    ElseIf Convert.ToInt32(objIndex) = -3 Then
                        obj = _pt.Presentations.Item(nPPTIndex).HandoutMaster.Shapes
                    End If
                Case "超連結"
                    obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Hyperlinks(Convert.ToString(objData))
                Case "超連結文字"
                    obj = getHyperlinkObj(nPPTIndex, objData)
                Case "互動順序"
                    If Convert.ToInt32(objIndex) > 0 Then
                        obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Item(Convert.ToInt32(objData))
                    End If
                Case "互動順序啟"
                    If Convert.ToInt32(objIndex) > 0 Then
                        ' objData picks the interactive sequence, and the trimmed _StrScore(8)
                        ' picks the effect inside it.
                        obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Item(Convert.ToInt32(objData)).Item(_StrScore(8).Trim).Timing.TriggerShape
                    End If
                Case "動畫順序數"
                    If Convert.ToInt32(objIndex) > 0 Then
                        ' The whole main sequence is returned so its effects can be counted.
                        obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence
                    ElseIf Convert.ToInt32(objIndex) = -1 Then
                        obj = _pt.Presentations.Item(nPPTIndex).SlideMaster.Timeline.MainSequence
                    ElseIf Convert.ToInt32(objIndex) = -2 Then
                        Dim o1 As Object = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                        For i As Integer = 1 To o1.Count
                            If o1(i).Name = _StrScore(_StrScore.Length - 1) Then
                                obj = o1(i).TimeLine.MainSequence
                                Exit For
                            End If
                        Next
                    End If
                Case "動畫順序"
                    Dim index As Integer = 0
                    ' A non-numeric objData falls back to index 0, which switches to the name
                    ' search below. A numeric "0" also takes that path.
                    Try
                        index = Convert.ToInt32(objData)
                    Catch ex As Exception
                    End Try
                    If index <> 0 Then
                        If Convert.ToInt32(objIndex) > 0 Then
                            obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(Convert.ToInt32(objData))
                        ElseIf Convert.ToInt32(objIndex) = -1 Then
                            obj = _pt.Presentations.Item(nPPTIndex).SlideMaster.Timeline.MainSequence(Convert.ToInt32(objData))
                        ElseIf Convert.ToInt32(objIndex) = -2 Then
                            Dim s1 As Object
                            s1 = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                            For i As Integer = 1 To s1.Count
                                If s1(i).Name = _StrScore(_StrScore.Length - 1) Then
                                    obj = s1(i).TimeLine.MainSequence(Convert.ToInt32(objData))
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' The name search always walks a numbered slide, so it needs objIndex
                        ' above 0; the master and layout codes work only with a numeric objData.
                        ' DisplayName is tested before the shape name, and the first effect
                        ' matching either wins.
                        For i As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Count
                            If _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i).DisplayName = objData Then
                                obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                Exit For
                            ElseIf _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).Shape.Name = objData Then
                                obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                Exit For
                            End If
                        Next
                    End If
                Case "投影片"
                    If Convert.ToInt32(objIndex) > 0 Then
                        obj = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex))
                    ElseIf Convert.ToInt32(objIndex) = -2 Then
                        Dim v1 As String = Convert.ToString(_StrScore(_StrScore.Length - 1))
                        Dim o As Object = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                        For i As Integer = 1 To o.Count
                            Dim s As String = o(i).Name
                            ' This is a prefix match on the layout name. A layout whose name
                            ' equals the given text wins and stops the search; otherwise, when
                            ' several layouts start with it, the one at the highest position wins.
                            ' The other -2 branches use exact equality and stop at the first match.
                            If s.IndexOf(v1) = 0 Then
                                obj = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts.Item(i)
                                If s = v1 Then Exit For
                            End If
                        Next
                    End If
                Case "替代圖片"
                    obj = getShapeObj(nPPTIndex, objData)
                Case "名稱圖片"
                    obj = getShapeObjbyName(nPPTIndex, objData)
                Case "標題母片"
                    obj = _pt.Presentations.Item(nPPTIndex).TitleMaster
                Case Else
                    ' Composite types are "object,property": v1(0) chooses how the target is found
                    ' and v1(1) which member of it is returned. A composite type whose parts match
                    ' no case returns Nothing.
                    If (objType.IndexOf(",") > -1) Then
                        Dim v1() As String = objType.Split(",")
                        Select Case v1(0)
                            Case "背景"
                                Dim Shps1 As Object
                                If Convert.ToInt32(objIndex) > 0 Then
                                    Shps1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Background
                                ElseIf Convert.ToInt32(objIndex) = 0 Then
                                    Dim s1 As Object = _pt.Presentations.Item(nPPTIndex)
                                    Shps1 = s1.TitleMaster.Background
                                ElseIf Convert.ToInt32(objIndex) = -1 Then
                                    Shps1 = _pt.Presentations.Item(nPPTIndex).SlideMaster.Background
                                ElseIf Convert.ToInt32(objIndex) = -2 Then
                                    Dim s1, s2 As Object
                                    s1 = _pt.Presentations.Item(nPPTIndex)
                                    s2 = s1.SlideMaster
                                    Dim s3 As Object = s2.CustomLayouts
                                    For i As Integer = 1 To s3.Count
                                        If s3(i).Name = _StrScore(_StrScore.Length - 1) Then
                                            Shps1 = s3(i).Background
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' When objIndex matches no branch above or no layout has the given
                                ' name, Shps1 stays Nothing and the late-bound Fill call throws,
                                ' so the method returns Nothing.
                                Select Case v1(1)
                                    Case "填滿"
                                        obj = Shps1.Fill
                                End Select
                            Case "投影片"
                                Dim Slides1 As Object
                                ' Code 0 has no branch here, so the title master cannot be reached
                                ' and Slides1 stays Nothing.
                                If Convert.ToInt32(objIndex) > 0 Then
                                    Slides1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex))
                                ElseIf Convert.ToInt32(objIndex) = -2 Then
                                    Dim s3 As Object = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                                    For i As Integer = 1 To s3.Count
                                        If s3(i).Name = _StrScore(_StrScore.Length - 1) Then
                                            Slides1 = s3(i)
                                            Exit For
                                        End If
                                    Next
                                ElseIf Convert.ToInt32(objIndex) = -1 Then
                                    Slides1 = _pt.Presentations.Item(nPPTIndex).SlideMaster
                                End If
                                Select Case v1(1)
                                    Case "切換"
                                        obj = Slides1.SlideShowTransition
                                    Case "背景填滿"
                                        obj = Slides1.Background.Fill
                                    Case "切換聲音"
                                        Dim a1 As Object = Slides1.SlideShowTransition
                                        obj = a1.SoundEffect
                                    Case "圖形數"
                                        obj = Slides1.Shapes
                                    Case "超連結"
                                        ' objData is taken as a 1-based position in the slide's
                                        ' hyperlinks.
                                        obj = Slides1.hyperlinks(Convert.ToInt32(objData))
                                    Case "母片"
                                        obj = Slides1.Master
                                    Case "自訂母片"
                                        obj = Slides1.CustomLayout
                                    Case "編號"
                                        Dim a1 As Object = Slides1.HeadersFooters
                                        obj = a1.SlideNumber
                                End Select
                            Case "文件"
                                Dim doc1 As Object = _pt.Presentations.Item(nPPTIndex)
                                Select Case v1(1)
                                    Case "節屬性"
                                        obj = doc1.SectionProperties
                                End Select
                            Case "佈景主題"
                                Dim Slides1 As Object
                                If Convert.ToInt32(objIndex) > 0 Then
                                    ' The object differs by code: a slide yields its
                                    ' ThemeColorScheme, and -1 yields the master's Theme. The
                                    ' member named in v1(1) has to exist on whichever of the two
                                    ' was taken, otherwise the call fails and Nothing is returned.
                                    Slides1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).ThemeColorScheme
                                ElseIf Convert.ToInt32(objIndex) = -1 Then
                                    Slides1 = _pt.Presentations.Item(nPPTIndex).SlideMaster.Theme
                                End If
                                Select Case v1(1)
                                    Case "顏色"
                                        obj = Slides1.Colors(Convert.ToInt32(objData))
                                    Case "顏色主題"
                                        obj = Slides1.ThemeColorScheme(Convert.ToInt32(objData))
                                End Select
                            Case "名稱圖片"
                                Dim shp1 As Object
                                shp1 = getShapeObjbyName(nPPTIndex, objData)
                                Select Case v1(1)
                                    Case "播放設定"
                                        obj = shp1.AnimationSettings.PlaySettings
                                    Case "動作超連結"
                                        ' The action setting comes from _StrScore(8). 動作超連結1 below
                                        ' always uses setting 1, the mouse-click one.
                                        obj = shp1.ActionSettings(Convert.ToInt32(_StrScore(8))).Hyperlink
                                    Case "動作超連結1"
                                        obj = shp1.ActionSettings(1).Hyperlink
                                    Case "聲音效果"
                                        obj = shp1.ActionSettings(Convert.ToInt32(_StrScore(8))).SoundEffect
                                    Case "特殊效果"
                                        obj = shp1.AnimationSettings
                                    Case "區域"
                                        obj = shp1.TextFrame.TextRange
                                    Case "區域字型"
                                        obj = shp1.TextFrame.TextRange.Font
                                    Case "3D"
                                        obj = shp1.ThreeD
                                    Case "外框"
                                        obj = shp1.Line
                                    Case "外框前景顏色"
                                        obj = shp1.Line.ForeColor
                                    Case "連結"
                                        obj = shp1.LinkFormat
                                    Case "反射"
                                        obj = shp1.Reflection
                                    Case "光暈"
                                        obj = shp1.Glow
                                    Case "光暈顏色"
                                        obj = shp1.Glow.Color
                                    Case "陰影"
                                        obj = shp1.Shadow
                                    Case "填滿"
                                        obj = shp1.Fill
                                    Case "群組數"
                                        obj = shp1.GroupItems
                                    Case "群組"
                                        ' Here the group item position is the last _StrScore
                                        ' element, while the other group cases take it from
                                        ' _StrScore(8).
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                    Case "群組填滿"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).fill
                                    Case "群組填滿前景顏色"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).fill.forecolor
                                    Case "群組柔邊"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).SoftEdge
                                    Case "群組區域"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).TextFrame.TextRange
                                    Case "群組區域字型"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).TextFrame.TextRange.Font
                                    Case "群組3D"
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).ThreeD
                                    Case "群組段落超連結"
                                        ' The group item comes from _StrScore(8), the paragraph
                                        ' from _StrScore(9) and the action setting from
                                        ' _StrScore(10); all are 1-based positions.
                                        obj = shp1.GroupItems(Convert.ToInt32(_StrScore(8))).TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(9))).ActionSettings(Convert.ToInt32(_StrScore(10))).Hyperlink
                                    Case "Art配置"
                                        obj = shp1.SmartArt.Layout
                                    Case "Art效果"
                                        obj = shp1.SmartArt.QuickStyle
                                    Case "Art節點圖片"
                                        ' The node comes from _StrScore(8), and the shape within
                                        ' that node from _StrScore(9).
                                        obj = shp1.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9)))
                                    Case "Art節點區域"
                                        obj = shp1.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).TextFrame2.TextRange
                                    Case "Art節點圖片填滿"
                                        obj = shp1.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9))).Fill
                                    Case "Art節點填滿前景"
                                        obj = shp1.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes.Fill.ForeColor
                                    Case "Art節點圖片填滿前景"
                                        obj = shp1.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9))).Fill.ForeColor
                                    Case "媒體"
                                        obj = shp1.MediaFormat
                                    Case "媒體書籤"
                                        obj = shp1.MediaFormat.MediaBookmarks(Convert.ToInt32(_StrScore(8)))
                                    Case "媒體書籤數"
                                        obj = shp1.MediaFormat.MediaBookmarks
                                    Case "圖片格式"
                                        obj = shp1.PictureFormat
                                    ' "x" returns the located shape itself, so the checker can
                                    ' read any property on it.
                                    Case "x"
                                        obj = shp1
                                    Case Else
                                End Select
                            Case "動畫順序"
                                Dim index As Integer = 0
                                Try
                                    index = Convert.ToInt32(objData)
                                Catch ex As Exception
                                End Try
                                Dim s1 As Object
                                ' Unlike the plain 動畫順序 case, code 0 here reaches the title
                                ' master's timeline.
                                If index <> 0 Then
                                    If Convert.ToInt32(objIndex) > 0 Then
                                        s1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(Convert.ToInt32(objData))
                                    ElseIf Convert.ToInt32(objIndex) = 0 Then
                                        s1 = _pt.Presentations.Item(nPPTIndex).TitleMaster.Timeline.MainSequence(Convert.ToInt32(objData))
                                    ElseIf Convert.ToInt32(objIndex) = -1 Then
                                        s1 = _pt.Presentations.Item(nPPTIndex).SlideMaster.Timeline.MainSequence(Convert.ToInt32(objData))
                                    ElseIf Convert.ToInt32(objIndex) = -2 Then
                                        Dim s3 As Object = _pt.Presentations.Item(nPPTIndex).SlideMaster.CustomLayouts
                                        For i As Integer = 1 To s3.Count
                                            If s3(i).Name = _StrScore(_StrScore.Length - 1) Then
                                                s1 = s3(i).TimeLine.MainSequence(Convert.ToInt32(objData))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    For i As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Count
                                        If _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i).DisplayName = objData Then
                                            s1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                            Exit For
                                        ElseIf _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).Shape.Name = objData Then
                                            s1 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' If the lookup above found nothing, s1 is still Nothing and every
                                ' member below throws, giving Nothing.
                                Select Case v1(1)
                                    Case "參數"
                                        obj = s1.EffectParameters
                                    Case "時間"
                                        obj = s1.Timing
                                    Case "圖片動畫"
                                        obj = s1.Shape.AnimationSettings
                                    Case "來源物件"
                                        obj = s1.Shape
                                    Case "物件旋轉"
                                        ' The behavior position comes from _StrScore(8).
                                        obj = s1.Behaviors(Convert.ToInt32(_StrScore(8))).RotationEffect
                                    Case "物件路徑"
                                        obj = s1.Behaviors(Convert.ToInt32(_StrScore(8))).MotionEffect
                                    Case "效果"
                                        obj = s1.EffectInformation
                                    Case "聲音效果"
                                        obj = s1.EffectInformation.SoundEffect
                                    Case "播放設定"
                                        obj = s1.EffectInformation.PlaySettings
                                End Select
                            Case "動畫順序1"
                                ' _StrScore(6) must hold "shapeName,effectType". For "Box,10" this
                                ' selects the first effect whose shape is named exactly "Box" and
                                ' whose EffectType converts to 10. A missing comma or a
                                ' non-numeric type ends in Nothing.
                                Dim vv() As String = _StrScore(6).Split(",")
                                Dim s1 As String = vv(0).Trim
                                Dim s2 As String = vv(1)
                                Dim s3 As Object
                                For i As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Count
                                    ' And evaluates both operands, so Shape.Name and EffectType
                                    ' are read for every effect even when the name already
                                    ' differs.
                                    If _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).Shape.Name = s1 And Convert.ToInt32(_pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).EffectType) = Convert.ToInt32(s2) Then
                                        s3 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                        Exit For
                                    End If
                                Next
                                Select Case v1(1)
                                    Case "參數"
                                        obj = s3.EffectParameters
                                    Case "時間"
                                        obj = s3.Timing
                                    Case "圖片動畫"
                                        obj = s3.Shape.AnimationSettings
                                End Select
                            Case "動畫順序2"
                                ' The field layout is the same as 動畫順序1, but the name part is not
                                ' trimmed and only has to appear inside DisplayName. A leading
                                ' space in _StrScore(6) therefore changes the match.
                                Dim vv() As String = _StrScore(6).Split(",")
                                Dim s1 As String = vv(0)
                                Dim s2 As String = vv(1)
                                Dim s3 As Object
                                For i As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Count
                                    If _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).DisplayName.IndexOf(s1) > -1 And Convert.ToInt32(_pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence.Item(i).EffectType) = Convert.ToInt32(s2) Then
                                        s3 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).Timeline.MainSequence(i)
                                        Exit For
                                    End If
                                Next
                                Select Case v1(1)
                                    Case "參數"
                                        obj = s3.EffectParameters
                                    Case "時間"
                                        obj = s3.Timing
                                    Case "圖片動畫"
                                        obj = s3.Shape.AnimationSettings
                                End Select
                            Case "互動順序"
                                Dim v4 As Object
                                If Convert.ToInt32(objIndex) > 0 Then
                                    v4 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences(Convert.ToInt32(objData))
                                End If
                                ' v4 is set only for a slide number; for any other objIndex the
                                ' calls below fail.
                                Select Case v1(1)
                                    Case "物件"
                                        ' Inside sequence objData, the effect position comes from
                                        ' _StrScore(8); the behavior cases below also take a
                                        ' position from _StrScore(9).
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8)))
                                    Case "來源物件"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Shape
                                    Case "參數"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).EffectParameters
                                    Case "圖片動畫"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Shape.AnimationSettings
                                    Case "物件放大"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Behaviors(Convert.ToInt32(_StrScore(9))).ScaleEffect
                                    Case "物件旋轉"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Behaviors(Convert.ToInt32(_StrScore(9))).RotationEffect
                                    Case "觸發來源"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Timing.TriggerShape
                                    Case "時間"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).Timing
                                    Case "播放設定"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).EffectInformation.PlaySettings
                                    Case "效果"
                                        obj = v4.Item(Convert.ToInt32(_StrScore(8))).EffectInformation
                                    Case Else
                                End Select
                            Case "互動順序1"
                                Dim vv() As String = _StrScore(6).Split(",")
                                Dim v5 As Object
                                ' The scan stops at the first matching effect of the first
                                ' sequence that has one. Matching is by substring: the shape name
                                ' only has to contain objData.
                                For i As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Count
                                    For j As Integer = 1 To _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Item(i).Count
                                        If _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Item(i).Item(j).Shape.Name.IndexOf(objData) > -1 Then
                                            v5 = _pt.Presentations.Item(nPPTIndex).Slides(Convert.ToInt32(objIndex)).TimeLine.InteractiveSequences.Item(i).Item(j)
                                            Exit For
                                        End If
                                    Next
                                    If v5 IsNot Nothing Then Exit For
                                Next
                                Select Case v1(1)
                                    Case "物件"
                                        obj = v5
                                    Case "觸發來源"
                                        obj = v5.Timing.TriggerShape
                                    Case "觸發"
                                        obj = v5.Timing
                                End Select
                            Case "圖表"
                                Dim o As Object = getChart(nPPTIndex, objData)
                                Select Case v1(1)
                                    Case "上層"
                                        obj = o.Parent
                                    Case "圖例字型"
                                        obj = o.Legend.Font
                                    Case "X軸字型"
                                        ' Axes(1) is the category axis and Axes(2) the value axis
                                        ' in the chart object model.
                                        obj = o.Axes(1).TickLabels.Font
                                    Case "Y軸字型"
                                        obj = o.Axes(2).TickLabels.Font
                                    Case "X"
                                        obj = o
                                End Select
                            Case "表格"
                                Dim t As Object = getTable(nPPTIndex, objData)
                                Select Case v1(1)
                                    Case "樣式"
                                        obj = t.Style
                                    Case "列填滿"
                                        ' Row and cell come from fields 3 and 4 of the
                                        ' comma-separated objData, the same string handed to
                                        ' getTable. With objData "a,b,c,2,3" this reads row 2,
                                        ' cell 3, both counted from 1.
                                        obj = t.Rows(objData.Split(",")(3)).Cells(objData.Split(",")(4)).Shape.Fill
                                    Case "列填滿前景"
                                        obj = t.Rows(objData.Split(",")(3)).Cells(objData.Split(",")(4)).Shape.Fill.ForeColor
                                    Case "列填滿背景"
                                        obj = t.Rows(objData.Split(",")(3)).Cells(objData.Split(",")(4)).Shape.Fill.BackColor
                                    Case "陰影"
                                        obj = t.Parent.Shadow
                                End Select
                            Case "自型圖片"
                                Dim o As Object = getAShapeObj(nPPTIndex, objData)
                                Select Case v1(1)
                                    Case "播放超連結"
                                        obj = o.ActionSettings(Convert.ToInt32(_StrScore(8))).Hyperlink
                                    Case "x"
                                        obj = o
                                End Select
                            Case "替代圖片"
                                Dim o As Object = getShapeObj(nPPTIndex, objData)
                                Select Case v1(1)
                                    Case "播放設定"
                                        obj = o.AnimationSettings.PlaySettings
                                    Case "填滿"
                                        obj = o.Fill
                                    Case "外框"
                                        obj = o.Line
                                    Case "3D"
                                        obj = o.ThreeD
                                    Case "特殊效果"
                                        obj = o.AnimationSettings
                                    Case "播放"
                                        obj = o.AnimationSettings.PlaySettings
                                    Case "藝術師"
                                        obj = o.TextEffect
                                    Case "柔邊"
                                        obj = o.SoftEdge
                                    Case "陰影"
                                        obj = o.Shadow
                                    Case "播放音效"
                                        obj = o.ActionSettings(Convert.ToInt32(_StrScore(8))).SoundEffect
                                    Case "播放超連結"
                                        obj = o.ActionSettings(Convert.ToInt32(_StrScore(8))).Hyperlink
                                    Case "群組數"
                                        obj = o.GroupItems
                                    Case "群組填滿"
                                        obj = o.GroupItems(Convert.ToInt32(_StrScore(8))).fill
                                    Case "群組3D"
                                        obj = o.GroupItems(Convert.ToInt32(_StrScore(8))).ThreeD
                                    Case "表格列數"
                                        obj = o.Table.Rows
                                    Case "表格欄數"
                                        obj = o.Table.columns
                                    Case "表格"
                                        obj = o.Table
                                    Case "Art效果"
                                        obj = o.SmartArt.QuickStyle
                                    Case "Art配置"
                                        obj = o.SmartArt.Layout
                                    Case "Art節點圖片"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9)))
                                    Case "Art節點框2"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).TextFrame2
                                    Case "Art節點區域"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).TextFrame2.TextRange
                                    Case "Art節點框2字型"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).TextFrame2.TextRange.Font
                                    Case "Art節點圖片填滿"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9))).Fill
                                    Case "Art節點圖片填滿前景"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes(Convert.ToInt32(_StrScore(9))).Fill.ForeColor
                                    Case "Art節點填滿前景"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes.Fill.ForeColor
                                    Case "Art節點填滿背景"
                                        obj = o.SmartArt.Nodes(Convert.ToInt32(_StrScore(8))).Shapes.Fill.BackColor
                                    Case Else
                                End Select
                            Case "放映設定1"
                                Dim s1 As Object = _pt.Presentations.Item(nPPTIndex).SlideShowSettings
                                Select Case v1(1)
                                    Case "自訂放映"
                                        obj = s1.NamedSlideShows
                                    Case "自訂放映影片"
                                        obj = s1.NamedSlideShows(Convert.ToInt32(_StrScore(6)))
                                    Case Else
                                End Select
                            Case "群組文字"
                                ' _StrScore(8) is passed on to getTextObj_from_group as text.
                                Dim o As Object = getTextObj_from_group(nPPTIndex, Convert.ToInt32(objIndex), objData, _StrScore(8).ToString)
                                Select Case v1(1)
                                    Case "文字框"
                                        obj = o.TextFrame
                                End Select
                            Case "備忘文字"
                                Dim o As Object = getNoteTextObj(nPPTIndex, Convert.ToInt32(objIndex), objData)
                                Select Case v1(1)
                                    Case "文字框"
                                        obj = o.TextFrame
                                    Case "區域"
                                        obj = o.TextFrame.TextRange
                                End Select
                            Case "文字方塊"
                                Dim o As Object = getTextObj(nPPTIndex, Convert.ToInt32(objIndex), objData)
                                Select Case v1(1)
                                    Case "文字框"
                                        obj = o.TextFrame
                                    Case "文字框2"
                                        obj = o.TextFrame2
                                    Case "文字框2字型"
                                        obj = o.TextFrame2.TextRange.Font
                                    Case "文字框2字型陰影"
                                        obj = o.TextFrame2.TextRange.Font.Shadow
                                    Case "文字框2字型填滿"
                                        obj = o.TextFrame2.TextRange.Font.Fill
                                    Case "文字框2字型漸層停駐"
                                        obj = o.TextFrame2.TextRange.Font.Fill.GradientStops
                                    Case "文字框2字型反射"
                                        obj = o.TextFrame2.TextRange.Font.Reflection
                                    Case "文字框2字型填滿前景"
                                        obj = o.TextFrame2.TextRange.Font.Fill.ForeColor
                                    Case "文字框2字型光色"
                                        obj = o.TextFrame2.TextRange.Font.Glow.Color
                                    Case "文字框2字型光暈"
                                        obj = o.TextFrame2.TextRange.Font.Glow
                                    Case "文字框23D"
                                        obj = o.TextFrame2.ThreeD
                                    Case "3D"
                                        obj = o.ThreeD
                                    Case "文字框2段落格式"
                                        ' The paragraph position comes from the trimmed
                                        ' _StrScore(8), and TextRange paragraphs are numbered from
                                        ' 1. The other paragraph cases in this block read the same
                                        ' field.
                                        obj = o.TextFrame2.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ParagraphFormat
                                    Case "區域"
                                        obj = o.TextFrame.TextRange
                                    Case "藝術師"
                                        obj = o.TextEffect
                                    Case "外框"
                                        obj = o.Line
                                    Case "陰影"
                                        obj = o.Shadow
                                    Case "填滿"
                                        obj = o.Fill
                                    Case "填滿背景"
                                        obj = o.Fill.BackColor
                                    Case "填滿停駐"
                                        obj = o.Fill.GradientStops
                                    Case "區域字型"
                                        obj = o.TextFrame.TextRange.Font
                                    Case "區域字型顏色"
                                        obj = o.TextFrame.TextRange.Font.color
                                    Case "區域段落"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim))
                                    Case "區域段落字型"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).Font
                                    Case "區域段落格式"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ParagraphFormat
                                    Case "區域段落格式1"
                                        obj = o.TextFrame.TextRange.ParagraphFormat
                                    Case "區域段落清單"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ParagraphFormat.Bullet
                                    Case "區域段落超連結"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ActionSettings(1).Hyperlink
                                    Case "區域段落聲音"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ActionSettings(1).SoundEffect
                                    Case "區域段落清單字型"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ParagraphFormat.Bullet.Font
                                    Case "區域段落清單字型顏色"
                                        obj = o.TextFrame.TextRange.Paragraphs(Convert.ToInt32(_StrScore(8).Trim)).ParagraphFormat.Bullet.Font.Color
                                    Case "超連結"
                                        ' ActionSettings(1) is the mouse-click setting; the next
                                        ' case uses 2, the mouse-over setting.
                                        obj = o.ActionSettings(1).Hyperlink
                                    Case "移過超連結"
                                        obj = o.ActionSettings(2).Hyperlink
                                    Case "字元超連結"
                                        ' This always reads character position 7. 字元超連結1 takes the
                                        ' position from _StrScore(8) instead.
                                        obj = o.TextFrame.TextRange.Characters(7).ActionSettings(1).Hyperlink
                                    Case "字元超連結1"
                                        obj = o.TextFrame.TextRange.Characters(Convert.ToInt32(_StrScore(8).Trim)).ActionSettings(1).Hyperlink
                                    Case "字元字型"
                                        obj = o.TextFrame.TextRange.Characters(Convert.ToInt32(_StrScore(8).Trim)).Font
                                    Case "字元字型顏色"
                                        obj = o.TextFrame.TextRange.Characters(Convert.ToInt32(_StrScore(8).Trim)).Font.Color
                                    Case "動作超連結"
                                        obj = o.ActionSettings(Convert.ToInt32(_StrScore(8))).Hyperlink
                                    Case "聲音效果"
                                        obj = o.ActionSettings(Convert.ToInt32(_StrScore(8))).SoundEffect
                                    Case Else
                                End Select
                            Case Else

                        End Select
                    End If
            End Select
        Catch ex As Exception
            ' Every failure on any path lands here: a bad index, a missing name, a non-numeric
            ' field, or a member the resolved object lacks. Callers get Nothing and cannot tell an
            ' error from a target that was simply not found.
            obj = Nothing
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Searches the shapes of one slide or layout for the first shape whose listed properties all
    ''' match o2. Only objType "替代圖片" is checked; any other type returns False without logging.
    ''' </summary>
    Public Function Compare3(ByVal o2 As Object) As Boolean
        Compare3 = False
        Try
            ' Property entries in _StrScore start at index 7.
            Dim iIndex As Integer = 7
            If objType = "替代圖片" Then
                Dim oSlides As Object, oCount As Integer
                If objIndex > 0 Then '順序指定一頁
                    oSlides = _pt.Presentations(1).Slides(CInt(objIndex)).Shapes
                    oCount = _StrScore.Length - 1

                ElseIf objIndex = -2 Then '指定版型
                    Dim oLayouts As Object = _pt.Presentations(1).SlideMaster.CustomLayouts
                    For iSN As Integer = 1 To oLayouts.Count
                        ' The loop does not exit on a match, so if several layouts share the name,
                        ' the last one is used.
                        If oLayouts(iSN).Name = _StrScore(_StrScore.Length - 1) Then
                            oSlides = oLayouts(iSN).Shapes
                        End If
                    Next
                    oCount = _StrScore.Length - 2
                End If

                For iSN As Integer = 1 To oSlides.Count '依序查投影片
                    Dim o1 As Object = oSlides(iSN), bCheck As Boolean = False

                    For iNo As Integer = iIndex To oCount '投影片的內容 

                        ' An entry without a comma is a plain property name. An entry with commas
                        ' carries its own arguments.
                        If _StrScore(iNo).IndexOf(",") = -1 Then
                            Dim s_objProName As String = _StrScore(iNo), sValue2 As String = "", sValue1 As String = ""

                            If s_objProName = "按下滑鼠" = False Then
                                propertyName = getPropertyName(s_objProName) : sValue2 = get_value(o2) : sValue1 = get_value(o1)
                            Else
                                s_objProName = "動作" : propertyName = getPropertyName(s_objProName) : sValue2 = get_value(o2) : sValue1 = get_value(o1)
                            End If

                            ' Position and size allow 2 units either way, so an expected 100
                            ' accepts 98 through 102.
                            If s_objProName = "上方位置" Or s_objProName = "左邊位置" Or s_objProName = "高度" Or s_objProName = "寬度" Then
                                If CDbl(sValue2) + 2 >= CDbl(sValue1) And CDbl(sValue2) - 2 <= CDbl(sValue1) Then
                                    bCheck = True
                                Else
                                    ' The first mismatch drops this shape and moves on to the next
                                    ' one.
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
                            ' Sound entries hold index and property in fields 1 and 2. Table
                            ' entries hold the property in field 1. Cell entries hold row, column
                            ' and property in fields 1 to 3.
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

                            If s_objProName = "OLE物件" Then
                                If arrStr(1) = "Object" Then
                                    sPropName = arrStr(3)
                                    sValue2 = o2.OLEFormat.Object
                                    sValue1 = o1.OLEFormat.Object
                                End If
                            End If
                            propertyName = getPropertyName(sPropName)
                            ' s_V1 holds o2's value and s_V2 holds o1's. The equality test is
                            ' symmetric, so the result is the same.
                            Dim s_V1 As String = get_value(sValue2), s_V2 As String = get_value(sValue1)
                            If s_V1 <> s_V2 Then
                                bCheck = False : Exit For
                            Else
                                bCheck = True
                            End If
                        End If
                    Next
                    ' Any mismatch exits with bCheck False, so True means every entry matched. If
                    ' there are no entries, no shape can match.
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

    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean
        Compare4 = False
        Dim sr As StreamReader = Nothing, JpgStr As StreamReader = Nothing
        Try

            ' The passed file name never takes effect; _sPptxFile is always read.
            If sFile <> _sPptxFile Then
                sFile = _sPptxFile
            End If

            ' Replace changes every ".pptx" in the name, not only the extension.
            sFile = sFile.Replace(".pptx", ".abcd")

            sr = New StreamReader(File.Open(_sPptxPath & "\" & sFile, FileMode.Open))
            JpgStr = New StreamReader(File.Open(_aPptxPath & jpg, FileMode.Open))
            Dim NstrCotent As String = sr.ReadToEnd(), istr As String = JpgStr.ReadToEnd
            ' For either extension the first four characters are dropped. Text shorter than four
            ' characters makes Substring throw, which is logged as an error.
            If jpg.EndsWith("gif") Then
                istr = istr.Substring(4, istr.Length - 4)
            Else
                istr = istr.Substring(4, istr.Length - 4)
            End If

            ' A match means the image's text appears somewhere inside the ".abcd" file's text.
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
            If JpgStr IsNot Nothing Then JpgStr.Close()
            If sr IsNot Nothing Then sr.Close()
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try
    End Function

    Public Function Compare6(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare6 = False
        ' Only the upper bounds are compared, not the contents. Non-array arguments make UBound
        ' throw, and that exception reaches the caller because there is no handler here.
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

    Public Function Compare5(ByVal sFile As String) As Boolean
        ' Dir returns an empty string when nothing matches, so sFile may also be a wildcard
        ' pattern. Only a match writes to the log; a miss returns False silently.
        Dim Path As String = Dir(_sPptxPath & "\" & sFile)
        If Path = "" Then
            Return False
        Else
            _Log.WriteLine(num & objType & "正確")
            Return True
        End If
    End Function

    ''' <summary>
    ''' 比對兩資料夾內的檔案數目、內容。
    ''' </summary>
    Public Function Compare7(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim blnResult As Boolean = False
        Dim cmpDirTag As DirectoryInfo = New DirectoryInfo(pathSrc)
        ' cmpDirTag is built from pathSrc and cmpDirSrc from pathTag. A missing pathSrc returns
        ' False without logging; a missing pathTag is logged.
        If Not cmpDirTag.Exists Then
            blnResult = False
            Return blnResult
        End If
        Dim cmpDirSrc As DirectoryInfo = New DirectoryInfo(pathTag)
        If Not cmpDirSrc.Exists Then
            blnResult = False
            _Log.WriteLine(num & objType & "error." & "找不到" & pathTag)
            Return blnResult
        End If
        Dim files1() As FileInfo = cmpDirTag.GetFiles()
        Dim files2() As FileInfo = cmpDirSrc.GetFiles()

        Dim i1, j1 As Integer
        Dim found As Boolean
        ' If the pathSrc folder holds no files, the loop never runs and the result is logged as
        ' correct.
        For i1 = 0 To files1.Length - 1
            Dim s1 As String = files1(i1).Name
            found = False
            For j1 = 0 To files2.Length - 1
                Dim s2 As String = files2(j1).Name
                If String.Equals(s1, s2, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    Exit For
                End If

            Next j1
            If found <> True Then
                _Log.WriteLine(num & objType & "error." & "找不到" & s1)
                Return False
            End If
        Next i1
        _Log.WriteLine(num & objType & "內容正確")
        blnResult = True
        Return blnResult
    End Function

    Public Function Compare9(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim blnResult As Boolean = False

        ' Only the existence of the file at pathTag is checked; its content is not compared.
        Dim cmpDirSrc As FileInfo = New FileInfo(pathTag)
        If Not cmpDirSrc.Exists Then
            blnResult = False
            _Log.WriteLine(num & objType & "error." & "找不到" & pathTag)
            Return blnResult
        End If

        _Log.WriteLine(num & objType & "內容正確")
        blnResult = True
        Return blnResult

    End Function
End Class
