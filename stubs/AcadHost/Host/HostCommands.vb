' Stand-in for the CAD host (AutoCAD): the few built-in commands of the command line (drawing input, selection, listing, files). Not the real product.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace AcadHost

    ''' <summary>Host commands: LINE PLINE CIRCLE TEXT POINT INSERT LAYER SELECT LIST ERASE MOVE COPY SAVEAS OPEN NEW CLOSE QUIT REGEN REGENALL REDRAW.</summary>
    Friend Module HostCommands
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Sub Register(s As HostSession)
            s.AddBuiltin("LINE", AddressOf CmdLine)
            s.AddBuiltin("PLINE", AddressOf CmdPline)
            s.AddBuiltin("CIRCLE", AddressOf CmdCircle)
            s.AddBuiltin("TEXT", AddressOf CmdText)
            s.AddBuiltin("POINT", AddressOf CmdPoint)
            s.AddBuiltin("INSERT", AddressOf CmdInsert)
            s.AddBuiltin("LAYER", AddressOf CmdLayer)
            s.AddBuiltin("SELECT", AddressOf CmdSelect)
            s.AddBuiltin("LIST", AddressOf CmdList)
            s.AddBuiltin("ERASE", AddressOf CmdErase)
            s.AddBuiltin("MOVE", Sub(d) CmdMoveCopy(d, False))
            s.AddBuiltin("COPY", Sub(d) CmdMoveCopy(d, True))
            s.AddBuiltin("SAVEAS", AddressOf CmdSaveAs)
            s.AddBuiltin("OPEN", AddressOf CmdOpen, CommandFlags.Session)
            s.AddBuiltin("NEW", Sub(d) Core.Application.DocumentManager.Add(""), CommandFlags.Session)
            s.AddBuiltin("CLOSE", AddressOf CmdClose, CommandFlags.Session)
            s.AddBuiltin("QUIT", Sub(d) HostSession.Current.RequestQuit(), CommandFlags.Session)
            ' REGENALL and REDRAW run the same regeneration as REGEN in this stub. In AutoCAD,
            ' REDRAW only refreshes the display without regenerating, and REGENALL regenerates
            ' every viewport.
            s.AddBuiltin("REGEN", AddressOf CmdRegen)
            s.AddBuiltin("REGENALL", AddressOf CmdRegen)
            s.AddBuiltin("REDRAW", AddressOf CmdRegen)
        End Sub

        Private Function Need(doc As Document) As Boolean
            If doc Is Nothing Then HostSession.WriteOut("No drawing is open." & vbLf)
            Return doc IsNot Nothing
        End Function

        ''' <summary>Appends entities to the current space on the current layer.</summary>
        Private Function AddToSpace(doc As Document, ParamArray ents() As Entity) As ObjectId()
            Dim db As Database = doc.Database
            Dim ids As New List(Of ObjectId)
            Dim layer As String = CStr(SystemVariables.GetValue("CLAYER", doc))
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim space = CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                For Each e In ents
                    e.Layer = layer
                    ids.Add(space.AppendEntity(e))
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                tr.Commit()
            End Using
            Return ids.ToArray()
        End Function

        Private Sub Created(ids() As ObjectId)
            For Each id In ids
                HostSession.WriteOut(id.ObjectClass.DxfName & " " & id.Handle.ToString() & " created." & vbLf)
            Next
        End Sub

        Private Sub CmdLine(doc As Document)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim p1 = ed.GetPoint("Specify first point: ")
            If p1.Status <> PromptStatus.OK Then Return
            Dim p2 = ed.GetPoint(New PromptPointOptions("Specify next point: ") With {.BasePoint = p1.Value, .UseBasePoint = True})
            If p2.Status <> PromptStatus.OK Then Return
            ' Only one segment is drawn from the two points before the command ends. AutoCAD's
            ' LINE keeps asking for next points and chains segments until Enter.
            Created(AddToSpace(doc, New Line(p1.Value, p2.Value)))
        End Sub

        ''' <summary>Points until Enter; "C" closes; "B value" (or "B" then the value) sets the bulge of the segment to the next point.</summary>
        Private Sub CmdPline(doc As Document)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim first = ed.GetPoint("Specify start point: ")
            If first.Status <> PromptStatus.OK Then Return
            Dim pl As New Polyline()
            pl.AddVertexAt(0, New Point2d(first.Value.X, first.Value.Y), 0, 0, 0)
            Dim bulge As Double = 0
            Do
                Dim o As New PromptPointOptions("Specify next point or [Close/Bulge]: ") With {.AllowNone = True, .AllowArbitraryInput = True, .BasePoint = first.Value, .UseBasePoint = True}
                o.Keywords.Add("Close")
                o.Keywords.Add("Bulge")
                Dim r = ed.GetPoint(o)
                If r.Status = PromptStatus.Cancel Then
                    pl.Dispose()
                    Return
                End If
                If r.Status = PromptStatus.None Then Exit Do
                If r.Status = PromptStatus.OK Then
                    pl.SetBulgeAt(pl.NumberOfVertices - 1, bulge)
                    pl.AddVertexAt(pl.NumberOfVertices, New Point2d(r.Value.X, r.Value.Y), 0, 0, 0)
                    bulge = 0
                    Continue Do
                End If
                Dim kw As String = r.StringResult.Trim()
                If String.Equals(kw, "Close", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(kw, "C", StringComparison.OrdinalIgnoreCase) Then
                    pl.SetBulgeAt(pl.NumberOfVertices - 1, bulge)
                    pl.Closed = True
                    Exit Do
                End If
                Dim parts() As String = kw.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length > 0 AndAlso "BULGE".StartsWith(parts(0).ToUpperInvariant()) Then
                    If parts.Length > 1 AndAlso Double.TryParse(parts(1), NumberStyles.Float, Inv, bulge) Then Continue Do
                    Dim b = ed.GetDouble("Specify bulge: ")
                    If b.Status = PromptStatus.OK Then bulge = b.Value
                    Continue Do
                End If
                ed.WriteMessage("Point or option keyword required." & vbLf)
            Loop
            If pl.NumberOfVertices < 2 Then
                pl.Dispose()
                Return
            End If
            Created(AddToSpace(doc, pl))
        End Sub

        Private Sub CmdCircle(doc As Document)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim c = ed.GetPoint("Specify center point for circle: ")
            If c.Status <> PromptStatus.OK Then Return
            ' Only centre and radius are taken here. AutoCAD's CIRCLE also offers 3P, 2P and Ttr
            ' and lets the size be given as a diameter.
            Dim r = ed.GetDistance(New PromptDistanceOptions("Specify radius of circle: ") With {.BasePoint = c.Value, .UseBasePoint = True, .AllowZero = False, .AllowNegative = False})
            If r.Status <> PromptStatus.OK Then Return
            Created(AddToSpace(doc, New Circle(c.Value, Vector3d.ZAxis, r.Value)))
        End Sub

        Private Sub CmdText(doc As Document)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim p = ed.GetPoint("Specify start point of text: ")
            If p.Status <> PromptStatus.OK Then Return
            Dim size As Double = CDbl(SystemVariables.GetValue("TEXTSIZE", doc))
            Dim h = ed.GetDistance(New PromptDistanceOptions("Specify height: ") With {.DefaultValue = size, .UseDefaultValue = True, .BasePoint = p.Value, .UseBasePoint = True, .AllowZero = False, .AllowNegative = False})
            If h.Status <> PromptStatus.OK Then Return
            SystemVariables.SetValue("TEXTSIZE", h.Value, doc)
            ' No rotation angle is asked before the text, and only one line is taken. AutoCAD's
            ' TEXT asks for a rotation and keeps accepting lines until an empty one.
            Dim s = ed.GetString(New PromptStringOptions("Enter text: ") With {.AllowSpaces = True})
            If s.Status <> PromptStatus.OK Then Return
            Dim t As New DBText()
            t.Position = p.Value
            t.Height = h.Value
            t.TextString = s.StringResult
            Created(AddToSpace(doc, t))
        End Sub

        Private Sub CmdPoint(doc As Document)
            If Not Need(doc) Then Return
            Dim p = doc.Editor.GetPoint("Specify a point: ")
            If p.Status <> PromptStatus.OK Then Return
            Created(AddToSpace(doc, New DBPoint(p.Value)))
        End Sub

        ''' <summary>A drawing file for a block name: the name as a path, or name.dwg in a support folder.</summary>
        Private Function FindDrawing(name As String) As String
            Dim cands As New List(Of String) From {name, name & ".dwg"}
            Dim app = CType(Core.Application.pComApp, Autodesk.AutoCAD.Interop.AcadApplication)
            For Each folder In app.Preferences.Files.SupportPath.Split(";"c)
                If folder.Trim().Length > 0 Then
                    cands.Add(IO.Path.Combine(folder.Trim(), name))
                    cands.Add(IO.Path.Combine(folder.Trim(), name & ".dwg"))
                End If
            Next
            Return cands.FirstOrDefault(Function(f) IO.File.Exists(f))
        End Function

        ''' <summary>Block name (or drawing file), insertion point, scale, rotation, then a value for each attribute definition.</summary>
        Private Sub CmdInsert(doc As Document)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim db As Database = doc.Database
            Dim n = ed.GetString(New PromptStringOptions("Enter block name: ") With {.AllowSpaces = True})
            If n.Status <> PromptStatus.OK OrElse n.StringResult.Trim().Length = 0 Then Return
            Dim name As String = n.StringResult.Trim()
            Dim btrId As ObjectId
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                If bt.Has(name) Then btrId = bt(name)
                tr.Commit()
            End Using
            If btrId.IsNull Then
                Dim file As String = FindDrawing(name)
                If file Is Nothing Then
                    ed.WriteMessage("Block """ & name & """ not found." & vbLf)
                    Return
                End If
                name = IO.Path.GetFileNameWithoutExtension(file)
                Using src As New Database(False, True)
                    src.ReadDwgFile(file, IO.FileShare.Read, True, "")
                    btrId = db.Insert(name, src, True)
                End Using
            End If
            Dim p = ed.GetPoint("Specify insertion point: ")
            If p.Status <> PromptStatus.OK Then Return
            Dim sc = ed.GetDouble(New PromptDoubleOptions("Enter scale factor: ") With {.DefaultValue = 1, .UseDefaultValue = True, .AllowZero = False})
            If sc.Status <> PromptStatus.OK Then Return
            Dim rot = ed.GetAngle(New PromptAngleOptions("Specify rotation angle: ") With {.DefaultValue = 0, .UseDefaultValue = True, .BasePoint = p.Value, .UseBasePoint = True})
            If rot.Status <> PromptStatus.OK Then Return
            Dim values As New List(Of KeyValuePair(Of AttributeDefinition, String))
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim def = CType(tr.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                For Each id As ObjectId In def
                    Dim ad = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                    If ad Is Nothing OrElse ad.Constant Then Continue For
                    Dim v = ed.GetString(New PromptStringOptions(If(String.IsNullOrEmpty(ad.Prompt), ad.Tag, ad.Prompt) & ": ") With {.AllowSpaces = True, .DefaultValue = ad.TextString, .UseDefaultValue = True})
                    If v.Status <> PromptStatus.OK Then
                        tr.Commit()
                        Return
                    End If
                    values.Add(New KeyValuePair(Of AttributeDefinition, String)(ad, v.StringResult))
                Next
                Dim br As New BlockReference(p.Value, btrId)
                br.ScaleFactors = New Scale3d(sc.Value)
                br.Rotation = rot.Value
                br.Layer = CStr(SystemVariables.GetValue("CLAYER", doc))
                Dim space = CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                Dim brId As ObjectId = space.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                For Each kv In values
                    Dim ar As New AttributeReference()
                    ar.SetAttributeFromBlock(kv.Key, br.BlockTransform)
                    ar.TextString = kv.Value
                    br.AttributeCollection.AppendAttribute(ar)
                    tr.AddNewlyCreatedDBObject(ar, True)
                Next
                tr.Commit()
                Created(New ObjectId() {brId})
            End Using
        End Sub

        Private Sub CmdLayer(doc As Document)
            If Not Need(doc) Then Return
            ' Only one name is taken, which is created if needed and made current. AutoCAD's LAYER
            ' opens the layer manager, and its command-line form offers many more options.
            Dim n = doc.Editor.GetString(New PromptStringOptions("Enter layer name to make current or create: ") With {.AllowSpaces = True})
            If n.Status <> PromptStatus.OK OrElse n.StringResult.Trim().Length = 0 Then Return
            Dim name As String = n.StringResult.Trim()
            Dim db As Database = doc.Database
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim lt = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                If Not lt.Has(name) Then
                    lt.UpgradeOpen()
                    Dim ltr As New LayerTableRecord()
                    ltr.Name = name
                    lt.Add(ltr)
                    tr.AddNewlyCreatedDBObject(ltr, True)
                    HostSession.WriteOut("Layer """ & name & """ created." & vbLf)
                End If
                db.Clayer = lt(name)
                tr.Commit()
            End Using
            HostSession.WriteOut("Current layer: """ & name & """" & vbLf)
        End Sub

        ''' <summary>The pick-first set if there is one (it is used up), otherwise a selection prompt.</summary>
        Private Function SelectOrImplied(ed As Editor) As ObjectId()
            Dim imp = ed.SelectImplied()
            If imp.Status = PromptStatus.OK Then
                ed.SetImpliedSelection(New ObjectId() {})
                Return imp.Value.GetObjectIds()
            End If
            Dim r = ed.GetSelection()
            Return If(r.Status = PromptStatus.OK, r.Value.GetObjectIds(), Nothing)
        End Function

        Private Sub CmdSelect(doc As Document)
            If Not Need(doc) Then Return
            Dim r = doc.Editor.GetSelection()
            If r.Status <> PromptStatus.OK Then Return
            doc.Editor.SetImpliedSelection(r.Value.GetObjectIds())
        End Sub

        Private Sub CmdErase(doc As Document)
            If Not Need(doc) Then Return
            Dim ids = SelectOrImplied(doc.Editor)
            If ids Is Nothing Then Return
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                For Each id In ids
                    tr.GetObject(id, OpenMode.ForWrite).Erase()
                Next
                tr.Commit()
            End Using
            HostSession.WriteOut(ids.Length & " erased." & vbLf)
        End Sub

        ''' <summary>Objects (pick-first set or prompt), base point, second point: moves them, or appends moved copies (XData kept).</summary>
        Private Sub CmdMoveCopy(doc As Document, copy As Boolean)
            If Not Need(doc) Then Return
            Dim ed = doc.Editor
            Dim ids = SelectOrImplied(ed)
            If ids Is Nothing Then Return
            Dim p1 = ed.GetPoint("Specify base point: ")
            If p1.Status <> PromptStatus.OK Then Return
            Dim p2 = ed.GetPoint(New PromptPointOptions("Specify second point: ") With {.BasePoint = p1.Value, .UseBasePoint = True})
            If p2.Status <> PromptStatus.OK Then Return
            Dim m As Matrix3d = Matrix3d.Displacement(p1.Value.GetVectorTo(p2.Value))
            Dim made As New List(Of ObjectId)
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                For Each id In ids
                    Dim e = CType(tr.GetObject(id, OpenMode.ForWrite), Entity)
                    ' COPY places only one copy per run here. AutoCAD's COPY by default keeps
                    ' asking for second points, so one base point can place several copies.
                    If copy Then
                        Dim c = CType(e.Clone(), Entity)
                        c.TransformBy(m)
                        Dim space = CType(tr.GetObject(e.OwnerId, OpenMode.ForWrite), BlockTableRecord)
                        made.Add(space.AppendEntity(c))
                        tr.AddNewlyCreatedDBObject(c, True)
                    Else
                        e.TransformBy(m)
                    End If
                Next
                tr.Commit()
            End Using
            If copy Then Created(made.ToArray()) Else HostSession.WriteOut(ids.Length & " moved." & vbLf)
        End Sub

        Private Function F(v As Double) As String
            Return v.ToString("0.####", Inv)
        End Function

        Private Function P(pt As Point3d) As String
            Return "(" & F(pt.X) & "," & F(pt.Y) & "," & F(pt.Z) & ")"
        End Function

        ''' <summary>Every entity of model space: handle, type, layer, geometry, block and attributes, XData per application.</summary>
        Private Sub CmdList(doc As Document)
            If Not Need(doc) Then Return
            Dim db As Database = doc.Database
            Dim sb As New Text.StringBuilder()
            Dim count As Integer = 0
            ' All of model space is listed without asking for objects. AutoCAD's LIST first
            ' prompts for a selection and reports only the chosen objects.
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim ms = CType(tr.GetObject(db.ModelSpaceId, OpenMode.ForRead), BlockTableRecord)
                For Each id As ObjectId In ms
                    Dim e = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If e Is Nothing OrElse e.IsErased Then Continue For
                    count += 1
                    sb.Append(id.Handle.ToString()).Append(" ").Append(id.ObjectClass.DxfName).Append(" layer=""").Append(e.Layer).Append("""").Append(vbLf)
                    sb.Append(Geometry(tr, e))
                    Dim rb As ResultBuffer = e.XData
                    If rb IsNot Nothing Then
                        Dim cur As Text.StringBuilder = Nothing
                        For Each tv As TypedValue In rb.AsArray()
                            If tv.TypeCode = 1001 Then
                                If cur IsNot Nothing Then sb.Append(cur.ToString()).Append(vbLf)
                                cur = New Text.StringBuilder("  xdata " & CStr(tv.Value) & ":")
                            ElseIf cur IsNot Nothing Then
                                cur.Append(" ").Append(tv.TypeCode).Append("=").Append(Convert.ToString(tv.Value, Inv))
                            End If
                        Next
                        If cur IsNot Nothing Then sb.Append(cur.ToString()).Append(vbLf)
                    End If
                Next
                tr.Commit()
            End Using
            HostSession.WriteOut(sb.ToString() & count & " entities." & vbLf)
        End Sub

        Private Function Geometry(tr As Transaction, e As Entity) As String
            Select Case True
                Case TypeOf e Is Line
                    Dim l = CType(e, Line)
                    Return "  from " & P(l.StartPoint) & " to " & P(l.EndPoint) & " length=" & F(l.Length) & vbLf
                Case TypeOf e Is Polyline
                    Dim pl = CType(e, Polyline)
                    Dim sb As New Text.StringBuilder("  vertices=" & pl.NumberOfVertices & " closed=" & pl.Closed.ToString() & " length=" & F(pl.Length) & If(pl.Closed, " area=" & F(pl.Area), "") & vbLf)
                    For i As Integer = 0 To pl.NumberOfVertices - 1
                        Dim v As Point2d = pl.GetPoint2dAt(i)
                        sb.Append("  (" & F(v.X) & "," & F(v.Y) & ") bulge=" & F(pl.GetBulgeAt(i)) & vbLf)
                    Next
                    Return sb.ToString()
                Case TypeOf e Is Circle
                    Dim c = CType(e, Circle)
                    Return "  center=" & P(c.Center) & " radius=" & F(c.Radius) & " area=" & F(c.Area) & vbLf
                Case TypeOf e Is Arc
                    Dim a = CType(e, Arc)
                    Return "  center=" & P(a.Center) & " radius=" & F(a.Radius) & " start=" & F(a.StartAngle * 180 / Math.PI) & " end=" & F(a.EndAngle * 180 / Math.PI) & vbLf
                Case TypeOf e Is DBText
                    Dim t = CType(e, DBText)
                    Return "  position=" & P(t.Position) & " height=" & F(t.Height) & " text=""" & t.TextString & """" & vbLf
                Case TypeOf e Is DBPoint
                    Return "  position=" & P(CType(e, DBPoint).Position) & vbLf
                Case TypeOf e Is BlockReference
                    Dim br = CType(e, BlockReference)
                    Dim sb As New Text.StringBuilder("  block=""" & br.Name & """ position=" & P(br.Position) & " scale=" & F(br.ScaleFactors.X) & " rotation=" & F(br.Rotation * 180 / Math.PI) & vbLf)
                    For Each arId As ObjectId In br.AttributeCollection
                        Dim ar = CType(tr.GetObject(arId, OpenMode.ForRead), AttributeReference)
                        sb.Append("  attribute " & ar.Tag & "=""" & ar.TextString & """" & vbLf)
                    Next
                    Return sb.ToString()
                Case Else
                    Dim ext As Extents3d
                    If Not e.TryGetExtents(ext) Then Return "  (no extents)" & vbLf
                    Return "  extents=" & P(ext.MinPoint) & "-" & P(ext.MaxPoint) & vbLf
            End Select
        End Function

        Private Sub CmdSaveAs(doc As Document)
            If Not Need(doc) Then Return
            Dim n = doc.Editor.GetString(New PromptStringOptions("Enter file name: ") With {.AllowSpaces = True})
            If n.Status <> PromptStatus.OK OrElse n.StringResult.Trim().Length = 0 Then Return
            Dim full As String = IO.Path.GetFullPath(n.StringResult.Trim())
            doc.Database.SaveAs(full, DwgVersion.Current)
            doc.pName = full
            HostSession.WriteOut("Saved " & full & vbLf)
        End Sub

        Private Sub CmdOpen(doc As Document)
            Dim ed As Editor = If(doc IsNot Nothing, doc.Editor, Nothing)
            Dim path As String
            If ed Is Nothing Then
                path = HostSession.Ask("Enter name of drawing to open: ")
                If path Is Nothing Then Return
            Else
                Dim n = ed.GetString(New PromptStringOptions("Enter name of drawing to open: ") With {.AllowSpaces = True})
                If n.Status <> PromptStatus.OK Then Return
                path = n.StringResult
            End If
            If path.Trim().Length = 0 Then Return
            Core.Application.DocumentManager.Open(path.Trim(), False)
            HostSession.WriteOut("Opened " & Core.Application.DocumentManager.MdiActiveDocument.Name & vbLf)
        End Sub

        Private Sub CmdClose(doc As Document)
            If Not Need(doc) Then Return
            ' Unsaved changes are dropped without asking. AutoCAD's CLOSE offers to save a
            ' modified drawing first.
            doc.CloseAndDiscard()
        End Sub

        Private Sub CmdRegen(doc As Document)
            If Not Need(doc) Then Return
            doc.Editor.Regen()
            HostSession.WriteOut("Regenerating model." & vbLf)
        End Sub
    End Module

End Namespace
