Imports IxtaFen.IxtaFen
Imports Xunit

''' <summary>
''' Free text that SaveProject writes into a "|"-separated line (table title and cells, track
''' names) and LoadProject splits again.
''' </summary>
Public Class ProjectFieldTextTests
    <Fact>
    Public Sub TypedCellTextKeepsItsLineFieldsAndComesBackAsTyped()
        Dim typed = "a|b\n c\\" & vbCrLf & "2行目 \p"
        ' A cell line as BuildClipFile writes it: row|col|text|font|...
        Dim line = $"0|1|{EscapeField(typed)}|Meiryo|24"

        Dim parts = line.Split("|"c)

        Assert.Equal(5, parts.Length)
        Assert.Equal("Meiryo", parts(3))
        Assert.Equal(typed, UnescapeField(parts(2)))
    End Sub

    <Fact>
    Public Sub FilesSavedBeforeTheEscapeStillRead()
        ' The old saver wrote only line breaks as "\n" and left "\" as typed.
        Assert.Equal("C:\temp" & vbCrLf & "x\", UnescapeField("C:\temp\nx\"))
    End Sub
End Class
