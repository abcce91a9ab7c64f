' Turns map-sheet block references into raster plot files with world files, or into per-sheet
' paper-space layouts in AutoCAD. OOCMblPlotInfo.getMblInfo reads one sheet block's attributes and
' model-space extents into a record. PrintFile plots that window through a named page setup, and
' createTfwFile then writes georeferencing files for the image. createLayout builds a layout from
' a template, centres and annotates its viewports, and fills every attribute whose tag starts with
' OOCAUTO= through createLayout_FillAttributes and createLayout_calcAttValue. PrintPrepare keeps
' the .pc3/.pmp files of the application folder and AutoCAD's printer folder in step, and
' PrintFile selects a device by the PC3 name stored in the block. Neighbour lookups and corner
' queries work on a caller-supplied collection of these records and on the kernel document.
Option Explicit On 
Option Strict Off

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.ObjectModel
Imports System.Drawing.Imaging
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc

''' <summary>
''' Has only shared members; its one piece of shared state, pPlotConfig, lives for the span of a
''' single PrintFile call.
''' </summary>
Public Class OOCPlot

    ''' <summary>
    ''' Snapshot of one sheet block: its ids, device/style/paper names, template source,
    ''' axis-aligned extents and all attribute values. Instances come from getMblInfo, which returns
    ''' one only when isValid holds, so callers can rely on positive width and height.
    ''' </summary>
    Public Class OOCMblPlotInfo

        ''' <summary>
        ''' Id of the sheet block reference; isValid rejects the record if it is null or erased.
        ''' </summary>
        Public MblBlRefID As ObjectId = ObjectId.Null
        Public MblBlRefLayID As ObjectId = ObjectId.Null
        ''' <summary>
        ''' X and Y parts of the sheet number; MblNr concatenates them, e.g. "12" and "B" give
        ''' "12B", and an empty result makes getMblInfo reject the block.
        ''' </summary>
        Public MblNrX As String = ""
        Public MblNrY As String = ""
        ''' <summary>
        ''' The three raster-output settings; isForRasterOut requires all three to be non-empty
        ''' after trimming.
        ''' </summary>
        Public PC3FileName As String = ""
        Public CTBFileName As String = ""
        Public PageFormatName As String = ""
        ''' <summary>
        ''' Semicolon-separated layer names or wildcard patterns that setLayerToNotPlotable switches
        ''' to non-plottable for the duration of a plot.
        ''' </summary>
        Public LayerNoPlot As String = ""

        ''' <summary>
        ''' Template drawing and layout name used by createLayout; both must be non-empty for
        ''' isForLayoutCreate.
        ''' </summary>
        Public SourceLayoutDwg As String = ""
        Public SourceLayoutName As String = ""

        ''' <summary>
        ''' Empty arrays (upper bound -1) until getMblInfo fills in X, Y and a zero Z. PrintFile
        ''' later shrinks them in place to two elements, so code running after a plot must read only
        ''' indices 0 and 1.
        ''' </summary>
        Public ExtMin(-1) As Double
        Public ExtMax(-1) As Double

        ''' <summary>
        ''' VB Collection keyed by the upper-cased attribute tag and holding the attribute text;
        ''' getAttValue depends on that key form.
        ''' </summary>
        Public AttValues As New Collection

        ''' <summary>
        ''' Returns Nothing in several cases: the transaction or block is missing, the block has no
        ''' attributes, the X/Y number is empty, the block definition yields fewer than two extent
        ''' points, or isValid fails. Only the empty-number and extents cases report a message; the
        ''' others return silently.
        ''' </summary>
        Public Shared Function getMblInfo(ByRef TrAct As Transaction, ByRef MblBlRef As BlockReference) As OOCMblPlotInfo

            getMblInfo = Nothing

            ' Blocks without attributes cannot carry a sheet number, so they produce Nothing
            ' without a message.
            If TrAct IsNot Nothing AndAlso MblBlRef IsNot Nothing AndAlso MblBlRef.AttributeCollection IsNot Nothing AndAlso MblBlRef.AttributeCollection.Count > 0 Then
                Dim NewMblInfo As New OOCMblPlotInfo
                NewMblInfo.MblNrX = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_MappenblattnummerX).Trim
                NewMblInfo.MblNrY = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_MappenblattnummerY).Trim

                ' The number check comes first so that blocks without a sheet number are skipped
                ' before any further attribute reads or geometry work.
                If NewMblInfo.MblNr.Length > 0 Then
                    NewMblInfo.MblBlRefID = MblBlRef.ObjectId
                    NewMblInfo.MblBlRefLayID = MblBlRef.LayerId

                    NewMblInfo.PC3FileName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_PC3).Trim
                    NewMblInfo.CTBFileName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_CTB).Trim
                    NewMblInfo.PageFormatName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_PaperFormatName).Trim
                    NewMblInfo.LayerNoPlot = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayerNoPlot).Trim

                    NewMblInfo.SourceLayoutDwg = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayoutTemplateDwg).Trim
                    NewMblInfo.SourceLayoutName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayoutName).Trim

                    ' Extents come from the block definition and are placed in model space using
                    ' only the insertion point and the scale factors, giving an axis-aligned box;
                    ' the block's rotation does not enter the calculation. Example: position
                    ' (1000,2000), definition extents (0,0)-(100,50) and scale 2 give ExtMin
                    ' (1000,2000) and ExtMax (1200,2100).
                    Dim MblExtentsP3D() As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockDefExtents(MblBlRef.Database, MblBlRef.BlockTableRecord)
                    ' GetUpperBound(0) > 0 ensures that both a minimum and a maximum point exist
                    ' before indices 0 and 1 are read.
                    If MblExtentsP3D IsNot Nothing AndAlso MblExtentsP3D.GetUpperBound(0) > 0 Then
                        Dim BlrefSF As Geometry.Scale3d = MblBlRef.ScaleFactors
                        NewMblInfo.ExtMin = New Double() {MblBlRef.Position.X + MblExtentsP3D(0).X * BlrefSF.X, MblBlRef.Position.Y + MblExtentsP3D(0).Y * BlrefSF.Y, 0}
                        NewMblInfo.ExtMax = New Double() {MblBlRef.Position.X + MblExtentsP3D(1).X * BlrefSF.X, MblBlRef.Position.Y + MblExtentsP3D(1).Y * BlrefSF.Y, 0}

                        For Each AttID As ObjectId In MblBlRef.AttributeCollection
                            If AttID.IsValid AndAlso Not AttID.IsErased Then
                                Dim AttRef As AttributeReference = TrAct.GetObject(AttID, OpenMode.ForRead)
                                ' Collection.Add throws on a duplicate key, so for repeated tags
                                ' only the first attribute's text is kept.
                                If Not NewMblInfo.AttValues.Contains(AttRef.Tag.ToUpper) Then
                                    NewMblInfo.AttValues.Add(AttRef.TextString, AttRef.Tag.ToUpper)
                                End If
                            End If
                        Next

                        If NewMblInfo.isValid Then getMblInfo = NewMblInfo
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Mappenblatt-Blockgroesse konnte nicht ermittelt werden" & vbCrLf & "Dieser Fehler ist derzeit nur mit Map3D-2008 bekannt, es wird daran gearbeitet", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Mappenblattnummer in Block", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                End If
            End If

        End Function

        ''' <summary>
        ''' The checks run in sequence and stop at the first failure. Besides a live block id and a
        ''' sheet number, the record must serve at least one purpose (raster output or layout
        ''' creation). The extents must have at least two elements, with min strictly below max on X
        ''' and Y. That strict inequality keeps the step sizes in getOOCObjectsAtCorners above zero.
        ''' </summary>
        Private ReadOnly Property isValid As Boolean
            Get
                isValid = True
                If isValid Then isValid = MblBlRefID.IsValid AndAlso Not MblBlRefID.IsErased
                If isValid Then isValid = MblNr.Length > 0
                If isValid Then isValid = isForRasterOut OrElse isForLayoutCreate
                If isValid Then isValid = ExtMin IsNot Nothing AndAlso ExtMin.GetUpperBound(0) > 0 AndAlso ExtMax IsNot Nothing AndAlso ExtMax.GetUpperBound(0) > 0
                If isValid Then isValid = ExtMin(0) < ExtMax(0) AndAlso ExtMin(1) < ExtMax(1)
            End Get
        End Property

        Public ReadOnly Property MblNr() As String
            Get
                MblNr = MblNrX & MblNrY
            End Get
        End Property

        Public ReadOnly Property isForRasterOut As Boolean
            Get
                isForRasterOut = PC3FileName.Length > 0 AndAlso CTBFileName.Length > 0 AndAlso PageFormatName.Length > 0
            End Get
        End Property

        Public ReadOnly Property isForLayoutCreate As Boolean
            Get
                isForLayoutCreate = SourceLayoutDwg.Length > 0 AndAlso SourceLayoutName.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Searches MblAllColl for the sheet sharing an edge with this one, within 0.001 drawing
        ''' units, and returns the first hit or Nothing. The direction is case-insensitive. XR and
        ''' XL need the other sheet's left or right edge to touch this one's right or left edge,
        ''' with equal bottom Y. YU and YL need its bottom or top edge to touch this one's top or
        ''' bottom edge, with equal left X. Sheets must therefore share a grid origin, every item
        ''' must be an OOCMblPlotInfo, and an unknown direction matches nothing.
        ''' </summary>
        Public Function getNeighbour(ByRef MblAllColl As Collection, ByVal Direction As String) As OOCMblPlotInfo

            getNeighbour = Nothing

            For Each MblInfo As OOCMblPlotInfo In MblAllColl
                Select Case Direction.ToUpper
                    Case "XR"
                        ' Example: this sheet spans X 0–500 and Y 0–300; a sheet with ExtMin
                        ' (500.0004, 0) passes for XR, since both differences are under 0.001.
                        If Math.Abs(MblInfo.ExtMin(0) - Me.ExtMax(0)) < 0.001 AndAlso Math.Abs(MblInfo.ExtMin(1) - Me.ExtMin(1)) < 0.001 Then
                            getNeighbour = MblInfo
                        End If

                    Case "XL"
                        If Math.Abs(MblInfo.ExtMax(0) - Me.ExtMin(0)) < 0.001 AndAlso Math.Abs(MblInfo.ExtMin(1) - Me.ExtMin(1)) < 0.001 Then
                            getNeighbour = MblInfo
                        End If

                    Case "YU"
                        If Math.Abs(MblInfo.ExtMin(1) - Me.ExtMax(1)) < 0.001 AndAlso Math.Abs(MblInfo.ExtMin(0) - Me.ExtMin(0)) < 0.001 Then
                            getNeighbour = MblInfo
                        End If

                    Case "YL"
                        If Math.Abs(MblInfo.ExtMax(1) - Me.ExtMin(1)) < 0.001 AndAlso Math.Abs(MblInfo.ExtMin(0) - Me.ExtMin(0)) < 0.001 Then
                            getNeighbour = MblInfo
                        End If
                End Select
                ' Stops at the first match, so if two sheets touch the same edge, the one earlier
                ' in the collection wins.
                If getNeighbour IsNot Nothing Then Exit For
            Next

        End Function

        ''' <summary>
        ''' Lookup is case-insensitive through the upper-cased key. A missing tag yields the text
        ''' "Attribute not found '&lt;name&gt;'" rather than an empty string, and that text then
        ''' appears as-is in any layout attribute filled from it.
        ''' </summary>
        Public Function getAttValue(ByVal AttName As String) As String
            getAttValue = ""
            If AttValues IsNot Nothing AndAlso AttValues.Contains(AttName.ToUpper) Then
                getAttValue = AttValues.Item(AttName.ToUpper)
            Else
                getAttValue = "Attribute not found '" & AttName & "'"
            End If
        End Function

        ''' <summary>
        ''' Queries the kernel for theme ThemeID at points along all four sheet edges (every 1/100
        ''' of width or height) and on an inner grid (every 1/10). A point contributes only when
        ''' exactly one element is found there. Results are deduplicated by ExternalID, which is
        ''' also the collection key. On an error the message is reported and the items gathered so
        ''' far are returned.
        ''' </summary>
        Public Function getOOCObjectsAtCorners(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByVal ThemeID As Integer) As Collection

            getOOCObjectsAtCorners = New Collection
            Dim ElementsAtPoint As TORTERIO.OOC.OOCKernel.TORTERIOArray = Nothing
            Try

                Dim Diffx As Double = Me.ExtMax(0) - Me.ExtMin(0)
                Dim Diffy As Double = Me.ExtMax(1) - Me.ExtMin(1)

                ' Example: extents X 0–1000 and Y 0–500 give StepAlongX 10 and StepAlongY 5, so
                ' each edge is probed at up to 101 points.
                Dim StepAlongX As Double = Diffx / 100
                Dim StepAlongY As Double = Diffy / 100

                Dim StepCornerX As Double = Diffx / 10
                Dim StepCornerY As Double = Diffy / 10

                'Bottom, top line along x-axis
                Dim LoopX As Double = Me.ExtMin(0)
                ' The first pass walks the top edge (Y = ExtMax(1)); the next pass walks the
                ' bottom edge.
                Dim LoopY As Double = Me.ExtMax(1)

                For LoopX = Me.ExtMin(0) To Me.ExtMax(0) Step StepAlongX
                    ElementsAtPoint = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(LoopX, LoopY, 0))
                    ' Points that hit zero elements or several elements are ignored, so
                    ' overlapping elements at a sample point contribute nothing there.
                    If ElementsAtPoint IsNot Nothing AndAlso ElementsAtPoint.Count = 1 Then
                        If Not getOOCObjectsAtCorners.Contains(CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString) Then
                            getOOCObjectsAtCorners.Add(ElementsAtPoint(0), CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString)
                        End If
                    End If
                Next

                LoopY = Me.ExtMin(1)
                For LoopX = Me.ExtMin(0) To Me.ExtMax(0) Step StepAlongX
                    ElementsAtPoint = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(LoopX, LoopY, 0))
                    If ElementsAtPoint IsNot Nothing AndAlso ElementsAtPoint.Count = 1 Then
                        If Not getOOCObjectsAtCorners.Contains(CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString) Then
                            getOOCObjectsAtCorners.Add(ElementsAtPoint(0), CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString)
                        End If
                    End If
                Next

                'left, right line along y-axis
                LoopX = Me.ExtMin(0)
                ' These two passes walk the left edge (X = ExtMin(0)) and then the right edge (X =
                ' ExtMax(0)).
                For LoopY = Me.ExtMin(1) To Me.ExtMax(1) Step StepAlongY
                    ElementsAtPoint = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(LoopX, LoopY, 0))
                    If ElementsAtPoint IsNot Nothing AndAlso ElementsAtPoint.Count = 1 Then
                        If Not getOOCObjectsAtCorners.Contains(CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString) Then
                            getOOCObjectsAtCorners.Add(ElementsAtPoint(0), CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString)
                        End If
                    End If
                Next

                LoopX = Me.ExtMax(0)
                For LoopY = Me.ExtMin(1) To Me.ExtMax(1) Step StepAlongY
                    ElementsAtPoint = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(LoopX, LoopY, 0))
                    If ElementsAtPoint IsNot Nothing AndAlso ElementsAtPoint.Count = 1 Then
                        If Not getOOCObjectsAtCorners.Contains(CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString) Then
                            getOOCObjectsAtCorners.Add(ElementsAtPoint(0), CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString)
                        End If
                    End If
                Next

                ' The inner grid starts one edge step inside the border and advances by a tenth of
                ' the size. With the 1000 × 500 example, X runs 10, 110, …, 910 and Y runs 5, 55,
                ' …, 455, giving 10 × 10 = 100 probes.
                For LoopX = Me.ExtMin(0) + StepAlongX To Me.ExtMax(0) - StepAlongX Step StepCornerX
                    For LoopY = Me.ExtMin(1) + StepAlongY To Me.ExtMax(1) - StepAlongY Step StepCornerY
                        ElementsAtPoint = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(LoopX, LoopY, 0))
                        If ElementsAtPoint IsNot Nothing AndAlso ElementsAtPoint.Count = 1 Then
                            If Not getOOCObjectsAtCorners.Contains(CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString) Then
                                getOOCObjectsAtCorners.Add(ElementsAtPoint(0), CType(ElementsAtPoint(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID.ToString)
                            End If
                        End If
                    Next
                Next


            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei OOC-ObjektAbfrage von Mappenblatt-Punktpositionen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Page setup used by PrintFile. It is fetched or created on each call and set back to Nothing
    ''' at the end, so between calls it never refers to another document's configuration.
    ''' </summary>
    Private Shared pPlotConfig As Interop.Common.AcadPlotConfiguration = Nothing
    ''' <summary>
    ''' Name of the page setup stored in each document's PlotConfigurations collection.
    ''' </summary>
    Private Shared pPlotConfigName As String = "OOCPlot"

    ''' <summary>
    ''' For each .pc3 in the application's PlotDescriptions folder, finds the file with the same
    ''' name (ignoring case) in AutoCAD's printer configuration folder. The newer of the two,
    ''' together with its .pmp, is copied over the older; equal timestamps copy nothing. A .pc3
    ''' missing on AutoCAD's side is copied there with an upper-cased file name, while files
    ''' existing only on AutoCAD's side are left alone. Any exception, such as a missing .pmp, stops
    ''' the loop and returns False.
    ''' </summary>
    Public Shared Function PrintPrepare(ByRef AcadDoc As Document) As Boolean

        ' Starts as True and only an exception switches it to False, so a run with no application
        ' .pc3 files succeeds.
        PrintPrepare = True

        Try
            'mplot für Mappenblattplotting spiegeln/syncen
            Dim AcadDocCOM As Interop.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            Dim AcadApp As Interop.AcadApplication = AcadDocCOM.Application

            ' The .pc3 files sit directly in the printer configuration path, and their .pmp
            ' companions sit in its "PMP Files" subfolder.
            Dim AutoCADPMPFiles As String = CType(CType(AcadApp.Preferences, Interop.IAcadPreferences).Files, Interop.IAcadPreferencesFiles).PrinterConfigPath
            Dim OOCPMPFiles As String = CType(CType(AcadApp.Preferences, Interop.IAcadPreferences).Files, Interop.IAcadPreferencesFiles).PrinterConfigPath & "\PMP Files"
            Dim OOCConfigFiles As String = My.Settings.TORTERIOAcadAppsPath & "\TORTERIOOoC\PlotDescriptions"

            Dim AutoCADPC3s As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(AutoCADPMPFiles, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.pc3"})
            Dim OOCConfigPC3s As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(OOCConfigFiles, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.pc3"})

            For Each OOCConfigPC3 As String In OOCConfigPC3s

                'Druckertreiber-Skizzenaeig-Zuordnung
                Dim OOCConfigPC3TimeStamp As DateTime = My.Computer.FileSystem.GetFileInfo(OOCConfigPC3).LastWriteTime
                ' The companion .pmp shares the .pc3 base name, e.g. A0.pc3 goes with A0.pmp.
                Dim OOCConfigPMP As String = Left(OOCConfigPC3, OOCConfigPC3.Length - 4) & ".pmp"

                Dim OOCConfigPC3Found As Boolean = False
                For Each AutoCADPC3 As String In AutoCADPC3s
                    ' Compares only the upper-cased file names, not full paths.
                    If AutoCADPC3.ToUpper.Substring(AutoCADPC3.LastIndexOf("\") + 1) = OOCConfigPC3.ToUpper.Substring(OOCConfigPC3.LastIndexOf("\") + 1) Then
                        Dim AutoCADPMP As String = OOCPMPFiles & "\" & OOCConfigPMP.Substring(OOCConfigPMP.LastIndexOf("\") + 1)

                        Dim AutoCADPC3TimeStamp As DateTime = My.Computer.FileSystem.GetFileInfo(AutoCADPC3).LastWriteTime

                        'At the moment only .pc3 is considered as no further differences are known
                        If AutoCADPC3TimeStamp > OOCConfigPC3TimeStamp Then
                            My.Computer.FileSystem.CopyFile(AutoCADPC3, OOCConfigPC3, True)
                            My.Computer.FileSystem.CopyFile(AutoCADPMP, OOCConfigPMP, True)
                        ElseIf AutoCADPC3TimeStamp < OOCConfigPC3TimeStamp Then
                            My.Computer.FileSystem.CopyFile(OOCConfigPC3, AutoCADPC3, True)
                            My.Computer.FileSystem.CopyFile(OOCConfigPMP, AutoCADPMP, True)
                        End If

                        OOCConfigPC3Found = True
                        Exit For
                    End If
                Next
                If Not OOCConfigPC3Found Then
                    Dim TargetOCPC3 As String = AutoCADPMPFiles & "\" & OOCConfigPC3.ToUpper.Substring(OOCConfigPC3.LastIndexOf("\") + 1)
                    Dim TargetOCPMP As String = OOCPMPFiles & "\" & OOCConfigPMP.ToUpper.Substring(OOCConfigPMP.LastIndexOf("\") + 1)

                    My.Computer.FileSystem.CopyFile(OOCConfigPC3, TargetOCPC3, True)
                    My.Computer.FileSystem.CopyFile(OOCConfigPMP, TargetOCPMP, True)
                End If
            Next

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plotvorbereitung", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            PrintPrepare = False
        End Try

    End Function

    ''' <summary>
    ''' Plots the sheet window of MblInfo to PlotFileName through the "OOCPlot" page setup and, on
    ''' success, writes the world files. It moves the active viewport target to the origin and
    ''' selects the PC3 device, the window, 0° rotation and the paper whose localised name matches
    ''' PageFormatName. It then applies scale-to-fit and the CTB, copies the setup onto the
    ''' model-space layout, hides the layers listed in LayerNoPlot and plots synchronously. Returns
    ''' True only when PlotToFile succeeds.
    ''' </summary>
    Public Shared Function PrintFile(ByRef AcadDoc As Document, ByVal PlotFileName As String, ByVal MblInfo As OOCMblPlotInfo) As Boolean

        PrintFile = False

        Dim AcadDocCOM As Interop.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)

        ' The original target is kept so it can be restored at the end. Reassigning ActiveViewport
        ' to itself is how a changed viewport takes effect through the COM API.
        Dim OrgTarget As Double() = CType(AcadDocCOM.ActiveViewport, Interop.Common.IAcadViewport).Target
        CType(AcadDocCOM.ActiveViewport, Interop.Common.IAcadViewport).Target = New Double() {0, 0, 0}
        AcadDocCOM.ActiveViewport = AcadDocCOM.ActiveViewport

        ' Item throws when no page setup of that name exists, in which case a new one is added;
        ' the True argument makes it a model-space setup.
        Try
            pPlotConfig = CType(AcadDocCOM.PlotConfigurations, Interop.Common.IAcadPlotConfigurations).Item(pPlotConfigName)
        Catch ex As Exception
            pPlotConfig = CType(AcadDocCOM.PlotConfigurations, Interop.Common.IAcadPlotConfigurations).Add(pPlotConfigName, True)
        End Try

        If pPlotConfig IsNot Nothing Then

            Dim PaperSizeName As String = ""
            Dim PaperSizes() As String = CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).GetCanonicalMediaNames
            Dim Ctr As Integer = 0
            Try
                CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).RefreshPlotDeviceInfo()
                ' ConfigName selects the device by the PC3 name from the block. The canonical
                ' paper names depend on the device, which is why they are read again after this.
                CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).ConfigName = MblInfo.PC3FileName

                Dim Sizes() As Double = New Double(1) {}
                Dim Shifts() As Double = New Double(1) {}
                Sizes(0) = MblInfo.ExtMax(0) - MblInfo.ExtMin(0)
                Sizes(1) = MblInfo.ExtMax(1) - MblInfo.ExtMin(1)
                Shifts(0) = MblInfo.ExtMin(0)
                Shifts(1) = MblInfo.ExtMin(1)

                'Reduce to 2D points
                ReDim Preserve MblInfo.ExtMin(1)
                ReDim Preserve MblInfo.ExtMax(1)

                ' SetWindowToPlot expects two-element corner arrays, hence the ReDim Preserve
                ' above. That ReDim alters the caller's record and drops Z for good; later readers
                ' of indices 0 and 1 are unaffected.
                CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).SetWindowToPlot(MblInfo.ExtMin, MblInfo.ExtMax)
                CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).PlotType = Interop.Common.AcPlotType.acWindow
                CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).PlotRotation = Interop.Common.AcPlotRotation.ac0degrees

                ' PageFormatName is compared with each localised paper name, ignoring case, and
                ' the matching canonical name is kept. Ctr stays at the match because the loop
                ' exits early.
                PaperSizes = CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).GetCanonicalMediaNames
                Dim lb_i As Integer = PaperSizes.GetLowerBound(0)
                Dim ub_i As Integer = PaperSizes.GetUpperBound(0)
                For Ctr = lb_i To ub_i
                    If UCase(CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).GetLocaleMediaName(PaperSizes(Ctr))) = UCase(MblInfo.PageFormatName) Then
                        PaperSizeName = PaperSizes(Ctr)
                        Exit For
                    End If
                Next

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plot-/Papierformatsdefinition", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            End Try

            ' An empty name means that no paper matched or an error occurred above. In that case
            ' nothing is plotted, and the function returns False after restoring the viewport.
            If PaperSizeName.Length > 0 Then

                ' BACKGROUNDPLOT 0 makes PlotToFile finish before it returns, so the plot is
                ' complete before GetPaperSize and createTfwFile run. The original value is
                ' restored in Finally.
                Dim BgPlotOrg As Integer = CInt(AcadDocCOM.GetVariable("BACKGROUNDPLOT"))
                Call AcadDocCOM.SetVariable("BACKGROUNDPLOT", 0)
                Dim PlotHiddenOrg As Boolean = CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).PlotHidden
                ' The original PlotHidden and QuietErrorMode are saved so the Finally block can
                ' restore them even after a failed plot.
                Dim QuietEmOrg As Boolean = CType(AcadDocCOM.Plot, Interop.IAcadPlot).QuietErrorMode

                Dim LayerIDsOff As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
                Try
                    ' Ctr still holds the index of the matched paper, so this sets the same name
                    ' as PaperSizeName.
                    CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).CanonicalMediaName = PaperSizes(Ctr)
                    CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).PlotHidden = False
                    CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).StandardScale = Interop.Common.AcPlotScale.acScaleToFit

                    CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).RefreshPlotDeviceInfo()

                    Dim StyleSheet As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(MblInfo.CTBFileName, -1, "\")
                    ' A CTB that cannot be set is reported, but the plot still goes ahead with
                    ' whatever style sheet the setup already has.
                    If StyleSheet.Trim.Length > 0 Then
                        Try
                            CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).StyleSheet = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(MblInfo.CTBFileName, -1, "\")
                        Catch ex As Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plot-/Papierformatsdefinition, CTB-Datei ('" & StyleSheet & "') konnte nicht eingestellt werden, Plotergebnis ist moeglicherweise verfaelscht.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                        End Try
                    End If

                    ' QuietErrorMode makes plot errors come back as a failed result instead of
                    ' showing dialogs.
                    CType(AcadDocCOM.Plot, Interop.IAcadPlot).QuietErrorMode = True

                    ' The plot uses the model-space layout's settings, so the page setup is copied
                    ' onto that layout; the layout's previous plot settings are overwritten and
                    ' not restored here.
                    Call CType(AcadDocCOM.ModelSpace.Layout, Interop.Common.IAcadLayout).CopyFrom(pPlotConfig)

                    'Layer temp. für Plot schalten
                    LayerIDsOff = setLayerToNotPlotable(AcadDoc, MblInfo.LayerNoPlot)

                    ' PlotToFile reports whether AutoCAD created the file; only then are the paper
                    ' size and world files produced.
                    If CType(AcadDocCOM.Plot, Interop.IAcadPlot).PlotToFile(PlotFileName) Then
                        PrintFile = True
                        Dim PSize1 As Double = 0
                        Dim PSize2 As Double = 0
                        ' GetPaperSize returns the paper size in the device's units; createTfwFile
                        ' treats these values as pixel counts.
                        CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).GetPaperSize(PSize1, PSize2)

                        ' With this setting on, 3 is subtracted from both sizes before the world
                        ' files are computed, which changes the pixel size of every variant
                        ' createTfwFile writes.
                        If My.Settings.OOCMBPlot_TiffErrCorrectionOn Then
                            Dim ErrCorrection As Integer = 3
                            PSize1 -= ErrCorrection
                            PSize2 -= ErrCorrection
                        End If

                        Dim i As Integer = 0
                        ' PlotFileName is passed as the base name; createTfwFile appends ".tfw" to
                        ' it to name the world files.
                        If PrintFile Then createTfwFile(MblInfo, PSize1, PSize2, PlotFileName)

                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plotausgabe, AutoCAD konnte PlotFile nicht erstellen", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                    End If

                Catch ex As System.Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plotausgabe", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                Finally
                    'Layer vorher temp. für Plot ausgeschalten wieder einschalten
                    If LayerIDsOff IsNot Nothing Then setLayerToPlotable(AcadDoc, LayerIDsOff)

                    CType(pPlotConfig, Interop.Common.IAcadPlotConfiguration).PlotHidden = PlotHiddenOrg
                    CType(AcadDocCOM.Plot, Interop.IAcadPlot).QuietErrorMode = QuietEmOrg
                    AcadDocCOM.SetVariable("BACKGROUNDPLOT", BgPlotOrg)
                End Try

            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("PapierFormatName '" & MblInfo.PageFormatName & "' nicht gefunden", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ploteinrichtung ('" & pPlotConfigName & "')", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
        End If

        ' Runs on every path after the setup lookup, including failures, so the user's view target
        ' is always put back.
        CType(AcadDocCOM.ActiveViewport, Interop.Common.IAcadViewport).Target = OrgTarget
        AcadDocCOM.ActiveViewport = AcadDocCOM.ActiveViewport

        'Reset for further function calls
        pPlotConfig = Nothing

    End Function

    ''' <summary>
    ''' Creates a layout named &lt;SourceLayoutName&gt;_&lt;MblNr&gt; from the template, then works
    ''' in one transaction. It recentres the largest viewport on the sheet middle, optionally draws
    ''' in the smallest viewport an outline and solid hatch of the area the largest one shows, and
    ''' fills OOCAUTO= attributes. Returns True once the template layout exists, even if later steps
    ''' change nothing; an exception in those steps is reported and returns False.
    ''' </summary>
    Public Shared Function createLayout(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef AcadDoc As Document, ByVal MblInfo As OOCMblPlotInfo, ByRef MBLAllColl As Collection, ByVal OverwriteExisting As Boolean, ByVal UseLocalLayout As Boolean, ByRef RetRegenWillBeRequired As Boolean) As Boolean

        createLayout = False

        ' Needs a document, a record and a non-empty sheet number; otherwise it returns False
        ' without a message.
        If AcadDoc IsNot Nothing AndAlso MblInfo IsNot Nothing AndAlso MblInfo.MblNr.Length > 0 Then

            Dim LayoutName As String = MblInfo.SourceLayoutName & "_" & MblInfo.MblNr

            ' Slashes, backslashes and pipes are replaced by underscores, e.g. template "Plan" and
            ' number "12/3" give "Plan_12_3".
            If LayoutName.Contains("/") Then
                LayoutName = LayoutName.Replace("/", "_")
            End If
            If LayoutName.Contains("\") Then
                LayoutName = LayoutName.Replace("\", "_")
            End If
            If LayoutName.Contains("|") Then
                LayoutName = LayoutName.Replace("|", "_")
            End If


            If TORTERIO.TORTERIOAcadConn.TORTERIOAcLayout.createLayoutFromTemplate(AcadDoc, MblInfo.SourceLayoutDwg, MblInfo.SourceLayoutName, LayoutName, OverwriteExisting, UseLocalLayout, RetRegenWillBeRequired, False, False) Then

                createLayout = True
                Dim trAct As Transaction = Nothing
                Try
                    trAct = AcadDoc.TransactionManager.StartTransaction

                    Dim acDB As Database = AcadDoc.Database
                    Dim MblLayout As Layout = TORTERIO.TORTERIOAcadConn.TORTERIOAcLayout.getLayout(trAct, acDB, LayoutName, OpenMode.ForRead)
                    If MblLayout IsNot Nothing Then

                        ' The layout's block is opened for write so that the outline and hatch can
                        ' be appended to it.
                        Dim MblLayoutBTR As BlockTableRecord = trAct.GetObject(MblLayout.BlockTableRecordId, OpenMode.ForWrite)

                        If MblLayoutBTR IsNot Nothing Then

                            'Modelspace-Viewport mit Mappenblattmitte drehen, nur für eine (wenn mehrere vorhanden), dies ist 'die' mit der größten Fläche

                            Dim ModelVPMax As Viewport = Nothing
                            ' ModelVPMax ends as the viewport with the largest Width × Height, and
                            ' ModelVPBigScaleFactor as the smallest. The first viewport met only
                            ' seeds ModelVPMax and does not enter either comparison.
                            Dim ModelVPMaxSize As Double = 0
                            Dim ModelVPBigScaleFactor As Viewport = Nothing
                            Dim ModelVPBigScaleFactorNum As Double = 99999999999.0
                            For Each ObjID As ObjectId In MblLayoutBTR
                                If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                    Dim ThisDBObject As DBObject = trAct.GetObject(ObjID, OpenMode.ForRead)

                                    ' GetType.Equals matches the Viewport type exactly, not
                                    ' derived types.
                                    If ThisDBObject.GetType.Equals(GetType(Viewport)) Then
                                        If ModelVPMax Is Nothing Then
                                            ModelVPMax = ThisDBObject
                                        Else
                                            Dim ModelVPxx As Viewport = ThisDBObject
                                            Dim ModelVPxxSize As Double = ModelVPxx.Width * ModelVPxx.Height

                                            If ModelVPMaxSize < ModelVPxxSize Then
                                                ModelVPMax = ModelVPxx
                                                ModelVPMaxSize = ModelVPxxSize
                                            End If

                                            If ModelVPBigScaleFactorNum > ModelVPxxSize Then
                                                ModelVPBigScaleFactor = ModelVPxx
                                                ModelVPBigScaleFactorNum = ModelVPxxSize
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            Dim ViewportOva As Viewport = Nothing
                            If ModelVPMax IsNot Nothing Then
                                ViewportOva = trAct.GetObject(ModelVPMax.ObjectId, OpenMode.ForWrite)

                                ' The model-space centre of the sheet becomes the view centre,
                                ' while zoom and scale stay as in the template. E.g. extents X
                                ' 0–1000 and Y 0–500 give the centre (500, 250).
                                ViewportOva.ViewCenter = New Geometry.Point2d((MblInfo.ExtMin(0) + MblInfo.ExtMax(0)) / 2, (MblInfo.ExtMin(1) + MblInfo.ExtMax(1)) / 2)
                            End If

                            If My.Settings.OOCMBPlot_DrawPlineInOverview OrElse My.Settings.OOCMBPlot_DrawHatchInOverview Then
                                Dim RotateExtractContour As Polyline = Nothing
                                Dim RotateExtractHatch As Hatch = Nothing
                                ' The outline is drawn only when a distinct, smaller viewport
                                ' exists to host it.
                                If ModelVPBigScaleFactor IsNot Nothing AndAlso ModelVPBigScaleFactorNum < ModelVPMaxSize Then

                                    Dim ModelVPBigScaleFactorCenterPoint As Geometry.Point3d = ModelVPBigScaleFactor.CenterPoint
                                    Dim ModelVPBigScaleFactorViewCenter As Geometry.Point2d = ModelVPBigScaleFactor.ViewCenter
                                    Dim ModelVPBigScaleFactorCustomScale As Double = ModelVPBigScaleFactor.CustomScale

                                    ' Model-space rectangle shown by the largest viewport: its
                                    ' height is ViewHeight and its width is ViewHeight times the
                                    ' paper aspect ratio. E.g. a 200 × 100 viewport with
                                    ' ViewHeight 500 centred at (5000, 3000) shows (4500,
                                    ' 2750)–(5500, 3250).
                                    Dim ModelVPAspect As Double = ModelVPMax.Width / ModelVPMax.Height
                                    Dim ModelVPMaxLB As New Geometry.Point2d(ModelVPMax.ViewCenter.X - ModelVPMax.ViewHeight * ModelVPAspect / 2, ModelVPMax.ViewCenter.Y - ModelVPMax.ViewHeight / 2)
                                    Dim ModelVPMaxRT As New Geometry.Point2d(ModelVPMax.ViewCenter.X + ModelVPMax.ViewHeight * ModelVPAspect / 2, ModelVPMax.ViewCenter.Y + ModelVPMax.ViewHeight / 2)

                                    Dim ExtMin As Object = Nothing, ExtMax As Object = Nothing
                                    ' The paper-space bounds of the small viewport, taken through
                                    ' its COM object, are used to clamp the outline.
                                    CType(ModelVPBigScaleFactor.AcadObject, Interop.Common.AcadEntity).GetBoundingBox(ExtMin, ExtMax)
                                    Dim ModelVPBigScaleFactorLB As New Geometry.Point2d(ExtMin(0), ExtMin(1))
                                    Dim ModelVPBigScaleFactorRT As New Geometry.Point2d(ExtMax(0), ExtMax(1))

                                    RotateExtractContour = New Polyline
                                    ' Model points map into paper space as (point − ViewCenter) ×
                                    ' CustomScale + CenterPoint. With the example above and a
                                    ' small viewport of CustomScale 0.01, ViewCenter (5000, 3000)
                                    ' and CenterPoint (50, 40), the lower-left corner lands at
                                    ' (45, 37.5).
                                    Dim vpWorldPoint1 As New Geometry.Point2d((-ModelVPBigScaleFactorViewCenter.X + ModelVPMaxLB.X) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.X, (-ModelVPBigScaleFactorViewCenter.Y + ModelVPMaxLB.Y) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.Y)
                                    Dim vpWorldPoint2 As New Geometry.Point2d((-ModelVPBigScaleFactorViewCenter.X + ModelVPMaxRT.X) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.X, (-ModelVPBigScaleFactorViewCenter.Y + ModelVPMaxLB.Y) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.Y)
                                    Dim vpWorldPoint3 As New Geometry.Point2d((-ModelVPBigScaleFactorViewCenter.X + ModelVPMaxRT.X) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.X, (-ModelVPBigScaleFactorViewCenter.Y + ModelVPMaxRT.Y) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.Y)
                                    Dim vpWorldPoint4 As New Geometry.Point2d((-ModelVPBigScaleFactorViewCenter.X + ModelVPMaxLB.X) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.X, (-ModelVPBigScaleFactorViewCenter.Y + ModelVPMaxRT.Y) * ModelVPBigScaleFactorCustomScale + ModelVPBigScaleFactorCenterPoint.Y)

                                    ' Each corner is clamped into the small viewport's box so the
                                    ' outline never leaves it; a rectangle lying fully outside
                                    ' collapses onto an edge and has zero area.
                                    If vpWorldPoint1.X < ModelVPBigScaleFactorLB.X Then vpWorldPoint1 = New Geometry.Point2d(ModelVPBigScaleFactorLB.X, vpWorldPoint1.Y)
                                    If vpWorldPoint1.Y < ModelVPBigScaleFactorLB.Y Then vpWorldPoint1 = New Geometry.Point2d(vpWorldPoint1.X, ModelVPBigScaleFactorLB.Y)
                                    If vpWorldPoint1.X > ModelVPBigScaleFactorRT.X Then vpWorldPoint1 = New Geometry.Point2d(ModelVPBigScaleFactorRT.X, vpWorldPoint1.Y)
                                    If vpWorldPoint1.Y > ModelVPBigScaleFactorRT.Y Then vpWorldPoint1 = New Geometry.Point2d(vpWorldPoint1.X, ModelVPBigScaleFactorRT.Y)

                                    If vpWorldPoint2.X < ModelVPBigScaleFactorLB.X Then vpWorldPoint2 = New Geometry.Point2d(ModelVPBigScaleFactorLB.X, vpWorldPoint2.Y)
                                    If vpWorldPoint2.Y < ModelVPBigScaleFactorLB.Y Then vpWorldPoint2 = New Geometry.Point2d(vpWorldPoint2.X, ModelVPBigScaleFactorLB.Y)
                                    If vpWorldPoint2.X > ModelVPBigScaleFactorRT.X Then vpWorldPoint2 = New Geometry.Point2d(ModelVPBigScaleFactorRT.X, vpWorldPoint2.Y)
                                    If vpWorldPoint2.Y > ModelVPBigScaleFactorRT.Y Then vpWorldPoint2 = New Geometry.Point2d(vpWorldPoint2.X, ModelVPBigScaleFactorRT.Y)

                                    If vpWorldPoint3.X < ModelVPBigScaleFactorLB.X Then vpWorldPoint3 = New Geometry.Point2d(ModelVPBigScaleFactorLB.X, vpWorldPoint3.Y)
                                    If vpWorldPoint3.Y < ModelVPBigScaleFactorLB.Y Then vpWorldPoint3 = New Geometry.Point2d(vpWorldPoint3.X, ModelVPBigScaleFactorLB.Y)
                                    If vpWorldPoint3.X > ModelVPBigScaleFactorRT.X Then vpWorldPoint3 = New Geometry.Point2d(ModelVPBigScaleFactorRT.X, vpWorldPoint3.Y)
                                    If vpWorldPoint3.Y > ModelVPBigScaleFactorRT.Y Then vpWorldPoint3 = New Geometry.Point2d(vpWorldPoint3.X, ModelVPBigScaleFactorRT.Y)

                                    If vpWorldPoint4.X < ModelVPBigScaleFactorLB.X Then vpWorldPoint4 = New Geometry.Point2d(ModelVPBigScaleFactorLB.X, vpWorldPoint4.Y)
                                    If vpWorldPoint4.Y < ModelVPBigScaleFactorLB.Y Then vpWorldPoint4 = New Geometry.Point2d(vpWorldPoint4.X, ModelVPBigScaleFactorLB.Y)
                                    If vpWorldPoint4.X > ModelVPBigScaleFactorRT.X Then vpWorldPoint4 = New Geometry.Point2d(ModelVPBigScaleFactorRT.X, vpWorldPoint4.Y)
                                    If vpWorldPoint4.Y > ModelVPBigScaleFactorRT.Y Then vpWorldPoint4 = New Geometry.Point2d(vpWorldPoint4.X, ModelVPBigScaleFactorRT.Y)

                                    RotateExtractContour.AddVertexAt(RotateExtractContour.NumberOfVertices, vpWorldPoint1, 0, 0, 0)
                                    RotateExtractContour.AddVertexAt(RotateExtractContour.NumberOfVertices, vpWorldPoint2, 0, 0, 0)
                                    RotateExtractContour.AddVertexAt(RotateExtractContour.NumberOfVertices, vpWorldPoint3, 0, 0, 0)
                                    RotateExtractContour.AddVertexAt(RotateExtractContour.NumberOfVertices, vpWorldPoint4, 0, 0, 0)
                                    RotateExtractContour.Closed = True

                                    ' Zero area means the shown area does not overlap the small
                                    ' viewport, so neither the outline nor the hatch is created.
                                    If RotateExtractContour.Area > 0 Then
                                        Call MblLayoutBTR.AppendEntity(RotateExtractContour)
                                        Call trAct.AddNewlyCreatedDBObject(RotateExtractContour, True)

                                        RotateExtractHatch = New Hatch
                                        ' The hatch is a solid fill whose only boundary loop is
                                        ' the outline just appended; the outline needs its
                                        ' ObjectId before AppendLoop can use it.
                                        Call RotateExtractHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")

                                        Dim ObjIDs As New ObjectIdCollection
                                        ObjIDs.Add(RotateExtractContour.ObjectId)
                                        Call RotateExtractHatch.AppendLoop(HatchLoopTypes.Default, ObjIDs)
                                        Call MblLayoutBTR.AppendEntity(RotateExtractHatch)
                                        Call trAct.AddNewlyCreatedDBObject(RotateExtractHatch, True)
                                    Else
                                        'no area, no polyline extraction
                                        RotateExtractContour.Dispose()
                                        RotateExtractContour = Nothing
                                        RotateExtractHatch = Nothing
                                    End If
                                End If

                                ' Each entity is kept, on the layer named in settings, only when
                                ' its own setting is on; otherwise the already appended entity is
                                ' erased and disposed. One setting may therefore keep the hatch
                                ' while the outline is erased.
                                If RotateExtractContour IsNot Nothing Then

                                    If My.Settings.OOCMBPlot_DrawPlineInOverview Then
                                        Dim LayerID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(trAct, AcadDoc.Database, My.Settings.OOCMBPlot_DrawPlineLayerName, 7S, -1, 0, "", True, True, 0S)
                                        If LayerID.IsValid AndAlso Not LayerID.IsErased Then
                                            RotateExtractContour.LayerId = LayerID
                                        End If
                                    Else
                                        If RotateExtractContour.IsTransactionResident Then RotateExtractContour.Erase()
                                        RotateExtractContour.Dispose()
                                        RotateExtractContour = Nothing
                                    End If
                                End If

                                If RotateExtractHatch IsNot Nothing Then
                                    If My.Settings.OOCMBPlot_DrawHatchInOverview Then
                                        Dim LayerID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(trAct, AcadDoc.Database, My.Settings.OOCMBPlot_DrawHatchLayerName, 7S, -1, 0, "", True, True, 0S)
                                        If LayerID.IsValid AndAlso Not LayerID.IsErased Then
                                            RotateExtractHatch.LayerId = LayerID
                                        End If
                                    Else
                                        If RotateExtractHatch.IsTransactionResident Then RotateExtractHatch.Erase()
                                        RotateExtractHatch.Dispose()
                                        RotateExtractHatch = Nothing
                                    End If
                                End If

                            End If

                            ' Starts its own transaction while trAct is still open, so its
                            ' attribute edits become part of this outer transaction and are saved
                            ' by the Commit that follows.
                            createLayout_FillAttributes(KernelConnDoc, AcadDoc, MblLayoutBTR, MblInfo, MBLAllColl)

                            Call trAct.Commit()

                        End If
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layouterstellung (postFunctions)", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                    createLayout = False
                Finally
                    If trAct IsNot Nothing Then
                        trAct.Dispose()
                        trAct = Nothing
                    End If
                End Try

            End If
        End If

    End Function

    ''' <summary>
    ''' Walks the entities of the layout's block. For each attribute of an exact BlockReference
    ''' whose tag starts with OOCAUTO= (ignoring case), it replaces the text with the value
    ''' createLayout_calcAttValue derives from the tag. If anything throws, it reports the error and
    ''' returns False, and the transaction is disposed without commit, so no attribute changes.
    ''' </summary>
    Private Shared Function createLayout_FillAttributes(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef AcadDoc As Document, ByRef LayoutBlDef As BlockTableRecord, ByVal MblInfo As OOCMblPlotInfo, ByRef MblAllInfo As Collection) As Boolean

        createLayout_FillAttributes = True

        Dim trAct As Transaction = Nothing
        Try

            If AcadDoc IsNot Nothing AndAlso LayoutBlDef IsNot Nothing AndAlso MblInfo IsNot Nothing Then

                trAct = AcadDoc.TransactionManager.StartTransaction

                For Each ObjID As ObjectId In LayoutBlDef
                    If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                        Dim ThisDBObject As DBObject = trAct.GetObject(ObjID, OpenMode.ForRead)
                        If ThisDBObject.GetType.Equals(GetType(BlockReference)) Then
                            Dim MblBlRef As BlockReference = CType(ThisDBObject, BlockReference)
                            If MblBlRef.AttributeCollection IsNot Nothing AndAlso MblBlRef.AttributeCollection.Count > 0 Then
                                For Each AttID As ObjectId In MblBlRef.AttributeCollection
                                    If AttID.IsValid AndAlso Not AttID.IsErased Then
                                        Dim AttRef As AttributeReference = trAct.GetObject(AttID, OpenMode.ForWrite)
                                        ' The tag holds the template and is left untouched, so
                                        ' filling can be repeated; only TextString changes.
                                        If AttRef.Tag.ToUpper.StartsWith("OOCAUTO=") Then
                                            AttRef.TextString = createLayout_calcAttValue(KernelConnDoc, AttRef, MblInfo, MblAllInfo)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                If trAct IsNot Nothing Then trAct.Commit()

            End If
        Catch ex As Exception
            createLayout_FillAttributes = False
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Ausfüllen von mappenblattbezogenen Attributen im Layout", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' The tag after OOCAUTO= is a template with &lt;&lt;expression;format&gt;&gt; tokens.
    ''' Splitting on "&lt;&lt;" gives pieces, and each piece containing "&gt;&gt;" yields one token,
    ''' split on ";" into an expression and an optional format. Expressions are
    ''' OOCATTCORNERS:attr(theme), BL_XL/XR/YU/YL(attr), BL(attr) and XMIN/YMIN/XMAX/YMAX; others
    ''' give an error text. E.g. "NR &lt;&lt;BL(NR)&gt;&gt;" becomes "NR 7" when the sheet's NR
    ''' attribute is "7". A tag without any complete token returns an empty string.
    ''' </summary>
    Private Shared Function createLayout_calcAttValue(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef AttRef As AttributeReference, ByVal MblInfo As OOCMblPlotInfo, ByRef MblAllInfo As Collection) As String

        createLayout_calcAttValue = ""

        If AttRef.Tag.ToUpper.StartsWith("OOCAUTO=") Then
            Dim AttrubteString As String = Mid(AttRef.Tag, "OOCAUTO=".Length + 1)
            Dim Tokens() As String = Split(AttrubteString, "<<")
            For TokenNr As Integer = 0 To Tokens.GetUpperBound(0)
                If Tokens(TokenNr).IndexOf(">>") >= 0 Then
                    Dim Token As String = Left(Tokens(TokenNr), Tokens(TokenNr).IndexOf(">>"))
                    Dim TokenRest As String = Mid(Tokens(TokenNr), Tokens(TokenNr).IndexOf(">>") + 3)
                    Dim TokenParam() As String = Token.Trim.Split(";")

                    'Get Token Value
                    Dim TokenValue As String = ""
                    ' OOCATTCORNERS:NAME(12) asks theme 12 for the objects getOOCObjectsAtCorners
                    ' finds and evaluates NAME on each of them. A theme number of 0 or below, or
                    ' an empty name, leaves the value empty.
                    If TokenParam(0).Trim.ToUpper.StartsWith("OOCATTCORNERS:") Then
                        Dim CornerNo4Att As Integer = CInt(Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(TokenParam(0), 0, "(", ")", False)))
                        Dim AttName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(TokenParam(0), 0, ":", "(", False).Trim

                        If CornerNo4Att > 0 AndAlso AttName.Length > 0 Then
                            Dim OOCObjectsAtCorners As Collection = MblInfo.getOOCObjectsAtCorners(KernelConnDoc, CornerNo4Att)
                            If OOCObjectsAtCorners IsNot Nothing AndAlso OOCObjectsAtCorners.Count > 0 Then
                                For Each OOCObjAtCorner As OOCKernel.OOCGeom.OOCGeomBase In OOCObjectsAtCorners
                                    ' The attribute is evaluated as a kernel formula of the form
                                    ' '<<NAME>>' against each object's attributes.
                                    Dim AttValue As String = KernelConnDoc.Kernel_FormulaEval("'<<" & AttName & ">>'", OOCObjAtCorner.Attributes, Nothing, 0, Nothing).Trim
                                    ' Wrapping both strings in semicolons matches whole values
                                    ' only, ignoring case, so "A" is not mistaken for part of
                                    ' "AB".
                                    If Not (";" & TokenValue.ToUpper & ";").IndexOf(";" & AttValue.ToUpper & ";") >= 0 Then
                                        TokenValue &= ";" & AttValue
                                    End If
                                Next
                            End If
                            If TokenValue.StartsWith(";") Then TokenValue = Mid(TokenValue, 2)

                            'Sort Attribute-Values in Token-Value
                            Dim TokenValues() As String = TokenValue.Split(";")
                            Dim TokenValueColl As New SortedList
                            For Each tmpTokenValue As String In TokenValues
                                If tmpTokenValue.Trim.Length > 0 Then
                                    TokenValueColl.Add(tmpTokenValue, tmpTokenValue)
                                End If
                            Next
                            TokenValue = ""
                            For Each tmpTokenValue As String In TokenValueColl.Values
                                If TokenValue.Length > 0 Then TokenValue &= ", "
                                TokenValue &= tmpTokenValue
                            Next
                        End If

                    ElseIf TokenParam(0).Trim.ToUpper.StartsWith("BL_") Then
                        Dim Dir As String = ""
                        ' Only the first five characters pick the direction, e.g. BL_XR(NR) reads
                        ' attribute NR of the right-hand neighbour. When no neighbour is found the
                        ' value stays empty; an unknown direction yields the error text.
                        Select Case Left(TokenParam(0), 5).ToUpper
                            Case "BL_XL"
                                Dir = "XL"
                            Case "BL_XR"
                                Dir = "XR"
                            Case "BL_YU"
                                Dir = "YU"
                            Case "BL_YL"
                                Dir = "YL"
                        End Select
                        If Dir.Length > 0 Then
                            Dim NeighbourMblInfo As OOCMblPlotInfo = MblInfo.getNeighbour(MblAllInfo, Dir)
                            If NeighbourMblInfo IsNot Nothing Then TokenValue = NeighbourMblInfo.getAttValue(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(Token, 0, "(", ")", False))
                        Else
                            TokenValue = "unbekannter Ausdruck '" & Token & "'"
                        End If

                    ElseIf TokenParam(0).Trim.ToUpper.StartsWith("BL(") Then
                        ' BL(NR) reads attribute NR of this sheet through getAttValue, including
                        ' its "not found" text.
                        TokenValue = MblInfo.getAttValue(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(Token, 0, "(", ")", False))

                    Else
                        Select Case TokenParam(0).ToUpper
                            ' Coordinates use the current culture's ToString, so a comma may
                            ' appear as the decimal separator; the format step below turns commas
                            ' into dots before Val.
                            Case "XMIN"
                                TokenValue = MblInfo.ExtMin(0).ToString
                            Case "YMIN"
                                TokenValue = MblInfo.ExtMin(1).ToString
                            Case "XMAX"
                                TokenValue = MblInfo.ExtMax(0).ToString
                            Case "YMAX"
                                TokenValue = MblInfo.ExtMax(1).ToString
                            Case Else
                                TokenValue = "unbekannter Ausdruck '" & Token & "'"
                        End Select
                    End If

                    ' A format part such as "0.00" turns the value into a number with Val and then
                    ' formats it. Val reads only up to the first non-numeric character, so a
                    ' purely textual value formats as 0.
                    If TokenParam.GetUpperBound(0) > 0 AndAlso TokenParam(1).Trim.Length > 0 Then
                        Try
                            TokenValue = Format(Val(TokenValue.Replace(",", ".")), TokenParam(1).Trim)
                        Catch ex As Exception
                            TokenValue = TokenValue
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Formatauswertung, Wert: '" & Token & "', Format: '" & TokenParam(1).Trim & "'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
                        End Try
                    End If

                    ' Only the first occurrence of the token, found ignoring case, is replaced.
                    ' Left keeps the pos characters before "<<", and Mid resumes after "<<", the
                    ' token and ">>" (0-based index pos+len+4 is 1-based pos+len+5). E.g.
                    ' "A<<XMIN>>B" with pos 1 and token length 4 keeps "A", resumes at character
                    ' 10 and gives "A" & value & "B".
                    Dim pos As Integer = AttrubteString.ToUpper.IndexOf("<<" & Token.ToUpper & ">>")
                    If pos >= 0 Then
                        AttrubteString = Left(AttrubteString, pos) & TokenValue & Mid(AttrubteString, pos + Token.Length + 5)
                    End If

                    ' Assigned after each token, so the result holds all replacements made so far.
                    createLayout_calcAttValue = AttrubteString
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Writes world files for the plotted image, with the pixel size computed as the sheet extent
    ''' divided by (image size − ErrCorr − 1) for ErrCorr 0 to 3. This gives four files: base.tfw,
    ''' base_1x1.tfw, base_2x2.tfw and base_3x3.tfw. Each file holds six lines: X pixel size, two
    ''' zero rotation terms, negative Y pixel size and the centre of the upper-left pixel. Existing
    ''' files are overwritten.
    ''' </summary>
    Friend Shared Sub createTfwFile(ByRef MblInfo As OOCMblPlotInfo, ByVal ImgSizeWidth As Double, ByVal ImgSizeHeight As Double, ByVal TiffFileNameOhneExtension As String)

        For ErrCorr As Integer = 0 To 3
            ' Example: extents 1000 units wide and an image 2001 pixels wide give 1000 / 2000 =
            ' 0.5 units per pixel for ErrCorr 0, and 1000 / 1997 for ErrCorr 3.
            Dim ScaleX As Double = (MblInfo.ExtMax(0) - MblInfo.ExtMin(0)) / (ImgSizeWidth - ErrCorr - 1)
            Dim ScaleY As Double = (MblInfo.ExtMax(1) - MblInfo.ExtMin(1)) / (ImgSizeHeight - ErrCorr - 1)

            ' Numbers are formatted in the current culture, so commas are replaced by dots to keep
            ' a dot as the decimal separator in the file.
            Dim tfwContentNeu As String = ""
            'Pixel width
            tfwContentNeu &= ScaleX.ToString.Replace(",", ".") & vbNewLine
            'Rotation, Versatz Y (Skewing)
            tfwContentNeu &= "0" & vbNewLine
            'Rotation, Versatz X (Skewing)
            tfwContentNeu &= "0" & vbNewLine
            'Pixelhoehe (for top-down-images) - negative
            tfwContentNeu &= (-1 * ScaleY).ToString.Replace(",", ".") & vbNewLine

            'center of the upper left pixel
            tfwContentNeu &= (MblInfo.ExtMin(0) + ScaleX * 0.5).ToString.Replace(",", ".") & vbNewLine
            ' Y counts down from the top edge, hence ExtMax(1) minus half a pixel. With 0.5 units
            ' per pixel, ExtMin (0, 0) and ExtMax (1000, 500), these two lines read 0.25 and
            ' 499.75.
            tfwContentNeu &= (MblInfo.ExtMax(1) - ScaleY * 0.5).ToString.Replace(",", ".") & vbNewLine

            Dim TiffFileName As String = TiffFileNameOhneExtension & ".tfw"
            If ErrCorr > 0 Then
                TiffFileName = TiffFileNameOhneExtension & "_" & ErrCorr.ToString & "x" & ErrCorr.ToString & ".tfw"
            End If
            ' Written as ASCII, replacing any existing file rather than appending.
            My.Computer.FileSystem.WriteAllText(TiffFileName, tfwContentNeu, False, System.Text.Encoding.ASCII)
        Next

    End Sub

    ''' <summary>
    ''' Returns the ids of the layers it switched to non-plottable, so setLayerToPlotable can undo
    ''' exactly those. Only thawed, plottable layers are candidates. LayerOff is split on ";";
    ''' tokens containing * or ? match upper-cased names through VB Like, other tokens match by
    ''' exact upper-cased name, and unknown names are ignored. An empty or Nothing LayerOff returns
    ''' an empty collection. On error nothing is committed, yet the ids gathered so far are
    ''' returned; restoring them to plottable matches their earlier state.
    ''' </summary>
    Private Shared Function setLayerToNotPlotable(ByRef AcadDoc As Document, ByVal LayerOff As String) As ObjectIdCollection

        setLayerToNotPlotable = New ObjectIdCollection

        If LayerOff IsNot Nothing AndAlso LayerOff.Length > 0 Then

            Dim trAct As Transaction = Nothing
            Try
                trAct = AcadDoc.Database.TransactionManager.StartTransaction
                Dim acLayerTable As LayerTable = trAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)

                'nur plotbare ungefrorene Layer zur Temp-NoPlot-Umschaltung zulassen
                Dim LayerColl As New Collection
                For Each ObjID As ObjectId In acLayerTable
                    ' Every layer is opened for write here, so the later IsPlottable changes need
                    ' no upgrade of the open mode.
                    Dim LayerTableRec As LayerTableRecord = trAct.GetObject(ObjID, OpenMode.ForWrite)
                    ' Layer names are unique in the layer table regardless of case, so the
                    ' upper-cased key cannot collide on Add.
                    If Not LayerTableRec.IsFrozen AndAlso LayerTableRec.IsPlottable Then LayerColl.Add(LayerTableRec, LayerTableRec.Name.ToUpper)
                Next

                Dim LayerTokens() As String = LayerOff.Split(";")
                For Each LayerToken As String In LayerTokens
                    Dim LayerTokenCheck As String = LayerToken.Trim.ToUpper
                    If LayerTokenCheck.IndexOfAny(New Char() {"*", "?"}) >= 0 Then
                        'Global temporary schalten
                        For Each LayerObj As LayerTableRecord In LayerColl
                            ' Example: the token "TXT*" matches TXT and TXT_A, and "?" stands for
                            ' exactly one character.
                            If LayerObj.Name.ToUpper Like LayerTokenCheck Then
                                LayerObj.IsPlottable = False
                                ' The Contains check avoids duplicate ids when a layer matches
                                ' several tokens.
                                If Not setLayerToNotPlotable.Contains(LayerObj.ObjectId) Then setLayerToNotPlotable.Add(LayerObj.ObjectId)
                            End If
                        Next
                    Else
                        If LayerColl.Contains(LayerTokenCheck) Then
                            Dim LayerObj As LayerTableRecord = LayerColl.Item(LayerTokenCheck)
                            LayerObj.IsPlottable = False
                            If Not setLayerToNotPlotable.Contains(LayerObj.ObjectId) Then setLayerToNotPlotable.Add(LayerObj.ObjectId)
                        End If
                    End If
                Next

                trAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zugriff auf Zeichnung für temporäre Layerschaltung", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            Finally
                If trAct IsNot Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If

    End Function

    ''' <summary>
    ''' Sets each listed layer plottable again in one transaction; an empty or Nothing collection
    ''' counts as success. When any layer cannot be opened it reports the error and returns False,
    ''' and no layer is changed because the transaction is not committed.
    ''' </summary>
    Private Shared Function setLayerToPlotable(ByRef AcadDoc As Document, ByRef ObjIDColl As ObjectIdCollection) As Boolean

        setLayerToPlotable = False
        If ObjIDColl IsNot Nothing AndAlso ObjIDColl.Count > 0 Then
            Dim trAct As Transaction = Nothing
            Try
                trAct = AcadDoc.Database.TransactionManager.StartTransaction

                For Each ObjID As ObjectId In ObjIDColl
                    Dim LayerTableRec As LayerTableRecord = trAct.GetObject(ObjID, OpenMode.ForWrite)
                    LayerTableRec.IsPlottable = True
                Next

                trAct.Commit()
                setLayerToPlotable = True

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Rücksetzen der temporären Layerschaltung (plotbar/nichtplatbar)", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.vbError, False, Nothing)
            Finally
                If trAct IsNot Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        Else
            setLayerToPlotable = True
        End If

    End Function

    ''' <summary>
    ''' Returns the first installed GDI+ image encoder whose MIME type equals mimeType, ignoring
    ''' case, or Nothing when none matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo

        Dim j As Integer
        Dim encoders() As ImageCodecInfo

        GetEncoderInfo = Nothing
        encoders = ImageCodecInfo.GetImageEncoders()

        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType.ToUpper = mimeType.ToUpper Then
                Return encoders(j)
            End If
        Next

    End Function

End Class
