' Fills a block reference's attribute texts from a "|||"-separated list of TAG:value entries, and
' computes a rotation angle for an annotation. Values starting with "=" go to the kernel's formula
' evaluator together with the geometry object's attributes (or a sub-object's configured defaults)
' and its first vertex; other values are used literally. Matching attribute references, opened for
' write in the caller's transaction, receive the text. Multi-line values are spread over cloned
' attributes stacked below the original, and an OOCHYPERLINK entry also becomes a hyperlink on the
' block reference.
Imports System.Math
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCAcad.OOCGeom

Partial Public Class OOCDrawFunc

#Region "OOCDrawObjectSingle functions"

    ''' <summary>
    ''' Returns True when at least one TAG:value entry was parsed, even if no attribute tag matched.
    ''' It returns False at once when the geometry object, the draw properties or a non-blank
    ''' AttFill string is missing. The transaction must be active, since every attribute and new
    ''' clone is opened or registered through it.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AttFill(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                        ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                        ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference,
                                                        ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection,
                                                        ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                        ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                        Optional ByVal OOCSubObj As OOCConfig.OOCConfigData.OOCObject = Nothing,
                                                        Optional ByVal DispRepScale As Double = 0,
                                                        Optional ByRef GeomAnno As OOCAcad.OOCGeomInfo = Nothing) As Boolean


        Dim Tmp_AttFillOut As New Collection
        Dim Tmp_AttFillStrings As String()

        If KernelGeomObj Is Nothing OrElse
                    OOCDrawFuncPropsA Is Nothing OrElse
                    OOCDrawFuncPropsA.AttFill Is Nothing OrElse OOCDrawFuncPropsA.AttFill.Trim.Length <= 0 Then
            Return False
        End If

        ' Each entry looks like "TYP:Door" or "LEN: =formula"; entries without a colon are ignored
        ' below.
        Tmp_AttFillStrings = Split(OOCDrawFuncPropsA.AttFill.Trim, "|||")

        If Not Tmp_AttFillStrings.GetUpperBound(0) < 0 Then

            Dim Tmp_OOCSubObjAttColl_FromObj = KernelGeomObj.Attributes
            ' With a sub-object, formulas see only that sub-object's configured attributes, built
            ' from each Name and ValDefault, instead of the geometry object's own attributes.
            If Not OOCSubObj Is Nothing Then
                Dim Tmp_AttColl_FromDict As New Collection
                If Not OOCSubObj.OOCAttributeColl(False) Is Nothing AndAlso OOCSubObj.OOCAttributeColl(False).Count > 0 Then
                    For Each OOCCfgAtt As OOCConfig.OOCConfigData.OOCObjectAttribute In OOCSubObj.OOCAttributeColl(False)
                        Dim Tmp_TORTERIOAttribute As New TORTERIOAttribute(OOCCfgAtt("Name").ToString, OOCCfgAtt("ValDefault").ToString)
                        Tmp_AttColl_FromDict.Add(Tmp_TORTERIOAttribute, Tmp_TORTERIOAttribute.Key)
                    Next
                End If
                Tmp_OOCSubObjAttColl_FromObj = Tmp_AttColl_FromDict
            End If

            For i As Integer = 0 To Tmp_AttFillStrings.GetUpperBound(0)
                Dim Tmp_AttFillString As String = Tmp_AttFillStrings(i).Trim
                If Tmp_AttFillString.Trim.Length > 0 Then
                    If Not Tmp_AttFillString.IndexOf(":"c) < 0 Then

                        ' The tag is the text before the first colon, upper-cased; later colons
                        ' stay in the value. IndexOf is zero-based and Mid one-based, so IndexOf +
                        ' 2 starts right after the colon: for "TYP: Door" the colon is at index 3,
                        ' Mid starts at character 5 and yields "Door".
                        Dim Tmp_AttField As String = Left(Tmp_AttFillString, Tmp_AttFillString.IndexOf(":"c)).Trim.ToUpper
                        Dim Tmp_FillTxt As String = Mid(Tmp_AttFillString, Tmp_AttFillString.IndexOf(":"c) + 2).Trim
                        Dim Tmp_AttContent As String = ""

                        If Tmp_FillTxt.StartsWith("=") Then
                            ' The geometry must have at least one vertex, because its first vertex
                            ' is passed to the evaluator.
                            Tmp_AttContent = KernelConnDoc.Kernel_FormulaEval(Tmp_FillTxt, Tmp_OOCSubObjAttColl_FromObj, KernelGeomObj.Vertizes(0), DispRepScale, KernelGeomObj)
                        Else
                            Tmp_AttContent = Tmp_FillTxt
                        End If
                        ' Keys are upper-case tags for the later lookup by attribute tag; a tag
                        ' given twice makes Collection.Add throw and ends the function.
                        Tmp_AttFillOut.Add(Tmp_AttContent, Tmp_AttField.ToUpper)

                    Else

                    End If
                End If
            Next

        End If

        If Tmp_AttFillOut.Count > 0 Then
            If Not AttColl Is Nothing AndAlso AttColl.Count > 0 Then
                For Each ObjId As ObjectId In AttColl

                    ' The last two arguments True also open erased attributes and those on locked
                    ' layers; objects that are not attribute references are skipped.
                    Dim Tmp_Ref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TryCast(TrAct.GetObject(ObjId, OpenMode.ForWrite, True, True), Autodesk.AutoCAD.DatabaseServices.AttributeReference)
                    If Not Tmp_Ref Is Nothing Then

                        If Tmp_AttFillOut.Contains(Tmp_Ref.Tag.ToUpper) Then

                            Dim Tmp_AttContent As String = Tmp_AttFillOut.Item(Tmp_Ref.Tag.ToUpper).ToString

                            ' Both a real line feed and the two-character sequence backslash-n
                            ' count as line breaks.
                            If Tmp_AttContent.IndexOf(vbLf) < 0 AndAlso
                                Tmp_AttContent.IndexOf("\n") < 0 Then
                                Tmp_Ref.TextString = Tmp_AttContent
                            Else
                                Dim Tmp_AttContent_parts() As String = Split(Tmp_AttContent.Replace("\n", vbLf), vbLf)
                                Try


                                    ' The first non-blank line goes into the existing attribute;
                                    ' if all lines are blank its text stays unchanged.
                                    Dim firstIndex As Integer = 0
                                    For i As Integer = 0 To Tmp_AttContent_parts.GetUpperBound(0)
                                        If Tmp_AttContent_parts(i).Trim.Length > 0 Then
                                            Tmp_Ref.TextString = Tmp_AttContent_parts(i)
                                            firstIndex = i + 1
                                            Exit For
                                        End If
                                    Next

                                    ' subCounter is the line slot below the original: each further
                                    ' non-blank line is cloned with the tag suffixed "01", "02"
                                    ' and so on, and shifted subCounter × 1.4 × text height along
                                    ' the text's downward direction. With rotation 0 and height
                                    ' 2.5, slot 1 moves by (0, -3.5) and slot 2 by (0, -7).
                                    Dim subCounter As Integer = 1
                                    For i As Integer = firstIndex To Tmp_AttContent_parts.GetUpperBound(0)
                                        If Tmp_AttContent_parts(i).Trim.Length > 0 Then
                                            Dim Tmp_AttContent_parts_RefClone As AttributeReference = Tmp_Ref.Clone
                                            Tmp_AttContent_parts_RefClone.Tag = Tmp_AttContent_parts_RefClone.Tag & Format(subCounter, "00")
                                            Dim moveVect As New Vector3d(subCounter * Tmp_Ref.Height * 1.4 * Math.Sin(Tmp_Ref.Rotation), -subCounter * Tmp_Ref.Height * 1.4 * Math.Cos(Tmp_Ref.Rotation), 0.0)
                                            Tmp_AttContent_parts_RefClone.TransformBy(Matrix3d.Displacement(moveVect))
                                            Tmp_AttContent_parts_RefClone.TextString = Tmp_AttContent_parts(i)
                                            ' The clone must be appended to the block's attribute
                                            ' collection and then registered with the transaction
                                            ' to be stored in the database.
                                            AttColl.AppendAttribute(Tmp_AttContent_parts_RefClone)
                                            TrAct.AddNewlyCreatedDBObject(Tmp_AttContent_parts_RefClone, True)
                                            subCounter += 1
                                        ElseIf Tmp_AttContent_parts(i).Trim.Length = 0 Then
                                            Dim Tmp_AttContent_parts_empty As String = Tmp_AttContent_parts(i)
                                            For Each c As Char In Tmp_AttContent_parts_empty
                                                subCounter += 1
                                            Next
                                        End If

                                    Next
                                Catch ex As System.Exception
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung mehrzeiliger Attribute", ex)
                                End Try
                            End If

                            If Tmp_Ref.Tag.ToUpper = "OOCHYPERLINK" AndAlso Tmp_AttContent.Length > 0 Then
                                Dim hyperLinkEntry As New HyperLink
                                hyperLinkEntry.Description = Tmp_AttContent
                                hyperLinkEntry.Name = Tmp_AttContent
                                BlRef.Hyperlinks.Add(hyperLinkEntry)
                            End If

                        End If

                        ' The readability correction runs for every attribute reference of the
                        ' block, whether or not its tag was filled.
                        If OOCDrawFuncPropsA.TextLesbar > 0 Then
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.TextLesbarWCS(Tmp_Ref, OOCDrawFuncPropsA.TextLesbar, BlRef.Position)
                        End If
                    End If

                Next
            ElseIf Tmp_AttFillOut.Contains("OOCHYPERLINK") Then
                ' Without attributes on the block, only an OOCHYPERLINK entry has an effect; here
                ' its value also becomes the hyperlink's sublocation.
                Dim OOCHYPERLINK As String = Tmp_AttFillOut.Item("OOCHYPERLINK").ToString
                If OOCHYPERLINK.Trim.Length > 0 Then
                    Dim hyperLinkEntry As New HyperLink
                    hyperLinkEntry.Description = OOCHYPERLINK
                    hyperLinkEntry.Name = OOCHYPERLINK
                    hyperLinkEntry.SubLocation = OOCHYPERLINK
                    BlRef.Hyperlinks.Add(hyperLinkEntry)
                End If

            End If
        End If


        If Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso
            Not GeomAnno Is Nothing AndAlso GeomAnno.AttMoveAnnoExists Then
            Dim Tmp_Index As Integer = 0
            For Each ObjId As ObjectId In AttColl
                Dim AttMoveX As Double
                Dim AttMoveY As Double

                Select Case Tmp_Index
                    Case 0
                        AttMoveX = GeomAnno.AttMoveX0
                        AttMoveY = GeomAnno.AttMoveY0
                    Case 1
                        AttMoveX = GeomAnno.AttMoveX1
                        AttMoveY = GeomAnno.AttMoveY1
                    Case 2
                        AttMoveX = GeomAnno.AttMoveX2
                        AttMoveY = GeomAnno.AttMoveY2
                    Case Else
                        Exit For
                End Select

                If Not (AttMoveX = 0 AndAlso AttMoveY = 0) Then
                    Dim Tmp_Ref As AttributeReference = TryCast(TrAct.GetObject(ObjId, OpenMode.ForWrite, True, True), AttributeReference)
                    If Not Tmp_Ref Is Nothing Then
                        If Not String.IsNullOrEmpty(Tmp_Ref.TextString) Then
                        End If

                    End If
                End If
            Next
        End If

        Return Tmp_AttFillOut.Count > 0

    End Function


    ''' <summary>
    ''' Modes -1 and -100 take BaseRotation, 5 and 500 follow the polyline segment at BasePnt, and
    ''' every other mode starts from 0; RotationRad is then added and the sum normalized.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SetAnnotationRotation(
            ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
            ByVal BasePnt As Point3d,
            ByVal BaseRotation As Double,
            ByRef GeomEnt As Autodesk.AutoCAD.DatabaseServices.Polyline,
            ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA) As Double

        OOCDrawObjectSingle_SetAnnotationRotation = 0

        Select Case OOCDrawFuncPropsA.FollowLineSymbAlignment

            Case -100, -1
                OOCDrawObjectSingle_SetAnnotationRotation = BaseRotation

            Case 0

            Case 1, 100

            Case 2, 200

            Case 3, 300

            Case 4, 400

            Case 5, 500

                If Not GeomEnt Is Nothing Then

                    ' GetParameterAtPoint needs BasePnt on the polyline. At the end parameter no
                    ' following vertex exists, so the parameter steps back by one to use the last
                    ' segment.
                    Dim Tmp_Param_BasePnt = GeomEnt.GetParameterAtPoint(BasePnt)
                    If Tmp_Param_BasePnt = GeomEnt.EndParam Then _
                        Tmp_Param_BasePnt -= 1.0#

                    ' The integer part of the parameter is the segment's start vertex: parameter
                    ' 2.3 gives the direction from vertex 2 to vertex 3.
                    Dim Tmp_LWPL_p_U = GeomEnt.GetPointAtParameter(Int(Tmp_Param_BasePnt))
                    Dim Tmp_LWPL_p_O = GeomEnt.GetPointAtParameter(Int(Tmp_Param_BasePnt) + 1.0#)

                    OOCDrawObjectSingle_SetAnnotationRotation = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAngle(Tmp_LWPL_p_U, Tmp_LWPL_p_O)

                End If

            Case Else

        End Select

        OOCDrawObjectSingle_SetAnnotationRotation += OOCDrawFuncPropsA.RotationRad

        'Richtung
        Do While OOCDrawObjectSingle_SetAnnotationRotation < 0
            ' Brings the angle into 0..2π; exactly 2π is kept because only larger values are
            ' reduced. For example -π/2 becomes 3π/2.
            OOCDrawObjectSingle_SetAnnotationRotation += Math.PI * 2
        Loop
        Do While OOCDrawObjectSingle_SetAnnotationRotation > Math.PI * 2
            OOCDrawObjectSingle_SetAnnotationRotation -= Math.PI * 2
        Loop

        '180°-Regel
        If Math.Abs(OOCDrawFuncPropsA.FollowLineSymbAlignment) > 99 Then
            ' Only for modes with an absolute value above 99: angles strictly between π/2 and 3π/2
            ' lose half a turn, so 3π/4 becomes -π/4 and the result can be negative.
            If OOCDrawObjectSingle_SetAnnotationRotation > (Math.PI / 2) AndAlso
                OOCDrawObjectSingle_SetAnnotationRotation < (Math.PI / 2 * 3) Then
                OOCDrawObjectSingle_SetAnnotationRotation -= Math.PI
            End If
        End If

    End Function


#End Region


End Class
