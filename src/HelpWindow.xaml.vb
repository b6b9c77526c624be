Public Class HelpWindow
    ''' <summary>
    ''' Only creates the controls from the XAML; no page is loaded here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
