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

        ' trackOrder collects the folder names from the [TRACK_ORDER] line. The second pass below
        ' loads each named folder in this order, so a name's position in the list decides the
        ' index its track gets in projectData.Tracks.
        Dim trackOrder As New List(Of String)()

        ' The first pass walks project.hveproj once and dispatches on trimmed header lines. Each
        ' branch moves currentIndex itself, so every branch must leave the index on the next
        ' unread line or the loop would repeat or skip a section.
        While currentIndex < allLines.Length
            Dim line As String = allLines(currentIndex).Trim()

            ' --- セクション: [PROPERTIES] ---
            If line = "[PROPERTIES]" Then
                ' Steps past the "[PROPERTIES]" header so the inner loop starts on the first
                ' key=value line.
                currentIndex += 1
                ' The section body ends at the first line whose untrimmed text starts with "[".
                ' That line is not consumed, so the outer loop sees it as the next header.
                While currentIndex < allLines.Length AndAlso Not allLines(currentIndex).StartsWith("[")
                    ' The split is limited to two parts at the first "=", so a value that itself
                    ' contains "=" stays whole. A line with no "=" gives one part and is ignored.
                    Dim parts As String() = allLines(currentIndex).Split(New Char() {"="c}, 2)
                    If parts.Length = 2 Then
                        ' Keys must match exactly, in case, as BuildProjectFiles writes them.
                        ' Unknown keys fall through without error.
                        Select Case parts(0)
                            ' Double.Parse reads with the current culture, as the interpolated
                            ' strings in BuildProjectFiles write with it. A file therefore reads
                            ' back only when the culture's decimal separator is the same at save
                            ' and load.
                            Case "PlayheadTime" : currentPlayheadTime = Double.Parse(parts(1))
                            Case "ViewStartTime" : currentViewStartTime = Double.Parse(parts(1))
                            Case "ViewDuration" : currentViewDuration = Double.Parse(parts(1))
                            Case "IsTrackEnlarged" : projectData.IsTrackEnlarged = Boolean.Parse(parts(1))
                            Case "ProjectBackgroundColor"
                                ' Color.ToString writes "#AARRGGBB", and
                                ' ColorConverter.ConvertFromString parses that text back into a
                                ' Color. DirectCast then unboxes the returned Object.
                                projectData.ProjectBackgroundColor = DirectCast(System.Windows.Media.ColorConverter.ConvertFromString(parts(1)), System.Windows.Media.Color)
                        End Select
                    End If
                    ' Advances inside the section, including over lines that were not key=value
                    ' pairs.
                    currentIndex += 1
                End While

                ' --- セクション: [TRACK_ORDER] ---
            ElseIf line = "[TRACK_ORDER]" Then
                ' Moves from the "[TRACK_ORDER]" header onto the single line that holds the list.
                currentIndex += 1
                ' Guards against a header that is the last line of the file, which leaves
                ' trackOrder empty.
                If currentIndex < allLines.Length Then
                    ' Split keeps empty entries, so "Video,3,,5" gives four names, one of them
                    ' empty. BuildProjectFiles writes "Video" first, followed by each TrackID, for
                    ' example "Video,3,5".
                    trackOrder.AddRange(allLines(currentIndex).Split(New Char() {","c}))
                End If
                ' Steps past the list line. If the header was the last line, the index goes past
                ' the end and the outer loop stops.
                currentIndex += 1


                ' [MEDIAPOOL] 専用のロード処理
            ElseIf line = "[MEDIAPOOL]" Then
                ' Steps past the "[MEDIAPOOL]" header.
                currentIndex += 1
                ' The media pool ends only at the exact untrimmed line "[/MEDIAPOOL]". Lines with
                ' fewer than six fields are skipped.
                While currentIndex < allLines.Length AndAlso allLines(currentIndex) <> "[/MEDIAPOOL]"
                    ' Each media pool line is pipe-separated: source path, thumbnail path, proxy
                    ' path, proxy-ready flag, original width, original height and an optional
                    ' audio duration in seconds.
                    Dim parts As String() = allLines(currentIndex).Split(New Char() {"|"c})
                    If parts.Length >= 6 Then
                        ' The thumbnail and proxy paths are saved relative to the project folder
                        ' when they lie inside it, and GetInternalPath turns them back into
                        ' absolute paths. FilePath is stored and read exactly as written.
                        Dim asset As New MediaAsset() With {
                            .FilePath = parts(0),
                            .ThumbnailPath = GetInternalPath(parts(1)),
                            .ProxyFilePath = GetInternalPath(parts(2)),
                            .IsProxyReady = Boolean.Parse(parts(3)),
                            .OriginalWidth = Double.Parse(parts(4)),
                            .OriginalHeight = Double.Parse(parts(5))
                        }
                        ' The thumbnail is loaded into an image source now. Table cells matched by
                        ' FilePath later in this load reuse it through ThumbnailImage.
                        asset.ThumbnailImage = ImageRenderer.GetImageSource(asset.ThumbnailPath)
                        ' 音声の長さ(秒)をロード (後方互換性のため length を確認)
                        If parts.Length >= 7 Then
                            ' This is the audio length in seconds. Audio clips that load with no
                            ' positive Duration fall back to it further below.
                            asset.AudioDuration = Double.Parse(parts(6))
                        End If

                        ' ロード時に波形データを復元する処理
                        Try
                            ' Waveform caches live in the project's Temp folder.
                            Dim tempDir = System.IO.Path.Combine(projectFolderPath, "Temp")
                            Dim fileNameBase = System.IO.Path.GetFileNameWithoutExtension(asset.FilePath)
                            ' The hash of the full source path keeps caches apart for files that
                            ' share a name, as in the drop handler, so both sides must build the
                            ' name the same way to find the file.
                            Dim pathHash = MediaEngine.GetStableHashCode(asset.FilePath)
                            ' For example, a source named clip.mp4 whose path hashes to 1234 maps
                            ' to Temp\clip_1234.waveform.
                            Dim waveformPath = System.IO.Path.Combine(tempDir, fileNameBase & "_" & pathHash & ".waveform")

                            ' A missing cache file leaves WaveformData unset, and the asset still
                            ' loads.
                            If System.IO.File.Exists(waveformPath) Then
                                ' The whole cache is read at once. Its size is twice the sample
                                ' count.
                                Dim byteData = System.IO.File.ReadAllBytes(waveformPath)
                                ' An empty cache file also leaves WaveformData unset.
                                If byteData.Length > 0 Then
                                    ' Samples are 16-bit, two bytes each, copied in machine byte
                                    ' order. For example, 10 bytes give a Short array of 5
                                    ' elements, indexes 0 to 4.
                                    Dim shortData(byteData.Length \ 2 - 1) As Short
                                    ' BlockCopy counts bytes, not array elements, so the byte
                                    ' length is passed directly.
                                    System.Buffer.BlockCopy(byteData, 0, shortData, 0, byteData.Length)
                                    ' The asset now holds the samples. Audio clips dropped from
                                    ' the pool later share this same array.
                                    asset.WaveformData = shortData
                                End If
                            End If
                        Catch
                        End Try

                        ' プロジェクトデータに追加 (コレクション操作のため、Dispatcherを使用)
                        Me.Dispatcher.Invoke(Sub() projectData.MediaAssets.Add(asset))
                    End If
                    ' Moves to the next media line, whether or not the line produced an asset.
                    currentIndex += 1
                End While
                ' Steps past the "[/MEDIAPOOL]" line itself.
                currentIndex += 1
            Else
                ' Unknown lines and headers are skipped, so sections may appear in any order.
                currentIndex += 1
            End If
        End While

        ' trackCounter becomes the TrackIndex of each loaded non-video track's clips. It advances
        ' once per non-video folder that has a track file, and the Tracks list grows in the same
        ' loop when that file yields a TrackInfo.
        Dim trackCounter As Integer = 0
        ' This is the number of entries in the order list, counting empty ones and "Video".
        Dim totalTracks As Integer = trackOrder.Count

        ' The second pass handles each folder in turn. A folder holds trackdata.hvetrack and one
        ' .hveclip file per clip.
        For Each folderName In trackOrder
            ' Empty names from stray commas in the order line are skipped.
            If String.IsNullOrEmpty(folderName) Then Continue For

            ' Only a folder named exactly "Video" is the video track. Any other name is parsed as
            ' an integer TrackID further below.
            Dim isVideoTrack As Boolean = (folderName = "Video")
            ' Track folders sit directly under the project folder and are named by TrackID.
            Dim trackFolderPath As String = Path.Combine(projectFolderPath, folderName)
            ' The track file holds the track settings and the list of clip IDs.
            Dim trackDataPath As String = Path.Combine(trackFolderPath, "trackdata.hvetrack")

            ' A folder without a track file is skipped entirely, so neither a track nor clips are
            ' added and trackCounter does not advance.
            If File.Exists(trackDataPath) Then
                ' The track file is read as UTF-8, the encoding WriteProjectFiles uses.
                Dim trackLines As String() = File.ReadAllLines(trackDataPath, System.Text.Encoding.UTF8)
                ' currentTrack stays Nothing for the video track, because its settings go onto
                ' projectData.VideoTrack instead.
                Dim currentTrack As TrackInfo = Nothing
                ' ▼ ループ内ではクリップIDを一旦保持するのみにする
                Dim clipIdsInTrack As New List(Of String)()
                ' ti is the track-file line index. The section branches advance it as well as the
                ' loop end.
                Dim ti As Integer = 0 ' インデックス用

                ' The scan recognises only "[TRACK_INFO]" and "[CLIPS]". Each reads the single
                ' line that follows its header, and all other lines are passed over.
                While ti < trackLines.Length
                    Dim lt As String = trackLines(ti).Trim()

                    ' Headers are compared after Trim, so indentation or trailing spaces do not
                    ' matter.
                    If lt = "[TRACK_INFO]" Then
                        ' Moves onto the settings line. The ti += 1 at the loop end then steps
                        ' past it.
                        ti += 1
                        ' The track settings are one pipe-separated line. The first two fields are
                        ' "Index=..." and "Name=...", and the rest are bare values read by
                        ' position.
                        Dim parts As String() = trackLines(ti).Split(New Char() {"|"c})
                        ' Nine fields are needed: index, name, height, visible, locked, type,
                        ' preset path, text source path and last selected text index. Shorter
                        ' lines leave currentTrack unset.
                        If parts.Length >= 9 Then
                            ' "Index=-1" 以外（＝映像トラックではない）の場合のみ、TrackInfoを作成する
                            If Integer.Parse(parts(0).Split(New Char() {"="c})(1)) <> -1 Then
                                ' TrackID comes from the folder name, so folder "3" gives TrackID
                                ' 3. The name is split at its first "=" only, and Type is cast
                                ' from the integer BuildProjectFiles writes with CInt.
                                currentTrack = New TrackInfo With {
                                            .TrackID = Integer.Parse(folderName),
                                            .Name = UnescapeField(parts(1).Split(New Char() {"="c}, 2)(1)),
                                            .Height = Double.Parse(parts(2)),
                                            .IsVisible = Boolean.Parse(parts(3)),
                                            .IsLocked = Boolean.Parse(parts(4)),
                                            .Type = DirectCast(Integer.Parse(parts(5)), TrackType),
                                            .PresetPath = GetAppRelativePath(parts(6)),
                                            .TextSourcePath = parts(7),
                                            .LastTextSelectedIndex = Integer.Parse(parts(8))
                                        }
                                ' The preset path is resolved against the application folder by
                                ' GetAppRelativePath. When that file is missing, LoadTextPreset
                                ' returns Nothing.
                                If Not String.IsNullOrEmpty(currentTrack.PresetPath) Then
                                    ' The preset becomes the track's default text settings.
                                    currentTrack.DefaultTextSetting = LoadTextPreset(currentTrack.PresetPath)
                                End If

                                ' ==========================================================
                                ' テキストデータの復元処理
                                ' ==========================================================
                                currentTrack.LoadTextItems()
                            End If

                            ' parts.Length >= 10以降で設定
                            If parts.Length >= 10 Then
                                ' Field 10 is the master volume. For the video track it goes onto
                                ' projectData.VideoTrack, because no TrackInfo is built for that
                                ' track.
                                If isVideoTrack Then
                                    ' The volume is parsed with the current culture, like every
                                    ' other number in these files.
                                    projectData.VideoTrack.MasterVolume = Double.Parse(parts(9))
                                Else
                                    ' A non-video track stores its own master volume.
                                    currentTrack.MasterVolume = Double.Parse(parts(9))
                                End If
                            End If
                            ' Field 11 is the mute flag. Lines without it keep the default.
                            If parts.Length >= 11 Then
                                ' The video track's mute state also recolours its volume label
                                ' just below.
                                If isVideoTrack Then
                                    ' The flag is parsed from the "True"/"False" text that
                                    ' Boolean.ToString writes.
                                    projectData.VideoTrack.IsMuted = Boolean.Parse(parts(10))
                                    ' The volume label is a UI element and is set on the UI
                                    ' thread: red when muted, white otherwise.
                                    Me.Dispatcher.Invoke(Sub()
                                                             txtVideoMasterVolume.Foreground = If(projectData.VideoTrack.IsMuted, Brushes.Red, Brushes.White)
                                                         End Sub)
                                Else
                                    ' The mute flag of a non-video track is stored only on its
                                    ' TrackInfo.
                                    currentTrack.IsMuted = Boolean.Parse(parts(10))
                                End If
                            End If
                        End If

                    ElseIf lt = "[CLIPS]" Then
                        ' The clip list is one comma-separated line. Several [CLIPS] sections add
                        ' to the same list.
                        ti += 1 ' [CLIPS]セクションの次の行へ
                        ' A "[CLIPS]" header on the last line adds no IDs.
                        If ti < trackLines.Length Then
                            ' An empty line gives one empty ID, which is how BuildProjectFiles
                            ' writes a track with no clips. Empty IDs are skipped when the clips
                            ' are rebuilt.
                            clipIdsInTrack.AddRange(trackLines(ti).Split(New Char() {","c})) ' ★バッファに追加
                        End If

                    End If
                    ' Also steps past the line that a section branch just read after its header.
                    ti += 1
                End While

                ' ================= (1) トラック情報をプロジェクトに追加 =================
                If Not isVideoTrack AndAlso Not currentTrack Is Nothing Then
                    ' The track is added before its clips, whose TrackIndex is its position in
                    ' Tracks (trackCounter).
                    Me.Dispatcher.Invoke(Sub() projectData.Tracks.Add(currentTrack))
                End If
                ' =================================================================================================
                ' ================= (2) クリップバッファから本来のTimelineClipBaseを復元 =================
                For Each clipId In clipIdsInTrack
                    ' Progress is reported for every entry, including empty ones skipped just
                    ' below.
                    RaiseEvent ProgressStarted($"プロジェクト構成を読み込み中...{clipId}")

                    ' Empty IDs come from an empty clip list line or from doubled commas.
                    If String.IsNullOrEmpty(clipId) Then Continue For

                    ' Each clip has its own file, <ClipID>.hveclip, in the track folder.
                    Dim clipFilePath As String = Path.Combine(trackFolderPath, clipId & ".hveclip")

                    ' A clip file that is listed but missing is skipped without a message.
                    If File.Exists(clipFilePath) Then
                        ' The whole clip file is read at once. The scan below moves through it by
                        ' index, so section readers can jump ahead.
                        Dim cl As String() = File.ReadAllLines(clipFilePath, System.Text.Encoding.UTF8)
                        ' The first line names the clip type. An unknown type leaves c as Nothing,
                        ' and the clip file is ignored.
                        Dim c_type As String = cl(0).Trim()
                        ' c stays Nothing unless the first line names one of the six known types.
                        Dim c As TimelineClipBase = Nothing
                        ' These header names match the typeName that BuildClipFile writes after
                        ' "BEGIN ".
                        If c_type = "BEGIN VIDEO" Then
                            ' Video clips have no Content object, and their tags are set directly
                            ' on the clip.
                            c = New VideoClip()
                        ElseIf c_type = "BEGIN TEXT" Then
                            ' Content is created before the scan, because the tag readers write
                            ' straight into it.
                            c = New TextClip() : DirectCast(c, TextClip).Content = New TextObject()
                        ElseIf c_type = "BEGIN SHAPE" Then
                            ' Shape tags such as FillColor and Size write into this Content
                            ' object.
                            c = New ShapeClip() : DirectCast(c, ShapeClip).Content = New ShapeObject()
                        ElseIf c_type = "BEGIN TABLE" Then
                            ' Table tags and the [CELLS] section write into this Content object.
                            c = New TableClip() : DirectCast(c, TableClip).Content = New TableObject()
                        ElseIf c_type = "BEGIN IMAGE" Then
                            ' Image FilePath, OriginalFilePath and Size tags write into this
                            ' Content object.
                            c = New ImageClip() : DirectCast(c, ImageClip).Content = New ImageObject()
                        ElseIf c_type = "BEGIN AUDIO" Then
                            ' Audio clips are not visual clips, so the visual tags further below
                            ' are ignored for them.
                            c = New AudioClip()
                        End If


                        ' Everything from here to the list add below runs only for a recognised
                        ' clip type.
                        If c IsNot Nothing Then
                            ' Section readers below move i forward to their closing tag, and the
                            ' For step then moves past it. VB honours changes to the loop counter,
                            ' so no line is read twice.
                            For i = 1 To cl.Length - 1
                                ' Each line is trimmed, so indentation in the clip file does not
                                ' matter.
                                Dim lt As String = cl(i).Trim()

                                ' 終端タグに達したらフリースキャンを終了してクラスの組み立てへ
                                If lt.StartsWith("END ") Then Exit For

                                ' ==========================================================
                                ' フリースキャン式エンジン
                                ' ==========================================================
                                If lt.StartsWith("[SLOT_") Then
                                    ' --- テキストスロットの読み込み ---
                                    Dim slotNum As Integer
                                    ' "[SLOT_3]" gives slot number 3. Slot headers are read as
                                    ' text-clip data only.
                                    If Integer.TryParse(lt.Replace("[SLOT_", "").Replace("]", ""), slotNum) Then
                                        ' EnsureSlot makes sure slot slotNum exists in AllContents
                                        ' before LoadTextState fills it. Slots therefore do not
                                        ' have to appear in numeric order.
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
                                    ' テキストの場合は LoadTextState で読み込み済み、形状・画像などは文字を持たないため、加算スキップのみ行う
                                    While i < cl.Length AndAlso cl(i).Trim() <> "[/CONTENT]" : i += 1 : End While

                                ElseIf lt = "[CHARDATA]" Then
                                    ' Inside a text clip the characters are read by LoadTextState
                                    ' within a slot, so a top-level block is only skipped.
                                    If TypeOf c Is TextClip Then
                                        ' テキストの場合は LoadTextState で読み込み済みのため加算スキップのみ行う
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CHARDATA]" : i += 1 : End While
                                    Else
                                        ' 形状・画像の場合の一次元データリストの読込ループ (文字を持たないため、読んだ文字は使わない)
                                        i += 1
                                        ' The loop stops on the "[/CHARDATA]" line, and the For
                                        ' step moves past it.
                                        While i < cl.Length AndAlso cl(i).Trim() <> "[/CHARDATA]"
                                            ' Fields are read by position, in the order
                                            ' BuildClipFile writes them for text slots.
                                            Dim parts() As String = cl(i).Trim().Split(New Char() {"|"c})
                                            ' Nine fields are the minimum: character code, font,
                                            ' size, colour, rotation, skew, kerning, offset X and
                                            ' offset Y. Shorter lines are passed over.
                                            If parts.Length >= 9 Then
                                                Dim charColorStr As String = parts(3)
                                                ' The colour text is in the "#AARRGGBB" form that
                                                ' Color.ToString writes.
                                                Dim charBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString(charColorStr), Media.Color))
                                                ' A frozen brush cannot be changed and can be shared
                                                ' across threads. That matters here because
                                                ' LoadProject runs inside Task.Run.
                                                charBrush.Freeze()
                                                ' Field 0 is the UTF-16 code that AscW writes, so
                                                ' "65" gives "A". Field 13 is an optional font
                                                ' weight that defaults to 400.
                                                Dim charInfo As New CharacterInfo With {
                            .Character = ChrW(parts(0)), .FontFamily = New FontFamily(parts(1)), .FontSize = Double.Parse(parts(2)), .Brush = charBrush,
                            .RotationAngle = Double.Parse(parts(4)), .SkewAngle = Double.Parse(parts(5)), .Kerning = Double.Parse(parts(6)),
                            .Offset = New System.Windows.Point(Double.Parse(parts(7)), Double.Parse(parts(8))),
                            .FontWeight = If(parts.Length >= 14, Integer.Parse(parts(13)), 400)
                            }
                                                ' ▼ クォータニオン対応データの後方互換読込
                                                If parts.Length >= 13 Then
                                                    ' Fields 10 to 13 hold the per-character X and Y
                                                    ' rotation and pivot offsets. Lines with 13 or more
                                                    ' fields carry all four.
                                                    charInfo.CharRotX = Double.Parse(parts(9))
                                                    charInfo.CharRotY = Double.Parse(parts(10))
                                                    charInfo.CharPivotOffsetX = Double.Parse(parts(11))
                                                    charInfo.CharPivotOffsetY = Double.Parse(parts(12))
                                                End If
                                                charInfo.Brush.Freeze() ' 読み込んだブラシもフリーズしておく
                                            End If
                                            ' Every line up to the closing tag is consumed,
                                            ' whether or not it had enough fields.
                                            i += 1
                                        End While
                                    End If

                                ElseIf lt = "[CELLS]" Then
                                    ' Moves onto the first cell line.
                                    i += 1
                                    ' セルデータの復元
                                    Dim ltb = DirectCast(c, TableClip).Content
                                    ' Cells are cleared first so the list holds only what this
                                    ' section lists.
                                    ltb.Cells.Clear() ' 念のためクリアを保険としてかけておく
                                    ' The loop stops on "[/CELLS]", and the For step then moves
                                    ' past it.
                                    While i < cl.Length AndAlso cl(i).Trim() <> "[/CELLS]"
                                        ' Cell text was escaped with EscapeField, so a "|" inside
                                        ' the text cannot break this split.
                                        Dim cellParts() As String = cl(i).Trim().Split(New Char() {"|"c})
                                        ' A cell line needs at least 11 fields. Field 12 is an
                                        ' optional image path, and field 13 is an optional font
                                        ' weight that defaults to 400. Alignments are stored as
                                        ' integer enum values.
                                        If cellParts.Length >= 11 Then
                                            ' The cell text goes through UnescapeField, so "A\pB"
                                            ' becomes "A|B" and "\n" becomes a line break.
                                            Dim cell As New TableCell With {
                        .RowIndex = Integer.Parse(cellParts(0)), .ColIndex = Integer.Parse(cellParts(1)), .Text = UnescapeField(cellParts(2)),
                        .FontFamily = New FontFamily(cellParts(3)), .FontSize = Double.Parse(cellParts(4)),
                        .TextColor = CType(ColorConverter.ConvertFromString(cellParts(5)), Media.Color),
                        .BackgroundColor = CType(ColorConverter.ConvertFromString(cellParts(6)), Media.Color),
                        .HorizontalAlignment = DirectCast(Integer.Parse(cellParts(7)), System.Windows.TextAlignment), ' ★StringAlignment から System.Windows.TextAlignment へ
                        .VerticalAlignment = DirectCast(Integer.Parse(cellParts(8)), System.Windows.VerticalAlignment),
                        .OffsetX = Double.Parse(cellParts(9)), .OffsetY = Double.Parse(cellParts(10)),
                         .FontWeight = If(cellParts.Length >= 13, Integer.Parse(cellParts(12)), 400)
                        }
                                            ' Field 12 is the image path, written even when empty.
                                            ' An empty string still matches nothing in the pool.
                                            If cellParts.Length >= 12 Then
                                                ' ★画像パスの復元
                                                Dim imgPath As String = cellParts(11)
                                                ' The path is kept even when no pool asset matches
                                                ' it.
                                                cell.CellImagePath = imgPath

                                                ' ★ MediaAssetsコレクション(ThumbnailImage)から画像ソースを紐付け（バインド）する処理
                                                Dim foundAsset = projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = imgPath)
                                                ' Matching uses the exact FilePath text. With no
                                                ' match, CellImage stays unset and only the path
                                                ' survives.
                                                If foundAsset IsNot Nothing Then
                                                    ' The cell shares the asset's already-loaded image
                                                    ' source instead of loading its own copy.
                                                    cell.CellImage = foundAsset.ThumbnailImage
                                                End If
                                            End If
                                            ' Cells are added in file order.
                                            ltb.Cells.Add(cell)
                                        End If
                                        ' Moves on, including past malformed cell lines.
                                        i += 1
                                    End While

                                Else
                                    ' --- 通常のパラメーターの読み込み ---
                                    Dim parts As String() = lt.Split(New Char() {"="c}, 2)
                                    ' Lines without "=" are ignored, as are stray section lines
                                    ' that reach this branch.
                                    If parts.Length = 2 Then
                                        ' The split limit keeps an "=" inside the value as part of
                                        ' tagValue.
                                        Dim tagName As String = parts(0)
                                        Dim tagValue As String = parts(1)

                                        ' Tags shared by several clip kinds are handled here.
                                        ' Select Case takes only the first matching Case, so a tag
                                        ' name listed here is never looked at again in the Case
                                        ' Else branch.
                                        Select Case tagName
                                            ' ClipID names both this file and the read-aloud text
                                            ' file looked up after the scan.
                                            Case "ClipID" : c.ClipID = Integer.Parse(tagValue)
                                            ' This and the next tag apply only to text clips, and
                                            ' other clips ignore them.
                                            Case "IsYomiageEnabled" : If TypeOf c Is TextClip Then DirectCast(c, TextClip).IsYomiageEnabled = Boolean.Parse(tagValue)
                                            Case "HasYomiageFile" : If TypeOf c Is TextClip Then DirectCast(c, TextClip).HasYomiageFile = Boolean.Parse(tagValue)

                                            ' ★新しいファイルの共通設定値読み込み
                                            Case "TtsPitch"
                                                ' The three TTS tags are accepted only on text
                                                ' clips.
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    ' When TryParse fails, tcv is set to 0, so a
                                                    ' malformed value loads as 0 instead of stopping the
                                                    ' load.
                                                    Integer.TryParse(tagValue, tcv)
                                                    ' The parsed pitch is stored, or 0 if the value did
                                                    ' not parse.
                                                    DirectCast(c, TextClip).TtsPitch = tcv
                                                End If
                                            ' The tempo uses the same TryParse fallback to 0.
                                            Case "TtsTempo"
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    Integer.TryParse(tagValue, tcv)
                                                    ' The parsed tempo is stored on the text clip.
                                                    DirectCast(c, TextClip).TtsTempo = tcv
                                                End If
                                            ' The voice index also uses the TryParse fallback to
                                            ' 0.
                                            Case "TtsVoiceIndex"
                                                If TypeOf c Is TextClip Then
                                                    Dim tcv As Integer
                                                    Integer.TryParse(tagValue, tcv)
                                                    ' The parsed voice index is stored on the text clip.
                                                    DirectCast(c, TextClip).TtsVoiceIndex = tcv
                                                End If

                                            ' Times are snapped to a frame boundary on load.
                                            Case "StartTime" : c.StartTime = Me.SnapToFrame(Double.Parse(tagValue))
                                            ' The duration is snapped with the same SnapToFrame
                                            ' rule as StartTime.
                                            Case "Duration" : c.Duration = Me.SnapToFrame(Double.Parse(tagValue))
                                            ' The animation lengths are integers. The easing
                                            ' values below are enum integers cast back with
                                            ' DirectCast.
                                            Case "AnimInDuration" : DirectCast(c, VisualClip).AnimInDuration = Integer.Parse(tagValue)
                                            Case "AnimOutDuration" : DirectCast(c, VisualClip).AnimOutDuration = Integer.Parse(tagValue)
                                            Case "AnimInEasing" : DirectCast(c, VisualClip).AnimInEasing = DirectCast(Integer.Parse(tagValue), AnimEasing)
                                            Case "AnimOutEasing" : DirectCast(c, VisualClip).AnimOutEasing = DirectCast(Integer.Parse(tagValue), AnimEasing)

                                            ' Each clip kind keeps its file path in a different
                                            ' place.
                                            Case "FilePath"
                                                If TypeOf c Is VideoClip Then
                                                    ' Video and image paths go through GetInternalPath
                                                    ' before they are stored.
                                                    DirectCast(c, VideoClip).FilePath = Me.GetInternalPath(tagValue)
                                                ElseIf TypeOf c Is ImageClip Then
                                                    ' 画像は Content をまたいで直接操作
                                                    DirectCast(c, ImageClip).Content.FilePath = Me.GetInternalPath(tagValue)
                                                ElseIf TypeOf c Is AudioClip Then
                                                    ' Audio paths are stored and read as written,
                                                    ' without GetInternalPath, matching BuildClipFile.
                                                    DirectCast(c, AudioClip).FilePath = tagValue
                                                End If
                                            ' Video and audio clips share the volume and audio
                                            ' fade tags, each guarded by a type check.
                                            Case "Volume"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).Volume = Double.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).Volume = Double.Parse(tagValue)
                                            Case "AudioFadeInFrames"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).AudioFadeInFrames = Integer.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).AudioFadeInFrames = Integer.Parse(tagValue)
                                            Case "AudioFadeOutFrames"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).AudioFadeOutFrames = Integer.Parse(tagValue)
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).AudioFadeOutFrames = Integer.Parse(tagValue)
                                            ' The source offset is snapped to a frame. On video
                                            ' clips it is also the seek target when the handle
                                            ' opens.
                                            Case "SourceStartTime"
                                                If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).SourceStartTime = Me.SnapToFrame(Double.Parse(tagValue))
                                                If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).SourceStartTime = Me.SnapToFrame(Double.Parse(tagValue))


                                            ' The remaining tags apply only to visual clips. For
                                            ' any other clip they are ignored.
                                            Case Else
                                                ' Audio clips give Nothing here, so visual-only tags
                                                ' on them change nothing.
                                                Dim vc = TryCast(c, VisualClip)
                                                If vc IsNot Nothing Then
                                                    Select Case tagName
                                                        ' 同じ読込処理で両方のキーを扱う
                                                        Case "Position", "CenterPosition"
                                                            ' "Position" and "CenterPosition" share one parser
                                                            ' and expect "x|y".
                                                            Dim ps As String() = tagValue.Split(New Char() {"|"c})
                                                            Dim pt As New System.Windows.Point(Double.Parse(ps(0)), Double.Parse(ps(1)))
                                                            vc.Position = pt
                                                            ' A shape keeps its centre on its Content as well as
                                                            ' on the clip, so both are set.
                                                            If TypeOf vc Is ShapeClip Then DirectCast(vc, ShapeClip).Content.CenterPosition = pt
                                                            If TypeOf vc Is TableClip Then DirectCast(vc, TableClip).Content.Position = pt
                                                        Case "Rotation"
                                                            vc.Rotation = Double.Parse(tagValue)
                                                            ' Text and shape content mirror the clip rotation.
                                                            If TypeOf vc Is TextClip Then DirectCast(vc, TextClip).Content.Rotation = vc.Rotation
                                                            If TypeOf vc Is ShapeClip Then DirectCast(vc, ShapeClip).Content.Rotation = vc.Rotation
                                                        ' Scale and opacity are plain doubles stored on the
                                                        ' clip.
                                                        Case "Scale" : vc.Scale = Double.Parse(tagValue)
                                                        Case "Opacity" : vc.Opacity = Double.Parse(tagValue)
                                                        ' Fade lengths are whole frame counts.
                                                        Case "FadeInFrames" : vc.FadeInFrames = Integer.Parse(tagValue)
                                                        Case "FadeOutFrames" : vc.FadeOutFrames = Integer.Parse(tagValue)
                                                        Case "Crop"
                                                            Dim cr As String() = tagValue.Split(New Char() {"|"c})
                                                            ' The order is left|top|right|bottom. All four
                                                            ' assignments belong to the single-line If, so fewer
                                                            ' than four values change nothing.
                                                            If cr.Length >= 4 Then vc.CropLeft = Double.Parse(cr(0)) : vc.CropTop = Double.Parse(cr(1)) : vc.CropRight = Double.Parse(cr(2)) : vc.CropBottom = Double.Parse(cr(3))
                                                        ' The 3D rotation, deformation and focal values are
                                                        ' stored as plain numbers.
                                                        Case "RotX" : vc.RotX = Double.Parse(tagValue)
                                                        Case "RotY" : vc.RotY = Double.Parse(tagValue)
                                                        Case "DeformScale" : vc.DeformScale = Double.Parse(tagValue)
                                                        Case "FocalLength" : vc.FocalLength = Double.Parse(tagValue)
                                                        Case "EulerOrder" : vc.EulerOrder = Integer.Parse(tagValue)
                                                        ' The pivot offset is "x|y". Fewer than two values
                                                        ' leave the pivot unchanged.
                                                        Case "PivotOffset"
                                                            Dim po As String() = tagValue.Split(New Char() {"|"c})
                                                            If po.Length >= 2 Then
                                                                vc.PivotOffsetX = Double.Parse(po(0))
                                                                vc.PivotOffsetY = Double.Parse(po(1))
                                                            End If
                                                        ' The edit mode and effect type are stored as
                                                        ' integers.
                                                        Case "DeformEditMode" : vc.DeformEditMode = Integer.Parse(tagValue)
                                                        Case "EffectType" : vc.EffectType = Integer.Parse(tagValue)
                                                        Case "EffectStrength" : vc.EffectStrength = Double.Parse(tagValue)
                                                        ' The effect area needs four values, and
                                                        ' Double.Parse reads each one with the current
                                                        ' culture.
                                                        Case "EffectArea"
                                                            Dim ea As String() = tagValue.Split(New Char() {"|"c})
                                                            ' The order is x|y|width|height.
                                                            vc.EffectX = Double.Parse(ea(0)) : vc.EffectY = Double.Parse(ea(1)) : vc.EffectWidth = Double.Parse(ea(2)) : vc.EffectHeight = Double.Parse(ea(3))

                                                        ' The original path is stored as written, without
                                                        ' GetInternalPath. It is the path the high-quality
                                                        ' screenshot opens.
                                                        Case "OriginalFilePath"
                                                            If TypeOf vc Is VideoClip Then
                                                                DirectCast(vc, VideoClip).OriginalFilePath = tagValue
                                                            Else
                                                                DirectCast(vc, ImageClip).Content.OriginalFilePath = tagValue
                                                            End If

                                                        ' The order is width|height. Image and shape sizes
                                                        ' live on their Content objects.
                                                        Case "Size"
                                                            ' Sizes are "width|height".
                                                            Dim sz As String() = tagValue.Split(New Char() {"|"c})
                                                            If TypeOf vc Is VideoClip Then
                                                                DirectCast(vc, VideoClip).Width = Double.Parse(sz(0)) : DirectCast(vc, VideoClip).Height = Double.Parse(sz(1))
                                                            ElseIf TypeOf vc Is ImageClip Then
                                                                DirectCast(vc, ImageClip).Content.Width = Double.Parse(sz(0)) : DirectCast(vc, ImageClip).Content.Height = Double.Parse(sz(1))
                                                            ElseIf TypeOf vc Is ShapeClip Then ' ★ShapeはContentをまたぐ
                                                                DirectCast(vc, ShapeClip).Content.Width = Double.Parse(sz(0)) : DirectCast(vc, ShapeClip).Content.Height = Double.Parse(sz(1))
                                                            End If
                                                        ' The still-image flag stops the video handle from
                                                        ' being opened after the scan.
                                                        Case "IsStillImage" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).IsStillImage = Boolean.Parse(tagValue)
                                                        Case "ThumbnailPath"
                                                            ' The thumbnail path is resolved against the project
                                                            ' folder, like FilePath.
                                                            If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).ThumbnailPath = Me.GetInternalPath(tagValue)
                                                        ' The solid-colour flag also stops a video handle
                                                        ' from being opened.
                                                        Case "IsSolidColor" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).IsSolidColor = Boolean.Parse(tagValue)
                                                        ' The colour uses the "#AARRGGBB" text written by
                                                        ' Color.ToString.
                                                        Case "SolidColor" : If TypeOf vc Is VideoClip Then DirectCast(vc, VideoClip).SolidColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        ' These transition tags check c rather than vc, but
                                                        ' both refer to the same clip object.
                                                        Case "TransInType" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransInType = DirectCast(Integer.Parse(tagValue), TransitionType)
                                                        Case "TransInDuration" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransInDuration = Integer.Parse(tagValue)
                                                        Case "TransOutType" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransOutType = DirectCast(Integer.Parse(tagValue), TransitionType)
                                                        Case "TransOutDuration" : If TypeOf c Is VideoClip Then DirectCast(c, VideoClip).TransOutDuration = Integer.Parse(tagValue)
                                                        ' The shape tags here and down to IsSizeSynced write
                                                        ' into ShapeClip.Content.
                                                        Case "ShapeType" : DirectCast(vc, ShapeClip).Content.ShapeType = DirectCast(Integer.Parse(tagValue), ShapeType) ' ★
                                                        Case "FillColor" : DirectCast(vc, ShapeClip).Content.FillColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        Case "FillOpacity" : DirectCast(vc, ShapeClip).Content.FillOpacity = Double.Parse(tagValue)
                                                        Case "BorderColor" : DirectCast(vc, ShapeClip).Content.BorderColor = DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color)
                                                        Case "BorderThickness" : DirectCast(vc, ShapeClip).Content.BorderThickness = Double.Parse(tagValue)
                                                        ' The line join is stored as the integer value of
                                                        ' PenLineJoin.
                                                        Case "LineJoin" : DirectCast(vc, ShapeClip).Content.LineJoin = DirectCast(Integer.Parse(tagValue), System.Windows.Media.PenLineJoin)
                                                        Case "OptionValue1" : DirectCast(vc, ShapeClip).Content.OptionValue1 = Double.Parse(tagValue)
                                                        Case "OptionValue2" : DirectCast(vc, ShapeClip).Content.OptionValue2 = Double.Parse(tagValue)
                                                        Case "OptionValue3" : DirectCast(vc, ShapeClip).Content.OptionValue3 = Double.Parse(tagValue)
                                                        Case "IsSizeSynced" : DirectCast(vc, ShapeClip).Content.IsSizeSynced = Boolean.Parse(tagValue)
                                                        ' The alignments are "text|horizontal|vertical",
                                                        ' each an enum integer.
                                                        Case "Alignments"
                                                            Dim aln As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .TextAlignment = DirectCast(Integer.Parse(aln(0)), System.Windows.TextAlignment) : .HorizontalAlignment = DirectCast(Integer.Parse(aln(1)), System.Windows.HorizontalAlignment) : .VerticalAlignment = DirectCast(Integer.Parse(aln(2)), System.Windows.VerticalAlignment)
                                                            End With
                                                        ' The value is "x|y".
                                                        Case "AdjustPosition"
                                                            Dim adp As String() = tagValue.Split(New Char() {"|"c})
                                                            Dim loadedPos As New System.Windows.Point(Double.Parse(adp(0)), Double.Parse(adp(1)))
                                                            ' AdjustPosition sets both the clip position and the
                                                            ' text content position.
                                                            vc.Position = loadedPos
                                                            DirectCast(vc, TextClip).Content.AdjustPosition = loadedPos

                                                        ' The font is "family|size|skew", with an optional
                                                        ' fourth field for the weight.
                                                        Case "DefaultFont"
                                                            Dim comp As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .DefaultFontFamily = New FontFamily(comp(0))
                                                                .DefaultFontSize = Double.Parse(comp(1))
                                                                .DefaultSkewAngle = Double.Parse(comp(2))
                                                                ' The fourth field, the font weight, is optional.
                                                                If comp.Length >= 4 Then .DefaultFontWeight = Integer.Parse(comp(3))
                                                            End With
                                                        ' The brush is rebuilt from the stored colour text.
                                                        Case "DefaultColor"
                                                            DirectCast(vc, TextClip).Content.DefaultBrush = New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(tagValue), Media.Color))
                                                            ' A frozen brush cannot be changed and can be used
                                                            ' from threads other than the one that made it.
                                                            DirectCast(vc, TextClip).Content.DefaultBrush.Freeze()
                                                        ' Colours stay as strings and are not parsed here.
                                                        Case "Palette"
                                                            ' The palette is a comma-separated list of colour
                                                            ' strings.
                                                            DirectCast(vc, TextClip).Content.PaletteColors = tagValue.Split(New Char() {","c}).ToList()
                                                        ' The flags below are parsed from "True"/"False"
                                                        ' text.
                                                        Case "LayoutIncludingDecoration" : DirectCast(vc, TextClip).Content.IsLayoutIncludingDecoration = Boolean.Parse(tagValue)
                                                        Case "IsVertical" : DirectCast(vc, TextClip).Content.IsVertical = Boolean.Parse(tagValue)
                                                        Case "GlobalKerning" : DirectCast(vc, TextClip).Content.GlobalKerning = Double.Parse(tagValue)
                                                        Case "LineSpacing" : DirectCast(vc, TextClip).Content.LineSpacing = Double.Parse(tagValue)
                                                        Case "LineHeight" : DirectCast(vc, TextClip).Content.LineHeight = Double.Parse(tagValue)
                                                        ' Five values are read, and all five must be
                                                        ' present.
                                                        Case "Shadow"
                                                            Dim sh As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content
                                                                .IsShadowEnabled = Boolean.Parse(sh(0))
                                                                .ShadowColor = DirectCast(ColorConverter.ConvertFromString(sh(1)), System.Windows.Media.Color)
                                                                ' The order is enabled|color|size|angle|blur.
                                                                .ShadowSize = Double.Parse(sh(2)) : .ShadowAngle = Double.Parse(sh(3)) : .ShadowBlur = Double.Parse(sh(4))
                                                            End With
                                                        ' Twelve values are read by position, and
                                                        ' BuildClipFile writes them in the same order.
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
                                                        ' The digit after "Dec" picks the decoration layer.
                                                        Case "Dec1", "Dec2", "Dec3", "Dec4", "Dec5"
                                                            ' "Dec3" gives index 2, so Decorations must already
                                                            ' hold five entries.
                                                            Dim dIdx As Integer = Integer.Parse(tagName.Substring(3)) - 1
                                                            ' Each value is "type|color|size".
                                                            Dim dp As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TextClip).Content.Decorations(dIdx)
                                                                .Type = DirectCast(Integer.Parse(dp(0)), DecorationType) : .Color = DirectCast(ColorConverter.ConvertFromString(dp(1)), Media.Color) : .Size = Double.Parse(dp(2))
                                                            End With
                                                        ' The table border has three fields.
                                                        Case "Border"
                                                            Dim bd As String() = tagValue.Split(New Char() {"|"c})
                                                            With DirectCast(vc, TableClip).Content
                                                                ' The order is color|thickness|line join.
                                                                .BorderColor = DirectCast(ColorConverter.ConvertFromString(bd(0)), Media.Color) : .BorderThickness = Double.Parse(bd(1)) : .BorderLineJoin = DirectCast(Integer.Parse(bd(2)), System.Windows.Media.PenLineJoin)
                                                            End With
                                                        ' The list is cleared first so a repeated tag
                                                        ' replaces the widths instead of adding to them.
                                                        Case "Columns" : DirectCast(vc, TableClip).Content.ColumnWidths.Clear() : For Each w In tagValue.Split(New Char() {","c}) : DirectCast(vc, TableClip).Content.ColumnWidths.Add(Double.Parse(w)) : Next
                                                        ' Row heights come from a comma list after the list
                                                        ' is cleared, like the column widths.
                                                        Case "Rows" : DirectCast(vc, TableClip).Content.RowHeights.Clear() : For Each h In tagValue.Split(New Char() {","c}) : DirectCast(vc, TableClip).Content.RowHeights.Add(Double.Parse(h)) : Next
                                                        ' The title cell has at least nine fields in the
                                                        ' same order as a table cell, without the row and
                                                        ' column indexes.
                                                        Case "TitleData"
                                                            Dim td As String() = tagValue.Split(New Char() {"|"c})
                                                            ' 要素数を18 (0-17) から 9 (0-8) のチェックに変更
                                                            If td.Length >= 9 Then
                                                                ' The title text is unescaped, so an escaped "|" or
                                                                ' line break comes back.
                                                                With DirectCast(vc, TableClip).Content.TitleCell
                                                                    .Text = UnescapeField(td(0)) : .FontFamily = New FontFamily(td(1)) : .FontSize = Double.Parse(td(2))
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
                                                        ' The Volume case before Case Else is always the one
                                                        ' that matches this tag.
                                                        Case "Volume"
                                                            If TypeOf c Is AudioClip Then DirectCast(c, AudioClip).Volume = Double.Parse(tagValue)
                                                    End Select
                                                End If
                                        End Select
                                    End If
                                End If
                            Next

                            ' テキストの読み上げ用テキストの読み込み
                            If TypeOf c Is TextClip Then
                                ' The clip's read-aloud text is looked up once the scan has
                                ' finished.
                                Dim tClip = DirectCast(c, TextClip)
                                ' The file name is ClipID followed by "Yomiage.txt", for example
                                ' "12Yomiage.txt". It is read after the scan, so ClipID is known
                                ' whatever the tag order.
                                Dim yomiageFile = Path.Combine(trackFolderPath, CStr(tClip.ClipID) & "Yomiage.txt")
                                ' A missing file leaves YomiageText at its default.
                                If File.Exists(yomiageFile) Then
                                    ' The whole file becomes the text, line breaks included.
                                    tClip.YomiageText = File.ReadAllText(yomiageFile, System.Text.Encoding.UTF8)
                                End If
                            End If

                            ' 起動時に独立した波形ファイル (.waveform) から波形データをロード
                            If TypeOf c Is VideoClip Then
                                ' The waveform of a video clip is keyed by its original source
                                ' path, not by the proxy path in FilePath.
                                Dim vc = DirectCast(c, VideoClip)
                                Try
                                    ' The cache sits in the same Temp folder the media pool uses.
                                    Dim tempDir = System.IO.Path.Combine(projectFolderPath, "Temp")
                                    ' The video waveform name is built from OriginalFilePath and
                                    ' MediaEngine.GetStableHashCode, as the timeline drop names it.
                                    Dim tmpBase = System.IO.Path.GetFileNameWithoutExtension(vc.OriginalFilePath)
                                    Dim tmpHash = MediaEngine.GetStableHashCode(vc.OriginalFilePath)
                                    Dim waveformPath = System.IO.Path.Combine(tempDir, tmpBase & "_" & tmpHash & ".waveform")

                                    ' Without a cache file the clip loads with no waveform.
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

                            ' 起動時に波形ファイルからデータをロード (AudioClip対応)
                            If TypeOf c Is AudioClip Then
                                ' Audio waveform caches are keyed by FilePath, the same path the
                                ' media pool uses.
                                Dim ac = DirectCast(c, AudioClip)

                                ' Errors while reading the cache or restoring the duration are
                                ' swallowed, and the clip is still added.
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

                                    ' 保存していた元の長さをプロジェクトデータから復元
                                    If ac.Duration <= 0 Then
                                        ' The fallback applies only when the clip file held no
                                        ' positive Duration. The asset is matched by the exact
                                        ' FilePath text.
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
                                ' Only real video clips get a handle. Stills and solid colours
                                ' have no media to decode.
                                Dim vc = DirectCast(c, VideoClip)
                                Dim h As IntPtr = IntPtr.Zero
                                ' A result of 0 means the file opened. If it fails, the clip is
                                ' still added, but it has no handle.
                                If MediaEngine.OpenMedia(vc.FilePath, h, 0, 1, 0) = 0 Then
                                    ' The handle is prepared for frame reads before its info is
                                    ' queried.
                                    MediaEngine.InitializePlayback(h)

                                    ' These receive the width, height, stride, frame rate and
                                    ' frame count. Only the rate and count are kept.
                                    Dim w As Integer, ht As Integer, st As Integer
                                    Dim f As Double
                                    Dim tf As Long
                                    ' 3. メディア情報の取得とVideoClipへの保存
                                    MediaEngine.GetVideoInfo(h, w, ht, st, f, tf)
                                    ' BuildClipFile writes neither FPS nor TotalFrames, so each
                                    ' load takes them from the opened file.
                                    vc.FPS = f
                                    vc.TotalFrames = tf
                                    ' The handle is registered both per clip and per file path.
                                    activeClipHandles(vc) = h

                                    ' The pool groups every handle opened on one path.
                                    ' DisposeAllResources closes them all at exit.
                                    If Not fileHandlePool.ContainsKey(vc.FilePath) Then fileHandlePool(vc.FilePath) = New List(Of IntPtr)()
                                    ' The pool is keyed by vc.FilePath, which is the proxy path
                                    ' when the clip was added by a drop.
                                    fileHandlePool(vc.FilePath).Add(h)

                                    ' Seeks to the clip's source start and draws the first frame
                                    ' into BmpSurface on the UI thread.
                                    Me.Dispatcher.Invoke(Sub() If MediaEngine.SeekTo(vc.SourceStartTime) = 0 Then MediaEngine.FetchPlayerFrame(h, BmpSurface.BackBuffer, BmpSurface.BackBufferStride))
                                End If
                            End If

                            ' メインスレッドへのUI登録を同期実行 (子要素の登録順序を保証)
                            ' クリップはトラックごとではなく projectData.Clips に集約し、TrackIndex で所属を表す
                            Me.Dispatcher.Invoke(Sub() projectData.Clips.Add(c))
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

#Region "プロジェクトの新規作成・読込・保存"
    ''' <summary>
    ''' 新規プロジェクト: 動画トラックのみ (トラック・クリップなし) で開始し、再開時に見つかるよう保存する
    ''' </summary>
    Public Async Function InitializeNewProject() As Task
        ' A new project shows the first 60 s with the playhead at the start.
        currentViewStartTime = 0
        currentViewDuration = 60.0
        currentPlayheadTime = 0
        ' The UI is rebuilt before saving. SaveProject then re-enables nothing, so the button
        ' stays disabled.
        RefreshAfterProjectOpened()
        ' Writing the files at once means the next LoadProject finds project.hveproj and opens it
        ' instead of starting over.
        Await SaveProject(False, btnSaveProject)
    End Function

    ''' <summary>
    ''' プロジェクトフォルダの project.hveproj を読み込む。無い場合は新規プロジェクトとして開く
    ''' </summary>
    Public Async Function LoadProject() As Task
        ' Every project has its settings in project.hveproj at the root of its folder.
        Dim filePath As String = Path.Combine(projectFolderPath, "project.hveproj")
        ' A folder without the file is treated as a new project.
        If Not File.Exists(filePath) Then
            Await InitializeNewProject()
            Return
        End If

        ' 読込本体は Dispatcher.Invoke でコレクションに追加するため、UIスレッド外で実行する
        Try
            ' Parsing runs on a worker thread, and its collection adds go back to the UI thread
            ' through Dispatcher.Invoke. An exception inside is rethrown at the Await and caught
            ' here.
            Await Task.Run(Sub() LoadProject(filePath))
        Catch ex As Exception
            ' After a failure, whatever was already added stays in projectData, and the UI is
            ' still refreshed below.
            MessageBox.Show("プロジェクトの読み込みに失敗しました: " & ex.Message)
        End Try

        ' 読み上げ音声を再生に参加させる
        For Each tc As TextClip In projectData.Clips.OfType(Of TextClip)().ToList()
            ' The loop runs over a copied list, so it is not disturbed if Clips changes during
            ' these calls.
            SyncInternalAudio(tc)
        Next
        ' This runs after a failed load too, so the screen always shows what was loaded.
        RefreshAfterProjectOpened()
        ' This ends the progress display that the per-clip ProgressStarted events kept updating.
        RaiseEvent ProgressFinished()
    End Function

    ''' <summary>
    ''' 開いた直後のタイムラインとプレビューの再構築。読み込み直後は未変更として保存ボタンを無効にする
    ''' </summary>
    Private Sub RefreshAfterProjectOpened()
        ' Track rows are rebuilt from projectData.Tracks.
        RebuildTrackUI()
        ' プレビューの選択枠レイヤーを載せる (InsertNewTrack と同じ)
        RaiseEvent RequestLayerRebuild()
        ' The preview is redrawn for the current playhead.
        UpdateClip(False)
        ' This runs last, so the refresh calls above cannot leave the button enabled.
        btnSaveProject.IsEnabled = False
    End Sub

    ''' <summary>
    ''' 読込時の一枚目のフレーム取得先 (UIスレッドで生成・使用する)
    ''' </summary>
    Private ReadOnly Property BmpSurface As WriteableBitmap
        Get
            ' The bitmap is created on first use and kept in previewBitmap. At load time the first
            ' frame of each video clip is written straight into its back buffer.
            If previewBitmap Is Nothing Then previewBitmap = New WriteableBitmap(1920, 1080, 96, 96, PixelFormats.Bgra32, Nothing)
            Return previewBitmap
        End Get
    End Property

    ''' <summary>
    ''' ファイル上のプロジェクトフォルダ基準の相対パスを絶対パスに戻す
    ''' </summary>
    Private Function GetInternalPath(p As String) As String
        ' Empty and rooted paths come back unchanged. "Temp\a.png" becomes the project folder
        ' joined with "Temp\a.png".
        If String.IsNullOrEmpty(p) OrElse Path.IsPathRooted(p) Then Return p
        Return Path.Combine(projectFolderPath, p)
    End Function

    ''' <summary>
    ''' ファイル上の実行ファイルフォルダ基準の相対パスを絶対パスに戻す
    ''' </summary>
    Private Function GetAppRelativePath(p As String) As String
        ' The same rule applies, with the executable's folder as the base.
        If String.IsNullOrEmpty(p) OrElse Path.IsPathRooted(p) Then Return p
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)
    End Function

    ''' <summary>
    ''' 保存用: baseDir 配下のパスは相対パスに、それ以外はそのまま返す (GetInternalPath / GetAppRelativePath の逆)
    ''' </summary>
    Private Shared Function ToStoredPath(p As String, baseDir As String) As String
        ' Nothing and empty paths are written as "", which the readers return unchanged.
        If String.IsNullOrEmpty(p) Then Return ""
        ' With base C:\P, the path C:\P\Temp\x.png gives "Temp\x.png".
        Dim rel As String = Path.GetRelativePath(baseDir, p)
        ' A path outside the base gives "..\..." and is kept absolute. A path on another drive
        ' comes back rooted and is also kept as given.
        Return If(rel.StartsWith("..") OrElse Path.IsPathRooted(rel), p, rel)
    End Function

    ''' <summary>
    ''' PresetNameWindow.SaveToFile が書く Key=Value 形式 (.prs / default.dat) を TextObject に読み込む
    ''' </summary>
    Friend Function LoadTextPreset(path As String) As TextObject
        ' A missing preset gives Nothing, and the track keeps no default text setting.
        If Not File.Exists(path) Then Return Nothing
        Dim t As New TextObject()
        ' Point is a structure, so the X and Y values are gathered in a local and set onto
        ' AdjustPosition once at the end.
        Dim adj As New System.Windows.Point()
        For Each line As String In File.ReadAllLines(path, System.Text.Encoding.UTF8)
            ' The split happens at the first "=" only. Lines without one are skipped.
            Dim kv As String() = line.Split(New Char() {"="c}, 2)
            If kv.Length <> 2 Then Continue For
            Dim v As String = kv(1)
            Select Case kv(0)
                ' Preset files use one key per value, unlike the pipe-joined tags in clip files.
                Case "DefaultFontFamily" : t.DefaultFontFamily = New FontFamily(v)
                Case "DefaultFontSize" : t.DefaultFontSize = Double.Parse(v)
                Case "DefaultFontWeight" : t.DefaultFontWeight = Integer.Parse(v)
                Case "DefaultBrush"
                    t.DefaultBrush = New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(v), Color))
                    ' Freezing makes the brush read-only and usable across threads.
                    t.DefaultBrush.Freeze()
                Case "DefaultSkewAngle" : t.DefaultSkewAngle = Double.Parse(v)
                Case "GlobalKerning" : t.GlobalKerning = Double.Parse(v)
                Case "LineSpacing" : t.LineSpacing = Double.Parse(v)
                Case "LineHeight" : t.LineHeight = Double.Parse(v)
                ' Alignments are stored by enum name here and parsed with Enum.Parse, whereas
                ' project clip files store integers.
                Case "TextAlignment" : t.TextAlignment = DirectCast([Enum].Parse(GetType(System.Windows.TextAlignment), v), System.Windows.TextAlignment)
                Case "HorizontalAlignment" : t.HorizontalAlignment = DirectCast([Enum].Parse(GetType(System.Windows.HorizontalAlignment), v), System.Windows.HorizontalAlignment)
                Case "VerticalAlignment" : t.VerticalAlignment = DirectCast([Enum].Parse(GetType(System.Windows.VerticalAlignment), v), System.Windows.VerticalAlignment)
                Case "AdjustX" : adj.X = Double.Parse(v)
                Case "AdjustY" : adj.Y = Double.Parse(v)
                Case "IsLayoutIncludingDecoration" : t.IsLayoutIncludingDecoration = Boolean.Parse(v)
                Case "IsVertical" : t.IsVertical = Boolean.Parse(v)
                ' The palette keeps its colour strings without parsing them.
                Case "Palette" : t.PaletteColors = v.Split(New Char() {","c}).ToList()
                Case "ShadowEnabled" : t.IsShadowEnabled = Boolean.Parse(v)
                Case "ShadowColor" : t.ShadowColor = DirectCast(ColorConverter.ConvertFromString(v), Color)
                Case "ShadowSize" : t.ShadowSize = Double.Parse(v)
                Case "ShadowBlur" : t.ShadowBlur = Double.Parse(v)
                Case "ShadowAngle" : t.ShadowAngle = Double.Parse(v)
                ' The "Base_" keys fill the same BaseSettings that the "Base" tag fills in clip
                ' files.
                Case "Base_IsVisible" : t.BaseSettings.IsVisible = Boolean.Parse(v)
                Case "Base_GlobalOpacity" : t.BaseSettings.GlobalOpacity = Double.Parse(v)
                Case "Base_FillColor" : t.BaseSettings.FillColor = DirectCast(ColorConverter.ConvertFromString(v), Color)
                Case "Base_FillOpacity" : t.BaseSettings.FillOpacity = Double.Parse(v)
                Case "Base_BorderColor" : t.BaseSettings.BorderColor = DirectCast(ColorConverter.ConvertFromString(v), Color)
                Case "Base_BorderThickness" : t.BaseSettings.BorderThickness = Double.Parse(v)
                Case "Base_Shape" : t.BaseSettings.Shape = DirectCast([Enum].Parse(GetType(AppClipboard.TelopBaseShape), v), AppClipboard.TelopBaseShape)
                Case "Base_ShapeOption" : t.BaseSettings.ShapeOption = Double.Parse(v)
                Case "Base_PaddingTop" : t.BaseSettings.PaddingTop = Double.Parse(v)
                Case "Base_PaddingBottom" : t.BaseSettings.PaddingBottom = Double.Parse(v)
                Case "Base_PaddingLeft" : t.BaseSettings.PaddingLeft = Double.Parse(v)
                Case "Base_PaddingRight" : t.BaseSettings.PaddingRight = Double.Parse(v)
                Case Else
                    ' "Dec1_Type" など: 装飾レイヤー (1〜5)
                    If kv(0).StartsWith("Dec") AndAlso kv(0).Length > 5 Then
                        ' Only one digit is read, so layers 1 to 5 map to indexes 0 to 4.
                        Dim d = t.Decorations(Integer.Parse(kv(0).Substring(3, 1)) - 1)
                        ' Unknown property names after the underscore are ignored.
                        Select Case kv(0).Substring(5)
                            Case "Type" : d.Type = DirectCast([Enum].Parse(GetType(DecorationType), v), DecorationType)
                            Case "Color" : d.Color = DirectCast(ColorConverter.ConvertFromString(v), Color)
                            Case "Size" : d.Size = Double.Parse(v)
                        End Select
                    End If
            End Select
        Next
        ' The gathered offset is set last. A preset with no AdjustX or AdjustY gives (0, 0).
        t.AdjustPosition = adj
        ' The returned object is new each time, so callers do not share it.
        Return t
    End Function

    ''' <summary>
    ''' テキストクリップの [SLOT_n] ブロックを1つ読み込む。i は [/SLOT_n] の行で止まる
    ''' </summary>
    Private Sub LoadTextState(slot As TextObject, lines As String(), ByRef i As Integer, headerLine As String)
        ' The closing tag is derived from the header, so "[SLOT_3]" ends at "[/SLOT_3]".
        Dim endTag As String = headerLine.Replace("[", "[/")
        ' Skips the slot header.
        i += 1
        ' When the loop ends, i stays on the closing tag, and the caller's For step then moves
        ' past it.
        While i < lines.Length AndAlso lines(i).Trim() <> endTag
            Dim lt As String = lines(i).Trim()
            ' Text lines are collected until "[/CONTENT]".
            If lt = "[CONTENT]" Then
                Dim textLines As New List(Of String)()
                i += 1
                While i < lines.Length AndAlso lines(i).Trim() <> "[/CONTENT]"
                    ' Content lines are kept untrimmed, so leading spaces in the text survive.
                    textLines.Add(lines(i))
                    i += 1
                End While
                ' The lines are joined with CRLF. An empty block gives an empty Text, matching a
                ' save that wrote no line for empty text.
                slot.Text = String.Join(vbCrLf, textLines)
            ElseIf lt = "[CHARDATA]" Then
                ' 複製元スロットの文字を引き継がないよう、読み込む前に空にする
                slot.Characters.Clear()
                ' Moves onto the first character line.
                i += 1
                While i < lines.Length AndAlso lines(i).Trim() <> "[/CHARDATA]"
                    ' Each character line is trimmed and split into its pipe-separated fields.
                    Dim p As String() = lines(i).Trim().Split(New Char() {"|"c})
                    ' At least nine fields are needed. Shorter lines are skipped.
                    If p.Length >= 9 Then
                        ' The colour text is parsed back into a Color for the brush.
                        Dim charBrush As New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(p(3)), Color))
                        charBrush.Freeze()
                        ' Integer.Parse then ChrW turns the stored code back into one UTF-16
                        ' character, for example 12354 into "あ".
                        Dim ci As New CharacterInfo With {
                            .Character = ChrW(Integer.Parse(p(0))), .FontFamily = New FontFamily(p(1)), .FontSize = Double.Parse(p(2)), .Brush = charBrush,
                            .RotationAngle = Double.Parse(p(4)), .SkewAngle = Double.Parse(p(5)), .Kerning = Double.Parse(p(6)),
                            .Offset = New System.Windows.Point(Double.Parse(p(7)), Double.Parse(p(8))),
                            .FontWeight = If(p.Length >= 14, Integer.Parse(p(13)), 400)
                        }
                        ' Lines written with 13 or more fields also carry the per-character X and
                        ' Y rotation and pivot offsets.
                        If p.Length >= 13 Then
                            ci.CharRotX = Double.Parse(p(9)) : ci.CharRotY = Double.Parse(p(10))
                            ci.CharPivotOffsetX = Double.Parse(p(11)) : ci.CharPivotOffsetY = Double.Parse(p(12))
                        End If
                        ' Characters are added in file order, which is their order in the text.
                        slot.Characters.Add(ci)
                    End If
                    i += 1
                End While
            Else
                ' Any other line is a single key=value setting for the slot.
                Dim kv As String() = lt.Split(New Char() {"="c}, 2)
                If kv.Length = 2 Then
                    ' Multi-value tags read the pre-split v. Single-value tags read kv(1) whole,
                    ' so a "|" inside them does no harm.
                    Dim v As String() = kv(1).Split(New Char() {"|"c})
                    Select Case kv(0)
                        Case "Alignments"
                            slot.TextAlignment = DirectCast(Integer.Parse(v(0)), System.Windows.TextAlignment) : slot.HorizontalAlignment = DirectCast(Integer.Parse(v(1)), System.Windows.HorizontalAlignment) : slot.VerticalAlignment = DirectCast(Integer.Parse(v(2)), System.Windows.VerticalAlignment)
                        Case "AdjustPosition" : slot.AdjustPosition = New System.Windows.Point(Double.Parse(v(0)), Double.Parse(v(1)))
                        ' Rotation here belongs to the slot, not to the clip.
                        Case "Rotation" : slot.Rotation = Double.Parse(kv(1))
                        Case "DefaultFont"
                            slot.DefaultFontFamily = New FontFamily(v(0)) : slot.DefaultFontSize = Double.Parse(v(1)) : slot.DefaultSkewAngle = Double.Parse(v(2))
                            If v.Length >= 4 Then slot.DefaultFontWeight = Integer.Parse(v(3))
                        Case "DefaultColor"
                            ' The brush is rebuilt from the stored "#AARRGGBB" text.
                            slot.DefaultBrush = New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(kv(1)), Color))
                            slot.DefaultBrush.Freeze()
                        ' The palette keeps its strings without parsing them.
                        Case "Palette" : slot.PaletteColors = kv(1).Split(New Char() {","c}).ToList()
                        Case "LayoutIncludingDecoration" : slot.IsLayoutIncludingDecoration = Boolean.Parse(kv(1))
                        Case "IsVertical" : slot.IsVertical = Boolean.Parse(kv(1))
                        Case "GlobalKerning" : slot.GlobalKerning = Double.Parse(kv(1))
                        Case "LineSpacing" : slot.LineSpacing = Double.Parse(kv(1))
                        Case "LineHeight" : slot.LineHeight = Double.Parse(kv(1))
                        Case "Shadow"
                            slot.IsShadowEnabled = Boolean.Parse(v(0)) : slot.ShadowColor = DirectCast(ColorConverter.ConvertFromString(v(1)), Color)
                            slot.ShadowSize = Double.Parse(v(2)) : slot.ShadowAngle = Double.Parse(v(3)) : slot.ShadowBlur = Double.Parse(v(4))
                        Case "Base"
                            With slot.BaseSettings
                                ' This has the same twelve-value layout as the "Base" tag in
                                ' LoadProject.
                                .IsVisible = Boolean.Parse(v(0)) : .GlobalOpacity = Double.Parse(v(1)) : .FillColor = DirectCast(ColorConverter.ConvertFromString(v(2)), Color) : .FillOpacity = Double.Parse(v(3)) : .BorderColor = DirectCast(ColorConverter.ConvertFromString(v(4)), Color) : .BorderThickness = Double.Parse(v(5))
                                .Shape = DirectCast(Integer.Parse(v(6)), AppClipboard.TelopBaseShape) : .ShapeOption = Double.Parse(v(7)) : .PaddingTop = Double.Parse(v(8)) : .PaddingBottom = Double.Parse(v(9)) : .PaddingLeft = Double.Parse(v(10)) : .PaddingRight = Double.Parse(v(11))
                            End With
                        Case "Dec1", "Dec2", "Dec3", "Dec4", "Dec5"
                            ' "Dec4" gives index 3. Decorations must already hold five entries.
                            With slot.Decorations(Integer.Parse(kv(0).Substring(3)) - 1)
                                .Type = DirectCast(Integer.Parse(v(0)), DecorationType) : .Color = DirectCast(ColorConverter.ConvertFromString(v(1)), Color) : .Size = Double.Parse(v(2))
                            End With
                    End Select
                End If
            End If
            ' Moves to the next slot line. The inner blocks above stop on their own closing tags,
            ' and this step moves past them.
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' LoadProject が読む形式でプロジェクトを保存する。保存中はボタンに表示し、終了後に元の表示へ戻す
    ''' </summary>
    Public Async Function SaveProject(flag As Boolean, saveButton As Button) As Task
        ' 保存を始めた時点で未変更扱いにする (保存中の編集は再び有効にする)
        saveButton.IsEnabled = False
        ' The content is remembered here, so it can be put back whether the write succeeds or
        ' fails.
        Dim originalContent As Object = saveButton.Content
        ' The button text shows that a save is in progress.
        saveButton.Content = "保存中..."
        ' 内容はUIスレッドで組み立て (編集中のコレクションを別スレッドで列挙しない)、書き込みのみ別スレッドで行う
        Dim files As Dictionary(Of String, String) = BuildProjectFiles()
        Try
            ' Only the file writes leave the UI thread. A write error comes back at the Await and
            ' is caught below.
            Await Task.Run(Sub() WriteProjectFiles(files))
        Catch ex As Exception
            ' 書き込めなかった変更は未保存のまま残す
            saveButton.IsEnabled = True
            ' The message shows the exception text.
            MessageBox.Show("プロジェクトの保存に失敗しました: " & ex.Message)
        End Try
        ' This runs on both paths, because the Catch does not rethrow.
        saveButton.Content = originalContent
    End Function

    ''' <summary>
    ''' ファイルパスと内容の組をまとめて UTF-8 で書き出す (フォルダが無ければ作る)
    ''' </summary>
    Friend Shared Sub WriteProjectFiles(files As Dictionary(Of String, String))
        ' Each entry pairs a full file path with its whole file content.
        For Each kv In files
            ' CreateDirectory does nothing when the folder already exists, so new track folders
            ' are created on first save.
            Directory.CreateDirectory(Path.GetDirectoryName(kv.Key))
            ' Each file is replaced whole.
            File.WriteAllText(kv.Key, kv.Value, System.Text.Encoding.UTF8)
        Next
    End Sub

    ''' <summary>
    ''' project.hveproj、トラックごとの trackdata.hvetrack と &lt;ClipID&gt;.hveclip の内容を組み立てる
    ''' </summary>
    Private Function BuildProjectFiles() As Dictionary(Of String, String)
        ' The dictionary key is the file path, so each file is written once.
        Dim files As New Dictionary(Of String, String)()
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("[PROPERTIES]")
        ' Numbers are written with the current culture and read back with Double.Parse, which uses
        ' the same culture.
        sb.AppendLine($"PlayheadTime={currentPlayheadTime}")
        sb.AppendLine($"ViewStartTime={currentViewStartTime}")
        sb.AppendLine($"ViewDuration={currentViewDuration}")
        sb.AppendLine($"IsTrackEnlarged={projectData.IsTrackEnlarged}")
        ' The colour is written as "#AARRGGBB".
        sb.AppendLine($"ProjectBackgroundColor={projectData.ProjectBackgroundColor}")
        sb.AppendLine("[TRACK_ORDER]")
        ' Each TrackID gets a leading comma, so two tracks give "Video,3,5" and no tracks give
        ' "Video".
        sb.AppendLine("Video" & String.Concat(projectData.Tracks.Select(Function(t) "," & t.TrackID)))
        sb.AppendLine("[MEDIAPOOL]")
        For Each a As MediaAsset In projectData.MediaAssets
            ' The seven fields match the media pool reader. Thumbnail and proxy paths are made
            ' relative when they lie inside the project folder.
            sb.AppendLine($"{a.FilePath}|{ToStoredPath(a.ThumbnailPath, projectFolderPath)}|{ToStoredPath(a.ProxyFilePath, projectFolderPath)}|{a.IsProxyReady}|{a.OriginalWidth}|{a.OriginalHeight}|{a.AudioDuration}")
        Next
        ' The reader looks for this exact closing line.
        sb.AppendLine("[/MEDIAPOOL]")
        ' The project file path is the same one LoadProject opens.
        files(Path.Combine(projectFolderPath, "project.hveproj")) = sb.ToString()

        ' 動画トラック (Index=-1, フォルダ "Video") と各トラック (フォルダ名 = TrackID)
        For ti As Integer = -1 To projectData.Tracks.Count - 1
            ' The video track's settings come from projectData.VideoTrack.
            Dim t As TrackInfo = If(ti = -1, projectData.VideoTrack, projectData.Tracks(ti))
            ' The folder is "Video" for ti -1 and the TrackID for the others, matching the names
            ' written in [TRACK_ORDER].
            Dim folder As String = Path.Combine(projectFolderPath, If(ti = -1, "Video", t.TrackID.ToString()))
            ' The loop value is copied into a local for the lambda. ToList runs the filter at
            ' once.
            Dim trackIndex As Integer = ti
            ' Clips are kept in their order in projectData.Clips.
            Dim clips As List(Of TimelineClipBase) = projectData.Clips.Where(Function(c) c.TrackIndex = trackIndex).ToList()
            sb.Clear()
            sb.AppendLine("[TRACK_INFO]")
            ' The eleven fields match the reader's positions. The name is escaped, and the preset
            ' path is made relative to the application folder.
            sb.AppendLine($"Index={ti}|Name={EscapeField(t.Name)}|{t.Height}|{t.IsVisible}|{t.IsLocked}|{CInt(t.Type)}|{ToStoredPath(t.PresetPath, AppDomain.CurrentDomain.BaseDirectory)}|{t.TextSourcePath}|{t.LastTextSelectedIndex}|{t.MasterVolume}|{t.IsMuted}")
            sb.AppendLine("[CLIPS]")
            ' The IDs are joined with commas. A track with no clips gives an empty line.
            sb.AppendLine(String.Join(",", clips.Select(Function(c) c.ClipID.ToString())))
            files(Path.Combine(folder, "trackdata.hvetrack")) = sb.ToString()
            For Each c As TimelineClipBase In clips
                ' Each clip's file is named by its ClipID, which the reader rebuilds from the
                ' [CLIPS] list.
                files(Path.Combine(folder, c.ClipID & ".hveclip")) = BuildClipFile(c)
            Next
        Next
        ' Nothing is written yet. SaveProject hands the dictionary to WriteProjectFiles.
        Return files
    End Function

    ''' <summary>
    ''' 1クリップ分の .hveclip の内容。LoadProject が読むタグをクリップの種類ごとに書く
    ''' </summary>
    Private Function BuildClipFile(c As TimelineClipBase) As String
        ' Each clip type is tested in turn, and anything that is not one of the first five types
        ' is written as AUDIO.
        Dim typeName As String = If(TypeOf c Is VideoClip, "VIDEO", If(TypeOf c Is TextClip, "TEXT", If(TypeOf c Is ShapeClip, "SHAPE", If(TypeOf c Is TableClip, "TABLE", If(TypeOf c Is ImageClip, "IMAGE", "AUDIO")))))
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("BEGIN " & typeName)
        ' The common tags come first. The reader snaps StartTime and Duration to frames on load.
        sb.AppendLine($"ClipID={c.ClipID}")
        sb.AppendLine($"StartTime={c.StartTime}")
        sb.AppendLine($"Duration={c.Duration}")

        ' Only visual clips get the transform, fade and effect tags.
        Dim vc As VisualClip = TryCast(c, VisualClip)
        If vc IsNot Nothing Then
            sb.AppendLine($"AnimInDuration={vc.AnimInDuration}")
            sb.AppendLine($"AnimOutDuration={vc.AnimOutDuration}")
            sb.AppendLine($"AnimInEasing={CInt(vc.AnimInEasing)}")
            sb.AppendLine($"AnimOutEasing={CInt(vc.AnimOutEasing)}")
            sb.AppendLine($"Rotation={vc.Rotation}")
            sb.AppendLine($"Scale={vc.Scale}")
            sb.AppendLine($"Opacity={vc.Opacity}")
            sb.AppendLine($"FadeInFrames={vc.FadeInFrames}")
            sb.AppendLine($"FadeOutFrames={vc.FadeOutFrames}")
            sb.AppendLine($"Crop={vc.CropLeft}|{vc.CropTop}|{vc.CropRight}|{vc.CropBottom}")
            sb.AppendLine($"RotX={vc.RotX}")
            sb.AppendLine($"RotY={vc.RotY}")
            sb.AppendLine($"DeformScale={vc.DeformScale}")
            sb.AppendLine($"FocalLength={vc.FocalLength}")
            sb.AppendLine($"EulerOrder={vc.EulerOrder}")
            sb.AppendLine($"PivotOffset={vc.PivotOffsetX}|{vc.PivotOffsetY}")
            sb.AppendLine($"DeformEditMode={vc.DeformEditMode}")
            sb.AppendLine($"EffectType={vc.EffectType}")
            sb.AppendLine($"EffectStrength={vc.EffectStrength}")
            sb.AppendLine($"EffectArea={vc.EffectX}|{vc.EffectY}|{vc.EffectWidth}|{vc.EffectHeight}")
        End If

        If TypeOf c Is VideoClip Then
            Dim v = DirectCast(c, VideoClip)
            ' The video path is made relative when it lies inside the project folder.
            ' OriginalFilePath is written unchanged.
            sb.AppendLine($"FilePath={ToStoredPath(v.FilePath, projectFolderPath)}")
            sb.AppendLine($"OriginalFilePath={v.OriginalFilePath}")
            sb.AppendLine($"Volume={v.Volume}")
            sb.AppendLine($"AudioFadeInFrames={v.AudioFadeInFrames}")
            sb.AppendLine($"AudioFadeOutFrames={v.AudioFadeOutFrames}")
            sb.AppendLine($"SourceStartTime={v.SourceStartTime}")
            ' Sizes are written as "width|height".
            sb.AppendLine($"Size={v.Width}|{v.Height}")
            sb.AppendLine($"IsStillImage={v.IsStillImage}")
            sb.AppendLine($"ThumbnailPath={ToStoredPath(v.ThumbnailPath, projectFolderPath)}")
            sb.AppendLine($"IsSolidColor={v.IsSolidColor}")
            sb.AppendLine($"SolidColor={v.SolidColor}")
            sb.AppendLine($"TransInType={CInt(v.TransInType)}")
            sb.AppendLine($"TransInDuration={v.TransInDuration}")
            sb.AppendLine($"TransOutType={CInt(v.TransOutType)}")
            sb.AppendLine($"TransOutDuration={v.TransOutDuration}")
        ElseIf TypeOf c Is TextClip Then
            Dim tc = DirectCast(c, TextClip)
            sb.AppendLine($"IsYomiageEnabled={tc.IsYomiageEnabled}")
            sb.AppendLine($"HasYomiageFile={tc.HasYomiageFile}")
            sb.AppendLine($"TtsPitch={tc.TtsPitch}")
            sb.AppendLine($"TtsTempo={tc.TtsTempo}")
            sb.AppendLine($"TtsVoiceIndex={tc.TtsVoiceIndex}")
            ' Slots are written in ascending number order.
            For Each slotNum As Integer In tc.AllContents.Keys.OrderBy(Function(k) k)
                Dim t As TextObject = tc.AllContents(slotNum)
                sb.AppendLine($"[SLOT_{slotNum}]")
                sb.AppendLine($"Alignments={CInt(t.TextAlignment)}|{CInt(t.HorizontalAlignment)}|{CInt(t.VerticalAlignment)}")
                sb.AppendLine($"AdjustPosition={t.AdjustPosition.X}|{t.AdjustPosition.Y}")
                sb.AppendLine($"Rotation={t.Rotation}")
                ' FontFamily.Source is the family name that New FontFamily reads back.
                sb.AppendLine($"DefaultFont={t.DefaultFontFamily.Source}|{t.DefaultFontSize}|{t.DefaultSkewAngle}|{t.DefaultFontWeight}")
                ' The brush colour is written as "#AARRGGBB" text.
                sb.AppendLine($"DefaultColor={DirectCast(t.DefaultBrush, SolidColorBrush).Color}")
                sb.AppendLine($"Palette={String.Join(",", t.PaletteColors)}")
                sb.AppendLine($"LayoutIncludingDecoration={t.IsLayoutIncludingDecoration}")
                sb.AppendLine($"IsVertical={t.IsVertical}")
                sb.AppendLine($"GlobalKerning={t.GlobalKerning}")
                sb.AppendLine($"LineSpacing={t.LineSpacing}")
                sb.AppendLine($"LineHeight={t.LineHeight}")
                sb.AppendLine($"Shadow={t.IsShadowEnabled}|{t.ShadowColor}|{t.ShadowSize}|{t.ShadowAngle}|{t.ShadowBlur}")
                With t.BaseSettings
                    sb.AppendLine($"Base={ .IsVisible}|{ .GlobalOpacity}|{ .FillColor}|{ .FillOpacity}|{ .BorderColor}|{ .BorderThickness}|{CInt(.Shape)}|{ .ShapeOption}|{ .PaddingTop}|{ .PaddingBottom}|{ .PaddingLeft}|{ .PaddingRight}")
                End With
                ' All five decoration layers are always written.
                For d As Integer = 0 To 4
                    sb.AppendLine($"Dec{d + 1}={CInt(t.Decorations(d).Type)}|{t.Decorations(d).Color}|{t.Decorations(d).Size}")
                Next
                sb.AppendLine("[CONTENT]")
                ' Empty text writes no line, and the reader turns the empty block back into an
                ' empty string.
                If t.Text <> "" Then sb.AppendLine(t.Text)
                sb.AppendLine("[/CONTENT]")
                sb.AppendLine("[CHARDATA]")
                For Each ch As CharacterInfo In t.Characters
                    ' The 14 fields match the reader's positions, with the character stored as its
                    ' AscW code.
                    sb.AppendLine($"{AscW(ch.Character)}|{ch.FontFamily.Source}|{ch.FontSize}|{DirectCast(ch.Brush, SolidColorBrush).Color}|{ch.RotationAngle}|{ch.SkewAngle}|{ch.Kerning}|{ch.Offset.X}|{ch.Offset.Y}|{ch.CharRotX}|{ch.CharRotY}|{ch.CharPivotOffsetX}|{ch.CharPivotOffsetY}|{ch.FontWeight}")
                Next
                sb.AppendLine("[/CHARDATA]")
                sb.AppendLine($"[/SLOT_{slotNum}]")
            Next
        ElseIf TypeOf c Is ShapeClip Then
            Dim s = DirectCast(c, ShapeClip).Content
            sb.AppendLine($"ShapeType={CInt(s.ShapeType)}")
            sb.AppendLine($"FillColor={s.FillColor}")
            sb.AppendLine($"FillOpacity={s.FillOpacity}")
            sb.AppendLine($"BorderColor={s.BorderColor}")
            sb.AppendLine($"BorderThickness={s.BorderThickness}")
            sb.AppendLine($"LineJoin={CInt(s.LineJoin)}")
            sb.AppendLine($"OptionValue1={s.OptionValue1}")
            sb.AppendLine($"OptionValue2={s.OptionValue2}")
            sb.AppendLine($"OptionValue3={s.OptionValue3}")
            sb.AppendLine($"IsSizeSynced={s.IsSizeSynced}")
            sb.AppendLine($"Size={s.Width}|{s.Height}")
        ElseIf TypeOf c Is TableClip Then
            Dim tb = DirectCast(c, TableClip).Content
            ' The border is "color|thickness|line join".
            sb.AppendLine($"Border={tb.BorderColor}|{tb.BorderThickness}|{CInt(tb.BorderLineJoin)}")
            sb.AppendLine($"Columns={String.Join(",", tb.ColumnWidths)}")
            sb.AppendLine($"Rows={String.Join(",", tb.RowHeights)}")
            ' セルの文字は改行や "|" を含みうるので、EscapeField で 1 欄に収めて書く (読込で UnescapeField が戻す)
            With tb.TitleCell
                ' Ten fields are written, with the escaped title text first.
                sb.AppendLine($"TitleData={EscapeField(.Text)}|{ .FontFamily.Source}|{ .FontSize}|{ .TextColor}|{ .BackgroundColor}|{CInt(.HorizontalAlignment)}|{CInt(.VerticalAlignment)}|{ .OffsetX}|{ .OffsetY}|{ .FontWeight}")
            End With
            sb.AppendLine("[CELLS]")
            For Each cell As TableCell In tb.Cells
                ' The 13 fields match the cell reader. The image path is the twelfth field.
                sb.AppendLine($"{cell.RowIndex}|{cell.ColIndex}|{EscapeField(cell.Text)}|{cell.FontFamily.Source}|{cell.FontSize}|{cell.TextColor}|{cell.BackgroundColor}|{CInt(cell.HorizontalAlignment)}|{CInt(cell.VerticalAlignment)}|{cell.OffsetX}|{cell.OffsetY}|{cell.CellImagePath}|{cell.FontWeight}")
            Next
            sb.AppendLine("[/CELLS]")
        ElseIf TypeOf c Is ImageClip Then
            Dim im = DirectCast(c, ImageClip).Content
            ' The image path is made relative when it lies inside the project folder.
            sb.AppendLine($"FilePath={ToStoredPath(im.FilePath, projectFolderPath)}")
            sb.AppendLine($"OriginalFilePath={im.OriginalFilePath}")
            sb.AppendLine($"Size={im.Width}|{im.Height}")
        ElseIf TypeOf c Is AudioClip Then
            Dim ac = DirectCast(c, AudioClip)
            ' The audio path is written unchanged.
            sb.AppendLine($"FilePath={ac.FilePath}")
            sb.AppendLine($"Volume={ac.Volume}")
            sb.AppendLine($"AudioFadeInFrames={ac.AudioFadeInFrames}")
            sb.AppendLine($"AudioFadeOutFrames={ac.AudioFadeOutFrames}")
            sb.AppendLine($"SourceStartTime={ac.SourceStartTime}")
        End If

        ' 位置はスロット読込 (Position をスロットの AdjustPosition にする) の後で戻すため最後に書く
        If vc IsNot Nothing Then sb.AppendLine($"Position={vc.Position.X}|{vc.Position.Y}")
        ' The reader stops its scan at the first line starting with "END ".
        sb.AppendLine("END " & typeName)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 保存ボタン: 未保存の変更を保存する
    ''' </summary>
    Private Async Sub btnSaveProject_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveProject.Click
        ' Saving leaves the button disabled until the next change or a failed write.
        Await SaveProject(False, btnSaveProject)
    End Sub
#End Region

#Region "終了処理"
    ''' <summary>
    ''' 終了時: タイマー・音声出力・動画のネイティブハンドルを解放する
    ''' </summary>
    Public Sub DisposeAllResources()
        ' The timer is stopped first so it raises no further ticks while the handles and buffers
        ' below are released.
        mediaPlaybackTimer.Stop()

        ' 音声: ミキサー入力とリーダーを破棄してから出力を止める
        StopAudioPlayback()
        ' The output device is stopped, disposed, and its field cleared.
        If _wasapiOut IsNot Nothing Then
            _wasapiOut.Stop()
            _wasapiOut.Dispose()
            _wasapiOut = Nothing
        End If

        ' 動画ハンドル: 同じハンドルが複数の辞書に入っているため一度ずつ閉じる
        Dim allHandles As New HashSet(Of IntPtr)(activeClipHandles.Values)
        For Each hList As List(Of IntPtr) In fileHandlePool.Values
            allHandles.UnionWith(hList)
        Next
        ' The path map's handles join the same set.
        allHandles.UnionWith(pathHandleMap.Values)
        For Each h As IntPtr In allHandles
            ' Zero entries are skipped, so CloseMedia runs only on opened handles.
            If h <> IntPtr.Zero Then MediaEngine.CloseMedia(h)
        Next
        ' All maps are emptied, so none keeps a handle that is already closed.
        activeClipHandles.Clear()
        fileHandlePool.Clear()
        pathHandleMap.Clear()
        initializedHandles.Clear()

        ' This frees the shared frame buffer that EnsureBuffer sizes. Setting it to Zero
        ' afterwards stops a second free.
        If unmanagedBuffer <> IntPtr.Zero Then
            Marshal.FreeHGlobal(unmanagedBuffer)
            unmanagedBuffer = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Background 優先度までの処理を済ませる (ExportWindow.DoEventsWPF を共用)
    ''' </summary>
    Public Sub DoEventsWPF()
        ' The wait is delegated, so both windows pump messages the same way.
        ExportWindow.DoEventsWPF()
    End Sub
#End Region

End Class

''' <summary>
''' "|" 区切りの 1 行に書く自由入力の文字列 (表のタイトル・セル、トラック名) を 1 欄に収める。
''' "\" は "\\"、改行は "\n"、"|" は "\p" と書き、UnescapeField がそれを元の文字列に戻す
''' </summary>
Public Module ProjectFieldText
    ''' <summary>
    ''' Backslashes are doubled first, so the "\n" and "\p" escapes added next are not doubled. CR
    ''' is dropped, so "a|b" followed by CRLF and "c" becomes "a\pb\nc".
    ''' </summary>
    Public Function EscapeField(s As String) As String
        Return s.Replace("\", "\\").Replace(vbCr, "").Replace(vbLf, "\n").Replace("|", "\p")
    End Function

    ''' <summary>
    ''' 左から順に戻すので "\\n" は "\n" の文字のまま。他の "\" はそのまま残す (以前の保存形式もこれで読める)
    ''' </summary>
    Public Function UnescapeField(s As String) As String
        ' The regex scans left to right for a backslash followed by "\", "n" or "p". In "\\n", the
        ' pair "\\" matches first and gives one "\", and the "n" stays plain.
        Return System.Text.RegularExpressions.Regex.Replace(s, "\\[\\np]", Function(m) If(m.Value = "\n", vbCrLf, If(m.Value = "\p", "|", "\")))
    End Function
End Module
End Namespace
