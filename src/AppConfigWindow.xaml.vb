' Edits application-wide settings stored as key=value lines in a UTF-8 file under the Projects
' folder beside the executable. On construction the controls get hard-coded defaults, and then
' values found in the file override them through the shared ReadSettingsFile parser.
' ReadSettingsFile is public and shared, so it can be called with another callback and without a
' window instance. The color rectangle and the export path box are changed through WinForms color
' and folder dialogs. Saving rewrites the whole file with all seven keys and closes with
' DialogResult True; Cancel closes with False and writes nothing.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class AppConfigWindow
    Inherits Window

    ''' <summary>
    ''' The path is resolved once per process, and both loading and saving use it.
    ''' </summary>
    Private Shared ReadOnly _configPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Projects", "setting.hvedat")

    ''' <summary>
    ''' Loading must follow InitializeComponent because it writes into the named controls that
    ''' InitializeComponent creates.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' 設定の読み込み
        LoadSettingsFromFile()
    End Sub

    Private Sub RectBgColor_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' カラーダイアログを表示して色を選択
        Using colorDialog As New System.Windows.Forms.ColorDialog()

            ' 現在の色を設定
            Dim brush As SolidColorBrush = TryCast(RectBgColor.Fill, SolidColorBrush)
            ' If Fill is not a SolidColorBrush, the dialog opens with its own default color.
            If brush IsNot Nothing Then
                Dim color As System.Windows.Media.Color = brush.Color
                ' All four channels are copied one by one between the WPF and System.Drawing color
                ' types, so alpha is kept in both directions.
                colorDialog.Color = System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
            End If

            ' ダイアログの表示
            If colorDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' System.Drawing.Color を System.Windows.Media.Color に変換
                Dim newColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(colorDialog.Color.A, colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
                ' 選択された色を設定
                RectBgColor.Fill = New SolidColorBrush(newColor)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Defaults are set first, so any key missing from the file, or on a line never reached, keeps
    ''' its default.
    ''' </summary>
    Private Sub LoadSettingsFromFile()
        ' デフォルト値を設定
        SldDefaultClipDuration.Value = 5
        CmbAutoSaveInterval.SelectedIndex = 0
        ChkDefaultTrackEnlarged.IsChecked = False
        TxtDefaultExportPath.Text = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
        ChkOpenFolderAfterExport.IsChecked = True
        ChkHighQualityProxy.IsChecked = False
        ' 背景色の既定はエディタの既定 (GlobalAppSettings) と同じ色 (XAML の白ではなく)
        RectBgColor.Fill = New SolidColorBrush(New IxtaFen.GlobalAppSettings().BackgroundColor)

        ' The callback runs once per parsed line. Unknown keys are ignored and a repeated key is
        ' overwritten by its later line. A Parse failure throws into ReadSettingsFile's Catch,
        ' which stops the loop: earlier lines stay applied and later ones are skipped.
        ReadSettingsFile(Sub(key, value)
                Select Case key
                    Case "DefaultClipDuration"
                        SldDefaultClipDuration.Value = Double.Parse(value)
                    Case "AutoSaveInterval"
                        ' Items are matched by their Tag text; if no Tag matches, index 0 from the
                        ' defaults stays selected.
                        For Each item As ComboBoxItem In CmbAutoSaveInterval.Items
                            If item.Tag.ToString() = value Then
                                CmbAutoSaveInterval.SelectedItem = item
                                Exit For
                            End If
                        Next
                    Case "DefaultTrackEnlarged"
                        ChkDefaultTrackEnlarged.IsChecked = Boolean.Parse(value)
                    Case "DefaultExportPath"
                        TxtDefaultExportPath.Text = value
                    Case "OpenFolderAfterExport"
                        ChkOpenFolderAfterExport.IsChecked = Boolean.Parse(value)
                    Case "BackgroundColor"
                        Try
                            ' Save writes Color.ToString() in the #AARRGGBB form, which
                            ' ColorConverter reads back. An unparsable value falls back to white,
                            ' not to the editor default set above.
                            RectBgColor.Fill = New SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString(value), System.Windows.Media.Color))
                        Catch
                            RectBgColor.Fill = System.Windows.Media.Brushes.White
                        End Try
                    Case "HighQualityProxy"
                        ChkHighQualityProxy.IsChecked = Boolean.Parse(value)
                End Select
        End Sub)
    End Sub

    ''' <summary>
    ''' setting.hvedat の各行を最初の "=" で key と value に分けて apply に渡す (値は "=" を含んでよい)。ファイルがなければ何もしない。
    ''' </summary>
    Public Shared Sub ReadSettingsFile(apply As Action(Of String, String))
        If Not File.Exists(_configPath) Then
            Return
        End If

        Try
            Dim lines = File.ReadAllLines(_configPath, Encoding.UTF8)

            For Each line In lines
                Dim parts = line.Split(New Char() {"="c}, 2)
                ' Lines without "=", including blank lines, are skipped.
                If parts.Length < 2 Then Continue For

                ' Both sides are trimmed, so " Key = v " yields "Key" and "v", and any leading or
                ' trailing spaces in the export path are lost.
                apply(parts(0).Trim(), parts(1).Trim())
            Next
        Catch
            ' 読み込み時にエラーが発生しても、デフォルト値のままにする
        End Try
    End Sub

    Private Sub BtnBrowseExportPath_Click(sender As Object, e As RoutedEventArgs) Handles BtnBrowseExportPath.Click
        Using dialog As New System.Windows.Forms.FolderBrowserDialog()
            dialog.Description = "デフォルトの書き出し先フォルダを選択してください"
            ' The dialog starts at the path currently shown.
            dialog.SelectedPath = TxtDefaultExportPath.Text

            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                TxtDefaultExportPath.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs) Handles BtnSave.Click
        Try
            ' ディレクトリが存在しない場合は作成
            Dim dirPath = System.IO.Path.GetDirectoryName(_configPath)
            If Not Directory.Exists(dirPath) Then
                Directory.CreateDirectory(dirPath)
            End If

            ' 設定を保存
            Using writer As New StreamWriter(_configPath, False, Encoding.UTF8)
                ' ToString and the Double.Parse used when loading both follow the current culture.
                writer.WriteLine("DefaultClipDuration=" & SldDefaultClipDuration.Value.ToString())

                ' If the selected item is not a ComboBoxItem, an exception jumps to the error
                ' message below.
                Dim intervalItem = DirectCast(CmbAutoSaveInterval.SelectedItem, ComboBoxItem)
                writer.WriteLine("AutoSaveInterval=" & intervalItem.Tag.ToString())

                ' A checked or unchecked box gives "True" or "False", which Boolean.Parse accepts
                ' when loading.
                writer.WriteLine("DefaultTrackEnlarged=" & ChkDefaultTrackEnlarged.IsChecked.ToString())

                writer.WriteLine("DefaultExportPath=" & TxtDefaultExportPath.Text)

                writer.WriteLine("OpenFolderAfterExport=" & ChkOpenFolderAfterExport.IsChecked.ToString())

                Dim bg = CType(RectBgColor.Fill, SolidColorBrush)
                writer.WriteLine("BackgroundColor=" & bg.Color.ToString())

                writer.WriteLine("HighQualityProxy=" & ChkHighQualityProxy.IsChecked.ToString())
            End Using

            ' ダイアログを閉じる
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            ' On any error the window stays open so the user can retry or cancel.
            MessageBox.Show("設定の保存中にエラーが発生しました:" & vbCrLf & ex.Message, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        ' False tells the ShowDialog caller that nothing was saved.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Try
            ' Lets the window be dragged by pressing the left button anywhere that does not handle
            ' the event itself. DragMove throws when the button is no longer down, which the Catch
            ' absorbs.
            Me.DragMove()
        Catch
            ' ウィンドウドラッグ中のエラーを無視
        End Try
    End Sub
End Class
