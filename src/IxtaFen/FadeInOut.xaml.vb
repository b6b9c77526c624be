' Code-behind for a modal dialog that edits fade-in and fade-out lengths, counted in frames, for
' either a video or an audio item. The caller passes the current values and shows the dialog. If
' it returns True, the caller reads FadeInResult, FadeOutResult and ApplyToTrackResult, which only
' the two confirm buttons set.
Imports System.Windows
Imports System.Windows.Controls

Namespace IxtaFen
Public Class FadeInOut

    Public Property FadeInResult As Integer
    Public Property FadeOutResult As Integer

    ''' <summary>
    ''' Takes currentIn, currentOut and isAudioMode.
    ''' </summary>
    Public Sub New(currentIn As Integer, currentOut As Integer, Optional isAudioMode As Boolean = False)
        InitializeComponent()
        SldIn.Value = currentIn
        SldOut.Value = currentOut

        ' 表示するタイトル ("Video" か "Audio") を選ぶ
        If isAudioMode Then
            TxtTitleVideo.Visibility = Visibility.Collapsed
            TxtTitleAudio.Visibility = Visibility.Visible
        Else
            TxtTitleVideo.Visibility = Visibility.Visible
            TxtTitleAudio.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Quick-set button for Fade In.
    ''' Tag = seconds. Times 30 (FPS) gives the frame count.
    ''' </summary>
    Private Sub BtnInQuickSet_Click(sender As Object, e As RoutedEventArgs)
        ' The button's Tag holds whole seconds; at the fixed 30 frames per second, a Tag of 2 sets
        ' the slider to 60 frames.
        Dim btn As Button = CType(sender, Button)
        ' tag x FPS
        SldIn.Value = CInt(btn.Tag) * 30
    End Sub

    ''' <summary>
    ''' Quick-set button for Fade Out.
    ''' </summary>
    Private Sub BtnOutQuickSet_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = CType(sender, Button)
        SldOut.Value = CInt(btn.Tag) * 30
    End Sub

    ''' <summary>
    ''' True means the user chose the apply-to-track button rather than plain OK.
    ''' </summary>
    Public Property ApplyToTrackResult As Boolean = False

    Private Sub BtnApplyToTrack_Click(sender As Object, e As RoutedEventArgs)
        FadeInResult = CInt(SldIn.Value)
        FadeOutResult = CInt(SldOut.Value)
        ApplyToTrackResult = True
        ' Setting DialogResult closes the window and makes ShowDialog return this value.
        DialogResult = True
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        FadeInResult = CInt(SldIn.Value)
        FadeOutResult = CInt(SldOut.Value)
        ApplyToTrackResult = False
        DialogResult = True
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As Input.MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' DragMove throws when the left button is no longer pressed, so that error is ignored.
        Try
            DragMove()
        Catch : End Try
    End Sub

End Class
End Namespace
