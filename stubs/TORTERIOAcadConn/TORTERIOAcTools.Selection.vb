' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: drawing tools (TORTERIOAcTools) - prompts and selections. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    Partial Public Module TORTERIOAcTools

#Region "Prompts"

        ''' <summary>
        ''' Asks for a point (UCS). SnapMode sets OSMODE for the prompt (-1 keeps the current one). An empty input (Enter) ends
        ''' the prompt: with AllowNone it keeps the given point and counts as OK, without it counts as no point. Returns (and
        ''' sets PointOK to) True when a point was given.
        ''' </summary>
        Public Function getPoint(ByRef Ed As Editor, ByVal PromptText As String, ByRef Pnt As Point3d,
                                 Optional ByRef PointOK As Boolean = False,
                                 Optional ByVal SnapMode As Integer = -1,
                                 Optional ByVal AllowNone As Boolean = False) As Boolean
            PointOK = False
            Dim oldSnap As Object = setSnapMode(SnapMode)
            Try
                Dim ppo As New PromptPointOptions(vbLf & PromptText)
                ppo.AllowNone = True
                Dim res As PromptPointResult = Ed.GetPoint(ppo)
                If res.Status = PromptStatus.OK Then
                    Pnt = res.Value
                    PointOK = True
                ElseIf res.Status = PromptStatus.None AndAlso AllowNone Then
                    PointOK = True
                End If
            Finally
                restoreSnapMode(oldSnap)
            End Try
            Return PointOK
        End Function

        ''' <summary>Sets OSMODE to SnapMode for a prompt (SnapMode &lt; 0 keeps it); returns the value restoreSnapMode gives back (Nothing: unchanged).</summary>
        Private Function setSnapMode(ByVal SnapMode As Integer) As Object
            If SnapMode < 0 Then Return Nothing
            Dim oldSnap As Object = AcApp.GetSystemVariable("OSMODE")
            AcApp.SetSystemVariable("OSMODE", SnapMode)
            Return oldSnap
        End Function

        Private Sub restoreSnapMode(ByVal oldSnap As Object)
            If oldSnap IsNot Nothing Then AcApp.SetSystemVariable("OSMODE", oldSnap)
        End Sub

        ''' <summary>UCS point of the document's editor in world coordinates.</summary>
        Public Function getWcsPoint(ByRef AcadDoc As Document, ByVal UcsPoint As Point3d) As Point3d
            Return UcsPoint.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
        End Function

        ''' <summary>Asks for a number with the default offered; True when a value was entered or the default accepted.</summary>
        Public Function getDouble(ByRef Ed As Editor, ByVal PromptText As String, ByRef Value As Double, ByVal AllowZero As Boolean, ByVal AllowNegative As Boolean, ByVal DefaultValue As Double) As Boolean
            Dim pdo As New PromptDoubleOptions(vbLf & PromptText)
            pdo.AllowZero = AllowZero
            pdo.AllowNegative = AllowNegative
            pdo.DefaultValue = DefaultValue
            pdo.UseDefaultValue = True
            Dim res As PromptDoubleResult = Ed.GetDouble(pdo)
            If res.Status = PromptStatus.OK Then
                Value = res.Value
                Return True
            End If
            Return False
        End Function

        ''' <summary>Asks for a rotation angle (radians) from the base point; 0 when cancelled.</summary>
        Public Function getRotAngle(ByRef Ed As Editor, ByVal PromptText As String, ByVal BasePoint As Point3d, ByVal UseBasePoint As Boolean, ByVal SnapMode As Integer) As Double
            Dim oldSnap As Object = setSnapMode(SnapMode)
            Try
                Dim pao As New PromptAngleOptions(vbLf & PromptText)
                pao.BasePoint = BasePoint
                pao.UseBasePoint = UseBasePoint
                Dim res As PromptDoubleResult = Ed.GetAngle(pao)
                If res.Status = PromptStatus.OK Then Return res.Value
                Return 0
            Finally
                restoreSnapMode(oldSnap)
            End Try
        End Function

        ''' <summary>Asks for a window (two corners); the corners are added to the collection (WCS).</summary>
        Public Function getWindow(ByRef Ed As Editor, ByVal Prompt1 As String, ByVal Prompt2 As String, ByRef Corners As Point3dCollection) As Boolean
            Dim r1 As PromptPointResult = Ed.GetPoint(New PromptPointOptions(Prompt1))
            If r1.Status <> PromptStatus.OK Then Return False
            Dim r2 As PromptPointResult = Ed.GetCorner(New PromptCornerOptions(Prompt2, r1.Value))
            If r2.Status <> PromptStatus.OK Then Return False
            If Corners Is Nothing Then Corners = New Point3dCollection()
            Dim ucs As Matrix3d = Ed.CurrentUserCoordinateSystem
            Corners.Add(r1.Value.TransformBy(ucs))
            Corners.Add(r2.Value.TransformBy(ucs))
            Return True
        End Function

#End Region

#Region "Filters"

        ''' <summary>AutoCAD-like wildcard test: comma separated patterns with * ? #, "~" negates; empty pattern matches all.</summary>
        Friend Function wcMatch(ByVal Value As String, ByVal Pattern As String) As Boolean
            If String.IsNullOrEmpty(Pattern) Then Return True
            Dim v As String = If(Value, "").ToUpperInvariant
            For Each part As String In Pattern.Split(","c)
                Dim p As String = part.Trim.ToUpperInvariant
                If p.Length = 0 Then Continue For
                Dim negate As Boolean = p.StartsWith("~")
                If negate Then p = p.Substring(1)
                p = p.Replace("[", "[[]")
                Dim hit As Boolean = v Like p
                If hit Xor negate Then Return True
            Next
            Return False
        End Function

        Private Function buildFilter(ByVal DxfTypes As String, ByVal LayerFilter As String, ParamArray More() As TypedValue) As SelectionFilter
            Dim tv As New List(Of TypedValue)
            If Not String.IsNullOrEmpty(DxfTypes) AndAlso DxfTypes <> "*" Then tv.Add(New TypedValue(CInt(DxfCode.Start), DxfTypes))
            If Not String.IsNullOrEmpty(LayerFilter) AndAlso LayerFilter <> "*" Then tv.Add(New TypedValue(CInt(DxfCode.LayerName), LayerFilter))
            tv.AddRange(More)
            If tv.Count = 0 Then Return Nothing
            Return New SelectionFilter(tv.ToArray)
        End Function

        ''' <summary>True when the entity's class (DXF name, .NET name or full name) matches one of the wildcard patterns.</summary>
        Friend Function geomNameMatches(ByVal Ent As DBObject, ByVal Patterns As IEnumerable(Of String)) As Boolean
            If Ent Is Nothing Then Return False
            Dim names As String() = {Ent.GetType.Name, Ent.GetType.ToString, Ent.ObjectId.ObjectClass.DxfName}
            For Each p As String In Patterns
                If String.IsNullOrEmpty(p) Then Return True
                For Each n As String In names
                    If String.Equals(n, p, StringComparison.OrdinalIgnoreCase) OrElse wcMatch(n, p) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Selection by the filter: without UserSelect all objects of the drawing; else the user selects (the pick-first set is
        ''' taken instead when UseImplied is set and it holds matching objects). Nothing when nothing was selected.
        ''' </summary>
        Private Function runSelection(ByVal Ed As Editor, ByVal Filter As SelectionFilter, ByVal UseImplied As Boolean, ByVal UserSelect As Boolean,
                                      ByVal PromptText As String, ByVal Accept As Func(Of ObjectId, Boolean)) As SelectionSet
            Dim res As PromptSelectionResult
            If Not UserSelect Then
                res = If(Filter Is Nothing, Ed.SelectAll(), Ed.SelectAll(Filter))
            Else
                If UseImplied Then
                    Dim imp As PromptSelectionResult = Ed.SelectImplied()
                    If imp.Status = PromptStatus.OK AndAlso imp.Value IsNot Nothing AndAlso imp.Value.Count > 0 Then
                        Dim ids As ObjectId() = imp.Value.GetObjectIds.Where(Function(i) Accept Is Nothing OrElse Accept(i)).ToArray
                        If ids.Length > 0 Then
                            Ed.SetImpliedSelection(New ObjectId() {})
                            Return SelectionSet.FromObjectIds(ids)
                        End If
                    End If
                End If
                Dim pso As New PromptSelectionOptions()
                If Not String.IsNullOrEmpty(PromptText) Then pso.MessageForAdding = PromptText
                res = If(Filter Is Nothing, Ed.GetSelection(pso), Ed.GetSelection(pso, Filter))
            End If
            If res.Status <> PromptStatus.OK OrElse res.Value Is Nothing Then Return Nothing
            If Accept Is Nothing Then Return res.Value
            Dim kept As ObjectId() = res.Value.GetObjectIds.Where(Function(i) Accept(i)).ToArray
            If kept.Length = 0 Then Return Nothing
            Return SelectionSet.FromObjectIds(kept)
        End Function

        ''' <summary>Accept-test for ids against type and layer wildcards (used for the pick-first set).</summary>
        Private Function typeLayerTest(ByVal DxfTypes As String, ByVal LayerFilter As String) As Func(Of ObjectId, Boolean)
            Return Function(id As ObjectId)
                       If id.IsErased Then Return False
                       If Not String.IsNullOrEmpty(DxfTypes) AndAlso Not wcMatch(id.ObjectClass.DxfName, DxfTypes) Then Return False
                       If String.IsNullOrEmpty(LayerFilter) OrElse LayerFilter = "*" Then Return True
                       Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
                           Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                           Return ent IsNot Nothing AndAlso wcMatch(ent.Layer, LayerFilter)
                       End Using
                   End Function
        End Function

#End Region

#Region "Selections"

        Public Function getSelectionSet(ByRef Ed As Editor, ByVal LayerFilter As String, ByVal UseImplied As Boolean, ByVal UserSelect As Boolean, ByVal PromptText As String) As SelectionSet
            Return runSelection(Ed, buildFilter(Nothing, LayerFilter), UseImplied, UserSelect, PromptText, typeLayerTest(Nothing, LayerFilter))
        End Function

        ''' <summary>Selection by DXF type names (e.g. "INSERT,*POLY*") and layer names (wildcards).</summary>
        Public Function getSelectionSet_ByObjectType(ByRef Ed As Editor, ByVal DxfTypes As String, ByVal LayerFilter As String, ByVal UseImplied As Boolean, ByVal UserSelect As Boolean, ByVal PromptText As String) As SelectionSet
            Return runSelection(Ed, buildFilter(DxfTypes, LayerFilter), UseImplied, UserSelect, PromptText, typeLayerTest(DxfTypes, LayerFilter))
        End Function

        ''' <summary>Selection of block references with the given block name(s).</summary>
        Public Function getSelectionSet_ByBlockNames(ByRef Ed As Editor, ByVal BlockNames As String, ByVal LayerFilter As String, ByVal UseImplied As Boolean, ByVal UserSelect As Boolean, ByVal PromptText As String) As SelectionSet
            ' Names may be given as symbol drawing files ("OOCAnnotation.dwg", with or without folder): the block is named after the file.
            Dim names As String = String.Join(",", If(BlockNames, "").Split(","c).Select(Function(n) If(n.Trim().EndsWith(".dwg", StringComparison.OrdinalIgnoreCase), IO.Path.GetFileNameWithoutExtension(n.Trim()), n.Trim())))
            Dim baseTest As Func(Of ObjectId, Boolean) = typeLayerTest("INSERT", LayerFilter)
            Dim accept As Func(Of ObjectId, Boolean) =
                Function(id As ObjectId)
                    If Not baseTest(id) Then Return False
                    Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
                        Dim br As BlockReference = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                        Return br IsNot Nothing AndAlso (wcMatch(br.Name, names) OrElse wcMatch(getBlockName(tr, br, True), names))
                    End Using
                End Function
            Return runSelection(Ed, buildFilter("INSERT", LayerFilter), UseImplied, UserSelect, PromptText, accept)
        End Function

        ''' <summary>Ids of the block references whose (dynamic) block is named BlockName.</summary>
        Public Function getSelectionSet_ByDynamicBlockNames(ByRef Ed As Editor, ByRef TrAct As Transaction, ByVal BlockName As String, ByVal LayerFilter As String, ByVal UseImplied As Boolean, ByVal UserSelect As Boolean, ByVal PromptText As String) As ObjectIdCollection
            Dim ss As SelectionSet = runSelection(Ed, buildFilter("INSERT", LayerFilter), UseImplied, UserSelect, PromptText, typeLayerTest("INSERT", LayerFilter))
            Dim ret As New ObjectIdCollection()
            If ss Is Nothing Then Return ret
            For Each id As ObjectId In ss.GetObjectIds
                Dim br As BlockReference = TryCast(TrAct.GetObject(id, OpenMode.ForRead), BlockReference)
                If br IsNot Nothing AndAlso wcMatch(getBlockName(TrAct, br, True), BlockName) Then ret.Add(id)
            Next
            Return ret
        End Function

        ''' <summary>Selection of the objects carrying XData of the application name (wildcards allowed).</summary>
        Public Function getSelectionSet_ByEEDAppName(ByRef Ed As Editor, ByVal AppName As String, ByVal UserSelect As Boolean, ByVal PromptText As String) As SelectionSet
            Return runSelection(Ed, buildFilter(Nothing, Nothing, New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), AppName)), False, UserSelect, PromptText, Nothing)
        End Function

        ''' <summary>Ids of all objects of the drawing carrying XData of the application name.</summary>
        Public Function getSelectionObjIDs_ByEEDAppName(ByRef Ed As Editor, ByVal AppName As String) As ObjectIdCollection
            Dim ss As SelectionSet = getSelectionSet_ByEEDAppName(Ed, AppName, False, "")
            If ss Is Nothing Then Return New ObjectIdCollection()
            Return New ObjectIdCollection(ss.GetObjectIds)
        End Function

        ''' <summary>User selection (pick-first set first when UseImplied) as ids, optionally limited to DXF types.</summary>
        Public Function getSelectionSet_byUser_asIDs(ByRef Ed As Editor, ByVal PromptText As String, ByVal UseImplied As Boolean, ByVal DxfTypes As String) As ObjectIdCollection
            Dim ss As SelectionSet = runSelection(Ed, buildFilter(DxfTypes, Nothing), UseImplied, True, PromptText, typeLayerTest(DxfTypes, Nothing))
            If ss Is Nothing Then Return New ObjectIdCollection()
            Return New ObjectIdCollection(ss.GetObjectIds)
        End Function

        Public Function SelectionSet_to_DBObjectCollection(ByRef SelSet As SelectionSet, ByRef TrAct As Transaction, ByVal Mode As OpenMode) As DBObjectCollection
            Dim ret As New DBObjectCollection()
            If SelSet Is Nothing Then Return ret
            For Each id As ObjectId In SelSet.GetObjectIds
                Dim o As DBObject = getObjectByObjectID(TrAct, id, Mode)
                If o IsNot Nothing Then ret.Add(o)
            Next
            Return ret
        End Function

        ''' <summary>
        ''' The user picks one object whose class matches one of the names (wildcards on DXF or class name); other objects are
        ''' refused and the prompt repeats. Null when cancelled.
        ''' </summary>
        Public Function selectSingle_byGeomName_asID(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal PromptText As String, ParamArray GeomNames() As String) As ObjectId
            Dim ed As Editor = AcadDoc.Editor
            Do
                Dim res As PromptEntityResult = ed.GetEntity(New PromptEntityOptions(vbLf & PromptText))
                If res.Status <> PromptStatus.OK Then Return ObjectId.Null
                Dim o As DBObject = TrAct.GetObject(res.ObjectId, OpenMode.ForRead)
                If GeomNames Is Nothing OrElse GeomNames.Length = 0 OrElse geomNameMatches(o, GeomNames) Then Return res.ObjectId
                ed.WriteMessage(vbLf & "Objekt vom Typ '" & o.GetType.Name & "' nicht zulässig (erwartet: " & String.Join(", ", GeomNames) & ").")
            Loop
        End Function

        ''' <summary>
        ''' The user picks an object inside a block (e.g. an attribute) of the given class (on a layer matching LayerFilter);
        ''' it is opened in the mode and the picked point returned as {x, y, z} (WCS). Nothing when cancelled.
        ''' </summary>
        Public Function selectSingleNested_byGeomName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal PromptText As String, ByVal GeomName As String,
                                                      ByVal Mode As OpenMode, ByVal LayerFilter As String, ByRef PickedPoint As Double()) As DBObject
            Dim ed As Editor = AcadDoc.Editor
            Do
                Dim res As PromptNestedEntityResult = ed.GetNestedEntity(New PromptNestedEntityOptions(vbLf & PromptText))
                If res.Status <> PromptStatus.OK Then Return Nothing
                Dim o As DBObject = TrAct.GetObject(res.ObjectId, OpenMode.ForRead)
                Dim layerOk As Boolean = String.IsNullOrEmpty(LayerFilter) OrElse (TypeOf o Is Entity AndAlso wcMatch(CType(o, Entity).Layer, LayerFilter))
                If geomNameMatches(o, {GeomName}) AndAlso layerOk Then
                    PickedPoint = New Double() {res.PickedPoint.X, res.PickedPoint.Y, res.PickedPoint.Z}
                    If Mode = OpenMode.ForWrite Then o.UpgradeOpen()
                    Return o
                End If
                ed.WriteMessage(vbLf & "Objekt vom Typ '" & o.GetType.Name & "' nicht zulässig.")
            Loop
        End Function

        ''' <summary>
        ''' The user selects curves on layers matching LayerFilter (pick-first set first when UseImplied); with OnlyClosed
        ''' open curves are left out, without IncludeLines lines too. The kept ones are highlighted when Highlight is set
        ''' (and unhighlighted again unless KeepHighlight). Nothing when cancelled or nothing fits.
        ''' </summary>
        Public Function selectMultipleCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal PromptText As String, ByVal LayerFilter As String,
                                             ByVal UseImplied As Boolean, ByVal Mode As OpenMode, ByVal OnlyClosed As Boolean, ByVal IncludeLines As Boolean,
                                             ByVal Highlight As Boolean, ByVal KeepHighlight As Boolean) As ObjectIdCollection
            Dim ss As SelectionSet = runSelection(AcadDoc.Editor, buildFilter(Nothing, LayerFilter), UseImplied, True, PromptText, typeLayerTest(Nothing, LayerFilter))
            If ss Is Nothing Then Return Nothing
            Dim ret As New ObjectIdCollection()
            For Each id As ObjectId In ss.GetObjectIds
                Dim c As Curve = TryCast(TrAct.GetObject(id, Mode), Curve)
                If c Is Nothing Then Continue For
                If Not IncludeLines AndAlso TypeOf c Is Line Then Continue For
                If OnlyClosed AndAlso Not c.Closed Then
                    If c.StartPoint.DistanceTo(c.EndPoint) > 0.000001 Then Continue For
                End If
                ret.Add(id)
                If Highlight Then c.Highlight()
            Next
            If Highlight AndAlso Not KeepHighlight Then
                For Each id As ObjectId In ret
                    CType(TrAct.GetObject(id, OpenMode.ForRead), Entity).Unhighlight()
                Next
            End If
            If ret.Count = 0 Then Return Nothing
            AcadDoc.Editor.WriteMessage(vbLf & ret.Count.ToString & " Kurve(n) gewählt")
            Return ret
        End Function

        ''' <summary>
        ''' The user shows one object; all objects on its layer (in model space, or in all spaces with AllSpaces) of the
        ''' DXF types (Nothing = all) are selected and highlighted with ShowSelection.
        ''' </summary>
        Public Function selectMultiple_byLayerShow(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal PromptText As String,
                                                   ByVal ShowSelection As Boolean, ByVal AllSpaces As Boolean, ByVal DxfTypes As String) As SelectionSet
            Dim ed As Editor = AcadDoc.Editor
            Dim res As PromptEntityResult = ed.GetEntity(New PromptEntityOptions(PromptText))
            If res.Status <> PromptStatus.OK Then Return Nothing
            Dim picked As Entity = CType(TrAct.GetObject(res.ObjectId, OpenMode.ForRead), Entity)
            Dim layerName As String = picked.Layer
            Dim msId As ObjectId = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead).ObjectId
            Dim ids As New List(Of ObjectId)
            Dim all As PromptSelectionResult = ed.SelectAll(buildFilter(DxfTypes, layerName))
            If all.Status = PromptStatus.OK AndAlso all.Value IsNot Nothing Then
                For Each id As ObjectId In all.Value.GetObjectIds
                    Dim ent As Entity = CType(TrAct.GetObject(id, OpenMode.ForRead), Entity)
                    If Not String.Equals(ent.Layer, layerName, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not AllSpaces AndAlso ent.OwnerId <> msId Then Continue For
                    ids.Add(id)
                    If ShowSelection Then ent.Highlight()
                Next
            End If
            If ids.Count = 0 Then Return Nothing
            ed.WriteMessage(vbLf & "Layer '" & layerName & "': " & ids.Count.ToString & " Objekt(e)")
            Return SelectionSet.FromObjectIds(ids.ToArray)
        End Function

#End Region

    End Module

End Namespace
