Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Crystal Ball conversion, with the Crystal Ball stand-in loaded into the spreadsheet stand-in:
''' the job through the dialog, then the rules of the report it parses and the formulas it builds.
''' </summary>
Public Class CrystalBallTests
    Implements IDisposable

    ''' <summary>
    ''' The add-in is loaded once for the class; its COM add-in connection is what isCBRunning
    ''' checks in the last test.
    ''' </summary>
    Shared Sub New()
        CrystalBall.AddIn.Load(App)
    End Sub

    ''' <summary>
    ''' Runs after each test and closes the dialog and report windows it left open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    Private Shared Function Line(ByVal ParamArray fields() As String) As String
        Return String.Join(vbTab, fields)
    End Function

    ''' <summary>
    ''' Opens the model and converts it as the dialog does, with every element kind checked.
    ''' </summary>
    Private Shared Function Convert(ByVal ParamArray lines() As String) As Excel.Workbook
        ' The conversion is handed an empty ExcelData and finds the opened workbook itself.
        Dim book As Excel.Workbook = OpenBook(lines)
        Dim settings As New ConvertionSettings()
        ' Setting a skip flag makes that kind converted: the unchecked-kinds test sets only
        ' setSkipForecasts, and only the forecast changes.
        settings.setSkipAssumptions(True)
        settings.setSkipForecasts(True)
        settings.setSkipDecVariables(True)
        ' loadtoSheet sends the report to a Conversion report sheet, which the assumption-type
        ' test reads.
        settings.setloadtoSheet(True)
        Call New CrystalBallUtil(settings, New ExcelData(), App).startCrystalBallConversion()
        Return book
    End Function

    Private Shared ReadOnly model() As String = {
        Line("Model!B1", "100"), Line("Model!B2", "10"), Line("Model!B3", "2"), Line("Model!B4", "5"),
        Line("Model!B5", "=B1*B2"), Line("Model!B6", "=CB.Normal(10,2)+1"), Line("Model!B8", "3"),
        Line("@CB", "Assumption", "Model!B1", "Units", "Normal", "Mean=100", "Std. Dev.=B3"),
        Line("@CB", "Assumption", "Model!B2", "Price", "Triangular", "Minimum=8", "Likeliest=10", "Maximum=12"),
        Line("@CB", "Correlation", "Model!B1", "Model!B2", "-0.5"),
        Line("@CB", "Forecast", "Model!B5", "Revenue"),
        Line("@CB", "DecisionVariable", "Model!B8", "Batches", "1", "10", "Discrete", "1")}

    <Fact>
    Public Sub CrystalBallJob_ConvertsTheModel_ReportsIt_AndSavesItUnderTheNewName()
        Dim book As Excel.Workbook = OpenBook(model)
        ' True opens the dialog in the mode that shows the CB group and hides the other one.
        ConverterStart.Open(True)
        Dim form As ATRISKForm = OpenForm(Of ATRISKForm)()
        Assert.True(form.CBGroupBox.Visible And form.CBLabel.Visible)
        Assert.False(form.AtRiskGroupBox.Visible)
        form.assumCheck.Checked = True
        form.forecastCheck.Checked = True
        form.decisionVariablesCheck.Checked = True
        form.generateReportCheck.Checked = True
        form.NewSheet.Checked = True
        form.convertBtn.PerformClick()

        ' The correlated pair takes columns A and B of row 5 of MRCorrelation.
        Assert.Equal("=VoseNormal(100,B3,MRCorrelation!$A$5)", Formula(book, "Model", "B1"))
        Assert.Equal("=VoseTriangle(8,10,12,MRCorrelation!$B$5)", Formula(book, "Model", "B2"))
        Assert.Equal("=VoseOutput(""Revenue"")+B1*B2", Formula(book, "Model", "B5"))
        Assert.Equal("=VoseNormal(10,2)+1", Formula(book, "Model", "B6"))
        ' The decision variable keeps its current value 3 in front of the decision function,
        ' followed by its name, bounds 1 and 10, and step 1.
        Assert.Equal("=3+VoseOptDecisionDiscrete(""Batches"",1,10,1,TRUE)", Formula(book, "Model", "B8"))
        ' Five cells change: B1, B2, B5, B6 and B8.
        Assert.Equal("Number of converted cells:5", App.StatusBar)
        ' The correlation and report sheets are added before Model.
        Assert.Equal({"MRCorrelation", "Conversion report", "Model"}, book.Worksheets.Cast(Of Excel.Worksheet).Select(Function(w) w.Name))
        ' The report window lists the same five cells.
        Assert.Equal(5, OpenForm(Of reportForm)().DataGridView1.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
        ' The book is saved beside the original as BOOK Converted.xlsx.
        Dim saved As Excel.Workbook = App.Workbooks.Open(Path.Combine(Path.GetDirectoryName(book.FullName), "BOOK Converted.xlsx"))
        Assert.Equal("=VoseTriangle(8,10,12,MRCorrelation!$B$5)", Formula(saved, "Model", "B2"))
        ' The saved copy keeps the converted formulas but no @CB definitions.
        Assert.DoesNotContain(saved.AddInData, Function(l) l.StartsWith("@CB"))
    End Sub

    <Fact>
    Public Sub Correlations_FillTheMatrix_ValidateIt_AndFeedOneCopulaColumnPerAssumption()
        ' The second correlation takes its coefficient from C1, which holds 0.3.
        Dim book As Excel.Workbook = Convert(
            Line("S!A1", "1"), Line("S!A2", "1"), Line("S!A3", "1"), Line("S!C1", "0.3"),
            Line("@CB", "Assumption", "S!A1", "X", "Normal", "Mean=0", "Std. Dev.=1"),
            Line("@CB", "Assumption", "S!A2", "Y", "Uniform", "Minimum=0", "Maximum=1"),
            Line("@CB", "Assumption", "S!A3", "Z", "Minimum Extreme", "Likeliest=4", "Scale=1"),
            Line("@CB", "Correlation", "S!A1", "S!A2", "0.5"),
            Line("@CB", "Correlation", "S!A2", "S!A3", "C1"))

        Dim corr As Excel.Worksheet = Sheet(book, "MRCorrelation")
        ' Row 1 of MRCorrelation links the assumption cells in order, one column each, starting
        ' from B.
        Assert.Equal({"='S'!A1", "='S'!A2", "='S'!A3"}, {"B1", "C1", "D1"}.Select(Function(c) corr.Range(c).Formula.ToString))
        ' The matrix in B2:D4 is symmetric with ones on the diagonal. The uncorrelated pair A1 and
        ' A3 gets 0, and the cell coefficient becomes a link to C1 in both places.
        Assert.Equal({"1", "0.5", "0", "0.5", "1", "='S'!C1", "0", "='S'!C1", "1"},
                     {"B2", "C2", "D2", "B3", "C3", "D3", "B4", "C4", "D4"}.Select(Function(c) corr.Range(c).Formula.ToString))
        ' The matrix is validated into B8:D10, and the copula in row 6 is built from that
        ' validated copy; its columns A, B and C feed A1, A2 and A3.
        Assert.Equal("=vosevalidcorrmat($B$2:$D$4)", corr.Range("B8:D10").FormulaArray)
        Assert.Equal("=VoseCopulaMultiNormal($B$8:$D$10)", corr.Range("A6:C6").FormulaArray)
        ' Minimum Extreme with Likeliest 4 and Scale 1 becomes VoseExtValueMin(4,1).
        Assert.Equal({"=VoseNormal(0,1,MRCorrelation!$A$6)", "=VoseUniform(0,1,MRCorrelation!$B$6)", "=VoseExtValueMin(4,1,MRCorrelation!$C$6)"},
                     {"A1", "A2", "A3"}.Select(Function(c) Formula(book, "S", c)))
    End Sub

    <Fact>
    Public Sub AssumptionTypes_BecomeTheirVoseFormulas_OrAreReportedAsUnconvertible()
        Dim book As Excel.Workbook = Convert(
            Line("S!C1", "2"), Line("S!C2", "5"), Line("S!A7", "1"),
            Line("@CB", "Assumption", "S!A1", "E", "Exponential", "Rate=4"),
            Line("@CB", "Assumption", "S!A2", "L", "Lognormal", "Mean=150", "Std. Dev.=10", "Location=50"),
            Line("@CB", "Assumption", "S!A3", "T", "Student's t", "Midpoint=50", "Scale=2", "Deg. Freedom=6"),
            Line("@CB", "Assumption", "S!A4", "D", "Discrete Uniform", "Minimum=C1", "Maximum=C2"),
            Line("@CB", "Assumption", "S!A5", "N", "Negative Binomial", "Probability=0.2", "Shape=3"),
            Line("@CB", "Assumption", "S!A6", "Y", "Yes-No", "Probability of Yes(1)=0.3"),
            Line("@CB", "Assumption", "S!A7", "C", "Custom", "Value=1"),
            Line("@CB", "Assumption", "S!A8", "P", "BetaPERT", "Minimum=1", "Likeliest=2", "Maximum=4"))

        ' Rate 4 becomes 1/4. Lognormal with Location 50 takes 150-50 and a shift of 50. Student's
        ' t with scale 2 and 6 degrees becomes 2*(6/(6-2))^(1/2). Discrete Uniform between C1=2
        ' and C2=5 is spelled out as {2, 3, 4, 5}. Negative Binomial is shifted by its shape 3.
        ' Custom leaves 1 in A7.
        Assert.Equal({"=VoseExpon(1/4)", "=VoseLognormal(150-50,10,,VoseShift(50))", "=VoseStudent3(50,2*(6/(6-2))^(1/2),6)",
                      "=VoseDUniform({2, 3, 4, 5})", "=VoseNegBin(3,0.2,,VoseShift(3))", "=VoseBernoulli(0.3)", "1", "=VosePert(1,2,4)"},
                     {"A1", "A2", "A3", "A4", "A5", "A6", "A7", "A8"}.Select(Function(c) Formula(book, "S", c)))
        ' Report row 8 holds A7: the Custom assumption is shown as Custom(1) before and after, and
        ' is marked as not converted.
        Dim report As Excel.Worksheet = Sheet(book, "Conversion report")
        Assert.Equal("$A$7 Custom(1) Custom(1) Unable to convert", String.Join(" ", {"B8", "C8", "D8", "E8"}.Select(Function(c) report.Range(c).Text)))
    End Sub

    <Fact>
    Public Sub DecisionVariables_TakeTheirBoundsStepAndType_KeepingANumberInTheCell()
        Dim book As Excel.Workbook = Convert(
            Line("S!A1", "5"), Line("S!A2", "7"), Line("S!C1", "20"), Line("S!C2", "2"),
            Line("@CB", "DecisionVariable", "S!A1", "Rate", "0", "C1", "Continuous"),
            Line("@CB", "DecisionVariable", "S!A2", "Size", "C2", "8.5", "Discrete", "C2"))

        ' The current value 5 stays in front; a continuous variable has bounds 0 and C1 but no
        ' step.
        Assert.Equal("=5+VoseOptDecisionContinuous(""Rate"",0,C1,TRUE)", Formula(book, "S", "A1"))
        ' A discrete variable adds its step, here the cell C2, after the bounds.
        Assert.Equal("=7+VoseOptDecisionDiscrete(""Size"",C2,8.5,C2,TRUE)", Formula(book, "S", "A2"))
    End Sub

    <Fact>
    Public Sub CBFunctions_InFormulasAreConverted_UnknownOnesAreLeft()
        ' The forecast on B1 records 20=1 and 21=9, and run preference 54 holds 1.5. C1 holds 53,
        ' and C2 and C3 hold 2 and 4.
        Dim book As Excel.Workbook = Convert(
            Line("S!B1", "=B2*2"), Line("S!C1", "53"), Line("S!C2", "2"), Line("S!C3", "4"),
            Line("S!A1", "=CB.GetForeStatFN(B1,C1)"), Line("S!A2", "=CB.GetForeStatFN(B1,12)"),
            Line("S!A3", "=CB.GetForeStatFN(B1,58)"), Line("S!A4", "=CB.DiscreteUniform(C2,C3)*CB.Exponential(2)"),
            Line("S!A5", "=CB.Foo(1)"), Line("S!A6", "=CB.GetForeStatFN(B1,3)"),
            Line("S!A7", "=CB.GetForeStatFN(B1,C9)"), Line("S!A8", "=CB.BetaPert(1,2,4)"),
            Line("@CB", "Forecast", "S!B1", "Out", "20=1", "21=9"), Line("@CB", "RunPreference", "54", "1.5"))

        ' Statistic 53, read through C1, becomes Cpk with 1 and 9 from the forecast's 20= and 21=
        ' entries, and 12 becomes max minus min. 58 negates a VoseNormal of the two summed defect
        ' probabilities and subtracts the 1.5 from preference 54. DiscreteUniform over C2:C3 lists
        ' 2 to 4. CB.Foo, statistic 3 and the empty C9 are left as written.
        Assert.Equal({"=VoseSixSigmaCpk(B1,1,9)", "=VoseSimMax(B1)-VoseSimMin(B1)",
                      "=-VoseNormal(0,1,VoseSixSigmaProbDefectShiftLower(B1,1,0)+VoseSixSigmaProbDefectShiftUpper(B1,9,0))-1.5",
                      "=VoseDUniform({2, 3, 4})*VoseExpon(1/2)", "=CB.Foo(1)", "=CB.GetForeStatFN(B1,3)", "=CB.GetForeStatFN(B1,C9)", "=VosePert(1,2,4)"},
                     {"A1", "A2", "A3", "A4", "A5", "A6", "A7", "A8"}.Select(Function(c) Formula(book, "S", c)))
        ' The forecast cell itself gets its VoseOutput.
        Assert.Equal("=VoseOutput(""Out"")+B2*2", Formula(book, "S", "B1"))
    End Sub

    <Fact>
    Public Sub UncheckedElementKinds_AreLeftAsTheyAre()
        ' Only forecasts are enabled here, so only B5 changes.
        Dim book As Excel.Workbook = OpenBook(model)
        Dim settings As New ConvertionSettings()
        settings.setSkipForecasts(True)
        Call New CrystalBallUtil(settings, New ExcelData(), App).startCrystalBallConversion()

        Assert.Equal({"100", "10", "=VoseOutput(""Revenue"")+B1*B2", "3"}, {"B1", "B2", "B5", "B8"}.Select(Function(c) Formula(book, "Model", c)))
    End Sub

    ''' <summary>
    ''' A report as the add-in prints it over pages: a heading repeated with "(cont'd)" where a
    ''' block goes on after a page break, and the last block ending the report.
    ''' </summary>
    <Fact>
    Public Sub Report_ContinuedAfterAPageBreak_AndEndingInAnAssumption_IsReadWhole()
        ' Units is split over two blocks, the second headed (cont'd). Price, the last block, ends
        ' the report with its correlation.
        Dim book As Excel.Workbook = OpenBook(
            Line("Model!B1", "100"), Line("Model!B2", "10"),
            Line("Report!A1", "Crystal Ball Report - Full"), Line("Report!A3", "[BOOK.xlsx]Model"),
            Line("Report!A5", "Assumption: Units"), Line("Report!J5", "Cell: B1"),
            Line("Report!B7", "Normal distribution with parameters:"), Line("Report!C8", "Mean"), Line("Report!E8", "100"),
            Line("Report!A9", "Assumption: Units (cont'd)"), Line("Report!C11", "Std. Dev."), Line("Report!E11", "5"),
            Line("Report!B13", "Correlated with:"), Line("Report!C14", "Price (B2)"), Line("Report!H14", "-0.5"),
            Line("Report!A16", "Assumption: Price"), Line("Report!J16", "Cell: B2"),
            Line("Report!B18", "Uniform distribution with parameters:"), Line("Report!C19", "Minimum"), Line("Report!E19", "8"),
            Line("Report!C20", "Maximum"), Line("Report!E20", "12"),
            Line("Report!B22", "Correlated with:"), Line("Report!C23", "Units (B1)"), Line("Report!H23", "-0.5"))
        Dim data As New ExcelData()
        ' The parse reads the report from the sheet set here and converts cells of this input
        ' workbook.
        data.setInputWorkbook(book)
        data.setConversionReportSheet(Sheet(book, "Report"))
        Dim settings As New ConvertionSettings()
        settings.setSkipAssumptions(True)
        Dim util As New CrystalBallUtil(settings, data, App)
        ' The Std. Dev. of 5 in the continued block completes Units, and the final block still
        ' reaches Price.
        Assert.True(util.parsereport())

        Assert.Equal({"=VoseNormal(100,5,MRCorrelation!$A$5)", "=VoseUniform(8,12,MRCorrelation!$B$5)"}, {"B1", "B2"}.Select(Function(c) Formula(book, "Model", c)))
        ' detectCategory reads the row number stored under reportrow and tags a continued forecast
        ' heading as forecast_c.
        Sheet(book, "Report").Range("A30").Value = "Forecast: Revenue (cont'd)"
        Dim map As New StringMap()
        map.addElement("reportrow", "30")
        util.detectCategory(map)
        Assert.Equal("forecast_c", map.findElement("category"))
    End Sub

    <Fact>
    Public Sub ReportSheetNumberStillInUse_IsSkipped_AndAFailedSaveIsShown_LeavingAlertsOn()
        ' An existing sheet named Conversion report (1) pushes the report to (2).
        Dim book As Excel.Workbook = OpenBook(Line("#sheet", "Conversion report (1)"), Line("Model!B1", "=CB.Normal(10,2)"))
        Dim folder As String = Path.GetDirectoryName(book.FullName)
        ' A folder with the target file's name makes the save fail, which is shown in one message
        ' box.
        Directory.CreateDirectory(Path.Combine(folder, "BOOK Converted.xlsx"))
        Dim settings As New ConvertionSettings()
        settings.setloadtoSheet(True)
        settings.setConvertedName(Path.Combine(folder, "BOOK Converted"))
        settings.setConvertedExt("xlsx")
        Assert.Equal(1, MessageBoxesShownBy(Sub() Call New CrystalBallUtil(settings, New ExcelData(), App).startCrystalBallConversion()))

        Assert.Equal("VoseNormal(10,2)", Sheet(book, "Conversion report (2)").Range("D2").Text)
        ' Alerts are on again after the failed save.
        Assert.True(App.DisplayAlerts)
    End Sub

    <Fact>
    Public Sub CrystalBall_CountsAsRunningOnlyWhileItsAddInIsConnected()
        Dim util As New CrystalBallUtil(New ConvertionSettings(), New ExcelData(), App)
        ' The add-in loaded for the class is connected, so the check passes.
        Assert.True(util.isCBRunning())
        For Each addIn As Microsoft.Office.Core.COMAddIn In App.COMAddIns
            addIn.Connect = False
        Next
        Assert.False(util.isCBRunning())
        ' Reconnected so later tests find the add-in running.
        For Each addIn As Microsoft.Office.Core.COMAddIn In App.COMAddIns
            addIn.Connect = True
        Next
    End Sub

End Class
