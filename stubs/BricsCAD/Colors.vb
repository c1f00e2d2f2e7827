' Stand-in for BricsCAD's .NET API (namespace Teigha.Colors): a plain in-memory colour value with
' the AutoCAD Color Index (ACI) palette. It is not BricsCAD's code.
Namespace Teigha.Colors

    ''' <summary>How a colour is given. The numeric values are those of the real API.</summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>An immutable entity/layer colour: ByLayer (index 256), ByBlock (index 0) or an ACI
    ''' index 1..255.</summary>
    Public Class Color
        Private ReadOnly mMethod As ColorMethod
        Private ReadOnly mIndex As Short
        Private ReadOnly mRgb As System.Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, rgb As System.Drawing.Color)
            mMethod = method
            mIndex = index
            mRgb = rgb
        End Sub

        ''' <summary>A colour from an ACI index. Method ByLayer or index 256 gives ByLayer, method
        ''' ByBlock or index 0 gives ByBlock; otherwise the index must be 1..255.</summary>
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            If colorMethod = ColorMethod.ByLayer OrElse colorIndex = 256 Then
                Return New Color(ColorMethod.ByLayer, 256, AciToRgb(7))
            End If
            If colorMethod = ColorMethod.ByBlock OrElse colorIndex = 0 Then
                Return New Color(ColorMethod.ByBlock, 0, AciToRgb(7))
            End If
            If colorIndex < 1 OrElse colorIndex > 255 Then
                Throw New ArgumentOutOfRangeException(NameOf(colorIndex), "A colour index must be 0..256.")
            End If
            Return New Color(ColorMethod.ByAci, colorIndex, AciToRgb(colorIndex))
        End Function

        ''' <summary>256 for ByLayer, 0 for ByBlock, else the ACI index 1..255.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                Return mIndex
            End Get
        End Property

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return mMethod = ColorMethod.ByLayer
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return mMethod = ColorMethod.ByBlock
            End Get
        End Property

        ''' <summary>The RGB value. ByLayer and ByBlock give white (like ACI 7), as they carry no
        ''' colour of their own.</summary>
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return mRgb
            End Get
        End Property

        ''' <summary>The RGB value of ACI index 1..255: 1-9 the standard colours, 10-249 24 hues of
        ''' 15° with 5 brightness levels each in full and half saturation, 250-255 greys.</summary>
        Private Shared Function AciToRgb(index As Integer) As System.Drawing.Color
            Select Case index
                Case 1 : Return System.Drawing.Color.FromArgb(255, 0, 0)
                Case 2 : Return System.Drawing.Color.FromArgb(255, 255, 0)
                Case 3 : Return System.Drawing.Color.FromArgb(0, 255, 0)
                Case 4 : Return System.Drawing.Color.FromArgb(0, 255, 255)
                Case 5 : Return System.Drawing.Color.FromArgb(0, 0, 255)
                Case 6 : Return System.Drawing.Color.FromArgb(255, 0, 255)
                Case 7 : Return System.Drawing.Color.FromArgb(255, 255, 255)
                Case 8 : Return System.Drawing.Color.FromArgb(128, 128, 128)
                Case 9 : Return System.Drawing.Color.FromArgb(192, 192, 192)
                Case 250 To 255
                    Dim greys As Integer() = {51, 91, 132, 173, 214, 255}
                    Dim g As Integer = greys(index - 250)
                    Return System.Drawing.Color.FromArgb(g, g, g)
                Case 10 To 249
                    Dim levels As Double() = {255, 204, 153, 127, 76}
                    Dim hue As Double = ((index - 10) \ 10) * 15
                    Dim shade As Integer = index Mod 10
                    Dim max As Double = levels(shade \ 2)
                    Dim min As Double = If(shade Mod 2 = 0, 0.0, max / 2)
                    Dim range As Double = max - min
                    Dim sector As Integer = CInt(System.Math.Floor(hue / 60))
                    Dim f As Double = hue / 60 - sector
                    Dim r, g, b As Double
                    Select Case sector
                        Case 0 : r = max : g = min + range * f : b = min
                        Case 1 : r = min + range * (1 - f) : g = max : b = min
                        Case 2 : r = min : g = max : b = min + range * f
                        Case 3 : r = min : g = min + range * (1 - f) : b = max
                        Case 4 : r = min + range * f : g = min : b = max
                        Case Else : r = max : g = min : b = min + range * (1 - f)
                    End Select
                    Return System.Drawing.Color.FromArgb(CInt(System.Math.Floor(r)), CInt(System.Math.Floor(g)), CInt(System.Math.Floor(b)))
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(index))
            End Select
        End Function
    End Class

End Namespace
