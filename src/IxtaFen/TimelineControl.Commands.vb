' Handles the timeline's commands: a per-clip right-click menu, the end of a clip drag, resize or
' click, track insertion, export, scroll sync, the seek slider, clip deletion with a file backup,
' splitting, cloning and playhead jumps. Most commands change projectData.Clips or
' projectData.Tracks in place, enable btnSaveProject, then redraw through DrawAllClips(False) or
' RebuildTrackUI. Every split goes through PerformSplit, which copies the clip with CloneClip and
' snaps both halves to frames with SnapToFrame. The drag and resize fields such as
' _isDraggingClip, _isResizingClip and _moveAnchorVideoClip are only read and reset here, on mouse
' release.
Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports File = System.IO.File


Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl

    ' 楕円ハンドル再描画用


    ' 複数クリップ用のリスト

    ' 伸縮状態保持用

    ' グループ移動の基準（アンカー）となるビデオクリップ

    ' 音量更新の頻度を落とすための変数

    ' 伸縮開始時の状態を保持する辞書


    Private Sub ClipBar_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' The event is marked handled before the lock check, so a right-click on a locked clip
        ' shows no menu and is not passed on to parent handlers either.
        e.Handled = True

        Dim clickedPoint As Point = PointToScreen(e.GetPosition(Me))
        Dim rect As Rectangle = TryCast(sender, Rectangle)
        ' A sender that is not a Rectangle, or a Rectangle whose Tag is not a clip, gives Nothing
        ' here, and the method then does nothing more.
        Dim targetClip As TimelineClipBase = TryCast(rect?.Tag, TimelineClipBase)

        ' ロックされたトラックのクリップにはメニューを出さない（選択も分割もさせない）
        If targetClip IsNot Nothing AndAlso Not GetClipTrack(targetClip).IsLocked Then
            Dim targetTrack = GetClipTrack(targetClip)

            ' =========================================================
            '  再生カーソルの位置表示ロジックを、全トラック共通で統一
            ' =========================================================
            ' どのトラックの上でクリックしても、グローバルなx位置を採用します
            Me.mouseCursorTransform.X = e.GetPosition(Me.timelineContentGrid).X

            ' インジケーター（小さな三角形マーカー）を表示
            Me.mouseCursorIndicator.Visibility = Visibility.Visible

            ' =========================================================
            '  ① 右クリックした瞬間にメンバ変数へ座標を保存
            ' =========================================================
            Me.rightClickedPoint = e.GetPosition(Me) ' ← 右クリックした座標を記録
            ' rightClickedPoint is stored relative to the control itself; the split-here time
            ' further down converts it into grid coordinates with TranslatePoint.
            Me.rightClickedTrack = targetTrack      ' ← クリックしたトラックも記録
            ' isContextMenuOpen stays True from here until the menu's Closed handler at the end of
            ' this method sets it back.
            Me.isContextMenuOpen = True ' メニューが開く直前にフラグを立てる
            ' =========================================================
            '  ①-2 メニュー操作中でも、必ず「右クリックしたクリップ」を選択状態にする
            ' =========================================================
            If (System.Windows.Input.Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                ' Shiftキー押下時は追加選択（既に選択されていなければ追加する）
                If Not targetClip.IsSelected Then
                    ' With Shift held, a clip that is already selected is left as it is, so the
                    ' existing multi-selection survives; an unselected clip is added to it.
                    SelectClip(targetClip, True)
                End If
            Else
                ' 通常時はこのクリップのみ選択（_selectedClips は SelectClip 内でクリア＆再登録）
                SelectClip(targetClip, False)
            End If


            ' A new menu is built on each right-click, and each item's handler captures
            ' targetClip, targetTrack and the times worked out in this call.
            Dim ctxMenu As New ContextMenu()
            ' Both offsets move the menu 20 units right and down from the point where it would
            ' otherwise open.
            ctxMenu.HorizontalOffset = 20
            ctxMenu.VerticalOffset = 20

            ' --- 1. フェードイン・アウト設定（各クリップ処理へのフック） ---
            Dim menuFade As New MenuItem() With {.Header = "フェードイン・フェードアウト設定"}


            ' ① 「再生カーソル位置で分割」メニューの生成と追加
            Dim menuSplitAtPlayhead As New MenuItem() With {.Header = "再生カーソル位置で分割"}
            ' The item is enabled only when the playhead is inside the clip by more than 0.001 s
            ' at each end, the same test PerformSplit applies. Example: a clip starting at 4.0
            ' with duration 2.0 allows a playhead strictly between 4.001 and 5.999.
            menuSplitAtPlayhead.IsEnabled = (currentPlayheadTime > targetClip.StartTime + 0.001 AndAlso
                                             currentPlayheadTime < targetClip.StartTime + targetClip.Duration - 0.001)

            ' Apart from Copy and Delete, each handler in this menu first turns off the input
            ' method on the control and clears keyboard focus before running its command.
            AddHandler menuSplitAtPlayhead.Click, Sub(s, args)
                                                      ' ① IME状態を確実に設定（安全な隔離処理）
                                                      System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                      Keyboard.ClearFocus()

                                                      ' If the selected clip sits on the right-clicked
                                                      ' track, each selected clip is tried at the
                                                      ' playhead; otherwise the video clip under the
                                                      ' playhead is selected alone and only that clip is
                                                      ' split.
                                                      If SelectedClip IsNot Nothing AndAlso SelectedClip.TrackIndex = targetTrack.Index Then
                                                          SplitSelectedClips()
                                                      Else
                                                          SelectClipAtPlayhead(False)
                                                          SplitClipAtPlayhead()
                                                      End If
                                                  End Sub

            ctxMenu.Items.Add(menuSplitAtPlayhead)

            ' ② 「この位置で分割」メニューの生成と追加
            Dim totalWidth As Double = Me.timelineContentGrid.ActualWidth
            ' rightClickedPoint was recorded relative to the control, so it is translated into
            ' timelineContentGrid coordinates before it becomes a time.
            Dim localPt As Point = Me.TranslatePoint(Me.rightClickedPoint, Me.timelineContentGrid)
            ' The time is the view start plus the point's share of the grid width times the view
            ' duration, snapped to a frame. Example: width 800, view start 0, view duration 40 s
            ' and x 200 give 0 + 0.25 × 40 = 10 s.
            Dim safeTime As Double = SnapToFrame(currentViewStartTime + (localPt.X / totalWidth) * currentViewDuration)

            Dim menuSplitHere As New MenuItem() With {.Header = "この位置で分割"}
            ' The item is enabled only when PerformSplit at safeTime would succeed.
            menuSplitHere.IsEnabled = (safeTime > targetClip.StartTime + 0.001 AndAlso safeTime < targetClip.StartTime + targetClip.Duration - 0.001)

            ' safeTime is fixed when the menu opens, so the split falls where the user
            ' right-clicked even if the playhead moves before the item is chosen.
            AddHandler menuSplitHere.Click, Sub(s, args)
                                                ' ① IME状態を確実に設定（安全な隔離処理）
                                                System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                Keyboard.ClearFocus()

                                                ' 右クリックしたクリップを右クリックした位置で分割する
                                                If PerformSplit(targetClip, safeTime) Then
                                                    ' Only a successful split triggers a redraw; a
                                                    ' rejected split leaves the timeline untouched.
                                                    DrawAllClips(False)
                                                End If
                                            End Sub
            ctxMenu.Items.Add(menuSplitHere)

            ' ③ コピー・削除などのメニュー追加
            ctxMenu.Items.Add(New Separator())

            Dim menuCopy As New MenuItem() With {.Header = "コピー"}
            ' Copy and Delete work on the whole current selection, which the selection step above
            ' has already made to include the right-clicked clip.
            AddHandler menuCopy.Click, Sub(s, args)
                                           CopySelectedClips()
                                       End Sub
            ctxMenu.Items.Add(menuCopy)

            Dim menuDelete As New MenuItem() With {.Header = "削除"}
            AddHandler menuDelete.Click, Sub(s, args)
                                             DeleteSelectedClips()
                                         End Sub
            ctxMenu.Items.Add(menuDelete)

            ctxMenu.Items.Add(New Separator())

            ' --- 4. クリップの種類に応じたコールバック設定 ---
            If TypeOf targetClip Is AudioClip Then
                Dim safeClip As AudioClip = CType(targetClip, AudioClip)
                Dim menuAudioClipFade As New MenuItem() With {.Header = "フェードイン・フェードアウト設定"}

                AddHandler menuAudioClipFade.Click, Sub(s, args)
                                                ' ① IME状態を確実に設定（安全な隔離処理）
                                                System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                Keyboard.ClearFocus()

                                                ' The audio-fade handlers reselect the right-clicked
                                                ' clip if the selection changed while the menu was
                                                ' open, so the dialog and the selection point at the
                                                ' same clip.
                                                If SelectedClip IsNot safeClip Then
                                                    SelectClip(targetClip)
                                                End If

                                                ShowFadeDialog(safeClip, True)
                                            End Sub

                ctxMenu.Items.Add(menuAudioClipFade)
            ElseIf TypeOf targetClip Is VideoClip Then
                Dim safeClip As VideoClip = CType(targetClip, VideoClip)

                ' ① 映像用フェードイン・アウト設定
                Dim menuFadeVideo As New MenuItem() With {.Header = "映像のフェードイン・アウト設定"}
                ' Unlike the audio-fade handler below it, the video-fade handler opens the dialog
                ' without reselecting the clip.
                AddHandler menuFadeVideo.Click, Sub(s, args)
                                                    ' ① IME状態を確実に設定（安全な隔離処理）
                                                    System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                    Keyboard.ClearFocus()

                                                    ' フェード設定ダイアログを映像モードで起動
                                                    ShowFadeDialog(safeClip, False)
                                                End Sub
                ctxMenu.Items.Add(menuFadeVideo)

                ' ② 音声用フェードイン・アウト設定
                Dim menuFadeAudio As New MenuItem() With {.Header = "音声のフェードイン・アウト設定"}
                AddHandler menuFadeAudio.Click, Sub(s, args)
                                                    ' ① IME状態を確実に設定（安全な隔離処理）
                                                    System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                    Keyboard.ClearFocus()

                                                    If SelectedClip IsNot safeClip Then
                                                        SelectClip(targetClip)
                                                    End If
                                                    ShowFadeDialog(safeClip, True)
                                                End Sub
                ctxMenu.Items.Add(menuFadeAudio)
            Else
                ' menuFade was created before the type checks, but it only gets a handler and a
                ' place in the menu in this branch.
                AddHandler menuFade.Click, Sub(s, args)
                                               ' ① IME状態を確実に設定（安全な隔離処理）
                                               System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                               Keyboard.ClearFocus()

                                               ShowFadeDialog(targetClip, False)
                                           End Sub
                ctxMenu.Items.Add(menuFade)
            End If

            ' クリップ別のメニュー追加（画像クリップ用：長さ変更など）
            If TypeOf targetClip Is ImageClip Then
                ' Image clips get an extra item; its handler selects the right-clicked clip before
                ' calling ChangeClipLengthToAllLength, which takes no clip argument.
                Dim menuResizeImage As New MenuItem() With {.Header = "クリップの長さを全長に変更する"}
                AddHandler menuResizeImage.Click, Sub(s, args)
                                                      ' ① IME状態を確実に設定（安全な隔離処理）
                                                      System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                      Keyboard.ClearFocus()

                                                      ' 選択状態にする
                                                      If SelectedClip IsNot targetClip Then
                                                          SelectClip(targetClip)
                                                      End If
                                                      ChangeClipLengthToAllLength()
                                                  End Sub
                ctxMenu.Items.Add(menuResizeImage)
            End If

            ctxMenu.Items.Add(New Separator())

            ' --- 選択操作メニュー ---
            Dim selStartTime As Double = targetClip.StartTime

            ' ① 「このトラックのここから後ろを全選択する」
            Dim menuSelectTrackAfter As New MenuItem() With {.Header = "このトラックのここから後ろを全選択"}
            ' selStartTime is the clip's StartTime as it was when the menu was built. This item
            ' passes the right-clicked track's Index to SelectClipsAfterTime, while the next item
            ' passes Nothing to cover every track.
            AddHandler menuSelectTrackAfter.Click, Sub(s, args)
                                                       ' ① IME状態を確実に設定（安全な隔離処理）
                                                       System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                       Keyboard.ClearFocus()

                                                       SelectClipsAfterTime(targetTrack.Index, selStartTime)
                                                   End Sub
            ctxMenu.Items.Add(menuSelectTrackAfter)

            ' ② 「全てのトラックのここから後ろを全選択する」
            Dim menuSelectAllAfter As New MenuItem() With {.Header = "全てのトラックのここから後ろを全選択"}
            AddHandler menuSelectAllAfter.Click, Sub(s, args)
                                                     ' ① IME状態を確実に設定（安全な隔離処理）
                                                     System.Windows.Input.InputMethod.SetIsInputMethodEnabled(Me, False)
                                                     Keyboard.ClearFocus()

                                                     ' Nothing is passed for the all-tracks item, in place
                                                     ' of a track index (-1 is the video track).
                                                     SelectClipsAfterTime(Nothing, selStartTime)
                                                 End Sub
            ctxMenu.Items.Add(menuSelectAllAfter)


            ' ⑤ メニューが閉じられたときにフラグを戻す
            AddHandler ctxMenu.Closed, Sub(s, args)
                                           Me.isContextMenuOpen = False
                                       End Sub

            ' Setting IsOpen shows the menu at once, without attaching it to any element's
            ' ContextMenu property.
            ctxMenu.IsOpen = True
        End If
    End Sub

    ' クリップ上でマウスボタンを離した時の処理（伸縮・移動の確定、またはシーク）
    Private Sub ClipBar_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim rect As Rectangle = TryCast(sender, Rectangle)

        If rect.IsMouseCaptured AndAlso rect IsNot Nothing Then
            ' On release after a resize, each selected clip's start and duration are snapped to
            ' whole frames, then the resize mode and the saved start states are cleared.
            If _isResizingClip Then
                For Each clip As TimelineClipBase In _selectedClips
                    clip.StartTime = SnapToFrame(clip.StartTime)
                    clip.Duration = SnapToFrame(clip.Duration)
                Next
                _isResizingClip = False
                _resizeMode = 0
                _resizeStartStates.Clear()
                btnSaveProject.IsEnabled = True
            ElseIf _isDraggingClip Then
                Dim videoShift As Double = 0.0
                Dim anchorOriginalVideoStart As Double = 0.0
                ' The anchor's StartTime is read now, at release and before the video clips are
                ' repacked, so the difference measured after repacking is how far the repack moved
                ' it.
                If _moveAnchorVideoClip IsNot Nothing Then
                    anchorOriginalVideoStart = _moveAnchorVideoClip.StartTime
                End If

                ' ① 移動されたクリップのうちビデオクリップを抽出する
                Dim selectedVideoClips = _selectedClips.OfType(Of VideoClip)().ToList()

                ' (2) ビデオを一つもつかんでいなければ 0 のまま動作させます
                Dim globalVideoPivotX As Double = 0.0
                If selectedVideoClips.Any() Then
                    ' 選択ビデオ群の最左端と最右端から、全選択ビデオの幅の中心点を計算します
                    Dim groupMinX As Double = selectedVideoClips.Min(Function(v) v.StartTime)
                    Dim groupMaxX As Double = selectedVideoClips.Max(Function(v) v.StartTime + v.Duration)
                    Dim groupWidth As Double = groupMaxX - groupMinX

                    globalVideoPivotX = groupMinX + (groupWidth / 2.0)
                End If

                ' 全トラックのビデオをまとめてソート
                Dim allVideoClips = projectData.Clips.OfType(Of VideoClip)() _
                                                       .OrderBy(Function(v) v.StartTime) _
                                                       .ThenBy(Function(v) v.StartTime) _
                                                       .ToList()

                ' Every video clip in the project, selected or not, is laid end to end from time 0
                ' in start-time order, which closes gaps and overlaps. Example: clips of 3, 2 and
                ' 4 s, sorted by start, get start times 0, 3 and 5.
                Dim startX As Double = 0.0
                For Each v In allVideoClips
                    v.StartTime = startX
                    startX += v.Duration
                Next

                ' アンカーの移動量を再計算
                If _moveAnchorVideoClip IsNot Nothing Then
                    ' Example: an anchor at 7.3 s on release that the repack places at 5.0 gives
                    ' videoShift −2.3, so a selected image at 8.0 moves to 5.7 before snapping.
                    videoShift = _moveAnchorVideoClip.StartTime - anchorOriginalVideoStart
                End If

                ' 選択されたビデオ以外のクリップ（画像、音声など）に対して、アンカーの動きと同じだけの移動を適用します
                For Each sel In _selectedClips
                    ' ビデオの整列は allVideoClips 側で完結したため、
                    ' ここでは選択オブジェクト自体（画像・音声など）の StartTime に移動量 videoShift を加算するだけです
                    If Not TypeOf sel Is VideoClip Then
                        ' Selected clips that are not video take the anchor's shift, so they keep
                        ' their offset from it; with no anchor videoShift stays 0 and they are
                        ' only snapped.
                        sel.StartTime += videoShift
                        ' 音声や画像の単一移動もフレーム境界整列
                        sel.StartTime = SnapToFrame(sel.StartTime)
                    End If
                Next
                _moveAnchorVideoClip = Nothing
                _isDraggingClip = False
                btnSaveProject.IsEnabled = True
            Else
                ' 通常のクリック操作（シーク）
                Dim clickPos As Point = e.GetPosition(Me.timelineContentGrid)
                Dim contentWidth As Double = Me.timelineContentGrid.ActualWidth

                ' A zero width, as before layout, skips the seek so that no division by zero
                ' happens.
                If contentWidth > 0 Then
                    Dim secondsPerPixel As Double = Me.currentViewDuration / contentWidth
                    ' Example: a 1000-pixel grid showing 20 s from 10 s, clicked at x 250, gives
                    ' 10 + 250 × 0.02 = 15 s, which is then clamped at 0 and snapped to a frame.
                    Dim targetTime As Double = Me.currentViewStartTime + (clickPos.X * secondsPerPixel)
                    Me.currentPlayheadTime = SnapToFrame(Math.Max(0.0, targetTime))
                    UpdatePlayheadVisualPosition() ' 再生ヘッドの見た目UI（軽量移動）を更新

                    ' 完全再描画を呼ばず変数同期を行い音量更新
                    _lastSentVideoVolume = -1.0
                    ' _lastSentVideoVolume, the field kept to reduce volume updates, is set to -1
                    ' just before this call, so the value left over from earlier playback is not
                    ' reused.
                    SyncVideoVolume(True)
                End If
            End If

            ' テキストクリップの内部オーディオの座標を同期
            For Each txtClip As TextClip In _selectedClips.OfType(Of TextClip)()
                ' This runs after every release branch, so a text clip's internal audio follows
                ' the clip's start whether the clip was moved, resized or only clicked.
                If txtClip.InternalAudio IsNot Nothing Then
                    txtClip.InternalAudio.StartTime = txtClip.StartTime
                End If
            Next

            ' _draggedClip is cleared on each release that had mouse capture, whichever branch
            ' ran.
            _draggedClip = Nothing
            rect.ReleaseMouseCapture()

            ' 段階的軽量再描画を優先（Rebuildを避ける）
            DrawAllClips(False)

            ' The lighter DrawAllClips(False) redraw runs first and UpdateClip(False) after it;
            ' neither rebuilds the track UI.
            UpdateClip(False)

            rect.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ' 汎用トラック挿入ロジック
    Private Function InsertNewTrack(newTrackType As TrackType) As TrackInfo
        ' 1. Ctrlキーが押されているかチェック (0番目に挿入)
        Dim insertAtTop As Boolean = System.Windows.Input.Keyboard.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Control)
        ' With Ctrl held the new track goes to index 0; otherwise it is appended after the last
        ' track.
        Dim insertIndex As Integer = If(insertAtTop, 0, projectData.Tracks.Count)

        ' 上に入れるなら、既存のクリップたちのトラック番号を1ずつ下げる
        If insertAtTop Then
            ' Clips store their track as a position in projectData.Tracks, so a top insert moves
            ' each clip with a non-negative index down by one. Negative indices, such as -1 for
            ' the video track, are left alone.
            For Each clip As TimelineClipBase In projectData.Clips
                If clip.TrackIndex >= 0 Then clip.TrackIndex += 1
            Next
        End If

        Dim baseName As String = ""
        ' Types not listed here get an empty base name, so their track name is the sequence number
        ' alone.
        Select Case newTrackType
            Case TrackType.Text : baseName = "テキストトラック "
            Case TrackType.Shape : baseName = "図形トラック "
            Case TrackType.Table : baseName = "表トラック "
            Case TrackType.Image : baseName = "画像トラック "
            Case TrackType.Audio : baseName = "音声トラック "
        End Select

        ' The height is 31.25 while tracks are enlarged and 25 otherwise; the name is the base
        ' name followed by GetNextTrackSequenceNumber for this type.
        Dim newTrack As TrackInfo = New TrackInfo With {
            .Type = newTrackType,
            .Name = baseName & CStr(GetNextTrackSequenceNumber(newTrackType)),
            .Height = If(IsTrackEnlarged, 31.25, 25),
            .IsVisible = True,
            .IsLocked = False
        }
        ' TrackID is taken from GetNextAvailableTrackID and stays with the track when list
        ' positions shift; DeleteClipDirect uses it to name the track's folder.
        newTrack.TrackID = GetNextAvailableTrackID()

        ' 指定インデックスにトラックを挿入
        projectData.Tracks.Insert(insertIndex, newTrack)
        ' The track list changes first; the UI rebuild, the height update and the
        ' RequestLayerRebuild event follow in that order.
        btnSaveProject.IsEnabled = True

        ' 3. トラックに紐づくすべてのクリップUI、ラベル、座標、セパレーターを一気に再構築
        RebuildTrackUI()
        UpdateTotalHeight()
        RaiseEvent RequestLayerRebuild()
        ' 作成した「実体オブジェクト」をそのまま外部へ返します
        Return newTrack
    End Function

    ''' <summary>
    ''' トラック追加ボタン（シェイプ）をクリックした時の処理
    ''' </summary>
    Private Sub BtnAddShapeTrack_Click(sender As Object, e As RoutedEventArgs)
        ' Each add-track button does nothing while individual selection mode is on.
        If Not IsIndividualSelectionMode Then
            InsertNewTrack(TrackType.Shape)
        End If
    End Sub

    ''' <summary>
    ''' トラック追加ボタン（テーブル）をクリックした時の処理
    ''' </summary>
    Private Sub BtnAddTableTrack_Click(sender As Object, e As RoutedEventArgs)
        If Not IsIndividualSelectionMode Then
            InsertNewTrack(TrackType.Table)
        End If
    End Sub

    ''' <summary>
    ''' トラック追加ボタン（画像）をクリックした時の処理
    ''' </summary>
    Private Sub BtnAddImageTrack_Click(sender As Object, e As RoutedEventArgs)
        If Not IsIndividualSelectionMode Then
            InsertNewTrack(TrackType.Image)
        End If
    End Sub

    ''' <summary>
    ''' トラック追加ボタン（音声）をクリックした時の処理
    ''' </summary>
    Private Sub BtnAddAudioTrack_Click(sender As Object, e As RoutedEventArgs)
        If Not IsIndividualSelectionMode Then
            InsertNewTrack(TrackType.Audio)
        End If
    End Sub

    ' 動画書き出しボタン押下時
    Private Sub BtnExportVideo_Click(sender As Object, e As RoutedEventArgs)
        ' 個別編集モード中は書き出しメニュー自体を無効化する
        If Me.IsIndividualSelectionMode Then Return
        ' 再生中なら止める (再生のタイマーが書き出し中の描画エンジンに描かないように)
        If isMediaPlaying Then btnPlayback_Click(Nothing, Nothing)
        ' Playback is toggled off before ExportStarted is raised. The export window receives
        ' projectData, the project folder and this control.
        RaiseEvent ExportStarted()

        ' TimelineControl 自身を引数に渡す（Me）
        Dim exportWin As New ExportWindow(projectData, projectFolderPath, Me) With {
            .Owner = Window.GetWindow(Me)
        }
        ' ShowDialog blocks until the export window closes, so ExportFinished is raised only after
        ' it has gone.
        exportWin.ShowDialog()
        RaiseEvent ExportFinished()
    End Sub
    Private Sub BtnToggleLog_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub OnTrackScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        ' ScrollChanged bubbles, so OriginalSource tells which scroll viewer moved; any other
        ' nested scroll viewer is ignored.
        Dim currentScrollViewer = TryCast(e.OriginalSource, ScrollViewer)
        If currentScrollViewer Is Nothing Then Return

        ' Each side copies the other's vertical offset, which keeps the headers and the track rows
        ' level; horizontal offsets are not synced here.
        If currentScrollViewer Is trackHeadersScrollViewer Then
            ' 左側の縦スクロールが動いた → 右側トラック内容を同期
            trackContentScrollViewer.ScrollToVerticalOffset(e.VerticalOffset)
        ElseIf currentScrollViewer Is trackContentScrollViewer Then
            ' 右側の縦スクロールが動いた → 左側ヘッダーを同期
            trackHeadersScrollViewer.ScrollToVerticalOffset(e.VerticalOffset)
        End If
    End Sub

    Private Sub trackContentScrollViewer_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

    End Sub

    Private Sub trackContentScrollViewer_ContextMenuClosing(sender As Object, e As ContextMenuEventArgs)

    End Sub

    Private Sub PlayheadLine_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub


    Private Sub TimelineSlider_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' スライダーの値は秒。つかんでいる間だけ再生ヘッドを動かす
        isPlayheadDragging = True
        ' On each press the slider's maximum is set to the end of the latest-ending video clip, or
        ' 0 when there is none, so the range matches the current video length.
        sldVideoSeek_Timeline.Maximum = projectData.Clips.OfType(Of VideoClip)().Select(Function(v) v.StartTime + v.Duration).DefaultIfEmpty(0).Max()
    End Sub

    Private Sub TimelineSlider_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        isPlayheadDragging = False
        ' On release the video volume is synced once, not on each value change during the drag.
        SyncVideoVolume(True)
        UpdateWakuOnly()
    End Sub

    Private Sub TimelineSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' ValueChanged acts only while the thumb is held, so value changes made at other times do
        ' not move the playhead or render a preview.
        If Not isPlayheadDragging Then Return
        currentPlayheadTime = SnapToFrame(e.NewValue)
        UpdatePlayheadVisualPosition()
        RenderPreview()
    End Sub

    ''' <summary>
    ''' 指定されたクリップを直接、物理的にプロジェクトから完全に削除する（ファイルの退避も含む）
    ''' </summary>
    Public Sub DeleteClipDirect(ByVal targetClip As TimelineClipBase)
        If targetClip Is Nothing Then Return

        ' どのクリップから叩かれても動画ハンドルの解放を保証する
        If TypeOf targetClip Is VideoClip Then
            Dim vClip = CType(targetClip, VideoClip)

            ' 辞書のキーにクリップが存在する場合は、辞書から削除する
            If activeClipHandles.ContainsKey(vClip) Then
                activeClipHandles.Remove(vClip)
            End If
        End If

        '======================================================================================
        ' プロジェクトフォルダ下に削除したクリップのファイルを退避させる処理
        '======================================================================================

        Try
            ' 1. 対象クリップが所属するトラック情報を取得し、IDを特定する
            Dim targetTrack As TrackInfo = projectData.Tracks.FirstOrDefault(Function(t) projectData.Tracks.IndexOf(t) = targetClip.TrackIndex)
            ' The track is the one whose list position equals the clip's TrackIndex; a clip with a
            ' negative index matches no track, so the file steps are skipped for it.
            If targetTrack IsNot Nothing Then
                ' 2. 現在のクリップ（VideoClip/TextClipなど全クリップ共通）の所在を解決
                Dim trackFolderPath As String = System.IO.Path.Combine(Me.projectFolderPath, targetTrack.TrackID.ToString())
                ' The paths are projectFolder/TrackID/ClipID.hveclip, with the backup in a BU
                ' folder inside the same track folder.
                Dim currentClipFilePath As String = System.IO.Path.Combine(trackFolderPath, CStr(targetClip.ClipID) & ".hveclip")
                Dim buDirectoryPath As String = System.IO.Path.Combine(trackFolderPath, "BU")
                Dim buClipFilePath As String = System.IO.Path.Combine(buDirectoryPath, CStr(targetClip.ClipID) & ".hveclip")

                ' 3. 現在の .hveclip が存在すれば、退避先へ移動する
                If File.Exists(currentClipFilePath) Then
                    ' BUフォルダが未作成であれば生成する
                    If Not Directory.Exists(buDirectoryPath) Then
                        Directory.CreateDirectory(buDirectoryPath)
                    End If

                    ' すでに同名の BU ファイルがあれば上書き
                    If File.Exists(buClipFilePath) Then
                        ' A backup left by an earlier deletion of the same ClipID is replaced,
                        ' because File.Move fails when the target file already exists.
                        File.Delete(buClipFilePath)
                    End If

                    File.Move(currentClipFilePath, buClipFilePath)
                End If

                ' 4. 関連するメディアファイル（.mp3 および .txt）を削除する
                Dim audioFilePath As String = System.IO.Path.Combine(trackFolderPath, CStr(targetClip.ClipID) & "Yomiage.mp3")
                Dim textFilePath As String = System.IO.Path.Combine(trackFolderPath, CStr(targetClip.ClipID) & "Yomiage.txt")

                ' The clip's Yomiage mp3 and txt files are deleted outright, not backed up.
                If File.Exists(audioFilePath) Then File.Delete(audioFilePath)
                If File.Exists(textFilePath) Then File.Delete(textFilePath)
            End If
        Catch
            ' ファイル操作の例外発生時も、クリップの削除処理を継続する
        End Try

        ' 5. プロジェクト上のデータリストからの削除
        projectData.Clips.Remove(targetClip)
        ' The clip leaves the project and the selection even when a file step threw.
        _selectedClips.Remove(targetClip)

        ' 6. UIおよび状態の更新
        btnSaveProject.IsEnabled = True
        DrawAllClips(False)
        ' RenderRequested is raised after the redraw, once the clip is gone from
        ' projectData.Clips.
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

#Region "プレビュー・再生操作用登録関数群"
    ''' <summary>
    ''' 【補助】指定時刻にあるビデオクリップを取得します
    ''' </summary>
    Private Function GetVideoClipAtTime(ByVal time As Double) As VideoClip
        ' The interval is half-open, so where one clip ends and the next starts the later clip is
        ' returned. With overlaps the first match in projectData.Clips order is taken, and Nothing
        ' comes back when no video covers the time.
        Return projectData.Clips.OfType(Of VideoClip).FirstOrDefault(Function(v) time >= v.StartTime AndAlso time < v.StartTime + v.Duration)
    End Function


    ''' <summary>
    ''' 【選択】再生カーソル位置にある動画クリップを選択状態にする
    ''' </summary>
    Public Sub SelectClipAtPlayhead(isMultiSelect As Boolean)
        ' When no video lies under the playhead, the selection is left unchanged.
        Dim targetVideo As VideoClip = GetVideoClipAtTime(currentPlayheadTime)
        If targetVideo IsNot Nothing Then
            SelectClip(targetVideo, isMultiSelect)
        End If
    End Sub

    ''' <summary>
    ''' 【分割】再生カーソル位置にある動画クリップを分割する
    ''' </summary>
    Public Sub SplitClipAtPlayhead()
        Dim targetVideo As VideoClip = GetVideoClipAtTime(currentPlayheadTime)
        ' PerformSplit returns False for Nothing, so no video under the playhead means no split
        ' and no redraw.
        If PerformSplit(targetVideo) Then
            DrawAllClips(False)
        End If
    End Sub

    ''' <summary>
    ''' 選択中のすべてのクリップを再生カーソル位置で分割する
    ''' </summary>
    Public Sub SplitSelectedClips()
        ' Each successful PerformSplit calls SelectClip(newClip, False), which changes
        ' _selectedClips, so the loop walks a copy taken beforehand.
        Dim targets As List(Of TimelineClipBase) = _selectedClips.ToList()
        Dim anySplit As Boolean = False
        For Each clip As TimelineClipBase In targets
            If PerformSplit(clip) Then
                anySplit = True
            End If
        Next
        ' One redraw covers all the splits, and none happens if no clip could be split.
        If anySplit Then
            DrawAllClips(False)
        End If
    End Sub

    ''' <summary>
    ''' クリップをクローンにより複製する
    ''' 各プロパティをまるっと複製しその時点でのプロパティを持ったクローンを生成する
    ''' 複製先の ClipID は設定しないので、複製してオブジェクトを貼り付ける前に取得する
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Private Function CloneClip(source As TimelineClipBase) As TimelineClipBase
        ' Only the listed properties are copied, and ClipID is left unset, so callers such as
        ' PerformSplit must assign one before adding the clone to the project.
        Dim newClip As TimelineClipBase = Nothing

        ' 種類に応じて複製
        If TypeOf source Is VideoClip Then
            Dim v As VideoClip = CType(source, VideoClip)
            newClip = New VideoClip() With {
                .FilePath = v.FilePath,
                .OriginalFilePath = v.OriginalFilePath,
                .FPS = v.FPS,
                .TotalFrames = v.TotalFrames,
                .WaveformData = v.WaveformData,
                .SourceStartTime = v.SourceStartTime,
                .IsStillImage = v.IsStillImage,
                .ThumbnailPath = v.ThumbnailPath,
                .Width = v.Width,
                .Height = v.Height,
                .Volume = v.Volume,
                .AudioFadeInFrames = v.AudioFadeInFrames,
                .AudioFadeOutFrames = v.AudioFadeOutFrames,
                .IsSolidColor = v.IsSolidColor,
                .SolidColor = v.SolidColor,
                .TransInType = v.TransInType,
                .TransInDuration = v.TransInDuration,
                .TransOutType = v.TransOutType,
                .TransOutDuration = v.TransOutDuration
            }
        ElseIf TypeOf source Is TextClip Then
            Dim t As TextClip = CType(source, TextClip)
            Dim tNew As New TextClip()
            ' Each entry of AllContents is cloned and stored under the same key in the new text
            ' clip.
            For Each kvp In t.AllContents
                tNew.AllContents(kvp.Key) = kvp.Value.Clone()
            Next
            newClip = tNew
        ElseIf TypeOf source Is ShapeClip Then
            newClip = New ShapeClip() With {.Content = CType(source, ShapeClip).Content.Clone()}
        ElseIf TypeOf source Is TableClip Then
            newClip = New TableClip() With {.Content = CType(source, TableClip).Content.Clone()}
        ElseIf TypeOf source Is ImageClip Then
            newClip = New ImageClip() With {.Content = CType(source, ImageClip).Content.Clone()}
        ElseIf TypeOf source Is AudioClip Then
            Dim a As AudioClip = CType(source, AudioClip)
            newClip = New AudioClip() With {
                .FilePath = a.FilePath,
                .WaveformData = a.WaveformData,
                .Volume = a.Volume,
                .SourceStartTime = a.SourceStartTime,
                .AudioFadeInFrames = a.AudioFadeInFrames,
                .AudioFadeOutFrames = a.AudioFadeOutFrames
            }
        Else
            ' An unknown clip type gives Nothing, which PerformSplit treats as a failed split.
            Return Nothing
        End If

        ' Timing and track are copied for every type; PerformSplit then overwrites StartTime and
        ' Duration for the second half.
        newClip.StartTime = source.StartTime
        newClip.Duration = source.Duration
        newClip.TrackIndex = source.TrackIndex

        ' Position, transform, crop, fade, animation, deform and effect settings are copied only
        ' when both clips are VisualClip.
        If TypeOf source Is VisualClip AndAlso TypeOf newClip Is VisualClip Then
            Dim s As VisualClip = CType(source, VisualClip)
            Dim n As VisualClip = CType(newClip, VisualClip)
            n.Position = s.Position
            n.Scale = s.Scale
            n.Rotation = s.Rotation
            n.Opacity = s.Opacity
            n.CropLeft = s.CropLeft : n.CropTop = s.CropTop : n.CropRight = s.CropRight : n.CropBottom = s.CropBottom
            n.FadeInFrames = s.FadeInFrames
            n.FadeOutFrames = s.FadeOutFrames
            n.AnimInDuration = s.AnimInDuration
            n.AnimOutDuration = s.AnimOutDuration
            n.AnimInEasing = s.AnimInEasing
            n.AnimOutEasing = s.AnimOutEasing
            n.DeformEditMode = s.DeformEditMode
            n.RotX = s.RotX
            n.RotY = s.RotY
            n.DeformScale = s.DeformScale
            n.FocalLength = s.FocalLength
            n.EulerOrder = s.EulerOrder
            n.PivotOffsetX = s.PivotOffsetX
            n.PivotOffsetY = s.PivotOffsetY
            n.PointTL = s.PointTL
            n.PointTR = s.PointTR
            n.PointBL = s.PointBL
            n.PointBR = s.PointBR
            n.ManualOffsetX = s.ManualOffsetX
            n.ManualOffsetY = s.ManualOffsetY
            n.ManualScale = s.ManualScale
            n.EffectType = s.EffectType
            n.EffectStrength = s.EffectStrength
            n.EffectX = s.EffectX
            n.EffectY = s.EffectY
            n.EffectWidth = s.EffectWidth
            n.EffectHeight = s.EffectHeight
        End If
        Return newClip
    End Function


    ''' <summary>
    ''' 上下の黒帯シェイプトラックを先頭に追加する
    ''' </summary>
    Public Sub CreateLetterboxBars()
        ' 1. 既存の全クリップを2段下にスライドさせる
        For Each clip As TimelineClipBase In projectData.Clips
            ' Each clip with a non-negative track index moves down two places to make room for the
            ' two tracks inserted at 0 and 1; negative indices stay as they are.
            If clip.TrackIndex >= 0 Then
                clip.TrackIndex += 2
            End If
        Next

        ' 2. 動画クリップの動画の全長を取得する
        Dim videoClips = projectData.Clips.OfType(Of VideoClip)()
        ' The bars last until the end of the latest video clip, or 10 s when there is no video.
        Dim totalLength As Double = 10
        If videoClips.Any() Then
            totalLength = videoClips.Max(Function(v) v.StartTime + v.Duration)
        End If

        ' 3. 上下の黒帯シェイプトラックを生成してクリップを追加
        Dim tracksToAdd = {
            New With {.Y = 184, .Name = "黒帯(上)", .Idx = 0},
            New With {.Y = 896, .Name = "黒帯(下)", .Idx = 1}
        }

        For Each tInfo In tracksToAdd
            ' トラック作成
            Dim newTrack As New TrackInfo With {
            .Type = TrackType.Shape,
            .Name = tInfo.Name,
            .Height = If(IsTrackEnlarged, 31.25, 25)
        }
            newTrack.TrackID = GetNextAvailableTrackID()
            ' The top bar's track is inserted at 0 first and the bottom bar's at 1 afterwards, so
            ' the top track ends up above the bottom one.
            projectData.Tracks.Insert(tInfo.Idx, newTrack)

            ' シェイプクリップ生成
            Dim barShape As New ShapeClip With {
            .StartTime = 0,
            .Duration = totalLength,
            .TrackIndex = tInfo.Idx,
            .Position = New Point(960, tInfo.Y),
            .ClipID = GetNextAvailableClipID()
        }
            ' Each bar is a 1920 by 369 rectangle centred at x 960. With centres at y 184 and 896,
            ' the top bar spans about −0.5 to 368.5 and the bottom bar 711.5 to 1080.5.
            barShape.Content.ShapeType = ShapeType.Rectangle
            barShape.Content.Width = 1920
            barShape.Content.Height = 369
            barShape.Content.FillColor = Colors.Black
            barShape.Content.FillOpacity = 0.0
            ' CenterPosition is set to the same point as Position.
            barShape.Content.CenterPosition = barShape.Position ' 中心座標をシンクロ

            projectData.Clips.Add(barShape)
        Next

        ' 4. UI全体を再構築
        RebuildTrackUI()
    End Sub

    ''' <summary>
    ''' クリップを再生カーソル位置（splitTime を渡せばその時刻）で実際に分割する処理を行う
    ''' </summary>
    ''' <param name="item"></param>
    Private Function PerformSplit(item As TimelineClipBase, Optional splitTime As Double? = Nothing) As Boolean
        ' This uses the same 0.001 second margin as the menu items, so a split never makes a clip
        ' of about zero length at either edge.
        ' ロックされたトラックのクリップは分割しない（Alt+C など選択を通らない分割も含む）
        If item Is Nothing OrElse GetClipTrack(item).IsLocked Then Return False
        ' The split time is splitTime when one is given, otherwise the playhead time.
        Dim t As Double = If(splitTime, currentPlayheadTime)

        ' 分割位置がクリップ内部（0.001秒の許容誤差より内側）にあるかチェック
        If t <= item.StartTime + 0.001 OrElse
           t >= item.StartTime + item.Duration - 0.001 Then
            ' Example: a clip at 10 s lasting 6 s accepts t only strictly between 10.001 and
            ' 15.999.
            Return False ' 境界線上またはクリップの外側なら分割不可
        End If

        ' クリップの複製
        Dim newClip As TimelineClipBase = CloneClip(item)
        If newClip Is Nothing Then Return False

        ' 1. 分割位置までの長さを計算し、前半部分の長さを切り詰める
        Dim splitOffset = t - item.StartTime

        ' 先に分割前の長さを保管してから切り詰める
        Dim fullDuration = item.Duration
        ' The full length is saved before trimming, and the first half keeps its start. Example:
        ' start 10, duration 6 and t 12.5 give a first half of 2.5 s, a second half at 12.5
        ' lasting 3.5 s, and a source start 2.5 s later.
        item.Duration = SnapToFrame(splitOffset)

        ' 2. 後半部分の複製クリップの情報をセット
        newClip.StartTime = SnapToFrame(t)
        newClip.Duration = SnapToFrame(fullDuration - splitOffset)

        ' 3. メディア読み取り開始位置（SourceStartTime）をオフセット加算
        If TypeOf newClip Is VideoClip Then
            ' The second half reads its media from the first half's source start plus the offset,
            ' so its content carries on where the first half stops.
            DirectCast(newClip, VideoClip).SourceStartTime = SnapToFrame(DirectCast(item, VideoClip).SourceStartTime + splitOffset)

            ' 実行中のメモリハンドルを紐付ける
            If activeClipHandles.ContainsKey(DirectCast(item, VideoClip)) Then
                ' Both halves are keyed to the same handle value, so either half can be looked up
                ' in activeClipHandles.
                activeClipHandles(DirectCast(newClip, VideoClip)) = activeClipHandles(DirectCast(item, VideoClip))
            End If
        ElseIf TypeOf newClip Is AudioClip Then
            DirectCast(newClip, AudioClip).SourceStartTime = SnapToFrame(DirectCast(item, AudioClip).SourceStartTime + splitOffset)
        End If

        ' 4. プロジェクトデータへ反映して選択する
        newClip.ClipID = GetNextAvailableClipID()
        projectData.Clips.Add(newClip)
        ' SelectClip with False leaves the new second half selected in place of the old selection.
        SelectClip(newClip, False)
        btnSaveProject.IsEnabled = True

        Return True
    End Function

    Public Sub TogglePlayback()

        ' TogglePlayback and startPlayback reuse the button handlers, passing Nothing for the
        ' sender and the event arguments.
        btnPlayback_Click(Nothing, Nothing)
    End Sub

    Public Sub startPlayback()
        btnstartPlayback_Click(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' 再生カーソルを指定のフレーム数だけ移動します
    ''' </summary>
    Public Sub MovePlayheadFrames(ByVal frameCount As Integer)
        ' タイムラインのフレームレートが未設定なら何もしない
        If Me.timelineFrameRate <= 0 Then Return

        ' 秒数に変換
        Dim deltaTime As Double = frameCount / Me.timelineFrameRate
        ' A frame rate of 0 or less has already returned before the division. Example: at 30 fps,
        ' frameCount −5 moves the playhead by −0.1667 s; a result below 0 is clamped to 0 and then
        ' snapped.
        Dim newTime As Double = Me.currentPlayheadTime + deltaTime

        ' 0未満は制限
        If newTime < 0 Then newTime = 0

        ' 秒数が移動した後のフレームに確実に吸着
        Me.currentPlayheadTime = SnapToFrame(newTime)

        ' UI上の再生ヘッドの位置更新と同期
        UpdatePlayheadVisualPosition()

        ' 移動発生時に再描画を要求
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' 最初のクリップへジャンプ
    ''' </summary>
    Public Sub JumpToFirstClip()
        ' This jump looks at every video clip sorted by start time, not at the active track's
        ' clips as the other jumps do.
        Dim allVideos As List(Of TimelineClipBase) = projectData.Clips.OfType(Of VideoClip) _
                                                 .OrderBy(Function(c) c.StartTime) _
                                                 .Cast(Of TimelineClipBase)() _
                                                 .ToList()
        If allVideos.Count > 0 Then
            MovePlayheadToClip(allVideos.First())
        End If
    End Sub

    ''' <summary>
    ''' 最後のクリップへジャンプ
    ''' </summary>
    Public Sub JumpToLastClip()
        ' The last element of GetClipsOfActiveTrack is taken in the order that call returns.
        Dim targetTrackClips = GetClipsOfActiveTrack()
        If targetTrackClips.Count > 0 Then
            MovePlayheadToClip(targetTrackClips.Last())
        End If
    End Sub

    ''' <summary>
    ''' 前のクリップへジャンプ
    ''' </summary>
    Public Sub JumpToPreviousClip()
        Dim targetTrackClips = GetClipsOfActiveTrack()
        ' The 0.001 s margin stops a clip that starts right at the playhead from being chosen
        ' again, so repeated presses keep stepping back.
        Dim prevClip = targetTrackClips.LastOrDefault(Function(c) c.StartTime < (Me.currentPlayheadTime - 0.001))
        If prevClip IsNot Nothing Then
            MovePlayheadToClip(prevClip)
        End If
    End Sub

    ''' <summary>
    ''' 次のクリップへジャンプ
    ''' </summary>
    Public Sub JumpToNextClip()
        Dim targetTrackClips = GetClipsOfActiveTrack()
        ' The same 0.001 s margin skips a clip that starts right at the playhead, so the jump
        ' always lands on a later start.
        Dim nextClip = targetTrackClips.FirstOrDefault(Function(c) c.StartTime > (Me.currentPlayheadTime + 0.001))
        If nextClip IsNot Nothing Then
            MovePlayheadToClip(nextClip)
        End If
    End Sub
#End Region


End Class
End Namespace
