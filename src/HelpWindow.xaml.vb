Public Class HelpWindow
    ''' <summary>
    ''' IxtaFen.exe と同じフォルダの help.html (ビルドでコピーされる) を表示する
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        webView.Source = New Uri(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "help.html"))
    End Sub
End Class
