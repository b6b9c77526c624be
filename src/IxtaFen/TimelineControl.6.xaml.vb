Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl

#Region "ロード処理"
#Region "プロジェクト・メディアロード"
    ''' <summary>
    ''' プロジェクトファイル.hveprojをすべて読み込んで展開し、projectDataにセットする
    ''' </summary>
    ''' <param name="filePath">.hveprojファイルのファイルパス</param>
    Private Sub LoadProject(filePath As String)
        ' 3. project.hveprojファイルを読み込む
        Dim allLines As String() = File.ReadAllLines(filePath, System.Text.Encoding.UTF8)
        ' Each Parse call throws on malformed input. Outside the waveform Try blocks, that error
        ' leaves LoadProject part-way, and whatever was already added to projectData stays there.
        Dim currentIndex As Integer = 0

        Dim trackOrder As New List(Of String)()

        While currentIndex < allLines.Length
            Dim line As String = allLines(currentIndex).Trim()

            ' --- セクション: [PROPERTIES] ---
            If line = "[PROPERTIES]" Then
                currentIndex += 1
                ' The section body ends at the first line whose untrimmed text starts with "[".
                ' That line is not consumed, so the outer loop sees it as the next header.
                While currentIndex < allLines.Length AndAlso Not allLines(currentIndex).StartsWith("[")
                    Dim parts As String() = allLines(currentIndex).Split(New Char() {"="c}, 2)
                    If parts.Length = 2 Then
                        Select Case parts(0)
                            Case "PlayheadTime" : currentPlayheadTime = Double.Parse(parts(1))
                            Case "ViewStartTime" : currentViewStartTime = Double.Parse(parts(1))
                            Case "ViewDuration" : currentViewDuration = Double.Parse(parts(1))
                            Case "IsTrackEnlarged" : projectData.IsTrackEnlarged = Boolean.Parse(parts(1))
                            Case "ProjectBackgroundColor"
                                projectData.ProjectBackgroundColor = DirectCast(System.Windows.Media.ColorConverter.ConvertFromString(parts(1)), System.Windows.Media.Color)
                        End Select
                    End If
                    currentIndex += 1
                End While

                ' --- セクション: [TRACK_ORDER] ---
            ElseIf line = "[TRACK_ORDER]" Then
                currentIndex += 1
                If currentIndex < allLines.Length Then
                    trackOrder.AddRange(allLines(currentIndex).Split(New Char() {","c}))
                End If
                ' Steps past the list line. If the header was the last line, the index goes past
                ' the end and the outer loop stops.
                currentIndex += 1


                ' ▼【追加】: [MEDIAPOOL] 専用のロード処理
            ElseIf line = "[MEDIAPOOL]" Then
                currentIndex += 1
                ' The media pool ends only at the exact untrimmed line "[/MEDIAPOOL]". Lines with
                ' fewer than six fields are skipped.
                While currentIndex < allLines.Length AndAlso allLines(currentIndex) <> "[/MEDIAPOOL]"
                    Dim parts As String() = allLines(currentIndex).Split(New Char() {"|"c})
                    If parts.Length >= 6 Then
                        Dim asset As New MediaAsset() With {
                            .FilePath = parts(0),
                            .ThumbnailPath = GetInternalPath(parts(1)),
                            .ProxyFilePath = GetInternalPath(parts(2)),
                            .IsProxyReady = Boolean.Parse(parts(3)),
                            .OriginalWidth = Double.Parse(parts(4)),   ' ★追加
                            .OriginalHeight = Double.Parse(parts(5))   ' ★追加
                        }
                        asset.ThumbnailImage = ImageRenderer.GetImageSource(asset.ThumbnailPath)
                        ' ▼【追加】: 音声の長さ(秒)をロード (後方互換性のため length を確認)
                        If parts.Length >= 7 Then
                            asset.AudioDuration = Double.Parse(parts(6))
                        End If

                        ' ▼【追加】：ロード時に波形データを復元する処理
                        Try
                            Dim tempDir = System.IO.Path.Combine(projectFolderPath, "Temp")
                            Dim fileNameBase = System.IO.Path.GetFileNameWithoutExtension(asset.FilePath)
                            Dim pathHash = MediaEngine.GetStableHashCode(asset.FilePath)
                            Dim waveformPath = System.IO.Path.Combine(tempDir, fileNameBase & "_" & pathHash & ".waveform")

                            If System.IO.File.Exists(waveformPath) Then
                                Dim byteData = System.IO.File.ReadAllBytes(waveformPath)
                                If byteData.Length > 0 Then
                                    ' Samples are 16-bit, two bytes each, copied in machine byte
                                    ' order. For example, 10 bytes give a Short array of 5
                                    ' elements, indexes 0 to 4.
                                    Dim shortData(byteData.Length \ 2 - 1) As Short
                                    System.Buffer.BlockCopy(byteData, 0, shortData, 0, byteData.Length)
                                    asset.WaveformData = shortData
                                End If
                            End If
                        Catch
                        End Try

                        ' プロジェクトデータに追加 (コレクション操作のため、Dispatcherを使用)
                        Me.Dispatcher.Invoke(Sub() projectData.MediaAssets.Add(asset))
                    End If
                    currentIndex += 1
                End While
                ' Steps past the "[/MEDIAPOOL]" line itself.
                currentIndex += 1
            Else
                ' Unknown lines and headers are skipped, so sections may appear in any order.
                currentIndex += 1
            End If
        End While

        Dim trackCounter As Integer = 0
        Dim totalTracks As Integer = trackOrder.Count

        For Each folderName In trackOrder
            If String.IsNullOrEmpty(folderName) Then Continue For

            Dim isVideoTrack As Boolean = (folderName = "Video")
            Dim trackFolderPath As String = Path.Combine(projectFolderPath, folderName)
            Dim trackDataPath As String = Path.Combine(trackFolderPath, "trackdata.hvetrack")

            If File.Exists(trackDataPath) Then
                Dim trackLines As String() = File.ReadAllLines(trackDataPath, System.Text.Encoding.UTF8)
                Dim currentTrack As TrackInfo = Nothing
                ' ▼ ループ内ではクリップIDを一旦保持するのみにする
                Dim clipIdsInTrack As New List(Of String)()
                Dim ti As Integer = 0 ' インデックス用

                While ti < trackLines.Length
                    Dim lt As String = trackLines(ti).Trim()

                    If lt = "[TRACK_INFO]" Then
                        ti += 1
                        ' The track settings are one pipe-separated line. The first two fields are
                        ' "Index=..." and "Name=...", and the rest are bare values read by
                        ' position.
                        Dim parts As String() = trackLines(ti).Split(New Char() {"|"c})
                        If parts.Length >= 9 Then
                            ' "Index=-1" 以外（＝映像トラックではない）の場合のみ、TrackInfoを作成する
                            If Integer.Parse(parts(0).Split(New Char() {"="c})(1)) <> -1 Then
                                currentTrack = New TrackInfo With {
                                            .TrackID = Integer.Parse(folderName),
                                            .Name = parts(1).Split(New Char() {"="c})(1),
                                            .Height = Double.Parse(parts(2)),
                                            .IsVisible = Boolean.Parse(parts(3)),
                                            .IsLocked = Boolean.Parse(parts(4)),
                                            .Type = DirectCast(Integer.Parse(parts(5)), TrackType),
                                            .PresetPath = GetAppRelativePath(parts(6)),
                                            .TextSourcePath = parts(7),
                                            .LastTextSelectedIndex = Integer.Parse(parts(8))
                                        }
                                If Not String.IsNullOrEmpty(currentTrack.PresetPath) Then
                                    currentTrack.DefaultTextSetting = LoadTextPreset(currentTrack.PresetPath)
                                End If

                                ' ==========================================================
                                ' ★追加: テキストデータの復元処理
                                ' ==========================================================
                                If Not String.IsNullOrEmpty(currentTrack.TextSourcePath) AndAlso File.Exists(currentTrack.TextSourcePath) Then
                                    ' Line endings are normalised to LF first, so CRLF and CR
                                    ' files split the same way. Items are separated by blank
                                    ' lines. "A\r\n\r\nB" gives ["A","B"]. Empty pieces are
                                    ' removed before trimming, so a piece holding only spaces
                                    ' survives as an empty item.
                                    Dim rawText As String = File.ReadAllText(currentTrack.TextSourcePath).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                                    currentTrack.TextItems = rawText.Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToList()
                                End If
                            End If

                            ' parts.Length >= 10以降で設定
                            If parts.Length >= 10 Then
                                If isVideoTrack Then
                                    projectData.VideoTrack.MasterVolume = Double.Parse(parts(9))
                                Else
                                    currentTrack.MasterVolume = Double.Parse(parts(9))
                                End If
                            End If
                            If parts.Length >= 11 Then
                                If isVideoTrack Then
                                    projectData.VideoTrack.IsMuted = Boolean.Parse(parts(10))
                                    ' The volume label is a UI element and is set on the UI
                                    ' thread: red when muted, white otherwise.
                                    Me.Dispatcher.Invoke(Sub()
                                                             txtVideoMasterVolume.Foreground = If(projectData.VideoTrack.IsMuted, Brushes.Red, Brushes.White)
                                                         End Sub)
                                Else
                                    currentTrack.IsMuted = Boolean.Parse(parts(10))
                                End If
                            End If
                        End If

                    ElseIf lt = "[CLIPS]" Then
                        ' The clip list is one comma-separated line. Several [CLIPS] sections add
                        ' to the same list.
                        ti += 1 ' [CLIPS]セクションの次の行へ
                        If ti < trackLines.Length Then
                            clipIdsInTrack.AddRange(trackLines(ti).Split(New Char() {","c})) ' ★バッファに追加
                        End If

                    End If
                    ti += 1
                End While

                ' ================= (1) トラック情報をプロジェクトに追加 =================
                If Not isVideoTrack AndAlso Not currentTrack Is Nothing Then
                    ' The track must be in Tracks before its clips are added through
                    ' Tracks(trackCounter).
                    Me.Dispatcher.Invoke(Sub() projectData.Tracks.Add(currentTrack))
                End If
                ' =================================================================================================
                ' ================= (2) クリップバッファから本来のTimelineClipBaseを復元 =================
                For Each clipId In clipIdsInTrack
                    ' Progress is reported for every entry, including empty ones skipped just
                    ' below.
                    RaiseEvent ProgressStarted($"プロジェクト構成を読み込み中...{clipId}")

                    If String.IsNullOrEmpty(clipId) Then Continue For

                    ' Each clip has its own file, <ClipID>.hveclip, in the track folder.
                    Dim clipFilePath As String = Path.Combine(trackFolderPath, clipId & ".hveclip")

                    If File.Exists(clipFilePath) Then
                        Dim cl As String() = File.ReadAllLines(clipFilePath, System.Text.Encoding.UTF8)
                        ' The first line names the clip type. An unknown type leaves c as Nothing,
                        ' and the clip file is ignored.
                        Dim c_type As String = cl(0).Trim()
                        Dim c As TimelineClipBase = Nothing
                        If c_type = "BEGIN VIDEO" Then
                            c = New VideoClip()
                        ElseIf c_type = "BEGIN TEXT" Then
                            ' Content is created before the scan, because the tag readers write
                            ' straight into it.
                            c = New TextClip() : DirectCast(c, TextClip).Content = New TextObject()
                        ElseIf c_type = "BEGIN SHAPE" Then
                            c = New ShapeClip() : DirectCast(c, ShapeClip).Content = New ShapeObject()
                        ElseIf c_type = "BEGIN TABLE" Then
                            c = New TableClip() : DirectCast(c, TableClip).Content = New TableObject()
                        ElseIf c_type = "BEGIN IMAGE" Then
                            c = New ImageClip() : DirectCast(c, ImageClip).Content = New ImageObject()
                        ElseIf c_type = "BEGIN AUDIO" Then
                            c = New AudioClip()
                        End If


                        If c IsNot Nothing Then
                            ' Section readers below move i forward to their closing tag, and the
                            ' For step then moves past it. VB honours changes to the loop counter,
                            ' so no line is read twice.
                            For i = 1 To cl.Length - 1
                                Dim lt As String = cl(i).Trim()

                                ' 終端タグに達したらフリースキャンを終了してクラスの組み立てへ
                                If lt.StartsWith("END ") Then Exit For

                                ' ==========================================================
                                ' ★新機能: フリースキャン式エンジン
                                ' ==========================================================
                                If lt.StartsWith("[SLOT_") Then
                                    ' --- テキストスロットの読み込み ---
                                    Dim slotNum As Integer
                                    ' "[SLOT_3]" gives slot number 3. Slot headers are read as
                                    ' text-clip data only.
                                    If Integer.TryParse(lt.Replace("[SLOT_", "").Replace("]", ""), slotNum) Then
                                        Dim tClip = DirectCast(c, TextClip)
                                        tClip.EnsureSlot(slotNum) ' 該当するスロットを生成

                                        ' スロットのパラメーターを読み取るエンジンを呼び出す
                                        LoadTextState(tClip.AllContents(slotNum), cl, i, lt)

                                        ' 仮位置を代表のPositionに反映
                                        tClip.Position = tClip.AllContents(slotNum).AdjustPosition
                                    End If

                                ElseIf lt = "[CONTENT]" Then
                                    ' The skip loop stops on the "[/CONTENT]" line, and the For
                                    ' step moves past it.
                                    If TypeOf c Is TextClip Then
                                        ' テキストの場合は LoadTextState で読み込み済みのため加算スキップのみ行う
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CONTENT]" : i += 1 : End While
                                    Else
                                        ' 形状・画像の場合は複数行の純粋なテキストとして取得する
                                        i += 1
                                        Dim sb As New System.Text.StringBuilder()
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CONTENT]"
                                            sb.AppendLine(cl(i)) ' 改行をそのまま保持する
                                            i += 1
                                        End While
                                        DirectCast(c, TextClip).Content.Text = sb.ToString().TrimEnd(vbCrLf.ToCharArray())
                                    End If

                                ElseIf lt = "[CHARDATA]" Then
                                    If TypeOf c Is TextClip Then
                                        ' テキストの場合は LoadTextState で読み込み済みのため加算スキップのみ行う
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CHARDATA]" : i += 1 : End While
                                    Else
                                        ' 形状・画像の場合の一次元データリストの復元ループ
                                        i += 1
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CHARDATA]"
                                            Dim parts() As String = cl(i).Trim().Split(New Char() {"|"c})
                                            If parts.Length >= 9 Then
                                                Dim charColorStr As String = parts(3)
                                                Dim charBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString(charColorStr), Media.Color))
                                                charBrush.Freeze()
                                                Dim charInfo As New CharacterInfo With {
                            .Character = ChrW(parts(0)), .FontFamily = New FontFamily(parts(1)), .FontSize = Double.Parse(parts(2)), .Brush = charBrush,
                            .RotationAngle = Double.Parse(parts(4)), .SkewAngle = Double.Parse(parts(5)), .Kerning = Double.Parse(parts(6)),
                            .Offset = New System.Windows.Point(Double.Parse(parts(7)), Double.Parse(parts(8))),
                            .FontWeight = If(parts.Length >= 14, Integer.Parse(parts(13)), 400)
                            }
                                                ' ▼ クォータニオン対応データの後方互換読込
                                                If parts.Length >= 13 Then
                                                    charInfo.CharRotX = Double.Parse(parts(9))
                                                    charInfo.CharRotY = Double.Parse(parts(10))
                                                    charInfo.CharPivotOffsetX = Double.Parse(parts(11))
                                                    charInfo.CharPivotOffsetY = Double.Parse(parts(12))
                                                End If
                                                charInfo.Brush.Freeze() ' 読み込んだブラシもフリーズしておく
                                                DirectCast(c, TextClip).Content.Characters.Add(charInfo)
                                            End If
                                            i += 1
                                        End While
                                    End If

                                ElseIf lt = "[CELLS]" Then
                                    i += 1
                                    ' セルデータの復元
                                    Dim ltb = DirectCast(c, TableClip).Content
                                    ' Cells are cleared first so the list holds only what this
                                    ' section lists.
                                    ltb.Cells.Clear() ' 念のためクリアを保険としてかけておく
                                    While i < cl.Length AndAlso cl(i).Trim() <> "[/CELLS]"
                                        Dim cellParts() As String = cl(i).Trim().Split(New Char() {"|"c})
                                        ' A cell line needs at least 11 fields. Field 12 is an
                                        ' optional image path, and field 13 is an optional font
                                        ' weight that defaults to 400. Alignments are stored as
                                        ' integer enum values.
                                        If cellParts.Length >= 11 Then
                                            Dim cell As New TableCell With {
                        .RowIndex = Integer.Parse(cellParts(0)), .ColIndex = Integer.Parse(cellParts(1)), .Text = cellParts(2),
                        .FontFamily = New FontFamily(cellParts(3)), .FontSize = Double.Parse(cellParts(4)),
                        .TextColor = CType(ColorConverter.ConvertFromString(cellParts(5)), Media.Color),
                        .BackgroundColor = CType(ColorConverter.ConvertFromString(cellParts(6)), Media.Color),
                        .HorizontalAlignment = DirectCast(Integer.Parse(cellParts(7)), System.Windows.TextAlignment), ' ★StringAlignment から System.Windows.TextAlignment へ
                        .VerticalAlignment = DirectCast(Integer.Parse(cellParts(8)), System.Windows.VerticalAlignment),
                        .OffsetX = Double.Parse(cellParts(9)), .OffsetY = Double.Parse(cellParts(10)),
                         .FontWeight = If(cellParts.Length >= 13, Integer.Parse(cellParts(12)), 400)
                        }
                                            If cellParts.Length >= 12 Then
                                                ' ★画像パスの復元
                                                Dim imgPath As String = cellParts(11)
                                                cell.CellImagePath = imgPath

                                                ' ★ MediaAssetsコレクション(ThumbnailImage)から画像ソースを紐付け（バインド）する処理
                                                Dim foundAsset = projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = imgPath)
                                                If foundAsset IsNot Nothing Then
                                                    cell.CellImage = foundAsset.ThumbnailImage
                                                End If
                                            End If
                                            ltb.Cells.Add(cell)
                                        End If
                                        i += 1
                                    End While

                                Else
                                    ' --- 通常のパラメーターの読み込み ---
                                    Dim parts As String() = lt.Split(New Char() {"="c}, 2)
                                    If parts.Length = 2 Then
                                        Dim tagName As String = parts(0)
                                        Dim tagValue As String = parts(1)

                                        Select Case tagName
                                            Case "ClipID" : c.ClipID = Integer.Parse(tagValue)
                                            Case "IsYomiageEnabled" : If TypeOf c Is TextClip Then DirectCast(c, TextClip).IsYomiageEnabled = Boolean.Parse(tagValue)
                                            Case "HasYomiageFile" : If TypeOf c Is TextClip Then DirectCast(c, TextClip).HasYomiageFile = Boolean.Parse(tagValue)

                                            ' ★新しいファイルの共通設定値読み込み
                                            Case "TtsPitch"
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    ' When TryParse fails, tcv is set to 0, so a
                                                    ' malformed value loads as 0 instead of stopping the
                                                    ' load.
                                                    Integer.TryParse(tagValue, tcv)
                                                    DirectCast(c, TextClip).TtsPitch = tcv
                                                End If
                                            Case "TtsTempo"
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    Integer.TryParse(tagValue, tcv)
                                                    DirectCast(c, TextClip).TtsTempo = tcv
                                                End If
                                            Case "TtsVoiceIndex"
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    Integer.TryParse(tagValue, tcv)
                                                    DirectCast(c, TextClip).TtsVoiceIndex = tcv
                                                End If

                                            ' Times are snapped to a frame boundary on load.
                                            Case "StartTime" : c.StartTime = Me.SnapToFrame(Double.Parse(tagValue))
                                            Case "Duration" : c.Duration = Me.SnapToFrame(Double.Parse(tagValue))
                                            Case "AnimInDuration" : DirectCast(c, VisualClip).AnimInDuration = Integer.Parse(tagValue)
                                            Case "AnimOutDuration" : DirectCast(c, VisualClip).AnimOutDuration = Integer.Parse(tagValue)
                                            Case "AnimInEasing" : DirectCast(c, VisualClip).AnimInEasing = DirectCast(Integer.Parse(tagValue), AnimEasing)
                                            Case "AnimOutEasing" : DirectCast(c, VisualClip).AnimOutEasing = DirectCast(Integer.Parse(tagValue), AnimEasing)

                                            Case "FilePath"
                                                If TypeOf c Is VideoClip Then
                                                    ' Video and image paths go through GetInternalPath
                                                    ' before they are stored.
                                                    DirectCast(c, VideoClip).FilePath = Me.GetInternalPath(tagValue)
                                                ElseIf TypeOf c Is ImageClip Then
                                                    ' ★追加：画像は Content をまたいで直接操作
                                                    DirectCast(c, ImageClip).Content.FilePath = Me.GetInternalPath(tagValue)
                                                ElseIf TypeOf c Is AudioClip Then
                                                    DirectCast(c, AudioClip).FilePath = tagValue
                                                End If
                                            Case "Volume"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).Volume = Double.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).Volume = Double.Parse(tagValue)
                                            Case "AudioFadeInFrames"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).AudioFadeInFrames = Integer.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).AudioFadeInFrames = Integer.Parse(tagValue)
                                            Case "AudioFadeOutFrames"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).AudioFadeOutFrames = Integer.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).AudioFadeOutFrames = Integer.Parse(tagValue)
                                            Case "SourceStartTime"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).SourceStartTime = Me.SnapToFrame(Double.Parse(tagValue))
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).SourceStartTime = Me.SnapToFrame(Double.Parse(tagValue))


                                            ' The remaining tags apply only to visual clips. For
                                            ' any other clip they are ignored.
                                            Case Else
                                                Dim vc = TryCast(c, VisualClip)
                                                If vc IsNot Nothing Then
                                                    Select Case tagName
                                                        ' 同じ読込処理で両方のキーを扱う
                                                        Case "Position", "CenterPosition"
                                                            Dim ps As String() = tagValue.Split(New Char() {"|"c})
                                                            Dim pt As New System.Windows.Point(Double.Parse(ps(0)), Double.Parse(ps(1)))
                                                            vc.Position = pt
                                                            If TypeOf vc Is ShapeClip Then DirectCast(vc, ShapeClip).Content.CenterPosition = pt
                                                            If TypeOf vc Is TableClip Then DirectCast(vc, TableClip).Content.Position = pt
                                                        Case "Rotation"
                                                            vc.Rotation = Double.Parse(tagValue)
                                                            ' Text and shape content mirror the clip rotation.
                                                            If TypeOf vc Is TextClip Then DirectCast(vc, TextClip).Content.Rotation = vc.Rotation
                                                            If TypeOf vc Is ShapeClip Then DirectCast(vc, ShapeClip).Content.Rotation = vc.Rotation
                                                        Case "Scale" : vc.Scale = Double.Parse(tagValue)
                                                        Case "Opacity" : vc.Opacity = Double.Parse(tagValue)
                                                        Case "FadeInFrames" : vc.FadeInFrames = Integer.Parse(tagValue)
                                                        Case "FadeOutFrames" : vc.FadeOutFrames = Integer.Parse(tagValue)
                                                        Case "Crop"
                                                            Dim cr As String() = tagValue.Split(New Char() {"|"c})
                                                            ' The order is left|top|right|bottom. All four
                                                            ' assignments belong to the single-line If, so fewer
                                                            ' than four values change nothing.
                                                            If cr.Length >= 4 Then vc.CropLeft = Double.Parse(cr(0)) : vc.CropTop = Double.Parse(cr(1)) : vc.CropRight = Double.Parse(cr(2)) : vc.CropBottom = Double.Parse(cr(3))
                                                        Case "RotX" : vc.RotX = Double.Parse(tagValue)
                                                        Case "RotY" : vc.RotY = Double.Parse(tagValue)
                                                        Case "DeformScale" : vc.DeformScale = Double.Parse(tagValue)
                                                        Case "FocalLength" : vc.FocalLength = Double.Parse(tagValue)
                                                        Case "EulerOrder" : vc.EulerOrder = Integer.Parse(tagValue)
                                                        Case "PivotOffset"
                                                            Dim po As String() = tagValue.Split(New Char() {"|"c})
                                                            If po.Length >= 2 Then
                                                                vc.PivotOffsetX = Double.Parse(po(0))
                                                                vc.PivotOffsetY = Double.Parse(po(1))
                                                            End If
                                                        Case "DeformEditMode" : vc.DeformEditMode = Integer.Parse(tagValue)
                                                        Case "EffectType" : vc.EffectType = Integer.Parse(tagValue)
                                                        Case "EffectStrength" : vc.EffectStrength = Double.Parse(tagValue)
                                                        Case "EffectArea"
                                                            Dim ea As String() = tagValue.Split(New Char() {"|"c})
                                                            ' The order is x|y|width|height.
                                                            vc.EffectX = Double.Parse(ea(0)) : vc.EffectY = Double.Parse(ea(1)) : vc.EffectWidth = Double.Parse(ea(2)) : vc.EffectHeight = Double.Parse(ea(3))

                                                        Case "OriginalFilePath"
                                                            If TypeOf vc Is VideoClip Then
                                                                DirectCast(vc, VideoClip).OriginalFilePath = tagValue
                                                            Else
                                                                DirectCast(vc, ImageClip).Content.OriginalFilePath = tagValue
                                                            End If

                                                        ' The order is width|height. Image and shape sizes
                                                        ' live on their Content objects.
                                                        Case "Size"
                                                            Dim sz As String() = tagValue.Split(New Char() {"|"c})
                                                            If TypeOf vc Is VideoClip Then
                                                                DirectCast(vc, VideoClip).Width = Double.Parse(sz(0)) : DirectCast(vc, VideoClip).Height = Double.Parse(sz(1))
                                                            ElseIf TypeOf vc Is ImageClip Then
                                                                DirectCast(vc, ImageClip).Content.Width = Double.Parse(sz(0)) : DirectCast(vc, ImageClip).Content.Height = Double.Parse(sz(1))
                                                            ElseIf TypeOf vc Is ShapeClip Then ' ★ShapeはContentをまたぐ
                                                                DirectCast(vc, ShapeClip).Content.Width = Double.Parse(sz(0)) : DirectCast(vc, ShapeClip).Content.Height = Double.Parse(sz(1))
                                                            End If
                                                        Case "IsStillImage" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).IsStillImage = Boolean.Parse(tagValue)
                                                        Case "ThumbnailPath"
                                                            If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).ThumbnailPath = Me.GetInternalPath(tagValue)
                                                        Case "IsSolidColor" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).IsSolidColor = Boolean.Parse(tagValue)
                                                        Case "SolidColor" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).SolidColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        Case "TransInType" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransInType = DirectCast(Integer.Parse(tagValue), TransitionType)
                                                        Case "TransInDuration" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransInDuration = Integer.Parse(tagValue)
                                                        Case "TransOutType" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransOutType = DirectCast(Integer.Parse(tagValue), TransitionType)
                                                        Case "TransOutDuration" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransOutDuration = Integer.Parse(tagValue)
                                                        Case "ShapeType" : DirectCast(vc, ShapeClip).Content.ShapeType = DirectCast(Integer.Parse(tagValue), ShapeType) ' ★
                                                        Case "FillColor" : DirectCast(vc, ShapeClip).Content.FillColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        Case "FillOpacity" : DirectCast(vc, ShapeClip).Content.FillOpacity = Double.Parse(tagValue)
                                                        Case "BorderColor" : DirectCast(vc, ShapeClip).Content.BorderColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        Case "BorderThickness" : DirectCast(vc, ShapeClip).Content.BorderThickness = Double.Parse(tagValue)
                                                        Case "LineJoin" : DirectCast(vc, ShapeClip).Content.LineJoin = DirectCast(Integer.Parse(tagValue), System.Windows.Media.PenLineJoin)
                                                        Case "OptionValue1" : DirectCast(vc, ShapeClip).Content.OptionValue1 = Double.Parse(tagValue)
                                                        Case "OptionValue2" : DirectCast(vc, ShapeClip).Content.OptionValue2 = Double.Parse(tagValue)
                                                        Case "OptionValue3" : DirectCast(vc, ShapeClip).Content.OptionValue3 = Double.Parse(tagValue)
                                                        Case "IsSizeSynced" : DirectCast(vc, ShapeClip).Content.IsSizeSynced = Boolean.Parse(tagValue)
                                                        Case "Alignments"
                                                            Dim aln As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .TextAlignment = DirectCast(Integer.Parse(aln(0)), System.Windows.TextAlignment) : .HorizontalAlignment = DirectCast(Integer.Parse(aln(1)), System.Windows.HorizontalAlignment) : .VerticalAlignment = DirectCast(Integer.Parse(aln(2)), System.Windows.VerticalAlignment)
                                                            End With
                                                        Case "AdjustPosition"
                                                            Dim adp As String() = tagValue.Split(New Char() {"|"c})
                                                            Dim loadedPos As New System.Windows.Point(Double.Parse(adp(0)), Double.Parse(adp(1)))
                                                            ' AdjustPosition sets both the clip position and the
                                                            ' text content position.
                                                            vc.Position = loadedPos
                                                            DirectCast(vc, TextClip).Content.AdjustPosition = loadedPos

                                                        Case "DefaultFont"
                                                            Dim comp As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .DefaultFontFamily = New FontFamily(comp(0))
                                                                .DefaultFontSize = Double.Parse(comp(1))
                                                                .DefaultSkewAngle = Double.Parse(comp(2))
                                                                ' The fourth field, the font weight, is optional.
                                                                If comp.Length >= 4 Then .DefaultFontWeight = Integer.Parse(comp(3))
                                                            End With
                                                        Case "DefaultColor"
                                                            DirectCast(vc, TextClip).Content.DefaultBrush = New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color))
                                                            ' A frozen brush cannot be changed and can be used
                                                            ' from threads other than the one that made it.
                                                            DirectCast(vc, TextClip).Content.DefaultBrush.Freeze()
                                                        Case "Palette"
                                                            ' The palette is a comma-separated list of colour
                                                            ' strings.
                                                            DirectCast(vc, TextClip).Content.PaletteColors = tagValue.Split(New Char() {","c}).ToList()
                                                        Case "LayoutIncludingDecoration" : DirectCast(vc, TextClip).Content.IsLayoutIncludingDecoration = Boolean.Parse(tagValue)
                                                        Case "IsVertical" : DirectCast(vc, TextClip).Content.IsVertical = Boolean.Parse(tagValue)
                                                        Case "GlobalKerning" : DirectCast(vc, TextClip).Content.GlobalKerning = Double.Parse(tagValue)
                                                        Case "LineSpacing" : DirectCast(vc, TextClip).Content.LineSpacing = Double.Parse(tagValue)
                                                        Case "LineHeight" : DirectCast(vc, TextClip).Content.LineHeight = Double.Parse(tagValue)
                                                        Case "Shadow"
                                                            Dim sh As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .IsShadowEnabled = Boolean.Parse(sh(0))
                                                                .ShadowColor = DirectCast(ColorConverter.ConvertFromString(sh(1)), System.Windows.Media.Color)
                                                                ' The order is enabled|color|size|angle|blur.
                                                                .ShadowSize = Double.Parse(sh(2)) : .ShadowAngle = Double.Parse(sh(3)) : .ShadowBlur = Double.Parse(sh(4))
                                                            End With
                                                        Case "Base"
                                                            Dim b As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content.BaseSettings
                                                                ' There are twelve values in this order: visible,
                                                                ' opacity, fill colour, fill opacity, border colour,
                                                                ' border thickness, shape, shape option, then
                                                                ' padding top, bottom, left and right.
                                                                .IsVisible = Boolean.Parse(b(0)) : .GlobalOpacity = Double.Parse(b(1)) : .FillColor = DirectCast(ColorConverter.ConvertFromString(b(2)), System.Windows.Media.Color) : .FillOpacity = Double.Parse(b(3)) : .BorderColor = DirectCast(ColorConverter.ConvertFromString(b(4)), System.Windows.Media.Color) : .BorderThickness = Double.Parse(b(5))
                                                                .Shape = DirectCast(Integer.Parse(b(6)), AppClipboard.TelopBaseShape) : .ShapeOption = Double.Parse(b(7)) : .PaddingTop = Double.Parse(b(8)) : .PaddingBottom = Double.Parse(b(9)) : .PaddingLeft = Double.Parse(b(10)) : .PaddingRight = Double.Parse(b(11))
                                                            End With
                                                        Case "Dec1", "Dec2", "Dec3", "Dec4", "Dec5"
                                                            ' "Dec3" gives index 2, so Decorations must already
                                                            ' hold five entries.
                                                            Dim dIdx As Integer = Integer.Parse(tagName.Substring(3)) - 1
                                                            Dim dp As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content.Decorations(dIdx)
                                                                .Type = DirectCast(Integer.Parse(dp(0)), DecorationType) : .Color = DirectCast(ColorConverter.ConvertFromString(dp(1)), Media.Color) : .Size = Double.Parse(dp(2))
                                                            End With
                                                        Case "Border"
                                                            Dim bd As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TableClip).Content
                                                                ' The order is color|thickness|line join.
                                                                .BorderColor = DirectCast(ColorConverter.ConvertFromString(bd(0)), Media.Color) : .BorderThickness = Double.Parse(bd(1)) : .BorderLineJoin = DirectCast(Integer.Parse(bd(2)), System.Windows.Media.PenLineJoin)
                                                            End With
                                                        ' The list is cleared first so a repeated tag
                                                        ' replaces the widths instead of adding to them.
                                                        Case "Columns" : DirectCast(vc, TableClip).Content.ColumnWidths.Clear() : For Each w In tagValue.Split(New Char() {","c}) : DirectCast(vc, TableClip).Content.ColumnWidths.Add(Double.Parse(w)) : Next
                                                        Case "Rows" : DirectCast(vc, TableClip).Content.RowHeights.Clear() : For Each h In tagValue.Split(New Char() {","c}) : DirectCast(vc, TableClip).Content.RowHeights.Add(Double.Parse(h)) : Next
                                                        Case "TitleData"
                                                            Dim td As String() = tagValue.Split(New Char() {"|"c})
                                                            ' ★修正: 要素数を18 (0-17) から 9 (0-8) のチェックに変更
                                                            If td.Length >= 9 Then
                                                                With DirectCast(vc, TableClip).Content.TitleCell
                                                                    .Text = td(0) : .FontFamily = New FontFamily(td(1)) : .FontSize = Double.Parse(td(2))
                                                                    .TextColor = DirectCast(ColorConverter.ConvertFromString(td(3)), Media.Color)
                                                                    .BackgroundColor = DirectCast(ColorConverter.ConvertFromString(td(4)), Media.Color)
                                                                    ' ★StringAlignment から System.Windows.TextAlignment へ
                                                                    .HorizontalAlignment = DirectCast(Integer.Parse(td(5)), System.Windows.TextAlignment)
                                                                    .VerticalAlignment = DirectCast(Integer.Parse(td(6)), System.Windows.VerticalAlignment)
                                                                    .OffsetX = Double.Parse(td(7))
                                                                    .OffsetY = Double.Parse(td(8))
                                                                    ' 拡張項目を末尾(9番目)に移動
                                                                    If td.Length >= 10 Then .FontWeight = Integer.Parse(td(9))
                                                                End With
                                                            End If
                                                        Case "Volume"
                                                            If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).Volume = Double.Parse(tagValue)
                                                    End Select
                                                End If
                                        End Select
                                    End If
                                End If
                            Next

                            ' ▼ 追加：テキストの読み上げ用テキストの読み込み
                            If TypeOf c Is TextClip Then
                                Dim tClip = DirectCast(c, TextClip)
                                ' The file name is ClipID followed by "Yomiage.txt", for example
                                ' "12Yomiage.txt". It is read after the scan, so ClipID is known
                                ' whatever the tag order.
                                Dim yomiageFile = Path.Combine(trackFolderPath, CStr(tClip.ClipID) & "Yomiage.txt")
                                If File.Exists(yomiageFile) Then
                                    tClip.YomiageText = File.ReadAllText(yomiageFile, System.Text.Encoding.UTF8)
                                End If
                            End If

                            ' ▼ 【追加】: 起動時に独立した波形ファイル (.waveform) から波形データをロード
                            If TypeOf c Is VideoClip Then
                                Dim vc = DirectCast(c, VideoClip)
                                Try
                                    Dim tempDir = System.IO.Path.Combine(projectFolderPath, "Temp")
                                    ' The video waveform name is built from OriginalFilePath and
                                    ' MediaEngine.GetStableHashCode, as the timeline drop names it.
                                    Dim tmpBase = System.IO.Path.GetFileNameWithoutExtension(vc.OriginalFilePath)
                                    Dim tmpHash = MediaEngine.GetStableHashCode(vc.OriginalFilePath)
                                    Dim waveformPath = System.IO.Path.Combine(tempDir, tmpBase & "_" & tmpHash & ".waveform")

                                    If System.IO.File.Exists(waveformPath) Then
                                        Dim byteData = System.IO.File.ReadAllBytes(waveformPath)
                                        ' Unlike the audio and media-pool readers, this has no
                                        ' length check. An empty file gives a zero-length array
                                        ' rather than leaving WaveformData unset.
                                        Dim shortLength = byteData.Length \ 2
                                        vc.WaveformData = New Short(shortLength - 1) {}
                                        System.Buffer.BlockCopy(byteData, 0, vc.WaveformData, 0, byteData.Length)
                                    End If
                                Catch
                                End Try
                            End If

                            ' ▼ 【追加】: 起動時に波形ファイルからデータをロード (AudioClip対応)
                            If TypeOf c Is AudioClip Then
                                Dim ac = DirectCast(c, AudioClip)

                                Try
                                    Dim tempDir = System.IO.Path.Combine(projectFolderPath, "Temp")
                                    Dim fileNameBase = System.IO.Path.GetFileNameWithoutExtension(ac.FilePath)
                                    Dim pathHash = MediaEngine.GetStableHashCode(ac.FilePath)
                                    Dim waveformPath = System.IO.Path.Combine(tempDir, fileNameBase & "_" & pathHash & ".waveform")

                                    If System.IO.File.Exists(waveformPath) Then
                                        Dim byteData = System.IO.File.ReadAllBytes(waveformPath)
                                        If byteData.Length > 0 Then
                                            Dim shortData(byteData.Length \ 2 - 1) As Short
                                            System.Buffer.BlockCopy(byteData, 0, shortData, 0, byteData.Length)
                                            ac.WaveformData = shortData
                                        End If
                                    End If

                                    ' 【追加】保存していた元の長さをプロジェクトデータから復元
                                    If ac.Duration <= 0 Then
                                        Dim asset = projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = ac.FilePath)
                                        If asset IsNot Nothing Then
                                            ac.Duration = asset.AudioDuration
                                        End If
                                    End If
                                Catch
                                End Try
                            End If

                            ' The video track uses -1. Other tracks use their position in
                            ' projectData.Tracks.
                            c.TrackIndex = If(isVideoTrack, -1, trackCounter)

                            ' 動画クリップのハンドルをオープン
                            If TypeOf c Is VideoClip AndAlso Not DirectCast(c, VideoClip).IsStillImage AndAlso Not DirectCast(c, VideoClip).IsSolidColor Then
                                Dim vc = DirectCast(c, VideoClip)
                                Dim h As IntPtr = IntPtr.Zero
                                Dim needsSeparateAudio As Boolean = False
                                ' A result of 0 means the file opened. If it fails, the clip is
                                ' still added, but it has no handle.
                                If MediaEngine.OpenMedia(vc.FilePath, h, CInt(needsSeparateAudio), 1, 0) = 0 Then
                                    MediaEngine.InitializePlayback(h)

                                    Dim w As Integer, ht As Integer, st As Integer
                                    Dim f As Double
                                    Dim tf As Long
                                    ' 3. メディア情報の取得とVideoClipへの保存
                                    MediaEngine.GetVideoInfo(h, w, ht, st, f, tf)
                                    vc.FPS = f
                                    vc.TotalFrames = tf
                                    ' The handle is registered both per clip and per file path.
                                    activeClipHandles(vc) = h

                                    If Not fileHandlePool.ContainsKey(vc.FilePath) Then fileHandlePool(vc.FilePath) = New List(Of IntPtr)()
                                    fileHandlePool(vc.FilePath).Add(h)

                                    ' Seeks to the clip's source start and draws the first frame
                                    ' into BmpSurface on the UI thread.
                                    Me.Dispatcher.Invoke(Sub() If MediaEngine.SeekTo(vc.SourceStartTime) = 0 Then MediaEngine.FetchPlayerFrame(h, BmpSurface.BackBuffer, BmpSurface.BackBufferStride))
                                End If
                            End If

                            ' メインスレッドへのUI登録を同期実行 (子要素の登録順序を保証)
                            Me.Dispatcher.Invoke(Sub() If isVideoTrack Then projectData.VideoTrack.Clips.Add(c) Else projectData.Tracks(trackCounter).Clips.Add(c))
                        End If
                    End If
                Next
                ' The counter advances only for non-video track folders whose track file exists.
                If Not isVideoTrack Then trackCounter += 1
            End If

        Next
    End Sub

#End Region

#End Region

End Class
End Namespace
