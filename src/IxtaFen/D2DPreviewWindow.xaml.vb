' Shows a rendered image supplied from outside, plus a line of debug text, and resizes the preview
' row whenever the window size changes.
Imports System.Windows
Imports System.Windows.Interop

Namespace IxtaFen
''' <summary>
''' Window that shows the Direct2D-rendered frame with an overlay, kept at 16:9.
''' </summary>
Partial Public Class D2DPreviewWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Public WriteOnly Property D2DSource As System.Windows.Media.ImageSource
        Set(value As System.Windows.Media.ImageSource)
            imgD2D.Source = value
        End Set
    End Property

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Row height follows the window's full width at 16:9, so a window 1280 wide gives 1280 * 9
        ' / 16 = 720.
        Dim h = ActualWidth * 9 / 16
        rowPreview.Height = New GridLength(h)
    End Sub

    Public Sub SetDebugText(text As String)
        txtDebug.Text = text
    End Sub
End Class
End Namespace
