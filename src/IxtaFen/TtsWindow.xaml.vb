' Edits the spoken text and voice settings for text clips and previews them with the Windows
' speech synthesizer. It writes each clip's audio into the track folder as {clipId}Yomiage.mp3,
' next to a {clipId}Yomiage.txt copy of the text. In single mode the window works on one owner
' clip; in bulk mode it applies the current voice, pitch and rate to every text clip on
' TargetTrack. Preview and saving both configure a synthesizer from the same controls, and saving
' goes through onseisave, which synthesizes to a WAV, converts it with ffmpeg and deletes the WAV.
' After saving, the owning EditorWindow's timeline audio is resynced and its project save button
' is enabled.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Text ' ShiftJIS用
Imports NAudio.Wave
Imports Microsoft.Win32
Imports System.Threading

Namespace IxtaFen
''' <summary>
''' The mode is fixed by the constructor, and saves and bulk actions only reach the timeline when
''' the owner is an EditorWindow.
''' </summary>
Public Class TtsWindow
    ''' <summary>
    ''' Text object of the owner clip, set only in single mode, so the editor-text button and the
    ''' fallback text do nothing in bulk mode.
    ''' </summary>
    Private _sourceTextObject As TextObject
    ' プロジェクト保存対応のための定義
    Private _trackFolderPath As String
    ''' <summary>
    ''' Names this clip's files in single mode, while bulk generation uses each clip's own ClipID
    ''' instead.
    ''' </summary>
    Private _clipId As Integer
    ''' <summary>
    ''' Clip whose TTS settings are read on load and written on save; it is Nothing in bulk mode,
    ''' which skips both.
    ''' </summary>
    Private _ownerClip As TextClip

    ' バルクモードかどうかを記録
    Private _isBulkMode As Boolean = False
    ''' <summary>
    ''' Track whose text clips the bulk controls change; chkYomiageAllClips matches it by reference
    ''' and ButtonBulkGenerate matches it by its index in Tracks.
    ''' </summary>
    Public Property TargetTrack As TrackInfo
    ''' <summary>
    ''' Created on the first preview, reused for later previews and released in OnClosed.
    ''' </summary>
    Private _mediaPlayer As Windows.Media.Playback.MediaPlayer

    ''' <summary>
    ''' In bulk mode targetClip is not read and may be Nothing. TargetTrack must be set before
    ''' ButtonBulkGenerate or chkYomiageAllClips do anything.
    ''' </summary>
    Public Sub New(targetClip As TextClip, trackFolderPath As String, clipId As Integer, Optional isBulk As Boolean = False)
        InitializeComponent()
        _isBulkMode = isBulk
        If Not isBulk Then
            ' 単一編集モードの場合のみセット
            _ownerClip = targetClip
            ' targetClip must not be Nothing in single mode, since its Content is read here.
            _sourceTextObject = targetClip.Content
        End If
        _trackFolderPath = trackFolderPath
        _clipId = clipId

        ' フォルダがない場合は作成
        Try
            ' A failure is only reported, so the window still opens and later writes into the
            ' folder raise their own errors.
            If Not Directory.Exists(_trackFolderPath) Then Directory.CreateDirectory(_trackFolderPath)
        Catch ex As Exception
            MessageBox.Show("フォルダ作成エラー: " & ex.Message)
        End Try

        ' イベント登録
        AddHandler Me.Loaded, AddressOf TtsWindow_Loaded
        ' Lets the user drag the window by clicking anywhere on it.
        AddHandler Me.MouseLeftButtonDown, AddressOf TtsWindow_MouseLeftButtonDown
        ' 明示的な Click 登録
        AddHandler btnCancel.Click, Sub() Me.Close()
    End Sub

    Private Sub TtsWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' ★値の読み込み
            If _ownerClip IsNot Nothing Then
                ' Pitch and rate are restored before voices are listed; in bulk mode the sliders
                ' keep their initial values.
                TrackBarPitch.Value = _ownerClip.TtsPitch
                TrackBarRate.Value = _ownerClip.TtsTempo
            End If

            ' Every installed voice is listed, and a stored TtsVoiceIndex points into this list's
            ' order, so if the installed voices change, the same index can pick a different voice.
            Dim voices = Windows.Media.SpeechSynthesis.SpeechSynthesizer.AllVoices
            cmbOnsei.ItemsSource = voices
            cmbOnsei.DisplayMemberPath = "DisplayName"

            ' モードによる表示制御と初期値の読み込み
            If _isBulkMode Then
                ' Bulk mode starts with the first voice and hides the single-clip text controls.
                cmbOnsei.SelectedIndex = 0
                TextBoxYomiage.Visibility = Visibility.Collapsed
                ButtonGetEditorText.Visibility = Visibility.Collapsed
                ButtonSave.Visibility = Visibility.Hidden
                ButtonBulkGenerate.Visibility = Visibility.Visible
                chkYomiageAllClips.Visibility = Visibility.Visible
                ' The text box is hidden, but ButtonRead still reads it, so a preview in bulk mode
                ' speaks this sample.
                TextBoxYomiage.Text = "さんぷるおんせいをさいせいします" ' ★サンプルテキスト
            ElseIf _ownerClip IsNot Nothing Then
                ' 通常モード：声選択
                cmbOnsei.SelectedIndex = _ownerClip.TtsVoiceIndex

                ' テキストの読み込み
                Dim yomiageTextPath = Path.Combine(_trackFolderPath, $"{_clipId}Yomiage.txt")
                ' A saved Yomiage.txt wins over the clip's own text, so a tuned reading survives
                ' reopening the window.
                If File.Exists(yomiageTextPath) Then
                    TextBoxYomiage.Text = File.ReadAllText(yomiageTextPath, Encoding.UTF8)
                    LabelStatus.Text = "保存済みの調整用テキストを読み込みました。"
                Else
                    TextBoxYomiage.Text = If(_sourceTextObject IsNot Nothing, _sourceTextObject.Text, "")
                End If
            End If
        Catch ex As Exception
            LabelStatus.Text = "初期読込エラー: " & ex.Message
        End Try
    End Sub

    Private Sub TtsWindow_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove throws when the left button is no longer down, so that exception is ignored.
        Try : Me.DragMove() : Catch : End Try
    End Sub

    Private Sub ButtonGetEditorText_Click(sender As Object, e As RoutedEventArgs) Handles ButtonGetEditorText.Click
        ' This replaces any tuned reading with the clip's displayed text; nothing reaches disk
        ' until ButtonSave.
        If _sourceTextObject IsNot Nothing Then
            TextBoxYomiage.Text = _sourceTextObject.Text
            LabelStatus.Text = "エディタのテキストで上書きしました。"
        End If
    End Sub

    Private Sub ButtonRead_Click(sender As Object, e As RoutedEventArgs) Handles ButtonRead.Click
        Try
            Dim text = TextBoxYomiage.Text
            ' Blank text is ignored without a message.
            If String.IsNullOrWhiteSpace(text) Then Exit Sub

            If _mediaPlayer IsNot Nothing Then
                ' Stops the previous preview before a new one starts.
                _mediaPlayer.Pause()
            End If

            Using synthesizer As New Windows.Media.SpeechSynthesis.SpeechSynthesizer()
                Dim selectedVoice = TryCast(cmbOnsei.SelectedItem, Windows.Media.SpeechSynthesis.VoiceInformation)
                If selectedVoice IsNot Nothing Then synthesizer.Voice = selectedVoice
                ' Slider values map as 1 + value/10, so rate 5 gives SpeakingRate 1.5, pitch -3
                ' gives AudioPitch 0.7, and 0 keeps the voice's normal speed and pitch; onseisave
                ' uses the same mapping, so the saved file matches the preview.
                synthesizer.Options.SpeakingRate = 1.0 + (TrackBarRate.Value / 10.0)
                synthesizer.Options.AudioPitch = 1.0 + (TrackBarPitch.Value / 10.0)

                Dim synthOp = synthesizer.SynthesizeTextToStreamAsync(text)
                ' Polls the WinRT operation on the UI thread, so the window stays unresponsive
                ' until synthesis completes, fails or is cancelled; GetResults then returns the
                ' stream or throws the failure.
                While synthOp.Status = Windows.Foundation.AsyncStatus.Started
                    System.Threading.Thread.Sleep(1)
                End While
                Dim stream = synthOp.GetResults()

                If _mediaPlayer Is Nothing Then
                    _mediaPlayer = New Windows.Media.Playback.MediaPlayer()
                End If

                Dim contentType = stream.ContentType

                ' The player gets the synthesized stream with the content type that the
                ' synthesizer reports.
                _mediaPlayer.Source = Windows.Media.Core.MediaSource.CreateFromStream(stream, contentType)
                _mediaPlayer.Play()
            End Using
        Catch ex As Exception
            MessageBox.Show("再生エラー: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonStop_Click(sender As Object, e As RoutedEventArgs) Handles ButtonStop.Click
        If _mediaPlayer IsNot Nothing Then _mediaPlayer.Pause()
    End Sub

    ' ★テキスト保存処理 (主にプロジェクト保存を担う)
    Private Sub ButtonSave_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSave.Click
        Dim textToSave = TextBoxYomiage.Text
        If String.IsNullOrWhiteSpace(textToSave) Then
            MessageBox.Show("テキストを入力してください")
            Exit Sub
        End If

        Try
            ' Every per-clip file shares the "{clipId}Yomiage" name, e.g. clip 7 gives
            ' 7Yomiage.txt, .mp3 and .wav. Loaded and ButtonBulkGenerate rely on this name.
            Dim baseFileName As String = $"{_clipId}Yomiage"
            Dim finalMp3Path As String = Path.Combine(_trackFolderPath, baseFileName & ".mp3")
            Dim finalTextPath As String = Path.Combine(_trackFolderPath, baseFileName & ".txt")
            Dim tempWavPath As String = Path.Combine(_trackFolderPath, baseFileName & ".wav")

            ' 1. テキストの保存
            File.WriteAllText(finalTextPath, textToSave, Encoding.UTF8)

            ' Text is written before the audio, so if synthesis or conversion throws, the tuned
            ' text stays on disk while the clip model below stays unchanged.
            onseisave(tempWavPath, finalMp3Path, textToSave)

            ' Model fields are updated only after the MP3 has been produced.
            If _ownerClip IsNot Nothing Then
                _ownerClip.HasYomiageFile = True
                _ownerClip.YomiageText = textToSave

                ' 設定値をデータモデルに保存
                _ownerClip.TtsPitch = CInt(TrackBarPitch.Value)
                _ownerClip.TtsTempo = CInt(TrackBarRate.Value)
                ' Stores the position in the voice list rather than the voice itself, and Loaded
                ' restores it by that index.
                _ownerClip.TtsVoiceIndex = cmbOnsei.SelectedIndex

                ' EditorWindow を取得して、設定パネルの読み上げテキストを更新
                Dim editor As EditorWindow = TryCast(Window.GetWindow(Me).Owner, EditorWindow)

                If editor IsNot Nothing Then
                    editor.settingsPanel.txtYomiage.Text = textToSave
                    ' 新しい MP3 を再生エンジンに反映し、未保存状態にする
                    editor._timelineControl.SyncInternalAudio(_ownerClip)
                    ' Marks the project as having unsaved changes.
                    editor._timelineControl.btnSaveProject.IsEnabled = True
                End If
            End If

            LabelStatus.Text = "保存完了しました。"

        Catch ex As Exception
            MessageBox.Show("保存エラー: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' 音声合成・保存ロジックを実行する共有関数
    ''' </summary>
    Private Sub onseisave(wavPath As String, mp3Path As String, text As String)
        Try
            ' 1. 音声合成 (WinRT TTS)
            Using synthesizer As New Windows.Media.SpeechSynthesis.SpeechSynthesizer()
                Dim selectedVoice = TryCast(cmbOnsei.SelectedItem, Windows.Media.SpeechSynthesis.VoiceInformation)
                If selectedVoice IsNot Nothing Then synthesizer.Voice = selectedVoice
                synthesizer.Options.SpeakingRate = 1.0 + (TrackBarRate.Value / 10.0)
                synthesizer.Options.AudioPitch = 1.0 + (TrackBarPitch.Value / 10.0)

                Dim synthOp = synthesizer.SynthesizeTextToStreamAsync(text)
                While synthOp.Status = Windows.Foundation.AsyncStatus.Started
                    System.Threading.Thread.Sleep(1)
                End While
                Dim stream = synthOp.GetResults()

                ' Stream から Wav ファイルへの保存処理
                Dim streamSize As UInteger = CUInt(stream.Size)
                Dim dataReader As New Windows.Storage.Streams.DataReader(stream)
                ' Uses the same polling as synthesis, so ReadBytes only runs after the bytes are
                ' loaded.
                Dim loadOp = dataReader.LoadAsync(streamSize)
                While loadOp.Status = Windows.Foundation.AsyncStatus.Started
                    System.Threading.Thread.Sleep(1)
                End While
                ' An upper bound of streamSize - 1 gives an array of exactly streamSize bytes, and
                ' a zero-length stream gives an empty array.
                Dim buffer(CInt(streamSize) - 1) As Byte
                dataReader.ReadBytes(buffer)
                ' The synthesizer's audio is written unchanged and serves as ffmpeg's input.
                File.WriteAllBytes(wavPath, buffer)

                dataReader.Dispose()
            End Using

            ' 2. FFmpeg呼び出し (WAV -> MP3変換)
            Dim processInfo As New ProcessStartInfo("ffmpeg.exe", $"-y -i ""{wavPath}"" -ac 2 ""{mp3Path}""")
            processInfo.CreateNoWindow = True : processInfo.UseShellExecute = False
            Using proc As Process = Process.Start(processInfo)
                ' Blocks until conversion ends, so the MP3 is complete before callers resync clip
                ' audio.
                proc.WaitForExit()
                ' 変換に失敗したら WAV を残し、呼び出し元に失敗として返す
                If proc.ExitCode <> 0 Then Throw New Exception($"ffmpeg の変換に失敗しました (終了コード {proc.ExitCode})")
            End Using

            ' WAVファイルを消して完成
            If File.Exists(wavPath) Then File.Delete(wavPath)

        Catch ex As Exception
            ' Every failure is rethrown with one prefix so that callers show a single message;
            ' only the message text of the original exception is kept.
            Throw New Exception("音声生成失敗: " & ex.Message)
        End Try
    End Sub


    Private Sub ButtonSavePreset_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSavePreset.Click
        Try
            ' Presets default to a setting folder beside the executable, which is created on
            ' demand.
            Dim settingDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "setting")
            If Not Directory.Exists(settingDir) Then Directory.CreateDirectory(settingDir)
            ' The default name encodes the values, so pitch 3 and rate -2 give P3_T-2.pat.
            Dim defaultFileName = $"P{CInt(TrackBarPitch.Value)}_T{CInt(TrackBarRate.Value)}.pat"
            Dim sfd As New Microsoft.Win32.SaveFileDialog With {
                .Filter = "設定ファイル (*.pat)|*.pat",
                .InitialDirectory = settingDir,
                .FileName = defaultFileName
            }
            If sfd.ShowDialog() = True Then
                ' Writes one key=value pair per line, which is the format ButtonLoadPreset parses.
                File.WriteAllLines(sfd.FileName, New String() {
                    $"pitch={CInt(TrackBarPitch.Value)}",
                    $"rate={CInt(TrackBarRate.Value)}"
                })
                LabelStatus.Text = "ボイス設定を保存しました。"
            End If
        Catch ex As Exception
            MessageBox.Show("設定保存エラー: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonLoadPreset_Click(sender As Object, e As RoutedEventArgs) Handles ButtonLoadPreset.Click
        Try
            Dim settingDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "setting")
            Dim ofd As New OpenFileDialog With {
                .Filter = "設定ファイル (*.pat)|*.pat",
                .InitialDirectory = settingDir
            }
            If ofd.ShowDialog() = True Then
                Dim lines = File.ReadAllLines(ofd.FileName)
                For Each line In lines
                    ' A line without exactly one '=' or with a non-integer value is skipped, so
                    ' pitch=abc leaves the pitch slider unchanged; keys are trimmed and
                    ' case-insensitive, and unknown keys are ignored.
                    Dim parts = line.Split("="c)
                    If parts.Length = 2 Then
                        Dim key = parts(0).Trim().ToLower()
                        Dim value As Integer
                        If Integer.TryParse(parts(1).Trim(), value) Then
                            If key = "pitch" Then TrackBarPitch.Value = value
                            If key = "rate" Then TrackBarRate.Value = value
                        End If
                    End If
                Next
                ' Reported even when no line matched.
                LabelStatus.Text = "ボイス設定を読み込みました。"
            End If
        Catch ex As Exception
            MessageBox.Show("設定読込エラー: " & ex.Message)
        End Try
    End Sub

    Private Sub chkYomiageAllClips_Click(sender As Object, e As RoutedEventArgs) Handles chkYomiageAllClips.Click
        If TargetTrack Is Nothing Then Return

        Dim ew = TryCast(Me.Owner, EditorWindow)
        If ew Is Nothing Then Return

        ' An indeterminate check box counts as off.
        Dim isChecked As Boolean = chkYomiageAllClips.IsChecked.GetValueOrDefault()

        ' 1. データモデルの更新
        For Each clip As TimelineClipBase In ew._timelineControl.ProjectClips
            If TypeOf clip Is TextClip Then
                Dim tc = DirectCast(clip, TextClip)
                ' Compares by reference against the track object stored at the clip's index.
                If ew._timelineControl.Tracks(tc.TrackIndex) Is TargetTrack Then
                    tc.IsYomiageEnabled = isChecked
                    ' Each clip's playback is resynced as soon as its flag changes.
                    ew._timelineControl.SyncInternalAudio(tc)
                End If
            End If
        Next

        ' 2. UIとプレビューの更新
        LabelStatus.Text = If(isChecked, "全クリップの再生設定をオンにしました", "全クリップの再生設定をオフにしました")
        ew._timelineControl.btnSaveProject.IsEnabled = True
        ' The preview is redrawn once, after all matching clips have changed.
        ew._timelineControl.RefreshPreview()
    End Sub

    Private Sub ButtonBulkGenerate_Click(sender As Object, e As RoutedEventArgs) Handles ButtonBulkGenerate.Click
        If TargetTrack Is Nothing OrElse String.IsNullOrEmpty(_trackFolderPath) Then Return

        Dim ew = TryCast(Me.Owner, EditorWindow)
        If ew Is Nothing Then Return

        ' The current controls become the settings of every text clip on the target track.
        Dim currentVoiceIndex As Integer = cmbOnsei.SelectedIndex
        Dim currentPitch As Integer = CInt(TrackBarPitch.Value)
        Dim currentRate As Integer = CInt(TrackBarRate.Value)

        ' Clips store a track index, so the target is matched by position; if TargetTrack is not
        ' in Tracks, IndexOf gives -1.
        Dim targetTrackIndex As Integer = ew._timelineControl.Tracks.IndexOf(TargetTrack)
        Dim updatedCount As Integer = 0

        ' 1. データモデルとオーディオエンジンの同期と、ファイル生成/保存
        ' 途中のクリップで失敗したら、そこで止めて知らせる (それまでに生成したクリップはそのまま)
        Try
            For Each clip As TimelineClipBase In ew._timelineControl.ProjectClips
                If TypeOf clip Is TextClip Then
                    Dim textClip As TextClip = DirectCast(clip, TextClip)

                    If textClip.TrackIndex = targetTrackIndex Then

                        ' 設定値の更新
                        textClip.TtsVoiceIndex = currentVoiceIndex
                        textClip.TtsPitch = currentPitch
                        textClip.TtsTempo = currentRate

                        ' --- 音声ファイル生成/保存の実行 ---
                        Dim textToSave As String = ""
                        Dim yomiageTextPath As String = Path.Combine(_trackFolderPath, $"{textClip.ClipID}Yomiage.txt")
                        ' Uses the same priority as Loaded: saved tuned text first, otherwise the
                        ' clip's own text.
                        If File.Exists(yomiageTextPath) Then
                            textToSave = File.ReadAllText(yomiageTextPath, Encoding.UTF8)
                        Else
                            textToSave = textClip.Content.Text
                        End If

                        ' Clips with empty text get no audio and are not counted.
                        If Not String.IsNullOrEmpty(textToSave) Then
                            Dim finalMp3Path As String = Path.Combine(_trackFolderPath, $"{textClip.ClipID}Yomiage.mp3")
                            Dim tempWavPath As String = Path.Combine(_trackFolderPath, $"{textClip.ClipID}Yomiage.wav")

                            ' Rewriting the text gives clips that had no Yomiage.txt one, so
                            ' opening them later loads it.
                            File.WriteAllText(yomiageTextPath, textToSave, Encoding.UTF8)

                            ' Each clip runs synthesis and conversion in turn on the UI thread.
                            onseisave(tempWavPath, finalMp3Path, textToSave)

                            ' 4. MP3変換後の処理
                            textClip.HasYomiageFile = True
                            textClip.YomiageText = textToSave
                            ew._timelineControl.SyncInternalAudio(textClip)
                            updatedCount += 1
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An error stops the loop, and clips processed before it keep their new files and
            ' flags.
            MessageBox.Show("一括生成エラー: " & ex.Message)
        End Try

        ' 5. UI更新とプレビューの再描画
        LabelStatus.Text = $"{updatedCount} 個の音声ファイルを一括生成しました。"
        ew._timelineControl.btnSaveProject.IsEnabled = True
        ew._timelineControl.RefreshPreview()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)

        ' ウィンドウが閉じられたら、再生を停止してリソースを解放
        If _mediaPlayer IsNot Nothing Then
            ' Pausing before Dispose ends playback with the window, and clearing the field leaves
            ' ButtonRead or ButtonStop no way to reach the disposed player.
            _mediaPlayer.Pause()
            _mediaPlayer.Dispose()
            _mediaPlayer = Nothing
        End If
    End Sub

End Class
End Namespace
