' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.EditorInput.Editor (command-line prompts, selection, messages). Not the real product.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' The command line of one document. Every prompt writes its message, takes the next typed line from
    ''' the host session and echoes it: "" is Enter, "ESC" (or no input left) cancels.
    ''' </summary>
    Partial Public NotInheritable Class Editor
        Private ReadOnly pDoc As Document
        Friend ReadOnly pImplied As New List(Of ObjectId)
        Private pUcs As Matrix3d = Matrix3d.Identity

        ''' <summary>
        ''' In this stub SelectionAdded and SelectionRemoved are raised only from
        ''' SetImpliedSelection, never during a GetSelection prompt, unlike AutoCAD, where
        ''' SelectionAdded fires while objects are being selected.
        ''' </summary>
        Public Event SelectionAdded As SelectionAddedEventHandler
        Public Event SelectionRemoved As SelectionRemovedEventHandler
        Public Event EnteringQuiescentState As EventHandler

        Friend Sub New(doc As Document)
            pDoc = doc
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return pDoc
            End Get
        End Property

        ''' <summary>True when no command runs in the document.</summary>
        Public ReadOnly Property IsQuiescent As Boolean
            Get
                Return pDoc.pCommandStack.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' The stored matrix has no effect on the prompts here, because typed points are read and
        ''' returned in world coordinates, unlike AutoCAD, which interprets typed coordinates in the
        ''' current UCS.
        ''' </summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d
            Get
                Return pUcs
            End Get
            Set(value As Matrix3d)
                pUcs = value
            End Set
        End Property

        Public Sub WriteMessage(message As String, ParamArray parameter() As Object)
            Dim text As String = If(parameter IsNot Nothing AndAlso parameter.Length > 0, String.Format(message, parameter), message)
            AcadHost.HostSession.WriteOut(text)
        End Sub

#Region "input"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Next answer for a prompt; Nothing when cancelled.</summary>
        Private Function Ask(message As String) As String
            Return AcadHost.HostSession.Ask(message)
        End Function

        Friend Shared Function TryParseDouble(s As String, ByRef v As Double) As Boolean
            Return Double.TryParse(s.Trim(), NumberStyles.Float, Inv, v)
        End Function

        ''' <summary>"x,y[,z]", "@dx,dy[,dz]" (relative to LASTPOINT) or "@dist&lt;angle" (degrees).</summary>
        Friend Shared Function TryParsePoint(s As String, ByRef p As Point3d) As Boolean
            Dim t As String = s.Trim()
            Dim rel As Boolean = t.StartsWith("@")
            If rel Then t = t.Substring(1)
            Dim basePt As Point3d = If(rel, CType(AcadHost.SystemVariables.GetValue("LASTPOINT"), Point3d), Point3d.Origin)
            ' Polar input is accepted only with a leading "@". An absolute entry such as "10<45"
            ' fails as a point here, unlike AutoCAD, which also accepts absolute polar
            ' coordinates.
            If rel AndAlso t.Contains("<") Then
                Dim pr() As String = t.Split("<"c)
                Dim d, a As Double
                If pr.Length <> 2 OrElse Not TryParseDouble(pr(0), d) OrElse Not TryParseDouble(pr(1), a) Then Return False
                a = a * Math.PI / 180.0
                p = New Point3d(basePt.X + d * Math.Cos(a), basePt.Y + d * Math.Sin(a), basePt.Z)
                Return True
            End If
            Dim parts() As String = t.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim x, y, z As Double
            If Not TryParseDouble(parts(0), x) OrElse Not TryParseDouble(parts(1), y) Then Return False
            If parts.Length = 3 AndAlso Not TryParseDouble(parts(2), z) Then Return False
            p = New Point3d(basePt.X + x, basePt.Y + y, basePt.Z + z)
            Return True
        End Function

        Private Shared Sub SetLastPoint(p As Point3d)
            AcadHost.SystemVariables.SetValue("LASTPOINT", p)
        End Sub
#End Region

#Region "prompts"
        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim msg As String = options.FullMessage(If(options.UseDefaultValue AndAlso Not String.IsNullOrEmpty(options.DefaultValue), options.DefaultValue, Nothing))
            Dim a As String = Ask(msg)
            If a Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            If Not options.AllowSpaces AndAlso a.Contains(" ") Then a = a.Substring(0, a.IndexOf(" "c))
            If a.Length = 0 AndAlso options.UseDefaultValue Then Return New PromptResult(PromptStatus.OK, options.DefaultValue)
            Dim kw As String = If(a.Length > 0, options.Keywords.Match(a), Nothing)
            If kw IsNot Nothing Then Return New PromptResult(PromptStatus.Keyword, kw)
            Return New PromptResult(PromptStatus.OK, a)
        End Function

        Public Function GetKeywords(message As String, ParamArray globalKeywords() As String) As PromptResult
            Dim o As New PromptKeywordOptions(message)
            For Each k In globalKeywords : o.Keywords.Add(k) : Next
            Return GetKeywords(o)
        End Function

        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Do
                Dim a As String = Ask(options.FullMessage())
                If a Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
                If a.Trim().Length = 0 Then
                    If Not String.IsNullOrEmpty(options.Keywords.Default) Then Return New PromptResult(PromptStatus.OK, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                Else
                    Dim kw As String = options.Keywords.Match(a)
                    If kw IsNot Nothing Then Return New PromptResult(PromptStatus.OK, kw)
                    If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, a.Trim())
                End If
                WriteMessage("Invalid option keyword." & vbLf)
            Loop
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim a As String = Ask(options.FullMessage())
                If a Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, "", Point3d.Origin)
                If a.Trim().Length = 0 Then
                    If options.AllowNone Then Return New PromptPointResult(PromptStatus.None, "", Point3d.Origin)
                Else
                    Dim p As Point3d
                    If TryParsePoint(a, p) Then
                        SetLastPoint(p)
                        Return New PromptPointResult(PromptStatus.OK, "", p)
                    End If
                    Dim kw As String = options.Keywords.Match(a)
                    If kw IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword, kw, Point3d.Origin)
                    If options.AllowArbitraryInput Then Return New PromptPointResult(PromptStatus.Keyword, a.Trim(), Point3d.Origin)
                End If
                WriteMessage("Point or option keyword required." & vbLf)
            Loop
        End Function

        Public Function GetCorner(message As String, basePoint As Point3d) As PromptPointResult
            Return GetCorner(New PromptCornerOptions(message, basePoint))
        End Function

        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Dim o As New PromptPointOptions(options.Message) With {.AllowNone = options.AllowNone, .BasePoint = options.BasePoint, .UseBasePoint = True}
            Return GetPoint(o)
        End Function

        Public Function GetDouble(message As String) As PromptDoubleResult
            Return GetDouble(New PromptDoubleOptions(message))
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Return AskNumber(options, options.DefaultValue, options.DefaultValue.ToString(Inv), "Requires numeric value.",
                             Function(a)
                                 Dim v As Double
                                 Return If(TryParseDouble(a, v), New PromptDoubleResult(PromptStatus.OK, "", v), Nothing)
                             End Function)
        End Function

        Public Function GetInteger(message As String) As PromptIntegerResult
            Return GetInteger(New PromptIntegerOptions(message))
        End Function

        Public Function GetInteger(options As PromptIntegerOptions) As PromptIntegerResult
            Dim r As PromptDoubleResult = AskNumber(options, options.DefaultValue, options.DefaultValue.ToString(Inv), "Requires an integer value.",
                                                    Function(a)
                                                        Dim v As Integer
                                                        Return If(Integer.TryParse(a.Trim(), NumberStyles.Integer, Inv, v), New PromptDoubleResult(PromptStatus.OK, "", v), Nothing)
                                                    End Function)
            Return New PromptIntegerResult(r.Status, r.StringResult, CInt(r.Value))
        End Function

        Public Function GetDistance(message As String) As PromptDoubleResult
            Return GetDistance(New PromptDistanceOptions(message))
        End Function

        ''' <summary>A number, or a point: its distance from the base point (or from a second point asked for).</summary>
        Public Function GetDistance(options As PromptDistanceOptions) As PromptDoubleResult
            Return AskNumber(options, options.DefaultValue, options.DefaultValue.ToString(Inv), "Requires numeric distance or two points.",
                             Function(a) ReadDistance(a, options))
        End Function

        ''' <summary>A typed distance: a number, or a point measured from the base point (or from a second point asked for);
        ''' Nothing when the text is neither, a non-OK result when the second point is not given.</summary>
        Private Function ReadDistance(a As String, options As PromptDistanceOptions) As PromptDoubleResult
            Dim v As Double
            Dim p As Point3d
            If TryParseDouble(a, v) Then Return New PromptDoubleResult(PromptStatus.OK, "", v)
            If Not TryParsePoint(a, p) Then Return Nothing
            Dim b As Point3d = options.BasePoint
            If Not options.UseBasePoint Then
                SetLastPoint(p)
                Dim second As PromptPointResult = GetPoint(New PromptPointOptions("Specify second point: "))
                If second.Status <> PromptStatus.OK Then Return New PromptDoubleResult(second.Status, "", 0)
                b = p : p = second.Value
            End If
            Return New PromptDoubleResult(PromptStatus.OK, "", p.DistanceTo(b))
        End Function

        ''' <summary>The asking loop shared by GetDouble, GetInteger and GetDistance: an empty answer gives the default (or none),
        ''' read turns the text into a value (Nothing: not a number; a non-OK result is handed back as it is), the value must keep
        ''' the options' zero/negative limits; other text may be a keyword or, if allowed, arbitrary input. Asks again otherwise.</summary>
        Private Function AskNumber(options As PromptNumericalOptions, defaultValue As Double, defaultText As String, notNumber As String,
                                   read As Func(Of String, PromptDoubleResult)) As PromptDoubleResult
            Dim msg As String = options.FullMessage(If(options.UseDefaultValue, defaultText, Nothing))
            Do
                Dim a As String = Ask(msg)
                If a Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                If a.Trim().Length = 0 Then
                    If options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, "", defaultValue)
                    If options.AllowNone Then Return New PromptDoubleResult(PromptStatus.None, "", 0)
                    WriteMessage(notNumber & vbLf)
                    Continue Do
                End If
                Dim r As PromptDoubleResult = read(a)
                If r Is Nothing Then
                    Dim kw As String = options.Keywords.Match(a)
                    If kw IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, kw, 0)
                    If options.AllowArbitraryInput Then Return New PromptDoubleResult(PromptStatus.Keyword, a.Trim(), 0)
                    WriteMessage(notNumber & vbLf)
                ElseIf r.Status = PromptStatus.OK AndAlso Not options.AllowZero AndAlso r.Value = 0 Then
                    WriteMessage("Value must be nonzero." & vbLf)
                ElseIf r.Status = PromptStatus.OK AndAlso Not options.AllowNegative AndAlso r.Value < 0 Then
                    WriteMessage("Value must be positive." & vbLf)
                Else
                    Return r
                End If
            Loop
        End Function

        Public Function GetAngle(message As String) As PromptDoubleResult
            Return GetAngle(New PromptAngleOptions(message))
        End Function

        ''' <summary>An angle in degrees (counter-clockwise from east), or a point giving the direction from the base point; the result is in radians.</summary>
        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Do
                ' Typed angles are always degrees counter-clockwise from east here, ignoring
                ' ANGBASE, ANGDIR and AUNITS, which AutoCAD applies to typed angles.
                Dim a As String = Ask(options.FullMessage(If(options.UseDefaultValue, (options.DefaultValue * 180 / Math.PI).ToString(Inv), Nothing)))
                If a Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                Dim v As Double
                Dim p As Point3d
                If a.Trim().Length = 0 Then
                    If options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, "", options.DefaultValue)
                    If options.AllowNone Then Return New PromptDoubleResult(PromptStatus.None, "", 0)
                ElseIf TryParseDouble(a, v) Then
                    v = v * Math.PI / 180.0
                    If options.AllowZero OrElse v <> 0 Then Return New PromptDoubleResult(PromptStatus.OK, "", v)
                ElseIf options.UseBasePoint AndAlso TryParsePoint(a, p) Then
                    Return New PromptDoubleResult(PromptStatus.OK, "", Math.Atan2(p.Y - options.BasePoint.Y, p.X - options.BasePoint.X))
                Else
                    Dim kw As String = options.Keywords.Match(a)
                    If kw IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, kw, 0)
                End If
                WriteMessage("Requires valid numeric angle or second point." & vbLf)
            Loop
        End Function
#End Region

#Region "selection"
        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>
        ''' One typed line selects: handles (separated by spaces or commas), "ALL", "W x1,y1 x2,y2" (window),
        ''' "C x1,y1 x2,y2" (crossing), "L" (last), "P" (previous). Objects the filter rejects are left out.
        ''' </summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim msg As String = If(String.IsNullOrEmpty(options.Message), options.MessageForAdding, options.FullMessage())
            Dim a As String = Ask(msg)
            If a Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim ids As List(Of ObjectId) = SelectionEngine.FromInput(pDoc.Database, a, filter, Me)
            If ids Is Nothing Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return Finish(ids)
        End Function

        Friend pPrevious As New List(Of ObjectId)

        Private Function Finish(ids As List(Of ObjectId)) As PromptSelectionResult
            If ids.Count = 0 Then
                WriteMessage("0 found" & vbLf)
                Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            End If
            WriteMessage(ids.Count & " found" & vbLf)
            pPrevious = ids
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Private Function Quiet(ids As List(Of ObjectId)) As PromptSelectionResult
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            pPrevious = ids
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Quiet(SelectionEngine.Collect(pDoc.Database, filter, Nothing, 0))
        End Function

        Public Function SelectWindow(pt1 As Point3d, pt2 As Point3d) As PromptSelectionResult
            Return SelectWindow(pt1, pt2, Nothing)
        End Function

        Public Function SelectWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return Quiet(SelectionEngine.Collect(pDoc.Database, filter, SelectionEngine.Rect(pt1, pt2), 1))
        End Function

        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d) As PromptSelectionResult
            Return SelectCrossingWindow(pt1, pt2, Nothing)
        End Function

        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return Quiet(SelectionEngine.Collect(pDoc.Database, filter, SelectionEngine.Rect(pt1, pt2), 2))
        End Function

        Public Function SelectWindowPolygon(polygon As Point3dCollection) As PromptSelectionResult
            Return SelectWindowPolygon(polygon, Nothing)
        End Function

        Public Function SelectWindowPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Return Quiet(SelectionEngine.Collect(pDoc.Database, filter, SelectionEngine.Poly(polygon), 1))
        End Function

        Public Function SelectCrossingPolygon(polygon As Point3dCollection) As PromptSelectionResult
            Return SelectCrossingPolygon(polygon, Nothing)
        End Function

        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Return Quiet(SelectionEngine.Collect(pDoc.Database, filter, SelectionEngine.Poly(polygon), 2))
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        ''' <summary>A handle, or a point "x,y" picking the nearest entity.</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim a As String = Ask(options.FullMessage())
                If a Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, "", ObjectId.Null, Point3d.Origin)
                If a.Trim().Length = 0 Then
                    Return New PromptEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), "", ObjectId.Null, Point3d.Origin)
                End If
                Dim picked As Point3d
                Dim id As ObjectId = SelectionEngine.Pick(pDoc.Database, a, picked)
                If id.IsNull Then
                    Dim kw As String = options.Keywords.Match(a)
                    If kw IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword, kw, ObjectId.Null, Point3d.Origin)
                    WriteMessage("Nothing selected." & vbLf)
                ElseIf Not options.Allows(SelectionEngine.TypeOfId(id)) Then
                    WriteMessage(options.pRejectMessage & vbLf)
                Else
                    SetLastPoint(picked)
                    Return New PromptEntityResult(PromptStatus.OK, "", id, picked)
                End If
            Loop
        End Function

        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return GetNestedEntity(New PromptNestedEntityOptions(message))
        End Function

        ''' <summary>Like GetEntity; a picked block reference is entered and the nearest entity of its definition returned.</summary>
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Dim a As String
            If options.UseNonInteractivePickPoint Then
                Dim p As Point3d = options.NonInteractivePickPoint
                a = p.X.ToString(Inv) & "," & p.Y.ToString(Inv) & "," & p.Z.ToString(Inv)
            Else
                a = Ask(options.FullMessage())
            End If
            If a Is Nothing Then Return New PromptNestedEntityResult(PromptStatus.Cancel, "", ObjectId.Null, Point3d.Origin, Matrix3d.Identity)
            If a.Trim().Length = 0 Then Return New PromptNestedEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), "", ObjectId.Null, Point3d.Origin, Matrix3d.Identity)
            Dim picked As Point3d
            Dim id As ObjectId = SelectionEngine.Pick(pDoc.Database, a, picked)
            If id.IsNull Then
                Dim kw As String = options.Keywords.Match(a)
                If kw IsNot Nothing Then Return New PromptNestedEntityResult(PromptStatus.Keyword, kw, ObjectId.Null, Point3d.Origin, Matrix3d.Identity)
                Return New PromptNestedEntityResult(PromptStatus.Error, "", ObjectId.Null, Point3d.Origin, Matrix3d.Identity)
            End If
            Dim xf As Matrix3d = Matrix3d.Identity
            Dim inner As ObjectId = SelectionEngine.PickNested(pDoc.Database, id, picked, xf)
            If inner.IsNull Then Return New PromptNestedEntityResult(PromptStatus.OK, "", id, picked, Matrix3d.Identity)
            Return New PromptNestedEntityResult(PromptStatus.OK, "", inner, picked, xf)
        End Function

        ''' <summary>The pick-first set (objects selected while no command ran).</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Dim ids = pImplied.Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList()
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Sub SetImpliedSelection(selectedObjects() As ObjectId)
            Dim newIds As List(Of ObjectId) = If(selectedObjects, New ObjectId() {}).Distinct().ToList()
            Dim removed = pImplied.Where(Function(i) Not newIds.Contains(i)).ToList()
            Dim added = newIds.Where(Function(i) Not pImplied.Contains(i)).ToList()
            pImplied.Clear()
            pImplied.AddRange(newIds)
            If removed.Count > 0 Then RaiseEvent SelectionRemoved(Me, New SelectionRemovedEventArgs(New SelectionSet(removed), New SelectionSet(newIds)))
            If added.Count > 0 Then RaiseEvent SelectionAdded(Me, New SelectionAddedEventArgs(New SelectionSet(added), New SelectionSet(newIds)))
        End Sub

        Public Sub SetImpliedSelection(selectionSet As SelectionSet)
            SetImpliedSelection(If(selectionSet Is Nothing, New ObjectId() {}, selectionSet.GetObjectIds()))
        End Sub

        Friend Sub OnEnteringQuiescentState()
            RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub
#End Region

#Region "display"
        ''' <summary>Shows the command prompt again ("Command: ").</summary>
        Public Sub PostCommandPrompt()
            AcadHost.HostSession.WriteOut(If(AcadHost.HostSession.AtLineStart, "", vbLf) & "Command: ")
        End Sub


        ''' <summary>Lets the windows (palettes, dialogs) process their pending messages.</summary>
        Public Sub UpdateScreen()
            AcadHost.HostSession.PumpEvents()
        End Sub

        ''' <summary>Regenerates the display: the windows repaint.</summary>
        Public Sub Regen()
            ' Regen only pumps pending window messages, the same as UpdateScreen. Nothing in the
            ' drawing is regenerated, unlike AutoCAD's Regen.
            AcadHost.HostSession.PumpEvents()
        End Sub

        ''' <summary>Screen pixel of a world point in the drawing window (view centre VIEWCTR, view height VIEWSIZE).</summary>
        Public Function PointToScreen(pt As Point3d, viewportNumber As Integer) As System.Drawing.Point
            ' viewportNumber is ignored, so the mapping always uses the document window and the
            ' VIEWCTR/VIEWSIZE of the document, unlike AutoCAD, where the number selects the
            ' viewport.
            Dim w As Autodesk.AutoCAD.Windows.Window = pDoc.Window
            Dim ctr As Point3d = CType(AcadHost.SystemVariables.GetValue("VIEWCTR", pDoc), Point3d)
            Dim scale As Double = w.Size.Height / CDbl(AcadHost.SystemVariables.GetValue("VIEWSIZE", pDoc))
            Return New System.Drawing.Point(CInt(Math.Round(w.Location.X + w.Size.Width / 2.0 + (pt.X - ctr.X) * scale)),
                                            CInt(Math.Round(w.Location.Y + w.Size.Height / 2.0 - (pt.Y - ctr.Y) * scale)))
        End Function

        ''' <summary>World point (z = 0) of a screen pixel in the drawing window; inverse of PointToScreen.</summary>
        Public Function PointToWorld(pt As System.Drawing.Point, viewportNumber As Integer) As Point3d
            ' viewportNumber is ignored here too, and the result always lies on z = 0.
            Dim w As Autodesk.AutoCAD.Windows.Window = pDoc.Window
            Dim ctr As Point3d = CType(AcadHost.SystemVariables.GetValue("VIEWCTR", pDoc), Point3d)
            Dim scale As Double = w.Size.Height / CDbl(AcadHost.SystemVariables.GetValue("VIEWSIZE", pDoc))
            Return New Point3d(ctr.X + (pt.X - w.Location.X - w.Size.Width / 2.0) / scale,
                               ctr.Y - (pt.Y - w.Location.Y - w.Size.Height / 2.0) / scale, 0)
        End Function
#End Region
    End Class

End Namespace
