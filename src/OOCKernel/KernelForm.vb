Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel

    Partial Public Class Application
        ''' <summary>Debug form: the kernel's themes and their objects (ID, type, vertices, area/length, attributes, children, labels).</summary>
        Public Sub KernelFormShow()
            ' The form is opened with the modeless Show at the end, so it stays open after this
            ' sub returns and the user can keep working. No reference to it is kept here.
            Dim tForm As New Form With {.Text = "OOC-Kernel", .Width = 900, .Height = 600, .StartPosition = FormStartPosition.CenterScreen}
            Dim tSplit As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 350}
            Dim tTree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
            Dim tInfo As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Font = New Font(FontFamily.GenericMonospace, 9)}
            tSplit.Panel1.Controls.Add(tTree)
            tSplit.Panel2.Controls.Add(tInfo)
            tForm.Controls.Add(tSplit)
            ' Each theme in pThemes becomes one root node whose label shows its counts. The node's
            ' Tag holds the theme, so the selection handler can describe it. Under each theme,
            ' geometry objects are listed before annotations.
            For Each tTheme As cOOCTheme In pThemes
                Dim tNode As TreeNode = tTree.Nodes.Add(tTheme.ID & " " & tTheme.Name & " (Typ " & tTheme.Type & ", " & tTheme.GeomObjects.Count & " Objekte, " & tTheme.AnnotationObjects.Count & " Annotationen)")
                tNode.Tag = tTheme
                For Each tObj As OOCGeomBase In tTheme.GeomObjects
                    tNode.Nodes.Add(New TreeNode(tObj.ToString) With {.Tag = tObj})
                Next
                For Each tAnno As OOCGeomAnnotation In tTheme.AnnotationObjects
                    tNode.Nodes.Add(New TreeNode(tAnno.ToString) With {.Tag = tAnno})
                Next
            Next
            ' Each selection rebuilds the right-hand text from the node's Tag. OOCGeomAnnotation
            ' inherits OOCGeomBase, so annotations are described through the geometry branch.
            AddHandler tTree.AfterSelect, Sub(s, e) tInfo.Text = DescribeObject(e.Node.Tag)
            tForm.Show()
        End Sub

        ''' <summary>
        ''' Dispatches on the runtime type of the tag: themes, or anything derived from OOCGeomBase.
        ''' Any other tag gives an empty text.
        ''' </summary>
        Private Function DescribeObject(ByVal Item As Object) As String
            Dim tSB As New Text.StringBuilder
            If TypeOf Item Is cOOCTheme Then
                Dim tTheme As cOOCTheme = Item
                tSB.AppendLine("Thema " & tTheme.ID & " '" & tTheme.Name & "' Typ " & tTheme.Type)
                ' Extents, tolerance and segmentation settings belong to the drawing, not the
                ' theme, so every theme shows the same values here.
                tSB.AppendLine("Extents Zeichnung: " & String.Join(", ", pExtents))
                tSB.AppendLine("Toleranz " & pGeomTolerance & ", MaxBulgeDist " & pMaxBulgeDist & ", MinCircleSegments " & pMinCircleSegments)
            ElseIf TypeOf Item Is OOCGeomBase Then
                Dim tObj As OOCGeomBase = Item
                ' ExternalID is shown in both decimal and hex. The hex form matches the tree
                ' labels and the parent, child and label lists below.
                tSB.AppendLine(tObj.GetType.Name & "  ExternalID " & tObj.ExternalID & " (&h" & Hex(tObj.ExternalID) & ")  IsNew " & tObj.IsNew & "  IsChanged " & tObj.IsChanged)
                ' AreaNetto subtracts the child islands and is 0 for non-polygon themes. Length2D
                ' includes the closing segment for polygons.
                tSB.AppendLine("Fläche netto " & tObj.AreaNetto.ToString("0.###") & "  Länge " & tObj.Length2D.ToString("0.###"))
                If tObj.ParentObject IsNot Nothing Then tSB.AppendLine("Parent &h" & Hex(tObj.ParentObject.ExternalID))
                tSB.AppendLine("Kinder: " & String.Join(", ", tObj.ChildObjects.Cast(Of OOCGeomBase).Select(Function(c) "&h" & Hex(c.ExternalID))))
                tSB.AppendLine("Annotationen: " & String.Join(", ", tObj.LabelObjects.Cast(Of OOCGeomBase).Select(Function(c) "&h" & Hex(c.ExternalID))))
                tSB.AppendLine("Attribute:")
                If tObj.Attributes IsNot Nothing Then
                    For Each tAtt As Object In tObj.Attributes
                        tSB.AppendLine("  " & tAtt.ToString)
                    Next
                End If
                tSB.AppendLine("Stützpunkte (X, Y, Z, Bulge):")
                ' Bulge is printed beside the vertex because OOCGeomBaseXYZR.ToString gives only
                ' X, Y and Z.
                For Each tV As OOCGeomBaseXYZR In tObj.Vertizes
                    tSB.AppendLine("  " & tV.ToString & "  " & tV.Buldge.ToString("0.####"))
                Next
            End If
            Return tSB.ToString
        End Function
    End Class

End Namespace
