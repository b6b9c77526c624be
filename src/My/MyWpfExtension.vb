' Defines, for projects whose _MyType is not "Empty", the My.Application, My.Computer, My.User,
' My.Log and My.Windows properties for WPF. Computer, User, Log and the MyWindows object each come
' from a ThreadSafeObjectProvider, which keeps a separate, lazily created instance per thread.
' MyWindows exposes one default instance per window class. Its getter builds the window with the
' parameterless constructor on first read and caches it in a public field. Setting the property to
' Nothing drops that cache, so the next read builds a fresh window. A thread-static table of types
' under construction stops a window's constructor from reaching its own default instance.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider is shared by the module but hands every thread its own object, so objects
        ''' obtained on one thread are not the ones another thread sees.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Because MyWindows is per thread, two threads reading My.Windows.MainWindow get different
        ''' MainWindow objects, each built on the thread that asked.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns the application object for the running application.
        ''' Returns Nothing when no WPF application is running, and throws InvalidCastException if
        ''' the running application is not this project's Application type.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' The first call on each thread creates the Computer.
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Resolved per thread like Computer; the first read on a thread creates the User object.
        ''' </summary>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Per-thread Log object, created on the first read from each thread.
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows added to this project.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWpfExtension.MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Returns this thread's MyWindows; the window properties below cache their
                ' instances on that object.
                Return s_Windows.GetInstance()
            End Get
        End Property


        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' ThreadStatic, so each thread's table starts as Nothing and is created on that
            ''' thread's first window creation; it holds only types whose constructors are running.
            ''' </summary>
            <Global.System.ThreadStaticAttribute()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns an existing instance unchanged. Otherwise records T as under construction
            ''' while its parameterless constructor runs; a T already recorded throws, so a
            ''' window whose constructor reads its own My.Windows property fails instead of
            ''' recursing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Registering before New T() is what makes a nested read from T's own
                    ' constructor hit the ContainsKey check. Different types may still nest, e.g.
                    ' A's constructor reading My.Windows.B.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the entry even when the constructor throws, so a failed
                        ' creation does not block later attempts; the caller's field stays Nothing
                        ' then.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Only clears the caller's field through ByRef; the window is not closed here, and the
            ''' next getter call builds a new one.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Shadows Object.GetType with an overload hidden from IntelliSense; it returns the
            ''' MyWindows type, as the inherited call would.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' The first read creates the window and later reads return it; setting Nothing and
            ''' reading again yields a new AppConfigWindow.
            ''' </summary>
            Public Property AppConfigWindow() As AppConfigWindow
                Get
                    Me.m_AppConfigWindow = Create__Instance__(Me.m_AppConfigWindow)
                    Return Me.m_AppConfigWindow
                End Get
                Set(ByVal value As AppConfigWindow)
                    ' Assigning the instance already held does nothing; any other non-Nothing
                    ' value throws ArgumentException.
                    If value Is Me.m_AppConfigWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_AppConfigWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Backing cache for AppConfigWindow; it is Public but hidden from IntelliSense, and
            ''' assigning it directly skips the setter's only-Nothing check.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_AppConfigWindow As AppConfigWindow


            ''' <summary>
            ''' Same create-on-read, clear-with-Nothing pattern, for the D2DPreviewWindow class in
            ''' the IxtaFen.IxtaFen namespace.
            ''' </summary>
            Public Property D2DPreviewWindow() As Global.IxtaFen.IxtaFen.D2DPreviewWindow
                Get
                    Me.m_D2DPreviewWindow = Create__Instance__(Me.m_D2DPreviewWindow)
                    Return Me.m_D2DPreviewWindow
                End Get
                Set(ByVal value As Global.IxtaFen.IxtaFen.D2DPreviewWindow)
                    If value Is Me.m_D2DPreviewWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_D2DPreviewWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_D2DPreviewWindow As Global.IxtaFen.IxtaFen.D2DPreviewWindow


            ''' <summary>
            ''' Reads keep returning the cached EditorWindow until the property is set to Nothing.
            ''' </summary>
            Public Property EditorWindow() As Global.IxtaFen.IxtaFen.EditorWindow
                Get
                    Me.m_EditorWindow = Create__Instance__(Me.m_EditorWindow)
                    Return Me.m_EditorWindow
                End Get
                Set(ByVal value As Global.IxtaFen.IxtaFen.EditorWindow)
                    If value Is Me.m_EditorWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_EditorWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_EditorWindow As Global.IxtaFen.IxtaFen.EditorWindow


            ''' <summary>
            ''' Reading this property from HelpWindow's own constructor throws
            ''' InvalidOperationException from Create__Instance__.
            ''' </summary>
            Public Property HelpWindow() As HelpWindow
                Get
                    Me.m_HelpWindow = Create__Instance__(Me.m_HelpWindow)
                    Return Me.m_HelpWindow
                End Get
                Set(ByVal value As HelpWindow)
                    If value Is Me.m_HelpWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_HelpWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_HelpWindow As HelpWindow


            ''' <summary>
            ''' Returns only the object held in m_MainWindow, which may be one an earlier read on
            ''' this thread created.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is Me.m_MainWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_MainWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MainWindow As MainWindow


            ''' <summary>
            ''' SilentCutWindow also caches per MyWindows object and therefore per thread.
            ''' </summary>
            Public Property SilentCutWindow() As Global.IxtaFen.IxtaFen.SilentCutWindow
                Get
                    Me.m_SilentCutWindow = Create__Instance__(Me.m_SilentCutWindow)
                    Return Me.m_SilentCutWindow
                End Get
                Set(ByVal value As Global.IxtaFen.IxtaFen.SilentCutWindow)
                    If value Is Me.m_SilentCutWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_SilentCutWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_SilentCutWindow As Global.IxtaFen.IxtaFen.SilentCutWindow

        End Class
    End Module
End Namespace

#End If
