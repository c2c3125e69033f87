' Stand-in for AutoCAD's Autodesk.AutoCAD.Colors (ACI and true colours) - not the real library.

Namespace Autodesk.AutoCAD.Colors

    ''' <summary>
    ''' AutoCAD's ColorMethod also has ByPen, Foreground, LayerOff and LayerFrozen (196 to 199),
    ''' which this stub lacks; the five members shown keep AutoCAD's numbers.
    ''' </summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
        None = 200
    End Enum

    Public Structure Transparency
        Private ReadOnly pAlpha As Byte
        ''' <summary>
        ''' Only the alpha byte is kept and no member reads it back, unlike AutoCAD's Transparency,
        ''' which exposes Alpha and tells by-layer and by-block transparency apart.
        ''' </summary>
        Public Sub New(alpha As Byte)
            pAlpha = alpha
        End Sub
    End Structure

    ''' <summary>An entity or layer colour: by layer, by block, an AutoCAD Color Index (1..255) or RGB.</summary>
    <Serializable>
    Public NotInheritable Class Color
        Private ReadOnly pMethod As ColorMethod
        Private ReadOnly pIndex As Short
        Private ReadOnly pRgb As System.Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, rgb As System.Drawing.Color)
            pMethod = method : pIndex = index : pRgb = rgb
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Select Case method
                Case ColorMethod.ByLayer : Return New Color(method, 256, System.Drawing.Color.White)
                Case ColorMethod.ByBlock : Return New Color(method, 0, System.Drawing.Color.White)
                Case ColorMethod.ByAci, ColorMethod.ByColor
                    If index = 256 Then Return FromColorIndex(ColorMethod.ByLayer, 256)
                    If index = 0 Then Return FromColorIndex(ColorMethod.ByBlock, 0)
                    If index < 0 OrElse index > 256 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "colour index " & index)
                    Return New Color(ColorMethod.ByAci, index, AciToRgb(index))
                Case Else
                    Return New Color(method, index, System.Drawing.Color.White)
            End Select
        End Function
        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, 0, System.Drawing.Color.FromArgb(red, green, blue))
        End Function

        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return pMethod
            End Get
        End Property
        ''' <summary>ACI number: 256 by layer, 0 by block; for a true colour the nearest ACI is not computed (7).</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                If pMethod = ColorMethod.ByColor Then Return 7
                Return pIndex
            End Get
        End Property
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return pRgb
            End Get
        End Property
        Public ReadOnly Property Red As Byte
            Get
                Return pRgb.R
            End Get
        End Property
        Public ReadOnly Property Green As Byte
            Get
                Return pRgb.G
            End Get
        End Property
        Public ReadOnly Property Blue As Byte
            Get
                Return pRgb.B
            End Get
        End Property
        Public Overrides Function ToString() As String
            Select Case pMethod
                Case ColorMethod.ByLayer : Return "BYLAYER"
                Case ColorMethod.ByBlock : Return "BYBLOCK"
                Case ColorMethod.ByAci : Return pIndex.ToString
                Case Else : Return pRgb.R & "," & pRgb.G & "," & pRgb.B
            End Select
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c As Color = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.pMethod = pMethod AndAlso c.pIndex = pIndex AndAlso c.pRgb.ToArgb = pRgb.ToArgb
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return pIndex Xor pRgb.ToArgb
        End Function

        ''' <summary>The standard AutoCAD Color Index palette.</summary>
        Friend Shared Function AciToRgb(i As Integer) As System.Drawing.Color
            Dim basic As Integer()() = {
                New Integer() {0, 0, 0}, New Integer() {255, 0, 0}, New Integer() {255, 255, 0}, New Integer() {0, 255, 0},
                New Integer() {0, 255, 255}, New Integer() {0, 0, 255}, New Integer() {255, 0, 255}, New Integer() {255, 255, 255},
                New Integer() {128, 128, 128}, New Integer() {192, 192, 192}}
            If i < 10 Then Return System.Drawing.Color.FromArgb(basic(i)(0), basic(i)(1), basic(i)(2))
            If i >= 250 Then
                Dim greys As Integer() = {51, 80, 105, 130, 190, 255}
                Dim g As Integer = greys(Math.Min(i, 255) - 250)
                Return System.Drawing.Color.FromArgb(g, g, g)
            End If
            ' 10..249: 24 hues of 15 degrees; shades 255, 204, 153, 127, 76; odd numbers are the pale variant.
            Dim hue As Double = (i \ 10 - 1) * 15.0
            Dim shades As Integer() = {255, 204, 153, 127, 76}
            Dim v As Double = shades((i Mod 10) \ 2)
            Dim pale As Boolean = (i Mod 2) = 1
            Dim frac(2) As Double
            For k As Integer = 0 To 2
                ' fraction of full intensity of channel k (r, g, b) at this hue
                Dim h As Double = (hue - k * 120.0 + 360.0) Mod 360.0
                If h > 180 Then h = 360 - h
                frac(k) = If(h <= 60, 1.0, If(h >= 120, 0.0, (120 - h) / 60.0))
            Next
            Dim c(2) As Integer
            For k As Integer = 0 To 2
                Dim f As Double = If(pale, (1 + frac(k)) / 2, frac(k))
                c(k) = CInt(Math.Floor(v * f))
            Next
            Return System.Drawing.Color.FromArgb(c(0), c(1), c(2))
        End Function
    End Class
End Namespace
