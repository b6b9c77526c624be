' Hosts an AnimRangeSlider that sets how many frames a VisualClip spends animating in and out,
' plus combo boxes for the in and out easings. SetClip loads a clip into the controls while
' _isInternalChange is True, so the handlers ignore those writes. Later slider moves reach
' OnSliderValueChanged and combo changes reach OnEasingChanged; both update the clip and raise
' RenderRequested. Frame counts are the clip's Duration times 30, floored.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace IxtaFen
''' <summary>
''' animationbehaviorsettingspanel.xaml の相互作用ロジック
''' </summary>
Partial Public Class AnimationBehaviorSettingsPanel
#Disable Warning BC42105 ' 関数はすべてのコード パスで値を返しません
    ''' <summary>
    ''' Built once in the constructor and hosted in RsContainer; StartValue is the in length and
    ''' Maximum minus EndValue is the out length.
    ''' </summary>
    Private _rs As AnimRangeSlider
    ''' <summary>
    ''' Nothing until SetClip runs; the slider and easing handlers return early while it is Nothing.
    ''' </summary>
    Private _targetClip As VisualClip
    ''' <summary>
    ''' True only while SetClip writes the controls, so the notifications those writes raise are not
    ''' copied back into the clip.
    ''' </summary>
    Private _isInternalChange As Boolean = False

    ' 外部（エディターウィンドウ）に「画面を再描画してほしい！」と伝える合図
    Public Event RenderRequested As EventHandler

    Public Sub New()
        InitializeComponent()

        ' 使い魔（スライダー）を生成して、ケースに入れる
        _rs = New AnimRangeSlider()
        RsContainer.Child = _rs

        ' XAML側でx:Name="AnimRS"を指定した時と同じように名前を登録
        Me.RegisterName("AnimRS", _rs)

        'スライダーの変更監視
        Dim startValDesc = DependencyPropertyDescriptor.FromProperty(AnimRangeSlider.StartValueProperty, GetType(AnimRangeSlider))
        Dim endValDesc = DependencyPropertyDescriptor.FromProperty(AnimRangeSlider.EndValueProperty, GetType(AnimRangeSlider))

        startValDesc.AddValueChanged(_rs, AddressOf OnSliderValueChanged)
        endValDesc.AddValueChanged(_rs, AddressOf OnSliderValueChanged)

        'イージングの変更を監視
        AddHandler CmbInEasing.SelectionChanged, AddressOf OnEasingChanged
        AddHandler CmbOutEasing.SelectionChanged, AddressOf OnEasingChanged
    End Sub
    ' 記述子の監視は共有の表に _rs とこのパネルを掴んだまま残るので、画面から外れたら外し、戻ったら付け直す
    Private Sub Panel_LoadedUnloaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded, Me.Unloaded
        Dim startValDesc = DependencyPropertyDescriptor.FromProperty(AnimRangeSlider.StartValueProperty, GetType(AnimRangeSlider))
        Dim endValDesc = DependencyPropertyDescriptor.FromProperty(AnimRangeSlider.EndValueProperty, GetType(AnimRangeSlider))
        ' Removing first means a repeated Loaded, or one following the constructor's subscription,
        ' never leaves a second handler; on Unloaded nothing is re-added.
        startValDesc.RemoveValueChanged(_rs, AddressOf OnSliderValueChanged)
        endValDesc.RemoveValueChanged(_rs, AddressOf OnSliderValueChanged)
        If e.RoutedEvent Is LoadedEvent Then
            startValDesc.AddValueChanged(_rs, AddressOf OnSliderValueChanged)
            endValDesc.AddValueChanged(_rs, AddressOf OnSliderValueChanged)
        End If
    End Sub
    ''' <summary>
    ''' Each combo item's Tag names its AnimEasing member (the XAML order does not matter). Both
    ''' easings are rewritten whichever combo changed.
    ''' </summary>
    Private Sub OnEasingChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SetClip assigns _targetClip before its SelectEasing calls raise SelectionChanged, so the
        ' flag alone keeps those calls from writing the clip.
        If _isInternalChange OrElse _targetClip Is Nothing Then Return

        _targetClip.AnimInEasing = EasingFromCombo(CmbInEasing)
        _targetClip.AnimOutEasing = EasingFromCombo(CmbOutEasing)

        ' 再描画と保存のトリガー
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub
    ' 項目の Tag（AnimEasing の名前）から値を得る。未選択は None
    Private Shared Function EasingFromCombo(cmb As ComboBox) As AnimEasing
        Dim item = TryCast(cmb.SelectedItem, ComboBoxItem)
        If item Is Nothing Then Return AnimEasing.None
        ' A Tag that is not an AnimEasing member name makes Enum.Parse throw, so each item's Tag
        ' must match a member name exactly.
        Return CType([Enum].Parse(GetType(AnimEasing), CStr(item.Tag)), AnimEasing)
    End Function
    ' AnimEasing の名前と同じ Tag の項目を選ぶ（該当なしは未選択）
    Private Shared Sub SelectEasing(cmb As ComboBox, easing As AnimEasing)
        ' When no Tag matches, FirstOrDefault yields Nothing and the combo is cleared, which
        ' EasingFromCombo reads back as None.
        cmb.SelectedItem = cmb.Items.OfType(Of ComboBoxItem)().FirstOrDefault(Function(i) CStr(i.Tag) = easing.ToString())
    End Sub
    Private Sub OnSliderValueChanged(sender As Object, e As EventArgs)
        If _isInternalChange OrElse _targetClip Is Nothing Then Return

#Disable Warning BC42016 ' 暗黙的な型変換。
        ' --- インジケーターの数値をビデオクリップに反映 ---
        ' 万が一アニメーションの設定がすでにあった場合の対処
        If CInt(_rs.StartValue) = 0 AndAlso _targetClip.AnimInDuration > 0 AndAlso TypeOf _targetClip Is TextClip Then
            Dim txtClip As TextClip = DirectCast(_targetClip, TextClip)
            ' もし「フレーム0」に既存のアニメーションが残っていたら警告する
            If txtClip.AllContents.ContainsKey(0) Then
                Dim result = MessageBox.Show("インアニメーション設定を削除します。よろしいですか？", "イン設定の削除", MessageBoxButton.YesNo, MessageBoxImage.Question)

                If result = MessageBoxResult.Yes Then
                    ' Dictionaryから削除（これで実体が消える）
                    txtClip.AllContents.Remove(0)
                Else
                    ' クリア処理を中断（スライダーを前の値に戻す）
                    _rs.StartValue = 1
                    Return
                End If
            End If
        End If
        ' EndValue equal to Maximum means zero out frames, e.g. Maximum 150 and EndValue 150 gives
        ' 0.
        If CInt(_rs.Maximum - _rs.EndValue) = 0 AndAlso _targetClip.AnimOutDuration > 0 AndAlso TypeOf _targetClip Is TextClip Then
            Dim txtClip As TextClip = DirectCast(_targetClip, TextClip)
            ' もし最終フレームに既存のアニメーションが残っていたら警告する
            If txtClip.AllContents.ContainsKey(299) Then
                Dim result = MessageBox.Show("アウトアニメーション設定を削除します。よろしいですか？", "アウト設定の削除", MessageBoxButton.YesNo, MessageBoxImage.Question)

                If result = MessageBoxResult.Yes Then
                    ' Dictionaryから削除（これで実体が消える）
                    txtClip.AllContents.Remove(299)
                Else
                    ' クリア処理を中断（スライダーを前の値に戻す）
                    _rs.EndValue = _rs.Maximum - 1
                    Return
                End If
            End If
        End If

        ' The lengths are measured from opposite ends: Maximum 150, StartValue 12 and EndValue 135
        ' give 12 in and 15 out. CInt rounds half to even, so 12.5 stores 12.
        _targetClip.AnimInDuration = CInt(_rs.StartValue)
        _targetClip.AnimOutDuration = CInt(_rs.Maximum - _rs.EndValue)

        '再描画を指示でフレームの更新
        UpdateFramesDisplay()
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
#Enable Warning BC42016 ' 暗黙的な型変換。

    End Sub
    Private Sub AnimRangeSlider_ValueChanged(sender As Object, e As EventArgs)
        If _isInternalChange OrElse _targetClip Is Nothing Then Return

        ' ① ビデオクリップに新しいフレーム数をがっちゃんこする
        _targetClip.AnimInDuration = CInt(_rs.StartValue)
        _targetClip.AnimOutDuration = CInt(_rs.Maximum - _rs.EndValue)

        ' ② 表示を更新して再描画を要求
        UpdateFramesDisplay()
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' 外部からアクセスできるようにするための窓口（必要な時だけ使う）
    Public ReadOnly Property RangeSlider As AnimRangeSlider
        Get
            Return _rs
        End Get
    End Property


    ''' <summary>
    ''' Nothing is ignored and the previous clip stays. This is the only place the slider's Minimum
    ''' and Maximum are set.
    ''' </summary>
    Public Sub SetClip(clip As VisualClip)
        If clip Is Nothing Then Return

        _isInternalChange = True
        _targetClip = clip

        ' ==========================================
        ' ① まず「全体の長さ」を確定させる
        ' ==========================================
        Dim totalFrames As Integer = CInt(Math.Floor(clip.Duration * 30))
        'adobeaftereffectにならって総フレームは直接設定できないようにして
        ' 総フレーム数が変わる＝クリップの長さが変わる処理をエディター本体で行い、
        ' その後に必ずこのSetClipを呼ぶことで、右端のハンドルを正しい位置に合わせる設計にする
        ' 総フレームに基づき、ノーマルフレームを計算する
        Dim normalFrames = totalFrames - clip.AnimInDuration - clip.AnimOutDuration
        ' 計算結果をUIに設定
        TxtTotalFrames.Text = totalFrames.ToString()
        TxtInFrames.Text = clip.AnimInDuration.ToString()
        TxtOutFrames.Text = clip.AnimOutDuration.ToString()
        ' Duration 5 gives 150 total frames; with 12 in and 15 out, normal shows 123. The value is
        ' not clamped, so it goes negative when in plus out exceed the total.
        TxtNormalFrames.Text = normalFrames.ToString()
        ' UI：easing： クリップからイージングの設定を取得して設定
        SelectEasing(CmbInEasing, clip.AnimInEasing)
        SelectEasing(CmbOutEasing, clip.AnimOutEasing)
        ' ==========================================
        ' ② 土台（最大最小）を揺るぎなく固定する
        ' ==========================================
        ' 土台の長さ（Maximum）は0基準のtotalFramesにする
        _rs.Minimum = 0
        _rs.Maximum = totalFrames

        ' ==========================================
        ' ③ 値（StartとEnd）をこじ開けてからUIを掃除する
        ' ==========================================
        _rs.StartValue = clip.AnimInDuration
        ' EndValue counts from the clip's start, so 15 out frames on 150 total puts the handle at
        ' 135.
        _rs.EndValue = totalFrames - clip.AnimOutDuration
        ' スライダーの表示を更新する
        _rs.UpdateUI()

        _isInternalChange = False
    End Sub
    ' クリップから最新の値を引っ張ってきてテキストボックスを更新するだけのサブルーチン
    Private Sub UpdateFramesDisplay()
        ' Uses the same formula as SetClip; with Duration 2.99 the total is Floor(89.7) = 89.
        If _targetClip Is Nothing Then Return

        ' ここで常に最新のデータを取得する
        Dim totalFrames As Integer = CInt(Math.Floor(_targetClip.Duration * 30))
        Dim inFrames As Integer = _targetClip.AnimInDuration
        Dim outFrames As Integer = _targetClip.AnimOutDuration
        Dim normalFrames As Integer = totalFrames - inFrames - outFrames

        ' UIに描画
        TxtTotalFrames.Text = totalFrames.ToString()
        TxtInFrames.Text = inFrames.ToString()
        TxtOutFrames.Text = outFrames.ToString()
        TxtNormalFrames.Text = normalFrames.ToString()
    End Sub

End Class
End Namespace
