' Stand-in for the CAD host (AutoCAD .NET API): internal line/arc segment geometry behind curves and entities. Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A straight or circular segment from P0 to P1; B is the bulge (tan of a quarter of the signed sweep, 0 = line).</summary>
    Friend Structure Seg
        Public P0, P1 As Point3d
        Public B As Double
        Public Sub New(p0 As Point3d, p1 As Point3d, bulge As Double)
            Me.P0 = p0 : Me.P1 = p1 : B = bulge
        End Sub
        Public ReadOnly Property IsArc As Boolean
            Get
                Return Math.Abs(B) > 0.000000000001 AndAlso Chord > 0.000000000001
            End Get
        End Property
        Public ReadOnly Property Chord As Double
            Get
                Return Math.Sqrt((P1.X - P0.X) ^ 2 + (P1.Y - P0.Y) ^ 2)
            End Get
        End Property
        Public ReadOnly Property Sweep As Double
            Get
                Return 4 * Math.Atan(B)
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return Chord / (2 * Math.Abs(Math.Sin(Sweep / 2)))
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Dim d = Chord, h = B * d / 2
                Dim mx = (P0.X + P1.X) / 2, my = (P0.Y + P1.Y) / 2
                Dim lx = -(P1.Y - P0.Y) / d, ly = (P1.X - P0.X) / d
                Dim k = (d * d / 4 - h * h) / (2 * h)
                Return New Point3d(mx + lx * k, my + ly * k, P0.Z)
            End Get
        End Property
        Public ReadOnly Property StartAngle As Double
            Get
                Dim c = Center
                Return Math.Atan2(P0.Y - c.Y, P0.X - c.X)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                If IsArc Then Return Radius * Math.Abs(Sweep)
                Return P0.DistanceTo(P1)
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Dim z = P0.Z + t * (P1.Z - P0.Z)
            If Not IsArc Then Return New Point3d(P0.X + t * (P1.X - P0.X), P0.Y + t * (P1.Y - P0.Y), z)
            Dim c = Center, r = Radius, a = StartAngle + t * Sweep
            Return New Point3d(c.X + r * Math.Cos(a), c.Y + r * Math.Sin(a), z)
        End Function
        ''' <summary>First derivative by the fraction t.</summary>
        Public Function TangentAt(t As Double) As Vector3d
            If Not IsArc Then Return P0.GetVectorTo(P1)
            Dim r = Radius, a = StartAngle + t * Sweep, s = Sweep
            Return New Vector3d(-r * Math.Sin(a) * s, r * Math.Cos(a) * s, P1.Z - P0.Z)
        End Function
        ''' <summary>Fraction of the point's projection (unclamped for lines, angle based for arcs).</summary>
        Public Function FractionOf(p As Point3d) As Double
            If Not IsArc Then
                Dim dx = P1.X - P0.X, dy = P1.Y - P0.Y, dz = P1.Z - P0.Z
                Dim l2 = dx * dx + dy * dy + dz * dz
                If l2 = 0 Then Return 0
                Return ((p.X - P0.X) * dx + (p.Y - P0.Y) * dy + (p.Z - P0.Z) * dz) / l2
            End If
            Dim c = Center, a = Math.Atan2(p.Y - c.Y, p.X - c.X) - StartAngle, s = Sweep
            ' angle measured in the direction of the sweep, 0..2pi
            If s < 0 Then a = -a
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Dim f = a / Math.Abs(s)
            ' points beyond the end are nearer to the start when the rest of the circle is closer to it
            If f > 1 AndAlso (a - Math.Abs(s)) > (2 * Math.PI - a) Then f = -(2 * Math.PI - a) / Math.Abs(s)
            Return f
        End Function
        Public Function ClosestFraction(p As Point3d) As Double
            Return Math.Max(0, Math.Min(1, FractionOf(p)))
        End Function
        ''' <summary>Part of the segment between fractions t0 and t1.</summary>
        Public Function SubSeg(t0 As Double, t1 As Double) As Seg
            Return New Seg(PointAt(t0), PointAt(t1), If(IsArc, Math.Tan(Sweep * (t1 - t0) / 4), 0))
        End Function
        Public Function Reversed() As Seg
            Return New Seg(P1, P0, -B)
        End Function
        ''' <summary>Signed area contribution (shoelace of the chord plus the circular segment).</summary>
        Public ReadOnly Property AreaTerm As Double
            Get
                Dim a = (P0.X * P1.Y - P1.X * P0.Y) / 2
                If IsArc Then
                    Dim r = Radius, s = Sweep
                    a += Math.Sign(s) * r * r / 2 * (Math.Abs(s) - Math.Sin(Math.Abs(s)))
                End If
                Return a
            End Get
        End Property
        Public Sub AddToExtents(ByRef ext As Extents3d, ByRef has As Boolean)
            Dim pts As New List(Of Point3d) From {P0, P1}
            If IsArc Then
                Dim c = Center, r = Radius
                For k = 0 To 3
                    Dim q = New Point3d(c.X + r * Math.Cos(k * Math.PI / 2), c.Y + r * Math.Sin(k * Math.PI / 2), P0.Z)
                    Dim f = FractionOf(q)
                    If f >= 0 AndAlso f <= 1 Then pts.Add(q)
                Next
            End If
            For Each q In pts
                If has Then ext.AddPoint(q) Else ext = New Extents3d(q, q) : has = True
            Next
        End Sub
        ''' <summary>The segment moved sideways by d to the left of its direction (arcs keep their center).</summary>
        Public Function OffsetLeft(d As Double, ByRef ok As Boolean) As Seg
            ok = True
            If Not IsArc Then
                Dim l = Chord
                If l = 0 Then ok = False : Return Me
                Dim v = New Vector3d(-(P1.Y - P0.Y) / l * d, (P1.X - P0.X) / l * d, 0)
                Return New Seg(P0 + v, P1 + v, 0)
            End If
            Dim c = Center, r = Radius
            Dim nr = If(Sweep > 0, r - d, r + d)
            If nr <= 0.000000001 Then ok = False : Return Me
            Dim k = nr / r
            Return New Seg(New Point3d(c.X + (P0.X - c.X) * k, c.Y + (P0.Y - c.Y) * k, P0.Z),
                           New Point3d(c.X + (P1.X - c.X) * k, c.Y + (P1.Y - c.Y) * k, P1.Z), B)
        End Function

        ''' <summary>Intersection points of the carriers (line or full circle) of two segments, 2D, z from this segment.</summary>
        Public Function CarrierIntersections(o As Seg) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            If Not IsArc AndAlso Not o.IsArc Then
                Dim d1x = P1.X - P0.X, d1y = P1.Y - P0.Y, d2x = o.P1.X - o.P0.X, d2y = o.P1.Y - o.P0.Y
                Dim den = d1x * d2y - d1y * d2x
                If Math.Abs(den) < 0.000000000001 * (Chord * o.Chord + 0.000000000001) Then
                    ' parallel: collinear overlaps give the end points that lie on the other segment
                    For Each q In {P0, P1, o.P0, o.P1}
                        If Dist2dToLine(q, P0, P1) < 0.00000001 AndAlso Dist2dToLine(q, o.P0, o.P1) < 0.00000001 Then res.Add(q)
                    Next
                    Return res
                End If
                Dim t = ((o.P0.X - P0.X) * d2y - (o.P0.Y - P0.Y) * d2x) / den
                res.Add(New Point3d(P0.X + t * d1x, P0.Y + t * d1y, P0.Z + t * (P1.Z - P0.Z)))
                Return res
            End If
            If IsArc AndAlso o.IsArc Then Return CircleCircle(Center, Radius, o.Center, o.Radius, P0.Z)
            Dim ln = If(IsArc, o, Me), arc = If(IsArc, Me, o)
            Return LineCircle(ln.P0, ln.P1, arc.Center, arc.Radius, P0.Z)
        End Function

        Private Shared Function Dist2dToLine(q As Point3d, a As Point3d, b As Point3d) As Double
            Dim dx = b.X - a.X, dy = b.Y - a.Y, l = Math.Sqrt(dx * dx + dy * dy)
            If l = 0 Then Return Math.Sqrt((q.X - a.X) ^ 2 + (q.Y - a.Y) ^ 2)
            Return Math.Abs((q.X - a.X) * dy - (q.Y - a.Y) * dx) / l
        End Function

        Friend Shared Function LineCircle(a As Point3d, b As Point3d, c As Point3d, r As Double, z As Double) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            Dim dx = b.X - a.X, dy = b.Y - a.Y, fx = a.X - c.X, fy = a.Y - c.Y
            Dim qa = dx * dx + dy * dy, qb = 2 * (fx * dx + fy * dy), qc = fx * fx + fy * fy - r * r
            If qa = 0 Then Return res
            Dim disc = qb * qb - 4 * qa * qc
            If disc < -0.000000001 * qa Then Return res
            disc = Math.Sqrt(Math.Max(0, disc))
            For Each t In If(disc = 0, {-qb / (2 * qa)}, {(-qb - disc) / (2 * qa), (-qb + disc) / (2 * qa)})
                res.Add(New Point3d(a.X + t * dx, a.Y + t * dy, z))
            Next
            Return res
        End Function

        Friend Shared Function CircleCircle(c1 As Point3d, r1 As Double, c2 As Point3d, r2 As Double, z As Double) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            Dim dx = c2.X - c1.X, dy = c2.Y - c1.Y, d = Math.Sqrt(dx * dx + dy * dy)
            If d = 0 OrElse d > r1 + r2 + 0.000000001 OrElse d < Math.Abs(r1 - r2) - 0.000000001 Then Return res
            Dim a = (r1 * r1 - r2 * r2 + d * d) / (2 * d), h = Math.Sqrt(Math.Max(0, r1 * r1 - a * a))
            Dim mx = c1.X + a * dx / d, my = c1.Y + a * dy / d
            res.Add(New Point3d(mx + h * dy / d, my - h * dx / d, z))
            If h > 0.000000001 Then res.Add(New Point3d(mx - h * dy / d, my + h * dx / d, z))
            Return res
        End Function
    End Structure

    Friend Module SegTools
        Friend Const Eps As Double = 0.000000001

        ''' <summary>Intersections of two segment chains. extendA/extendB let the open ends of a chain run on.</summary>
        Friend Function ChainIntersections(a As List(Of Seg), aClosed As Boolean, extendA As Boolean,
                                           b As List(Of Seg), bClosed As Boolean, extendB As Boolean) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            For i = 0 To a.Count - 1
                For j = 0 To b.Count - 1
                    For Each p In a(i).CarrierIntersections(b(j))
                        If Not OnChainSeg(a, i, aClosed, extendA, p) OrElse Not OnChainSeg(b, j, bClosed, extendB, p) Then Continue For
                        If Not res.Any(Function(q) Math.Abs(q.X - p.X) < 0.000001 AndAlso Math.Abs(q.Y - p.Y) < 0.000001) Then res.Add(p)
                    Next
                Next
            Next
            Return res
        End Function

        Private Function OnChainSeg(c As List(Of Seg), i As Integer, closed As Boolean, extend As Boolean, p As Point3d) As Boolean
            Dim s = c(i), f = s.FractionOf(p)
            Dim tol = Eps * 1000 / Math.Max(s.Length, Eps)
            If f >= -tol AndAlso f <= 1 + tol Then Return True
            If Not extend OrElse closed Then Return False
            If s.IsArc Then Return True ' an arc runs on as its full circle
            Return (i = 0 AndAlso f < 0) OrElse (i = c.Count - 1 AndAlso f > 1)
        End Function

        ''' <summary>OFFSETGAPTYPE of the session: 0 extend the segments, 1 fillet (arcs), 2 chamfer (lines).</summary>
        Private Function GapType() As Integer
            Try
                Return CInt(AcadHost.SystemVariables.GetValue("OFFSETGAPTYPE"))
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return 0 ' the session has no such variable: the default
            End Try
        End Function

        ''' <summary>Offsets a chain of segments to the left by d. Neighbours are joined at the intersection of their
        ''' carriers; at outside corners OFFSETGAPTYPE 1/2 fills the gap with an arc / a chamfer line instead.</summary>
        Friend Function OffsetChain(segs As List(Of Seg), closed As Boolean, d As Double) As List(Of Seg)
            Dim off As New List(Of Seg), orig As New List(Of Seg)
            For Each s In segs
                Dim ok As Boolean
                Dim o = s.OffsetLeft(d, ok)
                If ok Then off.Add(o) : orig.Add(s)
            Next
            Dim n = off.Count
            If n < 2 Then Return off
            Dim gap = GapType()
            Dim joined As New List(Of Seg)(off)
            Dim fill(n - 1) As List(Of Seg)
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                Dim k = (i + 1) Mod n
                Dim s1 = joined(i), s2 = joined(k)
                If s1.P1.DistanceTo(s2.P0) < Eps Then Continue For
                Dim t1 = orig(i).TangentAt(1), t2 = orig(k).TangentAt(0)
                Dim turn = t1.X * t2.Y - t1.Y * t2.X
                If gap <> 0 AndAlso turn * d < 0 AndAlso orig(i).P1.DistanceTo(orig(k).P0) < Eps Then
                    ' outside corner: arc about the original vertex, or a chamfer line touching that arc in its middle
                    Dim c = orig(i).P1
                    Dim a0 = Math.Atan2(s1.P1.Y - c.Y, s1.P1.X - c.X), a1 = Math.Atan2(s2.P0.Y - c.Y, s2.P0.X - c.X)
                    Dim sw = SignedSweep(a0, a1, If(d > 0, -1, 1))
                    If gap = 1 Then
                        fill(i) = New List(Of Seg) From {New Seg(s1.P1, s2.P0, Math.Tan(sw / 4))}
                    Else
                        Dim ext = Math.Abs(d) * Math.Tan(Math.Abs(sw) / 4)
                        Dim u1 = t1 / t1.Length, u2 = t2 / t2.Length
                        Dim q1 = s1.P1 + u1 * ext, q2 = s2.P0 - u2 * ext
                        fill(i) = New List(Of Seg) From {New Seg(s1.P1, q1, 0), New Seg(q1, q2, 0), New Seg(q2, s2.P0, 0)}
                    End If
                    Continue For
                End If
                Dim cands = s1.CarrierIntersections(s2)
                If cands.Count = 0 Then Continue For
                Dim best = cands.OrderBy(Function(q) q.DistanceTo(s1.P1) + q.DistanceTo(s2.P0)).First
                joined(i) = WithEnd(s1, best)
                joined(k) = WithStart(s2, best)
            Next
            ' gaps that could not be closed are bridged by straight pieces
            Dim res As New List(Of Seg)
            For i = 0 To n - 1
                res.Add(joined(i))
                If fill(i) IsNot Nothing Then
                    res.AddRange(fill(i).Where(Function(x) x.P0.DistanceTo(x.P1) > Eps))
                ElseIf i < n - 1 OrElse closed Then
                    Dim nx = joined((i + 1) Mod n)
                    If joined(i).P1.DistanceTo(nx.P0) > Eps Then res.Add(New Seg(joined(i).P1, nx.P0, 0))
                End If
            Next
            ' straight pieces that continue each other in the same direction become one
            Dim merged As New List(Of Seg)
            For Each x In res
                If merged.Count > 0 Then
                    Dim p = merged(merged.Count - 1)
                    If Not p.IsArc AndAlso Not x.IsArc Then
                        Dim v1 = p.P0.GetVectorTo(p.P1), v2 = x.P0.GetVectorTo(x.P1)
                        If Math.Abs(v1.X * v2.Y - v1.Y * v2.X) < Eps * v1.Length * v2.Length AndAlso v1.X * v2.X + v1.Y * v2.Y > 0 Then
                            merged(merged.Count - 1) = New Seg(p.P0, x.P1, 0)
                            Continue For
                        End If
                    End If
                End If
                merged.Add(x)
            Next
            If closed AndAlso merged.Count > 2 Then
                Dim p = merged(merged.Count - 1), f = merged(0)
                If Not p.IsArc AndAlso Not f.IsArc AndAlso p.P1.DistanceTo(f.P0) < Eps Then
                    Dim v1 = p.P0.GetVectorTo(p.P1), v2 = f.P0.GetVectorTo(f.P1)
                    If Math.Abs(v1.X * v2.Y - v1.Y * v2.X) < Eps * v1.Length * v2.Length AndAlso v1.X * v2.X + v1.Y * v2.Y > 0 Then
                        merged(0) = New Seg(p.P0, f.P1, 0)
                        merged.RemoveAt(merged.Count - 1)
                    End If
                End If
            End If
            Return merged
        End Function

        Private Function WithEnd(s As Seg, p As Point3d) As Seg
            If Not s.IsArc Then Return New Seg(s.P0, p, 0)
            Dim c = s.Center, sw = s.Sweep
            Dim a0 = Math.Atan2(s.P0.Y - c.Y, s.P0.X - c.X), a1 = Math.Atan2(p.Y - c.Y, p.X - c.X)
            Return New Seg(s.P0, p, Math.Tan(SignedSweep(a0, a1, sw) / 4))
        End Function
        Private Function WithStart(s As Seg, p As Point3d) As Seg
            If Not s.IsArc Then Return New Seg(p, s.P1, 0)
            Dim c = s.Center, sw = s.Sweep
            Dim a0 = Math.Atan2(p.Y - c.Y, p.X - c.X), a1 = Math.Atan2(s.P1.Y - c.Y, s.P1.X - c.X)
            Return New Seg(p, s.P1, Math.Tan(SignedSweep(a0, a1, sw) / 4))
        End Function
        ''' <summary>Sweep from angle a0 to a1 in the turning sense of sw.</summary>
        Friend Function SignedSweep(a0 As Double, a1 As Double, sw As Double) As Double
            Dim d = a1 - a0
            If sw > 0 Then
                While d <= 0 : d += 2 * Math.PI : End While
                While d > 2 * Math.PI : d -= 2 * Math.PI : End While
            Else
                While d >= 0 : d -= 2 * Math.PI : End While
                While d < -2 * Math.PI : d += 2 * Math.PI : End While
            End If
            Return d
        End Function

        Friend Function Extents(segs As IEnumerable(Of Seg)) As Extents3d
            Dim ext As Extents3d, has As Boolean
            For Each s In segs : s.AddToExtents(ext, has) : Next
            If Not has Then Throw AcErr("InvalidExtents")
            Return ext
        End Function
    End Module
End Namespace
