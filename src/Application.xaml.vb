''' <summary>
''' Exposes metadata for the assembly holding this class, building a new AssemblyInfo on each read.
''' </summary>
Public Class Application

    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
