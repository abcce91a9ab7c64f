' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.Geometry (points, vectors, matrices, collections). Not the real product.
Namespace Autodesk.AutoCAD.Geometry

    Partial Public Class Tolerance
        Public ReadOnly Property EqualPoint As Double
        Public ReadOnly Property EqualVector As Double
        Public Sub New(equalVector As Double, equalPoint As Double)
            Me.EqualVector = equalVector : Me.EqualPoint = equalPoint
        End Sub
        Public Shared ReadOnly Property [Global] As Tolerance = New Tolerance(0.000000000001, 0.0000000001)
    End Class

    Partial Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Sub New(xy As Double())
            Me.X = xy(0) : Me.Y = xy(1)
        End Sub
        Public Shared ReadOnly Property Origin As Point2d = New Point2d(0, 0)
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2)
        End Function
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p.X - X, p.Y - Y)
        End Function
        Public Function Add(v As Vector2d) As Point2d
            Return New Point2d(X + v.X, Y + v.Y)
        End Function
        Public Function IsEqualTo(p As Point2d, Optional tol As Tolerance = Nothing) As Boolean
            Return GetDistanceTo(p) <= If(tol, Tolerance.Global).EqualPoint
        End Function
        Public Function ToArray() As Double()
            Return {X, Y}
        End Function
        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point2d, q As Point2d) As Vector2d
            Return q.GetVectorTo(p)
        End Operator
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Y.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    Partial Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>Angle to the X axis, 0..2pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a = Math.Atan2(Y, X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        Public Function GetNormal() As Vector2d
            Dim l = Length
            Return If(l = 0, Me, New Vector2d(X / l, Y / l))
        End Function
    End Structure

    Partial Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(xyz As Double())
            Me.X = xyz(0) : Me.Y = xyz(1) : Me.Z = If(xyz.Length > 2, xyz(2), 0)
        End Sub
        Public Shared ReadOnly Property Origin As Point3d = New Point3d(0, 0, 0)
        Default Public ReadOnly Property Item(i As Integer) As Double
            Get
                Return If(i = 0, X, If(i = 1, Y, Z))
            End Get
        End Property
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2 + (p.Z - Z) ^ 2)
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return New Point3d(X + v.X, Y + v.Y, Z + v.Z)
        End Function
        Public Function Subtract(v As Vector3d) As Point3d
            Return New Point3d(X - v.X, Y - v.Y, Z - v.Z)
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function
        Public Function IsEqualTo(p As Point3d, Optional tol As Tolerance = Nothing) As Boolean
            Return DistanceTo(p) <= If(tol, Tolerance.Global).EqualPoint
        End Function
        Public Function ToArray() As Double()
            Return {X, Y, Z}
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return p.Subtract(v)
        End Operator
        Public Shared Operator -(p As Point3d, q As Point3d) As Vector3d
            Return q.GetVectorTo(p)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Dim c = Globalization.CultureInfo.InvariantCulture
            Return "(" & X.ToString(c) & "," & Y.ToString(c) & "," & Z.ToString(c) & ")"
        End Function
    End Structure

    Partial Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As Vector3d = New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As Vector3d = New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As Vector3d = New Vector3d(0, 0, 1)
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l = Length
            Return If(l = 0, Me, New Vector3d(X / l, Y / l, Z / l))
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Public Function MultiplyBy(f As Double) As Vector3d
            Return New Vector3d(X * f, Y * f, Z * f)
        End Function
        Public Function DivideBy(f As Double) As Vector3d
            Return New Vector3d(X / f, Y / f, Z / f)
        End Function
        Public Function Negate() As Vector3d
            Return New Vector3d(-X, -Y, -Z)
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(New Point3d(X, Y, Z)).GetAsVector - m.Apply(Point3d.Origin).GetAsVector
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate
        End Operator
        Public Shared Operator *(a As Vector3d, f As Double) As Vector3d
            Return a.MultiplyBy(f)
        End Operator
        Public Shared Operator *(f As Double, a As Vector3d) As Vector3d
            Return a.MultiplyBy(f)
        End Operator
        Public Shared Operator /(a As Vector3d, f As Double) As Vector3d
            Return a.MultiplyBy(1 / f)
        End Operator
    End Structure

    Partial Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(s As Double)
            X = s : Y = s : Z = s
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Operator *(s As Scale3d, f As Double) As Scale3d
            Return New Scale3d(s.X * f, s.Y * f, s.Z * f)
        End Operator
        Public Shared Operator *(f As Double, s As Scale3d) As Scale3d
            Return New Scale3d(s.X * f, s.Y * f, s.Z * f)
        End Operator
    End Structure

    ''' <summary>4x4 affine matrix, row-major, applied to column vectors.</summary>
    Partial Public Structure Matrix3d
        Private ReadOnly m As Double()
        Public Sub New(values As Double())
            m = CType(values.Clone, Double())
        End Sub
        Private ReadOnly Property V As Double()
            Get
                Return If(m, New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                Return V(row * 4 + col)
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Public Function ToArray() As Double()
            Return CType(V.Clone, Double())
        End Function
        Friend Function Apply(p As Point3d) As Point3d
            Dim a = V
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function
        Public Shared Function Scaling(factor As Double, center As Point3d) As Matrix3d
            Dim f = factor
            Return New Matrix3d(New Double() {f, 0, 0, center.X * (1 - f), 0, f, 0, center.Y * (1 - f), 0, 0, f, center.Z * (1 - f), 0, 0, 0, 1})
        End Function
        ''' <summary>Rotation by angle (radians, right hand) about axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u = axis.GetNormal, c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim r = New Double() {
                t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                0, 0, 0, 1}
            Return Displacement(center.GetAsVector) * New Matrix3d(r) * Displacement(center.GetAsVector.Negate)
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x = a.V, y = b.V, r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        r(i * 4 + j) += x(i * 4 + k) * y(k * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        ''' <summary>Inverse of the affine matrix.</summary>
        Public Function Inverse() As Matrix3d
            Dim a = V
            Dim det = a(0) * (a(5) * a(10) - a(6) * a(9)) - a(1) * (a(4) * a(10) - a(6) * a(8)) + a(2) * (a(4) * a(9) - a(5) * a(8))
            If det = 0 Then Throw New InvalidOperationException("Matrix is singular")
            Dim r(15) As Double
            r(0) = (a(5) * a(10) - a(6) * a(9)) / det : r(1) = (a(2) * a(9) - a(1) * a(10)) / det : r(2) = (a(1) * a(6) - a(2) * a(5)) / det
            r(4) = (a(6) * a(8) - a(4) * a(10)) / det : r(5) = (a(0) * a(10) - a(2) * a(8)) / det : r(6) = (a(2) * a(4) - a(0) * a(6)) / det
            r(8) = (a(4) * a(9) - a(5) * a(8)) / det : r(9) = (a(1) * a(8) - a(0) * a(9)) / det : r(10) = (a(0) * a(5) - a(1) * a(4)) / det
            r(3) = -(r(0) * a(3) + r(1) * a(7) + r(2) * a(11))
            r(7) = -(r(4) * a(3) + r(5) * a(7) + r(6) * a(11))
            r(11) = -(r(8) * a(3) + r(9) * a(7) + r(10) * a(11))
            r(15) = 1
            Return New Matrix3d(r)
        End Function
        ''' <summary>Uniform scale factor of the matrix (length scale of the X axis).</summary>
        Public Function GetScale() As Double
            Return New Vector3d(1, 0, 0).TransformBy(Me).Length
        End Function
    End Structure

    Partial Public Class Point3dCollection
        Inherits ObjectModel.Collection(Of Point3d)
        Implements IDisposable
        ''' <summary>Releases the points (the collection is empty afterwards).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(points As Point3d())
            For Each p In points : Add(p) : Next
        End Sub
        Public Function ToArray() As Point3d()
            Return Me.Items.ToArray
        End Function
    End Class

    Partial Public Class Point2dCollection
        Inherits ObjectModel.Collection(Of Point2d)
        Implements IDisposable
        ''' <summary>Releases the points (the collection is empty afterwards).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(points As Point2d())
            For Each p In points : Add(p) : Next
        End Sub
        Public Function ToArray() As Point2d()
            Return Me.Items.ToArray
        End Function
    End Class

    Partial Public Class DoubleCollection
        Inherits ObjectModel.Collection(Of Double)
        Public Sub New()
        End Sub
        Public Sub New(values As Double())
            For Each p In values : Add(p) : Next
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Partial Public Structure CoordinateSystem3d
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Xaxis As Vector3d
        Public ReadOnly Property Yaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis
        End Sub
    End Structure

    Partial Public MustInherit Class Curve2d
        Public MustOverride ReadOnly Property StartPoint As Point2d
        Public MustOverride ReadOnly Property EndPoint As Point2d
        ''' <summary>The curve as a line/arc segment at height z.</summary>
        Friend MustOverride Function ToSeg(z As Double) As Autodesk.AutoCAD.DatabaseServices.Seg
    End Class

    Partial Public Class LineSegment2d
        Inherits Curve2d
        Private ReadOnly _a, _b As Point2d
        Public Sub New(startPoint As Point2d, endPoint As Point2d)
            _a = startPoint : _b = endPoint
        End Sub
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return _a
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return _b
            End Get
        End Property
        Friend Overrides Function ToSeg(z As Double) As Autodesk.AutoCAD.DatabaseServices.Seg
            Return New Autodesk.AutoCAD.DatabaseServices.Seg(New Point3d(_a.X, _a.Y, z), New Point3d(_b.X, _b.Y, z), 0)
        End Function
    End Class

    Partial Public Class CircularArc2d
        Inherits Curve2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Public ReadOnly Property IsClockWise As Boolean
        ''' <summary>
        ''' refVec is ignored. The start and end angles are always measured from the X axis,
        ''' counterclockwise, or clockwise when isClockWise is set. AutoCAD measures them from
        ''' refVec, so any refVec other than the X axis gives different end points and a different
        ''' ToSeg result here.
        ''' </summary>
        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, refVec As Vector2d, isClockWise As Boolean)
            Me.Center = center : Me.Radius = radius : Me.StartAngle = startAngle : Me.EndAngle = endAngle : Me.IsClockWise = isClockWise
        End Sub
        Private Function At(a As Double) As Point2d
            Return New Point2d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a))
        End Function
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return At(If(IsClockWise, -StartAngle, StartAngle))
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return At(If(IsClockWise, -EndAngle, EndAngle))
            End Get
        End Property
        Friend Overrides Function ToSeg(z As Double) As Autodesk.AutoCAD.DatabaseServices.Seg
            Dim sweep = EndAngle - StartAngle
            If sweep <= 0 Then sweep += 2 * Math.PI
            If IsClockWise Then sweep = -sweep
            Dim a = StartPoint, b = EndPoint
            Return New Autodesk.AutoCAD.DatabaseServices.Seg(New Point3d(a.X, a.Y, z), New Point3d(b.X, b.Y, z), Math.Tan(sweep / 4))
        End Function
    End Class

    Partial Public Class Curve2dCollection
        Inherits ObjectModel.Collection(Of Curve2d)
        Public Sub New()
        End Sub
    End Class
End Namespace
