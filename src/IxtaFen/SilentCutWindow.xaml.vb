' Modal dialog whose two sliders set a threshold and a margin in frames; Threshold and
' MarginFrames are filled only on OK, so callers read them after ShowDialog returns True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup

Namespace IxtaFen

    Public Class SilentCutWindow
        Public Property Threshold As Double
        Public Property MarginFrames As Integer

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
            Me.Threshold = Me.SldThreshold.Value
            ' CInt rounds half to even: a slider value of 2.5 gives 2 frames, 3.5 gives 4.
            Me.MarginFrames = CInt(Me.SldMargin.Value)
            ' Setting DialogResult closes the dialog and becomes ShowDialog's return value.
            Me.DialogResult = True
        End Sub

        Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
            Me.DialogResult = False
        End Sub

        Private Sub SldMargin_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldMargin.ValueChanged
            If Not Me.IsInitialized Then Return
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            Try
                Me.DragMove()
            Catch

            End Try
        End Sub
    End Class

End Namespace
