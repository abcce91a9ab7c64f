' Stand-in for the CAD host (AutoCAD .NET API): copying objects between drawings (WblockCloneObjects, Wblock, Insert)
' and loading linetypes. Not the real product.
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class Database
        Private _insbase As Point3d

        Public Property Insbase As Point3d
            Get
                Return _insbase
            End Get
            Set(value As Point3d)
                _insbase = value
            End Set
        End Property

        ''' <summary>Adds a copied object under a handle reserved for it, fires ObjectAppended.</summary>
        Private Sub AddCopied(obj As DBObject, h As Long, owner As ObjectId)
            obj.AttachTo(Me, h, owner)
            _objects(h) = obj
            _tm.TopTransaction?.NoteNew(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
        End Sub

        ''' <summary>Ids held in the fields of an object (also inside lists).</summary>
        Private Shared Function ReferencedIds(o As DBObject) As List(Of ObjectId)
            Dim res As New List(Of ObjectId)
            For Each f In Codec.Fields(o.GetType)
                Dim v = f.GetValue(o)
                If TypeOf v Is ObjectId Then
                    res.Add(CType(v, ObjectId))
                ElseIf TypeOf v Is IEnumerable(Of ObjectId) Then
                    res.AddRange(CType(v, IEnumerable(Of ObjectId)))
                End If
            Next
            Return res.Where(Function(i) Not i.IsNull AndAlso i.IsValid).ToList
        End Function

        ''' <summary>The object and everything it owns (attributes, block entities, extension dictionaries, mesh vertices ...).</summary>
        Private Shared Sub CollectOwned(o As DBObject, family As List(Of DBObject))
            If family.Contains(o) Then Return
            family.Add(o)
            For Each i In ReferencedIds(o)
                Dim t = i.Target
                If t IsNot Nothing AndAlso t.OwnerId = o.ObjectId AndAlso Not t.IsErased Then CollectOwned(t, family)
            Next
        End Sub

        Private Function TableFor(rec As SymbolTableRecord) As SymbolTable
            Dim id As ObjectId
            Select Case True
                Case TypeOf rec Is BlockTableRecord : id = _blockTableId
                Case TypeOf rec Is LayerTableRecord : id = _layerTableId
                Case TypeOf rec Is RegAppTableRecord : id = _regAppTableId
                Case TypeOf rec Is LinetypeTableRecord : id = _linetypeTableId
                Case Else : id = _textStyleTableId
            End Select
            Return CType(id.Target, SymbolTable)
        End Function

        ''' <summary>Copies an object (with what it owns) from another database (or this one) into this database.
        ''' Symbol table records it refers to (layers, linetypes, blocks, text styles) are taken by name or copied.</summary>
        Friend Function CopyIn(src As DBObject, newOwner As ObjectId, map As Dictionary(Of Long, Long), srcMap As IdMapping) As DBObject
            Dim family As New List(Of DBObject)
            CollectOwned(src, family)
            For Each o In family
                If Not map.ContainsKey(o.HandleValue) Then map(o.HandleValue) = NewHandle()
            Next
            Dim sameDb = src.Database Is Me
            If Not sameDb Then
                For Each o In family
                    For Each i In ReferencedIds(o)
                        If map.ContainsKey(i.HandleValue) Then Continue For
                        Dim rec = TryCast(i.Target, SymbolTableRecord)
                        If rec IsNot Nothing AndAlso i.Target.OwnerId <> o.ObjectId Then map(i.HandleValue) = RecordByName(rec, map, srcMap).HandleValue
                    Next
                    Dim ent = TryCast(o, Entity)
                    If ent IsNot Nothing Then
                        EnsureRecord(src.Database, src.Database.LayerTableId, ent.Layer, map, srcMap)
                        EnsureRecord(src.Database, src.Database.LinetypeTableId, ent.Linetype, map, srcMap)
                    End If
                Next
            End If
            Dim ctx As New Codec.Ctx With {.Db = Me, .SameDb = sameDb, .Map = map}
            Dim result As DBObject = Nothing
            For Each o In family
                Dim c = CType(Codec.NewFromLine(Codec.ObjectLine(o), ctx), DBObject)
                Dim owner = If(o Is src, newOwner, New ObjectId(Me, If(map.ContainsKey(o.OwnerId.HandleValue), map(o.OwnerId.HandleValue), 0)))
                AddCopied(c, map(o.HandleValue), owner)
                srcMap?.Add(New IdPair(o.ObjectId, c.ObjectId, True))
                If o Is src Then result = c
            Next
            Return result
        End Function

        ''' <summary>The record of the same name in this database; copied in when missing.</summary>
        Private Function RecordByName(rec As SymbolTableRecord, map As Dictionary(Of Long, Long), srcMap As IdMapping) As ObjectId
            Dim table = TableFor(rec)
            If table.Has(rec.Name) Then Return table(rec.Name)
            Dim c = CType(CopyIn(rec, table.ObjectId, map, srcMap), SymbolTableRecord)
            table.AddExisting(c.ObjectId)
            Return c.ObjectId
        End Function

        Private Sub EnsureRecord(srcDb As Database, srcTableId As ObjectId, name As String, map As Dictionary(Of Long, Long), srcMap As IdMapping)
            Dim st = TryCast(srcTableId.Target, SymbolTable)
            If st Is Nothing OrElse Not st.Has(name) Then Return
            RecordByName(CType(st(name).Target, SymbolTableRecord), map, srcMap)
        End Sub

        ''' <summary>Copies objects of another database into this one: entities into the owner block, symbol table
        ''' records into their table (existing names: Ignore keeps them, Replace takes the new contents).</summary>
        ''' <remarks>Called on the source database; the owner id tells the destination database.</remarks>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            If id.IsNull OrElse id.Target Is Nothing Then Throw AcErr("NullObjectId")
            id.Database.CloneObjectsHere(identifiers, id, mapping, cloning)
        End Sub

        Private Sub CloneObjectsHere(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning)
            Dim owner = id.Target
            Dim map As New Dictionary(Of Long, Long)
            owner.WillChange()
            For Each sid In identifiers
                Dim src = sid.Target
                If src Is Nothing OrElse src.IsErased Then Continue For
                Dim rec = TryCast(src, SymbolTableRecord)
                If rec IsNot Nothing AndAlso TypeOf owner Is SymbolTable Then
                    Dim table = CType(owner, SymbolTable)
                    If table.Has(rec.Name) Then
                        Dim existing = table(rec.Name)
                        If cloning = DuplicateRecordCloning.Replace Then
                            CType(existing.Target, DBObject).Erase()
                            Dim c = CopyIn(src, table.ObjectId, map, mapping)
                            table.AddExisting(c.ObjectId)
                        Else
                            map(src.HandleValue) = existing.HandleValue
                            mapping?.Add(New IdPair(sid, existing, False))
                        End If
                    Else
                        Dim c = CopyIn(src, table.ObjectId, map, mapping)
                        table.AddExisting(c.ObjectId)
                    End If
                ElseIf TypeOf owner Is BlockTableRecord AndAlso TypeOf src Is Entity Then
                    Dim c = CopyIn(src, id, map, mapping)
                    CType(owner, BlockTableRecord).EntityIds.Add(c.ObjectId)
                ElseIf TypeOf owner Is DBDictionary Then
                    Dim srcDict = TryCast(src.OwnerId.Target, DBDictionary)
                    Dim key = If(srcDict Is Nothing, src.Handle.ToString, srcDict.KeyOf(sid))
                    Dim c = CopyIn(src, id, map, mapping)
                    CType(owner, DBDictionary).SetAt(key, c)
                Else
                    Throw AcErr("WrongObjectType")
                End If
            Next
        End Sub

        ''' <summary>
        ''' The deferTranslation argument is ignored in this stub, and ids are always translated at
        ''' once, unlike AutoCAD, where passing true leaves the translation of the copied objects'
        ''' references for the caller to finish.
        ''' </summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning)
            WblockCloneObjects(identifiers, id, mapping, cloning, False)
        End Sub

        ''' <summary>Writes the entities (of this database) into the model space of outputDb; the base point becomes its INSBASE.</summary>
        Public Sub Wblock(outputDb As Database, outObjIds As ObjectIdCollection, basePoint As Point3d, cloning As DuplicateRecordCloning)
            Dim ms = outputDb.ModelSpaceId
            If ms.IsNull Then Throw AcErr("InvalidInput")
            Dim blocks As New ObjectIdCollection, ents As New ObjectIdCollection
            For Each i In outObjIds
                If TypeOf i.Target Is BlockTableRecord Then blocks.Add(i) Else ents.Add(i)
            Next
            If blocks.Count > 0 Then WblockCloneObjects(blocks, outputDb.BlockTableId, New IdMapping, cloning, False)
            If ents.Count > 0 Then WblockCloneObjects(ents, ms, New IdMapping, cloning, False)
            outputDb.Insbase = basePoint
        End Sub

        ''' <summary>A new database holding a copy of this one.</summary>
        Public Function Wblock() As Database
            Dim db As New Database(False, True)
            Dim ctx As New Codec.Ctx With {.Db = db}
            Codec.ReadInto(db, HeaderLine(), ctx)
            For Each o In _objects.Values.Where(Function(x) Not x.IsErased).ToList
                Dim c = CType(Codec.NewFromLine(Codec.ObjectLine(o), ctx), DBObject)
                db.Register(c, c.HandleValue)
            Next
            Return db
        End Function

        ''' <summary>Defines (or redefines) the block of the name from the model space of another database; returns its id.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' The preserveSourceDatabase flag is ignored here, and the source database is never
            ' altered, whereas in AutoCAD passing false lets the call consume or modify the source
            ' database.
            Dim bt = CType(_blockTableId.Target, BlockTable)
            bt.WillChange()
            Dim btr As BlockTableRecord
            If bt.Has(blockName) Then
                btr = CType(bt(blockName).Target, BlockTableRecord)
                btr.WillChange()
                For Each i In btr.EntityIds.ToList
                    If i.IsValid AndAlso Not i.IsErased Then CType(i.Target, DBObject).Erase()
                Next
                btr.EntityIds.Clear()
            Else
                btr = New BlockTableRecord With {.Name = blockName}
                bt.AddRecord(btr)
            End If
            btr.Origin = dataBase.Insbase
            Dim srcMs = CType(dataBase.ModelSpaceId.Target, BlockTableRecord)
            Dim map As New Dictionary(Of Long, Long)
            For Each i In srcMs
                Dim c = CopyIn(i.Target, btr.ObjectId, map, Nothing)
                btr.EntityIds.Add(c.ObjectId)
            Next
            Return btr.ObjectId
        End Function

        ''' <summary>Loads a linetype definition ("*NAME,description" lines) from a .lin file found in the support folders.</summary>
        Public Sub LoadLineTypeFile(ltypeName As String, filename As String)
            Dim full = HostApplicationServices.Current.FindFile(filename, Me, FindFileHint.Default)
            Dim lt = CType(_linetypeTableId.Target, LinetypeTable)
            Dim found = False
            ' Only each "*NAME,description" header line is read, so the records added here carry a
            ' name and an ASCII description but no dash pattern, unlike AutoCAD, which also loads
            ' the pattern definition that follows the header.
            For Each line In IO.File.ReadAllLines(full)
                If Not line.StartsWith("*") Then Continue For
                Dim k = line.IndexOf(","c)
                Dim name = If(k < 0, line.Substring(1), line.Substring(1, k - 1)).Trim
                If Not (ltypeName = "*" OrElse String.Equals(name, ltypeName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                found = True
                ' A linetype whose name is already in the table is skipped silently in this stub,
                ' while AutoCAD reports a duplicate record name in that case.
                If lt.Has(name) Then Continue For
                lt.AddRecord(New LinetypeTableRecord With {.Name = name, .AsciiDescription = If(k < 0, "", line.Substring(k + 1).Trim)})
            Next
            If Not found Then Throw AcErr("UndefinedLineType")
        End Sub
    End Class

    Partial Public MustInherit Class SymbolTable
        Friend Sub AddExisting(id As ObjectId)
            WillChange()
            _records.Add(id)
        End Sub
    End Class

    Partial Public Class DBDictionary
        Friend Function KeyOf(id As ObjectId) As String
            Dim i = _ids.IndexOf(id)
            Return If(i < 0, id.Handle.ToString, _keys(i))
        End Function
    End Class
End Namespace
