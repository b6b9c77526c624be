Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Media
Imports System.Windows.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Management
''' <summary>
''' Startup window that lists projects stored as folders under Projects beside the executable and
''' hands off to IxtaFen.EditorWindow. Its Loaded handler builds the project name list, checks
''' sysi.dat, writes spi.dat and then probes GPU encoders before enabling the create and open
''' buttons.
''' </summary>
Public Class MainWindow
    Inherits Window

    ' プロジェクトを格納するコレクション
    Private workspacePath As String = ""
    ''' <summary>
    ''' Bound to projectListBox. It holds ProjectInfo items only for names in AllProjectNames whose
    ''' folders exist, and LoadProjectsList rebuilds it from scratch.
    ''' </summary>
    Private projects As New ObservableCollection(Of ProjectInfo)()
    ''' <summary>
    ''' Stays libx264 until CheckGpuEncodersAsync picks a hardware encoder, in the priority order
    ''' NVENC, then AMF, then QSV.
    ''' </summary>
    Public Shared OptimalEncoderName As String = "libx264" 'サブウィンドウからも参照可能な、最適なエンコーダを示す文字列
    ''' <summary>
    ''' These three flags are reset to False at the start of CheckGpuEncodersAsync and set to True
    ''' only for encoders whose test run exits with code 0.
    ''' </summary>
    Public Shared HasNVENC As Boolean = False
    Public Shared HasAMF As Boolean = False
    Public Shared HasQSV As Boolean = False
    ' プロジェクトリスト (ファイルサイズ最適化のため、ファイル保存している)
    Public Shared AllProjectNames As New List(Of String)()

    Public Sub New()
        InitializeComponent()

        ' イベントハンドラーを追加
        AddHandler btnCreateProject.Click, AddressOf BtnCreateProject_Click
        AddHandler btnOpenProject.Click, AddressOf BtnOpenProject_Click
        AddHandler btnOpenSettings.Click, AddressOf BtnOpenSettings_Click
        AddHandler btnExit.Click, AddressOf BtnExit_Click

        ' ドラッグ移動のイベントハンドラ
        AddHandler leftDragArea.MouseLeftButtonDown, AddressOf Window_MouseLeftButtonDown
        AddHandler rightDragArea.MouseLeftButtonDown, AddressOf Window_MouseLeftButtonDown

        AddHandler Me.Loaded, AddressOf MainWindow_Loaded

        AddHandler projectListBox.MouseDoubleClick, AddressOf ProjectListBox_MouseDoubleClick
        AddHandler projectListBox.KeyDown, AddressOf ProjectListBox_KeyDown

        ' Changing the display filter rebuilds the visible list from the in-memory AllProjectNames
        ' without rereading projectlist.dat.
        AddHandler projectListSelect.SelectionChanged,
 Sub()
     LoadProjectsList()
 End Sub
    End Sub


    ' プロジェクトリストの右クリック名前変更処理
    Private Sub ProjectListBox_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' 1. 右クリック位置にある ListBoxItem を取得
        Dim targetElement = DirectCast(e.OriginalSource, DependencyObject)

        ' ContainerFromElement walks up from the clicked element to the ListBoxItem holding it. A
        ' click on empty list space gives Nothing, and the handler leaves the event unhandled.
        Dim listBoxItem = ItemsControl.ContainerFromElement(projectListBox, targetElement)
        If listBoxItem Is Nothing Then Return

        ' 2. 対象のアイテムが ProjectInfo か確認
        Dim targetProject = TryCast(DirectCast(listBoxItem, ListBoxItem).Content, ProjectInfo)
        If targetProject Is Nothing Then Return

        ' 3. 選択状態を右クリックしたアイテムに同期
        projectListBox.SelectedItem = targetProject

        ' 5. 新しいプロジェクト名を入力
        Dim inputPrompt As String = "新しいプロジェクト名を入力してください。"
        Dim inputTitle As String = "プロジェクト名の変更"
        ' Prefilled with the current name. Cancel returns an empty string, which the next check
        ' treats like no change.
        Dim newName As String = InputBox(inputPrompt, inputTitle, targetProject.ProjectName)

        ' 入力がキャンセルされるか、変更がない場合は終了
        If String.IsNullOrWhiteSpace(newName) OrElse newName = targetProject.ProjectName Then
            e.Handled = True
            Return
        End If

        ' 6. 検証とファイル操作
        If Not IsValidFolderName(newName) Then
            MessageBox.Show("プロジェクト名に使用できない文字が含まれています。",
                        "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            e.Handled = True
            Return
        End If

        ' The target folder is checked before renaming, so an existing project folder of that name
        ' blocks the rename instead of merging into it.
        Dim newWorkspacePath As String = IO.Path.Combine(workspacePath, newName)
        If Directory.Exists(newWorkspacePath) Then
            MessageBox.Show("同じ名前のプロジェクトが既に存在します。",
                        "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            e.Handled = True
            Return
        End If

        Try
            ' プロジェクトフォルダの名前を変更
            My.Computer.FileSystem.RenameDirectory(targetProject.ProjectFolderPath, newName)

            ' 7. プロジェクトリストの更新（AllProjectNames と projects コレクション）
            Dim oldProjectName = targetProject.ProjectName
            ' The name is replaced in place, so the project keeps its position in the list order.
            ' If the old name is not in the list (index -1), the list is still saved unchanged.
            Dim index As Integer = AllProjectNames.IndexOf(oldProjectName)
            If index >= 0 Then
                AllProjectNames(index) = newName
            End If

            ' 8. プロジェクトリストの再保存 (projectlist.dat)
            File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projectlist.dat"),
                      AllProjectNames)

            ' 9. ListBoxの再読み込み
            LoadProjectsList()

            StatusText.Text = $"プロジェクト「{oldProjectName}」を「{newName}」に変更しました。"

        Catch ex As Exception
            ' If RenameDirectory itself throws, neither AllProjectNames nor projectlist.dat has
            ' been touched yet.
            MessageBox.Show($"名前の変更中にエラーが発生しました:{vbCrLf}{ex.Message}",
                        "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' 10. イベントを処理済みにして、SelectedItemの自動スクロールを抑止
        e.Handled = True
    End Sub


    ' プロジェクトリストのキーダウン処理
    Private Sub ProjectListBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Keys act on the current selection. Without a selected ProjectInfo, the keys pass through
        ' untouched.
        Dim targetProject = TryCast(projectListBox.SelectedItem, ProjectInfo)
        If targetProject Is Nothing Then Return

        ' 2. Deleteキーまたはエスケープキーが押されたか確認
        If e.Key = Key.Delete OrElse e.Key = Key.Escape Then

            ' 3. 削除の最終確認
            ' MessageBoxButton.YesNo および Image.Exclamation を使用した最終確認
            Dim result As MessageBoxResult = MessageBox.Show(
            $"プロジェクト「{targetProject.ProjectName}」を完全に削除しますか？{vbCrLf}この操作は取り消せません。",
            "プロジェクトの削除",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning
        )

            ' 4. Yesが選択された場合のみ削除を実行
            If result = MessageBoxResult.Yes Then
                ' Order: folder, bound collection, name list, then file. A failure part way leaves
                ' the later steps undone.
                Try
                    ' プロジェクトフォルダの削除 (Recurseにより内部ファイルも一括削除)
                    If Directory.Exists(targetProject.ProjectFolderPath) Then
                        ' Recursive delete removes the Temp folder and thumbnail with the project.
                        Directory.Delete(targetProject.ProjectFolderPath, True)
                    End If

                    ' ObservableCollectionから削除 (即座にリストから消える)
                    projects.Remove(targetProject)

                    ' リストファイルの更新
                    If AllProjectNames.Contains(targetProject.ProjectName) Then
                        AllProjectNames.Remove(targetProject.ProjectName)
                    End If
                    ' Rewritten even when the name was not in the list.
                    File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projectlist.dat"), AllProjectNames)

                    StatusText.Text = $"{targetProject.ProjectName} - プロジェクトファイルを削除しました。"

                Catch ex As Exception
                    MessageBox.Show($"削除中にエラーが発生しました:{vbCrLf}{ex.Message}",
                             "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If
    End Sub


    '''<summary>
    '''コンピュータ情報に対して暗号化を施し、ファイル「sysi.dat」として保存する。
    '''</summary>
    Private Sub mycomp()
        ' Collects the machine name, the SQM MachineID and the Windows ProductId. Only the
        ' pipe-delimited data string below is stored, and VerifySystemInfo later splits it on '|'
        ' by position.
        Dim infoBuilder As New StringBuilder()
        Dim deviceName As String = Environment.MachineName
        infoBuilder.AppendLine($"デバイス名: {deviceName}")

        ' デバイス ID (SQM MachineID)
        Dim deviceId As String = ""
        Try
            ' A missing key or value leaves the ID empty. A registry exception stores the failure
            ' marker text instead, and that text then becomes part of the saved record.
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\SQMClient")
                If key IsNot Nothing Then
                    deviceId = key.GetValue("MachineID")?.ToString()
                End If
            End Using
        Catch ex As Exception
            deviceId = "取得失敗"
        End Try
        infoBuilder.AppendLine($"デバイス ID: {deviceId}")

        ' プロダクト ID
        Dim productId As String = ""
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If key IsNot Nothing Then
                    productId = key.GetValue("ProductId")?.ToString()
                End If
            End Using
        Catch ex As Exception
            productId = "取得失敗"
        End Try
        infoBuilder.AppendLine($"プロダクト ID: {productId}")

        ' システムファイル書き込み
        Try
            ' Field order and prefixes must match VerifySystemInfo, which reads index 0, 1 and 2
            ' and strips these exact prefixes.
            Dim data As String = $"DeviceName:{deviceName}|DeviceID:{deviceId}|ProductID:{productId}"
            Dim encrypted = EncryptString(data, "YourSecretKey123")
            ' A write failure closes this window.
            File.WriteAllText(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "sysi.dat"), encrypted)
        Catch ex As Exception
            MessageBox.Show("UserDataの保存に失敗しました: " & ex.Message)
            Me.Close()
        End Try

    End Sub

    Private Function EncryptString(ByVal plainText As String, ByVal key As String) As String
        ' The key string is padded with spaces or cut to 16 characters, then UTF-8 encoded, giving
        ' 16 bytes (AES-128) for ASCII text. A multi-byte character would push it past 16 bytes,
        ' which the Key setter rejects.
        Dim aesKey As Byte() = System.Text.Encoding.UTF8.GetBytes(key.PadRight(16).Substring(0, 16))
        ' The IV is derived exactly like the key, so the same plaintext produces the same Base64
        ' output on every call.
        Dim aesIV As Byte() = System.Text.Encoding.UTF8.GetBytes(key.PadRight(16).Substring(0, 16))

        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = aesKey
            aesAlg.IV = aesIV

            Dim encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            Using ms As New System.IO.MemoryStream()
                Using cs As New System.Security.Cryptography.CryptoStream(ms, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                    ' Disposing the writer chain flushes the final padded block into ms, which is
                    ' why ToArray runs only after the inner Using blocks end.
                    Using sw As New System.IO.StreamWriter(cs)
                        sw.Write(plainText)
                    End Using
                End Using
                ' MemoryStream.ToArray still works after CryptoStream has closed ms. The result is
                ' Base64 text, so it can be stored with WriteAllText.
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Mirrors EncryptString. Bad Base64, a wrong key or bad padding all return the fixed failure
    ''' message instead of throwing, so callers receive that text as if it were data.
    ''' </summary>
    Private Function DecryptString(ByVal cipherText As String, ByVal key As String) As String
        Try
            Dim aesKey As Byte() = System.Text.Encoding.UTF8.GetBytes(key.PadRight(16).Substring(0, 16))
            Dim aesIV As Byte() = System.Text.Encoding.UTF8.GetBytes(key.PadRight(16).Substring(0, 16))
            Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)

            Using aesAlg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                aesAlg.Key = aesKey
                aesAlg.IV = aesIV

                Dim decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                Using ms As New System.IO.MemoryStream(cipherBytes)
                    Using cs As New System.Security.Cryptography.CryptoStream(ms, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
                        Using sr As New System.IO.StreamReader(cs)
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return "復号に失敗しました"
        End Try
    End Function

    ''' <summary>
    ''' Shows the decrypted contents of sysi.dat in a message box.
    ''' </summary>
    Private Sub RestoreInfo()
        Try
            Dim filePath As String = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "sysi.dat")
            If Not System.IO.File.Exists(filePath) Then
                MessageBox.Show("ファイルが見つかりません。")
                Return
            End If

            Dim encrypted As String = System.IO.File.ReadAllText(filePath)
            Dim decrypted As String = DecryptString(encrypted, "YourSecretKey123")

            MessageBox.Show("復元された内容:" & vbCrLf & decrypted, "復元完了")
        Catch ex As Exception
            MessageBox.Show("エラー: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''現在の環境とシステムファイルに保存されている情報が一致しているかを比較し、不一致の場合、警告を出してソフトを終了する。
    ''' </summary>
    Private Sub VerifySystemInfo()
        Try
            Dim filePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sysi.dat")
            If Not File.Exists(filePath) Then
                PCcheck.Text = "フリーバージョン"
                Return
            End If

            ' ファイルから暗号化データを読み込む
            Dim encryptedData As String = File.ReadAllText(filePath)
            Dim decryptedData As String = DecryptString(encryptedData, "YourSecretKey123")

            ' 復号データを分解
            Dim data = decryptedData.Split("|"c)
            ' Replace removes the prefix wherever it occurs in the field, not only at its start.
            Dim fileDeviceName As String = data(0).Replace("DeviceName:", "")
            Dim fileDeviceId As String = data(1).Replace("DeviceID:", "")
            Dim fileProductId As String = data(2).Replace("ProductID:", "")

            ' 現在のシステム情報を取得
            Dim currentDeviceName As String = Environment.MachineName
            Dim currentDeviceId As String = ""
            Dim currentProductId As String = ""

            ' デバイスID取得
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\SQMClient")
                ' Unlike mycomp, there is no per-read Try here. A registry exception goes to the
                ' outer Catch and closes the window, and a missing value gives Nothing.
                currentDeviceId = key?.GetValue("MachineID")?.ToString()
            End Using

            ' プロダクトID取得
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                currentProductId = key?.GetValue("ProductId")?.ToString()
            End Using

            ' 比較して判定
            If fileDeviceName = currentDeviceName AndAlso
       fileDeviceId = currentDeviceId AndAlso
       fileProductId = currentProductId Then
                ' VB string equality treats Nothing and "" as equal. A MachineID absent on both
                ' save and check (saved as "", read now as Nothing) therefore still matches.
                PCcheck.Text = "ライセンス認証済み"
            Else
                MessageBox.Show("ライセンス認証に失敗しました。" & vbCrLf & "終了します。", "認証失敗 Alter", MessageBoxButton.OK, MessageBoxImage.Warning)
                ' Close does not return out of MainWindow_Loaded, which goes on to call
                ' SaveSpecInfo and the encoder check after this.
                Me.Close()
            End If

        Catch ex As Exception
            MessageBox.Show("ライセンス認証に失敗しました。" & vbCrLf & "終了します。", "認証失敗 Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Me.Close()
        End Try
    End Sub


    ''' <summary>
    ''' コンピュータ情報:CPU, メモリ, GPU を暗号化してspi.datファイルに保存する。
    ''' </summary>
    Private Sub SaveSpecInfo()
        ' Gathers CPU, memory and GPU through WMI queries, joins them in a ' | ' separated line,
        ' and stores it Base64-encrypted in spi.dat. Any failure shows an error but leaves the
        ' window open.
        Try
            Dim cpuInfo As String = ""
            Dim memoryInfo As String = ""
            Dim gpuInfo As String = ""

            ' CPU情報の取得
            Using searcher As New ManagementObjectSearcher("SELECT Name FROM Win32_Processor")
                For Each item As ManagementObject In searcher.Get()
                    ' Each row overwrites cpuInfo, so on a machine with several processors the
                    ' last one returned is kept.
                    cpuInfo = item("Name").ToString()
                Next
            End Using

            ' メモリ容量の取得
            Using searcher As New ManagementObjectSearcher("SELECT TotalPhysicalMemory FROM Win32_ComputerSystem")
                For Each item As ManagementObject In searcher.Get()
                    ' Bytes divided by 1024^3 and rounded to one decimal. Example: 8482107392
                    ' bytes gives 7.8996, which becomes "7.9GB". ToString uses the current
                    ' culture's decimal separator.
                    memoryInfo = Math.Round(CLng(item("TotalPhysicalMemory")) / (1024 ^ 3), 1).ToString() & "GB"
                Next
            End Using

            ' GPU情報の取得
            Using searcher As New ManagementObjectSearcher("SELECT Name FROM Win32_VideoController")
                For Each item As ManagementObject In searcher.Get()
                    ' Every adapter is appended with a trailing separator. Two adapters A and B
                    ' give "A - B - ".
                    gpuInfo &= item("Name").ToString() & " - "
                Next
            End Using

            ' プレーンテキストでまとめる
            Dim spec As String = $"CPU:{cpuInfo} | MEM:{memoryInfo} | GPU:{gpuInfo}"

            ' AES 暗号化（実行ファイルと同じディレクトリに保存）
            Dim encryptedSpec As String = EncryptString(spec, "YourSecretKey123")
            Dim filePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "spi.dat")
            IO.File.WriteAllText(filePath, encryptedSpec, Encoding.UTF8)

        Catch ex As Exception
            MessageBox.Show("スペック保存エラー: " & ex.Message, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ' 「編集環境設定」ボタンのクリックイベント
    Private Sub BtnOpenSettings_Click(sender As Object, e As RoutedEventArgs)
        ' AppConfigWindowをモーダルで開く
        Dim configWindow As New AppConfigWindow()
        configWindow.Owner = Me
        ' ShowDialog blocks this handler until the settings window closes. Owner keeps the dialog
        ' above this window.
        configWindow.ShowDialog()
    End Sub

    ' プロジェクトリストの読み込み
    Private Sub LoadProjectsList()
        ' Cleared first because the list is fully rebuilt on every call, not merged.
        projects.Clear() ' コレクションをクリア

        ' 表示件数の決定
        Dim itemsToShow As Integer
        ' Index 0 shows the first six names. Any other index, including -1 when nothing is
        ' selected, shows all names.
        If projectListSelect.SelectedIndex = 0 Then
            itemsToShow = 6
        Else
            itemsToShow = AllProjectNames.Count
        End If

        ' 表示件数に基づいてリストを切り出し
        Dim namesToLoad As List(Of String) = AllProjectNames.Take(itemsToShow).ToList()

        ' 切り出したリストに対してループ処理を実行
        For Each projectName As String In namesToLoad
            ' Relies on workspacePath, which MainWindow_Loaded sets to the Projects folder.
            Dim projectFolderPath As String = IO.Path.Combine(workspacePath, projectName)

            If Directory.Exists(projectFolderPath) Then
                ' サムネイルパスの存在確認とBitmapImageの生成
                Dim thumbPath As String = IO.Path.Combine(projectFolderPath, "Temp", "samune.png")

                Dim thumbImage As ImageSource = Nothing

                If System.IO.File.Exists(thumbPath) Then
                    Try
                        Dim bi = New System.Windows.Media.Imaging.BitmapImage()
                        bi.BeginInit()
                        bi.UriSource = New Uri(thumbPath)
                        ' OnLoad reads the whole file during EndInit, so samune.png is not kept
                        ' open and can be rewritten later. Freeze makes the image immutable and
                        ' usable across threads.
                        bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                        bi.EndInit()
                        bi.Freeze()
                        thumbImage = bi
                    Catch
                    End Try
                End If

                projects.Add(New ProjectInfo With {
                .ProjectName = projectName,
                .ProjectFolderPath = projectFolderPath,
                .Thumbnail = thumbImage
            }) ' サムネイルファイルが存在しなくてもリストに追加
            End If

        Next
    End Sub

    ' 「作成」ボタンのクリックイベントハンドラ
    Private Sub BtnCreateProject_Click(sender As Object, e As RoutedEventArgs)
        ' Trimmed before validation, so leading or trailing spaces never become part of the folder
        ' name.
        Dim projectName As String = txtProjectName.Text.Trim()

        ' ----------------------------------------------------
        ' 1. 空白チェック
        If String.IsNullOrWhiteSpace(projectName) Then
            MessageBox.Show("プロジェクト名を入力してください。", "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' 2. フォルダ名として有効な文字が含まれているかチェック
        If Not IsValidFolderName(projectName) Then
            MessageBox.Show("プロジェクト名に使用できない文字が含まれています。", "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' 3. 同じフォルダ名のプロジェクトがすでに存在するかチェック
        Dim projectPath As String = IO.Path.Combine(workspacePath, projectName)
        If Directory.Exists(projectPath) Then
            MessageBox.Show("同じ名前のプロジェクトが既に存在します。", "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' ----------------------------------------------------

        Try
            ' フォルダを作成し、EditorWindowを開く
            Directory.CreateDirectory(projectPath)

            ' Inserted at the top so the new project appears in the six-item view, then persisted
            ' before the Temp folder exists.
            AllProjectNames.Insert(0, projectName)
            File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projectlist.dat"), AllProjectNames)

            ' Temp is where LoadProjectsList and the startup sort look for samune.png.
            Directory.CreateDirectory(IO.Path.Combine(projectPath, "Temp"))

            ' EditorWindowを開いて処理終了
            OpenEditorWindow(projectPath, True)
        Catch ex As Exception
            ' ここに到達した場合、それは予期せぬ深刻なエラー（権限など）
            MessageBox.Show("プロジェクトフォルダの作成中にエラーが発生しました。" & vbCrLf & ex.Message, "重大なエラー", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' 「開く」ボタンのクリックイベントハンドラ
    Private Sub BtnOpenProject_Click(sender As Object, e As RoutedEventArgs)
        OpenSelectedProject()
    End Sub

    ' リストボックスでアイテムがダブルクリックされたときのハンドラ
    Private Sub ProjectListBox_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        OpenSelectedProject()
    End Sub

    ' DoEvents : WPFアプリケーション用
    Private Sub DoEventsWPF()
        ' 新しいDispatcherFrameを作成
        Dim frame = New DispatcherFrame()

        ' 現在のDispatcherにフレームのディスパッチを要求 (優先度は低く設定)
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
        New DispatcherOperationCallback(Function(f As Object)
                                            DirectCast(f, DispatcherFrame).Continue = False
                                            Return Nothing
                                        End Function), frame)

        ' フレームをプッシュし、イベントキューを処理
        Dispatcher.PushFrame(frame)
    End Sub


    ' 選択されたプロジェクトフォルダを開く
    Private Sub OpenSelectedProject()
        ' Does nothing when no ProjectInfo is selected.
        Dim selectedProject = TryCast(projectListBox.SelectedItem, ProjectInfo)
        If selectedProject IsNot Nothing Then
            OpenEditorWindow(selectedProject.ProjectFolderPath, False)
        End If
    End Sub

    ' メインウィンドウを開く
    Private Sub OpenEditorWindow(projectPath As String, isNew As Boolean)

        ' Shown on the overlay so the status is visible while the editor starts.
        OverlayStatusText.Text = "判太ぶいとるんシステム起動開始します"

        ' スプラッシュ画像を非表示にする
        SplashImage.Visibility = Visibility.Hidden
        ProcessingOverlay.Visibility = Visibility.Visible ' オーバーレイを表示

        ' 2. UIを強制的に更新し、オーバーレイ表示とテキストを確定させる
        DoEventsWPF()

        ' 3. メインウィンドウの生成と表示、自分自身を閉じる
        Dim editor As New IxtaFen.EditorWindow(projectPath, isNew)
        editor.Show()
        ' The editor is shown first, so a window exists when this one closes.
        Me.Close() ' 現在のウィンドウを閉じる
    End Sub
    ' 終了ボタンのクリックイベント
    Private Sub BtnExit_Click(sender As Object, e As RoutedEventArgs)
        ' Shutdown ends the application even if other windows are open.
        Application.Current.Shutdown()
    End Sub

    ' ウィンドウを移動させるためのマウスドラッグ処理
    Private Sub Window_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove throws unless the left button is down, so the state is checked first.
        If e.ButtonState = MouseButtonState.Pressed Then
            DragMove()

        End If
    End Sub

    ' フォルダーに使用できない文字が含まれているかチェック
    Private Function IsValidFolderName(name As String) As Boolean
        ' Windowsのフォルダ名に使用できない文字を含しているか確認
        Dim invalidChars As String = "[\\/:*?""<>|]"
        If Regex.IsMatch(name, invalidChars) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Startup order: default name, workspace folder, list binding, project name list, visible
    ''' list, license check, spec file, encoder probe.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' パス設定
        txtProjectName.Text = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        txtProjectName.Focus()
        txtProjectName.SelectAll()
        workspacePath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Projects")

        If Not Directory.Exists(workspacePath) Then
            Directory.CreateDirectory(workspacePath)
        End If

        ' Bound once here. Later changes reach the ListBox through the ObservableCollection.
        projectListBox.ItemsSource = projects

        ' リストの読み込み、またはファイルからの復元
        Dim listFilePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projectlist.dat")

        ' With no projectlist.dat, the order is rebuilt from the folders on disk and saved.
        If Not File.Exists(listFilePath) Then
            ' ファイルがない場合、フォルダを作成日時でソートしてリストを再構築
            Dim allProjectFolders As String() = Directory.GetDirectories(workspacePath)

            ' Temp/samune.png の更新日時、なければプロジェクトフォルダの作成日時でソート (新しいものから)
            Dim sortedList As List(Of String) = allProjectFolders _
                .OrderByDescending(Function(d)
                                       Dim tempThumb As String = System.IO.Path.Combine(d, "Temp", "samune.png")
                                       If Not System.IO.File.Exists(tempThumb) Then
                                           Return Directory.GetCreationTime(d)
                                       End If
                                       Return File.GetLastWriteTime(tempThumb)
                                   End Function) _
                .ToList()

            ' GetFileName on a directory path yields the folder name itself.
            AllProjectNames = sortedList.Select(Function(fullPath) Path.GetFileName(fullPath)).ToList()
            File.WriteAllLines(listFilePath, AllProjectNames)
        Else
            ' ファイルがある場合、ファイルからリストを読み込む
            AllProjectNames = File.ReadAllLines(listFilePath).ToList()
        End If

        LoadProjectsList()

        VerifySystemInfo()
        SaveSpecInfo()

        ' Awaiting keeps the UI thread free while the encoder tests run on the thread pool.
        Await CheckGpuEncodersAsync()
    End Sub



    ' GPUエンコードチェック, ffmpegの存在確認を兼ねる
    Private Async Function CheckGpuEncodersAsync() As Task
        ' 処理開始時にオーバーレイを表示
        ProcessingOverlay.Visibility = Visibility.Visible
        Dim initialStatus = "エンコーダを確認中..."
        OverlayStatusText.Text = initialStatus
        StatusText.Text = initialStatus

        ' プロジェクト作成/開くボタンを一時的に無効化
        btnCreateProject.IsEnabled = False
        btnOpenProject.IsEnabled = False

        ' --- 1. 初期値のリセット ---
        HasNVENC = False
        HasAMF = False
        HasQSV = False

        ' 初期ステータスの表示時間を稼ぐための 0.01秒待機
        Await Task.Delay(10)

        ' --- 2. FFmpegパスの決定とエンコーダの確認 ---
        Dim ffmpegPath As String
        Dim localPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe")

        If File.Exists(localPath) Then
            ffmpegPath = localPath
        Else
            ' A bare file name is left to the process-start search, which includes PATH.
            ffmpegPath = "ffmpeg.exe" ' ローカルになければシステムPATHを使用
        End If

        ' Each test encodes one second of a 128x128 lavfi test pattern with one hardware H.264
        ' encoder and discards the output through the null muxer. Only the exit code matters.
        Dim encoderTests As New List(Of (Name As String, Label As String, Arguments As String)) From {
        ("NVENC", "NVIDIA (NVENC)", "-f lavfi -i testsrc=d=1:s=128x128 -c:v h264_nvenc -preset p5 -f null -"),
        ("AMF", "AMD (AMF)", "-f lavfi -i testsrc=d=1:s=128x128 -c:v h264_amf -f null -"),
        ("QSV", "Intel (QSV)", "-f lavfi -i testsrc=d=1:s=128x128 -c:v h264_qsv -f null -")
    }


        Try
            ' --- 3. 各エンコーダのテストループ ---
            For Each testEncoder In encoderTests
                Dim testStatus = $"{testEncoder.Label} をテスト中..."
                OverlayStatusText.Text = testStatus
                StatusText.Text = testStatus

                ' UIに表示させるための待機
                Await Task.Delay(10)

                ' エンコードテストを実行
                Dim isUsable As Boolean = Await RunEncoderTestAsync(ffmpegPath, testEncoder.Arguments)

                If isUsable Then
                    Select Case testEncoder.Name
                        Case "NVENC"
                            HasNVENC = True
                        Case "AMF"
                            HasAMF = True
                        Case "QSV"
                            HasQSV = True
                    End Select
                End If
            Next

            ' --- 4. 最終結果の決定と保存 ---
            Dim finalStatus As String = ""
            ' Priority picks NVENC over AMF over QSV, with libx264 as the CPU fallback when none
            ' passed.
            If HasNVENC Then
                OptimalEncoderName = "h264_nvenc"
                finalStatus = "FFmpeg.exeの動作チェック完了: NVIDIA (NVENC) を使用します"
            ElseIf HasAMF Then
                OptimalEncoderName = "h264_amf"
                finalStatus = "FFmpeg.exeの動作チェック完了: AMD (AMF) を使用します"
            ElseIf HasQSV Then
                OptimalEncoderName = "h264_qsv"
                finalStatus = "FFmpeg.exeの動作チェック完了: Intel (QSV) を使用します"
            Else
                OptimalEncoderName = "libx264"
                finalStatus = "FFmpeg.exeで使えるGPUがみつかりませんでした：CPUエンコードを使用します"
            End If

            OverlayStatusText.Text = finalStatus
            StatusText.Text = finalStatus
            ' Holds the final status on screen for 100 ms before the overlay is hidden.
            Await Task.Delay(100)

        Catch ex As Exception
            ' OptimalEncoderName is only assigned in step 4, so after an error it keeps its
            ' earlier value, which is libx264 on a first run.
            Dim errStatus = $"エラーが発生しました"
            OverlayStatusText.Text = errStatus
            StatusText.Text = errStatus

        Finally
            ' Runs on both success and error, so the buttons are re-enabled either way.
            Me.ProcessingOverlay.Visibility = Visibility.Hidden ' 処理終了時にオーバーレイを非表示
            btnCreateProject.IsEnabled = True
            btnOpenProject.IsEnabled = True
        End Try
    End Function


    ' GPU エンコード テスト 実行
    Private Async Function RunEncoderTestAsync(ffmpegPath As String, arguments As String) As Task(Of Boolean)
        ' Task.Run keeps the blocking process calls off the UI thread.
        Return Await Task.Run(
        Function()
            Dim proc As New Process()

            Dim startInfo As New ProcessStartInfo With {
                .FileName = ffmpegPath,
                .Arguments = arguments,
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardError = True
            }

            proc.StartInfo = startInfo

            Try
                proc.Start()
                ' Draining stderr stops ffmpeg from blocking on a full pipe. ReadToEnd returns
                ' once the process closes the stream.
                proc.StandardError.ReadToEnd() ' 標準エラーを読むことで、プロセスが終了するのを待つ（一般的なコンソールアプリのテストでは有効）

                ' WaitForExit makes sure ExitCode is available before it is read.
                proc.WaitForExit()

                ' Any nonzero exit, such as an encoder that fails to initialise, counts as
                ' unusable.
                Return proc.ExitCode = 0 ' 成功コード0であれば使用可能
            Catch ex As Exception
                ' 実行ファイルがない、または実行に失敗した場合
                Return False
            Finally
                ' Disposed on every path, including after a failed Start.
                proc.Dispose()
            End Try
        End Function)
    End Function

End Class
