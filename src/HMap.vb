Imports TORTERIO.TORTERIOTools

Namespace Global.TORTERIO
Module HMap
    ''' <summary>
    '''Object according to Grading of DGM 
    ''' </summary>
    Friend Class HMapDGMGradingObj
        ''' <summary>
        ''' The explicit numbers keep each member's integer value fixed if members are added or
        ''' reordered.
        ''' </summary>
        Enum DestHeightType
            Absolut = 0
            RelToTopPoint = 1
            RelToBottomPoint = 2
            TransStart = 3
            HighestPoint = 4
            LowestPoint = 5
        End Enum

        ''' <summary>
        ''' Erzeugt ein Grading Objekt, das einen Ausschnit eines Dgm darstellt.
        ''' <para>Es kann auch ein Komplette Plaene
        ''' Erzeugt werden, wenn die DtmCutCurve = Null ist.</para>
        ''' Version mit HModel
        ''' </summary>
        ''' <param name="TrAct"></param>
        ''' <param name="AcadDoc"></param>
        ''' <param name="DtmObjID">Quelldgm</param>
        ''' <param name="DtmCutCurve">DB-Curve</param>
        ''' <param name="DestDgmName">Zieldgm</param>
        ''' <param name="Neigung">VZ=+,  Gelaend=2%, Wasserfl.=1%</param>
        ''' <param name="DestHeight">Hoehe des Zieldgm. Gebiets.</param>
        ''' <param name="DestHeightType">Quelldgm. Gebiets.</param>
        ''' <param name="ExplodeToFaces">True, explodiert in Einzelne Grading Obj.</param>
        ''' <returns> Collection aller erzeugten Grading Objecte. </returns>
        ''' <remarks>
        ''' Die Hoehe des Quelldgmmodells wird ueber einen oder 2 Punkte bestimmt. 
        '''
        ''' <code>
        ''' Version2: es wird eine Flaeche extrahiert
        ''' 
        ''' 
        ''' https://forums.autodesk.com/t5/modellierung-3d/360i-gradingobjects-erstellen/td-p/13066780
        ''' 
        ''' </code>
        ''' </remarks>
        Public Shared Function createDtmGradeObj(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                     ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                     ByRef DtmObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                                                     ByRef DtmCutCurve As Autodesk.AutoCAD.DatabaseServices.Curve,
                                                     ByVal DestDgmName As String,
                                                     ByVal Neigung As Double,
                                                     ByVal DestHeight As Double,
                                                     ByVal DestHeightType As DestHeightType,
                                                     ByVal ExplodeToFaces As Boolean) As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection


            ' Every call logs NotImplemented and returns Nothing, for any source model, cut curve
            ' or height type. No grading objects are created, so callers must handle a Nothing
            ' result.
            TORTERIOMessaging.MessageAdd2("Function 'createDtmGradeObj' currently not supported in BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            Return Nothing

        End Function


    End Class '-------------------------------------------------------------------------------------------------


    ''' <summary>
    ''' Umhuellung fuer HMap Grading Funktionen
    ''' </summary>
    Friend Class HMapDGM
        ''' <summary>
        ''' Freigabe aller Objekte. MUSS AM ENDE JEDERM SESSION AUFGERUFEN WERDEN, 
        ''' wIEDERHOLES INITIALISIEREN IST NICHT MEHR MOEGLICH.
        ''' </summary>
        Public Shared Sub myFinalize()

            ' This only logs a message. Nothing is released, so calling it more than once, or
            ' before any initialisation, only repeats the message.
            TORTERIOMessaging.MessageAdd2("Function 'myFinalize' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)

        End Sub


        ''' <summary>
        ''' Teste, ob fuer diese ACAD V. die externe HMap Teigha DXB libraries vorhanden sind.
        ''' </summary>
        ''' <param name="AcadAppCOM"></param>
        Public Shared Function Init(ByRef AcadAppCOM As Autodesk.AutoCAD.Interop.AcadApplication) As Boolean

            ' Always False, so callers treat the external libraries as absent in every version,
            ' whatever AcadAppCOM holds.
            pLibsAvailable = False
            Return pLibsAvailable
        End Function

        Private Shared pLibsAvailable As Boolean = False

        ''' <summary>
        ''' Test if Dgm-Functions available: only after Init has found the HMap libraries.
        ''' </summary>
        Public Shared Function isDgmFunctionalityAvailable() As Boolean

            ' Starts as False, so only a successful Init can report the terrain-model
            ' functions as available.
            Dim ashOK As Boolean = False
            Try
                ' The AutoCAD host has no terrain models of its own; the functions exist only
                ' with the HMap libraries that Init looks for.
                If pLibsAvailable Then
                    ashOK = True
                End If
            Catch ex As Exception
                ashOK = False
            End Try

            Return ashOK
        End Function

        Public Shared Function getDgmFirstInModelspace(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                       ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Autodesk.AutoCAD.DatabaseServices.ObjectId
            ' Stays ObjectId.Null when the functions are unavailable, so callers must test for
            ' Null before opening the id in TrAct.
            Dim ashRet As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null

            If isDgmFunctionalityAvailable() Then
                ashRet = getDgmFirstInModelspace(TrAct, AcadDoc)
            Else
                TORTERIOMessaging.MessageAdd2("Function 'getDgmFirstInModelspace' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            End If

            Return ashRet
        End Function


        ''' <summary>
        ''' Ermittelt in der Modelspace das Dgm-Objekt
        ''' mit dem angegebenen Namen
        ''' </summary>
        ''' <param name="TrAct"></param>
        ''' <param name="AcadDoc"></param>
        Public Shared Function getDgmIDByName(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                              ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                              ByRef DgmName As String) As Autodesk.AutoCAD.DatabaseServices.ObjectId
            ' Returns ObjectId.Null for every name, including names of models that exist in the
            ' drawing. Callers must not read Null as proof that no model with this name exists.
            TORTERIOMessaging.MessageAdd2("Function 'getDgmIDByName' currently not supported in BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            Return Autodesk.AutoCAD.DatabaseServices.ObjectId.Null

        End Function

        ''' <summary>
        ''' Erzeugt in der modelspace des akt. Docs ein neues Dgm. Das Dgm wird
        ''' mit den zugewiesenen Points und Islands Outlines erzeugt.
        ''' </summary>
        ''' <param name="TrAct">Ref of Transaction to use</param>
        ''' <param name="AcadDoc">Ref of Document to use</param>
        ''' <param name="SourceDgm"></param>
        ''' <param name="DestDgmName">Neue Dgm. Name</param>
        ''' <param name="DestDgmOutlines">Die eigentliche Dgm-Outline </param>
        ''' <param name="DestDgmIslands">Das Dgm-Loch (keine hoehe, o. Null)</param>
        ''' <param name="BorderName">Objectname des erzeugten Dgm-Grenze (muss noch von Dgm abgezogen werden)</param>
        ''' <param name="ExplodeToFaces">Flaechenobjekt aufloesen</param>
        ''' <param name="addToModelSpace">false : Resultatobjecte nicht in ModelSpace eintragen (!!!!!!Transaction)</param>
        ''' <param name="RaiseValue">Anheben des Dgm</param>
        Public Shared Function DGMCreateFromBoundaries(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                        ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                        ByRef SourceDgm As Object,
                                        ByVal DestDgmName As String,
                                        ByRef DestDgmOutlines As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection,
                                        ByRef DestDgmIslands As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection,
                                        ByVal BorderName As String,
                                        ByVal ExplodeToFaces As Boolean,
                                        ByVal addToModelSpace As Boolean,
                                        ByVal RaiseValue As Double) As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection

            ' Always returns Nothing, whatever addToModelSpace is. No entities are written through
            ' TrAct, so the transaction is left as it was.
            TORTERIOMessaging.MessageAdd2("Function 'DGMCreateFromBoundaries' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            Return Nothing

        End Function

        Public Shared Function getDGMPointFromXY(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                 ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                 ByVal DgmObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                                                 ByVal X As Double, ByVal Y As Double) As Autodesk.AutoCAD.Geometry.Point3d

            ' When the functions are unavailable, this stays a default Point3d at the origin.
            ' Callers cannot tell it from a real height of zero at 0,0, so they should check
            ' isDgmFunctionalityAvailable first.
            Dim ashRet As New Autodesk.AutoCAD.Geometry.Point3d
            If isDgmFunctionalityAvailable() = True Then
                ashRet = getDGMPointFromXY(TrAct, AcadDoc, DgmObjID, X, Y)
            Else
                TORTERIOMessaging.MessageAdd2("Function 'getDGMPointFromXY' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            End If

            Return ashRet
        End Function

        ''' <summary>
        ''' DGM Copy und Split auf eine Horizontalflaeche
        ''' </summary>
        ''' <param name="TrAct"></param>
        ''' <param name="AcadDoc"></param>
        ''' <param name="SourceDgm"></param>
        ''' <param name="DestDgmName"></param>
        ''' <param name="DestDgmOutlines"></param>
        ''' <param name="DestDgmIslands"></param>
        ''' <param name="BorderName"></param>
        ''' <param name="ExplodeToFaces"></param>
        ''' <param name="addToModelSpace"></param>
        ''' <param name="RaiseValue"></param>
        Public Shared Function DGMCopyAndSplit(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                        ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                        ByRef SourceDgm As Object,
                                        ByVal DestDgmName As String,
                                        ByRef DestDgmOutlines As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection,
                                        ByRef DestDgmIslands As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection,
                                        ByVal BorderName As String,
                                        ByVal ExplodeToFaces As Boolean,
                                        ByVal addToModelSpace As Boolean,
                                        ByVal RaiseValue As Double,
                                        ByVal ExtentsCheck As Boolean) As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection

            ' Stays Nothing when the functions are unavailable. Callers must check for Nothing
            ' before iterating, not for an empty collection.
            Dim ashRet As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection = Nothing
            If isDgmFunctionalityAvailable() = True Then
                ashRet = DGMCopyAndSplit(TrAct, AcadDoc,
                                             SourceDgm,
                                             DestDgmName,
                                             DestDgmOutlines,
                                             DestDgmIslands,
                                             BorderName,
                                             ExplodeToFaces,
                                             addToModelSpace,
                                             RaiseValue,
                                             ExtentsCheck)
            Else
                TORTERIOMessaging.MessageAdd2("Function 'DGMCopyAndSplit' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            End If

            Return ashRet
        End Function

        ''' <param name="TrAct">Ref of Transaction to use</param>
        ''' <param name="AcadDoc">Ref of Document to use</param>
        ''' <param name="DgmObjID">ObjID of dgm</param>
        ''' <param name="CurveEnt"></param>
        ''' <param name="ArcSegmentSize"></param>
        Public Shared Function getDGMPointsFromCurve(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                 ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                 ByVal DgmObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                                                 ByRef CurveEnt As Autodesk.AutoCAD.DatabaseServices.Curve,
                                                 Optional ByVal ArcSegmentSize As Double = 0) As Autodesk.AutoCAD.Geometry.Point3dCollection

            ' Stays Nothing when the functions are unavailable, so an unsupported version gives
            ' Nothing rather than an empty Point3dCollection.
            Dim ashRet As Autodesk.AutoCAD.Geometry.Point3dCollection = Nothing

            If isDgmFunctionalityAvailable() Then
                ashRet = getDGMPointsFromCurve(TrAct, AcadDoc,
                                                   DgmObjID,
                                                   CurveEnt,
                                                   TORTERIOGisGlobals.Tolerance())
            Else
                TORTERIOMessaging.MessageAdd2("Function 'getDGMPointsFromCurve' currently not supported in this version of BricsCAD.", Nothing, TORTERIOMessaging.MsgTypes.NotImplemented, False, Nothing)
            End If

            Return ashRet
        End Function


    End Class
End Module
End Namespace
