' AutoCAD drop target that accepts dragged OOCObject data. On a drop it stores the object and its
' screen position in shared fields of OOCDocCommands, then starts the internal command
' "OOCDropTarget".
Imports System.Windows.Forms
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Namespace OOCAcad
Public Class OOCDropTarget
    Inherits Autodesk.AutoCAD.Windows.DropTarget

    Public Sub New()

    End Sub

    Public Overrides Sub OnDrop(ByVal e As System.Windows.Forms.DragEventArgs)

        ' On Error Resume Next

        Dim myOOCObj As OOCObject

        ' GetData returns Nothing when the drag carries no OOCObject, so other dropped data is
        ' ignored.
        myOOCObj = CType(e.Data.GetData(GetType(OOCObject)), OOCObject)
        If Not myOOCObj Is Nothing Then
            ' The object and coordinates are stored before the command starts, so they are already
            ' set when it runs.
            OOCDocCommands.OOCLastDropped_OOCObject = myOOCObj
            OOCDocCommands.OOCLastDroppedX = e.X
            OOCDocCommands.OOCLastDroppedY = e.Y
            Call OOCDocCommands.OOCCommandStartFromInternal("OOCDropTarget")
        End If

        ' On Error GoTo 0

    End Sub
End Class
End Namespace
