' Stand-in for the maker's Oracle Spatial tab (UCOracle). Not the real product: Oracle cannot be had here, the control only lists the themes it is handed.

Namespace TORTERIO

    ''' <summary>The "Oracle Spatial" palette: a note that Oracle is not available and the list of themes handed in.</summary>
    Public Class UCOracle
        Inherits UserControl

        Private ReadOnly LBL_Info As New Label
        Private ReadOnly LST_Themes As New ListBox
        Private pThemes As Object

        Public Sub New()
            Me.Text = "Oracle Spatial"
            LBL_Info.Dock = DockStyle.Top
            LBL_Info.Height = 36
            LBL_Info.Text = "Oracle Spatial: keine Oracle-Verbindung verfügbar (Stand-in)." & vbCrLf & "Themen der Zeichnung:"
            LST_Themes.Dock = DockStyle.Fill
            LST_Themes.IntegralHeight = False
            Me.Controls.Add(LST_Themes)
            Me.Controls.Add(LBL_Info)
        End Sub

        ''' <summary>
        ''' The themes of the drawing (any list); each is listed by its Name (and ID if it has
        ''' one), else by its text.
        ''' </summary>
        Public Property Themes As Object
            Get
                Return pThemes
            End Get
            Set(value As Object)
                pThemes = value
                LST_Themes.BeginUpdate()
                LST_Themes.Items.Clear()
                If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
                    For Each th As Object In CType(value, IEnumerable)
                        If th IsNot Nothing Then LST_Themes.Items.Add(ThemeText(th))
                    Next
                End If
                LST_Themes.EndUpdate()
            End Set
        End Property

        Private Shared Function ThemeText(th As Object) As String
            Try
                Dim t As Type = th.GetType
                Dim pName = t.GetProperty("Name", Type.EmptyTypes)
                Dim pID = t.GetProperty("ID", Type.EmptyTypes)
                If pName Is Nothing Then Return th.ToString
                Dim s As String = If(pName.GetValue(th, Nothing), "").ToString
                If pID IsNot Nothing Then s &= " (" & If(pID.GetValue(th, Nothing), "").ToString & ")"
                Return s
            Catch ex As Exception
                Return th.ToString
            End Try
        End Function

    End Class

End Namespace
