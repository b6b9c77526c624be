Imports System.IO
Imports IxtaFen.IxtaFen
Imports Xunit

''' <summary>
''' The batch text of a text track: LoadProject and the track header's menu both fill
''' TrackInfo.TextItems from TextSourcePath through TrackInfo.LoadTextItems.
''' </summary>
Public Class TrackInfoTests

    <Fact>
    Public Sub LoadTextItems_SplitsOnBlankLines_AnyLineEnding()
        Dim p = Path.Combine(Path.GetTempPath(), "IxtaFenTests_" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(p, "一行目" & vbCrLf & "続き" & vbCrLf & vbCrLf & vbCrLf & "二つ目 " & vbCr & vbCr & "三つ目" & vbLf)
        Try
            Dim track As New TrackInfo With {.TextSourcePath = p}
            track.LoadTextItems()
            Assert.Equal(New String() {"一行目" & vbLf & "続き", "二つ目", "三つ目"}, track.TextItems)
        Finally
            File.Delete(p)
        End Try
    End Sub
End Class
