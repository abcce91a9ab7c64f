' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: drawing tools (TORTERIOAcTools) - objects, layers, styles, extents, draw order. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    Partial Public Module TORTERIOAcTools

#Region "Model space, objects, handles"

        Public Function getModelSpace(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = CType(TrAct.GetObject(AcadDB.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(bt(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        Public Function getModelSpaceID(ByRef AcadDB As Database) As ObjectId
            Using tr As Transaction = AcadDB.TransactionManager.StartTransaction()
                Dim bt As BlockTable = CType(tr.GetObject(AcadDB.BlockTableId, OpenMode.ForRead), BlockTable)
                Return bt(BlockTableRecord.ModelSpace)
            End Using
        End Function

        ''' <summary>Object id for a handle given as hexadecimal text (e.g. "2A3F"); Null when unknown.</summary>
        Public Function getObjectIDByHandle(ByRef AcadDB As Database, ByVal HandleHex As String) As ObjectId
            If AcadDB Is Nothing OrElse String.IsNullOrEmpty(HandleHex) Then Return ObjectId.Null
            Dim val As Long
            Try
                val = Convert.ToInt64(HandleHex.Trim, 16)
            Catch ex As System.Exception
                Return ObjectId.Null
            End Try
            Return getObjectIDByHandle(AcadDB, val)
        End Function

        ''' <summary>Object id for a handle value; Null when unknown.</summary>
        Public Function getObjectIDByHandle(ByRef AcadDB As Database, ByVal HandleValue As Long) As ObjectId
            If AcadDB Is Nothing OrElse HandleValue <= 0 Then Return ObjectId.Null
            Try
                Return AcadDB.GetObjectId(False, New Handle(HandleValue), 0)
            Catch ex As System.Exception
                Return ObjectId.Null
            End Try
        End Function

        Public Function getObjectByHandle(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal HandleHex As String, ByVal Mode As OpenMode) As DBObject
            Return getObjectByObjectID(TrAct, getObjectIDByHandle(AcadDB, HandleHex), Mode)
        End Function

        Public Function getObjectByHandle(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal HandleValue As Long, ByVal Mode As OpenMode) As DBObject
            Return getObjectByObjectID(TrAct, getObjectIDByHandle(AcadDB, HandleValue), Mode)
        End Function

        ''' <summary>Opens the object in the transaction (also on locked layers); Nothing for null or erased ids. Without a transaction the object is read in a short one of its own.</summary>
        Public Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As DBObject
            If ObjID.IsNull OrElse Not ObjID.IsValid OrElse ObjID.IsErased Then Return Nothing
            If TrAct Is Nothing Then
                Using tOwn As Transaction = ObjID.Database.TransactionManager.StartTransaction()
                    Dim tObj As DBObject = tOwn.GetObject(ObjID, Mode, False, True)
                    tOwn.Commit()
                    Return tObj
                End Using
            End If
            Return TrAct.GetObject(ObjID, Mode, False, True)
        End Function

        Public Function getEntityByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As Entity
            Return TryCast(getObjectByObjectID(TrAct, ObjID, Mode), Entity)
        End Function

        ''' <summary>Id of the named entry of a dictionary; Null when missing.</summary>
        Public Function getDBDictSubelement(ByRef Dict As DBDictionary, ByVal EntryName As String) As ObjectId
            If Dict Is Nothing OrElse Not Dict.Contains(EntryName) Then Return ObjectId.Null
            Return Dict.GetAt(EntryName)
        End Function

#End Region

#Region "Layers and styles"

        ''' <summary>
        ''' Returns the id of the layer, creating it when missing. The properties are given to a new layer only;
        ''' an existing layer is only switched on and thawed when IsOn is set.
        ''' </summary>
        Public Function createLayer(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal LayerName As String, ByVal ColorIndex As Short,
                                    Optional ByVal TrueColor As Integer = -1,
                                    Optional ByVal LineWeightValue As Double = 0,
                                    Optional ByVal LineTypeName As String = "",
                                    Optional ByVal IsPlottable As Boolean = True,
                                    Optional ByVal IsOn As Boolean = True,
                                    Optional ByVal TransparencyPercent As Short = 0) As ObjectId
            If String.IsNullOrEmpty(LayerName) Then Return ObjectId.Null
            Dim lt As LayerTable = CType(TrAct.GetObject(AcadDB.LayerTableId, OpenMode.ForRead), LayerTable)
            If lt.Has(LayerName) Then
                Dim id As ObjectId = lt(LayerName)
                If IsOn Then
                    Dim ltr As LayerTableRecord = CType(TrAct.GetObject(id, OpenMode.ForRead), LayerTableRecord)
                    If ltr.IsOff OrElse ltr.IsFrozen Then
                        ltr.UpgradeOpen()
                        ltr.IsOff = False
                        If ltr.IsFrozen AndAlso id <> AcadDB.Clayer Then ltr.IsFrozen = False
                    End If
                End If
                Return id
            End If
            Dim newLayer As New LayerTableRecord()
            newLayer.Name = LayerName
            newLayer.Color = makeColor(ColorIndex, TrueColor)
            If LineWeightValue > 0 Then newLayer.LineWeight = CType(CInt(LineWeightValue), LineWeight)
            If Not String.IsNullOrEmpty(LineTypeName) Then
                Dim ltt As LinetypeTable = CType(TrAct.GetObject(AcadDB.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                If ltt.Has(LineTypeName) Then newLayer.LinetypeObjectId = ltt(LineTypeName)
            End If
            newLayer.IsPlottable = IsPlottable
            newLayer.IsOff = Not IsOn
            If TransparencyPercent > 0 Then
                newLayer.Transparency = New Autodesk.AutoCAD.Colors.Transparency(CByte(Math.Round(255 * (100 - Math.Min(90, CInt(TransparencyPercent))) / 100.0)))
            End If
            lt.UpgradeOpen()
            Dim newId As ObjectId = lt.Add(newLayer)
            TrAct.AddNewlyCreatedDBObject(newLayer, True)
            Return newId
        End Function

        Private Function makeColor(ByVal ColorIndex As Short, ByVal TrueColor As Integer) As Autodesk.AutoCAD.Colors.Color
            If TrueColor >= 0 Then
                Return Autodesk.AutoCAD.Colors.Color.FromRgb(CByte((TrueColor >> 16) And &HFF), CByte((TrueColor >> 8) And &HFF), CByte(TrueColor And &HFF))
            End If
            Dim idx As Short = ColorIndex
            If idx < 0 OrElse idx > 256 Then idx = 7
            Return Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, idx)
        End Function

        ''' <summary>Puts the entity on the layer (created with the given properties when missing).</summary>
        Public Function setEntLayer(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByRef Ent As Entity, ByVal LayerName As String,
                                    ByVal ColorIndex As Short, ByVal TrueColor As Integer, ByVal LineWeightValue As Double, ByVal LineTypeName As String,
                                    ByVal IsPlottable As Boolean, ByVal TransparencyPercent As Short) As Boolean
            If Ent Is Nothing Then Return False
            Dim id As ObjectId = createLayer(TrAct, AcadDB, LayerName, ColorIndex, TrueColor, LineWeightValue, LineTypeName, IsPlottable, True, TransparencyPercent)
            If id.IsNull Then Return False
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            Ent.LayerId = id
            Return True
        End Function

        ''' <summary>
        ''' Makes sure no entity lies on the layer (model and paper spaces). With Ask the user is asked first on the command
        ''' line (QuestionText, then QuestionTitle with the keywords Ja/Nein) whether the existing entities may be erased; with
        ''' DoErase they are erased. True when the layer is empty afterwards.
        ''' </summary>
        Public Function cleanLayer(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal LayerName As String,
                                   Optional ByVal QuestionText As String = Nothing,
                                   Optional ByVal QuestionTitle As String = Nothing,
                                   Optional ByVal Ask As Boolean = False,
                                   Optional ByVal DoErase As Boolean = True) As Boolean
            Dim db As Database = AcadDoc.Database
            Dim found As New List(Of ObjectId)
            Dim bt As BlockTable = CType(TrAct.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each btrId As ObjectId In bt
                Dim btr As BlockTableRecord = CType(TrAct.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                If Not btr.IsLayout Then Continue For
                For Each entId As ObjectId In btr
                    If entId.IsErased Then Continue For
                    Dim ent As Entity = TryCast(TrAct.GetObject(entId, OpenMode.ForRead), Entity)
                    If ent IsNot Nothing AndAlso String.Equals(ent.Layer, LayerName, StringComparison.OrdinalIgnoreCase) Then found.Add(entId)
                Next
            Next
            If found.Count = 0 Then Return True
            If Ask Then
                AcadDoc.Editor.WriteMessage(vbLf & If(QuestionText, "") & " (" & found.Count.ToString & " Objekt(e) auf Layer '" & LayerName & "')")
                Dim pko As New PromptKeywordOptions(vbLf & If(String.IsNullOrEmpty(QuestionTitle), "Löschen?", QuestionTitle))
                pko.Keywords.Add("Ja")
                pko.Keywords.Add("Nein")
                pko.Keywords.Default = "Nein"
                pko.AllowNone = True
                Dim res As PromptResult = AcadDoc.Editor.GetKeywords(pko)
                If res.Status <> PromptStatus.OK OrElse res.StringResult <> "Ja" Then Return False
            End If
            If Not DoErase Then Return False
            For Each entId As ObjectId In found
                Dim ent As Entity = CType(TrAct.GetObject(entId, OpenMode.ForWrite, False, True), Entity)
                ent.Erase(True)
            Next
            Return True
        End Function

        ''' <summary>Returns the id of the text style, creating it (font file = style name when it names a font) when missing.</summary>
        Public Function createTextStyle(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal StyleName As String) As ObjectId
            If String.IsNullOrEmpty(StyleName) Then Return ObjectId.Null
            Dim tst As TextStyleTable = CType(TrAct.GetObject(AcadDB.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
            If tst.Has(StyleName) Then Return tst(StyleName)
            Dim rec As New TextStyleTableRecord()
            rec.Name = StyleName
            Dim fontFile As String = StyleName
            If Not (fontFile.EndsWith(".shx", StringComparison.OrdinalIgnoreCase) OrElse fontFile.EndsWith(".ttf", StringComparison.OrdinalIgnoreCase)) Then fontFile = "txt.shx"
            rec.FileName = fontFile
            rec.TextSize = 0
            rec.XScale = 1.0
            tst.UpgradeOpen()
            Dim id As ObjectId = tst.Add(rec)
            TrAct.AddNewlyCreatedDBObject(rec, True)
            Return id
        End Function

        Public Function setTextStyle(ByRef Txt As DBText, ByVal StyleID As ObjectId) As Boolean
            If Txt Is Nothing OrElse StyleID.IsNull Then Return False
            If Not Txt.IsWriteEnabled Then Txt.UpgradeOpen()
            Txt.TextStyleId = StyleID
            Return True
        End Function

#End Region

#Region "Highlight and draw order"

        Public Sub setObjectHighlight(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal HighlightOn As Boolean)
            Dim ent As Entity = getEntityByObjectID(TrAct, ObjID, OpenMode.ForRead)
            setObjectHighlight(ent, HighlightOn)
        End Sub

        Public Sub setObjectHighlight(ByRef Ent As Entity, ByVal HighlightOn As Boolean)
            If Ent Is Nothing Then Return
            If HighlightOn Then
                Ent.Highlight()
            Else
                Ent.Unhighlight()
            End If
        End Sub

        Private Class DrawOrderRequest
            Public Doc As Document
            Public ObjID As ObjectId
            Public ToBottom As Boolean
        End Class

        Private ReadOnly pDrawOrderQueue As New List(Of DrawOrderRequest)

        ''' <summary>
        ''' Moves the object to the bottom (ToBottom) or to the top (ToTop, or neither: on top in the order of the calls) of the draw
        ''' order of its space. With Deferred the move is queued and done by DrawOrder_DoNow.
        ''' </summary>
        Public Sub setObjectDrawOrder(ByRef AcadDoc As Document, ByVal ObjID As ObjectId, ByVal ToBottom As Boolean, ByVal ToTop As Boolean, ByVal Deferred As Boolean)
            If ObjID.IsNull Then Return
            Dim req As New DrawOrderRequest With {.Doc = AcadDoc, .ObjID = ObjID, .ToBottom = ToBottom AndAlso Not ToTop}
            If Deferred Then
                pDrawOrderQueue.Add(req)
            Else
                applyDrawOrder(New List(Of DrawOrderRequest) From {req}, Nothing)
            End If
        End Sub

        ''' <summary>Does the queued draw order moves (of the given document, or of all when Nothing) in the given or an own transaction.</summary>
        Public Sub DrawOrder_DoNow(ByRef AcadDoc As Document, ByRef TrAct As Transaction)
            Dim doc As Document = AcadDoc
            Dim todo As List(Of DrawOrderRequest) = pDrawOrderQueue.Where(Function(r) doc Is Nothing OrElse r.Doc Is doc).ToList()
            For Each r As DrawOrderRequest In todo
                pDrawOrderQueue.Remove(r)
            Next
            If todo.Count > 0 Then applyDrawOrder(todo, TrAct)
        End Sub

        Friend Sub DrawOrder_Clear()
            pDrawOrderQueue.Clear()
        End Sub

        Private Sub applyDrawOrder(ByVal Requests As List(Of DrawOrderRequest), ByVal TrAct As Transaction)
            For Each grp In Requests.Where(Function(r) r.ObjID.IsValid AndAlso Not r.ObjID.IsErased).GroupBy(Function(r) r.ObjID.Database)
                Dim db As Database = grp.Key
                Dim own As Boolean = TrAct Is Nothing
                Dim tr As Transaction = If(own, db.TransactionManager.StartTransaction(), TrAct)
                Try
                    For Each r As DrawOrderRequest In grp
                        Dim ent As Entity = TryCast(tr.GetObject(r.ObjID, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For
                        Dim space As BlockTableRecord = CType(tr.GetObject(ent.OwnerId, OpenMode.ForRead), BlockTableRecord)
                        Dim dot As DrawOrderTable = CType(tr.GetObject(space.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
                        Dim ids As New ObjectIdCollection()
                        ids.Add(r.ObjID)
                        If r.ToBottom Then
                            dot.MoveToBottom(ids)
                        Else
                            dot.MoveToTop(ids)
                        End If
                    Next
                    If own Then tr.Commit()
                Finally
                    If own Then tr.Dispose()
                End Try
            Next
        End Sub

#End Region

#Region "Extents"

        Public Function getAcadOrigExtents3D(ByRef Ent As Entity) As Extents3d
            Return Ent.GeometricExtents
        End Function

        ''' <summary>Drawing extents as {minX, minY, maxX, maxY}: from the entities of model space (FromEntities) or from EXTMIN/EXTMAX.</summary>
        Public Function getExtents(ByRef AcadDB As Database, ByVal FromEntities As Boolean) As Double()
            Dim ret(3) As Double
            Dim ext As Extents3d
            Dim have As Boolean = False
            If FromEntities Then
                Using tr As Transaction = AcadDB.TransactionManager.StartTransaction()
                    For Each id As ObjectId In getModelSpace(tr, AcadDB, OpenMode.ForRead)
                        If id.IsErased Then Continue For
                        Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For
                        addEntityExtents(ext, have, ent)
                    Next
                End Using
            End If
            If Not have Then ext = New Extents3d(AcadDB.Extmin, AcadDB.Extmax)
            ret(0) = ext.MinPoint.X
            ret(1) = ext.MinPoint.Y
            ret(2) = ext.MaxPoint.X
            ret(3) = ext.MaxPoint.Y
            Return ret
        End Function

        ''' <summary>Bounding box of an entity through its COM object (GetBoundingBox).</summary>
        Public Function getObjectExtents(ByRef ComEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity, ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d) As Boolean
            If ComEnt Is Nothing Then Return False
            Try
                Dim minObj As Object = Nothing
                Dim maxObj As Object = Nothing
                ComEnt.GetBoundingBox(minObj, maxObj)
                Dim mn As Double() = CType(minObj, Double())
                Dim mx As Double() = CType(maxObj, Double())
                MinPoint = New Point3d(mn(0), mn(1), mn(2))
                MaxPoint = New Point3d(mx(0), mx(1), mx(2))
                Return True
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Ermittlung der Objektgrenzen", ex)
                Return False
            End Try
        End Function

#End Region

    End Module

End Namespace
