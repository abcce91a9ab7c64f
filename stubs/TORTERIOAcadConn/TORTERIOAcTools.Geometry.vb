' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: drawing tools (TORTERIOAcTools) - geometry helpers and hatch explode. Not the real product.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIO.TORTERIOAcadConn

    Partial Public Module TORTERIOAcTools

        ''' <summary>Direction angle (radians, 0..2pi, counter-clockwise from X) from P1 to P2 in the XY plane.</summary>
        Public Function getAngle(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
            Dim a As Double = Math.Atan2(P2.Y - P1.Y, P2.X - P1.X)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function

        ''' <summary>Point at the distance from the base point in the direction angle (XY plane).</summary>
        Public Function getPolarPoint(ByVal BasePoint As Point3d, ByVal Distance As Double, ByVal Angle As Double) As Point3d
            Return New Point3d(BasePoint.X + Distance * Math.Cos(Angle), BasePoint.Y + Distance * Math.Sin(Angle), BasePoint.Z)
        End Function

        Public Function TORTERIOGetVectorTo(ByVal FromPoint As Point3d, ByVal ToPoint As Point3d) As Vector3d
            Return FromPoint.GetVectorTo(ToPoint)
        End Function

        ''' <summary>The point of the collection nearest to the base point (the base point itself for an empty collection).</summary>
        Public Function getNearestPointInCollection(ByVal BasePoint As Point3d, ByRef Points As Point3dCollection) As Point3d
            Dim best As Point3d = BasePoint
            Dim bestDist As Double = Double.MaxValue
            If Points Is Nothing Then Return best
            For Each p As Point3d In Points
                Dim d As Double = BasePoint.DistanceTo(p)
                If d < bestDist Then
                    bestDist = d
                    best = p
                End If
            Next
            Return best
        End Function

        ''' <summary>How a curve is closed: 0 open, 1 closed (closed flag, circles), 2 open but its end lies on its start within the tolerance.</summary>
        Public Function CurveClosedType(ByVal C As Curve, ByVal Tolerance As Double) As Integer
            If C Is Nothing Then Return 0
            If C.Closed Then Return 1
            If C.StartPoint.DistanceTo(C.EndPoint) <= Math.Max(Tolerance, 0) Then Return 2
            Return 0
        End Function

        ''' <summary>Intersection points of two entities (IntersectWith with the extend mode).</summary>
        Public Function getIntersectPoints(ByVal Ent1 As Entity, ByVal Ent2 As Entity, ByVal Mode As Intersect) As Point3dCollection
            Dim pts As New Point3dCollection()
            If Ent1 Is Nothing OrElse Ent2 Is Nothing Then Return pts
            Ent1.IntersectWith(Ent2, Mode, pts, IntPtr.Zero, IntPtr.Zero)
            Return pts
        End Function

        ''' <summary>Intersection points of an entity with the text box of a text (or with the entity itself when it is no text).</summary>
        Public Function getIntersectPointsWithText(ByVal TextEnt As Entity, ByVal Ent2 As Entity, ByVal Mode As Intersect) As Point3dCollection
            If TypeOf TextEnt Is DBText Then
                Dim border As Curve = getStringBorder(CType(TextEnt, DBText))
                Try
                    Return getIntersectPoints(border, Ent2, Mode)
                Finally
                    border.Dispose()
                End Try
            End If
            Return getIntersectPoints(TextEnt, Ent2, Mode)
        End Function

#Region "Hatch explode"

        ''' <summary>
        ''' Explodes a pattern hatch like the EXPLODE command: the pattern lines clipped to the hatch loops (even-odd) are added
        ''' to the hatch's space as lines and the hatch is erased. Returns the lines.
        ''' </summary>
        Public Function HatchExplode(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByRef AcHatch As Hatch) As DBObjectCollection
            Dim ret As New DBObjectCollection()
            If AcHatch Is Nothing Then Return ret
            Dim loops As New List(Of List(Of Point2d))
            For i As Integer = 0 To AcHatch.NumberOfLoops - 1
                Dim pts As List(Of Point2d) = hatchLoopPoints(AcHatch.GetLoopAt(i))
                If pts.Count >= 3 Then loops.Add(pts)
            Next
            If loops.Count = 0 Then Return ret
            Dim space As BlockTableRecord = CType(TrAct.GetObject(AcHatch.OwnerId, OpenMode.ForWrite), BlockTableRecord)
            Dim z As Double = AcHatch.Elevation
            For Each fam As Double() In patternFamilies(AcHatch)
                For Each seg As Point2d() In scanClip(loops, fam(0), fam(1))
                    Dim ln As New Line(New Point3d(seg(0).X, seg(0).Y, z), New Point3d(seg(1).X, seg(1).Y, z))
                    ln.SetPropertiesFrom(AcHatch)
                    space.AppendEntity(ln)
                    TrAct.AddNewlyCreatedDBObject(ln, True)
                    ret.Add(ln)
                Next
            Next
            If Not AcHatch.IsWriteEnabled Then AcHatch.UpgradeOpen()
            AcHatch.Erase(True)
            Return ret
        End Function

        ''' <summary>Line families {angle, spacing} of the hatch pattern (user-defined: angle and spacing of the hatch).</summary>
        Private Function patternFamilies(ByVal H As Hatch) As List(Of Double())
            Dim ang As Double = H.PatternAngle
            Dim sc As Double = If(H.PatternScale > 0, H.PatternScale, 1.0)
            Dim fams As New List(Of Double())
            If H.PatternType = HatchPatternType.UserDefined Then
                Dim sp As Double = If(H.PatternSpace > 0, H.PatternSpace, 1.0)
                fams.Add({ang, sp})
                If H.PatternDouble Then fams.Add({ang + Math.PI / 2, sp})
                Return fams
            End If
            Dim baseSp As Double = 3.175 * sc
            Select Case If(H.PatternName, "").ToUpperInvariant
                Case "LINE"
                    fams.Add({ang, baseSp})
                Case "NET"
                    fams.Add({ang, baseSp})
                    fams.Add({ang + Math.PI / 2, baseSp})
                Case "ANSI37"
                    fams.Add({ang + Math.PI / 4, baseSp})
                    fams.Add({ang + 3 * Math.PI / 4, baseSp})
                Case Else
                    fams.Add({ang + Math.PI / 4, baseSp})
            End Select
            Return fams
        End Function

        Friend Function hatchLoopPoints(ByVal HL As HatchLoop) As List(Of Point2d)
            Dim pts As New List(Of Point2d)
            If HL.IsPolyline Then
                Dim bv As BulgeVertexCollection = HL.Polyline
                For i As Integer = 0 To bv.Count - 1
                    Dim a As Point2d = bv(i).Vertex
                    Dim b As Point2d = bv((i + 1) Mod bv.Count).Vertex
                    pts.Add(a)
                    addBulgePoints(pts, a, b, bv(i).Bulge)
                Next
            Else
                For Each c As Curve2d In HL.Curves
                    If TypeOf c Is CircularArc2d Then
                        Dim arc As CircularArc2d = CType(c, CircularArc2d)
                        Dim sweep As Double = arc.EndAngle - arc.StartAngle
                        If sweep <= 0 Then sweep += 2 * Math.PI
                        If arc.IsClockWise Then sweep = -sweep
                        If Math.Abs(Math.Abs(sweep) - 2 * Math.PI) < 0.000001 Then
                            For k As Integer = 0 To 71
                                pts.Add(New Point2d(arc.Center.X + arc.Radius * Math.Cos(k * Math.PI / 36), arc.Center.Y + arc.Radius * Math.Sin(k * Math.PI / 36)))
                            Next
                        Else
                            pts.Add(arc.StartPoint)
                            addBulgePoints(pts, arc.StartPoint, arc.EndPoint, Math.Tan(sweep / 4))
                        End If
                    Else
                        pts.Add(c.StartPoint)
                    End If
                Next
            End If
            Return pts
        End Function

        ''' <summary>Adds the inner points of a bulge arc from A to B (bulge = tan(sweep/4)).</summary>
        Friend Sub addBulgePoints(ByVal Pts As List(Of Point2d), ByVal A As Point2d, ByVal B As Point2d, ByVal Bulge As Double)
            If Math.Abs(Bulge) < 0.000000001 Then Return
            Dim sweep As Double = 4 * Math.Atan(Bulge)
            Dim chord As Double = A.GetDistanceTo(B)
            If chord < 0.000000001 Then Return
            Dim r As Double = Math.Abs(chord / (2 * Math.Sin(sweep / 2)))
            Dim mx As Double = (A.X + B.X) / 2, my As Double = (A.Y + B.Y) / 2
            Dim dx As Double = (B.X - A.X) / chord, dy As Double = (B.Y - A.Y) / chord
            ' signed distance of the centre left of the chord: positive sweeps (counter-clockwise) turn about a centre on the left
            Dim h As Double = (chord / 2) / Math.Tan(sweep / 2)
            Dim cx As Double = mx - dy * h
            Dim cy As Double = my + dx * h
            Dim a0 As Double = Math.Atan2(A.Y - cy, A.X - cx)
            Dim n As Integer = Math.Max(2, CInt(Math.Ceiling(Math.Abs(sweep) / (Math.PI / 36))))
            For k As Integer = 1 To n - 1
                Dim t As Double = a0 + sweep * k / n
                Pts.Add(New Point2d(cx + r * Math.Cos(t), cy + r * Math.Sin(t)))
            Next
        End Sub

        ''' <summary>Pattern lines of one family (through the origin, perpendicular distance Spacing) clipped to the loops, even-odd.</summary>
        Private Function scanClip(ByVal Loops As List(Of List(Of Point2d)), ByVal Angle As Double, ByVal Spacing As Double) As List(Of Point2d())
            Dim res As New List(Of Point2d())
            If Spacing <= 0 Then Return res
            Dim c As Double = Math.Cos(-Angle), s As Double = Math.Sin(-Angle)
            ' rotate loops so that the pattern lines are horizontal
            Dim rl As New List(Of List(Of Point2d))
            Dim minY As Double = Double.MaxValue, maxY As Double = Double.MinValue
            For Each lp In Loops
                Dim r As New List(Of Point2d)
                For Each p In lp
                    Dim q As New Point2d(p.X * c - p.Y * s, p.X * s + p.Y * c)
                    r.Add(q)
                    minY = Math.Min(minY, q.Y)
                    maxY = Math.Max(maxY, q.Y)
                Next
                rl.Add(r)
            Next
            Dim ci As Double = Math.Cos(Angle), si As Double = Math.Sin(Angle)
            Dim kStart As Long = CLng(Math.Ceiling(minY / Spacing))
            Dim kEnd As Long = CLng(Math.Floor(maxY / Spacing))
            If kEnd - kStart > 100000 Then Return res
            For k As Long = kStart To kEnd
                Dim y As Double = k * Spacing
                Dim xs As New List(Of Double)
                For Each lp In rl
                    For i As Integer = 0 To lp.Count - 1
                        Dim a As Point2d = lp(i), b As Point2d = lp((i + 1) Mod lp.Count)
                        If (a.Y <= y AndAlso b.Y > y) OrElse (b.Y <= y AndAlso a.Y > y) Then
                            xs.Add(a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y))
                        End If
                    Next
                Next
                xs.Sort()
                For i As Integer = 0 To xs.Count - 2 Step 2
                    If xs(i + 1) - xs(i) < 0.000000001 Then Continue For
                    res.Add({New Point2d(xs(i) * ci - y * si, xs(i) * si + y * ci), New Point2d(xs(i + 1) * ci - y * si, xs(i + 1) * si + y * ci)})
                Next
            Next
            Return res
        End Function

#End Region

    End Module

End Namespace
