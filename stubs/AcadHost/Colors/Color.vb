' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.Colors (ACI and true colours). Not the real product.
Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod As Short
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
        ByPen = 196
        ''' <summary>
        ''' Unlike AutoCAD's ColorMethod enumeration, this stub has no LayerOff (198) or LayerFrozen
        ''' (199) members.
        ''' </summary>
        Foreground = 197
        None = 200
    End Enum

    Partial Public Class Color
        Private _method As ColorMethod
        Private _index As Short
        Private _r, _g, _b As Byte

        Private Sub New()
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Dim c As New Color With {._method = method, ._index = index}
            If method = ColorMethod.ByLayer Then c._index = 256
            If method = ColorMethod.ByBlock Then c._index = 0
            Dim rgb = AciToRgb(c._index)
            c._r = rgb.R : c._g = rgb.G : c._b = rgb.B
            Return c
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Dim best As Short = 7, bestD = Double.MaxValue
            For i As Short = 1 To 255
                Dim c = AciToRgb(i)
                Dim d = (CInt(c.R) - red) ^ 2 + (CInt(c.G) - green) ^ 2 + (CInt(c.B) - blue) ^ 2
                If d < bestD Then bestD = d : best = i
            Next
            Return New Color With {._method = ColorMethod.ByColor, ._index = best, ._r = red, ._g = green, ._b = blue}
        End Function


        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return _method
            End Get
        End Property
        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property
        Public ReadOnly Property Red As Byte
            Get
                Return _r
            End Get
        End Property
        Public ReadOnly Property Green As Byte
            Get
                Return _g
            End Get
        End Property
        Public ReadOnly Property Blue As Byte
            Get
                Return _b
            End Get
        End Property
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(_r, _g, _b)
            End Get
        End Property
        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return _method = ColorMethod.ByLayer
            End Get
        End Property
        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return _method = ColorMethod.ByBlock
            End Get
        End Property
        Public ReadOnly Property ColorNameForDisplay As String
            Get
                Select Case _method
                    Case ColorMethod.ByLayer : Return "BYLAYER"
                    Case ColorMethod.ByBlock : Return "BYBLOCK"
                    Case ColorMethod.ByColor : Return _r & "," & _g & "," & _b
                    Case Else : Return _index.ToString
                End Select
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return ColorNameForDisplay
        End Function
        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Equals(b)
        End Operator
        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, Color)
            Return o IsNot Nothing AndAlso o._method = _method AndAlso o._index = _index AndAlso o._r = _r AndAlso o._g = _g AndAlso o._b = _b
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return (CInt(_method) << 24) Xor (CInt(_index) << 16) Xor (CInt(_r) << 8) Xor _g Xor (CInt(_b) << 4)
        End Function

        ''' <summary>The AutoCAD Color Index palette: 1-9 fixed, 10-249 hue wheel (24 hues x 10 shades), 250-255 greys.</summary>
        Friend Shared Function AciToRgb(index As Integer) As System.Drawing.Color
            Select Case index
                Case 1 : Return System.Drawing.Color.FromArgb(255, 0, 0)
                Case 2 : Return System.Drawing.Color.FromArgb(255, 255, 0)
                Case 3 : Return System.Drawing.Color.FromArgb(0, 255, 0)
                Case 4 : Return System.Drawing.Color.FromArgb(0, 255, 255)
                Case 5 : Return System.Drawing.Color.FromArgb(0, 0, 255)
                Case 6 : Return System.Drawing.Color.FromArgb(255, 0, 255)
                Case 8 : Return System.Drawing.Color.FromArgb(128, 128, 128)
                Case 9 : Return System.Drawing.Color.FromArgb(192, 192, 192)
                Case 10 To 249
                    Dim hue = ((index \ 10) - 1) * 15.0
                    Dim shade = index Mod 10
                    Dim value = {1.0, 1.0, 0.8, 0.8, 0.6, 0.6, 0.5, 0.5, 0.3, 0.3}(shade)
                    Dim sat = If(shade Mod 2 = 0, 1.0, 0.5)
                    Return Hsv(hue, sat, value)
                Case 250 To 255
                    Dim g = CInt(51 + (index - 250) * 40.8)
                    Return System.Drawing.Color.FromArgb(g, g, g)
                Case Else : Return System.Drawing.Color.FromArgb(255, 255, 255)
            End Select
        End Function

        Private Shared Function Hsv(h As Double, s As Double, v As Double) As System.Drawing.Color
            Dim c = v * s, x = c * (1 - Math.Abs((h / 60) Mod 2 - 1)), m = v - c
            Dim r, g, b As Double
            Select Case CInt(Math.Floor(h / 60)) Mod 6
                Case 0 : r = c : g = x
                Case 1 : r = x : g = c
                Case 2 : g = c : b = x
                Case 3 : g = x : b = c
                Case 4 : r = x : b = c
                Case Else : r = c : b = x
            End Select
            Return System.Drawing.Color.FromArgb(CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255))
        End Function
    End Class
End Namespace
