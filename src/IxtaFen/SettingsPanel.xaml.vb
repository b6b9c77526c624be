Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

Namespace IxtaFen
''' <summary>
''' Edits the TextObject held in DataContext and, through _targetClip, the position and rotation of
''' its clip. Each handler returns early while _isInternalChange is set, then writes the model, sets
''' NeedsLayout and raises RenderRequested. A character target is the text selection in TxtInput or,
''' when there is none, the characters whose IsSelected is set. With a target, font size, skew and
''' rotation act as deltas from baselines that UpdateUI captures. Without one, they write
''' object-wide values.
''' </summary>
Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Raised after each model change so the host can redraw. The panel draws nothing itself, and
    ''' most handlers set NeedsLayout on the TextObject just before raising it.
    ''' </summary>
    Public Event RenderRequested As EventHandler
    ''' <summary>
    ''' Set once the first non-null DataContext has filled the controls and attached the handlers.
    ''' The size, skew, rotation, alignment and spacing handlers return while it is False.
    ''' </summary>
    Private isInitialized As Boolean = False

    ''' <summary>
    ''' Font sizes of the target characters, captured when the target changes and kept in the same
    ''' order as _lastTargetIndices. The relative size handler acts only when the two lists have the
    ''' same length.
    ''' </summary>
    Private initialFontSizes As New List(Of Double)
    Private initialSkewAngles As New List(Of Double)
    ''' <summary>
    ''' True while a character target exists. The font size slider then runs from -500 to 500 as a
    ''' delta added to initialFontSizes; otherwise it holds the absolute default size.
    ''' </summary>
    Private isRelativeFontSizeMode As Boolean = False
    ''' <summary>
    ''' Skew counterpart of isRelativeFontSizeMode: with a target the skew slider is a delta added
    ''' to initialSkewAngles, without one it sets DefaultSkewAngle.
    ''' </summary>
    Private isRelativeSkewMode As Boolean = False
    ' バースト入力の衝突を防ぐための制御フラグ
    Private _isInternalChange As Boolean = False

    ' 入力切り替え時のIME状態を保持
    Private _lastImeState As InputMethodState = InputMethodState.Off
    ''' <summary>
    ''' Together with _lastImeState, this holds the IME state saved when TxtInput loses focus and
    ''' restored when it regains it. Before any save, the first focus applies these Off and
    ''' alphanumeric starting values.
    ''' </summary>
    Private _lastConvMode As ImeConversionModeValues = ImeConversionModeValues.Alphanumeric

    ''' <summary>
    ''' Rotation angles of the target characters at capture time, parallel to _lastTargetIndices.
    ''' TxtRotation_KeyDown rebuilds the list after an explicit entry, so the slider's zero then
    ''' matches the typed angle.
    ''' </summary>
    Private initialRotationAngles As New List(Of Double)
    ''' <summary>
    ''' Offsets of the target characters, captured with the other baselines whenever the target
    ''' changes.
    ''' </summary>
    Private initialOffsets As New List(Of Point)
    ''' <summary>
    ''' Rotation counterpart of isRelativeFontSizeMode: with a target the rotation slider is a delta
    ''' added to initialRotationAngles, without one it is the whole object's rotation.
    ''' </summary>
    Private isRelativeRotationMode As Boolean = False

    ''' <summary>
    ''' Clip being edited, set by SetTextObject. Position and rotation changes are mirrored onto it,
    ''' and when it is a TextClip the Yomiage controls read and write it.
    ''' </summary>
    Private _targetClip As VisualClip
    ''' <summary>
    ''' Indices of the current character target as last seen by UpdateUI. Comparing a new target
    ''' with this list decides whether baselines are recaptured, so reselecting the same range keeps
    ''' the existing baselines and an in-progress drag keeps its reference.
    ''' </summary>
    Private _lastTargetIndices As New List(Of Integer)
    ''' <summary>
    ''' Edit index. 100 means whole-clip editing: ApplyUILock then enables the full control set, and
    ''' the font size slider writes FontSize instead of Scale. Any other value locks most controls.
    ''' </summary>
    Private _currentEditIndex As Integer = 100
    ' プロジェクトフォルダパスを保持
    Private _projectFolderPath As String

    ''' <summary>
    ''' Track list that btnYomiage_Click indexes by the clip's TrackIndex to build the folder path
    ''' it passes to TtsWindow.
    ''' </summary>
    Private _tracks As ObservableCollection(Of TrackInfo)

    ''' <summary>
    ''' Changes the mode without refreshing. The new value takes effect at the next UpdateUI, for
    ''' control locking, or at the next font size slider change.
    ''' </summary>
    Public Sub SetEditIndex(ByVal index As Integer)
        _currentEditIndex = index
    End Sub

    ''' <summary>
    ''' Reads the checkbox and treats an indeterminate state as False. ApplyUILock uses it to decide
    ''' whether global kerning stays editable outside whole-clip mode.
    ''' </summary>
    Public ReadOnly Property IsIndividualSelectionMode As Boolean
        Get
            Return chkIndividualSelection.IsChecked.GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Filling the controls and attaching most handlers waits until the first non-null DataContext,
    ''' which SettingsPanel_DataContextChanged handles.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.DataContextChanged, AddressOf SettingsPanel_DataContextChanged
    End Sub

    ''' <summary>
    ''' Runs the one-time fill. Control values are assigned before the AddHandler calls below, so
    ''' those assignments don't reach the handlers being attached. Later DataContext changes skip
    ''' this block, and SetTextObject refreshes through UpdateUI instead. Handlers wired with
    ''' Handles clauses exist from construction and rely on _isInternalChange.
    ''' </summary>
    Private Sub SettingsPanel_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Not isInitialized Then
            Dim textObj = DirectCast(Me.DataContext, TextObject)
            ' The rotation slider starts at zero here. UpdateUI later replaces that with either
            ' the object rotation or a relative delta.
            SldRotation.Value = 0
            TxtFontName.Text = textObj.DefaultFontFamily.Source
            TxtFontName.FontFamily = textObj.DefaultFontFamily
            RectFontColor.Fill = textObj.DefaultBrush
            SldFontSize.Value = textObj.DefaultFontSize
            SldSkewAngle.Value = textObj.DefaultSkewAngle
            TxtInput.Text = textObj.Text
            TxtLineSpacing.Text = textObj.LineSpacing.ToString()
            TxtGlobalKerning.Text = textObj.GlobalKerning.ToString()
            CmbTextAlignment.SelectedIndex = textObj.TextAlignment
            CmbHorizontalAlignment.SelectedIndex = textObj.HorizontalAlignment
            CmbVerticalAlignment.SelectedIndex = textObj.VerticalAlignment
            TxtAdjustX.Text = textObj.AdjustPosition.X.ToString()
            TxtAdjustY.Text = textObj.AdjustPosition.Y.ToString()

            ' イベントの登録
            AddHandler BtnSelectFont.Click, AddressOf BtnSelectFont_Click
            ' TxtInput_TextChanged keeps the character list in step with the typed text. It
            ' detaches itself while it works, and DeleteSelection detaches it too, so the model
            ' isn't changed twice for one edit.
            AddHandler TxtInput.TextChanged, AddressOf TxtInput_TextChanged
            AddHandler RectFontColor.MouseLeftButtonDown, AddressOf SelectColor_Click
            ' All six palette swatches share one left-click handler, which reads the colour from
            ' the clicked rectangle, and one right-click handler, which edits the swatch itself.
            AddHandler RectPalette1.MouseLeftButtonDown, AddressOf Palette_Click
            AddHandler RectPalette2.MouseLeftButtonDown, AddressOf Palette_Click
            AddHandler RectPalette3.MouseLeftButtonDown, AddressOf Palette_Click
            AddHandler RectPalette4.MouseLeftButtonDown, AddressOf Palette_Click
            AddHandler RectPalette5.MouseLeftButtonDown, AddressOf Palette_Click
            AddHandler RectPalette6.MouseLeftButtonDown, AddressOf Palette_Click
            ' UpdateUI also removes and re-adds the size, skew and rotation slider handlers while
            ' it reconfigures the slider ranges and values.
            AddHandler SldFontSize.ValueChanged, AddressOf SldFontSize_ValueChanged
            AddHandler SldSkewAngle.ValueChanged, AddressOf SldSkewAngle_ValueChanged
            AddHandler RectPalette1.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler RectPalette2.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler RectPalette3.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler RectPalette4.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler RectPalette5.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler RectPalette6.MouseRightButtonDown, AddressOf Palette_RightClick
            AddHandler TxtFontSize.KeyDown, AddressOf TxtFontSize_KeyDown
            AddHandler TxtFontSize.LostFocus, AddressOf TxtFontSize_LostFocus
            AddHandler TxtSkewAngle.KeyDown, AddressOf TxtSkewAngle_KeyDown
            AddHandler TxtSkewAngle.LostFocus, AddressOf TxtSkewAngle_LostFocus
            ' These combos also have Handles-based per-combo handlers. After initialization, a
            ' single selection change runs both AlignmentChanged and the matching per-combo
            ' handler, and both write the same model properties.
            AddHandler CmbTextAlignment.SelectionChanged, AddressOf AlignmentChanged
            AddHandler CmbHorizontalAlignment.SelectionChanged, AddressOf AlignmentChanged
            AddHandler CmbVerticalAlignment.SelectionChanged, AddressOf AlignmentChanged
            ' Both offset sliders use one handler, which reads X and Y together from the two
            ' sliders rather than from the event arguments.
            AddHandler SldAdjustX.ValueChanged, AddressOf SldAdjust_ValueChanged
            AddHandler SldAdjustY.ValueChanged, AddressOf SldAdjust_ValueChanged
            AddHandler ChkLayoutIncludeDecoration.Checked, AddressOf LayoutSettingChanged
            AddHandler ChkLayoutIncludeDecoration.Unchecked, AddressOf LayoutSettingChanged
            AddHandler SldRotation.ValueChanged, AddressOf SldRotation_ValueChanged
            ' The padding boxes select all their text on keyboard focus and on a first click, so
            ' typing replaces the value instead of inserting into it.
            AddHandler TxtBasePaddingTop.GotFocus, AddressOf SelectAllText_GotFocus
            AddHandler TxtBasePaddingBottom.GotFocus, AddressOf SelectAllText_GotFocus
            AddHandler TxtBasePaddingLeft.GotFocus, AddressOf SelectAllText_GotFocus
            AddHandler TxtBasePaddingRight.GotFocus, AddressOf SelectAllText_GotFocus
            AddHandler TxtBasePaddingTop.PreviewMouseLeftButtonDown, AddressOf SelectAllText_MouseClick
            AddHandler TxtBasePaddingBottom.PreviewMouseLeftButtonDown, AddressOf SelectAllText_MouseClick
            AddHandler TxtBasePaddingLeft.PreviewMouseLeftButtonDown, AddressOf SelectAllText_MouseClick
            AddHandler TxtBasePaddingRight.PreviewMouseLeftButtonDown, AddressOf SelectAllText_MouseClick
            ' IME state is saved and restored per focus change, so leaving the text box doesn't
            ' carry a composing IME into other controls.
            AddHandler TxtInput.GotFocus, AddressOf TxtInput_GotFocus
            AddHandler TxtInput.LostFocus, AddressOf TxtInput_LostFocus
            AddHandler btnYomiage.Click, AddressOf btnYomiage_Click
            ' The Yomiage toggle writes IsYomiageEnabled to the clip, then asks the editor
            ' window's timeline to resync that clip's audio and requests a render. Outside an
            ' EditorWindow, only the clip flag changes and no render is requested.
            AddHandler chkYomiage.Click, Sub()
                                             If TypeOf _targetClip Is TextClip Then
                                                 Dim tClip = DirectCast(_targetClip, TextClip)
                                                 ' CheckBoxの状態に同期
                                                 tClip.IsYomiageEnabled = chkYomiage.IsChecked.GetValueOrDefault()
                                                 'リアルタイムでオーディオを再生
                                                 Dim ew = TryCast(Window.GetWindow(Me), EditorWindow)
                                                 If ew IsNot Nothing Then
                                                     ew._timelineControl.SyncInternalAudio(tClip)
                                                     ' toggleの状態変更を通知しレンダリングを実行する
                                                     RaiseEvent RenderRequested(Me, EventArgs.Empty)
                                                 End If
                                             End If
                                         End Sub
            ' Set last so the guarded handlers stay inert during the fill above.
            isInitialized = True
        End If
    End Sub

    ' メインウィンドウなどからパスを設定するためのプロパティ
    Public Property ProjectFolderPath As String
        Get
            Return _projectFolderPath
        End Get
        Set(value As String)
            _projectFolderPath = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's collection reference, so later changes to that collection are
    ''' seen here directly.
    ''' </summary>
    Public Property Tracks As ObservableCollection(Of TrackInfo)
        Get
            Return _tracks
        End Get
        Set(value As ObservableCollection(Of TrackInfo))
            _tracks = value
        End Set
    End Property

    ''' <summary>
    ''' Enter in any of these five boxes applies all of them at once through ApplyNumericSettings.
    ''' The key is marked handled so the keystroke goes no further.
    ''' </summary>
    Private Sub TxtNumericInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtLineSpacing.KeyDown, TxtGlobalKerning.KeyDown, TxtAdjustX.KeyDown, TxtAdjustY.KeyDown, TxtRotation.KeyDown
        If e.Key = Key.Enter Then
            ApplyNumericSettings()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Parses each box on its own. A box that fails to parse keeps its model value, and the
    ''' position is applied only when both X and Y parse. Setting _isInternalChange around the
    ''' writes makes the rotation slider update below return immediately from
    ''' SldRotation_ValueChanged instead of applying the rotation a second time.
    ''' </summary>
    Private Sub ApplyNumericSettings()
        If _isInternalChange OrElse Me.DataContext Is Nothing Then Return

        Dim textObj = DirectCast(Me.DataContext, TextObject)
        _isInternalChange = True

        Try
            '行間と下部空白の適用
            Dim lineSpacing As Double, kerning As Double
            If Double.TryParse(TxtLineSpacing.Text, lineSpacing) Then textObj.LineSpacing = lineSpacing
            If Double.TryParse(TxtGlobalKerning.Text, kerning) Then textObj.GlobalKerning = kerning

            ' 位置調整の適用
            Dim adjX As Double, adjY As Double
            ' Example: X "10" with Y "abc" leaves AdjustPosition and the clip position unchanged,
            ' even though X parsed.
            If Double.TryParse(TxtAdjustX.Text, adjX) AndAlso Double.TryParse(TxtAdjustY.Text, adjY) Then
                textObj.AdjustPosition = New Point(adjX, adjY)
                If _targetClip IsNot Nothing Then _targetClip.Position = textObj.AdjustPosition
            End If
            ' 回転角度の適用
            Dim rotVal As Double
            If Double.TryParse(TxtRotation.Text, rotVal) Then
                textObj.Rotation = rotVal
                If _targetClip IsNot Nothing Then _targetClip.Rotation = rotVal
                SldRotation.Value = rotVal ' スライダーを同期
            End If
            ' Layout is flagged and a render requested even when every parse failed.
            textObj.NeedsLayout = True
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        Finally
            _isInternalChange = False
        End Try
    End Sub

    ''' <summary>
    ''' Leaving a box without pressing Enter discards the typed text. UpdateUI rewrites these boxes
    ''' from the model, so only values already applied by ApplyNumericSettings remain.
    ''' </summary>
    Private Sub TxtNumericInput_LostFocus(sender As Object, e As RoutedEventArgs) Handles TxtLineSpacing.LostFocus, TxtGlobalKerning.LostFocus, TxtAdjustX.LostFocus, TxtAdjustY.LostFocus, TxtRotation.LostFocus
        ' フォーカスが外れたときはモデルの値に戻す
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Opens TtsWindow modally for the clip being edited and passes it the folder for the clip's
    ''' track. It then refreshes the panel so the Yomiage checkbox and text show whatever the dialog
    ''' changed.
    ''' </summary>
    Private Sub btnYomiage_Click(sender As Object, e As RoutedEventArgs)
        Dim obj = TryCast(Me.DataContext, TextObject)

        ' 1. ターゲットのTextClipを確実に取得（編集中のクリップを優先）
        Dim activeClip As TextClip = TryCast(_targetClip, TextClip)
        ' Stays empty when the target isn't a TextClip or no track list was supplied; in the first
        ' case the clip ID passed below is -1.
        Dim resolvedProjectPath As String = ""

        If activeClip IsNot Nothing AndAlso _tracks IsNot Nothing Then

            ' 関連するトラック情報を取得し、トラックのフォルダパスを決定する
            Dim ownerTrack As TrackInfo = _tracks(activeClip.TrackIndex)
            ' The folder is ProjectFolderPath joined with the track's ID as text, so a track whose
            ' TrackID is 3 uses a subfolder named "3".
            resolvedProjectPath = System.IO.Path.Combine(ProjectFolderPath, ownerTrack.TrackID.ToString())

        End If

        ' 2. TtsWindowの呼び出し（第3引数はクリップID）
        Dim targetClipId = If(activeClip IsNot Nothing, activeClip.ClipID, -1)

        ' コンストラクタシグネチャ（TextClip?, String, Integer, Boolean）に対応
        Dim wnd As New TtsWindow(activeClip, resolvedProjectPath, targetClipId, False) With {
            .Owner = Window.GetWindow(Me)
        }
        ' Collapsed before the dialog opens, so it shows without the bulk-generate button.
        wnd.ButtonBulkGenerate.Visibility = Visibility.Collapsed
        ' ShowDialog blocks until the window closes, so the UpdateUI below sees the dialog's
        ' result.
        wnd.ShowDialog()
        ' 3. UIとクリップ状態を同期
        UpdateUI()
    End Sub
    ''' <summary>
    ''' Restores the IME state saved by TxtInput_LostFocus. Before any save, this applies the Off
    ''' and alphanumeric starting values from the fields.
    ''' </summary>
    Private Sub TxtInput_GotFocus(sender As Object, e As RoutedEventArgs)
        If _isInternalChange Then Return

        ' フォーカスが入ったら前回のIME状態に復元
        InputMethod.Current.ImeState = _lastImeState
        InputMethod.Current.ImeConversionMode = _lastConvMode
    End Sub

    ''' <summary>
    ''' The state must be saved before the IME is switched off below; otherwise the restore would
    ''' always bring back Off.
    ''' </summary>
    Private Sub TxtInput_LostFocus(sender As Object, e As RoutedEventArgs)
        If _isInternalChange Then Return

        ' フォーカスが外れる前にIME状態を保存
        _lastImeState = InputMethod.Current.ImeState
        _lastConvMode = InputMethod.Current.ImeConversionMode

        ' 他の操作がしやすいようにIMEを一旦強制的に閉じる（お好みで設定）
        InputMethod.Current.ImeState = InputMethodState.Off
    End Sub
    ' フォント選択ボタン
    Private Sub BtnSelectFont_Click(sender As Object, e As RoutedEventArgs)
        ' Seeds a FontDialog with the family of the character at the selection start, or with the
        ' default family when there is no selection or the start lies past the character list, and
        ' with the default size. On OK, the chosen name and bold flag go through
        ' MediaEngine.GetResolvedFontInfo. The resolved family and numeric weight go to each
        ' selected character in range, or to the defaults when nothing is selected.
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Using dlg As New Forms.FontDialog()
            Dim targetFamily As FontFamily = textObj.DefaultFontFamily

            ' 1. 現在の選択範囲から「現在のフォント」を取得
            If TxtInput.SelectionLength > 0 Then
                Dim startIdx = TxtInput.SelectionStart
                ' 文字情報の有効範囲内かチェック
                If startIdx < textObj.Characters.Count Then
                    targetFamily = textObj.Characters(startIdx).FontFamily
                End If
            End If

            ' ダイアログの初期フォントを設定
            Try
                ' Creating a System.Drawing.Font can throw for a family source string. The catch
                ' retries with a fixed family name so the dialog still opens.
                dlg.Font = New System.Drawing.Font(targetFamily.Source, CSng(textObj.DefaultFontSize))
            Catch
                dlg.Font = New System.Drawing.Font("Meiryo", CSng(textObj.DefaultFontSize))
            End Try

            If dlg.ShowDialog() = Forms.DialogResult.OK Then
                ' Only the bold flag is taken from the dialog's font; italic and other styles are
                ' not read.
                Dim weight As System.Windows.FontWeight = If(dlg.Font.Bold, FontWeights.Bold, FontWeights.Normal)
                Dim resolved As (fontName As String, weight As Integer) = MediaEngine.GetResolvedFontInfo(New FontFamily(dlg.Font.Name), weight)
                Dim newFamily As New FontFamily(resolved.fontName)
                Dim newWeight As Integer = resolved.weight

                ' 適用範囲の決定
                If TxtInput.SelectionLength > 0 Then
                    Dim start = TxtInput.SelectionStart
                    Dim len = TxtInput.SelectionLength
                    ' Indices past the end of Characters are skipped. For example, start 4 and
                    ' length 3 with 5 characters updates only index 4.
                    For i = start To start + len - 1
                        If i < textObj.Characters.Count Then
                            textObj.Characters(i).FontFamily = newFamily
                            textObj.Characters(i).FontWeight = newWeight
                        End If
                    Next
                Else
                    textObj.DefaultFontFamily = newFamily
                    textObj.DefaultFontWeight = newWeight
                End If

                ' UI表示の更新をUpdateUIに集約
                UpdateUI()

                ' 再描画要求
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        End Using
    End Sub

    ' 色選択ボタン
    Private Sub SelectColor_Click(sender As Object, e As MouseButtonEventArgs)
        ' Opens a ColorDialog preset to the default brush's ARGB; this requires the default brush
        ' to be a SolidColorBrush. The chosen colour becomes one frozen brush, assigned to each
        ' selected character in range, or to the default and the swatch when there is no
        ' selection.
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Using dlg As New Forms.ColorDialog()
            Dim currentBrush = DirectCast(textObj.DefaultBrush, SolidColorBrush)
            ' 明示的に System.Drawing に変換して代入
            dlg.Color = System.Drawing.Color.FromArgb(
        CInt(currentBrush.Color.A),
        CInt(currentBrush.Color.R),
        CInt(currentBrush.Color.G),
        CInt(currentBrush.Color.B)
    )
            If dlg.ShowDialog() = Forms.DialogResult.OK Then
                Dim mediaColor = Color.FromArgb(dlg.Color.A, dlg.Color.R, dlg.Color.G, dlg.Color.B)
                Dim newBrush As New SolidColorBrush(mediaColor)
                ' Frozen, so the single brush instance assigned to several characters is immutable
                ' and cannot be altered through any one of them.
                newBrush.Freeze()

                ' テキスト入力の選択範囲があるかどうかで適用先を判定する
                If TxtInput.SelectionLength > 0 Then
                    Dim start = TxtInput.SelectionStart
                    Dim len = TxtInput.SelectionLength
                    For i = start To start + len - 1
                        If i < textObj.Characters.Count Then
                            textObj.Characters(i).Brush = newBrush
                        End If
                    Next
                Else
                    textObj.DefaultBrush = newBrush
                    ' The swatch follows only the default colour; per-character colours leave it
                    ' as it was.
                    RectFontColor.Fill = newBrush
                End If
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        End Using
    End Sub

    ' パレットクリック（左クリック：適用）
    Private Sub Palette_Click(sender As Object, e As MouseButtonEventArgs)
        ' Applies the clicked swatch's Fill object as it is, without copying it. Selected
        ' characters, or the default, therefore share the swatch's brush. Palette_RightClick
        ' replaces the Fill with a new brush instead of changing it, so characters coloured
        ' earlier keep the old colour.
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Dim clickedRect = DirectCast(sender, Shapes.Rectangle)
        Dim colorBrush = clickedRect.Fill

        ' 適用先の判定はテキスト入力の選択範囲で行う
        If TxtInput.SelectionLength > 0 Then
            Dim start = TxtInput.SelectionStart
            Dim len = TxtInput.SelectionLength
            For i = start To start + len - 1
                If i < textObj.Characters.Count Then
                    textObj.Characters(i).Brush = colorBrush
                End If
            Next
        Else
            textObj.DefaultBrush = colorBrush
            RectFontColor.Fill = colorBrush
        End If
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' パレットカラー変更（右クリック：色変更）
    Private Sub Palette_RightClick(sender As Object, e As MouseButtonEventArgs)
        ' Recolours one swatch and stores the colour in PaletteColors as a string, which
        ' SetPaletteColor parses back on the next UpdateUI.
        If _isInternalChange Then Return
        Dim rect = TryCast(sender, Shapes.Rectangle)
        If rect Is Nothing Then Return

        Using dlg As New Forms.ColorDialog()
            Dim currentBrush = CType(rect.Fill, SolidColorBrush)
            ' Drawing型を明記して初期化
            dlg.Color = System.Drawing.Color.FromArgb(
            CInt(currentBrush.Color.A),
            CInt(currentBrush.Color.R),
            CInt(currentBrush.Color.G),
            CInt(currentBrush.Color.B)
        )
            If dlg.ShowDialog() = Forms.DialogResult.OK Then
                ' 色を更新
                Dim newColor = System.Windows.Media.Color.FromArgb(dlg.Color.A, dlg.Color.R, dlg.Color.G, dlg.Color.B)
                Dim newBrush As New SolidColorBrush(newColor)
                newBrush.Freeze()
                rect.Fill = newBrush
                ' モデル側にも反映
                Dim idx = Integer.Parse(rect.Name.Substring(rect.Name.Length - 1)) - 1
                If idx >= 0 AndAlso idx < DirectCast(Me.DataContext, TextObject).PaletteColors.Count Then
                    ' Color.ToString gives a #AARRGGBB string, which
                    ' ColorConverter.ConvertFromString in SetPaletteColor reads back into the same
                    ' colour.
                    DirectCast(Me.DataContext, TextObject).PaletteColors(idx) = newBrush.Color.ToString()
                End If
            End If
        End Using
    End Sub
    ' --- リアルタイム更新イベントハンドラの定義 ---
    ' 位置調整スライダーのリアルタイム更新ロジック
    Private Sub SldAdjust_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' Both sliders write absolute values. With a target, every targeted character gets the
        ' same Offset (valX, valY). Without one, the whole object's AdjustPosition and the clip
        ' Position move. Example: targeting characters 1 and 2 and dragging X to 15 with Y at -5
        ' sets both offsets to (15, -5), whatever they were before.
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        _isInternalChange = True
        Try
            Dim valX = SldAdjustX.Value
            Dim valY = SldAdjustY.Value

            ' --- 選択範囲の取得：スライダー用の選択ロジック ---
            Dim selectedIndices As New List(Of Integer)
            ' A text selection takes precedence, and IsSelected flags count only when TxtInput has
            ' no selection. UpdateUI, AdjustmentChanged, TxtFontSize_KeyDown and
            ' TxtRotation_KeyDown pick their target by the same rule.
            If TxtInput.SelectionLength > 0 Then
                ' テキスト入力エリアで範囲指定されている場合
                For k = 0 To TxtInput.SelectionLength - 1
                    selectedIndices.Add(TxtInput.SelectionStart + k)
                Next
            Else
                ' DataGridで文字が選択（チェック）されている場合
                For k = 0 To textObj.Characters.Count - 1
                    If textObj.Characters(k).IsSelected Then selectedIndices.Add(k)
                Next
            End If

            ' 個別選択がある場合は各文字のオフセットを更新する
            If selectedIndices.Count > 0 Then
                For Each idx In selectedIndices
                    If idx < textObj.Characters.Count Then
                        textObj.Characters(idx).Offset = New Point(valX, valY)
                    End If
                Next
            Else
                ' 個別選択がない場合はオブジェクト全体の移動（従来互換）
                textObj.AdjustPosition = New Point(valX, valY)
                If _targetClip IsNot Nothing Then _targetClip.Position = textObj.AdjustPosition
            End If

            ' UI表示の同期
            TxtAdjustX.Text = valX.ToString("F0")
            ' Both boxes use F0, so fractional slider values show rounded; for example, 12.6
            ' displays as 13.
            TxtAdjustY.Text = valY.ToString("F0")

            textObj.NeedsLayout = True
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        Finally
            _isInternalChange = False
        End Try
    End Sub


    ' フォントサイズの正確な相対計算
    Private Sub SldFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' With a target, the slider value is a delta: each target's new size is its captured
        ' baseline plus the delta, floored at 1. In whole-clip mode (index 100) that size goes
        ' into FontSize; otherwise FontSize is left alone and a uniform Scale of newSize /
        ' FontSize is applied. Without a target, the value is absolute: whole-clip mode sets
        ' DefaultFontSize, and other modes rescale every character's size, offset and kerning by
        ' the ratio of the new default to the old one.
        If _isInternalChange Then Return

        ' TextobjectがNullの時は、処理をスキップ
        Dim textObj As TextObject = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        Dim newValue As Double = e.NewValue

        If isRelativeFontSizeMode Then
            ' The counts differ when some target index lay past the character list at capture
            ' time, because UpdateUI skipped it. The slider then changes nothing: a 3-index target
            ' with one index out of range captures 2 sizes, so no size is applied.
            If initialFontSizes.Count = _lastTargetIndices.Count Then
                For i = 0 To _lastTargetIndices.Count - 1
                    Dim idx = _lastTargetIndices(i)
                    If idx < textObj.Characters.Count Then
                        ' Example: baseline 24 with slider 6 gives 30; baseline 4 with slider -10
                        ' gives -6, which is raised to the floor of 1.
                        Dim charInfo = textObj.Characters(idx)

                        ' インデックス i に対応する initialFontSizes の値にスライダーの移動量を加算する
                        Dim newSize = Math.Max(1.0, initialFontSizes(i) + newValue)

                        ' モード判定
                        If _currentEditIndex = 100 Then
                            ' ---------------------------------------------------------
                            ' ②個別編集モード OFF（クリップ全体編集：Index = 100）
                            ' ターゲットとなる文字群の「文字サイズ（FontSize）」を直接、
                            ' スライダーの移動量分だけ相対変化させる。
                            ' ---------------------------------------------------------
                            charInfo.FontSize = newSize
                        Else
                            ' ---------------------------------------------------------
                            ' ①個別編集モード ON（DataGrid 選択編集）
                            ' 画面上ではサイズが確実に変化するよう「スケール（Scale）」を相対適用。
                            ' ---------------------------------------------------------
                            Dim currentSize = charInfo.FontSize
                            ' A FontSize of 0 or less is treated as 1, so the division below has a
                            ' positive divisor.
                            If currentSize <= 0 Then currentSize = 1.0

                            ' Scale is measured from the unchanged FontSize. With baseline 20,
                            ' FontSize 20 and slider 10, the scale is 30 / 20 = 1.5, and moving
                            ' the slider back to 0 gives 1.0 again.
                            Dim relativeScale = newSize / currentSize
                            charInfo.Scale = New System.Windows.Point(relativeScale, relativeScale)
                        End If
                    End If
                Next

                ' UIの同期（最後に選択した文字のサイズを表示）
                If _lastTargetIndices.Count > 0 Then
                    ' The box shows the last target's FontSize. The Scale branch leaves FontSize
                    ' unchanged, so in that branch the box keeps showing the unscaled size.
                    Dim lastChar = textObj.Characters(_lastTargetIndices.Last())
                    TxtFontSize.Text = lastChar.FontSize.ToString("F0")
                End If
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        Else
            '絶対値方式
            If _currentEditIndex = 100 Then
                ' ②クリップ全体編集（絶対値モード）：サイズを直接書き込む
                textObj.DefaultFontSize = newValue
            Else
                ' ①個別編集（絶対値モード）
                Dim oldDefaultSize As Double = textObj.DefaultFontSize
                ' Example: moving the default from 20 to 30 gives a factor of 1.5, so a character
                ' of size 16 becomes 24, offset (4, -2) becomes (6, -3) and kerning 2 becomes 3. A
                ' default of 0 or less skips the rescale, and only the new default is written.
                If oldDefaultSize > 0 Then
                    Dim changeFactor As Double = newValue / oldDefaultSize
                    ' 各文字本来のサイズ(FontSize)に対して割合(changeFactor)をかけて計算し、書き込む
                    For Each charInfo In textObj.Characters
                        charInfo.FontSize *= changeFactor
                        charInfo.Offset = New System.Windows.Point(charInfo.Offset.X * changeFactor, charInfo.Offset.Y * changeFactor)
                        charInfo.Kerning *= changeFactor
                    Next
                End If
                ' デフォルトフォントサイズも更新
                textObj.DefaultFontSize = newValue
            End If
            ' UIの同期
            TxtFontSize.Text = newValue.ToString("F0")
            textObj.NeedsLayout = True
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub

    ' スキュー角度のクランプ処理
    Private Sub SldSkewAngle_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' With a target, the slider value is added to each target's captured skew and the result
        ' is clamped. For example, baseline 50 with slider 20 gives 70, stored as 60. The relative
        ' slider range that UpdateUI sets is -90 to 90, wider than the clamp. Without a target,
        ' only DefaultSkewAngle is written, and existing characters keep their own skew.
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        Dim newValue As Double = e.NewValue
        If isRelativeSkewMode Then
            If initialSkewAngles.Count = _lastTargetIndices.Count Then
                For i = 0 To _lastTargetIndices.Count - 1
                    Dim idx = _lastTargetIndices(i)
                    If idx < textObj.Characters.Count Then
                        Dim finalAngle = initialSkewAngles(i) + newValue
                        ' クランプ範囲[-60, 60]
                        finalAngle = Math.Max(-60.0, Math.Min(60.0, finalAngle))
                        textObj.Characters(idx).SkewAngle = finalAngle
                    End If
                Next
                ' UIの同期
                If _lastTargetIndices.Count > 0 Then
                    Dim lastChar = textObj.Characters(_lastTargetIndices.Last())
                    TxtSkewAngle.Text = lastChar.SkewAngle.ToString("F0")
                End If
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        Else
            ' 絶対値モード：デフォルトのスキュー角を更新
            textObj.DefaultSkewAngle = newValue
            TxtSkewAngle.Text = newValue.ToString("F0")

            ' モデルを更新
            Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
            If curObj IsNot Nothing Then
                curObj.NeedsLayout = True
            End If

            ' 再描画要求
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub

    ' テキスト入力の変更を文字情報リストに反映する
    Private Sub TxtInput_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Replays each TextChange on the character list: removals first, at the change's Offset,
        ' then insertions built from the current defaults. Example: replacing one character at
        ' offset 2 with three removes index 2 once, then inserts new entries at 2, 3 and 4. The
        ' handler detaches itself while it works so its own edits aren't replayed.
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        RemoveHandler TxtInput.TextChanged, AddressOf TxtInput_TextChanged
        For Each change In e.Changes
            ' 削除された文字を取り除く
            If change.RemovedLength > 0 Then
                For i = 0 To change.RemovedLength - 1
                    ' Repeated RemoveAt at the same Offset removes consecutive characters, because
                    ' each removal shifts the following items down one place.
                    If change.Offset < textObj.Characters.Count Then
                        textObj.Characters.RemoveAt(change.Offset)
                    End If
                Next
            End If
            ' 追加された文字をデフォルト設定で挿入する
            If change.AddedLength > 0 Then
                ' The added characters are read from the box's current text, which already
                ' contains them when TextChanged fires.
                Dim addedText = TxtInput.Text.Substring(change.Offset, change.AddedLength)
                For i = 0 To addedText.Length - 1
                    Dim c As Char = addedText(i)
                    Dim charInfo As New CharacterInfo With {
                        .Character = c,
                        .FontFamily = textObj.DefaultFontFamily,
                        .FontSize = textObj.DefaultFontSize,
                        .Brush = textObj.DefaultBrush,
                        .SkewAngle = textObj.DefaultSkewAngle,
                        .RotationAngle = 0,
                        .Kerning = 0,
                        .Scale = New Point(1, 1)
                    }
                    textObj.Characters.Insert(change.Offset + i, charInfo)
                Next
            End If
        Next
        ' Text is taken from the box contents here, whereas UpdateTextModel rebuilds it from
        ' Characters.
        textObj.Text = TxtInput.Text
        AddHandler TxtInput.TextChanged, AddressOf TxtInput_TextChanged

        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' TextObjectの設定データをUIに適用する
    Public Sub SetTextObject(obj As TextObject, ByVal index As Integer, clip As VisualClip)
        ' The clip and edit index are stored before DataContext is set and UpdateUI runs, because
        ' ApplyUILock and the Yomiage controls read them during that refresh. The flag keeps the
        ' Handles-based handlers from writing the model during the one-time fill. UpdateUI already
        ' clears the flag on exit, and the reset below clears it again.
        _isInternalChange = True
        _targetClip = clip
        _currentEditIndex = index
        Me.DataContext = obj
        UpdateUI()
        _isInternalChange = False
    End Sub


    ''' <summary>
    ''' Parses the line spacing and kerning boxes independently; a box that fails to parse is left
    ''' unapplied. Layout is flagged and a render requested either way.
    ''' </summary>
    Private Sub SpacingSettingChanged(sender As Object, e As TextChangedEventArgs)
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        Dim lineSpacing As Double
        If Double.TryParse(TxtLineSpacing.Text, lineSpacing) Then
            textObj.LineSpacing = lineSpacing
        End If

        Dim kerning As Double
        If Double.TryParse(TxtGlobalKerning.Text, kerning) Then
            textObj.GlobalKerning = kerning
        End If

        TryCast(Me.DataContext, TextObject).NeedsLayout = True
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Moving the selection can change the character target, so UpdateUI runs again to recapture
    ''' baselines and show the last target's values. The style button is visible only while TxtInput
    ''' has a selection.
    ''' </summary>
    Private Sub TxtInput_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles TxtInput.SelectionChanged
        ' 既存の初期化直後でのイベント発火防止チェックを尊重
        If _isInternalChange OrElse Not isInitialized Then Return

        ' 選択範囲の有無で「スタイル一括適用ボタン」の表示を切り替え
        btnApplyStyleToDefault.Visibility = If(TxtInput.SelectionLength > 0, Visibility.Visible, Visibility.Collapsed)

        ' モデルの値を各入力欄に反映
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Copies family, size, brush, skew and weight from the character at the selection start into
    ''' the defaults. Offset, rotation and scale are not copied, and the selection length matters
    ''' only in being nonzero. No layout flag or render request follows.
    ''' </summary>
    Private Sub BtnApplyStyleToDefault_Click(sender As Object, e As RoutedEventArgs)
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse TxtInput.SelectionLength = 0 Then Return

        ' 選択開始位置の文字情報をデフォルト値にコピー（一括適用ボタン）
        Dim index = TxtInput.SelectionStart
        If index < textObj.Characters.Count Then
            Dim ch = textObj.Characters(index)
            textObj.DefaultFontFamily = ch.FontFamily
            textObj.DefaultFontSize = ch.FontSize
            textObj.DefaultBrush = ch.Brush
            textObj.DefaultSkewAngle = ch.SkewAngle
            textObj.DefaultFontWeight = ch.FontWeight
            ' UI再構築をかけて Slider の目盛りも更新する
            UpdateUI()
        End If
    End Sub

    ''' <summary>
    ''' With a target, each targeted RotationAngle becomes baseline plus slider, with no clamp; for
    ''' example, baseline 30 with slider 15 gives 45. Without a target, Rotation is written on the
    ''' object and the clip.
    ''' </summary>
    Private Sub SldRotation_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If _isInternalChange Then Return
        Dim newValue As Double = e.NewValue
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        If isRelativeRotationMode Then
            If initialRotationAngles.Count = _lastTargetIndices.Count Then
                For i = 0 To _lastTargetIndices.Count - 1
                    Dim idx = _lastTargetIndices(i)
                    If idx < textObj.Characters.Count Then
                        textObj.Characters(idx).RotationAngle = initialRotationAngles(i) + newValue
                    End If
                Next
                ' UIの同期
                If _lastTargetIndices.Count > 0 Then
                    Dim lastChar = textObj.Characters(_lastTargetIndices.Last())
                    TxtRotation.Text = lastChar.RotationAngle.ToString("F0")
                End If

                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        Else
            ' 絶対値モード：全体の回転を適用
            textObj.Rotation = newValue
            If _targetClip IsNot Nothing Then _targetClip.Rotation = newValue
            TxtRotation.Text = newValue.ToString("F0")

            Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
            If curObj IsNot Nothing Then
                curObj.NeedsLayout = True
            End If
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' With a target, each character gets the typed angle, the baselines are rebuilt from those
    ''' angles and the slider returns to 0, so later drags are deltas from the typed value. Without
    ''' a target, the slider takes the angle and SldRotation_ValueChanged applies it. The slider
    ''' coerces the value to its range, so 400 becomes 360.
    ''' </summary>
    Private Sub TxtRotation_KeyDown(sender As Object, e As KeyEventArgs)
        If _isInternalChange OrElse e.Key <> Key.Enter Then Return

        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Dim val As Double
        If Double.TryParse(TxtRotation.Text, val) Then
            ' --- 選択範囲の取得ロジック ---
            Dim selectedIndices As New List(Of Integer)

            ' ① TxtInput のカーソル・テキスト選択範囲から取得
            If TxtInput.SelectionLength > 0 Then
                Dim startIndex = TxtInput.SelectionStart
                Dim length = TxtInput.SelectionLength
                For i = 0 To length - 1
                    selectedIndices.Add(startIndex + i)
                Next
            Else
                ' ② DataGridでチェック（IsSelected）されている文字を取得
                For i = 0 To textObj.Characters.Count - 1
                    If textObj.Characters(i).IsSelected Then
                        selectedIndices.Add(i)
                    End If
                Next
            End If
            ' 適用
            If selectedIndices.Count > 0 Then
                ' 複数文字に適用
                For Each index In selectedIndices
                    If index < textObj.Characters.Count Then
                        textObj.Characters(index).RotationAngle = val
                    End If
                Next
                ' Slider の基準点を更新し、Slider は 0 にリセット（相対操作用）
                initialRotationAngles.Clear()
                For Each idx In selectedIndices
                    initialRotationAngles.Add(textObj.Characters(idx).RotationAngle)
                Next
                ' If the slider was not already at 0, this raises SldRotation_ValueChanged. In
                ' relative mode that handler re-applies baseline + 0, which is the same typed
                ' angle.
                SldRotation.Value = 0
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            Else
                ' 選択がない場合は全体を回転
                SldRotation.Value = val ' これによりリアルタイム更新ロジックが走る
            End If
        End If
    End Sub

    ''' <summary>
    ''' In relative mode, leaving the box shows the last target's baseline plus the slider delta,
    ''' replacing any unapplied text. For example, baseline 30 with slider 15 shows 45.
    ''' </summary>
    Private Sub TxtRotation_LostFocus(sender As Object, e As RoutedEventArgs)
        If _isInternalChange OrElse Not isRelativeRotationMode OrElse initialRotationAngles.Count <= 0 Then Return
        Dim currentDisplay = initialRotationAngles.Last() + SldRotation.Value
        TxtRotation.Text = currentDisplay.ToString("F0")
    End Sub

    ''' <summary>
    ''' Reads all three combos at once. Text alignment maps index 0, 1 and 2 to Left, Center and
    ''' Right, and keeps its previous value for any other index, such as -1 when nothing is
    ''' selected. The horizontal and vertical settings store the raw index, including -1.
    ''' </summary>
    Private Sub AlignmentChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isInternalChange Then Return
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        Select Case CmbTextAlignment.SelectedIndex
            Case 0 : textObj.TextAlignment = TextAlignment.Left
            Case 1 : textObj.TextAlignment = TextAlignment.Center
            Case 2 : textObj.TextAlignment = TextAlignment.Right
        End Select
        textObj.HorizontalAlignment = CmbHorizontalAlignment.SelectedIndex
        textObj.VerticalAlignment = CmbVerticalAlignment.SelectedIndex

        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' Text-box form of SldAdjust_ValueChanged. Both boxes must parse; then the targeted characters
    ''' get the absolute Offset (x, y), or, without a target, AdjustPosition and the clip Position
    ''' move. Unlike the slider handler, it does not set _isInternalChange and does not move the
    ''' sliders.
    ''' </summary>
    Private Sub AdjustmentChanged(sender As Object, e As TextChangedEventArgs)
        ' 1. 再入状態の排除
        If _isInternalChange Then Return

        ' 2. データとUI同期の厳密なチェック
        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing OrElse Not isInitialized Then Return

        Dim x As Double
        Dim y As Double

        ' 数値変換に失敗した場合は処理を中断
        If Not Double.TryParse(TxtAdjustX.Text, x) Then Return
        If Not Double.TryParse(TxtAdjustY.Text, y) Then Return

        ' --- 選択範囲の取得：AdjustmentChanged (テキストボックス入力用) ---
        Dim selectedIndices As New List(Of Integer)
        If TxtInput.SelectionLength > 0 Then
            ' テキスト入力エリアで範囲指定されている場合
            For i = 0 To TxtInput.SelectionLength - 1
                selectedIndices.Add(TxtInput.SelectionStart + i)
            Next
        Else
            ' DataGridで文字が選択（チェック）されている場合
            For i = 0 To textObj.Characters.Count - 1
                If textObj.Characters(i).IsSelected Then selectedIndices.Add(i)
            Next
        End If

        ' 個別文字が選択されている場合は Characters(index).Offset のみを更新する
        If selectedIndices.Count > 0 Then
            For Each index In selectedIndices
                If index < textObj.Characters.Count Then
                    textObj.Characters(index).Offset = New Point(x, y)
                End If
            Next
        Else
            ' 文字選択がない場合のみ、クリップ全体として AdjustPosition を動かす
            textObj.AdjustPosition = New Point(x, y)
            If _targetClip IsNot Nothing Then _targetClip.Position = textObj.AdjustPosition
        End If

        ' 更新要求をエディター本体に通知
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' With a target, each character gets the typed size as FontSize, the baselines are rebuilt
    ''' from it and the slider returns to 0, so later drags are deltas from the typed size. Without
    ''' a target, the slider takes the size and its handler applies it. The absolute range of 1 to
    ''' 1000 coerces the value, so 0 becomes 1.
    ''' </summary>
    Private Sub TxtFontSize_KeyDown(sender As Object, e As KeyEventArgs)
        If _isInternalChange OrElse e.Key <> Key.Enter Then Return

        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return
        Dim size As Double
        If Double.TryParse(TxtFontSize.Text, size) Then
            ' --- 選択範囲の取得 ---
            Dim selectedIndices As New List(Of Integer)

            ' ① TxtInput のカーソル・テキスト選択範囲から取得
            If TxtInput.SelectionLength > 0 Then
                Dim startIndex = TxtInput.SelectionStart
                Dim length = TxtInput.SelectionLength
                For i = 0 To length - 1
                    selectedIndices.Add(startIndex + i)
                Next
            Else
                ' ② DataGridでチェック（IsSelected）されている文字を取得
                For i = 0 To textObj.Characters.Count - 1
                    If textObj.Characters(i).IsSelected Then
                        selectedIndices.Add(i)
                    End If
                Next
            End If
            ' 適用
            If selectedIndices.Count > 0 Then
                ' 複数文字に適用
                For Each index In selectedIndices
                    If index < textObj.Characters.Count Then
                        textObj.Characters(index).FontSize = size
                    End If
                Next
                ' Slider の基準点を更新し、Slider は 0 にリセット（相対操作用）
                initialFontSizes.Clear()
                For Each idx In selectedIndices
                    initialFontSizes.Add(textObj.Characters(idx).FontSize)
                Next
                ' If the slider was elsewhere, this raises SldFontSize_ValueChanged, which
                ' re-applies baseline + 0. Outside whole-clip mode, that path sets Scale to size /
                ' FontSize, which is 1.
                SldFontSize.Value = 0 ' スライダーを中央(0)に戻す
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            Else
                ' 選択がない場合は全体を変更
                SldFontSize.Value = size ' リアルタイム更新ロジックが走る
            End If
        End If
    End Sub

    ' スキューも同様に適用
    Private Sub TxtSkewAngle_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only a TxtInput selection counts as a target here; IsSelected flags are ignored. Without
        ' a text selection, the angle goes to the slider, whose handler treats it as a delta or as
        ' the absolute default depending on isRelativeSkewMode. A typed angle is written to the
        ' selected characters without the [-60, 60] clamp that the slider applies. The baselines
        ' are overwritten only when their count equals the selection length; for example, a
        ' 4-character selection with 3 captured baselines leaves them as they were.
        If _isInternalChange OrElse e.Key <> Key.Enter Then Return

        Dim textObj = DirectCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return
        Dim angle As Double
        If Double.TryParse(TxtSkewAngle.Text, angle) Then
            If TxtInput.SelectionLength > 0 Then
                ' 選択範囲内の文字に個別適用
                Dim start = TxtInput.SelectionStart
                Dim len = TxtInput.SelectionLength
                For i = start To start + len - 1
                    If i < textObj.Characters.Count Then
                        textObj.Characters(i).SkewAngle = angle
                    End If
                Next
                ' 相対基準も更新（次の調整のため）
                If initialSkewAngles.Count = len Then
                    For i = 0 To initialSkewAngles.Count - 1
                        initialSkewAngles(i) = angle
                    Next
                End If
                SldSkewAngle.Value = 0
                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            Else
                ' 従来通り全体変更
                SldSkewAngle.Value = angle
            End If
        End If
    End Sub

    ''' <summary>
    ''' In relative mode, leaving the box shows the last target's baseline plus the slider delta;
    ''' for example, baseline 10 with slider 5 shows 15.
    ''' </summary>
    Private Sub TxtSkewAngle_LostFocus(sender As Object, e As RoutedEventArgs)
        If _isInternalChange OrElse Not isRelativeSkewMode OrElse initialSkewAngles.Count <= 0 Then Return
        Dim currentDisplay = initialSkewAngles.Last() + SldSkewAngle.Value
        TxtSkewAngle.Text = currentDisplay.ToString("F0")
    End Sub

    ''' <summary>
    ''' Same display rule for size: baseline 20 with slider 5 shows 25, replacing any unapplied
    ''' text.
    ''' </summary>
    Private Sub TxtFontSize_LostFocus(sender As Object, e As RoutedEventArgs)
        If _isInternalChange OrElse Not isRelativeFontSizeMode OrElse initialFontSizes.Count <= 0 Then Return
        Dim currentDisplay = initialFontSizes.Last() + SldFontSize.Value
        TxtFontSize.Text = currentDisplay.ToString("F0")
    End Sub

    ''' <summary>
    ''' Handles Ctrl+C, Ctrl+X and Ctrl+V for a text box tied to this TextObject, carrying character
    ''' attributes through AppClipboard.Buffer. Copy and cut are marked handled, so the box's own
    ''' command doesn't run. Paste is left to the box, and for an internal paste the buffered
    ''' attributes are written afterwards.
    ''' </summary>
    Private Sub MainTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' 再入状態排除
        If _isInternalChange Then Return

        ' ターゲットとなるテキストボックスとオブジェクトの検証
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox Is Nothing Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)

        ' Ctrlキーが押されているか確認
        If textObj IsNot Nothing AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            Dim pressedKey As Key = e.Key

            ' 日本語入力中（IME処理中）の Key 競合を回避するロジック
            If pressedKey = Key.ImeProcessed Then
                ' While an IME is composing, Key reports ImeProcessed, so the physical key is read
                ' from ImeProcessedKey. If that read throws, the key stays ImeProcessed and no
                ' shortcut matches.
                Try
                    ' IME が処理したキーの元の物理キーコードを取り出す
                    pressedKey = e.ImeProcessedKey
                Catch ex As Exception
                End Try
            End If

            If pressedKey = Key.C Then
                CopySelection(txtBox, textObj)
                e.Handled = True
            ElseIf pressedKey = Key.X Then
                CopySelection(txtBox, textObj)
                DeleteSelection(txtBox, textObj)
                e.Handled = True
            ElseIf pressedKey = Key.V Then
                ' 直前にコピーした内容であればバッファを参照して紐づけを維持する
                Dim isInternalPaste As Boolean = False
                If AppClipboard.Buffer IsNot Nothing AndAlso AppClipboard.Buffer.Count > 0 Then
                    ' A paste counts as internal only when the system clipboard text equals the
                    ' buffer's string. Text copied elsewhere after the last internal copy
                    ' therefore pastes as plain default-styled characters.
                    If Forms.Clipboard.ContainsText() AndAlso Forms.Clipboard.GetText() = AppClipboard.GetBufferString() Then
                        isInternalPaste = True
                    End If
                End If

                If isInternalPaste Then
                    ' ＝＝＝ 内部貼り付け（バッファの参照による厳密な代入完全復元） ＝＝＝
                    Dim idx As Integer = txtBox.SelectionStart

                    ' Queued at Input priority, so it runs after this key event finishes, once the
                    ' box has inserted the text and TxtInput_TextChanged has added default-styled
                    ' characters. Those characters are then replaced with clones from the buffer,
                    ' starting at idx, the selection start captured before the paste.
                    Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub()
                                                                         ' モデル側の設定優先でオーバーライドする
                                                                         OverwriteCharacterData(textObj, idx, AppClipboard.Buffer)
                                                                     End Sub)
                End If
                ' e.Handled を false にすることで、外部テキストでも標準のテキスト挿入が正常処理される
                e.Handled = False
            End If
        End If
    End Sub


    ' エディタモデル内に保有する対象要素範囲の内容を、指定データに強制上書きする
    Private Sub OverwriteCharacterData(textObj As TextObject, startPos As Integer, buffer As List(Of CharacterInfo))
        ' Only replaces existing entries and never inserts, so the whole buffer must fit. For
        ' example, start 2 with 3 buffered characters needs at least 5 characters; with 4, it
        ' returns without changing anything. Clones are stored, so later edits to these characters
        ' don't alter the buffer.
        If _isInternalChange OrElse startPos < 0 OrElse startPos + buffer.Count > textObj.Characters.Count Then Return

        Dim i As Integer = 0
        While i < buffer.Count
            Dim targetIndex As Integer = startPos + i
            ' 既にあるアイテムを置き換える（新規追加を行わない）
            textObj.Characters(targetIndex) = buffer(i).Clone()
            i += 1
        End While

        ' 再描画要求
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' 選択範囲の文字をコピー
    Private Sub CopySelection(txtBox As TextBox, textObj As TextObject)
        ' Stores clones of the selected characters in AppClipboard.Buffer and puts the selected
        ' text on the system clipboard. Indices past the end of Characters are left out of the
        ' buffer, while the clipboard text still holds the whole selection.
        If _isInternalChange OrElse txtBox.SelectionLength = 0 Then Return
        Dim startIdx As Integer = txtBox.SelectionStart
        Dim len As Integer = txtBox.SelectionLength
        Dim buffer As New List(Of CharacterInfo)
        For i As Integer = 0 To len - 1
            Dim idx As Integer = startIdx + i
            If idx < textObj.Characters.Count Then
                buffer.Add(textObj.Characters(idx).Clone())
            End If
        Next
        AppClipboard.Buffer = buffer
        Forms.Clipboard.SetText(txtBox.SelectedText)
    End Sub

    ' クリップボードの文字をカーソル位置に挿入
    Private Sub PasteToSelection(txtBox As TextBox, textObj As TextObject)
        ' Model-side paste. A selection is deleted first. Then, at the cursor, it inserts either
        ' clones of the buffer, when the buffer's string matches the clipboard text, or one
        ' default-styled character per clipboard character. Finally it rebuilds Text and moves the
        ' caret past the inserted text.
        If _isInternalChange OrElse Not Forms.Clipboard.ContainsText() Then Return

        Dim clipboardText As String = Forms.Clipboard.GetText()
        Dim insertIdx As Integer = txtBox.SelectionStart

        ' 選択範囲があれば、先に削除してからカーソル位置に挿入する
        If txtBox.SelectionLength > 0 Then
            DeleteSelection(txtBox, textObj)
            ' DeleteSelection leaves the caret at the old selection start, which becomes the
            ' insert point.
            insertIdx = txtBox.SelectionStart
        End If

        ' 内部バッファと一致する場合は、個別の属性コピーを行う（アプリ内の内部貼り付けのみ保証）
        Dim isInternalPaste As Boolean = False
        If AppClipboard.Buffer IsNot Nothing AndAlso AppClipboard.Buffer.Count > 0 Then
            If AppClipboard.GetBufferString() = clipboardText Then
                isInternalPaste = True
            End If
        End If

        If isInternalPaste Then
            ' Each buffered character is cloned again, so repeated pastes don't share instances
            ' with each other or with the buffer.
            For i As Integer = 0 To AppClipboard.Buffer.Count - 1
                textObj.Characters.Insert(insertIdx + i, AppClipboard.Buffer(i).Clone())
            Next
        Else
            ' Characters from outside take only family, size and brush from the defaults, unlike
            ' those created in TxtInput_TextChanged, which also copy skew and set rotation,
            ' kerning and scale.
            For i As Integer = 0 To clipboardText.Length - 1
                Dim charInfo As New CharacterInfo With {
                .Character = clipboardText(i),
                .FontFamily = textObj.DefaultFontFamily,
                .FontSize = textObj.DefaultFontSize,
                .Brush = textObj.DefaultBrush
            }
                textObj.Characters.Insert(insertIdx + i, charInfo)
            Next
        End If


        UpdateTextModel(textObj)

        ' カーソル位置を挿入した末尾の次に移動
        txtBox.SelectionStart = insertIdx + clipboardText.Length
        txtBox.SelectionLength = 0

        ' 再描画要求
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' 選択範囲の文字を削除
    Private Sub DeleteSelection(txtBox As TextBox, textObj As TextObject)
        ' Removes the selected characters from the model, then removes the same text from the box
        ' with TxtInput_TextChanged detached, so the box edit isn't replayed on the model a second
        ' time.
        If _isInternalChange Then Return
        Dim startIdx As Integer = txtBox.SelectionStart
        Dim len As Integer = txtBox.SelectionLength
        If len = 0 Then Return

        ' Removal runs from the end so earlier indices stay valid: start 1 with length 3 removes
        ' 3, then 2, then 1.
        For i As Integer = len - 1 To 0 Step -1
            If startIdx + i < textObj.Characters.Count Then
                textObj.Characters.RemoveAt(startIdx + i)
            End If
        Next

        UpdateTextModel(textObj)
        ' テキストボックスからも同じ範囲を消す（TextChanged でモデルを二重に削らないよう外しておく）
        RemoveHandler TxtInput.TextChanged, AddressOf TxtInput_TextChanged
        txtBox.SelectedText = ""
        AddHandler TxtInput.TextChanged, AddressOf TxtInput_TextChanged

        ' カーソル位置を調整
        txtBox.SelectionStart = startIdx
        txtBox.SelectionLength = 0

        ' 再描画要求
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Rebuilds Text by joining each character's Character in list order. While _isInternalChange
    ''' is set, it returns without changing anything.
    ''' </summary>
    Private Sub UpdateTextModel(textObj As TextObject)
        If _isInternalChange Then Return
        Dim sb As New StringBuilder()
        For Each charInfo In textObj.Characters
            sb.Append(charInfo.Character)
        Next
        textObj.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Unlike AlignmentChanged, this also runs before the one-time initialization and is guarded
    ''' only by _isInternalChange. Index values other than 0 to 2 leave the alignment as it was.
    ''' </summary>
    Private Sub CmbTextAlignment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbTextAlignment.SelectionChanged
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Select Case CmbTextAlignment.SelectedIndex
            Case 0 : textObj.TextAlignment = TextAlignment.Left
            Case 1 : textObj.TextAlignment = TextAlignment.Center
            Case 2 : textObj.TextAlignment = TextAlignment.Right
        End Select

        ' TextObjectに再計算要求を設定
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        ' 再描画要求
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Stores the selected index directly, including -1 when nothing is selected.
    ''' </summary>
    Private Sub CmbHorizontalAlignment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbHorizontalAlignment.SelectionChanged
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        textObj.HorizontalAlignment = CmbHorizontalAlignment.SelectedIndex

        ' TextObjectに再計算要求を設定
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        ' 再描画要求
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Stores the selected index directly, including -1 when nothing is selected.
    ''' </summary>
    Private Sub CmbVerticalAlignment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbVerticalAlignment.SelectionChanged
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        textObj.VerticalAlignment = CmbVerticalAlignment.SelectedIndex

        ' TextObjectに再計算要求を設定
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        ' 再描画要求
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' --- UI更新用 ---
    ' モデルの値を各UIコントロールに反映
    Public Sub UpdateUI()
        ' Pushes the model into every control with _isInternalChange set, so the value and
        ' selection handlers triggered by these assignments return at once. Any exception inside
        ' the Try is swallowed; the controls after the failing step are then not refreshed, and
        ' the flag is still cleared at the end.
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        _isInternalChange = True

        Try
            ' Controls are locked or unlocked by edit mode before any values are written.
            ApplyUILock()
            ' 1. テキスト内容
            TxtInput.Text = textObj.Text

            ' 2. フォント色
            If TypeOf textObj.DefaultBrush Is SolidColorBrush Then
                RectFontColor.Fill = textObj.DefaultBrush
            End If

            ' The target is found as in the edit handlers: the text selection, or else the
            ' characters with IsSelected set.
            Dim targetIndices As New List(Of Integer)
            Dim isTargetChanged As Boolean

            If TxtInput.SelectionLength > 0 Then
                For i = 0 To TxtInput.SelectionLength - 1
                    targetIndices.Add(TxtInput.SelectionStart + i)
                Next
            Else
                For i = 0 To textObj.Characters.Count - 1
                    If textObj.Characters(i).IsSelected Then targetIndices.Add(i)
                Next
            End If

            ' 2つのリストが完全に一致（順序も含む）するかを判定し、異なる場合のみターゲット更新
            isTargetChanged = Not targetIndices.SequenceEqual(_lastTargetIndices)

            ' With a target, a changed index list turns on all three relative modes, resets the
            ' size, skew and rotation sliders to 0 with ranges of ±500, ±90 and ±360, clears the
            ' text box bindings and captures baselines. An unchanged list keeps the existing
            ' baselines, so the sliders stay deltas from the same reference.
            If targetIndices.Count > 0 Then
                ' 選択が変化した時だけ相対基準をリセットし、新しく現在の値をコピー
                If isTargetChanged Then
                    ' 古いリストを完全に破棄し、新しいリストに置き換える
                    _lastTargetIndices = New List(Of Integer)(targetIndices)

                    isRelativeFontSizeMode = True
                    isRelativeSkewMode = True
                    isRelativeRotationMode = True

                    ' Slider・TextBoxの初期化
                    RemoveHandler SldFontSize.ValueChanged, AddressOf SldFontSize_ValueChanged
                    ' The range is set before the value, so the 0 isn't coerced up to the minimum
                    ' of 1 left over from the untargeted range.
                    SldFontSize.Minimum = -500
                    SldFontSize.Maximum = 500
                    SldFontSize.Value = 0
                    AddHandler SldFontSize.ValueChanged, AddressOf SldFontSize_ValueChanged
                    ' The untargeted state binds TxtFontSize to the slider. The binding is cleared
                    ' here so the box can show the last target's actual size instead of the
                    ' slider's delta.
                    BindingOperations.ClearBinding(TxtFontSize, TextBox.TextProperty)

                    RemoveHandler SldSkewAngle.ValueChanged, AddressOf SldSkewAngle_ValueChanged
                    SldSkewAngle.Minimum = -90 : SldSkewAngle.Maximum = 90 : SldSkewAngle.Value = 0
                    AddHandler SldSkewAngle.ValueChanged, AddressOf SldSkewAngle_ValueChanged
                    BindingOperations.ClearBinding(TxtSkewAngle, TextBox.TextProperty)

                    RemoveHandler SldRotation.ValueChanged, AddressOf SldRotation_ValueChanged
                    SldRotation.Minimum = -360 : SldRotation.Maximum = 360 : SldRotation.Value = 0
                    AddHandler SldRotation.ValueChanged, AddressOf SldRotation_ValueChanged
                    BindingOperations.ClearBinding(TxtRotation, TextBox.TextProperty)

                    ' 新しい選択範囲の初期値を取得
                    initialFontSizes.Clear() : initialSkewAngles.Clear() : initialRotationAngles.Clear() : initialOffsets.Clear()
                    ' Out-of-range indices are skipped, so the baseline lists can end up shorter
                    ' than _lastTargetIndices. The relative slider handlers then do nothing for
                    ' this target.
                    For Each idx In targetIndices
                        If idx < textObj.Characters.Count Then
                            Dim char_ = textObj.Characters(idx)
                            initialFontSizes.Add(char_.FontSize)
                            initialSkewAngles.Add(char_.SkewAngle)
                            initialRotationAngles.Add(char_.RotationAngle)
                            initialOffsets.Add(char_.Offset)
                        End If
                    Next
                End If

                ' 再選択時も背景色を LightCoral に維持する
                TxtFontSize.Background = Brushes.LightCoral
                TxtSkewAngle.Background = Brushes.LightCoral
                TxtRotation.Background = Brushes.LightCoral
                TxtAdjustX.Background = Brushes.LightCoral
                TxtAdjustY.Background = Brushes.LightCoral

                ' 選択範囲が複数ある場合、UIの数値は最後に選択された文字の値を表示する
                Dim lastIdx = targetIndices.Last()
                ' The values shown are the last target's. For example, a selection covering
                ' characters 2 to 4 shows character 4's size, skew, rotation and offset.
                If lastIdx < textObj.Characters.Count Then
                    Dim lastChar = textObj.Characters(lastIdx)
                    TxtFontName.Text = lastChar.FontFamily.Source
                    TxtFontName.FontFamily = lastChar.FontFamily
                    ' 相対モードのスライダーは選択時の角度からの差分（選択直後は 0）
                    SldRotation.Value = lastChar.RotationAngle - initialRotationAngles.Last()
                    ' Offsets are absolute, so the offset sliders show the last target's own
                    ' offset rather than a delta.
                    SldAdjustX.Value = lastChar.Offset.X
                    SldAdjustY.Value = lastChar.Offset.Y
                    TxtFontSize.Text = lastChar.FontSize.ToString("F0")
                    TxtSkewAngle.Text = lastChar.SkewAngle.ToString("F0")
                    TxtRotation.Text = lastChar.RotationAngle.ToString("F0")
                    TxtAdjustX.Text = lastChar.Offset.X.ToString("F0")
                    TxtAdjustY.Text = lastChar.Offset.Y.ToString("F0")
                End If

            Else
                ' 選択がない場合（絶対値モード）
                ' 相対基準をすべてクリアして、スライダーの値を現在の文字の属性から引継ぐ
                _lastTargetIndices.Clear()
                ' Clearing _lastTargetIndices makes the next target count as changed, even if it
                ' is the same range as before, so its baselines are captured again.
                isRelativeFontSizeMode = False
                isRelativeSkewMode = False
                isRelativeRotationMode = False

                ' 入力エリアの背景色を通常（#1A1A1A）に戻す
                Dim bc As New BrushConverter()
                TxtFontSize.Background = bc.ConvertFrom("#1A1A1A")
                TxtSkewAngle.Background = bc.ConvertFrom("#1A1A1A")
                TxtRotation.Background = bc.ConvertFrom("#1A1A1A")
                TxtAdjustX.Background = bc.ConvertFrom("#1A1A1A")
                TxtAdjustY.Background = bc.ConvertFrom("#1A1A1A")
                TxtFontName.Text = textObj.DefaultFontFamily.Source
                TxtFontName.FontFamily = textObj.DefaultFontFamily
                RemoveHandler SldFontSize.ValueChanged, AddressOf SldFontSize_ValueChanged
                ' Absolute size range is 1 to 1000. A DefaultFontSize outside that range is
                ' coerced on the slider only; the model keeps its value because the handler is
                ' detached and the flag is set.
                SldFontSize.Minimum = 1 : SldFontSize.Maximum = 1000 : SldFontSize.Value = textObj.DefaultFontSize
                AddHandler SldFontSize.ValueChanged, AddressOf SldFontSize_ValueChanged
                ' Binds by element name with F0 formatting. TextBox.Text binds two-way by default,
                ' so a value committed when the box loses focus also moves the slider and reaches
                ' the model through SldFontSize_ValueChanged.
                Dim fontSizeBinding = New Binding("Value") With {
                    .ElementName = "SldFontSize",
                    .StringFormat = "{0:F0}"
                }
                TxtFontSize.SetBinding(TextBox.TextProperty, fontSizeBinding)

                RemoveHandler SldSkewAngle.ValueChanged, AddressOf SldSkewAngle_ValueChanged
                ' The absolute skew range matches the clamp that relative mode applies to each
                ' character.
                SldSkewAngle.Minimum = -60 : SldSkewAngle.Maximum = 60 : SldSkewAngle.Value = textObj.DefaultSkewAngle
                AddHandler SldSkewAngle.ValueChanged, AddressOf SldSkewAngle_ValueChanged
                TxtSkewAngle.Text = textObj.DefaultSkewAngle.ToString("F0")

                RemoveHandler SldRotation.ValueChanged, AddressOf SldRotation_ValueChanged
                ' With no target, the slider shows the object's Rotation; the rotation range is
                ' ±360 in both modes.
                SldRotation.Minimum = -360 : SldRotation.Maximum = 360 : SldRotation.Value = textObj.Rotation
                AddHandler SldRotation.ValueChanged, AddressOf SldRotation_ValueChanged
                TxtRotation.Text = textObj.Rotation.ToString("F0")

                SldAdjustX.Value = textObj.AdjustPosition.X
                SldAdjustY.Value = textObj.AdjustPosition.Y
                TxtAdjustX.Text = textObj.AdjustPosition.X.ToString("F0")
                TxtAdjustY.Text = textObj.AdjustPosition.Y.ToString("F0")
            End If

            ' 4. パレットカラー（全体）
            SetPaletteColor(RectPalette1, textObj.PaletteColors, 0)
            ' The six fixed swatches read slots 0 to 5 of PaletteColors. A missing or unparsable
            ' entry leaves that swatch's current fill.
            SetPaletteColor(RectPalette2, textObj.PaletteColors, 1)
            SetPaletteColor(RectPalette3, textObj.PaletteColors, 2)
            SetPaletteColor(RectPalette4, textObj.PaletteColors, 3)
            SetPaletteColor(RectPalette5, textObj.PaletteColors, 4)
            SetPaletteColor(RectPalette6, textObj.PaletteColors, 5)

            '読み上げの状態を反映
            If TypeOf _targetClip Is TextClip Then
                ' The checkbox is enabled only when the clip has a Yomiage file. For a target that
                ' isn't a TextClip it is disabled and unchecked, and txtYomiage keeps its previous
                ' text.
                Dim tClip = DirectCast(_targetClip, TextClip)
                chkYomiage.IsEnabled = tClip.HasYomiageFile
                chkYomiage.IsChecked = tClip.IsYomiageEnabled
                txtYomiage.Text = tClip.YomiageText
            Else
                chkYomiage.IsEnabled = False
                chkYomiage.IsChecked = False
            End If


            ' 5. 配置設定
            Select Case textObj.TextAlignment
                ' Alignment values outside these three leave the combo's selection as it was.
                Case TextAlignment.Left : CmbTextAlignment.SelectedIndex = 0
                Case TextAlignment.Center : CmbTextAlignment.SelectedIndex = 1
                Case TextAlignment.Right : CmbTextAlignment.SelectedIndex = 2
            End Select
            ChkLayoutIncludeDecoration.IsChecked = textObj.IsLayoutIncludingDecoration
            CmbHorizontalAlignment.SelectedIndex = textObj.HorizontalAlignment
            CmbVerticalAlignment.SelectedIndex = textObj.VerticalAlignment

            ' 6. 行間と下部空白
            TxtLineSpacing.Text = textObj.LineSpacing.ToString("F0")
            TxtGlobalKerning.Text = textObj.GlobalKerning.ToString("F0")

            ' 7. ベース設定
            Dim base = textObj.BaseSettings
            ' Base settings are copied into their controls on every refresh. Their Handles-based
            ' handlers fire but return, because _isInternalChange is set.
            ChkBaseVisible.IsChecked = base.IsVisible
            RectBaseFillColor.Fill = New SolidColorBrush(base.FillColor)
            RectBaseBorderColor.Fill = New SolidColorBrush(base.BorderColor)
            SldBaseGlobalOpacity.Value = base.GlobalOpacity
            SldBaseFillOpacity.Value = base.FillOpacity
            SldBaseShapeAdjust.Value = base.ShapeOption
            SldBaseBorderThickness.Value = base.BorderThickness
            CmbBaseShape.SelectedIndex = base.Shape
            TxtBasePaddingTop.Text = base.PaddingTop.ToString("F0")
            TxtBasePaddingBottom.Text = base.PaddingBottom.ToString("F0")
            TxtBasePaddingLeft.Text = base.PaddingLeft.ToString("F0")
            TxtBasePaddingRight.Text = base.PaddingRight.ToString("F0")

        Catch ex As Exception

        End Try
        ' Reached after a swallowed exception too, so the panel doesn't stay in the
        ' internal-change state.
        _isInternalChange = False
    End Sub


    ''' <summary>
    ''' Switches to vertical layout. The object and clip rotate 90 degrees, and each character is
    ''' counter-rotated by -90, except the listed full-width brackets and dashes, which stay at 0.
    ''' Small kana and the two listed punctuation marks get offsets proportional to their size. All
    ''' other characters have their offset reset to (0, 0), discarding earlier offsets.
    ''' </summary>
    Private Sub btnVertical_Click(sender As Object, e As RoutedEventArgs)
        If _isInternalChange Then Return

        Dim textObj As TextObject = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return
        '全体を90度傾ける。
        textObj.IsVertical = True
        textObj.Rotation = 90
        If _targetClip IsNot Nothing Then _targetClip.Rotation = 90
        ' --- 全角記号以外を-90度、指定文字を浮かす ---
        For Each charInfo In textObj.Characters
            Dim c As Char = charInfo.Character

            If "ー―…（）［］｛｝〈〉《》「」『』".Contains(c) Then
                ' 日本語の全角記号は 0度（回転なし）
                charInfo.RotationAngle = 0
            Else
                ' それ以外（英数字、漢字など）は -90度
                charInfo.RotationAngle = -90
            End If

            ' 浮かせる文字の判定（小さい「ぁ」など、句読点）
            ' フォントサイズに応じて位置を微調整
            If "ぁぃぅぇぉっゃゅょゎァィゥェォッャュョヮ".Contains(c) Then
                ' Example: at size 50, a small kana moves by (-1, -11).
                charInfo.Offset = New Point(-charInfo.FontSize * 0.02, -charInfo.FontSize * 0.22)
            ElseIf "、。".Contains(c) Then
                ' At size 50 this is (-1, -30), moving punctuation further up than small kana.
                charInfo.Offset = New Point(-charInfo.FontSize * 0.02, -charInfo.FontSize * 0.6)
            Else
                charInfo.Offset = New Point(0, 0)
            End If
        Next

        ' UIの値をスライダー・入力欄に反映
        UpdateUI()

        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' パレットの色を文字列から設定する
    Private Sub SetPaletteColor(rect As System.Windows.Shapes.Rectangle, colors As List(Of String), index As Integer)
        ' Entries are parsed by ColorConverter. A bad string throws and is ignored, keeping the
        ' swatch's previous fill, and indices beyond the list are skipped.
        If colors IsNot Nothing AndAlso index < colors.Count Then
            Try
                Dim mediaColor = ColorConverter.ConvertFromString(colors(index))
                rect.Fill = New SolidColorBrush(CType(mediaColor, Color))
            Catch
            End Try
        End If
    End Sub

    Private Sub UserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    End Sub

    ''' <summary>
    ''' Writes the checkbox state to BaseSettings.IsVisible, flags layout and requests a render.
    ''' </summary>
    Private Sub ChkBase_Changed(sender As Object, e As RoutedEventArgs) Handles ChkBaseVisible.Checked, ChkBaseVisible.Unchecked
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        textObj.BaseSettings.IsVisible = ChkBaseVisible.IsChecked
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' One handler serves both base colour swatches, and the rectangle's Name picks which model
    ''' colour changes, so the Name must match one of the strings below. The dialog starts at the
    ''' swatch's colour only when its Fill is a SolidColorBrush.
    ''' </summary>
    Private Sub RectBaseColor_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles RectBaseFillColor.MouseLeftButtonDown, RectBaseBorderColor.MouseLeftButtonDown
        ' ベース色の選択
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Dim rect = CType(sender, Rectangle)
        Using dlg As New Forms.ColorDialog()
            Dim currentBrush = TryCast(rect.Fill, SolidColorBrush)
            If currentBrush IsNot Nothing Then dlg.Color = System.Drawing.Color.FromArgb(currentBrush.Color.A, currentBrush.Color.R, currentBrush.Color.G, currentBrush.Color.B)

            If dlg.ShowDialog() = Forms.DialogResult.OK Then
                Dim newColor = System.Windows.Media.Color.FromArgb(dlg.Color.A, dlg.Color.R, dlg.Color.G, dlg.Color.B)
                Dim newBrush As New SolidColorBrush(newColor)
                newBrush.Freeze()
                rect.Fill = newBrush

                ' Rectangle の Name 値でモデル内の色プロパティを個別に更新
                If rect.Name = "RectBaseFillColor" Then textObj.BaseSettings.FillColor = newColor
                If rect.Name = "RectBaseBorderColor" Then textObj.BaseSettings.BorderColor = newColor
                If rect.Name = "RectBaseShadowColor" Then textObj.BaseSettings.ShadowColor = newColor

                Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
                If curObj IsNot Nothing Then
                    curObj.NeedsLayout = True
                End If
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Chooses the setting by the slider's Name. A Name not listed here changes nothing in the
    ''' model but still flags layout and requests a render. The value is read from the slider itself
    ''' rather than from the event arguments.
    ''' </summary>
    Private Sub SldBase_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldBaseGlobalOpacity.ValueChanged, SldBaseShapeAdjust.ValueChanged, SldBaseFillOpacity.ValueChanged, SldBaseBorderThickness.ValueChanged
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Dim sld = CType(sender, Slider)
        Dim val = sld.Value

        Select Case sld.Name
            Case "SldBaseGlobalOpacity" : textObj.BaseSettings.GlobalOpacity = val
            Case "SldBaseFillOpacity" : textObj.BaseSettings.FillOpacity = val
            Case "SldBaseBorderThickness" : textObj.BaseSettings.BorderThickness = val
            Case "SldBaseShapeAdjust" : textObj.BaseSettings.ShapeOption = val
            Case "SldBaseShadowSize" : textObj.BaseSettings.ShadowSize = val
            Case "SldBaseShadowBlur" : textObj.BaseSettings.ShadowBlur = val
            Case "SldBaseShadowAngle" : textObj.BaseSettings.ShadowAngle = val
        End Select
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Stores the selected index directly as the base shape, including -1 when nothing is selected.
    ''' </summary>
    Private Sub CmbBaseShape_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbBaseShape.SelectionChanged
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        textObj.BaseSettings.Shape = CmbBaseShape.SelectedIndex
        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Enter applies the parsed padding for the box chosen by its Name. Unparsable text is ignored,
    ''' and then no render is requested.
    ''' </summary>
    Private Sub TxtBasePadding_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtBasePaddingTop.KeyDown, TxtBasePaddingLeft.KeyDown, TxtBasePaddingRight.KeyDown, TxtBasePaddingBottom.KeyDown
        If e.Key <> Key.Enter Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        Dim tb = CType(sender, TextBox)
        Dim val As Double
        If Double.TryParse(tb.Text, val) Then
            Select Case tb.Name
                Case "TxtBasePaddingTop" : textObj.BaseSettings.PaddingTop = val
                Case "TxtBasePaddingBottom" : textObj.BaseSettings.PaddingBottom = val
                Case "TxtBasePaddingLeft" : textObj.BaseSettings.PaddingLeft = val
                Case "TxtBasePaddingRight" : textObj.BaseSettings.PaddingRight = val
            End Select
            Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
            If curObj IsNot Nothing Then
                curObj.NeedsLayout = True
            End If
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub


    ' --- フォーカス時の全選択処理 ---
    ' キーボードでタブ移動／フォーカス付与されたときの処理
    Private Sub SelectAllText_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting all on focus lets typed digits replace the whole padding value.
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing Then
            tb.SelectAll()
        End If
    End Sub


    ' マウスクリックによるフォーカス取得時の処理
    Private Sub SelectAllText_MouseClick(sender As Object, e As MouseButtonEventArgs)
        ' Marking the preview mouse-down handled stops the box from placing the caret at the click
        ' point, which would clear the SelectAll. Once the box has focus, clicks position the
        ' caret normally.
        Dim tb = TryCast(sender, TextBox)
        ' すでにフォーカスがある場合はマウスによるカーソル配置を優先する
        If tb IsNot Nothing AndAlso Not tb.IsKeyboardFocusWithin Then
            e.Handled = True
            tb.Focus()
            tb.SelectAll()
        End If
    End Sub


    ''' <summary>
    ''' Unlike most handlers, this raises RenderRequested even when there is no TextObject.
    ''' </summary>
    Private Sub LayoutSettingChanged(sender As Object, e As RoutedEventArgs)
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj IsNot Nothing Then
            textObj.IsLayoutIncludingDecoration = ChkLayoutIncludeDecoration.IsChecked.GetValueOrDefault()
            textObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' --- プリセット保存 ---
    Private Sub BtnOpenPresetSave_Click(sender As Object, e As RoutedEventArgs)
        ' Passes the live TextObject to a modal PresetNameWindow in Save mode; nothing here
        ' changes the model.
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        ' プリセット保存ウィンドウをモーダルで開く
        Dim presetWindow As New PresetNameWindow(PresetNameWindow.PresetMode.Save, textObj)
        presetWindow.Owner = Window.GetWindow(Me)
        presetWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Unchecking clears IsSelected on every character, which empties the flag-based target. An
    ''' indeterminate state compares as Nothing and clears nothing.
    ''' </summary>
    Private Sub ChkIndividualSelection_Changed(sender As Object, e As RoutedEventArgs) Handles chkIndividualSelection.Checked, chkIndividualSelection.Unchecked
        If _isInternalChange Then Return
        Dim textObj = TryCast(Me.DataContext, TextObject)
        If textObj Is Nothing Then Return

        ' チェックを外したら、すべての文字選択をリセット
        If chkIndividualSelection.IsChecked = False Then
            For Each charInfo In textObj.Characters
                charInfo.IsSelected = False
            Next
        End If

        Dim curObj As TextObject = TryCast(Me.DataContext, TextObject)
        If curObj IsNot Nothing Then
            curObj.NeedsLayout = True
        End If
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Ctrl+click sets the X slider to 0. That runs SldAdjust_ValueChanged, so the zero reaches the
    ''' targeted offsets or AdjustPosition.
    ''' </summary>
    Private Sub X_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            ' Ctrl押下中：スライダーを0（中央）に戻す
            SldAdjustX.Value = 0
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same for Y: the zero reaches the targeted offsets or AdjustPosition through the slider
    ''' handler.
    ''' </summary>
    Private Sub Y_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            ' Ctrl押下中：スライダーを0（中央）に戻す
            SldAdjustY.Value = 0
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' In relative mode, 0 means no delta, which restores each target's captured angle. In absolute
    ''' mode, it sets the object and clip rotation to 0.
    ''' </summary>
    Private Sub Rotate_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            ' Ctrl押下中：スライダーを0（中央）に戻す
            SldRotation.Value = 0
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Outside whole-clip mode (an edit index other than 100), text entry, font, colour, palette,
    ''' vertical, preset, alignment and base controls are disabled or made click-through. Size,
    ''' skew, rotation and offsets stay usable. Global kerning is disabled only when the mode is not
    ''' whole-clip and individual selection is checked.
    ''' </summary>
    Private Sub ApplyUILock()
        ' 個別編集モードかどうかを判定（Index = 100 がクリップ全体編集）
        Dim isWholeMode As Boolean = (_currentEditIndex = 100)

        ' ① 2番目以降の編集にともなって操作を無効化する
        TxtInput.IsEnabled = isWholeMode
        BtnSelectFont.IsEnabled = isWholeMode
        RectFontColor.IsHitTestVisible = isWholeMode
        RectPalette1.IsHitTestVisible = isWholeMode
        RectPalette2.IsHitTestVisible = isWholeMode
        RectPalette3.IsHitTestVisible = isWholeMode
        RectPalette4.IsHitTestVisible = isWholeMode
        RectPalette5.IsHitTestVisible = isWholeMode
        RectPalette6.IsHitTestVisible = isWholeMode
        btnVertical.IsEnabled = isWholeMode
        btnOpenPresetSave.IsEnabled = isWholeMode

        ' 配置の設定を無効化
        CmbTextAlignment.IsEnabled = isWholeMode
        CmbHorizontalAlignment.IsEnabled = isWholeMode
        CmbVerticalAlignment.IsEnabled = isWholeMode
        ChkLayoutIncludeDecoration.IsEnabled = isWholeMode

        ' ② ベースのパラメータを固定
        ChkBaseVisible.IsEnabled = isWholeMode
        CmbBaseShape.IsEnabled = isWholeMode
        SldBaseShapeAdjust.IsEnabled = isWholeMode

        RectBaseFillColor.IsHitTestVisible = isWholeMode
        SldBaseFillOpacity.IsEnabled = isWholeMode
        RectBaseBorderColor.IsHitTestVisible = isWholeMode
        SldBaseBorderThickness.IsEnabled = isWholeMode
        TxtBasePaddingTop.IsEnabled = isWholeMode
        TxtBasePaddingBottom.IsEnabled = isWholeMode
        TxtBasePaddingLeft.IsEnabled = isWholeMode
        TxtBasePaddingRight.IsEnabled = isWholeMode

        ' 字間は全体モードか個別選択モードでない場合に有効
        TxtGlobalKerning.IsEnabled = (isWholeMode OrElse Not IsIndividualSelectionMode)

    End Sub
End Class
End Namespace
