' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.ApplicationServices.Application and .Core.Application. Not the real product.
Imports Autodesk.AutoCAD.Windows

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The running host: documents, main window, system variables, version.</summary>
    Partial Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Friend Shared pDocMgr As DocumentCollection
        Friend Shared pMainWindow As Window
        Friend Shared pComApp As Autodesk.AutoCAD.Interop.AcadApplication

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return pDocMgr
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Window
            Get
                Return pMainWindow
            End Get
        End Property

        ''' <summary>Host release 24.0 (AutoCAD 2021).</summary>
        Public Shared ReadOnly Property Version As System.Version
            Get
                Return AcadHost.SystemVariables.HostVersion
            End Get
        End Property

        Public Shared Function GetSystemVariable(name As String) As Object
            Return AcadHost.SystemVariables.GetValue(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            AcadHost.SystemVariables.SetValue(name, value)
        End Sub

        ''' <summary>The COM application object (Interop.AcadApplication).</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return pComApp
            End Get
        End Property

        Public Shared Function ShowModalDialog(formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>The host application as the UI layer sees it (same state as Core.Application).</summary>
    Partial Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Window
            Get
                Return Core.Application.MainWindow
            End Get
        End Property

        Public Shared ReadOnly Property Version As System.Version
            Get
                Return Core.Application.Version
            End Get
        End Property

        Public Shared Function GetSystemVariable(name As String) As Object
            Return Core.Application.GetSystemVariable(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            Core.Application.SetSystemVariable(name, value)
        End Sub

        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return Core.Application.AcadApplication
            End Get
        End Property

        Public Shared Function ShowModalDialog(formToShow As Form) As DialogResult
            Return ShowModalDialog(Nothing, formToShow, True)
        End Function

        Public Shared Function ShowModalDialog(owner As IWin32Window, formToShow As Form) As DialogResult
            Return ShowModalDialog(owner, formToShow, True)
        End Function

        Public Shared Function ShowModalDialog(owner As IWin32Window, formToShow As Form, persist As Boolean) As DialogResult
            ' The persist flag is ignored here, so the dialog's size and position are never saved
            ' or restored, unlike AutoCAD, which persists them when persist is True.
            Return formToShow.ShowDialog(owner)
        End Function

        Public Shared Sub ShowModelessDialog(formToShow As Form)
            ShowModelessDialog(Nothing, formToShow, True)
        End Sub

        Public Shared Sub ShowModelessDialog(owner As IWin32Window, formToShow As Form, persist As Boolean)
            ' Here persist is ignored as well, so the modeless dialog's size and position are not
            ' kept between showings, as AutoCAD does when persist is True.
            formToShow.Show(owner)
        End Sub

        ''' <summary>
        ''' Starts a drag from a palette into the drawing. The drop happens at once at the current point
        ''' of the active drawing (its LASTPOINT, in screen coordinates of the drawing window): the
        ''' target's OnDrop is called with that point.
        ''' </summary>
        Public Shared Function DoDragDrop(dragSource As Object, data As Object, allowedEffect As DragDropEffects, target As DropTarget) As DragDropEffects
            ' AutoCAD runs an interactive drag that ends where the user releases the mouse,
            ' whereas this stub does no drag loop at all.
            Dim dataObj As IDataObject = TryCast(data, IDataObject)
            If dataObj Is Nothing Then dataObj = New DataObject(data)
            Dim doc As Document = If(DocumentManager IsNot Nothing, DocumentManager.MdiActiveDocument, Nothing)
            If doc Is Nothing OrElse target Is Nothing Then Return DragDropEffects.None
            Dim scr As Drawing.Point = doc.Editor.PointToScreen(CType(GetSystemVariable("LASTPOINT"), Autodesk.AutoCAD.Geometry.Point3d), 0)
            Dim effect As DragDropEffects = If((allowedEffect And DragDropEffects.Copy) <> 0, DragDropEffects.Copy, allowedEffect)
            Dim e As New DragEventArgs(dataObj, 0, scr.X, scr.Y, allowedEffect, effect)
            target.OnDrop(e)
            Return e.Effect
        End Function
    End Class

End Namespace
