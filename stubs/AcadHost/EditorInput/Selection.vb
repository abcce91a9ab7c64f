' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.EditorInput selection sets, filters and selection events. Not the real product.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly pIds As List(Of ObjectId)
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            pIds = ids.ToList()
        End Sub
        Public Shared Function FromObjectIds(ids() As ObjectId) As SelectionSet
            Return New SelectionSet(ids)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(pIds(index))
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pIds.Select(Function(i) New SelectedObject(i)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>DXF group filter: 0 type, 2 block name, 8 layer, 1 text, 62 colour, 410 layout, 1001 XData application; wildcards; -4 "&lt;OR" "&lt;AND" "&lt;NOT" "&lt;XOR" groups.</summary>
    Public Class SelectionFilter
        Private ReadOnly pValues() As TypedValue
        Public Sub New(value() As TypedValue)
            pValues = If(value, New TypedValue() {})
        End Sub
        Friend Function GetFilter() As TypedValue()
            Return CType(pValues.Clone(), TypedValue())
        End Function
    End Class

    Public Delegate Sub SelectionAddedEventHandler(sender As Object, e As SelectionAddedEventArgs)
    Public Delegate Sub SelectionRemovedEventHandler(sender As Object, e As SelectionRemovedEventArgs)

    Public Class SelectionAddedEventArgs
        Inherits EventArgs
        Public ReadOnly Property AddedObjects As SelectionSet
        Public ReadOnly Property Selection As SelectionSet
        Friend Sub New(added As SelectionSet, selection As SelectionSet)
            AddedObjects = added
            Me.Selection = selection
        End Sub
    End Class

    Public Class SelectionRemovedEventArgs
        Inherits EventArgs
        Public ReadOnly Property RemovedObjects As SelectionSet
        Public ReadOnly Property Selection As SelectionSet
        Friend Sub New(removed As SelectionSet, selection As SelectionSet)
            RemovedObjects = removed
            Me.Selection = selection
        End Sub
    End Class

    ''' <summary>Finding entities of the current space: filters, windows, picks.</summary>
    Friend Module SelectionEngine

        ''' <summary>AutoCAD wildcard match (wcmatch): * ? # @ . [..] [~..] ~ (negation), ` escape, "," alternatives; case-insensitive.</summary>
        Function WcMatch(value As String, pattern As String) As Boolean
            If pattern Is Nothing Then Return True
            value = If(value, "")
            For Each alt In SplitAlternatives(pattern)
                Dim neg As Boolean = alt.StartsWith("~")
                Dim p As String = If(neg, alt.Substring(1), alt)
                Dim hit As Boolean = Regex.IsMatch(value, "^" & ToRegex(p) & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If hit <> neg Then Return True
            Next
            Return False
        End Function

        Private Function SplitAlternatives(pattern As String) As List(Of String)
            Dim res As New List(Of String)
            Dim cur As New Text.StringBuilder
            Dim i As Integer = 0
            Do While i < pattern.Length
                Dim c As Char = pattern(i)
                If c = "`"c AndAlso i + 1 < pattern.Length Then
                    cur.Append(c).Append(pattern(i + 1)) : i += 2 : Continue Do
                End If
                If c = ","c Then
                    res.Add(cur.ToString()) : cur.Clear()
                Else
                    cur.Append(c)
                End If
                i += 1
            Loop
            res.Add(cur.ToString())
            Return res
        End Function

        Private Function ToRegex(p As String) As String
            Dim sb As New Text.StringBuilder
            Dim i As Integer = 0
            Do While i < p.Length
                Dim c As Char = p(i)
                Select Case c
                    Case "`"c
                        If i + 1 < p.Length Then sb.Append(Regex.Escape(p(i + 1).ToString())) : i += 1
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("[0-9]")
                    Case "@"c : sb.Append("[A-Za-z]")
                    Case "."c : sb.Append("[^A-Za-z0-9]")
                    Case "["c
                        Dim j As Integer = p.IndexOf("]"c, i + 1)
                        If j < 0 Then
                            sb.Append("\[")
                        Else
                            Dim inner As String = p.Substring(i + 1, j - i - 1)
                            Dim neg As Boolean = inner.StartsWith("~")
                            If neg Then inner = inner.Substring(1)
                            sb.Append("[").Append(If(neg, "^", "")).Append(inner.Replace("\", "\\").Replace("^", "\^")).Append("]")
                            i = j
                        End If
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            Loop
            Return sb.ToString()
        End Function

        Private Function XDataApps(ent As Entity) As IEnumerable(Of String)
            Dim rb As ResultBuffer = ent.XData
            If rb Is Nothing Then Return New String() {}
            Return rb.AsArray().Where(Function(tv) tv.TypeCode = 1001).Select(Function(tv) CStr(tv.Value)).ToList()
        End Function

        Private Function TestOne(ent As Entity, tv As TypedValue) As Boolean
            Dim pat As String = If(tv.Value Is Nothing, "", tv.Value.ToString())
            Select Case CInt(tv.TypeCode)
                Case 0 : Return WcMatch(Autodesk.AutoCAD.Runtime.RXClass.GetClass(ent.GetType()).DxfName, pat)
                Case 8 : Return WcMatch(ent.Layer, pat)
                Case 2
                    Dim br = TryCast(ent, BlockReference)
                    Return br IsNot Nothing AndAlso WcMatch(br.Name, pat)
                Case 1
                    If TypeOf ent Is DBText Then Return WcMatch(CType(ent, DBText).TextString, pat)
                    If TypeOf ent Is MText Then Return WcMatch(CType(ent, MText).Contents, pat)
                    Return False
                Case 62 : Return ent.ColorIndex = CInt(tv.Value)
                ' Every entity is tested against the fixed layout name "Model", whatever space it
                ' lies in. AutoCAD compares group 410 with the name of the layout that actually
                ' owns the entity, so a paper space entity fails a "Model" filter there but passes
                ' one in this stub.
                Case 410 : Return WcMatch("Model", pat)
                Case 1001 : Return XDataApps(ent).Any(Function(a) WcMatch(a, pat))
                ' Only the group codes handled above are tested here, and any other code throws
                ' InvalidInput. AutoCAD's selection filters also accept many other codes, such as
                ' 6 for linetype and 7 for text style.
                Case Else
                    Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "unsupported selection filter group " & CInt(tv.TypeCode))
            End Select
        End Function

        ''' <summary>Evaluates the filter items from index i until a closing "xxx>" marker; op is AND, OR, NOT or XOR.</summary>
        Private Function EvalGroup(ent As Entity, vals() As TypedValue, ByRef i As Integer, op As String) As Boolean
            Dim results As New List(Of Boolean)
            Do While i < vals.Length
                Dim tv As TypedValue = vals(i)
                i += 1
                If CInt(tv.TypeCode) = -4 Then
                    Dim s As String = CStr(tv.Value).Trim().ToUpperInvariant()
                    If s.StartsWith("<") Then
                        results.Add(EvalGroup(ent, vals, i, s.Substring(1)))
                        Continue Do
                    ElseIf s.EndsWith(">") Then
                        Exit Do
                    End If
                    Continue Do
                End If
                results.Add(TestOne(ent, tv))
            Loop
            ' These operators take any number of operands here. NOT is true when at least one
            ' operand fails, and XOR is true when exactly one operand passes. AutoCAD expects
            ' exactly one operand inside a NOT group and exactly two inside an XOR group.
            Select Case op
                Case "OR" : Return results.Any(Function(b) b)
                Case "NOT" : Return Not results.All(Function(b) b)
                Case "XOR" : Return results.Where(Function(b) b).Count() = 1
                Case Else : Return results.All(Function(b) b)
            End Select
        End Function

        Function Matches(ent As Entity, filter As SelectionFilter) As Boolean
            If filter Is Nothing Then Return True
            Dim vals() As TypedValue = filter.GetFilter()
            Dim i As Integer = 0
            Return EvalGroup(ent, vals, i, "AND")
        End Function

        Function Rect(p1 As Point3d, p2 As Point3d) As Point2d()
            Dim x0 = Math.Min(p1.X, p2.X), x1 = Math.Max(p1.X, p2.X), y0 = Math.Min(p1.Y, p2.Y), y1 = Math.Max(p1.Y, p2.Y)
            Return New Point2d() {New Point2d(x0, y0), New Point2d(x1, y0), New Point2d(x1, y1), New Point2d(x0, y1)}
        End Function

        Function Poly(pts As Point3dCollection) As Point2d()
            Return pts.ToArray().Select(Function(p) New Point2d(p.X, p.Y)).ToArray()
        End Function

        Private Function Inside(poly() As Point2d, x As Double, y As Double) As Boolean
            Dim c As Boolean = False
            Dim j As Integer = poly.Length - 1
            For i As Integer = 0 To poly.Length - 1
                If ((poly(i).Y > y) <> (poly(j).Y > y)) AndAlso (x < (poly(j).X - poly(i).X) * (y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X) Then c = Not c
                j = i
            Next
            Return c
        End Function

        Private Function Corners(ext As Extents3d) As Point2d()
            Return Rect(ext.MinPoint, ext.MaxPoint)
        End Function

        Private Function SegmentsCross(a As Point2d, b As Point2d, c As Point2d, d As Point2d) As Boolean
            Dim d1 = Cross(c, d, a), d2 = Cross(c, d, b), d3 = Cross(a, b, c), d4 = Cross(a, b, d)
            Return ((d1 > 0) <> (d2 > 0)) AndAlso ((d3 > 0) <> (d4 > 0))
        End Function

        Private Function Cross(o As Point2d, a As Point2d, b As Point2d) As Double
            Return (a.X - o.X) * (b.Y - o.Y) - (a.Y - o.Y) * (b.X - o.X)
        End Function

        ''' <summary>mode 1: entity lies inside the polygon; mode 2: inside or crossing its boundary.</summary>
        Private Function InRegion(ent As Entity, poly() As Point2d, mode As Integer) As Boolean
            Dim ext As Extents3d
            If Not ent.TryGetExtents(ext) Then Return False
            Dim cs() As Point2d = Corners(ext)
            If cs.All(Function(p) Inside(poly, p.X, p.Y)) Then Return True
            If mode <> 2 Then Return False
            ' crossing: the boundary meets the entity's geometry
            Dim cv = TryCast(ent, Curve)
            If cv IsNot Nothing Then
                Dim sp As Point3d = cv.StartPoint
                If Inside(poly, sp.X, sp.Y) Then Return True
                Using border As New Polyline()
                    For k As Integer = 0 To poly.Length - 1
                        border.AddVertexAt(k, poly(k), 0, 0, 0)
                    Next
                    border.Closed = True
                    Dim pts As New Point3dCollection()
                    cv.IntersectWith(border, Intersect.OnBothOperands, pts, IntPtr.Zero, IntPtr.Zero)
                    Return pts.Count > 0
                End Using
            End If
            ' other entities: their extents overlap the polygon
            If cs.Any(Function(p) Inside(poly, p.X, p.Y)) Then Return True
            If poly.Any(Function(p) p.X >= ext.MinPoint.X AndAlso p.X <= ext.MaxPoint.X AndAlso p.Y >= ext.MinPoint.Y AndAlso p.Y <= ext.MaxPoint.Y) Then Return True
            For k As Integer = 0 To poly.Length - 1
                For m As Integer = 0 To 3
                    If SegmentsCross(poly(k), poly((k + 1) Mod poly.Length), cs(m), cs((m + 1) Mod 4)) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>Entities of the current space: all (mode 0), inside (1) or crossing (2) the polygon, passing the filter.</summary>
        Function Collect(db As Database, filter As SelectionFilter, poly() As Point2d, mode As Integer) As List(Of ObjectId)
            Dim res As New List(Of ObjectId)
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim space = CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                For Each id As ObjectId In space
                    Dim ent = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If ent Is Nothing OrElse ent.IsErased Then Continue For
                    If mode <> 0 AndAlso Not InRegion(ent, poly, mode) Then Continue For
                    If Matches(ent, filter) Then res.Add(id)
                Next
                tr.Commit()
            End Using
            Return res
        End Function

        ''' <summary>Object id of a handle typed in hex, or Null.</summary>
        Function IdFromHandle(db As Database, text As String) As ObjectId
            Dim v As Long
            If Not Long.TryParse(text.Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, v) OrElse v <= 0 Then Return ObjectId.Null
            Dim id As ObjectId
            If db.TryGetObjectId(New Handle(v), id) AndAlso id.IsValid AndAlso Not id.IsErased Then Return id
            Return ObjectId.Null
        End Function

        Function TypeOfId(id As ObjectId) As Type
            Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
                Dim t As Type = tr.GetObject(id, OpenMode.ForRead).GetType()
                tr.Commit()
                Return t
            End Using
        End Function

        ''' <summary>One typed selection line; Nothing when it is not understood.</summary>
        Function FromInput(db As Database, text As String, filter As SelectionFilter, ed As Editor) As List(Of ObjectId)
            Dim t As String = text.Trim()
            Dim up As String = t.ToUpperInvariant()
            If up.Length = 0 Then Return New List(Of ObjectId)
            If up = "ALL" Then Return Collect(db, filter, Nothing, 0)
            If up = "P" Then Return ed.pPrevious.Where(Function(i) i.IsValid AndAlso Not i.IsErased AndAlso Matches(Ent(i), filter)).ToList()
            If up = "L" Then
                Dim all = Collect(db, Nothing, Nothing, 0)
                Dim res As New List(Of ObjectId)
                If all.Count > 0 AndAlso Matches(Ent(all.Last()), filter) Then res.Add(all.Last())
                Return res
            End If
            Dim parts() As String = t.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If (parts(0).ToUpperInvariant() = "W" OrElse parts(0).ToUpperInvariant() = "C") AndAlso parts.Length = 3 Then
                Dim p1, p2 As Point3d
                If Not Editor.TryParsePoint(parts(1), p1) OrElse Not Editor.TryParsePoint(parts(2), p2) Then Return Nothing
                Return Collect(db, filter, Rect(p1, p2), If(parts(0).ToUpperInvariant() = "W", 1, 2))
            End If
            Dim ids As New List(Of ObjectId)
            For Each h In t.Split(New Char() {" "c, ","c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                Dim id As ObjectId = IdFromHandle(db, h)
                If id.IsNull Then
                    ed.WriteMessage("*Invalid selection* (" & h & ")" & vbLf)
                ElseIf Not ids.Contains(id) AndAlso Matches(Ent(id), filter) Then
                    ids.Add(id)
                End If
            Next
            Return ids
        End Function

        Private Function Ent(id As ObjectId) As Entity
            Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
                Dim e = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                tr.Commit()
                Return e
            End Using
        End Function

        Private Function DistanceTo(ent As Entity, p As Point3d) As Double
            Dim cv = TryCast(ent, Curve)
            If cv IsNot Nothing Then
                Return New Point2d(p.X, p.Y).GetDistanceTo(New Point2d(cv.GetClosestPointTo(p, False).X, cv.GetClosestPointTo(p, False).Y))
            End If
            If TypeOf ent Is DBPoint Then
                Dim q As Point3d = CType(ent, DBPoint).Position
                Return New Point2d(p.X, p.Y).GetDistanceTo(New Point2d(q.X, q.Y))
            End If
            Dim ext As Extents3d = ent.GeometricExtents
            Dim dx As Double = Math.Max(0, Math.Max(ext.MinPoint.X - p.X, p.X - ext.MaxPoint.X))
            Dim dy As Double = Math.Max(0, Math.Max(ext.MinPoint.Y - p.Y, p.Y - ext.MaxPoint.Y))
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Private Function Nearest(tr As Transaction, ids As IEnumerable(Of ObjectId), p As Point3d) As ObjectId
            Dim best As ObjectId = ObjectId.Null
            Dim bestD As Double = Double.MaxValue
            For Each id In ids
                Dim e = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                If e Is Nothing OrElse e.IsErased OrElse TypeOf e Is AttributeDefinition Then Continue For
                Dim d As Double
                Try
                    d = DistanceTo(e, p)
                Catch
                    Continue For
                End Try
                If d <= bestD Then bestD = d : best = id
            Next
            Return best
        End Function

        ''' <summary>A handle, or a point: the nearest entity of the current space (the last drawn wins a tie).</summary>
        Function Pick(db As Database, text As String, ByRef picked As Point3d) As ObjectId
            Dim p As Point3d
            ' A typed point picks the nearest entity of the current space however far away it
            ' lies, and only a space with no entity at all gives Null. AutoCAD's pick only finds
            ' entities that fall within the pick box around the point.
            If Editor.TryParsePoint(text, p) Then
                picked = p
                Using tr As Transaction = db.TransactionManager.StartTransaction()
                    Dim space = CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                    Dim ids As New List(Of ObjectId)
                    For Each id As ObjectId In space : ids.Add(id) : Next
                    Dim best = Nearest(tr, ids, p)
                    tr.Commit()
                    Return best
                End Using
            End If
            Dim hid As ObjectId = IdFromHandle(db, text)
            If Not hid.IsNull Then
                Using tr As Transaction = db.TransactionManager.StartTransaction()
                    Dim e = TryCast(tr.GetObject(hid, OpenMode.ForRead), Entity)
                    If e Is Nothing Then hid = ObjectId.Null Else picked = PointOn(e)
                    tr.Commit()
                End Using
            End If
            Return hid
        End Function

        Private Function PointOn(e As Entity) As Point3d
            If TypeOf e Is Curve Then Return CType(e, Curve).StartPoint
            If TypeOf e Is DBPoint Then Return CType(e, DBPoint).Position
            If TypeOf e Is BlockReference Then Return CType(e, BlockReference).Position
            If TypeOf e Is DBText Then Return CType(e, DBText).Position
            Dim ext = e.GeometricExtents
            Return New Point3d((ext.MinPoint.X + ext.MaxPoint.X) / 2, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2, (ext.MinPoint.Z + ext.MaxPoint.Z) / 2)
        End Function

        ''' <summary>Nearest entity inside a picked block reference (point mapped into the definition); Null if it is no block reference.</summary>
        Function PickNested(db As Database, id As ObjectId, picked As Point3d, ByRef xf As Matrix3d) As ObjectId
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim br = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                Dim res As ObjectId = ObjectId.Null
                If br IsNot Nothing Then
                    xf = br.BlockTransform
                    Dim local As Point3d = picked.TransformBy(xf.Inverse())
                    Dim def = CType(tr.GetObject(br.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Dim ids As New List(Of ObjectId)
                    For Each i As ObjectId In def : ids.Add(i) : Next
                    res = Nearest(tr, ids, local)
                    ' Its attribute references lie in the drawing itself (world coordinates): the nearest one wins when it is closer.
                    Dim atts As New List(Of ObjectId)
                    For Each a As ObjectId In br.AttributeCollection : atts.Add(a) : Next
                    Dim att As ObjectId = Nearest(tr, atts, picked)
                    If Not att.IsNull AndAlso (res.IsNull OrElse DistanceTo(CType(tr.GetObject(att, OpenMode.ForRead), Entity), picked) <=
                            DistanceTo(CType(tr.GetObject(res, OpenMode.ForRead), Entity), local) * Math.Abs(br.ScaleFactors.X)) Then
                        res = att
                        xf = Matrix3d.Identity
                    End If
                End If
                tr.Commit()
                Return res
            End Using
        End Function
    End Module

End Namespace
