Imports System.Media
Imports System.Windows
Imports System.Windows.Media.Media3D



Namespace IxtaFen

    Public Class VisualHost
        Inherits FrameworkElement
        Dim _visual As System.Windows.Media.Visual


        Public Property RenderVisual As System.Windows.Media.Visual
            Get
                Return _visual
            End Get
            Set(Value As System.Windows.Media.Visual)
                ' Detach the old visual from both trees before replacing it, so it can be hosted
                ' elsewhere and is no longer counted as a child of this element.
                If _visual IsNot Nothing Then
                    Me.RemoveVisualChild(_visual)
                    Me.RemoveLogicalChild(_visual)
                End If
                _visual = Value
                If _visual IsNot Nothing Then
                    ' Add the visual as a child of this element.
                    Me.AddVisualChild(_visual)
                    Me.AddLogicalChild(_visual)
                End If
                Me.InvalidateVisual()
            End Set
        End Property
        Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
            ' Overrides the default value of the VisualChildrenCount property
            ' to return 1 instead of 0, since this element contains a single
            ' child Visual object.
            Get
                ' Zero when unset, so WPF never asks for a missing child.
                Return If(_visual Is Nothing, 0, 1)
            End Get
        End Property

        ' MSDN: Provide a required override for the GetVisualChild method.
        Protected Overrides Function GetVisualChild(ByVal index As Integer) As System.Windows.Media.Visual
            ' Only index 0 is valid, and only while a visual is set, matching VisualChildrenCount.
            If _visual Is Nothing OrElse index <> 0 Then
                Throw New ArgumentOutOfRangeException()
            End If

            Return _visual
        End Function

    End Class


End Namespace
