' Stand-in for the CAD host's COM interface (AutoCAD Type Library, Autodesk.AutoCAD.Interop / .Interop.Common): application, document, preferences, layers, plotting, entities. Not the real product.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Interop.Common

Namespace Autodesk.AutoCAD.Interop

    ''' <summary>COM application object.</summary>
    Public Class IAcadApplication
        Private ReadOnly pPrefs As New AcadPreferences()

        Public ReadOnly Property Preferences As AcadPreferences
            Get
                Return pPrefs
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Dim d As Document = Core.Application.DocumentManager.MdiActiveDocument
                Return If(d Is Nothing, Nothing, CType(d.AcadDocument, AcadDocument))
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                Return CStr(AcadHost.SystemVariables.GetValue("ACADVER"))
            End Get
        End Property

        ''' <summary>Fits the active drawing's view to its extents (VIEWCTR, VIEWSIZE), keeping the window's aspect ratio.</summary>
        Public Sub ZoomExtents()
            Dim d As Document = Core.Application.DocumentManager.MdiActiveDocument
            If d Is Nothing Then Return
            Dim lo = CType(AcadHost.SystemVariables.GetValue("EXTMIN", d), Autodesk.AutoCAD.Geometry.Point3d)
            Dim hi = CType(AcadHost.SystemVariables.GetValue("EXTMAX", d), Autodesk.AutoCAD.Geometry.Point3d)
            If lo.X > hi.X Then Return
            Dim w As Double = hi.X - lo.X, h As Double = hi.Y - lo.Y
            Dim aspect As Double = d.Window.Size.Width / CDbl(d.Window.Size.Height)
            Dim size As Double = Math.Max(h, w / aspect)
            If size <= 0 Then size = 1
            AcadHost.SystemVariables.SetValue("VIEWCTR", New Autodesk.AutoCAD.Geometry.Point3d((lo.X + hi.X) / 2, (lo.Y + hi.Y) / 2, 0), d)
            AcadHost.SystemVariables.SetValue("VIEWSIZE", size, d)
        End Sub
    End Class

    Public Class AcadApplication
        Inherits IAcadApplication
    End Class

    Public Class IAcadPreferences
        Public ReadOnly Property Files As New AcadPreferencesFiles()
    End Class

    Public Class AcadPreferences
        Inherits IAcadPreferences
    End Class

    ''' <summary>File search paths of the host.</summary>
    Public Class IAcadPreferencesFiles
        ''' <summary>Support file search path, entries separated by ";"; the host looks for drawings (INSERT) there.</summary>
        Public Property SupportPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support")
        ''' <summary>The host's plotter configuration folder (.pc3) with its "PMP Files" subfolder, made at first use as an install has it.</summary>
        Public Property PrinterConfigPath As String = PlotterFolder()

        Private Shared Function PlotterFolder() As String
            Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plotters")
            IO.Directory.CreateDirectory(IO.Path.Combine(dir, "PMP Files"))
            Return dir
        End Function
    End Class

    Public Class AcadPreferencesFiles
        Inherits IAcadPreferencesFiles
    End Class

    ''' <summary>COM document object of one drawing.</summary>
    Public Class IAcadDocument
        Friend ReadOnly pDoc As Document
        Private ReadOnly pPlot As AcadPlot
        Private ReadOnly pConfigs As AcadPlotConfigurations
        Friend ReadOnly pLayoutConfigs As New Dictionary(Of String, AcadLayout)(StringComparer.OrdinalIgnoreCase)
        Private pViewport As AcadViewport

        Friend Sub New(doc As Document)
            pDoc = doc
            pPlot = New AcadPlot(Me)
            pConfigs = New AcadPlotConfigurations()
            pViewport = New AcadViewport()
        End Sub

        Public ReadOnly Property Application As AcadApplication
            Get
                Return CType(Core.Application.pComApp, AcadApplication)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(pDoc.Name)
            End Get
        End Property

        Public ReadOnly Property Layers As AcadLayers
            Get
                Return New AcadLayers(pDoc.Database)
            End Get
        End Property

        ''' <summary>The current layer (CLAYER).</summary>
        Public Property ActiveLayer As AcadLayer
            Get
                Return New AcadLayer(CStr(AcadHost.SystemVariables.GetValue("CLAYER", pDoc)))
            End Get
            Set(value As AcadLayer)
                AcadHost.SystemVariables.SetValue("CLAYER", value.Name, pDoc)
            End Set
        End Property

        Public Function GetVariable(name As String) As Object
            Return AcadHost.SystemVariables.GetValue(name, pDoc)
        End Function

        Public Sub SetVariable(name As String, value As Object)
            AcadHost.SystemVariables.SetValue(name, value, pDoc)
        End Sub

        ''' <summary>Feeds the text to the command line ("\n" or " " ends an input); it runs when the current command ends.</summary>
        Public Sub SendCommand(command As String)
            AcadHost.HostSession.Current.QueueCommandString(command)
        End Sub

        ''' <summary>
        ''' The whichViewports argument is ignored in this stub, which regenerates through the
        ''' editor whatever value is passed, unlike the host, where it selects the active viewport
        ''' or all viewports.
        ''' </summary>
        Public Sub Regen(whichViewports As AcRegenType)
            pDoc.Editor.Regen()
        End Sub

        Public ReadOnly Property Plot As AcadPlot
            Get
                Return pPlot
            End Get
        End Property

        Public ReadOnly Property PlotConfigurations As AcadPlotConfigurations
            Get
                Return pConfigs
            End Get
        End Property

        ''' <summary>Plot settings of a layout by name (created on first use).</summary>
        Friend Function LayoutConfig(name As String) As AcadLayout
            Dim l As AcadLayout = Nothing
            If Not pLayoutConfigs.TryGetValue(name, l) Then
                l = New AcadLayout(name)
                ' a paper layout starts with the plot device stored in the drawing
                Dim db As Database = pDoc.Database
                Using tr As Transaction = db.TransactionManager.StartTransaction()
                    Dim dict = CType(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                    If Not String.Equals(name, "Model", StringComparison.OrdinalIgnoreCase) AndAlso dict.Contains(name) Then
                        Dim lay = CType(tr.GetObject(dict.GetAt(name), OpenMode.ForRead), Layout)
                        If Not String.IsNullOrEmpty(lay.PlotConfigurationName) Then l.ConfigName = lay.PlotConfigurationName
                    End If
                    tr.Commit()
                End Using
                pLayoutConfigs(name) = l
            End If
            Return l
        End Function

        ''' <summary>The current layout (CTAB).</summary>
        Public ReadOnly Property ActiveLayout As AcadLayout
            Get
                Return LayoutConfig(CStr(AcadHost.SystemVariables.GetValue("CTAB", pDoc)))
            End Get
        End Property

        Public ReadOnly Property ModelSpace As AcadModelSpace
            Get
                Return New AcadModelSpace(Me)
            End Get
        End Property

        ''' <summary>Active model-space viewport; assigning one makes it the active one.</summary>
        Public Property ActiveViewport As AcadViewport
            Get
                Return pViewport
            End Get
            Set(value As AcadViewport)
                pViewport = value
            End Set
        End Property
    End Class

    Public Class AcadDocument
        Inherits IAcadDocument
        Friend Sub New(doc As Document)
            MyBase.New(doc)
        End Sub
    End Class

    ''' <summary>Plotting of the active layout with its plot settings.</summary>
    Public Class IAcadPlot
        Private ReadOnly pOwner As IAcadDocument
        Friend Sub New(owner As IAcadDocument)
            pOwner = owner
        End Sub

        Public Property QuietErrorMode As Boolean

        ''' <summary>
        ''' Plots the active layout into the file: a text description of device, paper, area, rotation, scale
        ''' and every plotted entity (handle, type, layer, extents; none on layers not plotted, off or frozen). Returns False when it cannot be written.
        ''' </summary>
        Public Function PlotToFile(plotFile As String) As Boolean
            Return PlotToFile(plotFile, Nothing)
        End Function

        ''' <summary>
        ''' Unlike the host, whose PlotToFile sends the active layout through the plot device and
        ''' writes that device's output (for example a PDF), this stub writes a plain-text report of
        ''' the plot settings and the entities that pass its layer and window checks; no real plot
        ''' output is made.
        ''' </summary>
        Public Function PlotToFile(plotFile As String, plotConfig As String) As Boolean
            Dim doc As Document = pOwner.pDoc
            Dim layoutName As String = CStr(AcadHost.SystemVariables.GetValue("CTAB", doc))
            Dim cfg As AcadLayout = pOwner.LayoutConfig(layoutName)
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            ' a file name without extension gets the device's file type
            If IO.Path.GetExtension(plotFile) = "" Then plotFile &= DeviceExtension(If(plotConfig, cfg.ConfigName))
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("PLOT")
            sb.AppendLine("Drawing: " & doc.Name)
            sb.AppendLine("Layout: " & layoutName)
            sb.AppendLine("Device: " & If(plotConfig, cfg.ConfigName))
            sb.AppendLine("Media: " & cfg.CanonicalMediaName)
            If String.IsNullOrEmpty(If(plotConfig, cfg.ConfigName)) OrElse String.Equals(If(plotConfig, cfg.ConfigName), "None", StringComparison.OrdinalIgnoreCase) Then
                If Not QuietErrorMode Then AcadHost.HostSession.WriteOut("Plot failed: no plot device is set for layout " & layoutName & "." & vbLf)
                Return False
            End If
            Dim pw, ph As Double
            cfg.GetPaperSize(pw, ph)
            sb.AppendLine("PaperSize: " & pw.ToString(inv) & " x " & ph.ToString(inv) & " mm")
            sb.AppendLine("PlotType: " & cfg.PlotType.ToString())
            sb.AppendLine("Rotation: " & cfg.PlotRotation.ToString())
            sb.AppendLine("StyleSheet: " & cfg.StyleSheet)
            sb.AppendLine("PlotHidden: " & cfg.PlotHidden.ToString())
            Dim db As Database = doc.Database
            Dim ents As New List(Of String)
            Dim minX = Double.MaxValue, minY = Double.MaxValue, maxX = Double.MinValue, maxY = Double.MinValue
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim spaceId As ObjectId = LayoutSpace(tr, db, layoutName)
                Dim space = CType(tr.GetObject(spaceId, OpenMode.ForRead), BlockTableRecord)
                For Each id As ObjectId In space
                    Dim e = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If e Is Nothing OrElse e.IsErased Then Continue For
                    Dim lay = If(e.LayerId.IsNull, Nothing, CType(tr.GetObject(e.LayerId, OpenMode.ForRead), LayerTableRecord)) ' not plotted: layers not plottable, off or frozen
                    If lay IsNot Nothing AndAlso (Not lay.IsPlottable OrElse lay.IsOff OrElse lay.IsFrozen) Then Continue For
                    Dim ext As Extents3d
                    If Not e.TryGetExtents(ext) Then Continue For
                    If cfg.PlotType = AcPlotType.acWindow AndAlso cfg.pWindow IsNot Nothing Then
                        Dim w = cfg.pWindow
                        If ext.MaxPoint.X < w(0) OrElse ext.MinPoint.X > w(2) OrElse ext.MaxPoint.Y < w(1) OrElse ext.MinPoint.Y > w(3) Then Continue For
                    End If
                    minX = Math.Min(minX, ext.MinPoint.X) : minY = Math.Min(minY, ext.MinPoint.Y)
                    maxX = Math.Max(maxX, ext.MaxPoint.X) : maxY = Math.Max(maxY, ext.MaxPoint.Y)
                    ents.Add(String.Format(inv, "{0} {1} layer={2} extents=({3:0.###},{4:0.###})-({5:0.###},{6:0.###})",
                                           id.Handle.ToString(), id.ObjectClass.DxfName, e.Layer, ext.MinPoint.X, ext.MinPoint.Y, ext.MaxPoint.X, ext.MaxPoint.Y))
                Next
                tr.Commit()
            End Using
            ' plotted area and scale
            Dim ax0, ay0, ax1, ay1 As Double
            If cfg.PlotType = AcPlotType.acWindow AndAlso cfg.pWindow IsNot Nothing Then
                ax0 = cfg.pWindow(0) : ay0 = cfg.pWindow(1) : ax1 = cfg.pWindow(2) : ay1 = cfg.pWindow(3)
            ElseIf ents.Count > 0 Then
                ax0 = minX : ay0 = minY : ax1 = maxX : ay1 = maxY
            End If
            sb.AppendLine(String.Format(inv, "Area: ({0:0.###},{1:0.###})-({2:0.###},{3:0.###})", ax0, ay0, ax1, ay1))
            Dim rot As Boolean = cfg.PlotRotation = AcPlotRotation.ac90degrees OrElse cfg.PlotRotation = AcPlotRotation.ac270degrees
            Dim aw As Double = If(rot, ay1 - ay0, ax1 - ax0), ah As Double = If(rot, ax1 - ax0, ay1 - ay0)
            If cfg.StandardScale = AcPlotScale.acScaleToFit AndAlso aw > 0 AndAlso ah > 0 AndAlso pw > 0 AndAlso ph > 0 Then
                sb.AppendLine(String.Format(inv, "Scale: 1 mm = {0:0.######} units (fit)", Math.Max(aw / pw, ah / ph)))
            Else
                sb.AppendLine("Scale: " & cfg.StandardScale.ToString())
            End If
            sb.AppendLine("Entities: " & ents.Count)
            For Each l In ents : sb.AppendLine(l) : Next
            Try
                Dim dir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(plotFile))
                If Not IO.Directory.Exists(dir) Then Throw New IO.DirectoryNotFoundException(dir)
                IO.File.WriteAllText(plotFile, sb.ToString())
                AcadHost.HostSession.WriteOut("Plot written to " & plotFile & vbLf)
                Return True
            Catch ex As System.Exception
                If Not QuietErrorMode Then AcadHost.HostSession.WriteOut("Plot failed: " & ex.Message & vbLf)
                Return False
            End Try
        End Function

        ''' <summary>File extension a plot device writes: PDF, TIFF, PNG, JPEG devices by their name, else .plt.</summary>
        Private Shared Function DeviceExtension(device As String) As String
            Dim d As String = If(device, "").ToUpperInvariant()
            If d.Contains("PDF") Then Return ".pdf"
            If d.Contains("TIF") Then Return ".tif"
            If d.Contains("PNG") Then Return ".png"
            If d.Contains("JPG") OrElse d.Contains("JPEG") Then Return ".jpg"
            Return ".plt"
        End Function

        ''' <summary>Block table record holding the entities of a layout (model space for "Model").</summary>
        Private Shared Function LayoutSpace(tr As Transaction, db As Database, layoutName As String) As ObjectId
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            If String.Equals(layoutName, "Model", StringComparison.OrdinalIgnoreCase) Then Return bt(BlockTableRecord.ModelSpace)
            Dim dict = CType(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            For Each entry As DBDictionaryEntry In dict
                If String.Equals(entry.Key, layoutName, StringComparison.OrdinalIgnoreCase) Then
                    Return CType(tr.GetObject(entry.Value, OpenMode.ForRead), Layout).BlockTableRecordId
                End If
            Next
            Return bt(BlockTableRecord.ModelSpace)
        End Function
    End Class

    Public Class AcadPlot
        Inherits IAcadPlot
        Friend Sub New(owner As IAcadDocument)
            MyBase.New(owner)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    Public Enum AcRegenType
        acActiveViewport = 0
        acAllViewports = 1
    End Enum

    Public Enum AcPlotType
        acDisplay = 0
        acExtents = 1
        acLimits = 2
        acView = 3
        acWindow = 4
        acLayout = 5
    End Enum

    Public Enum AcPlotRotation
        ac0degrees = 0
        ac90degrees = 1
        ac180degrees = 2
        ac270degrees = 3
    End Enum

    Public Enum AcPlotScale
        acScaleToFit = 0
        ac1_1 = 16
    End Enum

    ''' <summary>Layer table of a document.</summary>
    Public Class IAcadLayers
        Private ReadOnly pDb As Database
        Friend Sub New(db As Database)
            pDb = db
        End Sub

        ''' <summary>The layer of that name; an error if the drawing has none.</summary>
        Public Function Item(name As Object) As AcadLayer
            ' The host's Layers.Item takes an integer index as well as a name and reports a
            ' missing key as a COM error; this stub always turns the argument into a name string
            ' and throws an ArgumentException when the layer is missing.
            Using tr As Transaction = pDb.TransactionManager.StartTransaction()
                Dim lt = CType(tr.GetObject(pDb.LayerTableId, OpenMode.ForRead), LayerTable)
                Dim found As Boolean = lt.Has(CStr(name))
                tr.Commit()
                If Not found Then Throw New ArgumentException("Key not found: " & CStr(name))
            End Using
            Return New AcadLayer(CStr(name))
        End Function
    End Class

    Public Class AcadLayers
        Inherits IAcadLayers
        Friend Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class AcadLayer
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>Named plot settings: device, paper, plot area, rotation, scale, style sheet.</summary>
    Public Class IAcadPlotConfiguration
        Public ReadOnly Property Name As String
        Public Property ConfigName As String = "DWG to PDF.pc3"
        Public Property CanonicalMediaName As String = "ISO_full_bleed_A4_(297.00_x_210.00_MM)"
        Public Property PlotType As AcPlotType = AcPlotType.acLayout
        Public Property PlotRotation As AcPlotRotation = AcPlotRotation.ac0degrees
        Public Property StandardScale As AcPlotScale = AcPlotScale.acScaleToFit
        Public Property StyleSheet As String = ""
        Public Property PlotHidden As Boolean
        Friend pWindow() As Double

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Paper sizes of the PDF devices: ISO A4..A0 (both orientations) and full-bleed variants.</summary>
        Public Function GetCanonicalMediaNames() As String()
            ' The host lists the paper sizes of the configured plot device; this stub returns the
            ' same fixed ISO A0 to A4 list whatever ConfigName holds.
            Dim res As New List(Of String)
            For Each s In New Integer()() {New Integer() {841, 1189}, New Integer() {594, 841}, New Integer() {420, 594}, New Integer() {297, 420}, New Integer() {210, 297}}
                For Each pre In New String() {"ISO_", "ISO_full_bleed_"}
                    Dim nm As String = "A" & (4 - Array.IndexOf(New Integer() {210, 297, 420, 594, 841}, s(0)))
                    res.Add(String.Format(CultureInfo.InvariantCulture, "{0}{1}_({2:0.00}_x_{3:0.00}_MM)", pre, nm, s(0), s(1)))
                    res.Add(String.Format(CultureInfo.InvariantCulture, "{0}{1}_({2:0.00}_x_{3:0.00}_MM)", pre, nm, s(1), s(0)))
                Next
            Next
            Return res.ToArray()
        End Function

        ''' <summary>Display name: "ISO_full_bleed_A4_(297.00_x_210.00_MM)" gives "ISO full bleed A4 (297.00 x 210.00 mm)".</summary>
        Public Function GetLocaleMediaName(name As String) As String
            ' The host looks the display name up in the device's media list; this stub only
            ' rewrites the given string, so it returns a result even for a name the device does
            ' not have.
            Return name.Replace("_MM)", "_mm)").Replace("_", " ")
        End Function

        ''' <summary>Re-reads the device's paper list: a media name the device lacks falls back to its first size.</summary>
        Public Sub RefreshPlotDeviceInfo()
            Dim names = GetCanonicalMediaNames()
            If Not names.Contains(CanonicalMediaName) Then CanonicalMediaName = names(0)
        End Sub

        Public Sub SetWindowToPlot(lowerLeft As Object, upperRight As Object)
            Dim ll() As Double = CType(lowerLeft, Double()), ur() As Double = CType(upperRight, Double())
            pWindow = New Double() {Math.Min(ll(0), ur(0)), Math.Min(ll(1), ur(1)), Math.Max(ll(0), ur(0)), Math.Max(ll(1), ur(1))}
        End Sub

        ''' <summary>Paper width and height in mm, read from the media name "..._(W_x_H_MM)".</summary>
        Public Sub GetPaperSize(ByRef width As Double, ByRef height As Double)
            Dim m = Text.RegularExpressions.Regex.Match(If(CanonicalMediaName, ""), "\(([\d.]+)_x_([\d.]+)_(MM|Inches)\)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then
                width = 0 : height = 0
                Return
            End If
            Dim f As Double = If(m.Groups(3).Value.ToUpperInvariant() = "MM", 1.0, 25.4)
            width = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture) * f
            height = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture) * f
        End Sub

        Protected Sub CopySettings(src As IAcadPlotConfiguration)
            ConfigName = src.ConfigName
            CanonicalMediaName = src.CanonicalMediaName
            PlotType = src.PlotType
            PlotRotation = src.PlotRotation
            StandardScale = src.StandardScale
            StyleSheet = src.StyleSheet
            PlotHidden = src.PlotHidden
            pWindow = If(src.pWindow Is Nothing, Nothing, CType(src.pWindow.Clone(), Double()))
        End Sub
    End Class

    Public Class AcadPlotConfiguration
        Inherits IAcadPlotConfiguration
        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class IAcadPlotConfigurations
        Private ReadOnly pItems As New List(Of AcadPlotConfiguration)

        ''' <summary>The named configuration; an error if there is none.</summary>
        Public Function Item(index As Object) As AcadPlotConfiguration
            If TypeOf index Is String Then
                Dim c = pItems.FirstOrDefault(Function(p) String.Equals(p.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("Key not found: " & CStr(index))
                Return c
            End If
            Return pItems(CInt(index))
        End Function

        Public Function Add(name As String, modelType As Object) As AcadPlotConfiguration
            ' modelType is ignored in this stub; in the host it decides whether the new
            ' configuration applies to model space only or to all layouts.
            Dim c = pItems.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            If c IsNot Nothing Then Return c
            c = New AcadPlotConfiguration(name)
            pItems.Add(c)
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pItems.Count
            End Get
        End Property
    End Class

    Public Class AcadPlotConfigurations
        Inherits IAcadPlotConfigurations
    End Class

    ''' <summary>A layout: its plot settings can be copied from a named configuration.</summary>
    Public Class IAcadLayout
        Inherits IAcadPlotConfiguration
        Friend Sub New(name As String)
            MyBase.New(name)
            If String.Equals(name, "Model", StringComparison.OrdinalIgnoreCase) Then PlotType = AcPlotType.acExtents
        End Sub
        Public Sub CopyFrom(plotConfig As IAcadPlotConfiguration)
            CopySettings(plotConfig)
        End Sub
    End Class

    Public Class AcadLayout
        Inherits IAcadLayout
        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class AcadModelSpace
        Private ReadOnly pOwner As Autodesk.AutoCAD.Interop.IAcadDocument
        Friend Sub New(owner As Autodesk.AutoCAD.Interop.IAcadDocument)
            pOwner = owner
        End Sub
        Public ReadOnly Property Layout As AcadLayout
            Get
                Return pOwner.LayoutConfig("Model")
            End Get
        End Property
    End Class

    Public Class IAcadViewport
        ''' <summary>View target point (x, y, z).</summary>
        Public Property Target As Double() = New Double() {0, 0, 0}
    End Class

    Public Class AcadViewport
        Inherits IAcadViewport
    End Class

    ''' <summary>COM view of a drawing entity.</summary>
    Public Class AcadEntity
        Friend ReadOnly pObj As DBObject
        Friend Sub New(obj As DBObject)
            pObj = obj
        End Sub

        ''' <summary>The COM object for a database object: IAcadPolyline for 2D polylines, AcadCircle for circles.</summary>
        Friend Shared Function Wrap(obj As DBObject) As AcadEntity
            If TypeOf obj Is Polyline2d Then Return New IAcadPolyline(obj)
            If TypeOf obj Is Circle Then Return New AcadCircle(obj)
            Return New AcadEntity(obj)
        End Function

        Public ReadOnly Property Layer As String
            Get
                Return CType(pObj, Entity).Layer
            End Get
        End Property

        ''' <summary>Lower-left and upper-right corners (x, y, z arrays) of the entity's extents.</summary>
        Public Sub GetBoundingBox(ByRef minPoint As Object, ByRef maxPoint As Object)
            Dim ext As Extents3d = CType(pObj, Entity).GeometricExtents
            minPoint = New Double() {ext.MinPoint.X, ext.MinPoint.Y, ext.MinPoint.Z}
            maxPoint = New Double() {ext.MaxPoint.X, ext.MaxPoint.Y, ext.MaxPoint.Z}
        End Sub

        ''' <summary>Sets the XData of the application named first; an application name alone removes its XData.</summary>
        Public Sub SetXData(xDataType As Object, xDataValue As Object)
            Dim types() As Short = CType(xDataType, Short())
            Dim vals() As Object = CType(xDataValue, Object())
            Dim tvs As New List(Of TypedValue)
            For i As Integer = 0 To types.Length - 1
                tvs.Add(New TypedValue(types(i), vals(i)))
            Next
            pObj.XData = New ResultBuffer(tvs.ToArray())
        End Sub
    End Class

    Public Class AcadCircle
        Inherits AcadEntity
        Friend Sub New(obj As DBObject)
            MyBase.New(obj)
        End Sub
    End Class

    ''' <summary>COM view of an old-style 2D polyline.</summary>
    Public Class IAcadPolyline
        Inherits AcadEntity
        Friend Sub New(obj As DBObject)
            MyBase.New(obj)
        End Sub

        ''' <summary>Vertices (x, y, z) with the bulge of the segment starting at each.</summary>
        Private Function Vertices() As List(Of KeyValuePair(Of Autodesk.AutoCAD.Geometry.Point3d, Double))
            Dim pl = CType(pObj, Polyline2d)
            Dim segs = pl.Segs()
            Dim res = segs.Select(Function(sg) New KeyValuePair(Of Autodesk.AutoCAD.Geometry.Point3d, Double)(sg.P0, sg.B)).ToList()
            If segs.Count > 0 AndAlso Not pl.Closed Then res.Add(New KeyValuePair(Of Autodesk.AutoCAD.Geometry.Point3d, Double)(segs(segs.Count - 1).P1, 0))
            If segs.Count = 1 AndAlso segs(0).P0 = segs(0).P1 AndAlso Not pl.Closed Then res.RemoveAt(1)
            Return res
        End Function

        ''' <summary>Vertex coordinates as a flat x,y,z array.</summary>
        Public ReadOnly Property Coordinates As Double()
            Get
                Return Vertices().SelectMany(Function(v) New Double() {v.Key.X, v.Key.Y, v.Key.Z}).ToArray()
            End Get
        End Property

        Public Function GetBulge(index As Integer) As Double
            Return Vertices()(index).Value
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return CType(pObj, Polyline2d).Closed
            End Get
        End Property
    End Class

End Namespace
