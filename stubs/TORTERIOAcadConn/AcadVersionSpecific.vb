' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: version-specific host calls (AcadVersionSpecific). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIO.TORTERIOAcadConn

    Public Module AcadVersionSpecific

        ''' <summary>Opens a drawing file as a document of the collection; an already open one is returned as it is.</summary>
        Public Function openAcadDocument(ByRef DocColl As DocumentCollection, ByVal FileName As String, ByVal ReadOnlyMode As Boolean) As Document
            If DocColl Is Nothing OrElse String.IsNullOrEmpty(FileName) Then Return Nothing
            Dim fullName As String = FileName
            Try
                fullName = IO.Path.GetFullPath(FileName)
            Catch ex As System.Exception
            End Try
            For Each d As Document In DocColl
                If String.Equals(d.Name, FileName, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(d.Name, fullName, StringComparison.OrdinalIgnoreCase) Then
                    Return d
                End If
            Next
            If Not IO.File.Exists(FileName) Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zeichnung nicht gefunden: '" & FileName & "'")
                Return Nothing
            End If
            Return DocColl.Open(FileName, ReadOnlyMode)
        End Function

        ''' <summary>Closes a document; with Save the drawing is written to its file first, otherwise changes are discarded.</summary>
        Public Sub closeAcadDocument(ByRef DocColl As DocumentCollection, ByRef Doc As Document, ByVal Save As Boolean, ByVal ActivatePrevious As Boolean)
            If Doc Is Nothing Then Return
            Dim prev As Document = Nothing
            If ActivatePrevious AndAlso DocColl IsNot Nothing Then
                For Each d As Document In DocColl
                    If d IsNot Doc Then prev = d
                Next
            End If
            If Save Then
                Dim fName As String = Doc.Database.Filename
                If String.IsNullOrEmpty(fName) Then fName = Doc.Name
                Doc.CloseAndSave(fName)
            Else
                Doc.CloseAndDiscard()
            End If
            If prev IsNot Nothing Then DocColl.MdiActiveDocument = prev
        End Sub

        ''' <summary>The COM document object of a document.</summary>
        Public Function getAcadDocCOM(ByRef Doc As Document, ByVal ShowError As Boolean) As Autodesk.AutoCAD.Interop.AcadDocument
            If Doc Is Nothing Then
                If ShowError Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Dokument für COM-Zugriff")
                Return Nothing
            End If
            Return CType(Doc.AcadDocument, Autodesk.AutoCAD.Interop.AcadDocument)
        End Function

        Public Function getAppWindowLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As System.Drawing.Point
            If AcadWindow Is Nothing Then Return System.Drawing.Point.Empty
            Return AcadWindow.Location
        End Function

        Public Function getAppWindowSize(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As System.Drawing.Size
            If AcadWindow Is Nothing Then Return System.Drawing.Size.Empty
            Return AcadWindow.Size
        End Function

        ''' <summary>Sets the entity's transparency in percent (0 = opaque, 90 = most transparent; negative = by layer).</summary>
        Public Sub setEntTransparency(ByRef Ent As Entity, ByVal TransparencyPercent As Integer)
            If Ent Is Nothing Then Return
            If TransparencyPercent < 0 Then
                Ent.Transparency = New Autodesk.AutoCAD.Colors.Transparency(Autodesk.AutoCAD.Colors.TransparencyMethod.ByLayer)
            Else
                Dim pc As Integer = Math.Min(90, TransparencyPercent)
                Dim alpha As Byte = CByte(Math.Round(255 * (100 - pc) / 100.0))
                Ent.Transparency = New Autodesk.AutoCAD.Colors.Transparency(alpha)
            End If
        End Sub

    End Module

End Namespace
