Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl


#Region "Fields"
#End Region


    Private _contentLoaded As Boolean

    Private Function IsPlayheadInClipWithTolerance(c As VideoClip) As Boolean
        ' Both bounds move 0.0001 earlier. With StartTime 2 and Duration 3, the playhead counts as
        ' inside from 1.9999 up to, but not including, 4.9999. A zero Duration never matches.
        Return currentPlayheadTime >= c.StartTime - 0.0001 AndAlso currentPlayheadTime < c.StartTime + c.Duration - 0.0001
    End Function

    ''' <summary>
    ''' "コピー"メニューが押されたときの処理
    ''' </summary>
    Private Sub CopyClipsFromMenu()
        Dim copiedClipName = CopySelectedClips()
        ' A null or empty name from the copy leaves the status text unchanged.
        If Not String.IsNullOrEmpty(copiedClipName) Then
            ' GetWindow gives Nothing when the control is not in a window, and TryCast gives
            ' Nothing for any other window type. In either case no status is shown.
            Dim ownerWindow = TryCast(Window.GetWindow(Me), EditorWindow)
            If ownerWindow IsNot Nothing Then
                ownerWindow.txtStatusMessage.Text = $"[{copiedClipName}] をコピーしました。"
            End If
        End If
    End Sub


    ''' <summary>
    ''' "貼り付け"メニューが押されたときの処理
    ''' </summary>
    Private Sub PasteClipsFromMenu()
        ' Pastes at the last right-clicked point, which is (0,0) until a right-click is recorded.
        PasteClips(rightClickedPoint)
    End Sub

    Private Sub DeleteClipsFromMenu()
        DeleteSelectedClips()
    End Sub


    Private Sub PasteClipsFromContextMenu()
        PasteClips(rightClickedPoint)
    End Sub

    ''' <summary>
    ''' "貼り付け"メニューが押されたときの処理
    ''' </summary>
    Private Sub PasteClipsFromShortcut()
        ' Shortcuts also paste at the last right-clicked point, not at the current mouse position.
        PasteClips(rightClickedPoint)
    End Sub

    Private Sub CopyClipsFromShortcut()
        Dim copiedClipName = CopySelectedClips()
        ' The status rules are the same as for the menu copy.
        If Not String.IsNullOrEmpty(copiedClipName) Then
            Dim ownerWindow = TryCast(Window.GetWindow(Me), EditorWindow)
            If ownerWindow IsNot Nothing Then
                ownerWindow.txtStatusMessage.Text = $"[{copiedClipName}] をコピーしました。"
            End If
        End If
    End Sub
    Private Sub DeleteClipsFromShortcut()
        DeleteSelectedClips()
    End Sub

    Private Function IsPlayheadInClip(c As VideoClip) As Boolean
        ' The range is half-open, so a playhead exactly at StartTime + Duration is outside. Where
        ' one clip ends at another's start, only the later clip matches. A zero or negative
        ' Duration never matches.
        Return currentPlayheadTime >= c.StartTime AndAlso currentPlayheadTime < c.StartTime + c.Duration
    End Function

    ''' <summary>
    ''' Needs projectData and its VideoTrack to be set before this runs.
    ''' </summary>
    Private Sub UpdateVideoVolumeColor()
        ' ミュート中は赤色表示
        txtVideoMasterVolume.Foreground = If(projectData.VideoTrack.IsMuted, Brushes.Red, Brushes.White)
    End Sub


End Class
End Namespace
