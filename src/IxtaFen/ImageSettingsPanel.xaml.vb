' Edits the clip given as DataContext: its position, rotation, opacity, size, crop margins and,
' for video, its volume. Each change is written straight into the clip and raises RenderRequested.
' DataContextChanged stores the clip, and UpdateUI copies its values into the controls while
' _isInternalChange is set, so the change handlers fired by that copying return without writing
' back. The two crop range sliders are built in code and watched through dependency-property
' descriptors; those hooks are dropped on Unloaded and re-added on Loaded. Crop limits, the aspect
' ratio and the resets all use _baseWidth/_baseHeight, which UpdateUI takes from a matching asset
' in Assets or else from the clip's own size.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace IxtaFen
    Public Class ImageSettingsPanel

        ''' <summary>
        ''' Raised after each user edit that changes the clip; it carries no details, so a listener
        ''' must read the clip itself.
        ''' </summary>
        Public Event RenderRequested As EventHandler

        ' フィールドとプロパティ
        Private _targetClip As VisualClip


        ''' <summary>
        ''' Searched by file path in UpdateUI; when it is Nothing or has no match, the size text and
        ''' preview image are left untouched and the base size falls back to the clip's size.
        ''' </summary>
        Public Property Assets As ObservableCollection(Of MediaAsset)
        ''' <summary>
        ''' True while the panel sets control values itself; every change handler checks it first
        ''' and returns, which prevents write-back loops.
        ''' </summary>
        Private _isInternalChange As Boolean = False

        ''' <summary>
        ''' Used as the crop maximum, the aspect-ratio source and the reset target. UpdateUI leaves
        ''' them at 0 for a clip that is neither an image nor a video, which is why the aspect-ratio
        ''' blocks test for a value above zero before dividing.
        ''' </summary>
        Private _baseWidth As Double = 1.0
        Private _baseHeight As Double = 1.0

        ''' <summary>
        ''' Start is the number of pixels cut from the low side; End is the base size minus the
        ''' pixels cut from the high side.
        ''' </summary>
        Private RsX As RangeSlider
        Private RsY As RangeSlider


        Public Sub New()
            ' 初期化処理内でRsXとRsYの初期化が行われる前に、UserControlコンストラクタによるデータバインディングが発生する可能性がある。
            ' XAMLで定義した場合、InitializeComponentがバインディングよりも先に動くため、コントロールの生成順序に注意が必要だがここではCodeBehindで生成している。
            ' しかし、RsContainerX.Childへの代入前にDataContextが変更されるとUpdateUIでNullReferenceになる可能性がある
            ' 安全のため、DataContextChangedイベントだけでなく、InitializeComponentの前に登録する
            InitializeComponent()
            RsX = New RangeSlider()
            RsY = New RangeSlider()

            ' プログラムで生成したコントロールをコレクションに追加
            RsContainerX.Child = RsX
            RsContainerY.Child = RsY

            ' x:Nameの代わりに動的に名前を登録
            Me.RegisterName("RsCropX", RsX)
            ' Registering the names lets lookups in this control's namescope, such as FindName or
            ' ElementName bindings, reach the code-built sliders.
            Me.RegisterName("RsCropY", RsY)

            ' Watching Start/End through descriptors catches every change to them, from dragging
            ' or from code, and sends it to Rs_ValueChanged.
            Dim startProp = DependencyPropertyDescriptor.FromProperty(RangeSlider.StartProperty, GetType(RangeSlider))
            Dim endProp = DependencyPropertyDescriptor.FromProperty(RangeSlider.EndProperty, GetType(RangeSlider))

            startProp.AddValueChanged(RsX, AddressOf Rs_ValueChanged)
            endProp.AddValueChanged(RsX, AddressOf Rs_ValueChanged)
            startProp.AddValueChanged(RsY, AddressOf Rs_ValueChanged)
            endProp.AddValueChanged(RsY, AddressOf Rs_ValueChanged)
        End Sub

        ' 記述子の監視は共有の表に RsX/RsY とこのパネルを掴んだまま残るので、画面から外れたら外し、戻ったら付け直す
        Private Sub UserControl_LoadedUnloaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded, Me.Unloaded
            ' Both hooks are removed first on every Loaded and Unloaded, so each slider never
            ' holds more than one hook per property. Without this, the first Loaded would double
            ' the hooks added in the constructor.
            Dim startProp = DependencyPropertyDescriptor.FromProperty(RangeSlider.StartProperty, GetType(RangeSlider))
            Dim endProp = DependencyPropertyDescriptor.FromProperty(RangeSlider.EndProperty, GetType(RangeSlider))
            For Each rs In {RsX, RsY}
                startProp.RemoveValueChanged(rs, AddressOf Rs_ValueChanged)
                endProp.RemoveValueChanged(rs, AddressOf Rs_ValueChanged)
                ' Only Loaded re-adds the hooks; Unloaded leaves both sliders unwatched.
                If e.RoutedEvent Is LoadedEvent Then
                    startProp.AddValueChanged(rs, AddressOf Rs_ValueChanged)
                    endProp.AddValueChanged(rs, AddressOf Rs_ValueChanged)
                End If
            Next
        End Sub

        Private Sub UserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' A DataContext that is not a VisualClip sets this to Nothing. UpdateUI then returns
            ' at once and leaves the previous values on screen, while every handler ignores input.
            _targetClip = TryCast(e.NewValue, VisualClip)
            UpdateUI()
        End Sub
        ' 音量スライダーの変更
        Private Sub SldVolume_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldVolume.ValueChanged
            ' For example, a slider value of 150 stores Volume 1.5.
            If _isInternalChange OrElse _targetClip Is Nothing Then Return
            If TypeOf _targetClip Is VideoClip Then
                ' The 0–200 % slider value is stored as a gain (100 % = 1.0). Image clips hide
                ' this section and ignore it.
                CType(_targetClip, VideoClip).Volume = e.NewValue / 100.0
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' 現在のtargetClipの状態をコントロールに反映します。
        ''' </summary>
        Public Sub UpdateUI()
            If _targetClip Is Nothing Then Return

            ' Every assignment below fires ValueChanged handlers or the descriptor hooks; the flag
            ' makes them return, so loading a clip neither writes values back nor raises
            ' RenderRequested.
            _isInternalChange = True
            Try
                Dim targetPath As String = ""
                Dim currentOriginalWidth As Double = 0.0
                Dim currentOriginalHeight As Double = 0.0

                ' An image clip's size is read from its Content, a video clip's from the clip
                ' itself; the volume section is shown only for video.
                If TypeOf _targetClip Is ImageClip Then
                    Dim imgClip As ImageClip = CType(_targetClip, ImageClip)
                    targetPath = imgClip.Content.OriginalFilePath
                    currentOriginalWidth = imgClip.Content.Width
                    currentOriginalHeight = imgClip.Content.Height

                    PanelVolumeSection.Visibility = Visibility.Collapsed
                ElseIf TypeOf _targetClip Is VideoClip Then
                    Dim vidClip As VideoClip = CType(_targetClip, VideoClip)
                    targetPath = vidClip.OriginalFilePath
                    currentOriginalWidth = vidClip.Width
                    currentOriginalHeight = vidClip.Height

                    PanelVolumeSection.Visibility = Visibility.Visible
                    ' A gain of 0.75 shows as 75 on the slider.
                    SldVolume.Value = vidClip.Volume * 100.0
                End If

                ' 一致するアセットがなければクリップ自身のサイズを基準にする（ギズモのクロップ上限と同じ）
                _baseWidth = currentOriginalWidth
                _baseHeight = currentOriginalHeight
                ' アセットをパス起因で検索し、サムネイルを表示する
                If Me.Assets IsNot Nothing AndAlso Not String.IsNullOrEmpty(targetPath) Then
                    ' The match is an exact string comparison on FilePath; if several assets share
                    ' a path, the first one wins.
                    Dim matchAsset = Me.Assets.FirstOrDefault(Function(a) a.FilePath = targetPath)
                    If matchAsset IsNot Nothing Then
                        txtOriginalSize.Text = $"{matchAsset.OriginalWidth} x {matchAsset.OriginalHeight}"
                        imgPreview.Source = matchAsset.ThumbnailImage
                        ' A matching asset's original size replaces the clip's own size as the base
                        ' for crop ranges, aspect ratio and resets.
                        _baseWidth = matchAsset.OriginalWidth
                        _baseHeight = matchAsset.OriginalHeight
                    End If
                End If

                ' 以降、通常のUI更新
                RsX.Minimum = 0
                ' Example: base width 1920, CropLeft 100, CropRight 220 gives a range of 0–1920
                ' with Start 100 and End 1700, and the text boxes show "100" and "1700".
                RsX.Maximum = _baseWidth
                RsX.Start = _targetClip.CropLeft
                RsX.End = _baseWidth - _targetClip.CropRight
                RsY.Minimum = 0
                RsY.Maximum = _baseHeight
                RsY.Start = _targetClip.CropTop
                RsY.End = _baseHeight - _targetClip.CropBottom

                ' F0 rounds only the displayed text; the model keeps any fractional margins.
                TxtCropStartX.Text = _targetClip.CropLeft.ToString("F0")
                TxtCropEndX.Text = (_baseWidth - _targetClip.CropRight).ToString("F0")
                TxtCropStartY.Text = _targetClip.CropTop.ToString("F0")
                TxtCropEndY.Text = (_baseHeight - _targetClip.CropBottom).ToString("F0")

                SldX.Value = _targetClip.Position.X
                SldY.Value = _targetClip.Position.Y
                SldRotation.Value = _targetClip.Rotation
                ' Opacity is stored as 0–1, but the slider shows transparency as a percentage: an
                ' opacity of 0.8 shows as 20.
                SldOpacity.Value = (1.0 - _targetClip.Opacity) * 100

                ' The size sliders show the clip's current size, not the base size, so a resized
                ' clip keeps its size; the base is used only for the ratio and the resets.
                SldWidth.Value = currentOriginalWidth
                SldHeight.Value = currentOriginalHeight

            Catch ex As Exception
                ' Any exception while filling the controls is shown in a message box. The flag is
                ' still cleared afterwards, because its reset comes after the Try block.
                MessageBox.Show($"UI更新エラー: {ex.Message}")
            End Try

            ' This runs while the flag is still set; it only writes text, so no handler reacts to
            ' it.
            UpdateLeftTopDisplay()
            _isInternalChange = False
        End Sub
        ''' <summary>
        ''' Converts the two ranges back into four margins, measured from each edge: with base width
        ''' 1920 and End 1700, CropRight becomes 220. Each Start or End change triggers a render, so
        ''' a drag renders at every step.
        ''' </summary>
        Private Sub Rs_ValueChanged(sender As Object, e As EventArgs)
            If _isInternalChange OrElse _targetClip Is Nothing Then Return

            ' モデルにも反映
            _targetClip.CropLeft = RsX.Start
            _targetClip.CropRight = _baseWidth - RsX.End
            _targetClip.CropTop = RsY.Start
            _targetClip.CropBottom = _baseHeight - RsY.End

            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' 共通のスライダー値が変更されたときに呼び出され、対応するプロパティを更新します。
        ''' </summary>
        Private Sub CommonSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) _
        Handles SldX.ValueChanged, SldY.ValueChanged, SldRotation.ValueChanged, SldOpacity.ValueChanged

            If _isInternalChange OrElse _targetClip Is Nothing Then Return

            Dim value As Double = e.NewValue
            ' Dispatches on the control's Name, so these sliders must keep their names. For
            ' example, an opacity slider value of 30 stores Opacity 0.7.
            Select Case CType(sender, Slider).Name
                Case "SldX"
                    _targetClip.Position = New Point(value, _targetClip.Position.Y)
                Case "SldY"
                    _targetClip.Position = New Point(_targetClip.Position.X, value)
                Case "SldRotation"
                    _targetClip.Rotation = value
                Case "SldOpacity"
                    _targetClip.Opacity = (100 - value) / 100
                Case "SldCropStartX"
                    _targetClip.CropLeft = value
                Case "SldCropEndX"
                    _targetClip.CropRight = _baseWidth - value
                Case "SldCropStartY"
                    _targetClip.CropTop = value
                Case "SldCropEndY"
                    _targetClip.CropBottom = _baseHeight - value
            End Select

            UpdateLeftTopDisplay()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' 左上座標表示を更新します。
        ''' </summary>
        Private Sub UpdateLeftTopDisplay()
            ' Position is treated as the centre, so the top-left corner is the centre minus half
            ' the current size: X 960 with width 400 shows 760.
            TxtX.Text = (SldX.Value - SldWidth.Value / 2).ToString("F0")
            TxtY.Text = (SldY.Value - SldHeight.Value / 2).ToString("F0")
        End Sub
        ''' <summary>
        ''' Widthスライダー操作
        ''' </summary>
        Private Sub SldWidth_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) _
        Handles SldWidth.ValueChanged
            If _isInternalChange OrElse _targetClip Is Nothing Then Return

            Dim newValue As Double = e.NewValue

            ' モデルに値を設定
            If TypeOf _targetClip Is ImageClip Then
                ' ImageClipのプロパティ: Content.Width
                DirectCast(_targetClip, ImageClip).Content.Width = newValue
            ElseIf TypeOf _targetClip Is VideoClip Then
                ' VideoClipのプロパティ: Width
                DirectCast(_targetClip, VideoClip).Width = newValue
            End If

            ' アスペクト比維持ロジック
            If ChkKeepAspect.IsChecked AndAlso _baseWidth > 0 Then
                ' 無限ループを防止しつつ、SldHeightの値を更新
                _isInternalChange = True
                ' The height follows the base aspect ratio, not the current one: with a base of
                ' 1920x1080, a width of 960 gives a height of 540. The flag makes
                ' SldHeight_ValueChanged return, so the model's height is written here instead.
                Dim newHeight As Double = newValue * (_baseHeight / _baseWidth)
                SldHeight.Value = newHeight
                ' モデルにも反映
                If TypeOf _targetClip Is ImageClip Then
                    DirectCast(_targetClip, ImageClip).Content.Height = newHeight
                ElseIf TypeOf _targetClip Is VideoClip Then
                    DirectCast(_targetClip, VideoClip).Height = newHeight
                End If
                _isInternalChange = False
            End If
            UpdateLeftTopDisplay()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' Heightスライダー操作
        ''' </summary>
        Private Sub SldHeight_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) _
        Handles SldHeight.ValueChanged
            If _isInternalChange OrElse _targetClip Is Nothing Then Return

            Dim newValue As Double = e.NewValue

            ' モデルに値を設定
            If TypeOf _targetClip Is ImageClip Then
                ' ImageClipのプロパティ: Content.Height
                DirectCast(_targetClip, ImageClip).Content.Height = newValue
            ElseIf TypeOf _targetClip Is VideoClip Then
                ' VideoClipのプロパティ: Height
                DirectCast(_targetClip, VideoClip).Height = newValue
            End If


            ' アスペクト比維持ロジック
            If ChkKeepAspect.IsChecked AndAlso _baseHeight > 0 Then
                ' 無限ループを防止しつつ、SldWidthの値を更新
                _isInternalChange = True
                ' The mirror case: with a base of 1920x1080, a height of 540 gives a width of 960.
                Dim newWidth As Double = newValue * (_baseWidth / _baseHeight)
                SldWidth.Value = newWidth
                ' モデルにも反映
                If TypeOf _targetClip Is ImageClip Then
                    DirectCast(_targetClip, ImageClip).Content.Width = newWidth
                ElseIf TypeOf _targetClip Is VideoClip Then
                    DirectCast(_targetClip, VideoClip).Width = newWidth
                End If
                _isInternalChange = False
            End If
            UpdateLeftTopDisplay()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub


        ' ----------------------------------------------------------------------
        ' LabelクリックリセットとCtrl+クリックリセット処理
        ' Width Label Ctrl + Click Reset
        Private Sub Width_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' The reset goes through SldWidth_ValueChanged, so it updates the model, keeps the
            ' aspect ratio when checked, and requests a render. If the slider already holds the
            ' value, no change event fires.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーを100%にリセット
                SldWidth.Value = _baseWidth
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub
        ' Height Label Ctrl + Click Reset
        Private Sub Height_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Goes through SldHeight_ValueChanged the same way, which can also rescale the width
            ' when the aspect box is checked.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーを_baseHeightにリセット
                SldHeight.Value = _baseHeight
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub

        ' ----------------------------------------------------------------------
        ' LabelクリックリセットとCtrl+クリックリセット処理
        ' X Label Ctrl + Click Reset
        Private Sub X_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Setting the slider runs CommonSlider_ValueChanged, which moves Position, refreshes
            ' the top-left text and requests a render.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーをX座標センター（960）にリセット
                SldX.Value = 960
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub
        ' Y Label Ctrl + Click Reset
        Private Sub Y_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Passes through CommonSlider_ValueChanged like the X reset.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーをY座標センター（540）にリセット
                SldY.Value = 540
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub
        ' Rotate Label Ctrl + Click Reset
        Private Sub Rotate_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Also reaches the model through CommonSlider_ValueChanged.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーを０にリセット
                SldRotation.Value = 0
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If
        End Sub
        ' Ctrl + クリックでX軸トリミングをリセット
        Private Sub CropX_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Setting Start and then End fires Rs_ValueChanged up to twice, and the first call
            ' writes the margins with the old End. Only after both calls are the left and right
            ' margins zero; the Y margins are unchanged.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーを0、幅100%にリセット
                RsX.Start = 0
                RsX.End = _baseWidth
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub
        ' Ctrl + クリックでY軸トリミングをリセット
        Private Sub CropY_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' Same two-step sequence on the vertical range; only the top and bottom margins are
            ' reset.
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
                ' スライダーを0、高さ100%にリセット
                RsY.Start = 0
                RsY.End = _baseHeight
                e.Handled = True ' ここでイベントを処理済みとしてマーク
            End If

        End Sub


    End Class
End Namespace
