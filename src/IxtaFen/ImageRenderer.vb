' Draws an image clip into a DrawingVisual. It fetches the bitmap from a shared path-keyed cache,
' pushes opacity and an optional rotate/scale about the clip's position, and draws the image
' centered there at the content's size. Missing content, an empty path or an unloadable file give
' an empty visual.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows


Namespace IxtaFen
Public Class ImageRenderer

    Public Function Render(clip As ImageClip) As Visual
        Dim dv As New DrawingVisual()

        If clip.Content Is Nothing OrElse String.IsNullOrEmpty(clip.Content.FilePath) Then Return dv

        Dim imageSource = GetImageSource(clip.Content.FilePath)
        If imageSource Is Nothing Then Return dv

        Using dc As DrawingContext = dv.RenderOpen()

            ' Apply Opacity
            dc.PushOpacity(clip.Opacity)

            ' Apply Transformation
            ' Rotation and Scale both use the image center (clip.Position)
            If clip.Rotation <> 0 OrElse clip.Scale <> 1 Then
                ' Rotation and uniform scale about the same center commute, so their order in the
                ' group does not change the result.
                Dim tg As New TransformGroup()
                If clip.Rotation <> 0 Then
                    tg.Children.Add(New RotateTransform(clip.Rotation, clip.Position.X, clip.Position.Y))
                End If
                If clip.Scale <> 1 Then
                    tg.Children.Add(New ScaleTransform(clip.Scale, clip.Scale, clip.Position.X, clip.Position.Y))
                End If
                dc.PushTransform(tg)
            End If

            ' Calculate drawing rect
            ' Center is clip.Position
            ' Width/Height from content
            Dim w = clip.Content.Width
            Dim h = clip.Content.Height
            
            ' With Position (960, 540) and a 100 by 100 image, the rect is (910, 490, 100, 100),
            ' centered on the position.
            Dim x = clip.Position.X - (w / 2)
            Dim y = clip.Position.Y - (h / 2)

            ' Draw Image
            Dim rect As New Rect(x, y, w, h)
            
            ' Note: Crop is not applied here.
            
            dc.DrawImage(imageSource, rect)


            ' This is the same test as the push, so each Push is matched by exactly one Pop.
            If clip.Rotation <> 0 OrElse clip.Scale <> 1 Then
                dc.Pop()
            End If

            ' Pop Opacity
            dc.Pop()
        End Using

        Return dv
    End Function

    Private Shared ReadOnly _imageCache As New Dictionary(Of String, BitmapSource)

    Public Shared Function GetImageSource(path As String) As BitmapSource
        ' A cached path is returned before the file check, so a bitmap stays available after its
        ' file is removed until ClearCache runs.
        If _imageCache.ContainsKey(path) Then Return _imageCache(path)
        
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return Nothing

        Try
            Dim bi As New BitmapImage()
            bi.BeginInit()
            bi.UriSource = New Uri(IO.Path.GetFullPath(path), UriKind.Absolute)
            ' OnLoad reads the whole file during EndInit, and Freeze makes the bitmap read-only so
            ' it can be shared.
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.EndInit()
            bi.Freeze()
            _imageCache(path) = bi
            Return bi
        Catch
            Return Nothing
        End Try
    End Function
    
    Public Shared Sub ClearCache()
        _imageCache.Clear()
    End Sub

End Class
End Namespace
