' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: raster picture of a drawing window (TORTERIOAcBlockPreview). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Drawing.Drawing2D

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcBlockPreview

        Private Class RenderCtx
            Public G As Graphics
            Public Tr As Transaction
            Public LLx, LLy, Sx, Sy As Double
            Public H As Integer
            Public Skip As HashSet(Of ObjectId)
            Public LayerColors As New Dictionary(Of ObjectId, System.Drawing.Color)
            Public Hidden As New HashSet(Of ObjectId)

            Public Function P(ByVal X As Double, ByVal Y As Double) As PointF
                Return New PointF(CSng((X - LLx) * Sx), CSng(H - (Y - LLy) * Sy))
            End Function
        End Class

        ''' <summary>
        ''' Draws the entities of the block (e.g. model space) inside the window LL..UR into a bitmap of the size (each axis
        ''' mapped onto the picture). Entities on the layers in SkipLayerIDs, on layers off or frozen and invisible ones are
        ''' left out. White background, or transparent with TransparentBackground.
        ''' </summary>
        Public Function getImage(ByRef AcadDoc As Document, ByVal BlockID As ObjectId, ByVal PtLL As Point3d, ByVal PtUR As Point3d, ByVal ImgSize As System.Drawing.Size,
                                 ByVal TransparentBackground As Boolean, ByVal SkipLayerIDs As ObjectIdCollection) As System.Drawing.Image
            Dim dx As Double = PtUR.X - PtLL.X, dy As Double = PtUR.Y - PtLL.Y
            If dx <= 0 OrElse dy <= 0 OrElse ImgSize.Width <= 0 OrElse ImgSize.Height <= 0 Then Return Nothing
            Dim bmp As New Bitmap(ImgSize.Width, ImgSize.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(If(TransparentBackground, System.Drawing.Color.Transparent, System.Drawing.Color.White))
                Dim db As Database = AcadDoc.Database
                Using tr As Transaction = db.TransactionManager.StartTransaction()
                    Dim ctx As New RenderCtx With {.G = g, .Tr = tr, .LLx = PtLL.X, .LLy = PtLL.Y, .Sx = ImgSize.Width / dx, .Sy = ImgSize.Height / dy, .H = ImgSize.Height,
                                                   .Skip = New HashSet(Of ObjectId)}
                    If SkipLayerIDs IsNot Nothing Then
                        For Each id As ObjectId In SkipLayerIDs
                            ctx.Skip.Add(id)
                        Next
                    End If
                    Dim lt As LayerTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                    For Each lid As ObjectId In lt
                        Dim ltr As LayerTableRecord = CType(tr.GetObject(lid, OpenMode.ForRead), LayerTableRecord)
                        ctx.LayerColors(lid) = ltr.Color.ColorValue
                        If ltr.IsOff OrElse ltr.IsFrozen Then ctx.Hidden.Add(lid)
                    Next
                    Dim btr As BlockTableRecord = CType(tr.GetObject(BlockID, OpenMode.ForRead), BlockTableRecord)
                    For Each id As ObjectId In btr
                        If id.IsErased Then Continue For
                        Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                        If ent IsNot Nothing Then drawEntity(ctx, ent, System.Drawing.Color.Black, 0)
                    Next
                    tr.Commit()
                End Using
            End Using
            Return bmp
        End Function

        Private Function entColor(ByVal Ctx As RenderCtx, ByVal Ent As Entity, ByVal BlockColor As System.Drawing.Color) As System.Drawing.Color
            Dim c As System.Drawing.Color
            If Ent.Color.IsByLayer Then
                If Not Ctx.LayerColors.TryGetValue(Ent.LayerId, c) Then c = System.Drawing.Color.Black
            ElseIf Ent.Color.IsByBlock Then
                c = BlockColor
            Else
                c = Ent.Color.ColorValue
            End If
            ' white lines on the white paper are drawn black, as when plotting
            If c.R > 240 AndAlso c.G > 240 AndAlso c.B > 240 Then c = System.Drawing.Color.Black
            Return c
        End Function

        Private Sub drawEntity(ByVal Ctx As RenderCtx, ByVal Ent As Entity, ByVal BlockColor As System.Drawing.Color, ByVal Depth As Integer)
            If Not Ent.Visible OrElse Ctx.Skip.Contains(Ent.LayerId) OrElse Ctx.Hidden.Contains(Ent.LayerId) Then Return
            Dim col As System.Drawing.Color = entColor(Ctx, Ent, BlockColor)
            Using pen As New Pen(col, 1.0F), brush As New SolidBrush(col)
                Select Case True
                    Case TypeOf Ent Is Line
                        Dim ln As Line = CType(Ent, Line)
                        Ctx.G.DrawLine(pen, Ctx.P(ln.StartPoint.X, ln.StartPoint.Y), Ctx.P(ln.EndPoint.X, ln.EndPoint.Y))
                    Case TypeOf Ent Is Polyline
                        Dim pl As Polyline = CType(Ent, Polyline)
                        Dim pts As New List(Of Point2d)
                        Dim n As Integer = pl.NumberOfVertices
                        For i As Integer = 0 To n - 1
                            pts.Add(pl.GetPoint2dAt(i))
                            If i < n - 1 OrElse pl.Closed Then TORTERIOAcTools.addBulgePoints(pts, pl.GetPoint2dAt(i), pl.GetPoint2dAt((i + 1) Mod n), pl.GetBulgeAt(i))
                        Next
                        If pl.Closed AndAlso n > 0 Then pts.Add(pl.GetPoint2dAt(0))
                        If pts.Count >= 2 Then
                            pen.Width = CSng(Math.Max(1.0, pl.ConstantWidth * Ctx.Sx))
                            Ctx.G.DrawLines(pen, pts.Select(Function(q) Ctx.P(q.X, q.Y)).ToArray)
                        End If
                    Case TypeOf Ent Is Circle
                        Dim ci As Circle = CType(Ent, Circle)
                        Dim tl As PointF = Ctx.P(ci.Center.X - ci.Radius, ci.Center.Y + ci.Radius)
                        Ctx.G.DrawEllipse(pen, tl.X, tl.Y, CSng(2 * ci.Radius * Ctx.Sx), CSng(2 * ci.Radius * Ctx.Sy))
                    Case TypeOf Ent Is Arc
                        Dim ar As Arc = CType(Ent, Arc)
                        Dim sweep As Double = ar.EndAngle - ar.StartAngle
                        If sweep <= 0 Then sweep += 2 * Math.PI
                        Dim m As Integer = Math.Max(2, CInt(Math.Ceiling(sweep / (Math.PI / 36))))
                        Dim pts As New List(Of PointF)
                        For k As Integer = 0 To m
                            Dim t As Double = ar.StartAngle + sweep * k / m
                            pts.Add(Ctx.P(ar.Center.X + ar.Radius * Math.Cos(t), ar.Center.Y + ar.Radius * Math.Sin(t)))
                        Next
                        Ctx.G.DrawLines(pen, pts.ToArray)
                    Case TypeOf Ent Is DBText
                        Dim tx As DBText = CType(Ent, DBText)
                        drawText(Ctx, tx.TextString, tx.Position, tx.Height, tx.Rotation, brush)
                    Case TypeOf Ent Is MText
                        Dim mt As MText = CType(Ent, MText)
                        drawText(Ctx, mt.Text, mt.Location, mt.TextHeight, mt.Rotation, brush)
                    Case TypeOf Ent Is DBPoint
                        Dim pt As PointF = Ctx.P(CType(Ent, DBPoint).Position.X, CType(Ent, DBPoint).Position.Y)
                        Ctx.G.FillRectangle(brush, pt.X - 1, pt.Y - 1, 2, 2)
                    Case TypeOf Ent Is Hatch
                        Dim ha As Hatch = CType(Ent, Hatch)
                        Using path As New GraphicsPath(FillMode.Alternate)
                            For i As Integer = 0 To ha.NumberOfLoops - 1
                                Dim lp As List(Of Point2d) = TORTERIOAcTools.hatchLoopPoints(ha.GetLoopAt(i))
                                If lp.Count >= 3 Then path.AddPolygon(lp.Select(Function(q) Ctx.P(q.X, q.Y)).ToArray)
                            Next
                            If ha.PatternName IsNot Nothing AndAlso ha.PatternName.ToUpperInvariant = "SOLID" Then
                                Ctx.G.FillPath(brush, path)
                            Else
                                Using hb As New HatchBrush(System.Drawing.Drawing2D.HatchStyle.WideDownwardDiagonal, col, System.Drawing.Color.Transparent)
                                    Ctx.G.FillPath(hb, path)
                                End Using
                            End If
                        End Using
                    Case TypeOf Ent Is BlockReference
                        If Depth > 8 Then Return
                        Dim br As BlockReference = CType(Ent, BlockReference)
                        Dim parts As New DBObjectCollection()
                        br.Explode(parts)
                        For Each o As DBObject In parts
                            If TypeOf o Is Entity AndAlso Not TypeOf o Is AttributeDefinition Then drawEntity(Ctx, CType(o, Entity), col, Depth + 1)
                            o.Dispose()
                        Next
                End Select
            End Using
        End Sub

        Private Sub drawText(ByVal Ctx As RenderCtx, ByVal Text As String, ByVal Pos As Point3d, ByVal Height As Double, ByVal Rotation As Double, ByVal Brush As Brush)
            If String.IsNullOrEmpty(Text) Then Return
            Dim px As Single = CSng(Height * Ctx.Sy)
            If px < 1 Then Return
            Dim p As PointF = Ctx.P(Pos.X, Pos.Y)
            Dim state As GraphicsState = Ctx.G.Save()
            Ctx.G.TranslateTransform(p.X, p.Y)
            Ctx.G.RotateTransform(CSng(-Rotation * 180 / Math.PI))
            Using f As New Font("Arial", px, GraphicsUnit.Pixel)
                Ctx.G.DrawString(Text, f, Brush, 0, -px * 1.2F)
            End Using
            Ctx.G.Restore(state)
        End Sub

    End Module

End Namespace
