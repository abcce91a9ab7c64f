' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: drawing tools (TORTERIOAcTools) - blocks, attributes, texts. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    Partial Public Module TORTERIOAcTools

#Region "Block names and definitions"

        Private Function blockNameOf(ByVal NameOrPath As String) As String
            Dim n As String = NameOrPath.Trim
            If n.Contains("\") OrElse n.Contains("/") OrElse n.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then
                n = IO.Path.GetFileNameWithoutExtension(n.Replace("\", IO.Path.DirectorySeparatorChar).Replace("/", IO.Path.DirectorySeparatorChar))
            End If
            Return n
        End Function

        Private Function blockTableOf(ByVal TrAct As Transaction, ByVal AcadDB As Database) As BlockTable
            Return CType(TrAct.GetObject(AcadDB.BlockTableId, OpenMode.ForRead), BlockTable)
        End Function

        ''' <summary>Runs Work in the given transaction or, when Nothing, in an own one that is committed.</summary>
        Private Function inTransaction(Of T)(ByVal TrAct As Transaction, ByVal AcadDB As Database, ByVal Work As Func(Of Transaction, T)) As T
            If TrAct IsNot Nothing Then Return Work(TrAct)
            Using tr As Transaction = AcadDB.TransactionManager.StartTransaction()
                Dim r As T = Work(tr)
                tr.Commit()
                Return r
            End Using
        End Function

        Public Function BlockExistsInDocument(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockName As String) As Boolean
            Dim n As String = blockNameOf(BlockName)
            Dim db As Database = AcadDoc.Database
            Return inTransaction(Of Boolean)(TrAct, db, Function(tr) blockTableOf(tr, db).Has(n))
        End Function

        Public Function getBlockDef(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal BlockName As String, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = blockTableOf(TrAct, AcadDB)
            Dim n As String = blockNameOf(BlockName)
            If Not bt.Has(n) Then Return Nothing
            Return CType(TrAct.GetObject(bt(n), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Where a block comes from: its name when the drawing defines it, else the full path of "name.dwg" found in the
        ''' given folders (with SearchAllDirectories also in their subfolders) or on the host's support path; "" when not found.
        ''' </summary>
        Public Function BlockNameToFullName(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal BlockName As String, ByVal SearchPaths As String(), ByVal SearchAllDirectories As Boolean) As String
            If String.IsNullOrEmpty(BlockName) Then Return ""
            Dim n As String = blockNameOf(BlockName)
            Dim db As Database = AcadDB
            If inTransaction(Of Boolean)(TrAct, db, Function(tr) blockTableOf(tr, db).Has(n)) Then Return n
            Dim f As String = findBlockFile(BlockName, SearchPaths, SearchAllDirectories, AcadDB)
            If f IsNot Nothing Then Return f
            Return ""
        End Function

        Private Function findBlockFile(ByVal BlockName As String, ByVal SearchPaths As String(), ByVal SearchAllDirectories As Boolean, ByVal AcadDB As Database) As String
            Dim fileName As String = BlockName.Trim
            If Not fileName.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then fileName &= ".dwg"
            If IO.Path.IsPathRooted(fileName) AndAlso IO.File.Exists(fileName) Then Return fileName
            Dim pureName As String = IO.Path.GetFileName(fileName.Replace("\", IO.Path.DirectorySeparatorChar))
            If SearchPaths IsNot Nothing Then
                For Each p As String In SearchPaths
                    If String.IsNullOrWhiteSpace(p) Then Continue For
                    Dim dir As String = p.Trim
                    If Not IO.Directory.Exists(dir) Then Continue For
                    Dim direct As String = IO.Path.Combine(dir, pureName)
                    If IO.File.Exists(direct) Then Return direct
                    If SearchAllDirectories Then
                        Try
                            Dim hit As String = IO.Directory.GetFiles(dir, "*.dwg", IO.SearchOption.AllDirectories).
                                FirstOrDefault(Function(x) String.Equals(IO.Path.GetFileName(x), pureName, StringComparison.OrdinalIgnoreCase))
                            If hit IsNot Nothing Then Return hit
                        Catch ex As System.Exception
                        End Try
                    End If
                Next
            End If
            Try
                Dim onSupport As String = HostApplicationServices.Current.FindFile(pureName, AcadDB, FindFileHint.Default)
                If Not String.IsNullOrEmpty(onSupport) AndAlso IO.File.Exists(onSupport) Then Return onSupport
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>Id of the block definition: from the drawing, else loaded from the drawing file (ReadDwgFile + Insert).</summary>
        Private Function getOrLoadBlockDef(ByVal TrAct As Transaction, ByVal AcadDB As Database, ByVal BlockNameOrPath As String) As ObjectId
            Dim n As String = blockNameOf(BlockNameOrPath)
            Dim bt As BlockTable = blockTableOf(TrAct, AcadDB)
            If bt.Has(n) Then Return bt(n)
            Dim f As String = findBlockFile(BlockNameOrPath, Nothing, False, AcadDB)
            If f Is Nothing Then Return ObjectId.Null
            Using srcDb As New Database(False, True)
                srcDb.ReadDwgFile(f, IO.FileShare.Read, True, "")
                Return AcadDB.Insert(n, srcDb, True)
            End Using
        End Function

        ''' <summary>Extents {min, max} of the entities of a block definition (in definition coordinates).</summary>
        Public Function BlockDefExtents(ByRef AcadDB As Database, ByVal BlockDefID As ObjectId) As Point3d()
            Using tr As Transaction = AcadDB.TransactionManager.StartTransaction()
                Return BlockDefExtents(tr, BlockDefID, False)
            End Using
        End Function

        ''' <summary>Widens ext by the extents of the entity (the first entity found sets ext and have); an entity without extents is passed over.</summary>
        Private Sub addEntityExtents(ByRef ext As Extents3d, ByRef have As Boolean, ByVal ent As Entity)
            Try
                Dim e As Extents3d = ent.GeometricExtents
                If have Then
                    ext.AddExtents(e)
                Else
                    ext = e
                    have = True
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        Public Function BlockDefExtents(ByRef TrAct As Transaction, ByVal BlockDefID As ObjectId, ByVal IncludeAttDefs As Boolean) As Point3d()
            Dim btr As BlockTableRecord = CType(TrAct.GetObject(BlockDefID, OpenMode.ForRead), BlockTableRecord)
            Dim have As Boolean = False
            Dim ext As Extents3d
            For Each id As ObjectId In btr
                If id.IsErased Then Continue For
                Dim ent As Entity = TryCast(TrAct.GetObject(id, OpenMode.ForRead), Entity)
                If ent Is Nothing Then Continue For
                If TypeOf ent Is AttributeDefinition AndAlso Not IncludeAttDefs Then Continue For
                addEntityExtents(ext, have, ent)
            Next
            If Not have Then Return New Point3d() {Point3d.Origin, Point3d.Origin}
            Return New Point3d() {ext.MinPoint, ext.MaxPoint}
        End Function

        ''' <summary>
        ''' Makes a static block definition named NewBlockName from the geometry the (dynamic) block reference shows now
        ''' (invisible entities left out). With EraseBlockRef the reference is erased afterwards.
        ''' </summary>
        Public Function BlockDefConvertToStatic(ByRef AcadDB As Database, ByVal BlockRefID As ObjectId, ByVal NewBlockName As String, ByVal EraseBlockRef As Boolean) As Boolean
            If BlockRefID.IsNull OrElse String.IsNullOrEmpty(NewBlockName) Then Return False
            Try
                Using tr As Transaction = AcadDB.TransactionManager.StartTransaction()
                    Dim br As BlockReference = CType(tr.GetObject(BlockRefID, OpenMode.ForRead), BlockReference)
                    Dim srcDef As BlockTableRecord = CType(tr.GetObject(br.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Dim bt As BlockTable = blockTableOf(tr, AcadDB)
                    If bt.Has(NewBlockName) Then Return False
                    Dim newDef As New BlockTableRecord()
                    newDef.Name = NewBlockName
                    newDef.Origin = srcDef.Origin
                    bt.UpgradeOpen()
                    bt.Add(newDef)
                    tr.AddNewlyCreatedDBObject(newDef, True)
                    For Each id As ObjectId In srcDef
                        If id.IsErased Then Continue For
                        Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                        If ent Is Nothing OrElse Not ent.Visible Then Continue For
                        Dim copy As Entity = CType(ent.Clone(), Entity)
                        newDef.AppendEntity(copy)
                        tr.AddNewlyCreatedDBObject(copy, True)
                    Next
                    If EraseBlockRef Then
                        br.UpgradeOpen()
                        br.Erase(True)
                    End If
                    tr.Commit()
                End Using
                Return True
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Umwandlung in statischen Block '" & NewBlockName & "'", ex)
                Return False
            End Try
        End Function

        ''' <summary>Name of the referenced block; with EffectiveName the name of the dynamic block a representation belongs to.</summary>
        Public Function getBlockName(ByRef TrAct As Transaction, ByRef BlockRef As BlockReference, ByVal EffectiveName As Boolean) As String
            If BlockRef Is Nothing Then Return ""
            Dim defId As ObjectId = BlockRef.BlockTableRecord
            If EffectiveName AndAlso BlockRef.IsDynamicBlock Then defId = BlockRef.DynamicBlockTableRecord
            Dim btr As BlockTableRecord = CType(TrAct.GetObject(defId, OpenMode.ForRead), BlockTableRecord)
            Return btr.Name
        End Function

#End Region

#Region "Block references"

        ''' <summary>
        ''' Inserts a block reference into the space. The block comes from the drawing or is loaded from its drawing file
        ''' (full path, or "name.dwg" on the support path). With CreateAttributes the attribute references of the definition
        ''' are added with their default values. Returns the new id, Null on failure (reported with the message type).
        ''' </summary>
        Public Function BlockRefInsert(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal BlockName As String,
                                       ByVal InsertPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d,
                                       Optional ByVal Rotation As Double = 0,
                                       Optional ByVal CreateAttributes As Boolean = True,
                                       Optional ByVal MsgType As TORTERIOMessaging.MsgTypes = CType(0, TORTERIOMessaging.MsgTypes)) As ObjectId
            Try
                If String.IsNullOrEmpty(BlockName) Then Throw New ArgumentException("kein Blockname")
                Dim db As Database = Space.Database
                Dim defId As ObjectId = getOrLoadBlockDef(TrAct, db, BlockName)
                If defId.IsNull Then
                    TORTERIOMessaging.MessageAdd2("Block '" & BlockName & "' nicht gefunden", Nothing, MsgType, False, Nothing)
                    Return ObjectId.Null
                End If
                Dim br As New BlockReference(InsertPoint, defId)
                br.SetDatabaseDefaults(db)
                br.ScaleFactors = Scale
                br.Rotation = Rotation
                If Not LayerID.IsNull AndAlso LayerID.IsValid Then br.LayerId = LayerID
                If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
                Dim newId As ObjectId = Space.AppendEntity(br)
                TrAct.AddNewlyCreatedDBObject(br, True)
                If CreateAttributes Then
                    Dim def As BlockTableRecord = CType(TrAct.GetObject(defId, OpenMode.ForRead), BlockTableRecord)
                    If def.HasAttributeDefinitions Then
                        For Each id As ObjectId In def
                            Dim ad As AttributeDefinition = TryCast(TrAct.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                            If ad Is Nothing OrElse ad.Constant Then Continue For
                            Dim ar As New AttributeReference()
                            ar.SetAttributeFromBlock(ad, br.BlockTransform)
                            ar.TextString = ad.TextString
                            If Not LayerID.IsNull AndAlso LayerID.IsValid AndAlso ad.Layer = "0" Then ar.LayerId = LayerID
                            br.AttributeCollection.AppendAttribute(ar)
                            TrAct.AddNewlyCreatedDBObject(ar, True)
                        Next
                    End If
                End If
                Return newId
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Fehler beim Einfügen von Block '" & BlockName & "'", ex, MsgType, False, Nothing)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>As above for a document: without transaction an own one is used and committed, without space the model space.</summary>
        Public Function BlockRefInsert(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, ByVal BlockName As String,
                                       ByVal InsertPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d,
                                       ByVal Rotation As Double, ByVal CreateAttributes As Boolean,
                                       ByVal MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
            Dim sp As BlockTableRecord = Space
            Dim db As Database = AcadDoc.Database
            Return inTransaction(Of ObjectId)(TrAct, db,
                Function(tr)
                    Dim target As BlockTableRecord = If(sp, getModelSpace(tr, db, OpenMode.ForWrite))
                    Return BlockRefInsert(tr, target, BlockName, InsertPoint, LayerID, Scale, Rotation, CreateAttributes, MsgType)
                End Function)
        End Function

        Public Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal Tag As String, ByVal Mode As OpenMode) As AttributeReference
            If AttColl Is Nothing Then Return Nothing
            For Each id As ObjectId In AttColl
                If id.IsErased Then Continue For
                Dim ar As AttributeReference = TryCast(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference)
                If ar IsNot Nothing AndAlso String.Equals(ar.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then
                    If Mode = OpenMode.ForWrite AndAlso Not ar.IsWriteEnabled Then ar.UpgradeOpen()
                    Return ar
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Text of the attribute with the tag; "" when the block has none.</summary>
        Public Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal Tag As String) As String
            Dim ar As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForRead)
            If ar Is Nothing Then Return ""
            Return ar.TextString
        End Function

        ''' <summary>Sets the text of the attribute(s) with the tag (all of them with AllMatching). False when none was found (reported with ReportMissing).</summary>
        Public Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String,
                                            Optional ByVal AllMatching As Boolean = True, Optional ByVal ReportMissing As Boolean = False) As Boolean
            Dim found As Boolean = False
            If AttColl IsNot Nothing Then
                For Each id As ObjectId In AttColl
                    If id.IsErased Then Continue For
                    Dim ar As AttributeReference = TryCast(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference)
                    If ar Is Nothing OrElse Not String.Equals(ar.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ar.UpgradeOpen()
                    ar.TextString = If(Value, "")
                    found = True
                    If Not AllMatching Then Exit For
                Next
            End If
            If Not found AndAlso ReportMissing Then TORTERIOMessaging.MessageAdd2("Attribut '" & Tag & "' nicht gefunden")
            Return found
        End Function

        ''' <summary>Scales the reference uniformly to the new scale about its insertion point, attributes included.</summary>
        Public Sub BlockRefScale(ByRef TrAct As Transaction, ByRef BlockRef As BlockReference, ByVal NewScale As Double)
            If BlockRef Is Nothing OrElse NewScale <= 0 Then Return
            Dim old As Double = BlockRef.ScaleFactors.X
            If old = 0 Then Return
            Dim m As Matrix3d = Matrix3d.Scaling(NewScale / old, BlockRef.Position)
            If Not BlockRef.IsWriteEnabled Then BlockRef.UpgradeOpen()
            BlockRef.ScaleFactors = New Scale3d(NewScale, BlockRef.ScaleFactors.Y / old * NewScale, BlockRef.ScaleFactors.Z / old * NewScale)
            For Each id As ObjectId In BlockRef.AttributeCollection
                Dim ar As AttributeReference = CType(TrAct.GetObject(id, OpenMode.ForWrite), AttributeReference)
                ar.TransformBy(m)
            Next
        End Sub

        ''' <summary>Moves the reference, attributes included, to the new insertion point.</summary>
        Public Sub BlockRefMove(ByRef TrAct As Transaction, ByRef BlockRef As BlockReference, ByVal NewPosition As Point3d)
            If BlockRef Is Nothing Then Return
            Dim m As Matrix3d = Matrix3d.Displacement(BlockRef.Position.GetVectorTo(NewPosition))
            If Not BlockRef.IsWriteEnabled Then BlockRef.UpgradeOpen()
            BlockRef.Position = NewPosition
            For Each id As ObjectId In BlockRef.AttributeCollection
                Dim ar As AttributeReference = CType(TrAct.GetObject(id, OpenMode.ForWrite), AttributeReference)
                ar.TransformBy(m)
            Next
        End Sub

        ''' <summary>
        ''' Extents of the reference: its geometry and, with IncludeAttributes, its attributes (only the visible ones with OnlyVisible).
        ''' </summary>
        Public Function getBlockRefExtents(ByRef TrAct As Transaction, ByRef BlockRef As BlockReference, ByVal IncludeAttributes As Boolean,
                                           ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d, ByVal OnlyVisible As Boolean) As Boolean
            If BlockRef Is Nothing Then Return False
            Dim ext As Extents3d
            If IncludeAttributes Then
                ext = BlockRef.GeometricExtents
            Else
                ' the host's extents of a reference hold its attributes: without them, the definition's geometry as placed
                Dim d() As Point3d = BlockDefExtents(TrAct, BlockRef.BlockTableRecord, False)
                ext = New Extents3d(d(0), d(1))
                ext.TransformBy(BlockRef.BlockTransform)
            End If
            If IncludeAttributes Then
                For Each id As ObjectId In BlockRef.AttributeCollection
                    If id.IsErased Then Continue For
                    Dim ar As AttributeReference = CType(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference)
                    If OnlyVisible AndAlso (ar.Invisible OrElse Not ar.Visible) Then Continue For
                    If String.IsNullOrEmpty(ar.TextString) Then Continue For
                    Try
                        ext.AddExtents(ar.GeometricExtents)
                    Catch ex As System.Exception
                    End Try
                Next
            End If
            MinPoint = ext.MinPoint
            MaxPoint = ext.MaxPoint
            Return True
        End Function

        ''' <summary>
        ''' Explodes the reference into its owner space: the parts of the definition transformed like the reference (the
        ''' host gives visible attributes as texts). The reference itself stays (the callers erase it). Returns the new entities.
        ''' </summary>
        Public Function BlockRefExplode(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByRef BlockRef As BlockReference) As DBObjectCollection
            Return explodeInto(TrAct, BlockRef, False)
        End Function

        ''' <summary>Explodes the reference completely (nested references too) into its space and erases it.</summary>
        Public Function BlockRefExplode2(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByRef BlockRef As BlockReference) As DBObjectCollection
            Dim ret As DBObjectCollection = explodeInto(TrAct, BlockRef, True)
            If Not BlockRef.IsWriteEnabled Then BlockRef.UpgradeOpen()
            BlockRef.Erase(True)
            Return ret
        End Function

        Private Function explodeInto(ByVal TrAct As Transaction, ByVal BlockRef As BlockReference, ByVal Nested As Boolean) As DBObjectCollection
            Dim ret As New DBObjectCollection()
            If BlockRef Is Nothing Then Return ret
            Dim space As BlockTableRecord = CType(TrAct.GetObject(BlockRef.OwnerId, OpenMode.ForWrite), BlockTableRecord)
            Dim parts As New DBObjectCollection()
            BlockRef.Explode(parts)
            Dim queue As New Queue(Of DBObject)(parts.Cast(Of DBObject))
            While queue.Count > 0
                Dim o As DBObject = queue.Dequeue()
                If TypeOf o Is AttributeDefinition Then
                    o.Dispose()
                    Continue While
                End If
                If Nested AndAlso TypeOf o Is BlockReference Then
                    Dim sub1 As New DBObjectCollection()
                    CType(o, BlockReference).Explode(sub1)
                    For Each s As DBObject In sub1
                        queue.Enqueue(s)
                    Next
                    o.Dispose()
                    Continue While
                End If
                Dim ent As Entity = TryCast(o, Entity)
                If ent Is Nothing Then Continue While
                space.AppendEntity(ent)
                TrAct.AddNewlyCreatedDBObject(ent, True)
                ret.Add(ent)
            End While
            Return ret
        End Function

#End Region

#Region "Texts"

        Private Function isLeftBase(ByVal Txt As DBText) As Boolean
            Return Txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Txt.VerticalMode = TextVerticalMode.TextBase
        End Function

        ''' <summary>The point that places the text: Position for left/baseline texts, else the alignment point.</summary>
        Public Function getTextPositionPoint(ByRef Txt As DBText) As Point3d
            If isLeftBase(Txt) Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        ''' <summary>Like getTextPositionPoint, but for aligned/fitted texts the middle between their two base points.</summary>
        Public Function getTextPositionPoint2(ByRef Txt As DBText) As Point3d
            If Txt.HorizontalMode = TextHorizontalMode.TextAlign OrElse Txt.HorizontalMode = TextHorizontalMode.TextFit Then
                Dim a As Point3d = Txt.Position
                Dim b As Point3d = Txt.AlignmentPoint
                Return New Point3d((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2)
            End If
            Return getTextPositionPoint(Txt)
        End Function

        ''' <summary>Places the text by the point getTextPositionPoint returns.</summary>
        Public Sub setPositionPoint(ByRef Txt As DBText, ByVal NewPoint As Point3d)
            If Not Txt.IsWriteEnabled Then Txt.UpgradeOpen()
            If isLeftBase(Txt) Then
                Txt.Position = NewPoint
            Else
                Txt.AlignmentPoint = NewPoint
                Txt.AdjustAlignment(Txt.Database)
            End If
        End Sub

        ''' <summary>
        ''' Makes the text readable: a text whose direction points to the left (rotation beyond the limit angle, 90 degrees
        ''' or LimitDegrees when greater than 1) is turned by 180 degrees about the point (or the middle of its text box).
        ''' </summary>
        Public Sub TextLesbarWCS(ByRef Txt As DBText, ByVal LimitDegrees As Integer, Optional ByVal RotationCenter As Object = Nothing)
            If Txt Is Nothing Then Return
            Dim lim As Double = If(LimitDegrees > 1, LimitDegrees, 90) * Math.PI / 180.0
            Dim rot As Double = Txt.Rotation Mod (2 * Math.PI)
            If rot < 0 Then rot += 2 * Math.PI
            Dim eps As Double = 0.000000001
            If rot > lim + eps AndAlso rot <= lim + Math.PI + eps Then
                Dim center As Point3d
                If RotationCenter IsNot Nothing AndAlso TypeOf RotationCenter Is Point3d Then
                    center = CType(RotationCenter, Point3d)
                Else
                    ' about the middle of its text box, so the text keeps its place
                    Dim box As Polyline = CType(getStringBorder(Txt), Polyline)
                    Dim a As Point3d = box.GetPoint3dAt(0), c As Point3d = box.GetPoint3dAt(2)
                    box.Dispose()
                    center = New Point3d((a.X + c.X) / 2, (a.Y + c.Y) / 2, (a.Z + c.Z) / 2)
                End If
                If Not Txt.IsWriteEnabled Then Txt.UpgradeOpen()
                Txt.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, center))
            End If
        End Sub

        ''' <summary>Closed rectangle around the text along its direction (the text box).</summary>
        Public Function getStringBorder(ByRef Txt As DBText) As Curve
            Dim tmp As DBText = CType(Txt.Clone(), DBText)
            Dim pivot As Point3d = tmp.Position
            Dim rot As Double = tmp.Rotation
            tmp.TransformBy(Matrix3d.Rotation(-rot, Vector3d.ZAxis, pivot))
            Dim ext As Extents3d = tmp.GeometricExtents
            tmp.Dispose()
            Dim pl As New Polyline()
            pl.AddVertexAt(0, New Point2d(ext.MinPoint.X, ext.MinPoint.Y), 0, 0, 0)
            pl.AddVertexAt(1, New Point2d(ext.MaxPoint.X, ext.MinPoint.Y), 0, 0, 0)
            pl.AddVertexAt(2, New Point2d(ext.MaxPoint.X, ext.MaxPoint.Y), 0, 0, 0)
            pl.AddVertexAt(3, New Point2d(ext.MinPoint.X, ext.MaxPoint.Y), 0, 0, 0)
            pl.Closed = True
            pl.Elevation = Txt.Position.Z
            pl.TransformBy(Matrix3d.Rotation(rot, Vector3d.ZAxis, pivot))
            Return pl
        End Function

#End Region

    End Module

End Namespace
