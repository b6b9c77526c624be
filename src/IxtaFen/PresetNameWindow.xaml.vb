' Lets the user store a text object's styling as a name=value text file in a "textpreset" folder
' next to the executable, or pick an existing preset to load. The constructor sets the mode,
' creates the folder if needed and lists the .prs files. Selecting an item copies its name into
' the text box. The action button, or a double-click, builds the file path from that name. In Save
' mode SaveToFile writes the target's settings and the dialog closes with DialogResult True; in
' Load mode only an existing path is handed back through SelectedPresetPath.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Media

Namespace IxtaFen
''' <summary> プリセット保存・読込用ウィンドウ </summary>
Partial Public Class PresetNameWindow
    ''' <summary> ウィンドウの動作モード </summary>
    Public Enum PresetMode
        Save ' 保存・編集
        Load ' 読込（選択）
    End Enum

    Private _targetObject As TextObject
    Private _mode As PresetMode
    ''' <summary>
    ''' Resolved against the application base directory rather than the working directory, so the
    ''' folder location does not depend on how the program was started.
    ''' </summary>
    Private ReadOnly _presetDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "textpreset")

    '上のPrs保存 or 下の一覧から選択されている
    Public Property SelectedPresetPath As String = ""

    Public Sub New(mode As PresetMode, Optional target As TextObject = Nothing)
        InitializeComponent()
        _mode = mode
        ' Read only by SaveToFile, so it can be left Nothing when the window is opened in Load
        ' mode.
        _targetObject = target

        ' モードに応じたUI調整
        If _mode = PresetMode.Load Then
            Me.Title = "プリセットの読込"
            btnSaveDefault.Visibility = Visibility.Collapsed
            btnSavePreset.Content = "読込"
        End If

        ' Created up front so a first run lists nothing instead of failing, and later saves have a
        ' directory to write into.
        If Not Directory.Exists(_presetDir) Then Directory.CreateDirectory(_presetDir)
        RefreshList()
    End Sub

    ''' <summary> フォルダ内の .prs ファイルをリストアップ </summary>
    Private Sub RefreshList()
        lstExistingPresets.Items.Clear()
        If Not Directory.Exists(_presetDir) Then Return
        Dim files = Directory.GetFiles(_presetDir, "*.prs")
        For Each f In files
            ' Items hold bare names without ".prs"; BtnSavePreset_Click appends the extension
            ' again, so a listed name maps back to the same file.
            lstExistingPresets.Items.Add(Path.GetFileNameWithoutExtension(f))
        Next
    End Sub

    ''' <summary> リスト選択でテキストボックスに名前を反映 </summary>
    Private Sub LstExistingPresets_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lstExistingPresets.SelectedItem IsNot Nothing Then
            ' The action reads only the text box, so a selected name can still be edited before
            ' saving or loading.
            txtPresetName.Text = lstExistingPresets.SelectedItem.ToString()
        End If
    End Sub

    ''' <summary> リストのダブルクリックでもボタン処理を実行 </summary>
    Private Sub LstExistingPresets_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If lstExistingPresets.SelectedItem IsNot Nothing Then
            ' Passes Nothing for sender and args because the click handler reads neither.
            BtnSavePreset_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary> 起動時デフォルト設定として保存 </summary>
    Private Sub BtnSaveDefault_Click(sender As Object, e As RoutedEventArgs)
        ' The ".dat" extension keeps the startup default out of the "*.prs" list, so it never
        ' appears as a selectable preset.
        If SaveToFile(Path.Combine(_presetDir, "default.dat")) Then Me.DialogResult = True
    End Sub

    ''' <summary> 個別プリセットとして保存または読込用のパスを返す </summary>
    Private Sub BtnSavePreset_Click(sender As Object, e As RoutedEventArgs)
        ' Trimming makes " A " and "A" the same preset; a name made only of spaces becomes empty
        ' and is rejected.
        Dim name = txtPresetName.Text.Trim()
        If String.IsNullOrEmpty(name) Then
            MessageBox.Show("名前を選択または入力してください。")
            Return
        End If

        Dim presetPath = Path.Combine(_presetDir, name & ".prs")

        If _mode = PresetMode.Save Then
            ' An existing file of the same name is overwritten without asking; on failure the
            ' window stays open.
            If SaveToFile(presetPath) Then Me.DialogResult = True
        Else
            ' 実在チェック
            If File.Exists(presetPath) Then
                SelectedPresetPath = presetPath
                Me.DialogResult = True
            Else
                MessageBox.Show("ファイルが見つかりません。")
            End If
        End If
    End Sub

    ''' <summary> 実際の書き込み処理（失敗したら False を返し、ウィンドウは開いたまま） </summary>
    Private Function SaveToFile(path As String) As Boolean
        Try
            ' False means truncate rather than append, so each save fully replaces the preset's
            ' previous contents.
            Using sw As New StreamWriter(path, False, Encoding.UTF8)
                Dim t = _targetObject
                ' 1. 基本・フォント設定
                sw.WriteLine("DefaultFontFamily=" & t.DefaultFontFamily.Source)
                sw.WriteLine("DefaultFontSize=" & t.DefaultFontSize)
                sw.WriteLine("DefaultFontWeight=" & t.DefaultFontWeight)
                ' A brush that is not a SolidColorBrush makes this cast throw, which lands in the
                ' Catch below and makes the method return False.
                sw.WriteLine("DefaultBrush=" & CType(t.DefaultBrush, SolidColorBrush).Color.ToString())
                sw.WriteLine("DefaultSkewAngle=" & t.DefaultSkewAngle)
                ' 2. レイアウト・配置
                sw.WriteLine("GlobalKerning=" & t.GlobalKerning)
                sw.WriteLine("LineSpacing=" & t.LineSpacing)
                sw.WriteLine("LineHeight=" & t.LineHeight)
                sw.WriteLine("TextAlignment=" & t.TextAlignment)
                sw.WriteLine("HorizontalAlignment=" & t.HorizontalAlignment)
                sw.WriteLine("VerticalAlignment=" & t.VerticalAlignment)
                sw.WriteLine("AdjustX=" & t.AdjustPosition.X)
                sw.WriteLine("AdjustY=" & t.AdjustPosition.Y)
                sw.WriteLine("IsLayoutIncludingDecoration=" & t.IsLayoutIncludingDecoration.ToString())
                sw.WriteLine("IsVertical=" & t.IsVertical.ToString())
                ' 3. 色パレット
                sw.WriteLine("Palette=" & String.Join(",", t.PaletteColors))
                ' 4. 影設定
                sw.WriteLine("ShadowEnabled=" & t.IsShadowEnabled.ToString())
                sw.WriteLine("ShadowColor=" & t.ShadowColor.ToString())
                sw.WriteLine("ShadowSize=" & t.ShadowSize)
                sw.WriteLine("ShadowBlur=" & t.ShadowBlur)
                sw.WriteLine("ShadowAngle=" & t.ShadowAngle)
                ' 5. 装飾レイヤー (Decorations)
                For i As Integer = 0 To 4
                    Dim d = t.Decorations(i)
                    sw.WriteLine("Dec" & (i + 1) & "_Type=" & d.Type)
                    sw.WriteLine("Dec" & (i + 1) & "_Color=" & d.Color.ToString())
                    sw.WriteLine("Dec" & (i + 1) & "_Size=" & d.Size)
                Next
                ' 6. 下地設定 (BaseSettings)
                Dim b = t.BaseSettings
                sw.WriteLine("Base_IsVisible=" & b.IsVisible.ToString())
                sw.WriteLine("Base_GlobalOpacity=" & b.GlobalOpacity)
                sw.WriteLine("Base_FillColor=" & b.FillColor.ToString())
                sw.WriteLine("Base_FillOpacity=" & b.FillOpacity)
                sw.WriteLine("Base_BorderColor=" & b.BorderColor.ToString())
                sw.WriteLine("Base_BorderThickness=" & b.BorderThickness)
                sw.WriteLine("Base_Shape=" & b.Shape)
                sw.WriteLine("Base_ShapeOption=" & b.ShapeOption)
                sw.WriteLine("Base_PaddingTop=" & b.PaddingTop)
                sw.WriteLine("Base_PaddingBottom=" & b.PaddingBottom)
                sw.WriteLine("Base_PaddingLeft=" & b.PaddingLeft)
                sw.WriteLine("Base_PaddingRight=" & b.PaddingRight)
            End Using
            ' Reached only after the Using block has closed and flushed the writer.
            Return True
        Catch ex As Exception
            ' Any exception, from file access or from the cast, is shown to the user and reported
            ' as False so the caller keeps the dialog open.
            MessageBox.Show("保存に失敗しました: " & ex.Message)
            Return False
        End Try
    End Function
End Class
End Namespace
