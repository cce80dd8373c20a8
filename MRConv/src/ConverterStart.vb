''' <summary>
''' The entry that the spreadsheet program calls to open the converter for one conversion.
''' </summary>
Public Class ConverterStart

    ''' <summary>
    ''' Opens the dialog for a Crystal Ball model when crystalBall is True, otherwise for an @RISK
    ''' model. With no workbook open, IsAllowed says so and nothing opens.
    ''' </summary>
    Public Shared Sub Open(ByVal crystalBall As Boolean)
        If Not ATRISKForm.IsAllowed() Then Exit Sub

        Dim form As ATRISKForm = My.Forms.ATRISKForm
        form.AtRiskConv = Not crystalBall
        form.CrystalBallConv = crystalBall
        form.AtRiskGroupBox.Visible = Not crystalBall
        form.AtRiskLabel.Visible = Not crystalBall
        form.CBGroupBox.Visible = crystalBall
        form.CBLabel.Visible = crystalBall
        form.Show()
    End Sub

End Class
