' Stand-in for the CAD host (AutoCAD): the table of system variables behind Get/SetSystemVariable and COM Get/SetVariable. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace AcadHost

    ''' <summary>
    ''' System variables: application-wide ones, per-document ones (kept with the document) and ones read from
    ''' the drawing (CLAYER, CTAB, INSUNITS, EXTMIN/EXTMAX, DWGNAME...). Unknown names and writes to read-only
    ''' variables raise the host's eInvalidInput.
    ''' </summary>
    Friend Module SystemVariables

        Friend ReadOnly HostVersion As New Version(24, 0)

        Private Class VarDef
            Public VarType As Type
            Public [Default] As Object
            Public [ReadOnly] As Boolean
            Public PerDocument As Boolean
        End Class

        Private ReadOnly sDefs As New Dictionary(Of String, VarDef)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly sValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Sub Def(name As String, value As Object, Optional ro As Boolean = False, Optional perDoc As Boolean = False)
            sDefs(name) = New VarDef With {.VarType = value.GetType(), .Default = value, .ReadOnly = ro, .PerDocument = perDoc}
        End Sub

        Sub New()
            ' application
            Def("ACADVER", "24.0s (LMS Tech)", True)
            Def("PRODUCT", "AutoCAD", True)
            Def("PROGRAM", "acad", True)
            Def("PLATFORM", Environment.OSVersion.ToString(), True)
            Def("LOCALE", "ENU", True)
            Def("LOGINNAME", Environment.UserName, True)
            Def("CPROFILE", "<<Unnamed Profile>>", True)
            Def("TEMPPREFIX", IO.Path.GetTempPath(), True)
            Def("SYSCODEPAGE", "ANSI_1252", True)
            Def("FILEDIA", 1S)
            Def("CMDECHO", 1S)
            Def("PICKFIRST", 1S)
            Def("OSMODE", 4133S)
            Def("OFFSETGAPTYPE", 0S)
            Def("BACKGROUNDPLOT", 2S)
            Def("SDI", 0S)
            Def("NOMUTT", 0S)
            Def("HIGHLIGHT", 1S)
            Def("PROXYNOTICE", 1S)
            Def("SAVETIME", 10S)
            Def("ERRNO", 0S)
            ' document
            Def("LASTPOINT", Point3d.Origin, False, True)
            Def("VIEWCTR", New Point3d(0, 0, 0), False, True)
            Def("VIEWSIZE", 500.0, False, True)
            Def("TEXTSIZE", 2.5, False, True)
            Def("PDMODE", 0S, False, True)
            Def("PDSIZE", 0.0, False, True)
            Def("CECOLOR", "BYLAYER", False, True)
            Def("MEASUREMENT", 1S, False, True)
            Def("LUNITS", 2S, False, True)
            Def("LUPREC", 4S, False, True)
            Def("AUNITS", 0S, False, True)
            Def("AUPREC", 0S, False, True)
            Def("ANGBASE", 0.0, False, True)
            Def("ANGDIR", 0S, False, True)
            Def("PROJECTNAME", "", False, True)
            For i As Integer = 1 To 5
                Def("USERI" & i, 0S, False, True)
                Def("USERR" & i, 0.0, False, True)
                Def("USERS" & i, "", False, True)
            Next
            ' read from the drawing / document state
            Def("CLAYER", "0", False, True)
            Def("CTAB", "Model", False, True)
            Def("INSUNITS", 6S, False, True)
            ' TILEMODE is read-only in this stub, so setting it raises eInvalidInput. In AutoCAD
            ' it can be set, and setting it switches between model space and the last paper-space
            ' layout.
            Def("TILEMODE", 1S, True, True)
            Def("DWGNAME", "", True, True)
            Def("DWGPREFIX", "", True, True)
            Def("DWGTITLED", 0S, True, True)
            Def("CMDNAMES", "", True, True)
            Def("CMDACTIVE", 0S, True, True)
            Def("EXTMIN", Point3d.Origin, True, True)
            Def("EXTMAX", Point3d.Origin, True, True)
            Def("SCREENSIZE", New Point2d(0, 0), True, True)
        End Sub

        ''' <summary>Back to the start values (new host session).</summary>
        Sub Reset()
            sValues.Clear()
        End Sub

        Private Function Lookup(name As String) As VarDef
            Dim d As VarDef = Nothing
            ' Only the names defined in the constructor exist. Any other name raises eInvalidInput
            ' in this stub, even one AutoCAD itself has, such as DIMSCALE or FILLETRAD.
            If name Is Nothing OrElse Not sDefs.TryGetValue(name.Trim(), d) Then
                Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: unknown system variable " & name)
            End If
            Return d
        End Function

        Private Function ActiveDoc() As Document
            Dim dm = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
            Return If(dm Is Nothing, Nothing, dm.MdiActiveDocument)
        End Function

        Function GetValue(name As String, Optional doc As Document = Nothing) As Object
            Dim d As VarDef = Lookup(name)
            name = name.Trim().ToUpperInvariant()
            If doc Is Nothing Then doc = ActiveDoc()
            If d.PerDocument AndAlso doc IsNot Nothing Then
                Select Case name
                    Case "CLAYER" : Return LayerName(doc.Database, doc.Database.Clayer)
                    Case "INSUNITS" : Return CShort(doc.Database.Insunits)
                    Case "CTAB" : Return doc.Database.CurrentLayoutName
                    Case "TILEMODE" : Return If(String.Equals(CStr(GetValue("CTAB", doc)), "Model", StringComparison.OrdinalIgnoreCase), 1S, 0S)
                    Case "DWGNAME" : Return IO.Path.GetFileName(doc.Name)
                    Case "DWGPREFIX"
                        Dim dir As String = If(IO.Path.IsPathRooted(doc.Name), IO.Path.GetDirectoryName(doc.Name), Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
                        Return dir.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                    Case "DWGTITLED" : Return If(IO.Path.IsPathRooted(doc.Name), 1S, 0S)
                    Case "CMDNAMES" : Return doc.CommandInProgress.ToUpperInvariant()
                    ' CMDACTIVE is only 0 or 1 here. In AutoCAD it is a sum of bits: 1 for an
                    ' ordinary command, 2 for a transparent one, 4 for a script and 8 for a dialog
                    ' box, among others.
                    Case "CMDACTIVE" : Return If(doc.CommandInProgress.Length > 0, 1S, 0S)
                    Case "EXTMIN", "EXTMAX" : Return Extents(doc.Database, name = "EXTMIN")
                    Case "SCREENSIZE" : Return New Point2d(doc.Window.Size.Width, doc.Window.Size.Height)
                End Select
                Dim v As Object = Nothing
                If doc.pVars.TryGetValue(name, v) Then Return v
                Return d.Default
            End If
            Dim g As Object = Nothing
            If sValues.TryGetValue(name, g) Then Return g
            Return d.Default
        End Function

        Sub SetValue(name As String, value As Object, Optional doc As Document = Nothing)
            Dim d As VarDef = Lookup(name)
            name = name.Trim().ToUpperInvariant()
            If d.ReadOnly Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: " & name & " is read-only")
            Dim v As Object
            Try
                v = If(d.VarType Is GetType(Point3d) OrElse d.VarType Is GetType(Point2d), value, Convert.ChangeType(value, d.VarType, Globalization.CultureInfo.InvariantCulture))
            Catch ex As System.Exception
                Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: " & name & " = " & CStr(value))
            End Try
            ' Only the type is checked, so a value such as LUNITS = 9 is stored. AutoCAD also
            ' rejects values outside a variable's range with eInvalidInput.
            If v Is Nothing OrElse Not d.VarType.IsInstanceOfType(v) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: " & name)
            If doc Is Nothing Then doc = ActiveDoc()
            If d.PerDocument Then
                If doc Is Nothing Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: no drawing for " & name)
                Select Case name
                    Case "CLAYER"
                        doc.Database.Clayer = LayerId(doc.Database, CStr(v))
                        Return
                    Case "INSUNITS"
                        doc.Database.Insunits = CInt(v)
                        Return
                    Case "CTAB"
                        doc.Database.CurrentLayoutName = LayoutName(doc.Database, CStr(v))
                        Return
                End Select
                doc.pVars(name) = v
            Else
                sValues(name) = v
            End If
        End Sub

        Private Function LayerName(db As Database, id As ObjectId) As String
            If id.IsNull Then Return "0"
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim n As String = CType(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord).Name
                tr.Commit()
                Return n
            End Using
        End Function

        Private Function LayerId(db As Database, name As String) As ObjectId
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim lt = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                If Not lt.Has(name) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: no layer " & name)
                Dim id As ObjectId = lt(name)
                tr.Commit()
                Return id
            End Using
        End Function

        ''' <summary>The stored name of a layout (case-insensitive lookup); eInvalidInput if the drawing has none of that name.</summary>
        Private Function LayoutName(db As Database, name As String) As String
            If String.Equals(name, "Model", StringComparison.OrdinalIgnoreCase) Then Return "Model"
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim dict = CType(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                For Each entry As DBDictionaryEntry In dict
                    If String.Equals(entry.Key, name, StringComparison.OrdinalIgnoreCase) Then
                        Dim n As String = CType(tr.GetObject(entry.Value, OpenMode.ForRead), Layout).LayoutName
                        tr.Commit()
                        Return n
                    End If
                Next
                tr.Commit()
            End Using
            Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: no layout " & name)
        End Function

        ''' <summary>Lower-left (EXTMIN) or upper-right (EXTMAX) corner of all model-space entities.</summary>
        Private Function Extents(db As Database, lower As Boolean) As Point3d
            Dim minX = Double.MaxValue, minY = Double.MaxValue, minZ = Double.MaxValue
            Dim maxX = Double.MinValue, maxY = Double.MinValue, maxZ = Double.MinValue
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim ms = CType(tr.GetObject(db.ModelSpaceId, OpenMode.ForRead), BlockTableRecord)
                For Each id As ObjectId In ms
                    Dim e = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If e Is Nothing OrElse e.IsErased Then Continue For
                    Dim ext As Extents3d
                    If Not e.TryGetExtents(ext) Then Continue For
                    minX = Math.Min(minX, ext.MinPoint.X) : minY = Math.Min(minY, ext.MinPoint.Y) : minZ = Math.Min(minZ, ext.MinPoint.Z)
                    maxX = Math.Max(maxX, ext.MaxPoint.X) : maxY = Math.Max(maxY, ext.MaxPoint.Y) : maxZ = Math.Max(maxZ, ext.MaxPoint.Z)
                Next
                tr.Commit()
            End Using
            ' an empty drawing reports inverted extents, as the host does
            If minX > maxX Then Return If(lower, New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
            Return If(lower, New Point3d(minX, minY, minZ), New Point3d(maxX, maxY, maxZ))
        End Function
    End Module

End Namespace
