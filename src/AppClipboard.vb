' Keeps a shared list of CharacterInfo items and joins their characters into one string. It also
' defines the settings for a shaped base drawn behind text: visibility, opacity, fill, border,
' padding, shadow and export bounds. Each WPF Color is kept out of XML serialization, and a paired
' string property carries it instead under the color's element name. When that string cannot be
' parsed on load, the color falls back to a fixed default instead of failing the whole load.
Imports System.Text
Imports System.Windows.Media

Public Class AppClipboard
    Public Shared Property Buffer As List(Of CharacterInfo)

    Public Shared Function GetBufferString() As String
        ' An unset buffer and an empty buffer both give an empty string, so callers need no null
        ' check.
        If Buffer Is Nothing OrElse Buffer.Count = 0 Then Return ""
        Dim sb As New StringBuilder()
        For Each item In Buffer
            sb.Append(item.Character)
        Next
        Return sb.ToString()
    End Function

    Public Enum TelopBaseShape
        Rectangle
        RoundedRectangle
        TopBottomBorder
        Parallelogram
        SideBorderParallelogram
    End Enum

    Public Class TelopBaseSettings
        Public Property IsVisible As Boolean = False
        Public Property GlobalOpacity As Double = 0.0

        ''' <summary>
        ''' The XML serializer skips this property; FillColorHtml below writes and reads it under
        ''' the element name FillColor.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore>
        Public Property FillColor As Color = Colors.White

        Public Property ExportBaseAbsX As Single = 0.0F
        Public Property ExportBaseAbsY As Single = 0.0F
        Public Property ExportBaseAbsW As Single = 0.0F
        Public Property ExportBaseAbsH As Single = 0.0F

        <System.Xml.Serialization.XmlElement("FillColor")>
        Public Property FillColorHtml As String
            Get
                ' This writes the color in a text form that ColorConverter can parse back in the
                ' setter, so a saved value loads to the same color.
                Return FillColor.ToString()
            End Get
            Set(value As String)
                Try
                    ' Any text the converter rejects resets the fill to white instead of raising
                    ' an error during deserialization.
                    FillColor = CType(ColorConverter.ConvertFromString(value), Color)
                Catch
                    FillColor = Colors.White
                End Try
            End Set
        End Property

        Public Property FillOpacity As Double = 0.0

        <System.Xml.Serialization.XmlIgnore>
        Public Property BorderColor As Color = Colors.Black

        <System.Xml.Serialization.XmlElement("BorderColor")>
        Public Property BorderColorHtml As String
            Get
                Return BorderColor.ToString()
            End Get
            Set(value As String)
                Try
                    ' Text that cannot be parsed falls back to black, which is also this
                    ' property's initial value.
                    BorderColor = CType(ColorConverter.ConvertFromString(value), Color)
                Catch
                    BorderColor = Colors.Black
                End Try
            End Set
        End Property

        Public Property BorderThickness As Double = 0.0
        Public Property Shape As TelopBaseShape = TelopBaseShape.Rectangle
        Public Property ShapeOption As Double = 50.0
        Public Property PaddingTop As Double = 20.0
        Public Property PaddingBottom As Double = 20.0
        Public Property PaddingLeft As Double = 40.0
        Public Property PaddingRight As Double = 40.0

        Public Property ShadowEnabled As Boolean = False
        <System.Xml.Serialization.XmlIgnore>
        Public Property ShadowColor As Color = Colors.Black

        <System.Xml.Serialization.XmlElement("ShadowColor")>
        Public Property ShadowColorHtml As String
            Get
                Return ShadowColor.ToString()
            End Get
            Set(value As String)
                Try
                    ' This follows the same pattern as the fill and border colors, with black as
                    ' the fallback.
                    ShadowColor = CType(ColorConverter.ConvertFromString(value), Color)
                Catch
                    ShadowColor = Colors.Black
                End Try
            End Set
        End Property

        Public Property ShadowSize As Double = 0.0
        Public Property ShadowBlur As Double = 0.0
        Public Property ShadowAngle As Double = 315.0
    End Class
End Class
