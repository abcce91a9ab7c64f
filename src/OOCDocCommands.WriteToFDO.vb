' Part of the OOCDocCommands class that exports data to shape files and reads per-shape export
' attribute values from configured sub-objects. A DataSet whose tables are named after target
' shapes is handed, table by table, to the FDO link for writing. Both lookup functions parse a
' ShpOut_AttributesEval string of "|||"-separated entries of the form "NAME,…:value". A value
' beginning with "=" is a formula evaluated by the kernel against the sub-object's attribute
' defaults; any other value is returned literally. EntToSort gives entity ids a sortable short
' key.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Collection

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOFile
Imports TORTERIO.TORTERIOTools.TORTERIOStrings
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Partial Public Class OOCDocCommands


    ''' <summary>
    ''' Pairs an entity ObjectId with a short sort key so that a list of these can be sorted by that
    ''' key.
    ''' </summary>
    Private Class EntToSort : Implements IComparable

        Friend pObjID As ObjectId
        Friend pSortID As Short

        Friend Sub New(ByVal SortID As Short, ByRef ObjID As ObjectId)
            pObjID = ObjID
            pSortID = SortID
        End Sub

        ''' <summary>
        ''' Orders ascending by pSortID alone, so ids with equal keys compare as equal. The argument
        ''' must be an EntToSort, because the cast fails for any other type.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

            Return Me.pSortID.CompareTo(CType(obj, EntToSort).pSortID)

        End Function

    End Class

    ''' <summary>
    ''' Returns True only if every table was written. A failing table is reported and sets the
    ''' result to False, but the loop still goes on to export the remaining tables.
    ''' </summary>
    Private Shared Function writeEntsToFDO(ByRef DS As DataSet) As Boolean

        Dim Ok As Boolean = True

        ' A missing DataSet, a missing table collection or a table count of zero is treated as a
        ' bad call. It is reported and returns False without attempting any export.
        If (DS IsNot Nothing) AndAlso (DS.Tables IsNot Nothing) AndAlso (DS.Tables.Count > 0) Then
            For Each DT As DataTable In DS.Tables
                ' Each table's name is shown as the shape being exported, so table names are
                ' expected to identify the target shapes.
                TORTERIOAcConn.AcSendMessage(vbCrLf & "Export Shape '" & DT.TableName & "'", True, True, True)
                If OOCFdoLink_internal.writeEntsToFDO(DT) = False Then
                    MessageAdd2("Fehler bei Export in Shape: '" & DT.TableName & "' aufgetreten", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Ok = False
                End If
            Next
        Else
            MessageAdd2("Unzureichende Parameter bei Funktionsaufruf", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Ok = False
        End If

        Return Ok

    End Function


    ''' <summary>
    ''' Finds the value of VariableName for the master object's single sub-object in the given
    ''' display representation. It matches the draw function by display rep ID and shape name, and
    ''' it honours that draw function's filter formula. Returns an empty string when nothing
    ''' matches.
    ''' </summary>
    Private Shared Function getSubObjectExportEvalStr(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                      ByRef MasterObject As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObject,
                                                      ByRef MastGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo,
                                                      ByRef DispRepID As Integer,
                                                      ByRef DispRepShpName As String,
                                                      ByRef VariableName As String) As String

        Dim Ret As String = ""

        ' Upper-casing here lets the ".SHP" suffix test and the later name comparison ignore case.
        Dim Name As String = DispRepShpName.ToUpper 'z.B. 'XXX.SHP'  oder auch 'XXX.SHP|YYY.SHP' (letzteres: REDLINE)

        Dim ShpNames() As String
        ShpNames = Name.Split("|"c)
        For Each Name In ShpNames 'bei der PROFILES KANALDECKSEL ist eine Misconfig.: Wenn das Objekts OHNE Profile ausgegeben wird gehts nicht im Feature 'KANALDECKSEL'

            Dim Found As Boolean = False

            If Name.EndsWith(".SHP") Then
                ' Strips the extension so "ABC.SHP" and a configured "abc.shp" both reduce to
                ' "ABC" before they are compared.
                Name = Left(Name, Name.Length - 4)
            End If

            Dim OOCObject As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObject = Nothing
            Dim collSubObjectAttributes As New Collection

            ' The lookup runs only when there is exactly one sub-object; with zero or several, the
            ' result stays empty. Item(1) is the first element because Collection is 1-based.
            If MastGeomInfo.OOCObject.OOCSubObjects.Count = 1 Then
                OOCObject = MastGeomInfo.OOCObject.OOCSubObjects.Item(1)

                Dim collOOCSubVariables As New Collection
                ' The sub-object's attributes are loaded with their default values as formula
                ' variables. Collection.Add throws if two attributes share a key.
                If (OOCObject.OOCAttributeColl(False) IsNot Nothing) AndAlso (OOCObject.OOCAttributeColl(False).Count > 0) Then
                    For Each OOCAttr As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObjectAttribute In OOCObject.OOCAttributeColl(False)
                        Dim KernelVar As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute(CType(OOCAttr, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString, CType(OOCAttr, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("ValDefault").ToString)
                        collOOCSubVariables.Add(KernelVar, KernelVar.Key)
                    Next
                End If

                For Each OOCDrawFunc As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                    If OOCDrawFunc.OOCDispRep.ID = DispRepID Then
                        Dim Name2 As String = OOCDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.ToUpper
                        If Name2.EndsWith(".SHP") Then
                            Name2 = Left(Name2, Name2.Length - 4)
                        End If

                        If Name2.ToUpper = Name.ToUpper Then
                            Dim DrawFilterEvalOK As Boolean = True
                            ' An empty or missing filter counts as passing. Otherwise the draw
                            ' function is used only when the evaluated filter text starts with
                            ' "TRUE", ignoring case.
                            If (OOCDrawFunc.OOCDrawFuncPropsA.DrawFilterEval IsNot Nothing) AndAlso (OOCDrawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0) Then
                                Dim ExportFilterEvalStr As String = KernelConnDoc.Kernel_FormulaEval(OOCDrawFunc.OOCDrawFuncPropsA.DrawFilterEval, collOOCSubVariables, Nothing, 0, Nothing)
                                If ExportFilterEvalStr.ToUpper.StartsWith("ERROR") Then
                                    MessageAdd2("Fehler bei Formelauswertung des Filters '" & OOCDrawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbCrLf & ExportFilterEvalStr, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    DrawFilterEvalOK = True 'der Fehler wird gemeldet und dann der 
                                                         '  (z.Zt nicht verwendeter) Wert TRUE zurückgegeben -> Vorverhalten
                                ElseIf ExportFilterEvalStr.ToUpper.StartsWith("TRUE") Then
                                    DrawFilterEvalOK = True
                                Else
                                    DrawFilterEvalOK = False
                                End If
                            End If
                            If DrawFilterEvalOK Then
                                'hier ist der Dispayrepresentation-Name gefunden -> auslesen der Variablenwerte
                                If ("|||" & OOCDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval).ToUpper.Contains("|||" & VariableName.ToUpper & ",") Then
                                    Dim varWertePaare() As String = Split(OOCDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                                    For Each pair As String In varWertePaare
                                        If pair.ToUpper.StartsWith(VariableName.ToUpper & ",") Then
                                            If pair.Contains(":") Then
                                                ' Mid is 1-based while IndexOf is 0-based, so adding
                                                ' 2 starts just after the first colon. For
                                                ' "WIDTH,N:=A*2", IndexOf gives 7 and Mid(pair, 9)
                                                ' yields "=A*2".
                                                Dim ValStr As String = Mid(pair, pair.IndexOf(":") + 2)
                                                If ValStr.StartsWith("=") Then
                                                    ' Formulas here are evaluated with the fixed
                                                    ' argument 5000, unlike getSubObjectsInfo, which
                                                    ' passes the caller's DispRepScale.
                                                    Ret = KernelConnDoc.Kernel_FormulaEval(ValStr, collOOCSubVariables, Nothing, 5000, Nothing)
                                                Else
                                                    Ret = ValStr
                                                End If
                                            End If
                                            Exit For 'Name gefunden -> Exit Value Search
                                        End If
                                    Next
                                End If

                                ' Found is set once the filter passes, even if the variable entry
                                ' is absent. The search over draw functions then stops for this
                                ' shape name, and the next name in the "|" list is tried.
                                Found = True
                                Exit For 'DispRep gefunden gefunden -> Exit DispRep-Search
                            End If
                        End If
                    End If

                    If Found = True Then
                        Exit For
                    End If
                Next

            End If

        Next

        ' When several "|"-separated shape names each yield the variable, the value from the last
        ' one wins because Ret is overwritten.
        Return Ret

    End Function

    ''' <summary>
    ''' Collects the value of AttName from every sub-object that has a shape-export draw function
    ''' for the given display rep. The non-empty values are joined with Separator. For example, two
    ''' sub-objects yielding "A" and "B" with Separator ";" give "A;B".
    ''' </summary>
    Private Shared Function getSubObjectsInfo(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                             ByRef OOCConfigObjects As Collection,
                                             ByRef OOCExportDispRep As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCDispRep,
                                             ByRef GeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo,
                                             ByRef AttName As String,
                                             ByRef Separator As String,
                                             ByVal DispRepScale As Double) As String

        Dim Ret As String = ""

        Dim VariableName As String = AttName.ToUpper.Trim

        ' An empty or blank attribute name, or an object without sub-objects, returns an empty
        ' string.
        If (VariableName.Length > 0) AndAlso ((GeomInfo.OOCObject.OOCSubObjects IsNot Nothing) AndAlso (GeomInfo.OOCObject.OOCSubObjects.Count > 0)) Then

            Dim OOCSubObjects As Collection = GeomInfo.OOCObject.OOCSubObjects

            For Each SubObject As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObject In OOCSubObjects

                Dim SubDrawFunc As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObjectDrawFunc = KernelConnDoc.OOCDrawObjectSingle_getSubDrawFuncShapeExport(SubObject, OOCExportDispRep.ID)

                If SubDrawFunc IsNot Nothing Then
                    Dim PropVariablesEval As String = SubDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval

                    If PropVariablesEval.Length > 0 Then
                        Dim varWertePaare() As String = Split(PropVariablesEval, "|||")
                        Dim varWertePaareLB As Integer = varWertePaare.GetLowerBound(0)
                        Dim varWertePaareUB As Integer = varWertePaare.GetUpperBound(0)
                        ' Every entry starting with the name contributes, so a sub-object listing
                        ' the same variable twice adds two values.
                        For varWertePaareIDX As Integer = varWertePaareLB To varWertePaareUB
                            Dim varWertePaar As String = varWertePaare(varWertePaareIDX)
                            If varWertePaar.ToUpper.StartsWith(VariableName & ",") Then
                                'hier ist die Zeile gefunden -> Attributnamen auslesen
                                Dim collKernelAttributes As New Collection

                                ' The collection is rebuilt for each matching entry so that the
                                ' formula only sees this sub-object's attribute defaults.
                                If (SubObject.OOCAttributeColl(False) IsNot Nothing) AndAlso (SubObject.OOCAttributeColl(False).Count > 0) Then
                                    For Each OOCAttr As TORTERIO.OOC.OOCconfig.OOCConfigData.OOCObjectAttribute In SubObject.OOCAttributeColl(False)
                                        Dim KernelVar As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute(CType(OOCAttr, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString,
                                                                              CType(OOCAttr, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("ValDefault").ToString)
                                        collKernelAttributes.Add(KernelVar, KernelVar.Key)
                                    Next
                                End If

                                ' There is no colon check here. Without a colon, IndexOf gives -1
                                ' and Mid(pair, 1) returns the whole entry, so "WIDTH,N" yields
                                ' "WIDTH,N" as the value.
                                Dim valExpr As String = Mid(varWertePaar, varWertePaar.IndexOf(":"c) + 2).Trim
                                Dim ExpValue As String = ""
                                If valExpr.StartsWith("=") Then
                                    ' Passes the caller's display rep scale to the formula
                                    ' evaluation.
                                    ExpValue = KernelConnDoc.Kernel_FormulaEval(valExpr, collKernelAttributes, Nothing, DispRepScale, Nothing) 'SHPOUT
                                Else
                                    ExpValue = valExpr
                                End If

                                If (ExpValue IsNot Nothing) AndAlso (ExpValue.Length > 0) Then
                                    ' Because the test trims Ret, a first value made only of
                                    ' spaces is replaced by the next value instead of being
                                    ' followed by the separator.
                                    If (Ret Is Nothing) OrElse (Ret.Trim.Length = 0) Then
                                        Ret = ExpValue
                                    Else
                                        Ret &= Separator & ExpValue
                                    End If
                                End If

                            End If
                        Next

                    End If
                Else

                End If
            Next
        End If

        Return Ret

    End Function


End Class
