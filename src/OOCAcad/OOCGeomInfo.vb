' Links one AutoCAD drawing entity to its OOC configuration object, theme, attributes and display
' settings, and moves that state to and from the entity's extended data (XData). getOOCGeomInfo is
' the reading entry point: it scans the XData for the seven ISHXOOC_ application groups, builds a
' new instance and fills its properties in a fixed order. The setOOCGeomInfoSub_ functions write
' each group back in the same field order the reader expects. The save and AttChanged methods edit
' an instance and write the changed group inside a transaction from the kernel connection
' document, then re-read the result or notify the kernel. RegisterEEDAppNames must have registered
' the group names in the drawing first, because AutoCAD accepts XData only for registered
' application names.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.OOC.OOCConfig.OOCConfigData


Namespace OOCAcad

    ''' <summary>
    ''' One instance describes one drawing entity. Instances from getOOCGeomInfo start from the
    ''' kernel-connection constructor and are then filled property by property, so the order of
    ''' those assignments matters: several setters, notably OOCObject and OOCDispRepID, change
    ''' dependent state or ignore values.
    ''' </summary>
    Public Class OOCGeomInfo

        'class-level members: 
        Private pOOCKernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc
        ''' <summary>
        ''' Set through the OOCObject property, whose setter also rebuilds pOOCAttributes; assigning
        ''' this field directly would leave the attributes out of step with the object.
        ''' </summary>
        Private pOOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
        ''' <summary>
        ''' Filled lazily from pOOCObject on the first read of OOCTheme and then kept, even if
        ''' OOCObject is replaced afterwards.
        ''' </summary>
        Private pOOCTheme As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme
        ''' <summary>
        ''' Collection of TORTERIOAttribute. Plain entries are added with a key, but sub-object
        ''' markers and sub-object attributes are added without one, so Contains by key cannot find
        ''' those.
        ''' </summary>
        Private pOOCAttributes As Collection
        Private pOOCDispRep As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCDispRep
        ''' <summary>
        ''' -1 means none. The OOCDispRepID setter accepts only IDs found in the configured display
        ''' representation collection and sets pOOCDispRep together with this field.
        ''' </summary>
        Private pOOCDispRepID As Integer
        Private pOOCDispRepDrawFuncID As Integer
        Private pOOCDispRepIsNeighbourDepending As Boolean
        ''' <summary>
        ''' -1 means not yet known; the OOCThemeGeomType getter then falls back to the theme's
        ''' DefThemeTypeVID and caches it.
        ''' </summary>
        Private pOOCThemeGeomType As Integer
        ''' <summary>
        ''' Holds OOCGisDispTypes values that the Is* properties test bit by bit with And.
        ''' </summary>
        Private pGisDispType As OOCGisDispTypes
        Private pGisGeomHandle As String
        ''' <summary>
        ''' Set by DispRepBaseHandles when a non-blank list is assigned, or directly by
        ''' getOOCGeomInfo when the ISHXOOC_DispRepBaseHandles group exists; it decides whether the
        ''' ISHXOOC_ParentHandles Xrecord is written and read.
        ''' </summary>
        Private pDispRepBaseHandlesExists As Boolean
        ''' <summary>
        ''' Semicolon-separated handle strings, e.g. "1A3;2B0", stored as one Xrecord entry per
        ''' handle.
        ''' </summary>
        Private pDispRepBaseHandles As String
        ''' <summary>
        ''' Draw order written into ISHXOOC_DispRep as a 16-bit value; getOOCGeomInfo puts 50 back
        ''' whenever the stored group lacks a valid one.
        ''' </summary>
        Private pDispRepDrawOrderFinal As Short = 50
        ''' <summary>
        ''' Hexadecimal handle text; empty means GisAnnoHandle derives it lazily from the entity.
        ''' </summary>
        Private pGisAnnoHandle As String
        ''' <summary>
        ''' Comma-separated scales or ranges in the form getShowByScale parses; empty means shown at
        ''' every scale.
        ''' </summary>
        Private pScalesToShow As String = ""
        ''' <summary>
        ''' Offset of the picked annotation position from the annotation block's insertion point,
        ''' computed in saveAnnoMoveVector and stored in ISHXOOC_GISAnno.
        ''' </summary>
        Private pAnnoMoveX, pAnnoMoveY As Double
        ''' <summary>
        ''' Symbol offset stored first in ISHXOOC_GISGeom; saveGeomMoveVector recomputes it from the
        ''' entity's position.
        ''' </summary>
        Private pSymbMoveX, pSymbMoveY As Double
        ''' <summary>
        ''' Second offset pair of ISHXOOC_GISGeom, written after the scale list.
        ''' </summary>
        Private pAttMoveX, pAttMoveY As Double
        ''' <summary>
        ''' These three pairs follow the scale list in ISHXOOC_GISAnno; AttMoveAnnoExists reports
        ''' whether any of them is nonzero.
        ''' </summary>
        Private pAttMoveX0, pAttMoveY0 As Double
        Private pAttMoveX1, pAttMoveY1 As Double
        Private pAttMoveX2, pAttMoveY2 As Double
        ''' <summary>
        ''' Sub-object attribute names are built from the prefix, the separator, the sub-object ID
        ''' and optionally the separator plus an attribute name, e.g. "OOCSubObj||||7||||Width" for
        ''' attribute Width of sub-object 7, and "OOCSubObj||||7" alone as the marker.
        ''' </summary>
        Public Const SubObjPrefix As String = "OOCSubObj"
        ''' <summary>
        ''' getOOCGeomInfo splits stored entries at the first colon, so a name built with this
        ''' separator must not contain a colon for the name and value to be separated correctly.
        ''' </summary>
        Public Const SubObjSep As String = "||||"

        ''' <summary>
        ''' Collects the changed entities of one theme in AttChangedMultiple so that the kernel is
        ''' told once per theme. ExternalIDArr and AttArr are appended in step, so index n of each
        ''' belongs to the same entity.
        ''' </summary>
        Private Class GeomModifiedTheme
            Private tThemeID As Integer
            Private tExternalIDArr As New OOCKernel.TORTERIOArray
            Private tAttArr As New OOCKernel.TORTERIOArray
            Friend Sub New(ByVal ThemeID As Integer)
                tThemeID = ThemeID
                tExternalIDArr = New TORTERIO.OOC.OOCKernel.TORTERIOArray
                tAttArr = New TORTERIO.OOC.OOCKernel.TORTERIOArray
            End Sub
            Friend ReadOnly Property ThemeID As Integer
                Get
                    Return tThemeID
                End Get
            End Property
            Friend ReadOnly Property ExternalIDArr As TORTERIO.OOC.OOCKernel.TORTERIOArray
                Get
                    Return tExternalIDArr
                End Get
            End Property
            Friend ReadOnly Property AttArr As TORTERIO.OOC.OOCKernel.TORTERIOArray
                Get
                    Return tAttArr
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Starts every field at the value the lazy getters and checks treat as unknown (-1, empty
        ''' string, unknown type); entity, object and display data are filled later, typically by
        ''' getOOCGeomInfo.
        ''' </summary>
        Public Sub New(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc)
            pOOCKernelConnDoc = KernelConnDoc
            pOOCObject = Nothing
            pOOCDispRep = Nothing
            pOOCDispRepID = -1
            pOOCDispRepDrawFuncID = -1
            pOOCDispRepIsNeighbourDepending = False
            pOOCThemeGeomType = -1
            pGisDispType = OOCGisDispTypes.unknown
            pGisGeomHandle = ""
            pDispRepBaseHandlesExists = False
            pDispRepBaseHandles = ""
            pDispRepDrawOrderFinal = 50
            pGisAnnoHandle = ""
            'Beim Anlegen ist nur ein Theme bekannt - die weiteren Feldwerte bekommt man über Kernel_GetElementsByPoint
            pOOCAttributes = New Collection
            pScalesToShow = ""
            pAnnoMoveX = 0.0
            pAnnoMoveY = 0.0
            pSymbMoveX = 0.0
            pSymbMoveY = 0.0
        End Sub

        ''' <summary>
        ''' Info for the entity with this handle value (ExternalID), without a kernel connection.
        ''' </summary>
        Public Sub New(ByVal ExternalID As Long)
            ' Chains to the main constructor with no kernel connection, so this instance has no
            ' connection for the methods that open transactions. The ID is stored without an
            ' entity: AcadEntExternalID returns it, but ExternalID stays -1 because that property
            ' also requires an entity.
            Me.New(CType(Nothing, TORTERIO.OOC.OOCAcad.OOCKernelConnDoc))
            ppAcadEntExternalID = ExternalID
        End Sub

        ''' <summary>
        ''' Releases the references held by this instance, skipping any error. The attribute
        ''' collection is cleared, not just dropped, so a copy made with Clone, which shares that
        ''' collection, loses its attributes too.
        ''' </summary>
        Public Sub myFinalize()
            On Error Resume Next
            pAcadEnt = Nothing
            If pOOCAttributes IsNot Nothing Then
                pOOCAttributes.Clear()
                pOOCAttributes = Nothing
            End If
            pOOCObject = Nothing
            pOOCKernelConnDoc = Nothing
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Backing fields for pAcadEnt. Its setter sets or clears all three together; the
        ''' ExternalID constructor sets only the ID.
        ''' </summary>
        Private ppAcadEnt As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
        Private ppAcadEntExternalID As Long = -1
        Private ppAcadEntType As System.Type = Nothing

        ''' <summary>
        ''' A disposed entity is dropped: reference and ID are cleared and Nothing is returned, as
        ''' for an unset entity. An exception while checking IsDisposed is swallowed, shows a
        ''' message box only with a debugger attached, and the stored reference is returned as it
        ''' is.
        ''' </summary>
        Private Property pAcadEnt As Autodesk.AutoCAD.DatabaseServices.Entity
            Get
                Dim Temp As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
                Try
                    If ppAcadEnt IsNot Nothing Then
                        If Not ppAcadEnt.IsDisposed Then
                            Temp = ppAcadEnt
                        Else
                            ppAcadEnt = Nothing
                            ppAcadEntExternalID = -1
                        End If
                    End If
                Catch ex As Exception
                    'kommt bei Elementlöschung (?)
                    If Diagnostics.Debugger.IsAttached Then
                        MsgBox("Error accessing Ent while no transaction is active 1C")
                    End If
                End Try
                Return ppAcadEnt
            End Get
            Set(ByVal value As Autodesk.AutoCAD.DatabaseServices.Entity)
                ' Nothing clears the ID (to -1) and the type together with the reference. Erased
                ' and live entities are stored the same way, and the handle value becomes the
                ' external ID, e.g. handle 1A3 gives 419.
                If value Is Nothing Then
                    ppAcadEnt = Nothing
                    ppAcadEntExternalID = -1
                    ppAcadEntType = Nothing
                Else
                    If value.IsErased Then
                        ppAcadEnt = value
                        ppAcadEntExternalID = value.Handle.Value
                        ppAcadEntType = value.GetType
                    Else
                        ppAcadEnt = value
                        ppAcadEntExternalID = value.Handle.Value
                        ppAcadEntType = value.GetType
                    End If
                End If
            End Set
        End Property
        Private ReadOnly Property pAcadEntExternalID As Long
            Get
                Return ppAcadEntExternalID
            End Get
        End Property
        ''' <summary>
        ''' Returns -1 whenever no entity is held, even if an ID was given to the ExternalID
        ''' constructor; AcadEntExternalID returns the stored value alone.
        ''' </summary>
        Public ReadOnly Property ExternalID As Long
            Get
                Dim ReturnValue As Long = -1
                If ppAcadEnt IsNot Nothing Then
                    ReturnValue = ppAcadEntExternalID
                End If
                Return ReturnValue
            End Get
        End Property
        ''' <summary>
        ''' ExternalID as decimal text, e.g. "419", or "-1" without an entity.
        ''' </summary>
        Public ReadOnly Property Key As String
            Get
                Return ExternalID
            End Get
        End Property
        Public Property AcadEnt As Autodesk.AutoCAD.DatabaseServices.Entity
            Get
                Return pAcadEnt
            End Get
            Set(ByVal value As Autodesk.AutoCAD.DatabaseServices.Entity)
                pAcadEnt = value
            End Set
        End Property
        Public ReadOnly Property AcadEntExternalID As Long
            Get
                Return pAcadEntExternalID
            End Get
        End Property
        ''' <summary>
        ''' Nothing when no entity is held, matching ExternalID.
        ''' </summary>
        Public ReadOnly Property AcadEntType As System.Type
            Get
                Dim ReturnValue As System.Type = Nothing
                If ppAcadEnt IsNot Nothing Then
                    ReturnValue = ppAcadEntType
                End If
                Return ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' Points are extracted afresh on every read, using the kernel connection's tolerance. Any
        ''' error, such as a missing entity or connection, is skipped, so the property then returns
        ''' Nothing; AttChangedMultiple checks for that.
        ''' </summary>
        Public ReadOnly Property KernelPointColl As OOCKernel.TORTERIOArray
            Get
                On Error Resume Next
                KernelPointColl = OOCDrawFunc.getPointsFromEntity(pAcadEnt, pOOCKernelConnDoc.Tolerance)
                On Error GoTo 0
            End Get
        End Property

        Public Property OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
            Get
                Return pOOCObject
            End Get
            Set(value As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
                ' Assigning an object rebuilds the attribute collection from its attribute
                ' definitions: a value already present under the same key is kept, otherwise the
                ' definition's ValDefault is used, e.g. an existing Width of 3 survives while a
                ' new Height gets its default. Errors are skipped and processing carries on.
                ' Assigning Nothing leaves the previous attributes in place.
                On Error Resume Next
                pOOCObject = value
                If pOOCObject IsNot Nothing Then
                    'bei Objektänderung bekannte Attribute aufnehmen
                    Dim NewAttColl As New Collection
                    Dim TempOOCAttrib As TORTERIO.OOC.OOCKernel.TORTERIOAttribute
                    ' Only names defined in OOCAttributeColl(False) become attributes, so values
                    ' whose names are no longer defined are dropped by the rebuild.
                    If pOOCObject.OOCAttributeColl(False) IsNot Nothing AndAlso pOOCObject.OOCAttributeColl(False).Count > 0 Then
                        For Each OOCAttribValStd As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In pOOCObject.OOCAttributeColl(False)
                            Dim OOCAttrib As OOCKernel.TORTERIOAttribute = Nothing
                            If OOCAttributes IsNot Nothing Then
                                ' Keys have the form "TORTERIOKey_" plus the attribute name, for
                                ' example "TORTERIOKey_Width".
                                If OOCAttributes.Contains("TORTERIOKey_" & DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("Name").ToString) Then
                                    OOCAttrib = OOCAttributes("TORTERIOKey_" & DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("Name").ToString)
                                End If
                            End If
                            If OOCAttrib IsNot Nothing Then
                                NewAttColl.Add(OOCAttrib, OOCAttrib.Key)
                            Else
                                NewAttColl.Add(New OOCKernel.TORTERIOAttribute(DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("Name").ToString, DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("ValDefault").ToString), "TORTERIOKey_" & DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("Name").ToString)
                            End If
                            OOCAttrib = Nothing
                        Next
                    End If
                    ' OOCObjectID is added with the object's ID as text, unless an entry with the
                    ' same key already came from the definitions.
                    TempOOCAttrib = New OOCKernel.TORTERIOAttribute("OOCObjectID", pOOCObject.ID.ToString)
                    If Not NewAttColl.Contains(TempOOCAttrib.Key) Then
                        NewAttColl.Add(TempOOCAttrib, TempOOCAttrib.Key)
                    End If
                    ' The rebuilt collection replaces the old one; any entry not rebuilt above is
                    ' gone from here on.
                    pOOCAttributes = NewAttColl
                    'Re-Define Objekt's SubObject-Attributes
                    If pOOCObject.OOCSubObjects IsNot Nothing AndAlso pOOCObject.OOCSubObjects.Count > 0 Then
                        If OOCAttributes Is Nothing Then
                            OOCAttributes = New Collection
                        Else
                            'Alle ggf vorhandenen SubObjekt-Parameter entfernen
                            Dim i As Integer = OOCAttributes.Count
                            ' Runs backwards because Collection indexes are 1-based and Remove
                            ' shifts later items down; a forward loop would skip the item after
                            ' each removal.
                            For ii As Integer = i To 1 Step -1
                                TempOOCAttrib = OOCAttributes(ii)
                                If TempOOCAttrib.Name.StartsWith(SubObjPrefix) Then OOCAttributes.Remove(ii)
                            Next
                        End If
                        Dim SubObjectIDString As String
                        For Each SubObjItem As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In pOOCObject.OOCSubObjects
                            SubObjectIDString = SubObjPrefix & SubObjSep & SubObjItem.ID.ToString
                            OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(SubObjectIDString, ""))
                            If SubObjItem.OOCAttributeColl(False) IsNot Nothing AndAlso SubObjItem.OOCAttributeColl(False).Count > 0 Then
                                For Each OOCAttribValStd As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In SubObjItem.OOCAttributeColl(False)
                                    OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(SubObjectIDString & SubObjSep & DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("Name").ToString, DirectCast(OOCAttribValStd, TORTERIOTypeDesc)("ValDefault").ToString))
                                Next
                            End If
                        Next
                    End If
                End If
                On Error GoTo 0
            End Set
        End Property
        Public ReadOnly Property OOCObjectID As Integer
            Get
                If pOOCObject IsNot Nothing Then
                    Return pOOCObject.ID
                Else
                    Return -1
                End If
            End Get
        End Property
        ''' <summary>
        ''' Reads the theme from the object only while none is cached; once cached it is returned
        ''' unchanged.
        ''' </summary>
        Public ReadOnly Property OOCTheme As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme
            Get
                If pOOCTheme Is Nothing AndAlso pOOCObject IsNot Nothing Then pOOCTheme = pOOCObject.OOCTheme
                Return pOOCTheme
            End Get
        End Property
        ''' <summary>
        ''' Without a theme, returns an empty string and queues a warning through MessageAdd2 on
        ''' every call.
        ''' </summary>
        Public ReadOnly Property OOCThemeName As String
            Get
                On Error Resume Next
                Dim ReturnValue As String
                If OOCTheme IsNot Nothing Then
                    ReturnValue = OOCTheme.Name
                Else
                    ReturnValue = ""
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Thema definiert, um Themenname anzufragen" & vbCrLf & "Zeichnung/bearbeitetes Objekt war möglicherweise mit anderer OoC-Konfiguration/-Verordnung bereits 'in Kontakt'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsWarning, False, Nothing)
                End If
                On Error GoTo 0
                Return ReturnValue
            End Get
        End Property
        ''' <summary>
        ''' Without a theme, returns -1 and warns. AttChangedMultiple groups by this ID, so all
        ''' entities without a theme fall into the one "-1" group.
        ''' </summary>
        Public ReadOnly Property OOCThemeID As Integer
            Get
                Dim ReturnValue As Integer
                If OOCTheme IsNot Nothing Then
                    ReturnValue = OOCTheme.ID
                Else
                    ReturnValue = -1
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Thema definiert, um ThemenID anzufragen" & vbCrLf & "Zeichnung/bearbeitetes Objekt war möglicherweise mit anderer OoC-Konfiguration/-Verordnung bereits 'in Kontakt'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsWarning, False, Nothing)
                End If
                Return ReturnValue
            End Get
        End Property
        ''' <summary>
        ''' Replaces the collection without the rebuild that OOCObject performs, so the caller must
        ''' keep it consistent with the object.
        ''' </summary>
        Public Property OOCAttributes As Collection
            Get
                Return pOOCAttributes
            End Get
            Set(value As Collection)
                pOOCAttributes = value
            End Set
        End Property
        ''' <summary>
        ''' Values below 0, or whose decimal text is not a key of
        ''' OOC_UiMain.OOCConfigData.OOCDispRepColl, are ignored silently, keeping the previous ID
        ''' and pOOCDispRep. getOOCGeomInfo assigns this property several times, so a later unknown
        ''' ID does not overwrite an earlier valid one.
        ''' </summary>
        Public Property OOCDispRepID As Integer
            Get
                Return pOOCDispRepID
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso OOC_UiMain.OOCConfigData.OOCDispRepColl.Contains(CStr(value)) Then
                    pOOCDispRepID = value
                    pOOCDispRep = TryCast(OOC_UiMain.OOCConfigData.OOCDispRepColl(CStr(value)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCDispRep)
                End If
            End Set
        End Property
        ''' <summary>
        ''' While the field is -1, the getter takes the theme's DefThemeTypeVID and caches it;
        ''' without a theme it stays -1.
        ''' </summary>
        Public Property OOCThemeGeomType As Integer
            Get
                If pOOCThemeGeomType = -1 AndAlso OOCTheme IsNot Nothing Then pOOCThemeGeomType = OOCTheme.DefThemeTypeVID
                Return pOOCThemeGeomType
            End Get
            Set(value As Integer)
                pOOCThemeGeomType = value
            End Set
        End Property
        Public Property OOCGisDispType As OOCGisDispTypes
            Get
                Return pGisDispType
            End Get
            Set(value As OOCGisDispTypes)
                pGisDispType = value
            End Set
        End Property
        ''' <summary>
        ''' When empty and the entity is flagged as GIS geometry, the getter derives the handle from
        ''' the entity's handle as hexadecimal text and caches it, e.g. handle value 419 gives
        ''' "1A3". A non-empty value is returned as stored.
        ''' </summary>
        Public Property GisGeomHandle As String
            Get
                If pGisGeomHandle.Length = 0 Then
                    If IsGisGeom Then
                        If ExternalID <= 0 Then
                            pGisGeomHandle = Hex(ExternalID)
                        Else
                            If AcadEnt IsNot Nothing Then pGisGeomHandle = Hex(AcadEnt.Handle.Value)
                        End If
                    End If
                End If
                Return pGisGeomHandle
            End Get
            Set(value As String)
                pGisGeomHandle = value
            End Set
        End Property
        Public Property DispRepBaseHandlesExists As Boolean
            Get
                Return pDispRepBaseHandlesExists
            End Get
            Set(value As Boolean)
                pDispRepBaseHandlesExists = value
            End Set
        End Property
        ''' <summary>
        ''' A non-null value is stored as given and sets DispRepBaseHandlesExists when anything
        ''' besides semicolons and spaces remains: "1A3;" sets it, ";;" does not. A blank value
        ''' never clears the flag; only Nothing resets both.
        ''' </summary>
        Public Property DispRepBaseHandles As String
            Get
                Return pDispRepBaseHandles
            End Get
            Set(value As String)
                If value IsNot Nothing Then
                    pDispRepBaseHandles = value
                    If value.Replace(";", "").Trim.Length > 0 Then pDispRepBaseHandlesExists = True
                Else
                    pDispRepBaseHandles = ""
                    pDispRepBaseHandlesExists = False
                End If
            End Set
        End Property
        Public Property DispRepDrawOrderFinal As Short
            Get
                Return pDispRepDrawOrderFinal
            End Get
            Set(ByVal value As Short)
                pDispRepDrawOrderFinal = value
            End Set
        End Property
        Public Property OOCDispRepDrawFuncID As Integer
            Get
                Return pOOCDispRepDrawFuncID
            End Get
            Set(value As Integer)
                pOOCDispRepDrawFuncID = value
            End Set
        End Property
        ''' <summary>
        ''' Written into ISHXOOC_DispRep as a 16-bit 1 or 0 and read back as nonzero.
        ''' </summary>
        Public Property OOCDispRepIsNeighbourDepending As Boolean
            Get
                Return pOOCDispRepIsNeighbourDepending
            End Get
            Set(value As Boolean)
                pOOCDispRepIsNeighbourDepending = value
            End Set
        End Property
        ''' <summary>
        ''' Same lazy derivation as GisGeomHandle, but only for entities flagged as GIS annotation.
        ''' </summary>
        Public Property GisAnnoHandle As String
            Get
                If pGisAnnoHandle.Length = 0 Then
                    If IsGisAnno Then
                        If ExternalID <= 0 Then
                            pGisAnnoHandle = Hex(ExternalID)
                        Else
                            If AcadEnt IsNot Nothing Then pGisAnnoHandle = Hex(AcadEnt.Handle.Value)
                        End If
                    End If
                End If
                Return pGisAnnoHandle
            End Get
            Set(value As String)
                pGisAnnoHandle = value
            End Set
        End Property
        ''' <summary>
        ''' Normalises on assignment: semicolons become commas and all spaces are removed, e.g. "
        ''' 100; 200-500 " becomes "100,200-500". Nothing is stored as an empty string, which
        ''' getShowByScale treats as every scale.
        ''' </summary>
        Public Property ScalesToShow As String
            Get
                Return pScalesToShow
            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then
                    pScalesToShow = value.Trim.Replace(";", ",").Replace(" ", "")
                Else
                    pScalesToShow = ""
                End If
            End Set
        End Property
        Public Property AnnoMoveX As Double
            Get
                Return pAnnoMoveX
            End Get
            Set(ByVal value As Double)
                pAnnoMoveX = value
            End Set
        End Property
        Public Property AnnoMoveY As Double
            Get
                Return pAnnoMoveY
            End Get
            Set(ByVal value As Double)
                pAnnoMoveY = value
            End Set
        End Property
        ''' <summary>
        ''' Written as the first offset pair of ISHXOOC_GISGeom.
        ''' </summary>
        Public Property SymbMoveX As Double
            Get
                Return pSymbMoveX
            End Get
            Set(ByVal value As Double)
                pSymbMoveX = value
            End Set
        End Property
        Public Property SymbMoveY As Double
            Get
                Return pSymbMoveY
            End Get
            Set(ByVal value As Double)
                pSymbMoveY = value
            End Set
        End Property
        ''' <summary>
        ''' Written after the scale list in ISHXOOC_GISGeom; getOOCGeomInfo resets it to 0 when that
        ''' pair is missing.
        ''' </summary>
        Public Property AttMoveX As Double
            Get
                Return pAttMoveX
            End Get
            Set(ByVal value As Double)
                pAttMoveX = value
            End Set
        End Property
        Public Property AttMoveY As Double
            Get
                Return pAttMoveY
            End Get
            Set(ByVal value As Double)
                pAttMoveY = value
            End Set
        End Property
        Public Property AttMoveX0 As Double 'Attribute-Links-Anworten
            Get
                Return pAttMoveX0
            End Get
            Set(ByVal value As Double)
                pAttMoveX0 = value
            End Set
        End Property
        Public Property AttMoveY0 As Double 'Attribute-Links-Anworten
            Get
                Return pAttMoveY0
            End Get
            Set(ByVal value As Double)
                pAttMoveY0 = value
            End Set
        End Property
        Public Property AttMoveX1 As Double 'Attribute-Rechts-Anworten
            Get
                Return pAttMoveX1
            End Get
            Set(ByVal value As Double)
                pAttMoveX1 = value
            End Set
        End Property
        Public Property AttMoveY1 As Double 'Attribute-Rechts-Anworten
            Get
                Return pAttMoveY1
            End Get
            Set(ByVal value As Double)
                pAttMoveY1 = value
            End Set
        End Property
        Public Property AttMoveX2 As Double 'Attribute-MultiStart-Anworten
            Get
                Return pAttMoveX2
            End Get
            Set(ByVal value As Double)
                pAttMoveX2 = value
            End Set
        End Property
        Public Property AttMoveY2 As Double 'Attribute-MultiStart-Anworten
            Get
                Return pAttMoveY2
            End Get
            Set(ByVal value As Double)
                pAttMoveY2 = value
            End Set
        End Property
        ''' <summary>
        ''' True as soon as any of the six annotation offsets is nonzero, e.g. only pAttMoveY1 = 2.5
        ''' gives True; AttMoveX and AttMoveY of the geometry group are not considered.
        ''' </summary>
        Public ReadOnly Property AttMoveAnnoExists As Boolean
            Get
                Dim ReturnValue As Boolean = False

                If Not ReturnValue Then
                    If pAttMoveX0 <> 0 Then ReturnValue = True
                End If
                If Not ReturnValue Then
                    If pAttMoveY0 <> 0 Then ReturnValue = True
                End If

                If Not ReturnValue Then
                    If pAttMoveX1 <> 0 Then ReturnValue = True
                End If
                If Not ReturnValue Then
                    If pAttMoveY1 <> 0 Then ReturnValue = True
                End If

                If Not ReturnValue Then
                    If pAttMoveX2 <> 0 Then ReturnValue = True
                End If
                If Not ReturnValue Then
                    If pAttMoveY2 <> 0 Then ReturnValue = True
                End If

                Return ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' Each Is* property tests one bit of OOCGisDispType, so a combined value such as GIS_Geom
        ''' Or DISP_Geom (5) would make two of them true; getOOCGeomInfo itself assigns only single
        ''' flags.
        ''' </summary>
        Public ReadOnly Property IsGisGeom As Boolean
            Get
                Return ((Me.OOCGisDispType And OOCGisDispTypes.GIS_Geom) = OOCGisDispTypes.GIS_Geom)
            End Get
        End Property
        Public ReadOnly Property IsGisAnno As Boolean
            Get
                Return ((Me.OOCGisDispType And OOCGisDispTypes.GIS_Annotation) = OOCGisDispTypes.GIS_Annotation)
            End Get
        End Property
        Public ReadOnly Property IsDispGeom As Boolean
            Get
                Return ((Me.OOCGisDispType And OOCGisDispTypes.DISP_Geom) = OOCGisDispTypes.DISP_Geom)
            End Get
        End Property
        Public ReadOnly Property IsDispAnno As Boolean
            Get
                Return ((Me.OOCGisDispType And OOCGisDispTypes.DISP_Annotation) = OOCGisDispTypes.DISP_Annotation)
            End Get
        End Property

        ''' <summary>
        ''' Acts only for GIS annotations. In one transaction it opens the annotation block by
        ''' GisAnnoHandle for write, rewrites its whole ISHXOOC_GISAnno group from this instance's
        ''' current fields, re-reads the stored state into a new instance and ends the transaction
        ''' with True. On any exception the transaction is ended with False and Nothing is returned;
        ''' this instance is not updated from the re-read.
        ''' </summary>
        Public Function saveScalesToShow() As OOCGeomInfo
            Dim ReturnValue As OOCGeomInfo = Nothing
            'Annotation
            If IsGisAnno Then
                Dim TransAct As Transaction = Nothing
                Try
                    TransAct = Me.pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                    If IsGisAnno Then
                        '4.2.3.2.	(Geom): ISHXOOC_XX (GISGeom) für föGeom: (SymbMoveX:MoveY).(ScalesToShow)
                        '4.2.3.X.	ISHXOOC_GISAnno: (AnnoMoveX:MoveY).(ScalesToShow)
                        Dim GISAnnoObj As DBObject
                        ' The object returned for the handle is used as a BlockReference; the
                        ' handle written is taken from the opened block itself, in hexadecimal.
                        Dim GISAnnoBlkRef As BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, pOOCKernelConnDoc.AcadDocDB, Me.GisAnnoHandle, OpenMode.ForWrite)
                        GISAnnoObj = GISAnnoBlkRef
                        Me.setOOCGeomInfoSub_GISAnnotation(GISAnnoObj, Hex(GISAnnoBlkRef.Handle.Value), Me.OOCDispRepID, Me.AnnoMoveX, Me.AnnoMoveY, Me.ScalesToShow, Me.AttMoveX0, Me.AttMoveY0, Me.AttMoveX1, Me.AttMoveY1, Me.AttMoveX2, Me.AttMoveY2)
                        ' Re-reading inside the same transaction returns what was just written,
                        ' not what the drawing held before.
                        ReturnValue = getOOCGeomInfo(pOOCKernelConnDoc, GISAnnoBlkRef.ObjectId, TransAct)
                    ElseIf OOCThemeGeomType = 1 Then
                        Dim GISGeomObj As DBObject
                        Dim GISGeomEnt As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, pOOCKernelConnDoc.AcadDocDB, Me.GisGeomHandle, OpenMode.ForWrite)
                        GISGeomObj = GISGeomEnt
                        Me.setOOCGeomInfoSub_GISGeom(GISGeomObj, Hex(GISGeomEnt.Handle.Value), Me.SymbMoveX, Me.SymbMoveY, Me.ScalesToShow, Me.AttMoveX, Me.AttMoveY)
                        ReturnValue = getOOCGeomInfo(pOOCKernelConnDoc, GISGeomEnt.ObjectId, TransAct)
                    End If
                    pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, True, False)
                Catch ex As Exception
                    If TransAct IsNot Nothing Then
                        pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, False, False)
                    End If
                Finally
                    TransAct = Nothing
                End Try
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Batch form: every item is written in one shared transaction, annotations through their
        ''' ISHXOOC_GISAnno group and, when OOCThemeGeomType is 1, geometry through its
        ''' ISHXOOC_GISGeom group; items matching neither are skipped. Returns the re-read info of
        ''' the last item written, or Nothing. An exception on any item ends the shared transaction
        ''' with False, the flag the single-item error paths use.
        ''' </summary>
        Public Shared Function saveScalesToShow(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef GeomInfos As Collection) As OOCGeomInfo
            Dim ReturnValue As OOCGeomInfo = Nothing
            Dim TransAct As Transaction = Nothing
            Try
                TransAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
                For Each GeomInfo As OOCGeomInfo In GeomInfos
                    'Annotation
                    If GeomInfo.IsGisAnno Then
                        '4.2.3.2.	(Geom): ISHXOOC_XX (GISGeom) für föGeom: (SymbMoveX:MoveY).(ScalesToShow)
                        '4.2.3.X.	ISHXOOC_GISAnno: (AnnoMoveX:MoveY).(ScalesToShow)
                        Dim GISAnnoObj As DBObject
                        Dim GISAnnoBlkRef As BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, KernelConnDoc.AcadDocDB, GeomInfo.GisAnnoHandle, OpenMode.ForWrite)
                        GISAnnoObj = GISAnnoBlkRef
                        setOOCGeomInfoSub_GISAnnotation(GISAnnoObj, Hex(GISAnnoBlkRef.Handle.Value), GeomInfo.OOCDispRepID, GeomInfo.AnnoMoveX, GeomInfo.AnnoMoveY, GeomInfo.ScalesToShow, GeomInfo.AttMoveX0, GeomInfo.AttMoveY0, GeomInfo.AttMoveX1, GeomInfo.AttMoveY1, GeomInfo.AttMoveX2, GeomInfo.AttMoveY2)
                        ReturnValue = getOOCGeomInfo(KernelConnDoc, GISAnnoBlkRef.ObjectId, TransAct)
                    ElseIf GeomInfo.OOCThemeGeomType = 1 Then
                        Dim GISGeomObj As DBObject
                        Dim GISGeomEnt As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, KernelConnDoc.AcadDocDB, GeomInfo.GisGeomHandle, OpenMode.ForWrite)
                        GISGeomObj = GISGeomEnt
                        setOOCGeomInfoSub_GISGeom(GISGeomObj, Hex(GISGeomEnt.Handle.Value), GeomInfo.SymbMoveX, GeomInfo.SymbMoveY, GeomInfo.ScalesToShow, GeomInfo.AttMoveX, GeomInfo.AttMoveY)
                        ReturnValue = getOOCGeomInfo(KernelConnDoc, GISGeomEnt.ObjectId, TransAct)
                    End If
                Next
                KernelConnDoc.AcadDocDB_TransActionStop(TransAct, True, False)
            Catch ex As Exception
                If TransAct IsNot Nothing Then
                    KernelConnDoc.AcadDocDB_TransActionStop(TransAct, False, False)
                End If
            Finally
                TransAct = Nothing
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Case-insensitive, because the list is upper-cased. An empty list always shows; a list
        ''' containing ALL shows for any scale except -99.0, since AndAlso binds tighter than OrElse
        ''' here. Otherwise each comma-separated item is tested: "a-b" is an inclusive range read
        ''' with Val, anything else must equal the scale exactly. With "100-500,1000", 250 and 1000
        ''' give True and 750 gives False.
        ''' </summary>
        Public Function getShowByScale(ByVal CurrentScale As Double) As Boolean
            Dim ReturnValue As Boolean = True
            Dim compareScaleString As String = Me.ScalesToShow.Trim.ToUpper
            If compareScaleString.Length = 0 OrElse compareScaleString.IndexOf("ALL") >= 0 AndAlso CurrentScale <> -99.0 Then
                ReturnValue = True
            Else
                ReturnValue = False
                Dim StrScaleArr() As String = compareScaleString.Split(","c)
                For Each ScaleString As String In StrScaleArr
                    If ScaleString.Trim.Length > 0 Then
                        ' IndexOf above 0 means a dash after the first character, so an item
                        ' starting with a dash such as "-5" is treated as a single value. Only the
                        ' first two dash-separated parts are used.
                        If ScaleString.Trim.IndexOf("-"c) > 0 Then
                            Dim ScaleArr() As String = ScaleString.Split("-"c)
                            If Val(ScaleArr(0)) <= CurrentScale AndAlso Val(ScaleArr(1)) >= CurrentScale Then
                                ReturnValue = True
                                Exit For
                            End If
                        Else
                            'Einzeil
                            If Val(ScaleString) = CurrentScale Then
                                ReturnValue = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' True if any of the active scales is shown; an empty list gives False, unlike an empty
        ''' scale string.
        ''' </summary>
        Public Function getShowByScale(ByVal ActiveScales As List(Of Double)) As Boolean
            Dim ReturnValue As Boolean = False
            For Each CurrentScale As Double In ActiveScales
                If getShowByScale(CurrentScale) Then
                    ReturnValue = True
                    Exit For
                End If
            Next
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Stores where the user moved a display annotation: the current entity's reference point
        ''' and rotation become the new offset and rotation of the annotation block named by
        ''' GisAnnoHandle. The block's position stays as it is; only its rotation, the stored offset
        ''' and possibly the scale list change. Requires IsDispAnno and a non-empty GisAnnoHandle,
        ''' and returns the re-read info, or Nothing when skipped or failed.
        ''' </summary>
        Public Function saveAnnoMoveVector() As OOCGeomInfo
            Dim ReturnValue As OOCGeomInfo = Nothing

            'AnnoMoveX/AnnoMoveY für eigenen Anno
            If GisAnnoHandle.Length > 0 AndAlso IsDispAnno Then
                Dim AnnoPointInsert As Autodesk.AutoCAD.Geometry.Point3d = New Autodesk.AutoCAD.Geometry.Point3d
                Dim AnnoRotation As Double = 0.0
                Dim AnnoOk As Boolean = True

                Dim TempOOCDrawFuncPropA As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA
                Dim TempOOCDispRepDrawFuncAngleBaseRAD As Double = 0.0

                ' The base rotation of the object's draw function for this display representation
                ' is subtracted from the entity rotation, e.g. text at 1.2 rad with a base of 0.2
                ' rad stores 1.0. If the draw function is not found, the exception is swallowed
                ' and the base stays 0.
                Try
                    TempOOCDrawFuncPropA = DirectCast(pOOCObject.OOCDrawFuncColl(False).Item(pOOCDispRepDrawFuncID.ToString), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
                    If TempOOCDrawFuncPropA IsNot Nothing Then TempOOCDispRepDrawFuncAngleBaseRAD = TempOOCDrawFuncPropA.RotationRad
                Catch ex As Exception
                    'Do nothing
                End Try
                ' TypeOf also matches subclasses, so an AttributeReference, which derives from
                ' DBText, takes the text branch.
                If TypeOf AcadEnt Is BlockReference Then
                    Dim TempBlkRef As BlockReference = DirectCast(AcadEnt, BlockReference)
                    AnnoPointInsert = TempBlkRef.Position
                    AnnoRotation = TempBlkRef.Rotation - TempOOCDispRepDrawFuncAngleBaseRAD 'Istrichtung
                ElseIf TypeOf AcadEnt Is DBText Then
                    'Annotation-Position-Ref anpassen
                    Dim TempDBTextEnt As DBText = DirectCast(AcadEnt, DBText)
                    ' AutoCAD keeps the insertion point in Position for base-line left, aligned
                    ' and fit text; for every other justification the reference point is
                    ' AlignmentPoint, which the else branch takes.
                    If TempDBTextEnt.VerticalMode = TextVerticalMode.TextBase AndAlso _
                    (TempDBTextEnt.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextLeft Or _
                    TempDBTextEnt.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextAlign Or _
                    TempDBTextEnt.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextFit) Then
                        'Base-Left, Align, Fit: Insertion
                        AnnoPointInsert = TempDBTextEnt.Position
                    Else
                        AnnoPointInsert = TempDBTextEnt.AlignmentPoint
                    End If
                    AnnoRotation = TempDBTextEnt.Rotation - TempOOCDispRepDrawFuncAngleBaseRAD 'Istrichtung
                Else
                    ' Other entity types are not handled, and nothing is written for them.
                    AnnoOk = False
                End If
                If AnnoOk Then
                    Dim TransAct As Transaction = Nothing
                    Try
                        TransAct = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)

                        ''# Neue Anno-Pick-Position berechnen
                        ''# 3. (DispRep):  ISHXOOC_GISAnno: (AnnoMoveX:MoveY).(ScalesToShow)
                        Dim TempBlkRef As BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, pOOCKernelConnDoc.AcadDocDB, GisAnnoHandle, OpenMode.ForWrite)
                        Dim OldPointInsert As Autodesk.AutoCAD.Geometry.Point3d = TempBlkRef.Position
                        ' The vector computed by TORTERIOGetVectorTo between the block's insertion
                        ' point and the new reference point becomes the stored annotation offset.
                        Dim newVector As Autodesk.AutoCAD.Geometry.Vector3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.TORTERIOGetVectorTo(OldPointInsert, AnnoPointInsert)

                        ''# Anno an Annopos-Pos
                        ''#  : Realisiert bisher nur, dass neu gewählte Position als "Default" gesetzt wird
                        TempBlkRef.Rotation = AnnoRotation
                        '# ScaleListe darf hinzukommen, wenn nicht schon vorhanden -> in getOOCGeomInfo wieder "(alle)"
                        If ScalesToShow = "" Then
                            Dim TempGeomInfo As OOCGeomInfo
                            TempGeomInfo = getOOCGeomInfo(pOOCKernelConnDoc, TempBlkRef.ObjectId, TransAct)
                            If TempGeomInfo.ScalesToShow <> "" Then ScalesToShow = TempGeomInfo.ScalesToShow
                        End If

                        ' Writes newVector's X and Y instead of AnnoMoveX and AnnoMoveY. The
                        ' instance fields are not updated; the new values reach callers only
                        ' through the returned info.
                        Me.setOOCGeomInfoSub_GISAnnotation(TempBlkRef, Hex(TempBlkRef.Handle.Value), Me.OOCDispRepID, newVector.X, newVector.Y, Me.ScalesToShow, Me.AttMoveX0, Me.AttMoveY0, Me.AttMoveX1, Me.AttMoveY1, Me.AttMoveX2, Me.AttMoveY2)

                        ReturnValue = getOOCGeomInfo(pOOCKernelConnDoc, TempBlkRef.ObjectId, TransAct)
                        pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, True, False)

                    Catch ex As Exception
                        If TransAct IsNot Nothing Then
                            pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, False, False)
                        End If
                    Finally
                        TransAct = Nothing
                    End Try
                End If
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Counterpart for geometry symbols, used only when the theme's DefThemeTypeVID is 1 and
        ''' the entity is display geometry. It reads the reference point and rotation of the entity
        ''' found by ExternalID in a short read-only transaction. It then opens the block named by
        ''' GisGeomHandle, sets its rotation and rewrites ISHXOOC_GISGeom, storing the vector from
        ''' the block's insertion point to that point as the symbol offset.
        ''' </summary>
        Public Function saveGeomMoveVector() As OOCGeomInfo
            Dim ReturnValue As OOCGeomInfo = Nothing
            'Diese Routine nur einsetzen, falls Anno in eigenem Layer/Gruppe und nicht verschoben werden können soll
            'Sinnvoll ist dies nur (?), wenn DispGeom ein kleines Icon ist, das den Anno positioniert, und nie anderweitig  bearbeitet werden kann
            'Die bisherige Methode, Geom sei nicht selektierbar, durchläuft das eigentliche Layersperre-Problem, das aber nun bei Geometrie-Austauch 
            'oder allg. als Benutzer-Layereigenschaft zu lösen ist (=> 'Benutzer-Layersperre-App' als Skalierungs-Anpassungsmethode entfällt)
            'Dies kann in Obige saveScalesToShow durch 'elsif DispGeom then ..' erfolgen
            ' =>  beim Schreiben anderer Eigenschaften erfolgt durch das Halten/Neupositionierens zugleich das Nachziehen des Annos, wird hier unterlassen
            ' Bsp: Polygon wird auf Papier gehalten, der Anno an jeweiligem Platz auf Papier, ändert sich der Layer,
            ' wird die as. Position beibehalten und der Anno springt am Bildschirm (?) zum neuen Platz:
            ' man kann somit die Lage nur 'refixieren', indem man mit abgeschaltetem Geom-Layer den Klammergeom wo platziert, temporär einschaltet
            ' dann halten und ändern, dann wieder abschalten (als das eigentlich (geom-eigen-annoverschiebbare) Objekt erhält man: 
            'Wenn damit der Rep-Geom-Delete (wegen Rep-Wechserl) irgendwann kommt( evtl. falsch geseichertes Attr?, Beeinflussung aud anderen Objekt im selben Layer (?), muß ein RESTORE-Symbol existieren, das in Anno-only-Layer liegend, Geom verhält

            If Me.OOCTheme IsNot Nothing AndAlso Me.OOCTheme.DefThemeTypeVID = 1 AndAlso Me.IsDispGeom Then
                Dim GeomPointInsert As Autodesk.AutoCAD.Geometry.Point3d = New Autodesk.AutoCAD.Geometry.Point3d
                Dim GeomRotation As Double = 0.0
                Dim GeomOk As Boolean = True

                Dim TransAct As Transaction
                Dim TempEnt As Entity
                If GeomOk Then
                    TransAct = Nothing
                    Try
                        ' This transaction is started directly on the database's
                        ' TransactionManager and disposed without Commit, which ends it without
                        ' changes; it is used only for reading.
                        TransAct = pOOCKernelConnDoc.AcadDocDB.TransactionManager.StartTransaction
                        TempEnt = TryCast(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, pOOCKernelConnDoc.AcadDocDB, ExternalID, OpenMode.ForRead), Entity)
                        If TempEnt IsNot Nothing Then
                            ' GetType.Equals is an exact type check, so subclasses such as
                            ' AttributeReference do not match. For any other type the point stays
                            ' at the origin and the rotation at 0 while GeomOk remains True.
                            If TempEnt.GetType.Equals(GetType(BlockReference)) Then
                                Dim TempBlkRef As BlockReference = DirectCast(TempEnt, BlockReference)
                                GeomPointInsert = TempBlkRef.Position
                                GeomRotation = TempBlkRef.Rotation
                            ElseIf TempEnt.GetType.Equals(GetType(DBText)) Then
                                Dim TempDBTextEnt As DBText = DirectCast(TempEnt, DBText)
                                GeomPointInsert = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint2(TempDBTextEnt)
                                GeomRotation = TempDBTextEnt.Rotation
                            End If
                        Else
                            GeomOk = False
                        End If
                    Catch ex As Exception
                        GeomOk = False
                    Finally
                        If TransAct IsNot Nothing Then
                            TransAct.Dispose()
                            TransAct = Nothing
                        End If
                    End Try
                End If

                If GeomOk Then
                    TransAct = Nothing
                    Try
                        TransAct = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)

                        ''# Neue Anno-Pick-Position berechnen
                        ''# 3. (DispRep):  ISHXOOC_GISAnno: (AnnoMoveX:MoveY).(ScalesToShow)
                        Dim TempBlkRef As BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TransAct, pOOCKernelConnDoc.AcadDocDB, GisGeomHandle, OpenMode.ForWrite)
                        Dim OldPointInsert As Autodesk.AutoCAD.Geometry.Point3d = TempBlkRef.Position
                        Dim NewVector As Autodesk.AutoCAD.Geometry.Vector3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.TORTERIOGetVectorTo(OldPointInsert, GeomPointInsert)

                        ''# Anno an Annopos-Pos
                        ''#  : Realisiert bisher nur, dass neu gewählte Position als "Default" gesetzt wird
                        TempBlkRef.Rotation = GeomRotation

                        '# ScaleListe darf hinzukommen, wenn nicht schon vorhanden -> in getOOCGeomInfo wieder "(alle)"
                        If ScalesToShow = "" Then
                            Dim TempGeomInfo As OOCGeomInfo
                            TempGeomInfo = getOOCGeomInfo(pOOCKernelConnDoc, TempBlkRef.ObjectId, TransAct)
                            If TempGeomInfo.ScalesToShow <> "" Then ScalesToShow = TempGeomInfo.ScalesToShow
                        End If

                        ' The handle written is GisGeomHandle as held, not re-derived from the
                        ' opened block.
                        Me.setOOCGeomInfoSub_GISGeom(TempBlkRef, GisGeomHandle, NewVector.X, NewVector.Y, ScalesToShow, AttMoveX, AttMoveY)

                        ReturnValue = getOOCGeomInfo(pOOCKernelConnDoc, TempBlkRef.ObjectId, TransAct)
                        pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, True, False)

                    Catch ex As Exception
                        If TransAct IsNot Nothing Then
                            pOOCKernelConnDoc.AcadDocDB_TransActionStop(TransAct, False, False)
                        End If
                    Finally
                        TransAct = Nothing
                    End Try
                End If
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Writes the attributes to the entity in a transaction of its own, then passes this
        ''' instance to the kernel, then returns focus to AutoCAD. The kernel is called regardless
        ''' of the result of the write.
        ''' </summary>
        Public Sub AttChanged()
            Me.setOOCGeomInfoSub_Attributes()
            Me.pOOCKernelConnDoc.Kernel_GeomModified_Attributes(Me)
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
        End Sub

        ''' <summary>
        ''' Batch update after several entities were edited; every item uses the kernel connection
        ''' of the first item. Changed internal properties are saved and the affected kernel
        ''' elements redrawn. Changed attributes are written to every entity in one transaction and
        ''' then reported to the kernel once per theme. Any exception ends in an error message, and
        ''' focus returns to AutoCAD in every case.
        ''' </summary>
        Public Shared Sub AttChangedMultiple(ByRef GeomInfos As Collection, ByVal OOCAttributesModified As Boolean, ByVal InternalPropertiesModified As Boolean)
            Try
                If GeomInfos IsNot Nothing AndAlso GeomInfos.Count > 0 Then
                    Dim OOCGeomInfoFirst As OOCGeomInfo = GeomInfos(1)
                    Dim KernelConnDoc As OOCKernelConnDoc = OOCGeomInfoFirst.pOOCKernelConnDoc

                    If InternalPropertiesModified Then
                        Dim MovedElementsThemeIDs As New OOCKernel.TORTERIOArray
                        Dim MovedElementsExternalIDs As New OOCKernel.TORTERIOArray
                        For Each GeomInfo As OOCGeomInfo In GeomInfos
                            ' The kernel element is looked up at the first point of the entity's
                            ' geometry within its theme. It is taken only when exactly one element
                            ' lies there, and each external ID is collected once, so two infos on
                            ' the same element yield one redraw entry.
                            Dim ActPointColl As OOCKernel.TORTERIOArray = GeomInfo.KernelPointColl
                            Dim ActElements As OOCKernel.TORTERIOArray = Nothing
                            If ActPointColl IsNot Nothing AndAlso ActPointColl.Count > 0 Then ActElements = KernelConnDoc.Kernel_GetElementsByPoint(GeomInfo.OOCThemeID, ActPointColl.Item(0))
                            If ActElements IsNot Nothing AndAlso ActElements.Count = 1 AndAlso Not MovedElementsExternalIDs.Contains(DirectCast(ActElements(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID) Then
                                MovedElementsThemeIDs.Add(GeomInfo.OOCThemeID)
                                MovedElementsExternalIDs.Add(DirectCast(ActElements(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID)
                            End If
                        Next
                        ' Scale lists and offsets are saved for all items before the collected
                        ' elements, possibly none, are redrawn.
                        saveScalesToShow(KernelConnDoc, GeomInfos)
                        KernelConnDoc.Kernel_DrawIDs(MovedElementsThemeIDs, MovedElementsExternalIDs, False, False)
                    End If

                    If OOCAttributesModified Then
                        '1 - in Doc eintragen
                        Dim ThemeAttChanged As Collection
                        Dim TransAct As Transaction = Nothing
                        ThemeAttChanged = New Collection
                        Try
                            TransAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
                            Dim ExternalIDs As New OOCKernel.TORTERIOArray
                            Dim OldAtts As New OOCKernel.TORTERIOArray
                            ' Each entity's attributes are written in the shared transaction, then
                            ' its external ID and attribute collection are appended to the group
                            ' for its theme, keyed by the theme ID's text, e.g. "12".
                            For Each GeomInfo As OOCGeomInfo In GeomInfos
                                GeomInfo.setOOCGeomInfoSub_Attributes(TransAct)
                                Dim TempThemeInfo As GeomModifiedTheme = Nothing
                                If Not ThemeAttChanged.Contains(GeomInfo.OOCThemeID.ToString) Then
                                    TempThemeInfo = New GeomModifiedTheme(GeomInfo.OOCThemeID)
                                    ThemeAttChanged.Add(TempThemeInfo, GeomInfo.OOCThemeID.ToString)
                                Else
                                    TempThemeInfo = ThemeAttChanged.Item(GeomInfo.OOCThemeID.ToString)
                                End If
                                TempThemeInfo.ExternalIDArr.Add(GeomInfo.ExternalID)
                                TempThemeInfo.AttArr.Add(GeomInfo.OOCAttributes)
                            Next
                        Catch ex As Exception
                            ' On failure the shared transaction is ended with False and cleared,
                            ' so Finally does not end it a second time. The exception is rethrown
                            ' to the outer handler, which skips the kernel notification.
                            If TransAct IsNot Nothing Then
                                KernelConnDoc.AcadDocDB_TransActionStop(TransAct, False, False)
                                TransAct = Nothing
                            End If
                            Throw
                        Finally
                            ' A transaction is still set here only when the loop completed; it is
                            ' then ended with True before the kernel is informed.
                            If TransAct IsNot Nothing Then
                                KernelConnDoc.AcadDocDB_TransActionStop(TransAct, True, False)
                            End If
                        End Try
                        '2 - Kernel informieren
                        For Each ThemeAttChangedItem As GeomModifiedTheme In ThemeAttChanged
                            ' One kernel call per theme, passing the parallel arrays of external
                            ' IDs and attribute collections gathered above.
                            KernelConnDoc.Kernel_GeomModified_Attributes(ThemeAttChangedItem.ThemeID, ThemeAttChangedItem.ExternalIDArr, ThemeAttChangedItem.AttArr)
                        Next
                    End If
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Update von OOC-Attributen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
            Finally
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End Try
        End Sub

        ''' <summary>
        ''' Must run inside the given write transaction before any setOOCGeomInfoSub_ writer is used
        ''' on a drawing. Each of the seven names is added only when missing, so a repeated call
        ''' adds nothing. Errors are skipped; if Err is set at the end, a message is queued and
        ''' False returned.
        ''' </summary>
        Public Shared Function RegisterEEDAppNames(ByRef TrAct As Transaction, ByRef DocDB As Database) As Boolean
            On Error Resume Next
            Dim ReturnValue As Boolean = True
            Dim RegApp As RegAppTableRecord
            Dim RegAppTable As RegAppTable
            RegAppTable = TrAct.GetObject(DocDB.RegAppTableId, OpenMode.ForWrite, False)
            If Not RegAppTable.Has("ISHXOOC_OOCInfo") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_OOCInfo"
                RegAppTable.Add(RegApp)
                ' AddNewlyCreatedDBObject ties the new record to the transaction, so it is
                ' committed or discarded together with it.
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_GISGeom") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_GISGeom"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_GISAnno") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_GISAnno"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_Attributes") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_Attributes"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_DispRep") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_DispRep"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_DispRepAnno") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_DispRepAnno"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.Has("ISHXOOC_DispRepBaseHandles") Then
                RegApp = New RegAppTableRecord
                RegApp.Name = "ISHXOOC_DispRepBaseHandles"
                RegAppTable.Add(RegApp)
                TrAct.TransactionManager.AddNewlyCreatedDBObject(RegApp, True)
            End If
            If Not RegAppTable.IsDisposed Then RegAppTable.Dispose()
            If Err.Number <> 0 Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not register EED-AppName in Drawing", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End If
            On Error GoTo 0
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads everything stored on one object into a new instance. Returns Nothing when the
        ''' ObjectId is invalid, the object has no XData, or the ISHXOOC_OOCInfo group is missing.
        ''' Erased objects and objects on locked layers are opened too. With TrAct Nothing, a
        ''' temporary transaction is opened and ended afterwards; otherwise the caller's transaction
        ''' is used and left open. Because of On Error Resume Next, an unreadable field is skipped
        ''' and parsing goes on.
        ''' </summary>
        Public Shared Function getOOCGeomInfo(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByVal ObjID As ObjectId, ByRef TrAct As Transaction) As OOCGeomInfo
            On Error Resume Next
            Dim ReturnValue As OOCGeomInfo = Nothing
            If ObjID.IsValid Then
                Dim getObj As DBObject = Nothing

                Dim TempTransAct As Transaction = Nothing
                If TrAct IsNot Nothing Then
                    TempTransAct = TrAct
                Else
                    TempTransAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
                End If
                getObj = TempTransAct.GetObject(ObjID, OpenMode.ForRead, True, True)
                If getObj IsNot Nothing Then
                    Dim EED As ResultBuffer = getObj.XData
                    If EED IsNot Nothing Then
                        Dim TypVValues() As TypedValue = EED.AsArray()
                        If TypVValues IsNot Nothing AndAlso TypVValues.GetLength(0) > 0 Then
                            Dim intOOCObjectDataBaseIndex As Integer = -1
                            Dim intGisGeomIndex As Integer = -1
                            Dim intGisAnnoIndex As Integer = -1

                            Dim intAttributesIndex As Integer = -1

                            Dim intDispRepIndex As Integer = -1
                            Dim intDispRepAnnoIndex As Integer = -1
                            Dim intDispRepBaseHandlesIndex As Integer = -1

                            ' XData of all applications comes back as one flat array in which each
                            ' group starts with a 1001 entry holding its application name.
                            ' Recording those indexes lets every group be read by offset from its
                            ' start: [1001 ISHXOOC_OOCInfo, 1071 12, 1071 1, 1001 ISHXOOC_GISGeom,
                            ' 1005 1A3, ...] gives OOCInfo index 0 and GISGeom index 3.
                            For i As Integer = 0 To TypVValues.GetLength(0) - 1
                                If TypVValues(i).TypeCode = 1001 Then
                                    Select Case TypVValues(i).Value.ToString
                                        Case "ISHXOOC_OOCInfo"
                                            intOOCObjectDataBaseIndex = i
                                        Case "ISHXOOC_GISGeom"
                                            intGisGeomIndex = i
                                        Case "ISHXOOC_GISAnno"
                                            intGisAnnoIndex = i

                                        Case "ISHXOOC_Attributes"
                                            intAttributesIndex = i

                                        Case "ISHXOOC_DispRep"
                                            intDispRepIndex = i
                                        Case "ISHXOOC_DispRepAnno"
                                            intDispRepAnnoIndex = i
                                        Case "ISHXOOC_DispRepBaseHandles"
                                            intDispRepBaseHandlesIndex = i


                                    End Select
                                End If
                            Next

                            If intOOCObjectDataBaseIndex >= 0 Then
                                ' The entity is set first and the type reset to unknown; each
                                ' later group may then overwrite display type, handles and display
                                ' representation ID set by an earlier one.
                                ReturnValue = New OOCGeomInfo(KernelConnDoc)
                                ReturnValue.AcadEnt = getObj
                                ReturnValue.OOCGisDispType = OOCGisDispTypes.unknown
                                ''ISHXOOC_OOCInfo: OOCObjectID.OOCObjectThemeGeomType:MoveX:MoveY.Theme-Geomtype.ScaleList:MoveX:MoveY
                                Dim TempOOCObjectID As String = TypVValues(intOOCObjectDataBaseIndex + 1).Value.ToString
                                If OOC_UiMain.OOCConfigData.OOCObjectColl.Contains(TempOOCObjectID) Then
                                    ' The OOCObject setter runs here and fills the attributes with
                                    ' definition defaults plus OOCObjectID; stored values read
                                    ' below then overwrite them by key. The configured entry
                                    ' itself is not assigned but the result of its Clone, and
                                    ' later steps change that result.
                                    ReturnValue.OOCObject = TryCast(OOC_UiMain.OOCConfigData.OOCObjectColl.Item(TempOOCObjectID), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject).Clone
                                    'Bestandssicherung
                                    If ReturnValue.OOCObject.OOCSubObjects IsNot Nothing Then
                                        ' For an object with sub-objects, the default attributes
                                        ' and the sub-object list are discarded, so both are
                                        ' rebuilt solely from the stored attribute entries below,
                                        ' including OOCObjectID, which the attribute writer stores
                                        ' first.
                                        ReturnValue.pOOCAttributes.Clear()
                                        ReturnValue.OOCObject.OOCSubObjects = Nothing
                                    End If
                                    ' Second value after the marker, where
                                    ' setOOCGeomInfoSub_OOCInfo writes the theme geometry type as
                                    ' a 32-bit integer (1071).
                                    ReturnValue.OOCThemeGeomType = TypVValues(intOOCObjectDataBaseIndex + 2).Value
                                    If intGisGeomIndex >= 0 Then
                                        ''ISHXOOC_GISGeom: GeomBlockRef.(MoveX:MoveY.).(ScaleList:)
                                        ReturnValue.GisGeomHandle = TypVValues(intGisGeomIndex + 1).Value.ToString
                                        ' Layout written by setOOCGeomInfoSub_GISGeom, as offsets
                                        ' from the marker: +1 handle (1005), +2 and +3 symbol
                                        ' offset (1040), +4 scale list (1000), +5 and +6 second
                                        ' offset pair (1040). The optional part is read only when
                                        ' the theme's DefThemeTypeVID is 1 and at least three
                                        ' entries follow the marker.
                                        ReturnValue.OOCGisDispType = OOCGisDispTypes.GIS_Geom
                                        If ReturnValue.OOCTheme.DefThemeTypeVID = 1 AndAlso TypVValues.GetUpperBound(0) >= intGisGeomIndex + 3 Then 'GeomOffset 
                                            If TypVValues.GetUpperBound(0) >= intGisGeomIndex + 3 Then
                                                If TypVValues(intGisGeomIndex + 2).TypeCode = 1040 Then ReturnValue.SymbMoveX = TypVValues(intGisGeomIndex + 2).Value
                                                If TypVValues(intGisGeomIndex + 3).TypeCode = 1040 Then ReturnValue.SymbMoveY = TypVValues(intGisGeomIndex + 3).Value
                                                ' newIndex is where the second offset pair starts: 5
                                                ' when a string sits at +4, otherwise 4, so without
                                                ' a string the pair is read from +4 and +5. The pair
                                                ' is set to 0 unless both entries exist and the
                                                ' first one is a real.
                                                Dim newIndex As Integer = 4
                                                If TypVValues.GetUpperBound(0) >= intGisGeomIndex + 4 AndAlso TypVValues(intGisGeomIndex + 4).TypeCode = 1000 Then
                                                    ReturnValue.ScalesToShow = TypVValues(intGisGeomIndex + 4).Value.ToString
                                                    newIndex = 5
                                                Else
                                                    ReturnValue.ScalesToShow = ""
                                                    newIndex = 4
                                                End If
                                                If TypVValues.GetUpperBound(0) >= intGisGeomIndex + newIndex + 1 AndAlso TypVValues(intGisGeomIndex + newIndex).TypeCode = 1040 Then
                                                    ReturnValue.AttMoveX = TypVValues(intGisGeomIndex + newIndex + 0).Value
                                                    ReturnValue.AttMoveY = TypVValues(intGisGeomIndex + newIndex + 1).Value
                                                Else
                                                    ReturnValue.AttMoveX = 0
                                                    ReturnValue.AttMoveY = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                    If intGisAnnoIndex >= 0 Then
                                        ''ISHXOOC_GISAnno: AnnoBlockRef.OOCDispRepID.(MoveX:MoveY).(ScaleList:)
                                        ReturnValue.GisAnnoHandle = TypVValues(intGisAnnoIndex + 1).Value.ToString
                                        ReturnValue.OOCDispRepID = TypVValues(intGisAnnoIndex + 2).Value
                                        ReturnValue.AnnoMoveX = TypVValues(intGisAnnoIndex + 3).Value
                                        ReturnValue.AnnoMoveY = TypVValues(intGisAnnoIndex + 4).Value
                                        If TypVValues.GetUpperBound(0) >= intGisAnnoIndex + 5 AndAlso TypVValues(intGisAnnoIndex + 5).TypeCode = 1000 Then
                                            ReturnValue.ScalesToShow = TypVValues(intGisAnnoIndex + 5).Value.ToString
                                        Else
                                            ReturnValue.ScalesToShow = ""
                                        End If
                                        If TypVValues.GetUpperBound(0) >= intGisAnnoIndex + 11 AndAlso TypVValues(intGisAnnoIndex + 5).TypeCode = 1000 Then
                                            ReturnValue.AttMoveX0 = TypVValues(intGisAnnoIndex + 6).Value
                                            ReturnValue.AttMoveY0 = TypVValues(intGisAnnoIndex + 7).Value
                                            ReturnValue.AttMoveX1 = TypVValues(intGisAnnoIndex + 8).Value
                                            ReturnValue.AttMoveY1 = TypVValues(intGisAnnoIndex + 9).Value
                                            ReturnValue.AttMoveX2 = TypVValues(intGisAnnoIndex + 10).Value
                                            ReturnValue.AttMoveY2 = TypVValues(intGisAnnoIndex + 11).Value
                                        End If
                                        ReturnValue.OOCGisDispType = OOCGisDispTypes.GIS_Annotation
                                    End If

                                    'Attributes
                                    If intAttributesIndex >= 0 Then
                                        '4.2.3.3. Attributes einlesen ######################################
                                        'Prio Attributes:
                                        '1. Kernel # bisher als Antwort von KernelMehtod Kernel_GetElementsByPoint
                                        '2. Transitärcontainer im Tech_DB_Softlink # pAttributes, die AttDef aller realen Attr aus TechDBSoftLink
                                        '3. Object/Theme-Defaults (anno) # pAttributes, nur Eintrag für OOCObjectID

                                        '4. Transitärcontainer im Tech_DB_Softlink # pAttributes (1. Phase), Pflichtfeld "OOCObjectID:<int> (2. Phase), Feld OOCSubObj = 'OOCSupbObj||||<iSubObjectID>' für SubObjIDs
                                        '  OOCSubObjectID wird weggeschrieben, in Tech-Attributen-zuordnung benötigt
                                        Dim intI As Integer = intAttributesIndex + 1
                                        ' This group has no fixed length: its entries run from the
                                        ' one after the marker to the next 1001 marker or the end
                                        ' of the array. Plain entries are "name:value" strings;
                                        ' those starting with the sub-object prefix describe
                                        ' sub-objects.
                                        Dim OOCObjectAct As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = Nothing
                                        Do While intI <= TypVValues.GetLength(0) - 1 AndAlso TypVValues(intI).TypeCode <> 1001
                                            Dim ValueString As String = TypVValues(intI).Value
                                            ' A value containing more colons is rejoined with
                                            ' them: "Note:a:b" gives name "Note" with value "a:b".
                                            ' Entries with no colon at all are skipped.
                                            If Not ValueString.StartsWith(SubObjPrefix) Then
                                                '###################################
                                                Dim Parts() As String = Split(ValueString, ":")
                                                If Parts.GetUpperBound(0) > 1 Then
                                                    For i As Integer = 2 To Parts.GetUpperBound(0)
                                                        Parts(1) += ":" & Parts(i)
                                                    Next
                                                    ReDim Preserve Parts(1)
                                                End If
                                                If Parts.GetUpperBound(0) = 1 Then
                                                    Dim tempAttrib As New OOCKernel.TORTERIOAttribute(Parts(0), Parts(1))
                                                    ' A stored value replaces the default placed by the
                                                    ' OOCObject setter when the keys match, e.g. a
                                                    ' stored "Width:3" overwrites the default Width;
                                                    ' names not yet present are added.
                                                    If Not ReturnValue.OOCAttributes.Contains(tempAttrib.Key) Then
                                                        ReturnValue.OOCAttributes.Add(tempAttrib, tempAttrib.Key)
                                                    Else
                                                        DirectCast(ReturnValue.OOCAttributes(tempAttrib.Key), OOCKernel.TORTERIOAttribute).Value = tempAttrib.Value
                                                    End If
                                                End If
                                                Erase Parts
                                            Else
                                                '############
                                                Dim OOCAttribEnt() As String = Split(ValueString, ":", 2)
                                                ' Sub-object entries must hold a colon; further colons
                                                ' stay in the value. A
                                                ' name of two parts, such as "OOCSubObj||||7",
                                                ' starts sub-object 7. The object returned by Clone
                                                ' is added to the sub-object list, together with a
                                                ' marker attribute whose value is empty.
                                                If OOCAttribEnt.GetUpperBound(0) = 1 Then
                                                    ' Names are split at the sub-object separator; a
                                                    ' name of three parts such as
                                                    ' "OOCSubObj||||7||||Width" belongs to the
                                                    ' sub-object started most recently by a marker
                                                    ' entry.
                                                    Dim OOCAttribPartNameParts As String() = Split(OOCAttribEnt(0), SubObjSep)
                                                    If OOCAttribPartNameParts.GetUpperBound(0) = 1 Then
                                                        OOCObjectAct = Nothing
                                                        ' The ID part serves as the configuration key. An
                                                        ' unknown ID leaves OOCObjectAct Nothing because the
                                                        ' error is skipped; an error message is queued, and
                                                        ' the following attributes of that sub-object are
                                                        ' ignored until the next marker.
                                                        OOCObjectAct = TryCast(OOC_UiMain.OOCConfigData.OOCObjectColl.Item(OOCAttribPartNameParts(1)), OOCConfig.OOCConfigData.OOCObject).Clone
                                                        If OOCObjectAct IsNot Nothing Then
                                                            If ReturnValue.OOCObject.OOCSubObjects Is Nothing Then ReturnValue.OOCObject.OOCSubObjects = New Collection 'Rev6.1i
                                                            ReturnValue.OOCObject.OOCSubObjects.Add(OOCObjectAct)
                                                            ReturnValue.OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(OOCAttribEnt(0), ""))
                                                        Else
                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("SubObjekt konnte nicht zugewiesen werden", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                                                        End If
                                                    Else
                                                        If OOCObjectAct IsNot Nothing Then
                                                            If OOCAttribPartNameParts.GetUpperBound(0) > 1 Then
                                                                ' The attribute is kept under its full name. When
                                                                ' the sub-object's definitions hold the key built
                                                                ' from a part of that name via TORTERIO_StringPart,
                                                                ' the stored value also becomes that definition's
                                                                ' ValDefault on the Clone result.
                                                                ReturnValue.OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(OOCAttribEnt(0), OOCAttribEnt(1)))
                                                                Dim SubObjStdAttribName As String = "TORTERIOKey_" & TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(OOCAttribEnt(0), 2, SubObjSep)
                                                                If OOCObjectAct.OOCAttributeColl(False) IsNot Nothing AndAlso OOCObjectAct.OOCAttributeColl(False).Contains(SubObjStdAttribName) Then
                                                                    DirectCast(DirectCast(OOCObjectAct.OOCAttributeColl(False)(SubObjStdAttribName), OOCConfig.OOCConfigData.OOCObjectAttribute), TORTERIOTypeDesc)("ValDefault") = OOCAttribEnt(1)
                                                                End If
                                                            End If
                                                        Else
                                                            'Attribut für nicht existre.des angetroffen
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            intI = intI + 1
                                        Loop
                                        '################################
                                    End If

                                    'DispRep 
                                    If intDispRepIndex >= 0 Then
                                        ''ISHXOOC_DispRep: GeomBlockRef.DispRepID.ScaleDrawScaleID[.isneighbourdepending]
                                        ReturnValue.GisGeomHandle = TypVValues(intDispRepIndex + 1).Value.ToString
                                        ReturnValue.OOCDispRepID = TypVValues(intDispRepIndex + 2).Value
                                        ' Any GIS type set above is replaced by DISP_Geom here.
                                        ' With the groups below, the final type follows this
                                        ' precedence: DISP_Annotation if ISHXOOC_DispRepAnno
                                        ' exists, else DISP_Geom if ISHXOOC_DispRep exists, else
                                        ' GIS_Annotation, else GIS_Geom, else unknown.
                                        If ReturnValue.OOCGisDispType <> OOCGisDispTypes.DISP_Annotation Then ReturnValue.OOCGisDispType = OOCGisDispTypes.DISP_Geom

                                        ReturnValue.DispRepDrawOrderFinal = 50
                                        If TypVValues.GetUpperBound(0) >= intDispRepIndex + 3 Then
                                            If TypVValues(intDispRepIndex + 3).TypeCode = 1070 Then ReturnValue.DispRepDrawOrderFinal = TypVValues(intDispRepIndex + 3).Value
                                        End If

                                        If TypVValues.GetUpperBound(0) >= intDispRepIndex + 5 Then
                                            ReturnValue.OOCDispRepDrawFuncID = TypVValues(intDispRepIndex + 4).Value
                                            ReturnValue.OOCDispRepIsNeighbourDepending = CShort(TypVValues(intDispRepIndex + 5).Value) <> 0
                                        End If
                                    End If

                                    'DispRep Anno######################
                                    If intDispRepAnnoIndex >= 0 Then
                                        ' This group holds only the annotation handle and the
                                        ' representation ID, at +1 and +2.
                                        ReturnValue.GisAnnoHandle = TypVValues(intDispRepAnnoIndex + 1).Value.ToString
                                        ReturnValue.OOCDispRepID = TypVValues(intDispRepAnnoIndex + 2).Value
                                        ReturnValue.OOCGisDispType = OOCGisDispTypes.DISP_Annotation
                                    End If
                                    If intDispRepBaseHandlesIndex >= 0 Then
                                        ' This group carries only the representation ID; the
                                        ' handles themselves sit in the ISHXOOC_ParentHandles
                                        ' Xrecord read below.
                                        ReturnValue.OOCDispRepID = TypVValues(intDispRepBaseHandlesIndex + 1).Value
                                        ReturnValue.DispRepBaseHandlesExists = True
                                    End If
                                End If
                            End If
                        End If
                        If TypVValues IsNot Nothing Then TypVValues = Nothing
                        If EED IsNot Nothing Then EED.Dispose()
                        EED = Nothing
                        ' Base handles are read only for display geometry, so an object that also
                        ' has ISHXOOC_DispRepAnno, and therefore type DISP_Annotation, keeps an
                        ' empty list although the flag is set. Each Xrecord value gets a leading
                        ' semicolon and Mid drops the first one, e.g. values 1A3 and 2B0 give
                        ' "1A3;2B0".
                        If ReturnValue IsNot Nothing AndAlso ReturnValue.DispRepBaseHandlesExists AndAlso ReturnValue.IsDispGeom Then
                            Dim XDict As DBDictionary
                            Dim XRec As Xrecord
                            Dim XDictID As ObjectId = getObj.ExtensionDictionary
                            If XDictID.IsValid Then
                                XDict = TempTransAct.GetObject(XDictID, OpenMode.ForRead, True, True)
                                If XDict IsNot Nothing Then
                                    Dim XRecID As ObjectId = XDict.GetAt("ISHXOOC_ParentHandles")
                                    If XRecID.IsValid Then
                                        XRec = TempTransAct.GetObject(XRecID, OpenMode.ForRead, True, True)
                                        If XRec IsNot Nothing Then
                                            Dim RetBuff() As TypedValue = XRec.Data.AsArray
                                            Dim tmpStr As String = ""
                                            If RetBuff.GetUpperBound(0) >= 0 Then
                                                For i As Integer = 0 To RetBuff.GetUpperBound(0)
                                                    tmpStr += ";" & RetBuff(i).Value.ToString
                                                Next
                                                ReturnValue.DispRepBaseHandles = Mid(tmpStr, 2)
                                            End If
                                        End If
                                        XRec.Dispose()
                                    End If
                                    XDict.Dispose()
                                End If
                            End If
                        End If
                    End If
                End If
                getObj = Nothing
                ' Only a transaction opened here is ended, with False, the flag the write paths
                ' use on failure; a caller's transaction stays open.
                If TrAct Is Nothing AndAlso TempTransAct IsNot Nothing Then
                    KernelConnDoc.AcadDocDB_TransActionStop(TempTransAct, False, False)
                End If
            End If

            On Error GoTo 0
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Writes every group that applies to this instance's flags onto its entity within the
        ''' caller's write transaction. OOCInfo is written for any flags; attributes and GIS
        ''' geometry only for GIS geometry; GIS annotation for annotations; DispRep for both display
        ''' kinds; base handles for display geometry with handles; DispRepAnno for display
        ''' annotations. Each writer runs only while the previous ones succeeded. Returns False with
        ''' a message when the entity is missing, erased, not writable or a step failed.
        ''' </summary>
        Public Function setOOCGeomInfo_OOCInfoAll(ByRef TrAct As Transaction) As Boolean
            On Error Resume Next
            Dim ReturnValue As Boolean = False
            If AcadEnt IsNot Nothing AndAlso Not AcadEnt.IsErased Then
                ' The entity is reopened for write through the given transaction, also on a locked
                ' layer; the held entity supplies only its ObjectId.
                Dim tempDBObj As DBObject = TrAct.GetObject(AcadEnt.ObjectId, OpenMode.ForWrite, False, True)
                If tempDBObj IsNot Nothing AndAlso tempDBObj.IsWriteEnabled Then
                    Dim OkToContinue As Boolean = True
                    ' 4.2.3.1. Geom: OOCObjectID.ThemeGeomType ########################
                    If OkToContinue Then OkToContinue = setOOCGeomInfoSub_OOCInfo(tempDBObj, Me.OOCObjectID, Me.OOCThemeGeomType)
                    ' 4.2.3.3. Attributes #############################################
                    If OkToContinue AndAlso IsGisGeom Then OkToContinue = setOOCGeomInfoSub_Attributes(tempDBObj, OOCObjectID, OOCAttributes)
                    ' 4.2.3.2. Geom-GIS (BlockRef): MoveSymbolX:MoveSymbolY.Annotext ###
                    If OkToContinue AndAlso IsGisGeom Then OkToContinue = setOOCGeomInfoSub_GISGeom(tempDBObj, Me.GisGeomHandle, Me.SymbMoveX, Me.SymbMoveY, Me.ScalesToShow, Me.AttMoveX, Me.AttMoveY)
                    ' 4.2.3.X. Annotation-GIS (BlockRef): MoveTextX:MoveTextY.Annotext ##
                    If OkToContinue AndAlso IsGisAnno Then
                        OkToContinue = setOOCGeomInfoSub_GISAnnotation(tempDBObj, Me.GisAnnoHandle, Me.OOCDispRepID, Me.AnnoMoveX, Me.AnnoMoveY, Me.ScalesToShow, Me.AttMoveX0, Me.AttMoveY0, Me.AttMoveX1, Me.AttMoveY1, Me.AttMoveX2, Me.AttMoveY2)
                    End If
                    ' 4.2.3.4. Geom-Rep (Entity): DispRep + Drawfcnoptions (hier)
                    If OkToContinue AndAlso (IsDispGeom Or IsDispAnno) Then OkToContinue = setOOCGeomInfoSub_DispRep(tempDBObj, Me.GisGeomHandle, Me.OOCDispRepID, Me.OOCDispRepDrawFuncID, Me.OOCDispRepIsNeighbourDepending, Me.DispRepDrawOrderFinal)
                    ' 4.2.3.4. Geom-Rep (Entity): Baseref-Group + Drawfcnoptions
                    If OkToContinue AndAlso IsDispGeom AndAlso DispRepBaseHandlesExists Then OkToContinue = setOOCGeomInfoSub_DispRepBaseHandles(TrAct, tempDBObj, Me.OOCDispRepID, Me.DispRepBaseHandles)
                    'DispRep Anno######################
                    If OkToContinue AndAlso IsDispAnno Then OkToContinue = setOOCGeomInfoSub_DispRepAnnotation(tempDBObj, Me.GisAnnoHandle, Me.OOCDispRepID)
                    ' Err.Number also catches errors that On Error Resume Next skipped in this
                    ' method, which OkToContinue would not show.
                    If OkToContinue AndAlso Err.Number = 0 Then
                        ReturnValue = True
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Saving OOC-Data to entity failed", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Entity is write-protected", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                End If
                tempDBObj = Nothing
            Else
                If AcadEnt Is Nothing Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Entity does not exist", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ElseIf AcadEnt.IsErased Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Entity was deleted", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                End If
            End If
            On Error GoTo 0
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Replaces only this object's ISHXOOC_OOCInfo group, leaving other applications' XData
        ''' untouched, with the object ID and the theme geometry type as 32-bit integers (1071) in
        ''' the order getOOCGeomInfo reads them. An exception is reported and gives False.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_OOCInfo(ByRef DBObj As DBObject, ByVal OOCObjectID As Long, ByVal ThemeGeomType As Integer) As Boolean
            Dim ReturnValue As Boolean
            Try
                Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_OOCInfo"), New TypedValue(1071, OOCObjectID), New TypedValue(1071, ThemeGeomType))
                DBObj.XData = TempResultBuffer
                TempResultBuffer = Nothing
                ReturnValue = True
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (GeomInfo) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Replaces only the ISHXOOC_GISGeom group. The order handle, two reals, scale string, two
        ''' reals yields the +1 to +6 offsets getOOCGeomInfo uses; the scale string is written even
        ''' when empty, so a reader finds it at +4 and the second pair at +5 and +6.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_GISGeom(ByRef DBObj As DBObject, ByVal GisGeomHandle As String, ByVal MoveX As Double, ByVal MoveY As Double, ByVal ScalesToShow As String, ByVal AttMoveX As Double, ByVal AttMoveY As Double) As Boolean
            Dim ReturnValue As Boolean = True
            Try
                Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISGeom"), New TypedValue(1005, GisGeomHandle), New TypedValue(1040, MoveX), New TypedValue(1040, MoveY), New TypedValue(1000, ScalesToShow), New TypedValue(1040, AttMoveX), New TypedValue(1040, AttMoveY))
                DBObj.XData = TempResultBuffer
                TempResultBuffer = Nothing
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (GisGeom) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Stores only the representation ID in XData and puts the handles into an Xrecord named
        ''' ISHXOOC_ParentHandles in the object's extension dictionary, one group code 5 entry per
        ''' non-blank item, e.g. "1A3; ;2B0" gives two entries. A list that is Nothing or holds only
        ''' semicolons and spaces writes nothing and returns True.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_DispRepBaseHandles(ByRef TrAct As Transaction, ByRef DBObj As DBObject, ByVal DispRepID As Integer, ByVal DispRepBaseHandles As String) As Boolean
            Dim ReturnValue As Boolean = True
            If DispRepBaseHandles IsNot Nothing AndAlso DispRepBaseHandles.Replace(";", "").Trim.Length > 0 Then
                ReturnValue = False
                Try
                    Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepBaseHandles"), New TypedValue(1071, DispRepID))
                    DBObj.XData = TempResultBuffer
                    TempResultBuffer = Nothing
                    Dim XDict As DBDictionary
                    Try
                        ' Any exception from creating the dictionary is ignored; Finally opens the
                        ' existing or new dictionary for write either way.
                        DBObj.CreateExtensionDictionary()
                    Catch ex As Exception

                    Finally
                        XDict = TrAct.GetObject(DBObj.ExtensionDictionary, OpenMode.ForWrite, True, True)

                    End Try
                    If XDict IsNot Nothing Then
                        Dim XRec As New Xrecord
                        Dim ResBuffer As New ResultBuffer
                        Dim arrBaseHandles() As String = DispRepBaseHandles.Split(";"c)
                        If arrBaseHandles IsNot Nothing AndAlso arrBaseHandles.GetUpperBound(0) >= 0 Then
                            For i As Integer = 0 To arrBaseHandles.GetUpperBound(0)
                                If arrBaseHandles(i).Trim.Length > 0 Then ResBuffer.Add(New TypedValue(5, arrBaseHandles(i).Trim))
                            Next
                        End If
                        XRec.Data = ResBuffer
                        ' SetAt with the same key replaces an earlier Xrecord, so rewriting
                        ' replaces the whole list instead of appending to it.
                        XDict.SetAt("ISHXOOC_ParentHandles", XRec)
                        TrAct.AddNewlyCreatedDBObject(XRec, True)

                        ResBuffer = Nothing

                        ReturnValue = True

                        XRec.Dispose()
                        XDict.Dispose()
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (DispRepBaseHandles) could not be saved to entity (Dictionary not available)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (DispRepBaseHandles) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                End Try
            End If
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Writes the annotation group in the layout getOOCGeomInfo expects: handle, representation
        ''' ID (1071), offset pair, scale string and the three extra offset pairs, twelve entries
        ''' including the marker, so the reader's check for eleven entries after the marker is met.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_GISAnnotation(ByRef DBObj As DBObject, ByVal GisAnnotationHandle As String, ByVal DispRepID As Integer, ByVal MoveX As Double, ByVal MoveY As Double, ByVal ScalesToShow As String, ByVal AnnoMoveX0 As Double, ByVal AnnoMoveY0 As Double, ByVal AnnoMoveX1 As Double, ByVal AnnoMoveY1 As Double, ByVal AnnoMoveX2 As Double, ByVal AnnoMoveY2 As Double) As Boolean
            Dim ReturnValue As Boolean
            Try
                Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISAnno"), New TypedValue(1005, GisAnnotationHandle), New TypedValue(1071, DispRepID), New TypedValue(1040, MoveX), New TypedValue(1040, MoveY), New TypedValue(1000, ScalesToShow), New TypedValue(1040, AnnoMoveX0), New TypedValue(1040, AnnoMoveY0), New TypedValue(1040, AnnoMoveX1), New TypedValue(1040, AnnoMoveY1), New TypedValue(1040, AnnoMoveX2), New TypedValue(1040, AnnoMoveY2))
                DBObj.XData = TempResultBuffer
                TempResultBuffer = Nothing
                ReturnValue = True
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (GisAnnotation) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Writes "OOCObjectID:&lt;id&gt;" first from the parameter, then every other attribute as
        ''' a name:value pair through PairString(":"); an OOCObjectID entry in the collection is
        ''' skipped so the ID is not stored twice. Sub-object markers and sub-object attributes are
        ''' written the same way and recognised on reading by their prefix. A missing or empty
        ''' collection writes nothing and only queues a message.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_Attributes(ByRef DBObj As DBObject, ByVal OOCObjectID As Integer, ByVal Attributes As Collection) As Boolean
            Dim ReturnValue As Boolean = True
            If Attributes IsNot Nothing AndAlso Attributes.Count > 0 Then
                Try
                    Dim TempResultBuffer As New ResultBuffer
                    TempResultBuffer.Add(New TypedValue(1001, "ISHXOOC_Attributes"))
                    TempResultBuffer.Add(New TypedValue(1000, "OOCObjectID:" & OOCObjectID.ToString))

                    For Each Attrib As OOCKernel.TORTERIOAttribute In Attributes
                        If Attrib.Name <> "OOCObjectID" Then TempResultBuffer.Add(New TypedValue(1000, Attrib.PairString(":")))
                    Next

                    DBObj.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    ReturnValue = True
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (Attributes) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                    ReturnValue = False
                End Try
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (Attributes) could not be saved to entity, no attributes present", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Uses the caller's transaction when one is given and leaves it open; otherwise opens its
        ''' own and ends it with True on success or False on an exception. The entity is reopened
        ''' for write by ObjectId, also when erased or on a locked layer.
        ''' </summary>
        Public Function setOOCGeomInfoSub_Attributes(Optional ByRef TrAct As Transaction = Nothing) As Boolean
            Dim TempTrAct As Transaction = Nothing
            Try
                If TrAct Is Nothing Then
                    TempTrAct = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                Else
                    TempTrAct = TrAct
                End If

                Dim tempDBObj As DBObject = TempTrAct.GetObject(AcadEnt.ObjectId, OpenMode.ForWrite, True, True)
                setOOCGeomInfoSub_Attributes = setOOCGeomInfoSub_Attributes(tempDBObj, OOCObjectID, OOCAttributes)

                If TrAct Is Nothing Then pOOCKernelConnDoc.AcadDocDB_TransActionStop(TempTrAct, True, False)
            Catch ex As Exception
                If TrAct Is Nothing Then pOOCKernelConnDoc.AcadDocDB_TransActionStop(TempTrAct, False, False)
                setOOCGeomInfoSub_Attributes = False
            End Try
        End Function

        ''' <summary>
        ''' Writes handle, representation ID, draw order (1070), draw function ID and the neighbour
        ''' flag as 1 or 0 (1070), matching the +1 to +5 offsets getOOCGeomInfo reads.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_DispRep(ByRef DBObj As DBObject, ByVal GisGeomHandle As String, ByVal DispRepID As Integer, ByVal DrawFuncID As Integer, ByVal DrawFuncNeighbourDepending As Boolean, ByVal DrawOrderFinal As Short) As Boolean
            Dim ReturnValue As Boolean = True
            Try
                Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRep"), New TypedValue(1005, GisGeomHandle), New TypedValue(1071, DispRepID), New TypedValue(1070, DrawOrderFinal), New TypedValue(1071, DrawFuncID), New TypedValue(1070, CShort(IIf(DrawFuncNeighbourDepending, 1, 0))))
                DBObj.XData = TempResultBuffer
                TempResultBuffer = Nothing
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (DispRep) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function
        ''' <summary>
        ''' The parameter named GisGeomHandle receives the annotation handle from
        ''' setOOCGeomInfo_OOCInfoAll; it is stored at +1, where getOOCGeomInfo reads it into
        ''' GisAnnoHandle.
        ''' </summary>
        Public Shared Function setOOCGeomInfoSub_DispRepAnnotation(ByRef DBObj As DBObject, ByVal GisGeomHandle As String, ByVal DispRepID As Integer) As Boolean
            Dim ReturnValue As Boolean = True
            Try
                Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepAnno"), New TypedValue(1005, GisGeomHandle), New TypedValue(1071, DispRepID))
                DBObj.XData = TempResultBuffer
                TempResultBuffer = Nothing
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectData (DispRepAnnotation) could not be saved to entity", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Builds a selection ID from the handle, e.g. "1A3" gives "ISHXOOC_DispRep$1A3".
        ''' </summary>
        Public Shared Function getOOCDispRepSelectID(ByVal GisGeomHandle As String) As String
            Return "ISHXOOC_DispRep$" & GisGeomHandle
        End Function

        ''' <summary>
        ''' Setting XData with only an application name removes that application's group, so the
        ''' seven OOC groups are cleared one by one while other applications' data stays. The entity
        ''' is upgraded to write if needed and the ISHXOOC_ParentHandles Xrecord is erased; errors
        ''' are skipped.
        ''' </summary>
        Public Shared Sub removeOOCGeomInfo(ByRef Ent As Entity)
            On Error Resume Next
            If Ent IsNot Nothing Then
                If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
                If Ent.IsWriteEnabled Then
                    Dim TempResultBuffer As New ResultBuffer(New TypedValue(1001, "ISHXOOC_OOCInfo"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISGeom"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISAnno"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_Attributes"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRep"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepAnno"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    TempResultBuffer = New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepBaseHandles"))
                    Ent.XData = TempResultBuffer
                    TempResultBuffer = Nothing

                    If Not Ent.ExtensionDictionary.IsNull Then
                        ' ObjectId.GetObject opens through the top transaction, so a transaction
                        ' must be active when this step runs.
                        Dim XDict As DBDictionary = Ent.ExtensionDictionary.GetObject(OpenMode.ForWrite)
                        If XDict IsNot Nothing AndAlso XDict.Contains("ISHXOOC_ParentHandles") Then
                            XDict.GetAt("ISHXOOC_ParentHandles").GetObject(OpenMode.ForWrite).Erase()
                        End If
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Element not write-enabled", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.IsError, False, Nothing)
                End If
            End If
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' MemberwiseClone copies fields only: the clone shares the attribute collection, entity,
        ''' object and kernel connection, so changing an attribute in one shows in the other, and
        ''' myFinalize on either clears the shared collection.
        ''' </summary>
        Public Function Clone() As OOCGeomInfo
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Values are distinct powers of two so the Is* properties can test them as bits; unknown
        ''' (0) makes every one of them false.
        ''' </summary>
        Public Enum OOCGisDispTypes As Integer
            unknown = 0
            GIS_Geom = 1
            GIS_Annotation = 2
            DISP_Geom = 4
            DISP_Annotation = 8
        End Enum

    End Class
End Namespace
