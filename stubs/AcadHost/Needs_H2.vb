' Stand-in for the CAD host (AutoCAD .NET API): DatabaseServices members tied to the host session (COM objects, registry key, support-path search). Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class DBObject
        ''' <summary>The COM object of this database object (Interop.Common.AcadEntity and kin).</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return Autodesk.AutoCAD.Interop.Common.AcadEntity.Wrap(Me)
            End Get
        End Property
    End Class

    Public Enum FindFileHint
        [Default] = 0
        XRefDrawing = 6
    End Enum

    Partial Public Class HostApplicationServices
        ''' <summary>Registry key of the running product under HKEY_LOCAL_MACHINE.</summary>
        Public ReadOnly Property MachineRegistryProductRootKey As String
            Get
                Return AcadHost.HostSession.ProductRootKey
            End Get
        End Property

        ''' <summary>
        ''' Full path of a file: as given (if it exists), else in the drawing's folder, the support folders
        ''' (Preferences.Files.SupportPath) and the current folder, its name in any case as on the real host's file system;
        ''' ".dwg" is tried for drawings. eFileNotFound otherwise.
        ''' </summary>
        Public Function FindFile(fileName As String, database As Database, hint As FindFileHint) As String
            Dim names As New List(Of String) From {fileName}
            If IO.Path.GetExtension(fileName) = "" AndAlso (hint = FindFileHint.Default OrElse hint = FindFileHint.XRefDrawing) Then names.Add(fileName & ".dwg")
            Dim dirs As New List(Of String)
            If database IsNot Nothing AndAlso Not String.IsNullOrEmpty(database.Filename) Then dirs.Add(IO.Path.GetDirectoryName(database.Filename))
            Dim app = TryCast(Autodesk.AutoCAD.ApplicationServices.Core.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
            If app IsNot Nothing Then dirs.AddRange(app.Preferences.Files.SupportPath.Split(";"c).Select(Function(d) d.Trim()).Where(Function(d) d.Length > 0))
            dirs.Add(IO.Directory.GetCurrentDirectory())
            dirs.Add(IO.Path.GetDirectoryName(GetType(HostApplicationServices).Assembly.Location)) ' the host's own support files (acad.lin)
            For Each n In names
                If IO.Path.IsPathRooted(n) AndAlso IO.File.Exists(n) Then Return IO.Path.GetFullPath(n)
                For Each d In dirs
                    Dim f As String = IO.Path.Combine(d, n)
                    If Not IO.File.Exists(f) AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(f)) Then f = If(IO.Directory.GetFiles(IO.Path.GetDirectoryName(f)).FirstOrDefault(Function(x) String.Equals(IO.Path.GetFileName(x), IO.Path.GetFileName(f), StringComparison.OrdinalIgnoreCase)), f)
                    If IO.File.Exists(f) Then Return IO.Path.GetFullPath(f)
                Next
            Next
            Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, "eFileNotFound: " & fileName)
        End Function
    End Class

End Namespace
