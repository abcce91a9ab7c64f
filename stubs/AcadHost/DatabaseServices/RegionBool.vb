' Stand-in for the CAD host (AutoCAD .NET API): boolean operations of regions whose boundaries cross. Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Union / intersection / difference of two sets of loops (even-odd areas) by splitting every boundary segment at the
    ''' crossings with the other boundary, keeping the pieces that lie outside / inside the other area, and chaining the
    ''' kept pieces into loops again. Lines and arcs stay lines and arcs.
    ''' </summary>
    Friend Module RegionBool

        Private Function Oriented(loops As List(Of LoopRec)) As List(Of List(Of Seg))
            Dim res As New List(Of List(Of Seg))
            For Each l In loops
                If l.Segs.Count = 0 Then Continue For
                Dim depth = loops.Where(Function(o) o IsNot l AndAlso o.Segs.Count > 0 AndAlso LoopTools.Inside(l.Segs, o.Segs)).Count
                Dim ccw = LoopTools.SignedArea(l.Segs) > 0
                ' outer loops counter-clockwise, holes clockwise
                If ccw = (depth Mod 2 = 0) Then
                    res.Add(l.Segs)
                Else
                    res.Add(Enumerable.Reverse(l.Segs).Select(Function(s) s.Reversed).ToList)
                End If
            Next
            Return res
        End Function

        Private Function InArea(rings As List(Of List(Of Seg)), p As Point3d) As Boolean
            Return rings.Where(Function(r) LoopTools.Contains(r, p)).Count Mod 2 = 1
        End Function

        ''' <summary>Segments of the rings split at every crossing with the other rings.</summary>
        Private Function SplitAll(rings As List(Of List(Of Seg)), other As List(Of List(Of Seg))) As List(Of Seg)
            Dim res As New List(Of Seg)
            Dim otherSegs = other.SelectMany(Function(r) r).ToList
            For Each r In rings
                For Each s In r
                    Dim ts As New List(Of Double) From {0, 1}
                    For Each o In otherSegs
                        For Each p In s.CarrierIntersections(o)
                            Dim f = s.FractionOf(p), g = o.FractionOf(p)
                            If f > SegTools.Eps AndAlso f < 1 - SegTools.Eps AndAlso g > -SegTools.Eps AndAlso g < 1 + SegTools.Eps Then ts.Add(f)
                        Next
                    Next
                    ts = ts.Distinct.OrderBy(Function(t) t).ToList
                    For k = 0 To ts.Count - 2
                        If ts(k + 1) - ts(k) > SegTools.Eps Then res.Add(s.SubSeg(ts(k), ts(k + 1)))
                    Next
                Next
            Next
            Return res
        End Function

        ''' <summary>-1 / 0 / 1: the piece runs along the other boundary against / not / with its direction.</summary>
        Private Function Along(s As Seg, other As List(Of List(Of Seg))) As Integer
            Dim m = s.PointAt(0.5)
            For Each r In other
                For Each o In r
                    Dim f = o.ClosestFraction(m)
                    If o.PointAt(f).DistanceTo(New Point3d(m.X, m.Y, o.P0.Z)) < 0.000001 Then
                        Dim a = s.TangentAt(0.5), b = o.TangentAt(f)
                        Return If(a.X * b.X + a.Y * b.Y > 0, 1, -1)
                    End If
                Next
            Next
            Return 0
        End Function

        Friend Function Compute(a As List(Of LoopRec), b As List(Of LoopRec), op As BooleanOperationType) As List(Of LoopRec)
            Dim ra = Oriented(a), rb = Oriented(b)
            Dim kept As New List(Of Seg)
            For Each s In SplitAll(ra, rb)
                Dim al = Along(s, rb)
                If al <> 0 Then
                    ' shared boundary: kept once (from a) where the result has a boundary there
                    If (al = 1 AndAlso op <> BooleanOperationType.BoolSubtract) OrElse (al = -1 AndAlso op = BooleanOperationType.BoolSubtract) Then kept.Add(s)
                    Continue For
                End If
                Dim inside = InArea(rb, s.PointAt(0.5))
                If inside = (op = BooleanOperationType.BoolIntersect) Then kept.Add(s)
            Next
            For Each s In SplitAll(rb, ra)
                If Along(s, ra) <> 0 Then Continue For
                Dim inside = InArea(ra, s.PointAt(0.5))
                Select Case op
                    Case BooleanOperationType.BoolUnite : If Not inside Then kept.Add(s)
                    Case BooleanOperationType.BoolIntersect : If inside Then kept.Add(s)
                    Case BooleanOperationType.BoolSubtract : If inside Then kept.Add(s.Reversed)
                End Select
            Next
            Return Chain(kept)
        End Function

        ''' <summary>Chains pieces end to start into closed loops.</summary>
        Private Function Chain(pieces As List(Of Seg)) As List(Of LoopRec)
            Dim res As New List(Of LoopRec)
            Dim left As New List(Of Seg)(pieces)
            While left.Count > 0
                Dim ring As New List(Of Seg) From {left(0)}
                left.RemoveAt(0)
                Do
                    Dim tail = ring(ring.Count - 1).P1
                    If tail.DistanceTo(ring(0).P0) < 0.000001 AndAlso ring.Count > 1 Then Exit Do
                    Dim k = left.FindIndex(Function(s) s.P0.DistanceTo(tail) < 0.000001)
                    If k < 0 Then Exit Do
                    ring.Add(left(k)) : left.RemoveAt(k)
                Loop
                If ring(ring.Count - 1).P1.DistanceTo(ring(0).P0) < 0.000001 AndAlso Math.Abs(LoopTools.SignedArea(ring)) > SegTools.Eps Then
                    res.Add(New LoopRec With {.LoopType = HatchLoopTypes.External, .Segs = ring})
                End If
            End While
            Return res
        End Function
    End Module
End Namespace
