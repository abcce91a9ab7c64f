' Stand-in for the maker's library TORTERIO.TORTERIOAcadFollowLine (follow connected lines into one polyline). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIO

    Public Module TORTERIOAcadFollowLine

        ' One piece of a chain: from P0 to P1, straight (Bulge 0) or an arc (bulge = tan(sweep/4), > 0 counter-clockwise).
        Private Structure Seg
            Public P0 As Point2d
            Public P1 As Point2d
            Public Bulge As Double
            Public Function Reversed() As Seg
                Return New Seg With {.P0 = P1, .P1 = P0, .Bulge = -Bulge}
            End Function
            ' Unit tangent at P0 (AtEnd False) or at P1 (AtEnd True), in the direction of travel.
            Public Function Tangent(AtEnd As Boolean) As Vector2d
                Dim dx As Double = P1.X - P0.X, dy As Double = P1.Y - P0.Y
                Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
                If len = 0 Then Return New Vector2d(1, 0)
                Dim a As Double = 2 * Math.Atan(Bulge) * If(AtEnd, 1, -1)
                Return New Vector2d((dx * Math.Cos(a) - dy * Math.Sin(a)) / len, (dx * Math.Sin(a) + dy * Math.Cos(a)) / len)
            End Function
        End Structure

        Private Class Piece
            Public Id As ObjectId
            Public Segs As List(Of Seg)
        End Class

        ''' <summary>
        ''' Asks for a line, arc or polyline, follows the Lines/Arcs/Polylines of the same space that
        ''' join it end to end (ends closer than Tolerance) in both directions, taking at each
        ''' junction the piece that goes on straightest, and returns the chain as one Polyline
        ''' (bulges for the arcs, closed if the chain closes). With AppendToDrawing the polyline is
        ''' added to the picked object's space on its layer. Nothing if nothing usable was picked.
        ''' </summary>
        Public Function FollowLine(ByVal AcadDoc As Document, ByVal AppendToDrawing As Boolean, Optional ByVal Tolerance As Double = 0.001) As DBObject
            If AcadDoc Is Nothing Then Return Nothing
            If Tolerance <= 0 Then Tolerance = 0.000001
            Dim ed As Editor = AcadDoc.Editor
            Dim peo As New PromptEntityOptions(vbLf & "Linie, Bogen oder Polylinie wählen: ")
            peo.SetRejectMessage(vbLf & "Nur Linien, Bögen und Polylinien.")
            peo.AddAllowedClass(GetType(Line), True)
            peo.AddAllowedClass(GetType(Arc), True)
            peo.AddAllowedClass(GetType(Polyline), True)
            Dim per As PromptEntityResult = ed.GetEntity(peo)
            If per.Status <> PromptStatus.OK Then Return Nothing

            Using lk As DocumentLock = AcadDoc.LockDocument()
                Using tr As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Dim picked As Entity = TryCast(tr.GetObject(per.ObjectId, OpenMode.ForRead), Entity)
                    Dim start As List(Of Seg) = If(picked Is Nothing, Nothing, SegsOf(picked))
                    If start Is Nothing OrElse start.Count = 0 Then
                        ed.WriteMessage(vbLf & "Gewähltes Objekt ist keine Linie, kein Bogen und keine Polylinie.")
                        tr.Abort()
                        Return Nothing
                    End If

                    ' all other candidates of the same space
                    Dim pieces As New List(Of Piece)
                    Dim space As BlockTableRecord = CType(tr.GetObject(picked.OwnerId, OpenMode.ForRead), BlockTableRecord)
                    For Each id As ObjectId In space
                        If id = per.ObjectId Then Continue For
                        Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                        If ent Is Nothing OrElse ent.IsErased Then Continue For
                        Dim s As List(Of Seg) = SegsOf(ent)
                        If s IsNot Nothing AndAlso s.Count > 0 Then pieces.Add(New Piece With {.Id = id, .Segs = s})
                    Next

                    Dim chain As New List(Of Seg)(start)
                    Dim closed As Boolean = IsClosed(chain, Tolerance)
                    If Not closed Then
                        closed = Extend(chain, pieces, Tolerance)
                        If Not closed Then
                            chain = ReverseChain(chain)
                            closed = Extend(chain, pieces, Tolerance)
                            chain = ReverseChain(chain)
                        End If
                    End If

                    Dim pl As New Polyline()
                    pl.Layer = picked.Layer
                    Dim elev As Double = 0
                    If TypeOf picked Is Polyline Then
                        elev = CType(picked, Polyline).Elevation
                    ElseIf TypeOf picked Is Curve Then
                        elev = CType(picked, Curve).StartPoint.Z
                    End If
                    For i As Integer = 0 To chain.Count - 1
                        pl.AddVertexAt(i, chain(i).P0, chain(i).Bulge, 0, 0)
                    Next
                    If closed Then
                        pl.Closed = True
                    Else
                        pl.AddVertexAt(chain.Count, chain(chain.Count - 1).P1, 0, 0, 0)
                    End If
                    pl.Elevation = elev

                    If AppendToDrawing Then
                        space.UpgradeOpen()
                        space.AppendEntity(pl)
                        tr.AddNewlyCreatedDBObject(pl, True)
                    End If
                    tr.Commit()
                    Return pl
                End Using
            End Using
        End Function

        ' The segments of a Line, Arc or Polyline in WCS x/y; Nothing for other entities.
        Private Function SegsOf(ent As Entity) As List(Of Seg)
            Dim res As New List(Of Seg)
            If TypeOf ent Is Line Then
                Dim ln As Line = CType(ent, Line)
                res.Add(New Seg With {.P0 = To2d(ln.StartPoint), .P1 = To2d(ln.EndPoint), .Bulge = 0})
            ElseIf TypeOf ent Is Arc Then
                Dim ar As Arc = CType(ent, Arc)
                Dim sweep As Double = ar.EndAngle - ar.StartAngle
                While sweep <= 0 : sweep += 2 * Math.PI : End While
                Dim b As Double = Math.Tan(sweep / 4)
                If ar.Normal.Z < 0 Then b = -b
                res.Add(New Seg With {.P0 = To2d(ar.StartPoint), .P1 = To2d(ar.EndPoint), .Bulge = b})
            ElseIf TypeOf ent Is Polyline Then
                Dim pl As Polyline = CType(ent, Polyline)
                Dim n As Integer = pl.NumberOfVertices
                Dim last As Integer = If(pl.Closed, n - 1, n - 2)
                For i As Integer = 0 To last
                    Dim p0 As Point2d = pl.GetPoint2dAt(i)
                    Dim p1 As Point2d = pl.GetPoint2dAt((i + 1) Mod n)
                    If p0.GetDistanceTo(p1) > 0 Then res.Add(New Seg With {.P0 = p0, .P1 = p1, .Bulge = pl.GetBulgeAt(i)})
                Next
            Else
                Return Nothing
            End If
            Return res
        End Function

        Private Function To2d(p As Point3d) As Point2d
            Return New Point2d(p.X, p.Y)
        End Function

        Private Function IsClosed(chain As List(Of Seg), tol As Double) As Boolean
            Return chain.Count > 1 AndAlso chain(chain.Count - 1).P1.GetDistanceTo(chain(0).P0) <= tol
        End Function

        Private Function ReverseChain(chain As List(Of Seg)) As List(Of Seg)
            Dim r As New List(Of Seg)(chain.Count)
            For i As Integer = chain.Count - 1 To 0 Step -1
                r.Add(chain(i).Reversed())
            Next
            Return r
        End Function

        ' Appends joining pieces at the chain's end until none joins; True if the chain closed.
        Private Function Extend(chain As List(Of Seg), pieces As List(Of Piece), tol As Double) As Boolean
            Do
                Dim endPt As Point2d = chain(chain.Count - 1).P1
                Dim endDir As Vector2d = chain(chain.Count - 1).Tangent(True)
                Dim best As Piece = Nothing
                Dim bestSegs As List(Of Seg) = Nothing
                Dim bestAngle As Double = Double.MaxValue
                For Each pc As Piece In pieces
                    Dim cand As List(Of Seg) = Nothing
                    If pc.Segs(0).P0.GetDistanceTo(endPt) <= tol Then
                        cand = pc.Segs
                    ElseIf pc.Segs(pc.Segs.Count - 1).P1.GetDistanceTo(endPt) <= tol Then
                        cand = ReverseChain(pc.Segs)
                    End If
                    If cand Is Nothing Then Continue For
                    Dim nd As Vector2d = cand(0).Tangent(False)
                    Dim ang As Double = Math.Abs(Math.Atan2(endDir.X * nd.Y - endDir.Y * nd.X, endDir.X * nd.X + endDir.Y * nd.Y))
                    If ang < bestAngle Then
                        bestAngle = ang : best = pc : bestSegs = cand
                    End If
                Next
                If best Is Nothing Then Return False
                pieces.Remove(best)
                ' the first point snaps onto the chain's end so the chain stays continuous
                Dim first As Seg = bestSegs(0)
                first.P0 = endPt
                chain.Add(first)
                For i As Integer = 1 To bestSegs.Count - 1
                    chain.Add(bestSegs(i))
                Next
                If IsClosed(chain, tol) Then Return True
            Loop
        End Function

    End Module

End Namespace
