#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object on the first GetInstance call and keeps one instance per
        ''' thread, not one shared across threads.
        ''' </summary>
        Private s_Application As New ThreadSafeObjectProvider(Of MyApplication)
        Private s_Computer As New ThreadSafeObjectProvider(Of MyComputer)
        ''' <summary>
        ''' Returns the application object for the running application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As MyApplication
            Get
                ' The first call on each thread creates the MyApplication.
                Return s_Application.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As MyComputer
            Get
                ' The first call on each thread creates the MyComputer.
                Return s_Computer.GetInstance()
            End Get
        End Property
    End Module
End Namespace

#End If
