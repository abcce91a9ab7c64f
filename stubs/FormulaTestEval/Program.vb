' Stand-in for the outside formula tester FormulaTestEval.exe: a window that evaluates an arithmetic formula. Not the real product.

Module Program

    ''' <summary>Formula box, result box; the result follows every change of the formula.</summary>
    Private Class FormulaForm
        Inherits Form

        Private ReadOnly TXT_Formula As New TextBox
        Private ReadOnly TXT_Result As New TextBox
        Private ReadOnly pTable As New DataTable

        Public Sub New(Formula As String)
            Me.Text = "FormulaTestEval"
            Me.ClientSize = New Size(480, 96)
            Dim lblF As New Label With {.Text = "Formel:", .Location = New Point(8, 12), .AutoSize = True}
            Dim lblR As New Label With {.Text = "Ergebnis:", .Location = New Point(8, 52), .AutoSize = True}
            TXT_Formula.SetBounds(80, 8, 390, 24)
            TXT_Formula.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            TXT_Result.SetBounds(80, 48, 390, 24)
            TXT_Result.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            TXT_Result.ReadOnly = True
            Me.Controls.AddRange(New Control() {lblF, TXT_Formula, lblR, TXT_Result})
            AddHandler TXT_Formula.TextChanged, Sub() TXT_Result.Text = Evaluate(TXT_Formula.Text)
            TXT_Formula.Text = Formula
        End Sub

        ' The value of the formula (DataTable expression syntax: + - * / %, parentheses, comparisons, IIF ...), or the error text.
        Private Function Evaluate(Formula As String) As String
            If String.IsNullOrWhiteSpace(Formula) Then Return ""
            Try
                Dim v As Object = pTable.Compute(Formula, "")
                Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return "Fehler: " & ex.Message
            End Try
        End Function
    End Class

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.Run(New FormulaForm(String.Join(" ", args)))
    End Sub

End Module
