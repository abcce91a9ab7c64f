' Turns the lines of an assignment config file into match records, each of which links a
' configured OOC object to criteria that CAD entities must meet: layer, object type, block name,
' text, attribute values or extended entity data. The caller passes one line and its line number
' at a time, together with the collection of known OOC objects. A record is returned only when the
' line's first field names a key in that collection. Problems are reported as warnings that carry
' the line number.
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject.OOCAttDef
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes
Imports TORTERIO.TORTERIOTools.TORTERIOExceptions.ErrTypeIDs
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application

Imports dbobjs = Autodesk.AutoCAD.DatabaseServices
Imports System.Data.OleDb
Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "structures/Enums"
    ''' <summary>
    ''' Values are grouped in blocks of 16: 16–18 assign CAD, 32–33 assign OOC, 48–50 split, 64 join
    ''' and 80 FDO selection.
    ''' </summary>
    Public Enum OOCActionType As Byte
        AssignCAD = 16
        AssignCADmultipleByLayer = 17
        AssignCADmultipleBySelect = 18
        AssignOOC = 32
        ''' <summary>
        ''' Takes the next implicit value, 33.
        ''' </summary>
        AssignOOCFromConfig
        Split = 48
        SplitMultipleByLayer = 49
        SplitMultipleBySelect = 50
        Join = 64
        AssignFDOmultipleBySelect = 80
    End Enum

    Partial Private Class OOCAutoAssignMatch

        ''' <summary>
        ''' Returns Nothing for blank lines, comment lines, unknown object ids and lines that throw
        ''' before a record is created.
        ''' </summary>
        Friend Shared Function getAssignMatchItem(ByRef OOCObjectColl As Collection, ByRef ConfigLine As String, ByVal LineIndex As Integer) As OOCAutoAssignMatch
            getAssignMatchItem = Nothing
            Try
                ' Lines starting with an apostrophe or a hash are comments and are skipped.
                If (Not ConfigLine Is Nothing) AndAlso (ConfigLine.Length > 0) AndAlso (Not ConfigLine.StartsWith("'")) AndAlso (Not ConfigLine.StartsWith("#")) Then
                    ' Commas and semicolons both separate fields, so a value such as a TextString
                    ' cannot itself contain either character.
                    Dim ConfigLineParts() As String = ConfigLine.Replace(",", ";").Split(";"c)
                    If ConfigLineParts.GetUpperBound(0) >= 0 Then
                        Dim lOOCObjectId As String = ConfigLineParts(0).Trim
                        Dim lOOCAttDef As String = ""
                        ' An id written with parentheses also carries an attribute definition,
                        ' which is split off before the collection lookup.
                        If lOOCObjectId.IndexOf("(") >= 0 Then
                            'OOCAttDef and OOCObjectName
                            lOOCAttDef = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(lOOCObjectId, 0, "(", ")", False)
                            lOOCObjectId = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(lOOCObjectId, 0, "(")
                        End If
                        If OOCObjectColl.Contains(lOOCObjectId) Then
                            getAssignMatchItem = New OOCAutoAssignMatch
                            getAssignMatchItem.pOOCObj = OOCObjectColl(lOOCObjectId)
                            getAssignMatchItem.pOOCAttDef = lOOCAttDef

                            Dim i As Integer
                            ' Fields after the first are key:=value pairs, and their order does
                            ' not matter.
                            For i = 1 To ConfigLineParts.GetUpperBound(0)
                                Dim OOCValue() As String = Split(ConfigLineParts(i), ":=")
                                ' A field without exactly one ":=" is skipped without a warning.
                                If OOCValue.GetUpperBound(0) = 1 Then
                                    ' Keys are matched case-insensitively, and unknown keys are
                                    ' ignored. Apart from Att and Eed, a repeated key overwrites
                                    ' the earlier value.
                                    Select Case OOCValue(0).Trim.ToUpper
                                        Case "LayerName".ToUpper
                                            getAssignMatchItem.pAcLayerName = OOCValue(1).Trim.ToUpper
                                        Case "ObjectName".ToUpper
                                            ' The namespace prefix is added and a doubled prefix
                                            ' is then collapsed, so both "Line" and
                                            ' "Autodesk.AutoCAD.DatabaseServices.Line" give
                                            ' "AUTODESK.AUTOCAD.DATABASESERVICES.LINE".
                                            getAssignMatchItem.pAcObjectName = Replace(("Autodesk.AutoCAD.DatabaseServices." & OOCValue(1).Trim).ToUpper, "Autodesk.AutoCAD.DatabaseServices.Autodesk.AutoCAD.DatabaseServices.".ToUpper, "Autodesk.AutoCAD.DatabaseServices.").Trim.ToUpper
                                        Case "BlockName".ToUpper
                                            getAssignMatchItem.pAcBlockName = OOCValue(1).Trim.ToUpper
                                        Case "TextString".ToUpper
                                            ' The text keeps its case and spaces, unlike the other
                                            ' values. The C variant only differs by flagging
                                            ' centred alignment.
                                            getAssignMatchItem.pTextString = OOCValue(1)
                                            getAssignMatchItem.pTextAllignmentCentered = False
                                        Case "TextStringC".ToUpper
                                            getAssignMatchItem.pTextString = OOCValue(1)
                                            getAssignMatchItem.pTextAllignmentCentered = True
                                        Case "Att".ToUpper
                                            ' Att and Eed entries build up in one shared
                                            ' collection, so anything reading it must check each
                                            ' item's type.
                                            If getAssignMatchItem.pAcAttValues Is Nothing Then getAssignMatchItem.pAcAttValues = New Collection
                                            getAssignMatchItem.pAcAttValues.Add(New AttMatchValue(OOCValue(1).Trim))
                                        Case "Eed".ToUpper
                                            If getAssignMatchItem.pAcAttValues Is Nothing Then getAssignMatchItem.pAcAttValues = New Collection
                                            getAssignMatchItem.pAcAttValues.Add(New EEDMatchValue(OOCValue(1).Trim))
                                        Case "CreateAnno".ToUpper
                                            ' Any value starting with T, such as "True" or "t",
                                            ' switches annotation creation on; every other value
                                            ' switches it off.
                                            getAssignMatchItem.pCreateAsAnnotation = OOCValue(1).Trim.ToUpper.StartsWith("T")
                                    End Select
                                End If
                            Next
                        Else
                            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine gültige OOCObjectID in ConfigFile in Zeile " & LineIndex.ToString, Nothing, mta_Warning, False, Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception is reported as a syntax warning for this line and does not
                ' propagate.
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Syntaxfehler in ConfigFile in Zeile " & LineIndex.ToString, Nothing, mta_Warning, False, Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Holds the "tag|text" part of an Att entry, with both halves trimmed and upper-cased for
        ''' case-insensitive comparison.
        ''' </summary>
        Friend Class AttMatchValue
            Friend pAttTagString As String = "*"
            Friend pAttTextString As String = "*"
            Friend Sub New(ByVal ConfigLinePart As String)
                pAttTagString = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 0, "|").Trim.ToUpper
                pAttTextString = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 1, "|").Trim.ToUpper
            End Sub
        End Class
        Friend Class EEDMatchValue
            Friend pEEDAppName As String = "*"
            Friend pEEDValIndex As Integer
            Friend pEEDValue As String = "*"
            ''' <summary>
            ''' Parses "appname|index|value" from an Eed entry.
            ''' </summary>
            Friend Sub New(ByVal ConfigLinePart As String)
                pEEDAppName = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 0, "|").Trim.ToUpper
                ' Val gives 0 when the index text is missing or not numeric.
                pEEDValIndex = CInt(Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 1, "|").Trim))
                ' The value is neither trimmed nor upper-cased, unlike the application name.
                pEEDValue = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 2, "|")
            End Sub
        End Class
    End Class

#End Region

End Class
End Namespace
