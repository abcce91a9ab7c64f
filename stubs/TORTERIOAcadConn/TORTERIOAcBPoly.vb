' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: boundary polyline around a point from line objects (TORTERIOAcBPoly). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcBPoly

        ''' <summary>
        ''' Planar graph of the selected line work: the segments split at all their intersections, nodes merged within the
        ''' tolerance, and for every node its outgoing edges sorted by angle.
        ''' </summary>
        Public Class BPolyData
            Friend Nodes As New List(Of Point2d)
            Friend Outgoing As New List(Of List(Of Integer))
            Friend Grid As New Dictionary(Of Tuple(Of Long, Long), Integer)
            Friend Elevation As Double = 0
            Friend Tolerance As Double = 0.000001

            Public ReadOnly Property isReady As Boolean
                Get
                    Return Nodes.Count >= 3 AndAlso Outgoing.Any(Function(o) o.Count >= 2)
                End Get
            End Property

            Public Sub myFinalize()
                Nodes.Clear()
                Outgoing.Clear()
                Grid.Clear()
            End Sub
        End Class

        ''' <summary>Centre, width and height of the current view (VIEWCTR, VIEWSIZE and the window proportions of SCREENSIZE).</summary>
        Friend Sub currentView(ByRef Center As Point3d, ByRef Width As Double, ByRef Height As Double)
            Center = CType(AcApp.GetSystemVariable("VIEWCTR"), Point3d)
            Height = CDbl(AcApp.GetSystemVariable("VIEWSIZE"))
            Dim scr As Point2d = CType(AcApp.GetSystemVariable("SCREENSIZE"), Point2d)
            Width = If(scr.Y > 0, Height * scr.X / scr.Y, Height)
        End Sub

        ''' <summary>Corners (lower left, lower right, upper right, upper left; WCS) of the current view of the document.</summary>
        Public Function getActiveViewPortCorners(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal ErrMsg As String) As Point3dCollection
            Try
                If AcApp.DocumentManager.MdiActiveDocument IsNot AcadDoc Then Throw New InvalidOperationException("Zeichnung ist nicht aktiv")
                Dim c As Point3d, w As Double, h As Double
                currentView(c, w, h)
                If w <= 0 OrElse h <= 0 Then Throw New InvalidOperationException("leere Ansicht")
                w /= 2
                h /= 2
                Dim ret As New Point3dCollection()
                ret.Add(New Point3d(c.X - w, c.Y - h, 0))
                ret.Add(New Point3d(c.X + w, c.Y - h, 0))
                ret.Add(New Point3d(c.X + w, c.Y + h, 0))
                ret.Add(New Point3d(c.X - w, c.Y + h, 0))
                Return ret
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2(ErrMsg, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>Ids of the objects of the DXF types on the layers crossing the view (all of the drawing without corners).</summary>
        Public Function getBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal Corners As Point3dCollection, ByVal DxfTypes As String, ByVal LayerFilter As String) As ObjectIdCollection
            Dim tv As New List(Of TypedValue)
            If Not String.IsNullOrEmpty(DxfTypes) AndAlso DxfTypes <> "*" Then tv.Add(New TypedValue(CInt(DxfCode.Start), DxfTypes))
            If Not String.IsNullOrEmpty(LayerFilter) AndAlso LayerFilter <> "*" Then tv.Add(New TypedValue(CInt(DxfCode.LayerName), LayerFilter))
            Dim filter As SelectionFilter = If(tv.Count > 0, New SelectionFilter(tv.ToArray), Nothing)
            Dim ed As Editor = AcadDoc.Editor
            Dim res As PromptSelectionResult
            If Corners IsNot Nothing AndAlso Corners.Count >= 3 Then
                Dim ucsInv As Matrix3d = ed.CurrentUserCoordinateSystem.Inverse
                Dim p1 As Point3d = Corners(0).TransformBy(ucsInv)
                Dim p2 As Point3d = Corners(2).TransformBy(ucsInv)
                res = If(filter Is Nothing, ed.SelectCrossingWindow(p1, p2), ed.SelectCrossingWindow(p1, p2, filter))
            Else
                res = If(filter Is Nothing, ed.SelectAll(), ed.SelectAll(filter))
            End If
            Dim ret As New ObjectIdCollection()
            If res.Status = PromptStatus.OK AndAlso res.Value IsNot Nothing Then
                For Each id As ObjectId In res.Value.GetObjectIds
                    ret.Add(id)
                Next
            End If
            Return ret
        End Function

        ''' <summary>Builds the planar graph from the lines and polylines of the selection.</summary>
        Public Function prepareBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal ObjIDs As ObjectIdCollection) As BPolyData
            Dim segs As New List(Of Point2d())
            Dim data As New BPolyData()
            Dim zSet As Boolean = False
            Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue, maxX As Double = Double.MinValue, maxY As Double = Double.MinValue
            For Each id As ObjectId In ObjIDs
                If id.IsErased Then Continue For
                Dim o As DBObject = TrAct.GetObject(id, OpenMode.ForRead)
                Dim pts As New List(Of Point2d)
                Dim closed As Boolean = False
                If TypeOf o Is Line Then
                    Dim ln As Line = CType(o, Line)
                    pts.Add(New Point2d(ln.StartPoint.X, ln.StartPoint.Y))
                    pts.Add(New Point2d(ln.EndPoint.X, ln.EndPoint.Y))
                    If Not zSet Then data.Elevation = ln.StartPoint.Z : zSet = True
                ElseIf TypeOf o Is Polyline Then
                    Dim pl As Polyline = CType(o, Polyline)
                    Dim n As Integer = pl.NumberOfVertices
                    closed = pl.Closed
                    Dim last As Integer = If(closed, n - 1, n - 2)
                    For i As Integer = 0 To n - 1
                        pts.Add(pl.GetPoint2dAt(i))
                        If i <= last Then TORTERIOAcTools.addBulgePoints(pts, pl.GetPoint2dAt(i), pl.GetPoint2dAt((i + 1) Mod n), pl.GetBulgeAt(i))
                    Next
                    If closed AndAlso n > 0 Then pts.Add(pl.GetPoint2dAt(0))
                    If Not zSet Then data.Elevation = pl.Elevation : zSet = True
                Else
                    Continue For
                End If
                For i As Integer = 0 To pts.Count - 2
                    If pts(i).GetDistanceTo(pts(i + 1)) > 0 Then segs.Add({pts(i), pts(i + 1)})
                Next
                For Each p In pts
                    minX = Math.Min(minX, p.X) : minY = Math.Min(minY, p.Y) : maxX = Math.Max(maxX, p.X) : maxY = Math.Max(maxY, p.Y)
                Next
            Next
            If segs.Count = 0 Then Return data
            data.Tolerance = Math.Max(0.000000001, 0.000000001 * Math.Max(maxX - minX, maxY - minY))

            ' split every segment at the points where others cross or touch it
            Dim cuts As New List(Of List(Of Double))
            For i As Integer = 0 To segs.Count - 1
                cuts.Add(New List(Of Double) From {0.0, 1.0})
            Next
            For i As Integer = 0 To segs.Count - 1
                Dim a As Point2d = segs(i)(0), b As Point2d = segs(i)(1)
                For j As Integer = i + 1 To segs.Count - 1
                    Dim c As Point2d = segs(j)(0), d As Point2d = segs(j)(1)
                    If Math.Max(a.X, b.X) < Math.Min(c.X, d.X) - data.Tolerance OrElse Math.Max(c.X, d.X) < Math.Min(a.X, b.X) - data.Tolerance OrElse
                       Math.Max(a.Y, b.Y) < Math.Min(c.Y, d.Y) - data.Tolerance OrElse Math.Max(c.Y, d.Y) < Math.Min(a.Y, b.Y) - data.Tolerance Then Continue For
                    Dim rx As Double = b.X - a.X, ry As Double = b.Y - a.Y
                    Dim sx As Double = d.X - c.X, sy As Double = d.Y - c.Y
                    Dim den As Double = rx * sy - ry * sx
                    If Math.Abs(den) > 0.000000000001 Then
                        Dim t As Double = ((c.X - a.X) * sy - (c.Y - a.Y) * sx) / den
                        Dim u As Double = ((c.X - a.X) * ry - (c.Y - a.Y) * rx) / den
                        Dim et As Double = data.Tolerance / Math.Sqrt(rx * rx + ry * ry)
                        Dim eu As Double = data.Tolerance / Math.Sqrt(sx * sx + sy * sy)
                        If t >= -et AndAlso t <= 1 + et AndAlso u >= -eu AndAlso u <= 1 + eu Then
                            cuts(i).Add(Math.Min(1, Math.Max(0, t)))
                            cuts(j).Add(Math.Min(1, Math.Max(0, u)))
                        End If
                    Else
                        ' collinear overlaps: the end points of each lying on the other split it
                        addCollinearCut(cuts(i), a, b, c, data.Tolerance)
                        addCollinearCut(cuts(i), a, b, d, data.Tolerance)
                        addCollinearCut(cuts(j), c, d, a, data.Tolerance)
                        addCollinearCut(cuts(j), c, d, b, data.Tolerance)
                    End If
                Next
            Next

            Dim edges As New HashSet(Of Long)
            For i As Integer = 0 To segs.Count - 1
                Dim a As Point2d = segs(i)(0), b As Point2d = segs(i)(1)
                Dim ts As List(Of Double) = cuts(i).Distinct.OrderBy(Function(x) x).ToList()
                Dim prevNode As Integer = -1
                For Each t As Double In ts
                    Dim node As Integer = nodeIndex(data, New Point2d(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t))
                    If prevNode >= 0 AndAlso prevNode <> node Then
                        Dim lo As Integer = Math.Min(prevNode, node), hi As Integer = Math.Max(prevNode, node)
                        If edges.Add(CLng(lo) * 100000000L + hi) Then
                            data.Outgoing(prevNode).Add(node)
                            data.Outgoing(node).Add(prevNode)
                        End If
                    End If
                    prevNode = node
                Next
            Next
            ' outgoing edges counter-clockwise by angle
            For n As Integer = 0 To data.Nodes.Count - 1
                Dim p As Point2d = data.Nodes(n)
                data.Outgoing(n) = data.Outgoing(n).OrderBy(Function(m) Math.Atan2(data.Nodes(m).Y - p.Y, data.Nodes(m).X - p.X)).ToList()
            Next
            Return data
        End Function

        Private Sub addCollinearCut(ByVal Cuts As List(Of Double), ByVal A As Point2d, ByVal B As Point2d, ByVal P As Point2d, ByVal Tol As Double)
            Dim dx As Double = B.X - A.X, dy As Double = B.Y - A.Y
            Dim len2 As Double = dx * dx + dy * dy
            If len2 = 0 Then Return
            Dim t As Double = ((P.X - A.X) * dx + (P.Y - A.Y) * dy) / len2
            If t <= 0 OrElse t >= 1 Then Return
            Dim qx As Double = A.X + dx * t, qy As Double = A.Y + dy * t
            If Math.Sqrt((qx - P.X) ^ 2 + (qy - P.Y) ^ 2) <= Tol * 10 Then Cuts.Add(t)
        End Sub

        Private Function nodeIndex(ByVal Data As BPolyData, ByVal P As Point2d) As Integer
            Dim snap As Double = Data.Tolerance * 10
            Dim kx As Long = CLng(Math.Floor(P.X / snap)), ky As Long = CLng(Math.Floor(P.Y / snap))
            For dx As Long = -1 To 1
                For dy As Long = -1 To 1
                    Dim found As Integer
                    If Data.Grid.TryGetValue(Tuple.Create(kx + dx, ky + dy), found) AndAlso Data.Nodes(found).GetDistanceTo(P) <= snap Then Return found
                Next
            Next
            Data.Nodes.Add(P)
            Data.Outgoing.Add(New List(Of Integer))
            Data.Grid(Tuple.Create(kx, ky)) = Data.Nodes.Count - 1
            Return Data.Nodes.Count - 1
        End Function

        ''' <summary>Asks for the point inside the area (returned in WCS); cancelling raises the error text.</summary>
        Public Function getInnerPoint(ByRef AcadDoc As Document, ByVal PromptText As String, ByVal ErrMsg As String) As Point3d
            Dim res As PromptPointResult = AcadDoc.Editor.GetPoint(New PromptPointOptions(vbLf & PromptText))
            If res.Status <> PromptStatus.OK Then Throw New System.Exception(ErrMsg)
            Return res.Value.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
        End Function

        ''' <summary>
        ''' The closed boundary around the point: the smallest bounded face of the graph that contains it, traced with the
        ''' interior on the left (islands are not considered). A closed Polyline not yet in the database, or Nothing.
        ''' </summary>
        Public Function findOutline(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal InnerPoint As Point3d, ByVal Data As BPolyData) As Curve
            If Data Is Nothing OrElse Not Data.isReady Then Return Nothing
            Dim p As New Point2d(InnerPoint.X, InnerPoint.Y)
            Dim visited As New HashSet(Of Long)
            Dim best As List(Of Integer) = Nothing
            Dim bestArea As Double = Double.MaxValue
            For u As Integer = 0 To Data.Nodes.Count - 1
                For Each v As Integer In Data.Outgoing(u)
                    If visited.Contains(CLng(u) * 100000000L + v) Then Continue For
                    Dim face As New List(Of Integer)
                    Dim a As Integer = u, b As Integer = v
                    Dim guard As Integer = 0
                    Do
                        visited.Add(CLng(a) * 100000000L + b)
                        face.Add(a)
                        ' next edge: at b, the outgoing edge just before the way back (b->a) in counter-clockwise order
                        Dim outs As List(Of Integer) = Data.Outgoing(b)
                        Dim k As Integer = outs.IndexOf(a)
                        Dim nxt As Integer = outs((k - 1 + outs.Count) Mod outs.Count)
                        a = b
                        b = nxt
                        guard += 1
                    Loop Until (a = u AndAlso b = v) OrElse guard > 4 * Data.Nodes.Count + 10
                    Dim area As Double = signedArea(Data, face)
                    If area > Data.Tolerance AndAlso area < bestArea AndAlso pointInFace(Data, face, p) Then
                        best = face
                        bestArea = area
                    End If
                Next
            Next
            If best Is Nothing Then Return Nothing
            ' remove spikes of dangling edges (a -> b -> a)
            Dim ring As New List(Of Integer)(best)
            Dim changed As Boolean = True
            While changed AndAlso ring.Count > 3
                changed = False
                For i As Integer = 0 To ring.Count - 1
                    If ring((i - 1 + ring.Count) Mod ring.Count) = ring((i + 1) Mod ring.Count) Then
                        ring.RemoveAt(i)
                        ring.RemoveAt(i Mod ring.Count)
                        changed = True
                        Exit For
                    End If
                Next
            End While
            Dim pl As New Polyline()
            Dim idx As Integer = 0
            For i As Integer = 0 To ring.Count - 1
                ' leave out points where the boundary runs straight on
                Dim prev As Point2d = Data.Nodes(ring((i - 1 + ring.Count) Mod ring.Count))
                Dim cur As Point2d = Data.Nodes(ring(i))
                Dim nx As Point2d = Data.Nodes(ring((i + 1) Mod ring.Count))
                Dim cross As Double = (cur.X - prev.X) * (nx.Y - cur.Y) - (cur.Y - prev.Y) * (nx.X - cur.X)
                Dim scale As Double = prev.GetDistanceTo(cur) * cur.GetDistanceTo(nx)
                If Math.Abs(cross) <= 0.000000001 * scale AndAlso ((cur.X - prev.X) * (nx.X - cur.X) + (cur.Y - prev.Y) * (nx.Y - cur.Y)) > 0 Then Continue For
                pl.AddVertexAt(idx, cur, 0, 0, 0)
                idx += 1
            Next
            pl.Closed = True
            pl.Elevation = Data.Elevation
            pl.SetDatabaseDefaults(AcadDoc.Database)
            Return pl
        End Function

        Private Function signedArea(ByVal Data As BPolyData, ByVal Face As List(Of Integer)) As Double
            Dim s As Double = 0
            For i As Integer = 0 To Face.Count - 1
                Dim a As Point2d = Data.Nodes(Face(i)), b As Point2d = Data.Nodes(Face((i + 1) Mod Face.Count))
                s += a.X * b.Y - b.X * a.Y
            Next
            Return s / 2
        End Function

        Private Function pointInFace(ByVal Data As BPolyData, ByVal Face As List(Of Integer), ByVal P As Point2d) As Boolean
            Dim inside As Boolean = False
            For i As Integer = 0 To Face.Count - 1
                Dim a As Point2d = Data.Nodes(Face(i)), b As Point2d = Data.Nodes(Face((i + 1) Mod Face.Count))
                If (a.Y > P.Y) <> (b.Y > P.Y) Then
                    Dim x As Double = a.X + (P.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y)
                    If P.X < x Then inside = Not inside
                End If
            Next
            Return inside
        End Function

    End Module

End Namespace
