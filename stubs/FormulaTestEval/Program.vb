' Stand-in for the maker's formula test program (FormulaTestEval.exe): a small window where a formula and
' attribute values are typed and the result is shown, evaluated by the plug-in's kernel as it evaluates
' the formulas of the display representations (OOCKernel.Application.OOCFormulaEvalJS).
Public Module Program

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New F_FormulaTestEval())
    End Sub

End Module

''' <summary>The formula, the attribute values (one "NAME=Wert" a line) and the result.</summary>
Public Class F_FormulaTestEval
    Inherits Form

    Private ReadOnly TXT_Formula As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly TXT_Attributes As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly TXT_Result As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill}
    Private WithEvents CMD_Eval As New Button With {.Text = "Auswerten", .Dock = DockStyle.Fill}

    Public Sub New()
        Text = "OOC Formeltest"
        ClientSize = New Size(520, 420)
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 7}
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 40))
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 40))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 20))
        grid.Controls.Add(New Label With {.Text = "Formel:", .AutoSize = True})
        grid.Controls.Add(TXT_Formula)
        grid.Controls.Add(New Label With {.Text = "Attributwerte (NAME=Wert, eine Zeile je Attribut):", .AutoSize = True})
        grid.Controls.Add(TXT_Attributes)
        grid.Controls.Add(CMD_Eval)
        grid.Controls.Add(New Label With {.Text = "Ergebnis:", .AutoSize = True})
        grid.Controls.Add(TXT_Result)
        Controls.Add(grid)
    End Sub

    Private Sub CMD_Eval_Click(sender As Object, e As EventArgs) Handles CMD_Eval.Click
        Dim atts As New Microsoft.VisualBasic.Collection
        For Each line As String In TXT_Attributes.Lines
            Dim pos As Integer = line.IndexOf("="c)
            If pos <= 0 Then Continue For
            Dim att As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute(line.Substring(0, pos).Trim(), line.Substring(pos + 1))
            If Not atts.Contains(att.Key) Then atts.Add(att, att.Key)
        Next
        Try
            Using kernel As New TORTERIO.OOC.OOCKernel.Application(Nothing, {0.0, 0.0, 0.0, 0.0})
                TXT_Result.Text = kernel.OOCFormulaEvalJS(TXT_Formula.Text, atts, Nothing, 0)
            End Using
        Catch ex As Exception
            TXT_Result.Text = "Fehler: " & ex.Message
        End Try
    End Sub

End Class
