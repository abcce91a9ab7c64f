' Sends AutoCAD entities listed in the rows of a DataSet to the OoC kernel. Rows are read in two
' passes over every table: the first pass collects island geometry, and the second collects
' ordinary geometry and point annotations. Both passes fill parallel lists inside one transaction.
' That transaction is committed before the kernel is called. Kernel_GeomAdd and
' Kernel_GeomAnnotationAdd then each receive their lists in one batch. When the CadGeom_Delete
' setting is on and the kernel reports as many accepted items as were sent, a new transaction
' erases the source entities. Entities that cannot be mapped to a definition are passed to
' setEntToErrLayer.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.ExChangeMain
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Each DS row is read through the columns OOCObjectID, EntHandle, EntIsIsland, EntLen,
    ''' OOCDrawFuncID and, optionally, ExpIsLands. ShpImportEvalMode is only passed through to every
    ''' FormulaEval call. Errors in a single row are logged and that row is skipped, so the result
    ''' is False only when an exception reaches the outer Catch.
    ''' </summary>
    Private Shared Function transferEntsToKernel(ByRef AcadDoc As Document, ByRef KernelConnDoc As OOCKernelConnDoc, ByRef ConfigData As OOCConfigData, ByRef DS As DataSet, ShpImportEvalMode As Integer) As Boolean
        Dim RetVal As Boolean = False

        ' The kernel's draw flag is captured here so that the Finally block can write it back. The
        ' flag therefore ends as it started, even if this method fails partway through.
        Dim DoKernelGeomDraw As Boolean = KernelConnDoc.OOCKernel.GeomDrawEnable

        ' The first five lists run in parallel. Every accepted island or geometry adds exactly one
        ' entry to each, so index n in each list describes the same entity. Islands get a zero
        ' displacement in GeomDisp_AL.
        Dim GeomID_AL As New TORTERIOArray
        Dim GeomDefKeyVar_AL As New TORTERIOArray
        Dim GeomPoints_AL As New TORTERIOArray
        Dim GeomAttribute_AL As New TORTERIOArray
        Dim GeomDisp_AL As New TORTERIOArray

        ' These four annotation lists are parallel in the same way as the geometry lists. Every
        ' accepted DBPoint adds one entry to each list. The AnnoPosition entry is itself a
        ' one-element TORTERIOArray.
        Dim AnnoID_AL As New TORTERIOArray
        Dim AnnoKeyVar_Al As New TORTERIOArray
        Dim AnnoPosition As New TORTERIOArray
        Dim AnnoInsertionOffsetX As New TORTERIOArray

        ' These collections hold the ObjectIds of entities queued for the kernel, one for geometry
        ' and one for annotation points. They are read only by the erase steps that run after the
        ' kernel calls.
        Dim ObjectIDColl As New ObjectIdCollection
        Dim AnnoObjectIDColl As New ObjectIdCollection

        ' The transaction is declared outside the Try so that the Finally block can dispose it. It
        ' is set back to Nothing after every commit and dispose, so it is never disposed twice.
        Dim AcadTrans As Transaction = Nothing

        Try

            AcadTrans = AcadDoc.TransactionManager.StartTransaction

            Dim AcadModelSpace As BlockTableRecord = getModelSpace(AcadTrans, AcadDoc.Database, OpenMode.ForWrite)

            ' With no DataSet or no tables, nothing is sent. The transaction opened above is then
            ' disposed in Finally without a commit, and the method still returns True.
            If Not DS Is Nothing AndAlso Not DS.Tables Is Nothing AndAlso DS.Tables.Count > 0 Then

                '****************************************************
                'Inseln zuerst 
                '****************************************************
                Dim iTab As Integer = 0
                ' First pass: islands only. They are queued ahead of all other geometry, so they
                ' reach the kernel first in every list.
                For Each dt As DataTable In DS.Tables
                    ' An empty filter selects every row. The sort puts rows with EntIsIsland True
                    ' first, and within each group the rows go from largest to smallest EntLen.
                    Dim AR() As DataRow = dt.Select("", "EntIsIsland DESC,EntLen DESC")
                    For Each Row As DataRow In AR
                        ' Rows with a negative OOCObjectID are ignored in both passes. A row
                        ' carrying a non-null ExpIsLands value takes this branch, so the
                        ' EntIsIsland branch below is not evaluated for it. The row's own entity
                        ' can still be handled in the second pass if EntIsIsland is not True.
                        If CInt(Row.Item("OOCObjectID")) >= 0 _
                        AndAlso dt.Columns.Contains("ExpIsLands") _
                        AndAlso Not IsDBNull(Row.Item("ExpIsLands")) Then
                            Try
                                ' If the cell does not hold a DBObjectCollection, the cast throws.
                                ' The inner Catch logs it, and only this row is skipped.
                                Dim DBObjColl As DBObjectCollection = CType(Row.Item("ExpIsLands"), DBObjectCollection)
                                If Not DBObjColl Is Nothing AndAlso DBObjColl.Count > 0 Then
                                    'wenn die Config den ISLAND noch kennt (Export aus Config prüfen)
                                    If ConfigData.OOCObjectColl.Contains(Row.Item("OOCObjectID").ToString) Then
                                        'cadOOCObject herausfinden
                                        Dim ConfigOOCObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Row.Item("OOCObjectID").ToString)

                                        'wenn eine IslandDef verfügbar ist
                                        If Not ConfigOOCObject.OOCTheme.DefaultObject Is Nothing Then
                                            'Islands ablegen
                                            For Each Ent As Entity In DBObjColl
                                                'solange eine IslandDef enthalten ist
                                                GeomID_AL.Add(CType(ConfigOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)

                                                ' A new OOCGeomInfo is created for each island
                                                ' entity, so every entry in GeomAttribute_AL is that
                                                ' entity's own OOCAttributes. For islands, OOCObject
                                                ' is the theme's DefaultObject, not the row's
                                                ' configured object.
                                                Dim OOCGeomInfo As OOCGeomInfo = New OOCGeomInfo(KernelConnDoc)
                                                OOCGeomInfo.OOCObject = ConfigOOCObject.OOCTheme.DefaultObject

                                                ' The numeric value of the entity handle is the key
                                                ' for this geometry. The same value is used in the
                                                ' second pass, so an entity sent from both passes
                                                ' would appear twice.
                                                GeomDefKeyVar_AL.Add(Ent.Handle.Value)
                                                ' The points are taken from the entity within the
                                                ' kernel tolerance. Each island then gets a zero
                                                ' displacement and no rotation formula.
                                                GeomPoints_AL.Add(OOCDrawFunc.getPointsFromEntity(Ent, KernelConnDoc.Tolerance)) 'Entity.AcadEnt
                                                GeomAttribute_AL.Add(OOCGeomInfo.OOCAttributes)
                                                GeomDisp_AL.AddP(New OOCGeom.OOCGeomBaseXYZR(0, 0, 0))

                                                ' The ObjectId is recorded so the entity can be
                                                ' erased once the kernel has accepted all geometry.
                                                ObjectIDColl.Add(Ent.ObjectId)

                                            Next Ent
                                        Else
                                            ' The theme has no DefaultObject, so none of this
                                            ' row's island entities are queued. Each one is moved
                                            ' to the error layer, and no transaction is passed for
                                            ' this move.
                                            TORTERIOMessaging.MessageAdd2("Für OOCObject '" & Row.Item("OOCObjectID").ToString & "' ist keine Definition/Inseldefinition vorhanden",,,,)

                                            For Each Ent As Entity In DBObjColl
                                                setEntToErrLayer(Nothing, AcadDoc, Ent, ExChangeMain.LayerNameSuffix_Err)

                                            Next Ent
                                        End If

                                    End If
                                End If
                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd2("Zuweisungsfehler Inselobjekt", ex,,,)
                            End Try

                        ElseIf CInt(Row.Item("OOCObjectID")) >= 0 AndAlso
                            dt.Columns.Contains("EntIsIsLand") AndAlso
                            Not IsDBNull(Row.Item("EntIsIsLand")) AndAlso
                            CBool(Row.Item("EntIsIsland")) Then

                            'cadOOCObject herausfinden
                            Dim ConfigOOCObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Row.Item("OOCObjectID").ToString)
                            ' This island branch covers a row whose own entity is the island.
                            ' Unlike the ExpIsLands branch, it has no per-row Try and does not
                            ' check that the OOCObjectID is in the configuration first. An
                            ' exception here therefore goes to the outer Catch and ends the whole
                            ' transfer with False.
                            Dim AcadObjectID As ObjectId = getObjectIDByHandle(AcadDoc.Database, CStr(Row.Item("EntHandle")))
                            ' The entity is opened for write because it may be moved to the error
                            ' layer below.
                            Dim Ent As Entity = AcadTrans.GetObject(AcadObjectID, OpenMode.ForWrite)

                            'wenn eine IslandDef verfügbar ist
                            If Not ConfigOOCObject.OOCTheme.DefaultObject Is Nothing Then
                                'Islands ablegen
                                'solange eine IslandDef enthalten ist
                                GeomID_AL.Add(CType(ConfigOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)

                                Dim OOCGeomInfo As OOCGeomInfo = New OOCGeomInfo(KernelConnDoc)
                                OOCGeomInfo.OOCObject = ConfigOOCObject.OOCTheme.DefaultObject

                                GeomDefKeyVar_AL.Add(Ent.Handle.Value)
                                GeomPoints_AL.Add(OOCDrawFunc.getPointsFromEntity(Ent, KernelConnDoc.Tolerance)) 'Entity.AcadEnt
                                GeomAttribute_AL.Add(OOCGeomInfo.OOCAttributes)
                                GeomDisp_AL.AddP(New OOCGeom.OOCGeomBaseXYZR(0, 0, 0))

                                ObjectIDColl.Add(Ent.ObjectId)

                            Else
                                TORTERIOMessaging.MessageAdd2("Für OOCObject '" & Row.Item("OOCObjectID").ToString & "' ist keine Definition/Inseldefinition vorhanden",,,,)

                                ' Moved to the error layer and not queued. Its ObjectId is never
                                ' added to ObjectIDColl, so it is not erased later.
                                setEntToErrLayer(Nothing, AcadDoc, Ent, ExChangeMain.LayerNameSuffix_Err)

                            End If
                        End If
                    Next Row
                Next dt
                '****************************************************
                'dann die Elemente
                '****************************************************
                Dim iC_Geom As Integer = 0
                Dim iC_Anno As Integer = 0

                ' Second pass: the same ordering, but now only rows whose EntIsIsland column is
                ' missing, null or False. A row handled through ExpIsLands in the first pass comes
                ' through here again for its own entity.
                For Each dt As DataTable In DS.Tables
                    Dim AR() As DataRow = dt.Select("", "EntIsIsland DESC,EntLen DESC")
                    For Each Row As DataRow In AR
                        If CInt(Row.Item("OOCObjectID")) >= 0 AndAlso
                            (Not dt.Columns.Contains("EntIsIsland") OrElse
                            IsDBNull(Row.Item("EntIsIsland")) OrElse
                            Not CBool(Row.Item("EntIsIsland"))) Then

                            Try
                                ' Rows with an unknown OOCObjectID are skipped without a message,
                                ' as in the island pass.
                                If ConfigData.OOCObjectColl.Contains(Row.Item("OOCObjectID").ToString) Then
                                    'cadOOCObject herausfinden
                                    Dim ConfigOOCObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Row.Item("OOCObjectID").ToString)
                                    'der cadOOCObject ist immer "richtig",
                                    'beim Export von Config zu Tabellen wurde checkConfig_OOCObjectTab durchgeführt

                                    'das cadOOCObjectDrawFunc herausfinden (ID in Row)
                                    Dim ConfigOOCObjectDrawFunc As OOCConfigData.OOCObjectDrawFunc = ConfigOOCObject.OOCDrawFuncColl(False)(Row.Item("OOCDrawFuncID").ToString)

                                    ' The drawing function is looked up by the row's
                                    ' OOCDrawFuncID. Its PropsA object supplies the formula
                                    ' strings for attributes, rotation and displacement, plus the
                                    ' AsAnnoPosition switch.
                                    Dim ConfigOOCObjectDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA = ConfigOOCObjectDrawFunc.OOCDrawFuncPropsA

                                    ' The entity is found again from its handle text. If the
                                    ' handle does not resolve, the Try below logs the error and
                                    ' the row is skipped.
                                    Dim AcadObjectID As ObjectId = getObjectIDByHandle(AcadDoc.Database, Row.Item("EntHandle").ToString)
                                    Dim Ent As Entity = AcadTrans.GetObject(AcadObjectID, OpenMode.ForWrite)

                                    If Not Ent Is Nothing Then
                                        ' The branch is chosen by comparing type names as strings.
                                        ' ImportGeom rows become geometry and ImportAnnotation
                                        ' rows become annotations. Any other subtype matches no
                                        ' Case, so the row is neither sent nor moved to the error
                                        ' layer.
                                        Select Case ConfigOOCObjectDrawFuncPropsA.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                                            Case GetType(OOCConfigData.OOCObjectExchangeFunc_ImportGeom).ToString
                                                ' For ordinary geometry, OOCObject is the configured
                                                ' object itself. Its attribute collection is the set
                                                ' of names the attribute formulas may fill.
                                                Dim OOCGeomInfo As OOCGeomInfo = New OOCGeomInfo(KernelConnDoc)
                                                OOCGeomInfo.OOCObject = ConfigOOCObject
                                                ' The points are read before any formula is
                                                ' evaluated. For dynamic themes, the first element
                                                ' of this array also serves as the reference point
                                                ' for rotation and displacement.
                                                Dim tGeomPoints As Object = OOCDrawFunc.getPointsFromEntity(Ent, KernelConnDoc.Tolerance) 'Entity.AcadEnt

                                                '****************************************************
                                                'Geometrieattribute 
                                                '****************************************************
                                                Dim AttString As String = ""
                                                If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_AttributesEval Is Nothing _
                                                AndAlso ConfigOOCObjectDrawFuncPropsA.ShpIn_AttributesEval.Length > 0 Then

                                                    ' Row values are substituted into the attribute
                                                    ' formula. The result is a list of name:value pairs
                                                    ' separated by "|||", and each pair is evaluated on
                                                    ' its own below.
                                                    AttString = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_AttributesEval)
                                                    'in AttString stehen jetzt Attributsbelegungen der Form:
                                                    '     TORTERIOKey_ASB_LENGTH:"xxxxx"|||TORTERIOKey_ASB_TYP:'yyy'
                                                    'bzw. das interne Format
                                                    '     TORTERIOKey_ASB_LEN:10:xxxxx|||TORTERIOKey_ASB_TYP:20:yyyy
                                                    'bzw. das Export Format 
                                                    '     TORTERIOKey_ASB_LEN:=[LENGTH](*2)|||TORTERIOKey_ASB_TYP:yyyy 

                                                    'combiniere alle Attributebelegungen zu einem String
                                                    If Not AttString Is Nothing AndAlso AttString.Length > 0 Then
                                                        Dim tStr() As String = Split(AttString, "|||")
                                                        AttString = ""
                                                        For i As Integer = 0 To tStr.GetUpperBound(0)
                                                            ' The name is the text before the first colon. The
                                                            ' value is everything after that colon, because Mid
                                                            ' is 1-based. For example, "TYP:'yyy'" gives the
                                                            ' name "TYP" (3 characters), and Mid from position 5
                                                            ' gives the value "'yyy'".
                                                            Dim tAttName As String = TORTERIOString.TORTERIO_StringPart(tStr(i), 0, ":")
                                                            Dim tAttValue As String = Mid(tStr(i), tAttName.Length + 2)

                                                            ' A leading "=" marks a formula. It is removed so
                                                            ' that only the expression reaches FormulaEval.
                                                            If tAttValue.StartsWith("=") Then
                                                                'die Attributeval ist eine Formel (/textfix wurde vorab als Formel gesetzt)
                                                                tAttValue = Mid(tAttValue, 2)
                                                            End If

                                                            ' Every value goes through FormulaEval, whether or
                                                            ' not it is a formula. A Nothing result becomes an
                                                            ' empty string through Convert.ToString. An empty
                                                            ' result counts as successful, so it replaces the
                                                            ' value and the attribute is then left unset.
                                                            Dim tAttValueFormulaEval As String = Convert.ToString(FormulaEval(tAttValue, ShpImportEvalMode))

                                                            ' The check is case-insensitive, because of ToUpper
                                                            ' and the surrounding * wildcards. When the result
                                                            ' contains SYNTAXERROR or EXCEPTION, the raw text is
                                                            ' kept as the value instead of the error text.
                                                            If Not tAttValueFormulaEval.ToUpper Like "*SYNTAXERROR*" AndAlso
                                                                Not tAttValueFormulaEval.ToUpper Like "*EXCEPTION*" Then
                                                                'Formel wurde evaluiert
                                                                tAttValue = tAttValueFormulaEval
                                                            End If

                                                            ' An empty value never overwrites an attribute. A
                                                            ' message is written only when the evaluation itself
                                                            ' reported an error.
                                                            If tAttValue.Length > 0 Then
                                                                ' One pair of single quotes is stripped, then one
                                                                ' pair of double quotes. So 'abc' becomes abc, and
                                                                ' "'abc'" is reduced to abc in two steps.
                                                                If tAttValue.StartsWith("'") AndAlso tAttValue.EndsWith("'") Then
                                                                    tAttValue = Mid(tAttValue, 2, tAttValue.Length - 2)
                                                                End If
                                                                If tAttValue.StartsWith("""") AndAlso tAttValue.EndsWith("""") Then
                                                                    tAttValue = Mid(tAttValue, 2, tAttValue.Length - 2)
                                                                End If
                                                                Try
                                                                    ' Only attributes already in the collection can be
                                                                    ' set, looked up under the name with "TORTERIOKey_"
                                                                    ' in front. Unknown names are reported and skipped.
                                                                    ' The value is always assigned as a string.
                                                                    If OOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & tAttName) Then
                                                                        CType(OOCGeomInfo.OOCAttributes("TORTERIOKey_" & tAttName), OOCKernel.TORTERIOAttribute).Value = tAttValue
                                                                    Else
                                                                        'Die Typen der Attribute sind nach der Config
                                                                        TORTERIOMessaging.MessageAdd2("Fehler bei Übernahme von Attribut '" & tAttName & "', Attributswert '" & tAttValue & "' (" & ConfigOOCObject.Description & ")",,,,)
                                                                    End If
                                                                Catch ex As Exception
                                                                    TORTERIOMessaging.MessageAdd2("Fehler bei Übernahme von Attribut '" & tAttName & "', Attributswert '" & tAttValue & "'", ex,,,)
                                                                End Try
                                                            Else
                                                                If tAttValueFormulaEval.ToUpper Like "*SYNTAXERROR*" OrElse
                                                                    tAttValueFormulaEval.ToUpper Like "*EXCEPTION*" Then
                                                                    TORTERIOMessaging.MessageAdd2("Fehler bei Formel " & tAttValue & vbNewLine &
                                                                                             "retournierte: " & tAttValueFormulaEval,,,,)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If

                                                '****************************************************
                                                'ROTATION/YPRESERv/Verschiebung
                                                '****************************************************
                                                Dim tOOCGeomBaseXYZR As New OOCGeom.OOCGeomBaseXYZR(0, 0, 0)

                                                ' Rotation and displacement formulas apply only when
                                                ' DefThemeTypeVID is 1. For every other theme type,
                                                ' a zero displacement is queued and the rotation
                                                ' formula is not read.
                                                If ConfigOOCObject.OOCTheme.DefThemeTypeVID = 1 Then
                                                    'alle dynamischen GeomDefs
                                                    'tOOCGeomBaseXYZR ist mit den Punkten vom OOCGeomPoints_AL identent aber nur was Rotation und Verschiebung
                                                    Dim OOCGeomBaseXYZR As OOCGeomBaseXYZR = CType(CType(tGeomPoints, TORTERIOArray)(0), OOCGeomBaseXYZR)

                                                    ' The rotation is written to the first point's base
                                                    ' object, not to the displacement that is queued for
                                                    ' this entity.
                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval.Length > 0 Then

                                                        Dim Rotation As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval)
                                                        ' The formula is wrapped in parentheses before
                                                        ' evaluation. Commas become dots so that Val reads
                                                        ' "12,5" as 12.5. Val stops at the first character
                                                        ' it cannot parse, so non-numeric text gives 0.
                                                        Dim tRotation As Object = FormulaEval("(" & Rotation & ")", ShpImportEvalMode)
                                                        If Not tRotation Is Nothing AndAlso tRotation.ToString.Length > 0 Then
                                                            'Rotation ist bei tOOCGeomBaseXYZR leer, das wird aber tatsächlich für Orientation verwendet
                                                            OOCGeomBaseXYZR.Rotation = Val(tRotation.ToString.Replace(",", "."))
                                                        End If
                                                    End If

                                                    ' The X and Y formulas give absolute target
                                                    ' coordinates, not offsets.
                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval.Length > 0 Then

                                                        Dim DispAbsX As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval)
                                                        Dim tDispAbsX As Object = FormulaEval("(" & DispAbsX & ")", ShpImportEvalMode)
                                                        If Not tDispAbsX Is Nothing AndAlso tDispAbsX.ToString.Length > 0 Then
                                                            tOOCGeomBaseXYZR.X = Val(tDispAbsX.ToString.Replace(",", "."))
                                                        End If
                                                    End If

                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval.Length > 0 Then

                                                        Dim DispAbsY As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval)
                                                        Dim tDispAbsY As Object = FormulaEval("(" & DispAbsY & ")", ShpImportEvalMode)
                                                        If Not tDispAbsY Is Nothing AndAlso tDispAbsY.ToString.Length > 0 Then
                                                            tOOCGeomBaseXYZR.Y = Val(tDispAbsY.ToString.Replace(",", "."))
                                                        End If
                                                    End If

                                                    ' A non-zero target is turned into an offset from
                                                    ' the first point. For example, a target X of 105
                                                    ' with a first point at X 100 gives a displacement X
                                                    ' of 5. A target of exactly 0 counts as not given,
                                                    ' so the displacement stays 0.
                                                    If tOOCGeomBaseXYZR.X <> 0 Then
                                                        tOOCGeomBaseXYZR.X = tOOCGeomBaseXYZR.X - OOCGeomBaseXYZR.X
                                                    End If
                                                    If tOOCGeomBaseXYZR.Y <> 0 Then
                                                        tOOCGeomBaseXYZR.Y = tOOCGeomBaseXYZR.Y - OOCGeomBaseXYZR.Y
                                                    End If
                                                End If
                                                ' These keep one entry per entity in each list and
                                                ' are made only once everything above has succeeded.
                                                ' The row order here is the order sent to the kernel.
                                                GeomID_AL.Add(CType(ConfigOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)
                                                GeomDefKeyVar_AL.Add(Ent.Handle.Value)
                                                GeomPoints_AL.Add(tGeomPoints)
                                                GeomAttribute_AL.Add(OOCGeomInfo.OOCAttributes)
                                                ObjectIDColl.Add(Ent.ObjectId)
                                                GeomDisp_AL.AddP(tOOCGeomBaseXYZR)


                                            Case GetType(OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation).ToString
                                                ' Annotations are accepted only from entities whose
                                                ' type is exactly DBPoint, because Equals compares
                                                ' the type. Every other entity is moved to the error
                                                ' layer using the current transaction.
                                                If Ent.GetType.Equals(GetType(DBPoint)) Then
                                                    'die Annotation hängt immer an einem Punkt
                                                    'hier wird ein eigene ArrayList für jeden Punkte verwendet
                                                    'und ein Positionsarray für die Textstückliste

                                                    AnnoID_AL.Add(CType(ConfigOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)
                                                    AnnoKeyVar_Al.Add(Ent.Handle.Value)

                                                    Dim tAnnoPosition As Point3d = CType(Ent, DBPoint).Position
                                                    ' The annotation position starts at the point's own
                                                    ' X, Y and Z, with rotation 0.
                                                    Dim tOOCGeomBaseXYZR As New OOCGeomBaseXYZR(tAnnoPosition.X, tAnnoPosition.Y, tAnnoPosition.Z, 0)

                                                    ' Each annotation gets its own one-element position
                                                    ' array. The position list and the key list
                                                    ' therefore stay index-aligned.
                                                    Dim tAnnoPosition_A As New TORTERIOArray

                                                    'Rotation verarbeiten
                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval.Length > 0 Then

                                                        Dim Rotation As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_RotationEval)
                                                        Dim tRotation As Object = FormulaEval("(" & Rotation & ")", ShpImportEvalMode)
                                                        If Not tRotation Is Nothing AndAlso tRotation.ToString.Length > 0 Then
                                                            ' Unlike geometry, the annotation's rotation is
                                                            ' stored on its position entry, and it is applied
                                                            ' for every theme type.
                                                            tOOCGeomBaseXYZR.Rotation = Val(tRotation.ToString.Replace(",", "."))
                                                        End If
                                                    End If

                                                    'übergebene Verschiebungen verarbeiten
                                                    Dim tDispOOCGeomBaseXYZR As New OOCGeomBaseXYZR(0, 0, 0, 0)
                                                    ' The displacement formulas are evaluated here
                                                    ' exactly as for geometry, giving absolute
                                                    ' coordinates that are read as not given when 0.
                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval.Length > 0 Then

                                                        Dim DispAbsX As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsXEval)
                                                        Dim tDispAbsX As Object = FormulaEval("(" & DispAbsX & ")", ShpImportEvalMode)
                                                        If Not tDispAbsX Is Nothing AndAlso tDispAbsX.ToString.Length > 0 Then
                                                            tDispOOCGeomBaseXYZR.X = Val(tDispAbsX.ToString.Replace(",", "."))
                                                        End If
                                                    End If

                                                    If Not ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval Is Nothing AndAlso
                                                        ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval.Length > 0 Then

                                                        Dim DispAbsY As String = ExChangeMain.FormulaReplaceVariables(Row, ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbsYEval)
                                                        Dim tDispAbsY As Object = FormulaEval("(" & DispAbsY & ")", ShpImportEvalMode)
                                                        If Not tDispAbsY Is Nothing AndAlso tDispAbsY.ToString.Length > 0 Then
                                                            tDispOOCGeomBaseXYZR.Y = Val(tDispAbsY.ToString.Replace(",", "."))
                                                        End If
                                                    End If
                                                    ' With AsAnnoPosition set, a non-zero target
                                                    ' replaces the position and the offset is reset to
                                                    ' 0. For example, a point at X 100 with target 120
                                                    ' gives position X 120 and offset X 0. Without the
                                                    ' switch, the position stays at 100 and the offset
                                                    ' becomes 120 − 100 = 20.
                                                    If ConfigOOCObjectDrawFuncPropsA.ShpIn_DispAbs_AsAnnoPosition Then
                                                        'wenn die Verschiebungskennung umfunktioniert ist zu absoluten Punkt
                                                        If tDispOOCGeomBaseXYZR.X <> 0 Then
                                                            tOOCGeomBaseXYZR.X = tDispOOCGeomBaseXYZR.X
                                                            tDispOOCGeomBaseXYZR.X = 0
                                                        End If
                                                        If tDispOOCGeomBaseXYZR.Y <> 0 Then
                                                            tOOCGeomBaseXYZR.Y = tDispOOCGeomBaseXYZR.Y
                                                            tDispOOCGeomBaseXYZR.Y = 0
                                                        End If
                                                    Else
                                                        If tDispOOCGeomBaseXYZR.X <> 0 Then
                                                            tDispOOCGeomBaseXYZR.X = tDispOOCGeomBaseXYZR.X - tAnnoPosition.X
                                                        End If
                                                        If tDispOOCGeomBaseXYZR.Y <> 0 Then
                                                            tDispOOCGeomBaseXYZR.Y = tDispOOCGeomBaseXYZR.Y - tAnnoPosition.Y
                                                        End If
                                                    End If

                                                    tAnnoPosition_A.AddP(tOOCGeomBaseXYZR)
                                                    AnnoPosition.Add(tAnnoPosition_A)

                                                    ' The offset is queued even when it is all zeros, so
                                                    ' the offset list stays index-aligned with the keys.
                                                    AnnoInsertionOffsetX.Add(tDispOOCGeomBaseXYZR)

                                                    ' The ObjectId is recorded so the point can be
                                                    ' erased after the annotation call.
                                                    AnnoObjectIDColl.Add(Ent.ObjectId)

                                                Else
                                                    setEntToErrLayer(AcadTrans, AcadDoc, Ent, ExChangeMain.LayerNameSuffix_Err)
                                                End If
                                        End Select
                                    End If
                                End If
                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd2("Zuweisungsfehler", ex,,,)
                            End Try

                        End If
                    Next Row
                Next dt

                If Not AcadTrans Is Nothing Then
                    'Transaktion muss geschlossen werden, damit der Kernel dann darauf zugreifen kann
                    AcadTrans.Commit()
                    AcadTrans.Dispose()
                    AcadTrans = Nothing
                End If

                ' The kernel is called only when at least one geometry entry was collected.
                ' Islands and ordinary geometry go in one batch, islands first.
                If GeomDefKeyVar_AL.Count > 0 Then
                    AcSendMessage(vbCr & GeomDefKeyVar_AL.Count.ToString & " Elemente werden an OoC-Kernel übergeben", True, False, True)
                    ' Originals are erased below only when CadGeom_Delete is set and the kernel
                    ' accepted every geometry that was sent.
                    Dim AddCount As Integer = KernelConnDoc.Kernel_GeomAdd(GeomID_AL, GeomDefKeyVar_AL, GeomPoints_AL, GeomAttribute_AL, Nothing, GeomDisp_AL, False)
                    ' AddCount is the number the kernel reports as accepted. The erase condition
                    ' compares it with the number of entries that were sent.
                    AcSendMessage(vbCr & AddCount.ToString & " Elemente übernommen", True, False, True)


                    'beseitige die Ursprungselemente, wenn sie in den Kernel übernommen worden sind.
                    If My.Settings.CadGeom_Delete AndAlso ObjectIDColl.Count > 0 AndAlso AddCount >= GeomDefKeyVar_AL.Count Then
                        ' Erasing runs in its own transaction. Ids that are no longer valid, or
                        ' were already erased, are skipped. If anything throws before Commit,
                        ' disposing the transaction in Finally abandons all the erases from this
                        ' step. The kernel result is kept, and only a message is logged.
                        Try
                            AcadTrans = AcadDoc.TransactionManager.StartTransaction
                            For Each ObjId As ObjectId In ObjectIDColl
                                If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                                    AcadTrans.GetObject(ObjId, OpenMode.ForWrite).Erase()
                                End If
                            Next
                            AcadTrans.Commit()
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Fehler beim Löschen der Ursprungselemente", ex,,,)
                        Finally
                            If Not AcadTrans Is Nothing Then
                                DirectCast(AcadTrans, IDisposable).Dispose()
                                AcadTrans = Nothing
                            End If
                        End Try
                    End If
                End If

                ' Annotations are sent in a separate call, after the geometry. The True argument
                ' and the offset list are passed as they are, and the two Nothing arguments fill
                ' the remaining parameters.
                If AnnoKeyVar_Al.Count > 0 Then
                    AcSendMessage(vbCr & AnnoKeyVar_Al.Count.ToString & " Annotations werden an OoC-Kernel übergeben", True, False, True)
                    Dim AddCount As Integer = KernelConnDoc.Kernel_GeomAnnotationAdd(AnnoID_AL, AnnoKeyVar_Al, AnnoPosition, True, AnnoInsertionOffsetX, Nothing, Nothing)
                    AcSendMessage(vbCr & AddCount.ToString & " Annotations übernommen", True, False, True)

                    ' The points are erased under the same rule as geometry: only when the setting
                    ' is on and the kernel accepted at least as many annotations as were sent.
                    If My.Settings.CadGeom_Delete AndAlso AnnoObjectIDColl.Count > 0 AndAlso AddCount >= AnnoKeyVar_Al.Count Then
                        Try
                            ' This is the same erase pattern as for geometry, with its own
                            ' transaction. A failure here leaves the points in place and only logs
                            ' the error.
                            AcadTrans = AcadDoc.TransactionManager.StartTransaction
                            For Each ObjId As ObjectId In AnnoObjectIDColl
                                If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                                    AcadTrans.GetObject(ObjId, OpenMode.ForWrite).Erase()
                                End If
                            Next
                            AcadTrans.Commit()
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Fehler beim Löschen der Ursprungselemente", ex,,,)
                        Finally
                            If Not AcadTrans Is Nothing Then
                                DirectCast(AcadTrans, IDisposable).Dispose()
                                AcadTrans = Nothing
                            End If
                        End Try
                    End If
                End If

            End If

            ' This line is reached when no exception escaped. Rows skipped by a per-row Catch do
            ' not prevent a True result.
            RetVal = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Übergabe an OoC-Kernel", ex,,,)
        Finally
            ' A transaction that is still open here was never committed. Disposing it abandons its
            ' changes, including error-layer moves made through it in the passes above.
            If Not AcadTrans Is Nothing Then
                DirectCast(AcadTrans, IDisposable).Dispose()
                AcadTrans = Nothing
            End If
            ' The kernel's draw flag is restored to the value captured at entry, on success and on
            ' failure.
            KernelConnDoc.OOCKernel.GeomDrawEnable = DoKernelGeomDraw
        End Try
        Return RetVal
    End Function

End Class
