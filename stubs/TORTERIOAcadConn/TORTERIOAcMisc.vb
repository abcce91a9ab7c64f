' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: layouts, jig move, raster images, materials, point-in-polygon, shutdown. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcLayout

        ''' <summary>The layout of the name (case-insensitive), opened in the mode; Nothing when the drawing has none.</summary>
        Public Function getLayout(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal LayoutName As String, ByVal Mode As OpenMode) As Layout
            Dim dict As DBDictionary = CType(TrAct.GetObject(AcadDB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            For Each entry As DBDictionaryEntry In dict
                If String.Equals(entry.Key, LayoutName, StringComparison.OrdinalIgnoreCase) Then
                    Return CType(TrAct.GetObject(entry.Value, Mode), Layout)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Creates the layout NewLayoutName as a copy of the template layout: from this drawing (UseLocalLayout, when it has
        ''' it) or from the template drawing (page setup and paper space contents cloned). An existing layout of the name is
        ''' kept, or replaced with OverwriteExisting. RegenRequired is set when a layout was created. MakeCurrent switches to it.
        ''' </summary>
        Public Function createLayoutFromTemplate(ByRef AcadDoc As Document, ByVal TemplateDwg As String, ByVal TemplateLayoutName As String, ByVal NewLayoutName As String,
                                                 ByVal OverwriteExisting As Boolean, ByVal UseLocalLayout As Boolean, ByRef RegenRequired As Boolean,
                                                 ByVal MakeCurrent As Boolean, ByVal ReportErrors As Boolean) As Boolean
            Dim db As Database = AcadDoc.Database
            Dim lm As LayoutManager = LayoutManager.Current
            Try
                Using lockDoc As DocumentLock = AcadDoc.LockDocument()
                    Dim exists As Boolean
                    Dim localTemplate As Boolean
                    Using tr As Transaction = db.TransactionManager.StartTransaction()
                        exists = getLayout(tr, db, NewLayoutName, OpenMode.ForRead) IsNot Nothing
                        localTemplate = getLayout(tr, db, TemplateLayoutName, OpenMode.ForRead) IsNot Nothing
                    End Using
                    If exists Then
                        If Not OverwriteExisting Then Return True
                        lm.DeleteLayout(NewLayoutName)
                    End If
                    If UseLocalLayout AndAlso localTemplate Then
                        lm.CopyLayout(TemplateLayoutName, NewLayoutName)
                    Else
                        If String.IsNullOrEmpty(TemplateDwg) OrElse Not IO.File.Exists(TemplateDwg) Then
                            If ReportErrors Then TORTERIOMessaging.MessageAdd2("Layout-Vorlage nicht gefunden: '" & TemplateDwg & "'")
                            Return False
                        End If
                        Using srcDb As New Database(False, True)
                            srcDb.ReadDwgFile(TemplateDwg, IO.FileShare.Read, True, "")
                            Using srcTr As Transaction = srcDb.TransactionManager.StartTransaction()
                                Dim srcLayout As Layout = getLayout(srcTr, srcDb, TemplateLayoutName, OpenMode.ForRead)
                                If srcLayout Is Nothing Then
                                    If ReportErrors Then TORTERIOMessaging.MessageAdd2("Layout '" & TemplateLayoutName & "' nicht in '" & TemplateDwg & "'")
                                    Return False
                                End If
                                Dim newId As ObjectId = lm.CreateLayout(NewLayoutName)
                                Using tr As Transaction = db.TransactionManager.StartTransaction()
                                    Dim newLayout As Layout = CType(tr.GetObject(newId, OpenMode.ForWrite), Layout)
                                    newLayout.CopyFrom(srcLayout)
                                    Dim srcBtr As BlockTableRecord = CType(srcTr.GetObject(srcLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                                    Dim ids As New ObjectIdCollection()
                                    For Each id As ObjectId In srcBtr
                                        If Not id.IsErased Then ids.Add(id)
                                    Next
                                    If ids.Count > 0 Then
                                        Dim map As New IdMapping()
                                        srcDb.WblockCloneObjects(ids, newLayout.BlockTableRecordId, map, DuplicateRecordCloning.Ignore, False)
                                    End If
                                    tr.Commit()
                                End Using
                            End Using
                        End Using
                    End If
                    RegenRequired = True
                    If MakeCurrent Then lm.CurrentLayout = NewLayoutName
                End Using
                Return True
            Catch ex As System.Exception
                If ReportErrors Then TORTERIOMessaging.MessageAdd2("Fehler beim Erzeugen von Layout '" & NewLayoutName & "'", ex)
                Return False
            End Try
        End Function

    End Module

    Public Module TORTERIOAcJig

        ''' <summary>
        ''' Moves the entity: the user shows the second point from the base point (rubber band); the entity is displaced by
        ''' the vector base -> second point. EndPoint gets the second point (WCS). False when cancelled.
        ''' </summary>
        Public Function moveEnt(ByRef TrAct As Transaction, ByRef Ed As Editor, ByRef Ent As Entity, ByVal PromptText As String, ByVal BasePoint As Point3d, ByRef EndPoint As Point3d) As Boolean
            Dim ucs As Matrix3d = Ed.CurrentUserCoordinateSystem
            Dim ppo As New PromptPointOptions(vbLf & PromptText)
            ppo.BasePoint = BasePoint.TransformBy(ucs.Inverse)
            ppo.UseBasePoint = True
            ppo.UseDashedLine = True
            Dim res As PromptPointResult = Ed.GetPoint(ppo)
            If res.Status <> PromptStatus.OK Then Return False
            EndPoint = res.Value.TransformBy(ucs)
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            Ent.TransformBy(Matrix3d.Displacement(BasePoint.GetVectorTo(EndPoint)))
            Return True
        End Function

    End Module

    Public Module TORTERIOAcImage

        ''' <summary>
        ''' Attaches the image file (definition in the image dictionary, reused for the same file) and places it with its
        ''' bottom centre at the point, HalfWidth wide to each side, the height following the picture's aspect ratio.
        ''' </summary>
        Public Function insertRasterImageRef(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal LayerID As ObjectId, ByVal ImageFile As String,
                                             ByVal BottomCentre As Point3d, ByVal HalfWidth As Double) As RasterImage
            Dim db As Database = Space.Database
            Dim pxW As Integer, pxH As Integer
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(ImageFile)
                pxW = img.Width
                pxH = img.Height
            End Using
            Dim dictId As ObjectId = RasterImageDef.GetImageDictionary(db)
            If dictId.IsNull Then dictId = RasterImageDef.CreateImageDictionary(db)
            Dim dict As DBDictionary = CType(TrAct.GetObject(dictId, OpenMode.ForRead), DBDictionary)
            Dim defName As String = IO.Path.GetFileNameWithoutExtension(ImageFile)
            Dim defId As ObjectId
            If dict.Contains(defName) AndAlso String.Equals(CType(TrAct.GetObject(dict.GetAt(defName), OpenMode.ForRead), RasterImageDef).SourceFileName, ImageFile, StringComparison.OrdinalIgnoreCase) Then
                defId = dict.GetAt(defName)
            Else
                Dim n As Integer = 1
                Dim uniqueName As String = defName
                While dict.Contains(uniqueName)
                    n += 1
                    uniqueName = defName & "_" & n.ToString
                End While
                Dim def As New RasterImageDef()
                def.SourceFileName = ImageFile
                def.Load()
                dict.UpgradeOpen()
                defId = dict.SetAt(uniqueName, def)
                TrAct.AddNewlyCreatedDBObject(def, True)
            End If
            Dim width As Double = 2 * HalfWidth
            Dim height As Double = width * pxH / Math.Max(1, pxW)
            Dim ri As New RasterImage()
            ri.SetDatabaseDefaults(db)
            ri.ImageDefId = defId
            ri.Orientation = New CoordinateSystem3d(New Point3d(BottomCentre.X - HalfWidth, BottomCentre.Y, BottomCentre.Z), New Vector3d(width, 0, 0), New Vector3d(0, height, 0))
            ri.ShowImage = True
            If Not LayerID.IsNull AndAlso LayerID.IsValid Then ri.LayerId = LayerID
            If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
            Space.AppendEntity(ri)
            TrAct.AddNewlyCreatedDBObject(ri, True)
            ri.AssociateRasterDef(CType(TrAct.GetObject(defId, OpenMode.ForWrite), RasterImageDef))
            Return ri
        End Function

    End Module

    Public Module TORTERIOAcMaterial

        ''' <summary>Id of the material of the name, created with the colour as diffuse colour and the opacity (0..1) when missing.</summary>
        Public Function createMaterial(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal MaterialName As String, ByVal DiffuseColor As System.Drawing.Color, ByVal Opacity As Double) As ObjectId
            If String.IsNullOrEmpty(MaterialName) Then Return ObjectId.Null
            Dim dict As DBDictionary = CType(TrAct.GetObject(AcadDB.MaterialDictionaryId, OpenMode.ForRead), DBDictionary)
            If dict.Contains(MaterialName) Then Return dict.GetAt(MaterialName)
            Dim mat As New Material()
            mat.Name = MaterialName
            Dim ec As New Autodesk.AutoCAD.Colors.EntityColor(DiffuseColor.R, DiffuseColor.G, DiffuseColor.B)
            mat.Diffuse = New MaterialDiffuseComponent(New MaterialColor(Autodesk.AutoCAD.GraphicsInterface.Method.Override, 1.0, ec), New MaterialMap())
            mat.Opacity = New MaterialOpacityComponent(Math.Max(0, Math.Min(1, Opacity)), New MaterialMap())
            dict.UpgradeOpen()
            Dim id As ObjectId = dict.SetAt(MaterialName, mat)
            TrAct.AddNewlyCreatedDBObject(mat, True)
            Return id
        End Function

        Public Function setMaterial(ByRef Ent As Entity, ByVal MaterialID As ObjectId) As Boolean
            If Ent Is Nothing OrElse MaterialID.IsNull OrElse MaterialID.IsErased Then Return False
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            Ent.MaterialId = MaterialID
            Return Ent.MaterialId = MaterialID
        End Function

    End Module

    ''' <summary>Area with islands from curves, for point-in-area tests in the XY plane.</summary>
    Public Class MPolygon_TORTERIO

        Private ReadOnly pOuter As List(Of Point2d)
        Private ReadOnly pIslands As New List(Of List(Of Point2d))

        Public Sub New(ByVal OuterCurve As Curve, ByVal IslandCurves As DBObjectCollection)
            pOuter = curveRing(OuterCurve)
            If IslandCurves IsNot Nothing Then
                For Each o As DBObject In IslandCurves
                    If TypeOf o Is Curve Then pIslands.Add(curveRing(CType(o, Curve)))
                Next
            End If
        End Sub

        ''' <summary>The curve as closed point ring (arcs divided into 5 degree steps).</summary>
        Private Shared Function curveRing(ByVal C As Curve) As List(Of Point2d)
            Dim pts As New List(Of Point2d)
            If TypeOf C Is Polyline Then
                Dim pl As Polyline = CType(C, Polyline)
                Dim n As Integer = pl.NumberOfVertices
                For i As Integer = 0 To n - 1
                    pts.Add(pl.GetPoint2dAt(i))
                    If i < n - 1 OrElse pl.Closed Then TORTERIOAcTools.addBulgePoints(pts, pl.GetPoint2dAt(i), pl.GetPoint2dAt((i + 1) Mod n), pl.GetBulgeAt(i))
                Next
            ElseIf TypeOf C Is Circle Then
                Dim ci As Circle = CType(C, Circle)
                For k As Integer = 0 To 71
                    pts.Add(New Point2d(ci.Center.X + ci.Radius * Math.Cos(k * Math.PI / 36), ci.Center.Y + ci.Radius * Math.Sin(k * Math.PI / 36)))
                Next
            Else
                Dim total As Double = C.GetDistanceAtParameter(C.EndParam)
                For k As Integer = 0 To 99
                    Dim p As Point3d = C.GetPointAtDist(total * k / 100)
                    pts.Add(New Point2d(p.X, p.Y))
                Next
            End If
            Return pts
        End Function

        Private Shared Function inRing(ByVal Ring As List(Of Point2d), ByVal P As Point2d) As Boolean
            Dim inside As Boolean = False
            For i As Integer = 0 To Ring.Count - 1
                Dim a As Point2d = Ring(i), b As Point2d = Ring((i + 1) Mod Ring.Count)
                If (a.Y > P.Y) <> (b.Y > P.Y) Then
                    If P.X < a.X + (P.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
                End If
            Next
            Return inside
        End Function

        Private Shared Function distToRing(ByVal Ring As List(Of Point2d), ByVal P As Point2d) As Double
            Dim best As Double = Double.MaxValue
            For i As Integer = 0 To Ring.Count - 1
                Dim a As Point2d = Ring(i), b As Point2d = Ring((i + 1) Mod Ring.Count)
                Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
                Dim len2 As Double = dx * dx + dy * dy
                Dim t As Double = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((P.X - a.X) * dx + (P.Y - a.Y) * dy) / len2)))
                best = Math.Min(best, P.GetDistanceTo(New Point2d(a.X + t * dx, a.Y + t * dy)))
            Next
            Return best
        End Function

        ''' <summary>True when the point lies inside the outline and outside every island; within Tolerance of a boundary counts as inside.</summary>
        Public Function isInside2D(ByVal Pnt As Point3d, ByVal Tolerance As Double) As Boolean
            If pOuter Is Nothing OrElse pOuter.Count < 3 Then Return False
            Dim p As New Point2d(Pnt.X, Pnt.Y)
            If Tolerance > 0 Then
                If distToRing(pOuter, p) <= Tolerance Then Return True
                For Each isl In pIslands
                    If isl.Count >= 3 AndAlso distToRing(isl, p) <= Tolerance Then Return True
                Next
            End If
            If Not inRing(pOuter, p) Then Return False
            For Each isl In pIslands
                If isl.Count >= 3 AndAlso inRing(isl, p) Then Return False
            Next
            Return True
        End Function

    End Class

    Public Module TORTERIOAcDocED

        ''' <summary>Shutdown of the library: ends every running quick info (its editor events) and drops queued draw order moves.</summary>
        Public Sub SharedExit()
            TORTERIOAcCycleQuickInfo.finalizeAll()
            TORTERIOAcTools.DrawOrder_Clear()
        End Sub

    End Module

End Namespace
