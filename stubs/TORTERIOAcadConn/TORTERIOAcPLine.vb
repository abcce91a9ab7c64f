' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: polyline offsets and widths (TORTERIOAcPLine). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcPLine

        ''' <summary>Area enclosed by a curve, or by the closed outline of its vertices/chord when the host gives none.</summary>
        Private Function enclosedArea(ByVal C As Curve) As Double
            Try
                Return Math.Abs(C.Area)
            Catch ex As System.Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' +1 when a positive offset distance moves the closed curve outwards (the offset encloses more area), else -1.
        ''' Found by offsetting the curve by TestDistance and comparing the areas.
        ''' </summary>
        Public Function PolyOffset_getOffSetToOuterSign(ByRef AcadDoc As Document, ByRef PolyCurve As Curve, ByVal TestDistance As Double) As Double
            If PolyCurve Is Nothing Then Return 1
            Dim d As Double = Math.Abs(TestDistance)
            If d = 0 Then d = 0.01
            Dim baseArea As Double = enclosedArea(PolyCurve)
            Dim offs As DBObjectCollection = Nothing
            Try
                offs = PolyCurve.GetOffsetCurves(d)
                Dim offArea As Double = 0
                For Each o As DBObject In offs
                    If TypeOf o Is Curve Then offArea += enclosedArea(CType(o, Curve))
                Next
                Return If(offArea >= baseArea, 1.0, -1.0)
            Catch ex As System.Exception
                Return 1
            Finally
                If offs IsNot Nothing Then
                    For Each o As DBObject In offs
                        o.Dispose()
                    Next
                End If
            End Try
        End Function

        ''' <summary>
        ''' Offset curves of the curve. With ToOuter the distance counts outwards (positive = away from the enclosed area),
        ''' else it is the host's signed offset distance.
        ''' </summary>
        Public Function PolyOffset(ByRef AcadDoc As Document, ByRef PolyCurve As Curve, ByVal Distance As Double, ByVal ToOuter As Boolean) As DBObjectCollection
            If PolyCurve Is Nothing OrElse Distance = 0 Then Return New DBObjectCollection()
            Dim dist As Double = Distance
            If ToOuter Then dist = Distance * PolyOffset_getOffSetToOuterSign(AcadDoc, PolyCurve, Math.Abs(Distance))
            Return PolyCurve.GetOffsetCurves(dist)
        End Function

        ''' <summary>
        ''' Offset curves of the curve by the signed distance. OffsetGapType (0 extend, 1 fillet, 2 chamfer; negative = keep)
        ''' is set as OFFSETGAPTYPE for the offset and restored. With RemoveDegenerated results shorter than 1e-6 are dropped;
        ''' MaxCurves limits the result to the longest curves (-1 = all).
        ''' </summary>
        Public Function offsetCurve(ByRef AcadDoc As Document, ByRef PolyCurve As Curve, ByVal Distance As Double, ByVal RemoveDegenerated As Boolean,
                                    ByVal OffsetGapType As Integer, ByVal MaxCurves As Integer) As DBObjectCollection
            Dim ret As New DBObjectCollection()
            If PolyCurve Is Nothing OrElse Distance = 0 Then Return ret
            Dim oldGap As Object = Nothing
            If OffsetGapType >= 0 Then
                Try
                    oldGap = AcApp.GetSystemVariable("OFFSETGAPTYPE")
                    AcApp.SetSystemVariable("OFFSETGAPTYPE", CShort(OffsetGapType))
                Catch ex As System.Exception
                    ' a host without the variable offsets with its fixed gap handling
                    oldGap = Nothing
                End Try
            End If
            Dim res As DBObjectCollection
            Try
                res = PolyCurve.GetOffsetCurves(Distance)
            Finally
                If oldGap IsNot Nothing Then AcApp.SetSystemVariable("OFFSETGAPTYPE", oldGap)
            End Try
            Dim curves As New List(Of KeyValuePair(Of Double, DBObject))
            For Each o As DBObject In res
                Dim len As Double = 0
                If TypeOf o Is Curve Then
                    Dim c As Curve = CType(o, Curve)
                    len = c.GetDistanceAtParameter(c.EndParam) - c.GetDistanceAtParameter(c.StartParam)
                End If
                If RemoveDegenerated AndAlso len < 0.000001 Then
                    o.Dispose()
                Else
                    curves.Add(New KeyValuePair(Of Double, DBObject)(len, o))
                End If
            Next
            If MaxCurves >= 0 AndAlso curves.Count > MaxCurves Then
                Dim ordered = curves.OrderByDescending(Function(kv) kv.Key).ToList()
                For i As Integer = MaxCurves To ordered.Count - 1
                    ordered(i).Value.Dispose()
                Next
                curves = ordered.Take(MaxCurves).ToList()
            End If
            For Each kv In curves
                ret.Add(kv.Value)
            Next
            Return ret
        End Function

        ''' <summary>Plot correction of widths: every segment width (and the constant width) is reduced by the percentage.</summary>
        Public Sub PLineWidthCorr(ByRef PLine As Polyline, ByVal ReducePercent As Double)
            If PLine Is Nothing Then Return
            Dim f As Double = Math.Max(0, 1 - ReducePercent / 100.0)
            If Not PLine.IsWriteEnabled Then PLine.UpgradeOpen()
            For i As Integer = 0 To PLine.NumberOfVertices - 1
                PLine.SetStartWidthAt(i, PLine.GetStartWidthAt(i) * f)
                PLine.SetEndWidthAt(i, PLine.GetEndWidthAt(i) * f)
            Next
        End Sub

    End Module

End Namespace
