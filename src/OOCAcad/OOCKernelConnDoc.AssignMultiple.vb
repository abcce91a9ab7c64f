' Assigns drawing entities to kernel themes in three ways, one per method of this part of
' OOCKernelConnDoc. The config-file path reads a chosen file and turns each usable line into an
' OOCAutoAssignMatch. It then walks model space and, for each entity whose match yields a point
' that hits exactly one kernel element of that theme, sends modified attributes and optional
' annotation blocks. The multiple-assign path gathers entities from FDO features, a point
' preselection or selected polylines, then splits them into already-assigned ones (attribute
' update) and new ones (geometry add); the FDO-polygon path converts polygons to temporary
' polylines only to read handles and points, then erases them. Each method fills parallel
' TORTERIOArrays inside one transaction from AcadDocDB_TransActionAdd, stops that transaction, and
' only then calls the kernel, with errors reported through TORTERIOMessaging rather than thrown.
Imports System.Text
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc


#Region "OOCModify_AssignFromConfig"

  ''' <summary>
  ''' Lets the user pick a configuration file, tests every model-space entity against the file's
  ''' lines, and sends the resulting attribute assignments and annotations to the kernel. Failures
  ''' are reported as messages, so a caller never sees an exception from here.
  ''' </summary>
  Sub OOCModify_AssignFromConfig(ByRef OOCObject As OOCConfigData.OOCObject _
                                 )

    '--- constants
    'none

    '--- variables
    Dim KernelGeomModifiedCount As Integer = 0
    Dim KernelGeomAddedCount As Integer = 0
    ' Declared outside the Try so every error message below, including the outer Catch, can name
    ' the file; it stays empty if the dialog is cancelled or fails before a file is chosen.
    Dim CFGfile As String = ""

    ' The dialog starts from the file stored in My.Settings.OOCAssignConfigFile, filters on the
    ' CFG extension and hides URL and FTP locations; any result other than OK ends the method
    ' without a message.
    Try

      ' Holds one OOCAutoAssignMatch per usable config line, in file order; because the
      ' model-space loop leaves after the first match that succeeds, an earlier line wins over a
      ' later one for the same entity.
      Dim CFGmatchingLines As New Collection

      '--- Konfigurationsdatei wählen
      Dim CFGdialogOpenFile As New Autodesk.AutoCAD.Windows.OpenFileDialog("Konfigurationsdatei wählen",
                                                          My.Settings.OOCAssignConfigFile,
                                                          "CFG",
                                                          "CDLG_ConfigFileOpen",
                                                          Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.NoUrls Or
                                                          Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.NoFtpSites)
      '--- show the dialog
      Dim resDlg As System.Windows.Forms.DialogResult = CFGdialogOpenFile.ShowDialog
      '---------------------------------------------------------------------------------------------
      If resDlg = System.Windows.Forms.DialogResult.OK Then

        '--- assign cfg file name
        CFGfile = CFGdialogOpenFile.Filename
        '--- check file existing
        If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(CFGfile) Then

          '--- read the cfg file
          Dim cfgfileAllData As String = _
            My.Computer.FileSystem.ReadAllText(CFGfile, System.Text.Encoding.Default)
          '--- split into single lines
          Dim cfgfileAllLines() As String = Split(cfgfileAllData, vbNewLine)
          ' The text is read with the system default code page and split on vbNewLine (carriage
          ' return plus line feed), so a file that uses bare line feeds arrives as a single line.
          ' The counter is 1-based and goes with every line to getAssignMatchItem, even for lines
          ' that yield no match.
          Dim cfgLineCounter As Integer = 0

          '--- every line must be checked
          For Each cfgFileLine As String In cfgfileAllLines
            cfgLineCounter = cfgLineCounter + 1
            '-------------------------------------------------------------------------
            Dim OOCAssignItemMatch As OOCAutoAssignMatch = _
              OOCAutoAssignMatch.getAssignMatchItem(OOCKernelConnApp.OOCObjectColl,
                                                    cfgFileLine,
                                                    cfgLineCounter)
            ' Lines for which getAssignMatchItem returns Nothing are dropped; if none remain, the
            ' user gets the "keine gültigen Konfigurationsdaten" message and no transaction is
            ' started.
            If OOCAssignItemMatch IsNot Nothing Then CFGmatchingLines.Add(OOCAssignItemMatch)

          Next

          '--------------------------------------------------------------------------------------
          If CFGmatchingLines.Count > 0 Then

            ' Declared before the inner Try so the Finally can tell whether a transaction was
            ' started.
            Dim ACADTransaction As Transaction = Nothing
            ' The first arrays are parallel: index i of KernelGeomIDArr (theme ID),
            ' KernelExternalIDArr (ExternalID of the kernel element) and KernelAttributeArr
            ' (attribute collection) describe the same assignment, because they are filled
            ' together in one place per successful match.
            Dim KernelGeomIDArr As New TORTERIOArray
            Dim KernelExternalIDArr As New TORTERIOArray
            Dim KernelAttributeArr As New TORTERIOArray
            Dim KernelPointCollArr As New TORTERIOArray
            ' The three annotation arrays are parallel to each other but not to the assignment
            ' arrays, since they only grow when an annotation block was actually created.
            Dim KernelAttachedAnnotationIDArray As New TORTERIOArray
            Dim KernelAttachedAnnotationHandleArray As New TORTERIOArray
            Dim KernelAttachedAnnotationAttributeCollArray As New TORTERIOArray

            ' Exceptions inside are reported by the Catch below; the Finally below still
            ' runs.
            Try

              '--- (1) start ACADTransaction
              '----------------------------------------------------------------------------------
              ACADTransaction = AcadDocDB_TransActionAdd(True)

              '--- iterate thru modelspace
              Dim acCurDb As Database = AcadDocDB
              ' Model space is opened for write because annotation blocks may be created with it
              ' inside the loop; if it cannot be obtained nothing is collected, and both kernel
              ' calls are skipped because their arrays stay empty.
              Dim blkTblRcrd As BlockTableRecord = _
                TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ACADTransaction, _
                                                     acCurDb, _
                                                     OpenMode.ForWrite)
              If blkTblRcrd IsNot Nothing Then
                Dim acBlkTblRcrdEnum As System.Collections.IEnumerator = blkTblRcrd.GetEnumerator()
                If acBlkTblRcrdEnum IsNot Nothing Then

                  ' Each model-space entity is tested against the config lines in file order until
                  ' one of them produces an assignment.
                  While acBlkTblRcrdEnum.MoveNext()
                    ' Each entity is opened read-only; only its type, its text or its block
                    ' attributes are read, never changed.
                    Dim acBlkTblRcrdEntID As ObjectId = acBlkTblRcrdEnum.Current
                    Dim acBlkTblRcrdEntObj As DBObject = ACADTransaction.GetObject(acBlkTblRcrdEntID, _
                                                                                   OpenMode.ForRead _
                                                                                   )


                    '--- a fitting assign item with same object type of cad ?
                    For Each cfgMatchItem As OOCAutoAssignMatch In CFGmatchingLines
                      '------------------------------------------------------------------- 
                      Dim cfgMatchOOCObject As OOCConfigData.OOCObject = Nothing
                      ' bndPoint is a new zero point on every pass because of As New; MatchingInfo
                      ' fills it together with bndAngleX.
                      Dim bndPoint As New Point3d
                      Dim bndAngleX As Double

                      '----------------------------------------------------------
                      Dim bndInfoExists As Boolean = cfgMatchItem.MatchingInfo(ACADTransaction, _
                                                                               acBlkTblRcrdEntObj, _
                                                                               cfgMatchOOCObject, _
                                                                               bndPoint, _
                                                                               bndAngleX)
                      ' When MatchingInfo returns True, the point and X angle it filled are used
                      ' both for the kernel lookup and for any annotation block; when it returns
                      ' False, the next config line is tried.
                      If bndInfoExists Then

                        '--- found element with fitting object,; check nearer
                        '--- find the element id 
                        Dim FoundKernelElements As TORTERIOArray = _
                          Kernel_GetElementsByPoint(cfgMatchItem.pOOCObj.OOCTheme.ID, _
                                                    New OOCGeomBaseXYZR(bndPoint.X, _
                                                                        bndPoint.Y, _
                                                                        bndPoint.Z))
                        ' The lookup is limited to the theme of the config line and uses the point
                        ' only. Only a single hit counts: no kernel element, or several at that
                        ' point, leaves the entity unassigned for this line, and the loop goes on
                        ' with the next config line.
                        If Not FoundKernelElements Is Nothing Then
                          If FoundKernelElements.Count = 1 Then
                            '--- found element fits to cfg and CAD; do ASSIGN (modified)
                            KernelGeomIDArr.Add(cfgMatchItem.pOOCObj.OOCTheme.ID)
                            ' The ExternalID of the kernel element found, not the handle of the
                            ' CAD entity, is stored, so the later modification targets the element
                            ' that already exists in the kernel.
                            KernelExternalIDArr.Add(CType(FoundKernelElements(0), OOCGeomBase).ExternalID)
                            '-------------------------------------------------------------------
                            Dim ooci As New OOCGeomInfo(Me)
                            ' A fresh OOCGeomInfo bound to the theme's OOCObject supplies the
                            ' attribute collection sent for this element, independent of any data
                            ' attached to the CAD entity.
                            ooci.OOCObject = cfgMatchItem.pOOCObj
                            '---
                            If cfgMatchItem.pOOCAttDef.Length > 0 AndAlso
                              cfgMatchItem.pOOCAttDef.IndexOf(":=") >= 0 Then
                              ' pOOCAttDef has the form name:=value. The inner Try keeps a bad
                              ' definition from aborting the run: the Catch does not rethrow, so
                              ' the element is still queued with the attributes of the new
                              ' OOCGeomInfo as they are.
                              Try
                                ' The check above ensures ':=' is present before the parts are
                                ' taken.
                                Dim attDefAttName As String =
                                  TORTERIOTools.TORTERIOString.TORTERIO_StringPart(cfgMatchItem.pOOCAttDef, 0, ":=")
                                Dim attDefAttValue As String =
                                  TORTERIOTools.TORTERIOString.TORTERIO_StringPart(cfgMatchItem.pOOCAttDef, 1, ":=")
                                ' resultAttValue starts as the value part itself, so a definition
                                ' such as STATUS:=new writes the literal text new unless one of
                                ' the bracketed forms below replaces it.
                                Dim resultAttValue As String =
                                  TORTERIOTools.TORTERIOString.TORTERIO_StringPart(cfgMatchItem.pOOCAttDef, 1, ":=")

                                ' A value in double angle brackets is read from the drawing:
                                ' <<TEXTSTRING>>, in any letter case, takes the entity's text, and
                                ' any other bracketed name takes a block attribute.
                                If attDefAttValue.StartsWith("<<") Then
                                  If attDefAttValue.ToUpper = "<<TEXTSTRING>>" Then
                                    '====================================================================================
                                    Dim TypeofBlkName As String = acBlkTblRcrdEntObj.GetType().Name
                                    ' Compared by type name, so only DBText and MText themselves
                                    ' supply text; for any other entity type resultAttValue keeps
                                    ' the value part as written.
                                    If TypeofBlkName = GetType(DBText).Name Then
                                      resultAttValue = CType(acBlkTblRcrdEntObj, DBText).TextString
                                    ElseIf TypeofBlkName = GetType(MText).Name Then
                                      ' MText.Text yields the contents without formatting codes,
                                      ' unlike MText.Contents.
                                      resultAttValue = CType(acBlkTblRcrdEntObj, MText).Text
                                    End If
                                    '====================================================================================
                                  Else
                                    '====================================================================================
                                    If acBlkTblRcrdEntObj.GetType().Equals(GetType(BlockReference)) Then
                                      ' Block attribute syntax is <<TAG|start|length>>, with start
                                      ' and length optional. Example: <<ATT|3|4>> becomes ATT|3|4
                                      ' and splits into ATT, 3 and 4; if attribute ATT holds
                                      ' AB12345, Mid from position 3 gives 12345 and Left 4 then
                                      ' gives 1234.
                                      attDefAttValue = attDefAttValue.Replace("<<", "").Replace(">>", "")
                                      '--- check to get AttributeValue from attributted blocks (first | second | third) ?
                                      Dim BlockRefAttNameSplit() As String = attDefAttValue.Split("|"c)
                                      Dim BlockRefAttValue As String =
                                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(
                                                        ACADTransaction,
                                                        CType(acBlkTblRcrdEntObj,
                                                              Autodesk.AutoCAD.DatabaseServices.BlockReference).AttributeCollection,
                                                        BlockRefAttNameSplit(0))
                                      '--- check to return an mid Value from attributted blocks (begin | length) ?
                                      If BlockRefAttNameSplit.GetUpperBound(0) >= 1 Then
                                        ' Val reads only a leading number, so a blank, non-numeric
                                        ' or zero start is ignored; Mid with a start beyond the
                                        ' text length yields an empty string.
                                        If BlockRefAttNameSplit(1).Trim.Length > 0 AndAlso
                                           Val(BlockRefAttNameSplit(1)) >= 1 _
                                          Then BlockRefAttValue = Mid(BlockRefAttValue, CInt(Val(BlockRefAttNameSplit(1).Trim)))
                                      End If
                                      '--- check to return an left Value from attributted blocks (length) ?
                                      If BlockRefAttNameSplit.GetUpperBound(0) >= 2 Then
                                        ' A length of at least 1 keeps that many characters from
                                        ' the left; a length larger than the text keeps the whole
                                        ' text.
                                        If BlockRefAttNameSplit(2).Trim.Length > 0 AndAlso
                                           Val(BlockRefAttNameSplit(2)) >= 1 _
                                          Then BlockRefAttValue = Left(BlockRefAttValue, CInt(Val(BlockRefAttNameSplit(2).Trim)))
                                      End If
                                      ' The value returned by BlockRefGetAttValue for the tag,
                                      ' after the optional cuts, becomes the attribute value.
                                      resultAttValue = BlockRefAttValue
                                    End If
                                    '====================================================================================
                                  End If
                                End If

                                ' An empty or blank result leaves the attribute as it was in the
                                ' new OOCGeomInfo, so a missing text or block attribute never
                                ' overwrites it with blanks.
                                If Not resultAttValue Is Nothing AndAlso
                                       resultAttValue.Trim.Length > 0 Then
                                  ' Theme attributes are keyed "TORTERIOKey_" plus the name. A
                                  ' name not in the collection is ignored without a message. Keys
                                  ' of a VB Collection compare case-insensitively.
                                  If ooci.OOCAttributes.Contains("TORTERIOKey_" & attDefAttName) Then
                                    CType(ooci.OOCAttributes.Item("TORTERIOKey_" & attDefAttName), TORTERIOAttribute).Value = resultAttValue
                                  End If
                                End If

                              Catch ex_attToASSIGN As Exception
                                ' Logged with the ErrFatal type, yet the loop carries on with the
                                ' annotation and the queuing of this element.
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attributswert konnte nicht zugewiesen werden",
                                                             ex_attToASSIGN,
                                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrFatal,
                                                             False,
                                                             Nothing)
                              End Try
                            End If
                            '--- create annotation
                            '-------------------------------------------------------------------
                            If cfgMatchItem.pCreateAsAnnotation Then
                              ' The annotation block is given the same transaction and the open
                              ' model-space record, the ExternalID of the kernel element, and the
                              ' matched point and X angle.
                              Dim annoGeomInfo As OOCGeomInfo =
                                OOCAnnotation_BlockCreate(ACADTransaction,
                                                          blkTblRcrd,
                                                          CType(FoundKernelElements(0), OOCGeomBase).ExternalID,
                                                          bndPoint,
                                                          bndAngleX,
                                                          cfgMatchItem.pOOCObj.OOCTheme,
                                                          New Vector3d(0, 0, 0),
                                                          "notDefined",
                                                          -1)
                              ' A Nothing result means no block was created; nothing is then
                              ' queued for the annotation call, while the assignment itself still
                              ' goes ahead.
                              If annoGeomInfo IsNot Nothing Then
                                KernelAttachedAnnotationIDArray.Add(cfgMatchItem.pOOCObj.OOCTheme.ID)
                                ' The new block's handle value identifies the annotation for the
                                ' kernel; its position array holds one point with the angle as R,
                                ' so a match at (10, 20, 0) with angle 0.5 queues one
                                ' OOCGeomBaseXYZR(10, 20, 0, 0.5).
                                KernelAttachedAnnotationHandleArray.Add(annoGeomInfo.AcadEnt.Handle.Value)
                                Dim annoPointArr As New TORTERIOArray
                                annoPointArr.AddP(New OOCGeomBaseXYZR(bndPoint.X, bndPoint.Y, bndPoint.Z, bndAngleX))
                                KernelAttachedAnnotationAttributeCollArray.Add(annoPointArr)
                              End If
                            End If
                            '--- OOC ATTRIBUTES
                            '-------------------------------------------------------------------
                            KernelAttributeArr.Add(ooci.OOCAttributes)
                            ' Leaving here stops trying further config lines for this entity, so
                            ' each entity yields at most one assignment and one annotation.
                            Exit For
                          Else
                            '--- bndPoint liegt nicht in FoundKernelElements
                          End If
                        Else
                          '--- FoundKernelElements gibt nichts zurück
                        End If
                      Else
                        '--- OOCObject wurde nicht gefunden
                      End If
                    Next

                  End While 'acBlkTblRcrdEnum.MoveNext()

                End If
              End If

              ' The CAD transaction is stopped, with True as second argument, before either kernel
              ' call runs.
              AcadDocDB_TransActionStop(ACADTransaction, True, True)

              '--- (3) send kernel
              If KernelGeomIDArr.Count > 0 Then
                ' Nothing is passed in the place of point collections, so only IDs and attribute
                ' collections go to the kernel; the returned count is kept but not shown to the
                ' user.
                KernelGeomModifiedCount =
                  Kernel_GeomModified(KernelGeomIDArr,
                                      KernelExternalIDArr,
                                      Nothing,
                                      KernelAttributeArr,
                                      False
                                      )
              End If

              ' Annotations are sent after the modifications, and only when at least one block was
              ' created.
              If KernelAttachedAnnotationIDArray.Count > 0 Then
                '--- (4) create Annotation
                KernelGeomAddedCount =
                  Kernel_GeomAnnotationAdd(KernelAttachedAnnotationIDArray,
                                           KernelAttachedAnnotationHandleArray,
                                           KernelAttachedAnnotationAttributeCollArray,
                                           True,
                                           Nothing,
                                           Nothing,
                                           Nothing)
              End If

            Catch ex As Exception
              '----------
              TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung durch Informationen aus ConfigFile ('" & CFGfile & "')",
                                                ex,
                                                TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                                False,
                                                Nothing)
            Finally
              ' The Finally runs after success as well as after an error, so this stop call, with
              ' False as second argument, is reached in both cases.
              If ACADTransaction IsNot Nothing Then AcadDocDB_TransActionStop(ACADTransaction,
                                                                              False,
                                                                              True)
            End Try

          Else
            ' Reached when no line of the file produced a match, so no transaction was started.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine gültigen Konfigurationsdaten in ('" & CFGfile & "')",
                                              Nothing,
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                              False,
                                              Nothing)
          End If

        Else
          ' Reached when the name returned by the dialog does not point to an existing file;
          ' nothing is read.
          TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datei existiert nicht ('" & CFGfile & "')",
                                            Nothing,
                                            TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                            False,
                                            Nothing)
        End If

      End If

    Catch ex As Exception
      ' Catches failures outside the transaction block, such as those from the dialog or from
      ' reading the file.
      TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung durch Informationen aus ConfigFile ('" & CFGfile & "')",
                                        ex,
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                        False,
                                        Nothing)
    End Try

  End Sub

#End Region

#Region "OOCModify_AssignMultiple"

  ''' <summary>
  ''' Assigns many entities at once to the theme of OOCObject. The source depends on ActionType and
  ''' the theme type: FDO features, a preselection for point themes, or polylines chosen by layer or
  ''' by object type for line and area themes. For non-point themes, entities already carrying this
  ''' theme are updated; all others are added to the kernel as new geometry.
  ''' </summary>
  Sub OOCModify_AssignMultiple(ByRef OOCObject As OOCConfigData.OOCObject,
                               ByVal ActionType As OOCKernelConnDoc.OOCActionType
                               )

    '--- check activations of acad events to inactive
    Dim EventsActiveStatus As Boolean = AcadEventsActive
    ' The previous state is saved and restored at the end rather than set to True, so a caller
    ' that already had events off keeps them off.
    AcadEventsActive = False

    '====================================================================================================
    If Not OOCObject Is Nothing Then

      '--- reset variables
      '------------------------------------------------------------------------------------------------
      Dim KernelGeomAddedCount As Integer = 0

      ' exp_DBObjColl holds entities from conversion or selection, and exp_ObjIdColl the final
      ' ObjectIds to process; only the second drives the kernel step.
      Dim exp_DBObjColl As DBObjectCollection = Nothing
      Dim exp_ObjIdColl As New ObjectIdCollection

      Dim ACADTransaction As Transaction = Nothing

      Try

        '--- (1) start ACADTransaction
        '----------------------------------------------------------------------------------
        ACADTransaction = AcadDocDB_TransActionAdd(True)

        ' On the FDO route the selection does not depend on the theme type; only the conversion
        ' below does.
        If ActionType = OOCActionType.AssignFDOmultipleBySelect Then

          ' getFdoObjects prompts the user to select FDO features, and its result goes unchanged
          ' to the converter.
          Dim tmpFDOObjColl As Object = OOCFdoLink_internal.getFdoObjects(AcadDoc,
                                                                          vbNewLine & "FDO-Elemente wählen: ",
                                                                          False)
          ' Only point and line themes are converted here; for an area theme exp_DBObjColl stays
          ' Nothing and nothing is processed.
          Select Case OOCObject.OOCTheme.DefThemeTypeVID
            Case OOCConfigData.OOCThemeType.Point
              exp_DBObjColl = OOCFdoLink_internal.convertFdoGeomToAcadGeom(tmpFDOObjColl,
                                                                           OOCConfigData.OOCThemeType.Point,
                                                                           Tolerance
                                                                           )
            Case OOCConfigData.OOCThemeType.Line
              exp_DBObjColl = OOCFdoLink_internal.convertFdoGeomToAcadGeom(tmpFDOObjColl,
                                                                           OOCConfigData.OOCThemeType.Line,
                                                                           Tolerance
                                                                           )
          End Select

          '-------------------------------------------------------------------------------
          If Not exp_DBObjColl Is Nothing AndAlso exp_DBObjColl.Count > 0 Then

            '--- iterate thru modelspace
            Dim acCurDb As Database = AcadDocDB
            ' Model space is opened for write because the converted entities are appended to it.
            Dim blkTblRcrd As BlockTableRecord =
                TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ACADTransaction,
                                                     acCurDb,
                                                     OpenMode.ForWrite)
            ' Converted entities are new objects: they are put on layer 0, appended to model space
            ' and registered with the transaction, which gives each an ObjectId for the loop
            ' below.
            For Each ent As Entity In exp_DBObjColl
              '------------------------------------------------
              '--- append object to acads modelspace
              ent.Layer = "0"
              blkTblRcrd.AppendEntity(ent)
              '-----------------------------------------------------
              '--- Optionally add to transaction (for completeness)
              ACADTransaction.AddNewlyCreatedDBObject(ent, True)
              '------------------------------------------------
              '--- add to ObjectIdCollection
              exp_ObjIdColl.Add(ent.ObjectId)
            Next

          End If

        Else

          ' Without FDO the source depends on the theme type; theme types other than point, line
          ' and area select nothing.
          Select Case OOCObject.OOCTheme.DefThemeTypeVID
            Case TORTERIO.OOC.OOCConfig.OOCConfigData.OOCThemeType.Point
              '====================================================================================================
              '--- 1. SpecialCase ObjectType POINT as "more|multiple" 
              '--- preSelection necessary!
              Dim psr As PromptSelectionResult = AcadDoc.Editor.SelectImplied()
              ' Point themes take only the implied selection (objects picked before the command);
              ' with no preselection the user gets a message and nothing is assigned.
              If psr.Status = PromptStatus.OK AndAlso
                psr.Value IsNot Nothing AndAlso
                psr.Value.GetObjectIds().Length > 0 _
                Then

                '--- Some checks for AutoCAD entity type (for Example)
                For Each item As Autodesk.AutoCAD.DatabaseServices.ObjectId In psr.Value.GetObjectIds

                  ' Opened read-only; only the type is inspected.
                  Dim ent As Entity =
                    ACADTransaction.GetObject(item, OpenMode.ForRead)

                  ' Full type names are compared for equality, so only exact BlockReference,
                  ' DBPoint and DBText objects are accepted; derived types such as
                  ' AttributeDefinition, which inherits from DBText, are rejected with a message.
                  Dim typNam As String = ent.GetType.ToString
                  If typNam = GetType(BlockReference).ToString Then
                    exp_ObjIdColl.Add(item)
                  ElseIf typNam = GetType(DBPoint).ToString Then
                    exp_ObjIdColl.Add(item)
                  ElseIf typNam = GetType(DBText).ToString Then
                    exp_ObjIdColl.Add(item)
                  Else
                    ' The rejection is logged per entity, and the loop continues with the rest of
                    ' the selection.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Elementtyp '" & ent.GetType.Name & "' ungültig für Zuweisung 'mehrfach' - Punktobjekt",
                                                      Nothing,
                                                      TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                                      False,
                                                      Nothing)
                  End If

                Next
              Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zuweisung 'mehrfach' für Punktobjekte nur gültig durch Vorauswahl",
                                                  Nothing,
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                                  False,
                                                  Nothing)
              End If
            ' Line and area themes let the user pick interactively, either by layer or by polyline
            ' objects.
            Case TORTERIO.OOC.OOCConfig.OOCConfigData.OOCThemeType.Line,
                 TORTERIO.OOC.OOCConfig.OOCConfigData.OOCThemeType.Area
              '====================================================================================================
              '--- 2. SpecialCase line and area ObjectTypes "more|multiple" 
              '    dialog thru the drawing
              Dim selSet As SelectionSet = Nothing

              ' selectMultiple_byLayerShow lets the user pick an object whose layer defines the
              ' selection; every other action type filters on the object type *Polyline*.
              If ActionType = OOCActionType.AssignCADmultipleByLayer Then
                '--- select a tag in drawing for a matching layer
                selSet = TORTERIOAcadConn.TORTERIOAcTools.selectMultiple_byLayerShow(ACADTransaction,
                                                                           AcadDoc,
                                                                           vbCr & "Layer durch Objekt auswählen: ",
                                                                           True,
                                                                           False,
                                                                           Nothing
                                                                           )
              Else
                '--- select an object type in drawing  "Polyline"
                selSet = _
                  TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDocED,
                                                                      "*Polyline*",
                                                                      "*",
                                                                      True,
                                                                      True,
                                                                      vbNewLine & "Polylinie wählen: ")
              End If

              ' The selection may still hold objects that are not polylines, for example from the
              ' layer route, hence the type filter below.
              If Not selSet Is Nothing AndAlso selSet.GetObjectIds().Length > 0 Then
                '---
                exp_DBObjColl = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(selSet, ACADTransaction, OpenMode.ForRead)
                If Not exp_DBObjColl Is Nothing AndAlso exp_DBObjColl.Count > 0 Then
                  ' The type name is uppercased and matched with Like, so Polyline, Polyline2d and
                  ' Polyline3d all pass. Line themes accept every polyline; area themes accept
                  ' only closed ones, read through the Curve base class these types share.
                  For Each dbObj As DBObject In exp_DBObjColl
                    '--- insert polylines only (there are other objects like Text or Point)
                    If dbObj.GetType.ToString.ToUpper Like "*POLYLINE*" Then
                      '--- ITEMS AUS VORAUSWAHL: AREA  or LINE: nur geschlossene Linien
                      If OOCObject.OOCTheme.DefThemeTypeVID = OOCConfigData.OOCThemeType.Line OrElse
                            CType(dbObj, Autodesk.AutoCAD.DatabaseServices.Curve).Closed _
                            Then exp_ObjIdColl.Add(dbObj.ObjectId)
                    End If
                  Next
                End If
              End If

          End Select

        End If

        '--- add found new elements
        '----------------------------------------------------------------------------------------------------------------------
        If Not exp_ObjIdColl Is Nothing AndAlso exp_ObjIdColl.Count > 0 Then
          '-------------------------------------------------------------------------------
          '--- 7. SET OF DATA
          Dim KernelGeomIDArrayAssign As New TORTERIOArray
          ' Two sets of parallel arrays: the Assign set is for entities already carrying this
          ' theme (attribute update), the Add set for entities that become new kernel geometry;
          ' within a set, index i always refers to the same entity.
          Dim KernelExternalIDArrayAssign As New TORTERIOArray
          Dim KernelPointCollArrayAssign As New TORTERIOArray
          Dim KernelAttributeArrayAssign As New TORTERIOArray

          Dim KernelGeomIDArrayAdd As New TORTERIOArray
          Dim KernelExternalIDArrayAdd As New TORTERIOArray
          Dim KernelPointCollArrayAdd As New TORTERIOArray
          Dim KernelAttributeArrayAdd As New TORTERIOArray

          ' LastMessageID marks the position of the message log before this entity, so errors
          ' raised while handling it can be detected afterwards with MessagesErrOccured.
          For Each ObjId As ObjectId In exp_ObjIdColl

            '--- start messaging
            Dim LastMessageID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL)
            '-----------------------------------------------------------------
            '--- found element exists; unassigned?
            Dim geomInfo As OOCGeomInfo = _
              OOCGeomInfo.getOOCGeomInfo(Me, ObjId, Nothing)
            '-----------------------------------------------------------------
            '--- Acad element is assigned by this OOCObject
            If geomInfo IsNot Nothing AndAlso
               geomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString Then
              ' An entity already assigned to this same theme (IDs compared as text) is sent again
              ' only for non-point themes; a point entity already in the data gets an error
              ' message instead, which the error check after this block can then pick up.
              If Not OOCObject.OOCTheme.DefThemeTypeVID = OOCConfigData.OOCThemeType.Point Then
                '--- fill array for ASSIGNgeom 
                KernelGeomIDArrayAssign.Add(OOCObject.OOCTheme.ID)
                ' GisGeomHandle is read as a hexadecimal string, so "1A3" becomes &h1A3, which is
                ' 419.
                KernelExternalIDArrayAssign.Add(CLng("&h" & geomInfo.GisGeomHandle))
                KernelPointCollArrayAssign.Add(geomInfo.KernelPointColl)

                '--- attributes
                geomInfo.OOCObject = OOCObject
                ' The existing geomInfo receives the object, but the attributes that are sent come
                ' from a fresh OOCGeomInfo built for OOCObject.
                Dim ooci As New OOCGeomInfo(Me)
                ooci.OOCObject = OOCObject
                KernelAttributeArrayAssign.Add(ooci.OOCAttributes)
              Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zuweisung 'mehrfach' für Punktobjekte nur gültig für Elemente, die noch nicht Bestandteil der OoC-Daten sind",
                                                  Nothing,
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                                  False,
                                                  Nothing)
              End If
            Else
              ' Entities not yet assigned, or assigned to another theme, are added as new geometry
              ' with the theme ID, the entity's own handle value as external ID, its points read
              ' with Tolerance, and fresh attributes; both branches fill the arrays in the same
              ' way.
              If OOCObject.OOCTheme.DefThemeTypeVID = OOCConfigData.OOCThemeType.Point Then
                KernelGeomIDArrayAdd.Add(OOCObject.OOCTheme.ID)
                Dim ooci As New OOCGeomInfo(Me)
                ooci.OOCObject = OOCObject
                KernelExternalIDArrayAdd.Add(ObjId.Handle.Value)
                ' The points are read from the entity opened read-only through the same
                ' transaction, before any deletion below.
                KernelPointCollArrayAdd.Add(OOCDrawFunc.getPointsFromEntity(TORTERIOAcadConn.TORTERIOAcTools.getEntityByObjectID(ACADTransaction, ObjId, OpenMode.ForRead), Tolerance))
                KernelAttributeArrayAdd.Add(ooci.OOCAttributes)
              Else
                '--- others: substract polygon to none polygon offen (lines strings etc.)
                KernelGeomIDArrayAdd.Add(OOCObject.OOCTheme.ID)
                Dim ooci As New OOCGeomInfo(Me)
                ooci.OOCObject = OOCObject
                KernelExternalIDArrayAdd.Add(ObjId.Handle.Value)
                KernelPointCollArrayAdd.Add(OOCDrawFunc.getPointsFromEntity(TORTERIOAcadConn.TORTERIOAcTools.getEntityByObjectID(ACADTransaction, ObjId, OpenMode.ForRead), Tolerance))
                KernelAttributeArrayAdd.Add(ooci.OOCAttributes)
              End If
            End If

            '--- check messaging error, then break
            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastMessageID) Then Exit For

            '--- InternalDataManagment; deletes the original CAD-geometry
            '----------------------------------------------------------------------
            If My.Settings.CadGeom_Delete AndAlso
              ObjId.IsValid AndAlso
              Not ObjId.IsErased Then
              ' With the CadGeom_Delete setting on, the source entity is erased after its data
              ' were collected; the valid and not-erased check avoids a second erase. This step
              ' comes after the error check, so an entity whose handling raised an error stays in
              ' the drawing.
              OOCGeomToKernel_deleteCadObject(ACADTransaction, ObjId)
            End If

          Next

          AcadDocDB_TransActionStop(ACADTransaction, True, True) '--- first: CADTransAction - good for GEOM structures

          '--- call ASSIGNgeom 
          If KernelGeomIDArrayAssign.Count > 0 Then
            ' Only one theme ID and one attribute collection, both taken from index 0, are passed,
            ' while all external IDs are sent; every Assign entry was built from the same
            ' OOCObject.
            KernelGeomAddedCount =
              Kernel_GeomModified_Attributes(CInt(KernelGeomIDArrayAssign(0)),
                                             KernelExternalIDArrayAssign,
                                             CType(KernelAttributeArrayAssign(0), Collection)
                                             )
          End If

          '--- call GEOMadd 
          If KernelGeomIDArrayAdd.Count > 0 Then
            ' When both calls run, the count reported below is the sum of both.
            KernelGeomAddedCount = KernelGeomAddedCount +
              Kernel_GeomAdd(KernelGeomIDArrayAdd,
                             KernelExternalIDArrayAdd,
                             KernelPointCollArrayAdd,
                             KernelAttributeArrayAdd,
                             Nothing,
                             Nothing,
                             False
                             )
          End If

        End If

      Catch ex As Exception
        ' An exception raised before the kernel calls skips them, so nothing collected so far is
        ' sent.
        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung 'mehrfach'",
                                          ex,
                                          TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                          False,
                                          Nothing)
      Finally
        '--- ensure the dbtransaction will be stopped
        If ACADTransaction IsNot Nothing Then AcadDocDB_TransActionStop(ACADTransaction,
                                                                        False,
                                                                        True)
      End Try

      '-----------------------------------------------
      If KernelGeomAddedCount > 0 Then
        ' Shows the combined count of both kernel calls, and is skipped when the kernel reported
        ' zero.
        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(KernelGeomAddedCount & " Element(e) an Kernel übergeben", True, False, True)
      End If

    End If

    '--- check activations of acad events to active again
    AcadEventsActive = EventsActiveStatus

  End Sub

#End Region

#Region "OOCMODIFY_ASSIGNmultiple_FDOpolygon"

  ''' <summary>
  ''' Converts selected FDO polygon features to AutoCAD polylines and uses them only to collect
  ''' handles and point lists for the theme of OOCObject. It then erases the polylines again and
  ''' adds the collected geometry to the kernel as new elements.
  ''' </summary>
  Sub OOCModify_AssignMultiple_FDOPolygon(ByRef OOCObject As OOCConfigData.OOCObject,
                                          ByVal ActionType As OOCKernelConnDoc.OOCActionType
                                          )

    '--- check activations of acad events to inactive
    Dim EventsActiveStatus As Boolean = AcadEventsActive
    ' Saved and restored around the whole run, as in OOCModify_AssignMultiple.
    AcadEventsActive = False

    '====================================================================================================
    If Not OOCObject Is Nothing Then

      '--- reset variables
      '------------------------------------------------------------------------------------------------
      Dim KernelGeomAddedCount As Integer = 0
      Dim OUT_ACADpolylinesColl As Collection = Nothing
      Dim OUT_AcadDBobjectsColl04 As DBObjectCollection = Nothing
      Dim OUT_AcadDBobjectsCollData As DBObjectCollection = Nothing
      Dim ACADTransaction As Transaction = Nothing

      Try

        '--- (1) start ACADTransaction
        '----------------------------------------------------------------------------------
        ACADTransaction = AcadDocDB_TransActionAdd(True)

        '--- (2.1.1) get FDO 
        Dim fdoObjects As Object =
         OOCFdoLink_internal.getFdoObjects(AcadDoc,
                                           vbNewLine & "FDO-Elemente wählen: ",
                                           False)
        ' When getFdoObjects returns Nothing, the method ends without a message.
        If fdoObjects IsNot Nothing Then

          '--- (2.1.2) expansion FDO  => DBObjects
          '------------------------------------------------------------------------------------------------------------------------------------------------
          OUT_ACADpolylinesColl = OOCFdoLink_internal.convertFdoPolygonToAcadPolylines(fdoObjects, Tolerance)
          ' The conversion must return a Collection with exactly two items; VB Collections are
          ' 1-based, so Item(1) is the first item, and it must be a non-empty DBObjectCollection.
          ' The second item is not read here.
          If Not OUT_ACADpolylinesColl Is Nothing AndAlso
              OUT_ACADpolylinesColl.Count = 2 AndAlso
              Not OUT_ACADpolylinesColl.Item(1) Is Nothing AndAlso
              CType(OUT_ACADpolylinesColl.Item(1), DBObjectCollection).Count > 0 Then

            '--- iterate thru modelspace
            Dim acCurDb As Database = AcadDocDB
            ' Write access is needed to append the temporary polylines.
            Dim blkTblRcrd As BlockTableRecord =
              TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ACADTransaction,
                                                   acCurDb,
                                                   OpenMode.ForWrite)

            ' Parallel arrays: index i describes the i-th polyline of the conversion result.
            Dim KernelGeomIDArr As New TORTERIOArray
            Dim KernelExternalIDArr As New TORTERIOArray
            Dim KernelPointCollArr As New TORTERIOArray
            Dim KernelAttributeArr As New TORTERIOArray

            ' The order per polyline matters: it is appended and registered first so that it has a
            ' handle, then its handle and points are read, and only then is it erased and
            ' disposed, so none of these polylines remain in the drawing.
            For Each ent As Entity In CType(OUT_ACADpolylinesColl.Item(1), DBObjectCollection)

              '--- append object to acads modelspace
              blkTblRcrd.AppendEntity(ent)
              '--- Optionally add to transaction (for completeness)
              ACADTransaction.AddNewlyCreatedDBObject(ent, True)

              '--- fill array for GEOMadd 
              KernelGeomIDArr.Add(OOCObject.OOCTheme.ID)

              '--- attributes
              Dim ooci As New OOCGeomInfo(Me)
              ooci.OOCObject = OOCObject

              ' The handle value of the temporary polyline becomes the element's external ID in
              ' the kernel, even though the polyline itself is erased a few lines below.
              KernelExternalIDArr.Add(ent.Handle.Value)
              KernelPointCollArr.Add(OOCDrawFunc.getPointsFromEntity(ent, Tolerance))
              KernelAttributeArr.Add(ooci.OOCAttributes)

              ' The erase happens in the same transaction that created the polyline; Dispose then
              ' releases the managed wrapper, and setting the loop variable to Nothing leaves the
              ' collection unchanged.
              ent.Erase()
              ent.Dispose()
              ent = Nothing

            Next

            AcadDocDB_TransActionStop(ACADTransaction, True, True) '--- first: CADTransAction - good for GEOM structures

            '--- call GEOMadd 
            If KernelGeomIDArr.Count > 0 Then
              ' All polylines are sent in one call, each with fresh attributes from OOCObject; the
              ' returned count drives the message below.
              KernelGeomAddedCount = _
                Kernel_GeomAdd(KernelGeomIDArr,
                               KernelExternalIDArr,
                               KernelPointCollArr,
                               KernelAttributeArr,
                               Nothing,
                               Nothing,
                               False
                               )
            End If

          End If

        End If

      Catch ex As Exception
        '---------------------------------------
        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung 'mehrfach' FDO-Polygone",
                                          ex,
                                          TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_ALL,
                                          False,
                                          Nothing)
      Finally
        '--- ensure the dbtransaction will be stopped
        If ACADTransaction IsNot Nothing Then AcadDocDB_TransActionStop(ACADTransaction,
                                                                        False,
                                                                        True)
      End Try

      '-----------------------------------------------
      If KernelGeomAddedCount > 0 Then
        ' Shown only when the kernel reports at least one added element.
        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(KernelGeomAddedCount & " Element(e) an Kernel übergeben", True, False, True)
      End If

    End If

    '--- check activations of acad events to active again
    AcadEventsActive = EventsActiveStatus

  End Sub

#End Region

End Class
End Namespace
