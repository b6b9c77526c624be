#If _MyType <> "Empty" Then

#If _MyType <> "WindowsForms" Then
Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for Console and Windows Applications.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyComputerExtension
        ''' <summary>
        ''' This code is compiled only when _MyType is neither Empty nor WindowsForms. The
        ''' MyComputer is built per thread on its first use.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of MyComputer)
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode()")> _
        Friend ReadOnly Property Computer() As MyComputer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
    End Module
End Namespace
#End If

#End If
