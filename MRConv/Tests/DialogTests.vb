Imports Excel = Microsoft.Office.Interop.Excel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The converter's jobs as its host starts them: the dialog, @RISK conversions, the report and
''' named-ranges windows, the report outputs, the save under the new name and the help button.
''' </summary>
Public Class DialogTests
    Implements IDisposable

    ''' <summary>
    ''' Pages requested by the help button, in order; the help test clears it before use.
    ''' </summary>
    Private Shared ReadOnly helpPages As New List(Of String)

    Shared Sub New()
        ' The help macro is registered on the application, so each run records the page it is
        ' given and returns True.
        Excel.ApplicationClass.RegisterMacro("LantarioMRHelpLaunch", Function(args)
                                                                         helpPages.Add(args(0).ToString)
                                                                         Return True
                                                                     End Function)
    End Sub

    ''' <summary>
    ''' Closes every window a test left open, so the next OpenForm finds only its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    ''' <summary>
    ''' Sheet1 mixes convertible calls, a Corrmat pair through the name M over D1:E2 and an
    ''' unsupported RiskTheoMean. Sheet2 holds one call that only an all-sheets run converts.
    ''' </summary>
    Private Shared ReadOnly model() As String = {
        "#sheet" & vbTab & "Sheet1",
        "Sheet1!B1" & vbTab & "=RiskNormal(10,2)",
        "Sheet1!B2" & vbTab & "=RiskTriang(1,2,3,RiskName(""T""),RiskTruncate(1.5,))",
        "Sheet1!B3" & vbTab & "=RiskUniform(0,1,RiskCorrmat(M,1))",
        "Sheet1!B4" & vbTab & "=RiskUniform(0,2,RiskCorrmat(M,2))",
        "Sheet1!B5" & vbTab & "=RiskOutput(""Profit"")+B1*B2",
        "Sheet1!B6" & vbTab & "=RiskMean(B5)",
        "Sheet1!B7" & vbTab & "=RiskTheoMean(B1)",
        "Sheet1!D1" & vbTab & "1", "Sheet1!E1" & vbTab & "0.5", "Sheet1!D2" & vbTab & "0.5", "Sheet1!E2" & vbTab & "1",
        "#sheet" & vbTab & "Sheet2",
        "Sheet2!A1" & vbTab & "=RiskPoisson(3)",
        "#name" & vbTab & "M" & vbTab & "=Sheet1!$D$1:$E$2"}

    ''' <summary>
    ''' Opens the dialog for @RISK, sets its options and presses Convert.
    ''' </summary>
    Private Shared Sub Convert(ByVal allSheets As Boolean, ByVal showReport As Boolean, ByVal toSheet As Boolean, ByVal toBook As Boolean, ByVal rename As Boolean)
        ' False opens the dialog in the mode that shows the AtRisk group.
        ConverterStart.Open(False)
        Dim form As ATRISKForm = OpenForm(Of ATRISKForm)()
        form.allSheetsRadio.Checked = allSheets
        form.activeSheetRadio.Checked = Not allSheets
        form.generateReportCheck.Checked = showReport
        ' Report output is on when it goes to either a sheet or a workbook.
        form.OutputReportToExcel.Checked = toSheet Or toBook
        form.NewSheet.Checked = toSheet
        form.NewWorkbook.Checked = toBook
        form.RenameConvertedFile.Checked = rename
        form.convertBtn.PerformClick()
    End Sub

    <Fact>
    Public Sub Dialog_ProposesNewName_ShowsItsConversion_EnablesControls_AndCancelCloses()
        OpenBook("Sheet1!A1" & vbTab & "1")
        ConverterStart.Open(False)
        Dim form As ATRISKForm = OpenForm(Of ATRISKForm)()

        ' The proposed name is the book's name followed by Converted.
        Assert.Equal("BOOK Converted", form.NewName.Text)
        Assert.True(form.AtRiskGroupBox.Visible And form.AtRiskLabel.Visible)
        Assert.False(form.CBGroupBox.Visible Or form.CBLabel.Visible)
        Assert.Equal("Only the active worksheet", form.activeSheetRadio.Text)
        form.OutputReportToExcel.Checked = False
        form.RenameConvertedFile.Checked = False
        ' Unchecking report output disables both targets, and unchecking rename disables the name.
        Assert.False(form.NewSheet.Enabled Or form.NewWorkbook.Enabled Or form.NewName.Enabled)
        form.RenameConvertedFile.Checked = True
        Assert.True(form.NewName.Enabled)

        form.cancelBtn.PerformClick()
        ' Cancel closes the dialog, so none is open afterwards.
        Assert.Null(OpenForm(Of ATRISKForm)())
    End Sub

    <Fact>
    Public Sub ConvertActiveSheet_RewritesRiskCalls_KeepsWhatItCannot_AndBuildsTheCopula()
        Dim book As Excel.Workbook = OpenBook(model)
        Convert(False, False, False, False, False)

        Assert.Equal("=VoseNormal(10,2)", Formula(book, "Sheet1", "B1"))
        Assert.Equal("=VoseInput(""T"")+VoseTriangle(1,2,3,,VoseXBounds(1.5,))", Formula(book, "Sheet1", "B2"))
        ' The two corrmat positions take columns A and B of row 1.
        Assert.Equal("=VoseUniform(0,1,'MRCorrelation(0)'!$A$1)", Formula(book, "Sheet1", "B3"))
        Assert.Equal("=VoseUniform(0,2,'MRCorrelation(0)'!$B$1)", Formula(book, "Sheet1", "B4"))
        Assert.Equal("=VoseOutput(""Profit"")+B1*B2", Formula(book, "Sheet1", "B5"))
        Assert.Equal("=VoseSimMean(B5)", Formula(book, "Sheet1", "B6"))
        Assert.Equal("=RiskTheoMean(B1)", Formula(book, "Sheet1", "B7"))
        ' The copula refers to the matrix through the name M as written.
        Assert.Equal("=VoseCopulaMultiNormal(M)", Sheet(book, "MRCorrelation(0)").Range("B1").FormulaArray)
        ' Only the active sheet was converted.
        Assert.Equal("=RiskPoisson(3)", Formula(book, "Sheet2", "A1"))
        ' Six of Sheet1's seven cells convert; B7 does not.
        Assert.Equal("Number of converted cells:6", App.StatusBar)
        Assert.True(Launcher.m_bUseProgress)
        Assert.Equal(IntPtr.Zero, ConversionProgress.m_ProgressWnd)
        ' The report holds all seven cells, the kept one included.
        Assert.Equal(7, Launcher.reportModel.getDataSource().Count)
    End Sub

    <Fact>
    Public Sub ConvertAllSheets_ConvertsEverySheet_AndRemovesAnEmptyCorrelationSheet()
        Dim book As Excel.Workbook = OpenBook("Sheet1!A1" & vbTab & "=RiskBinomial(10,0.5)", "Sheet2!C3" & vbTab & "=RiskExpon(4)+1")
        Convert(True, False, False, False, False)

        Assert.Equal("=VoseBinomial(10,0.5)", Formula(book, "Sheet1", "A1"))
        Assert.Equal("=VoseExpon(4)+1", Formula(book, "Sheet2", "C3"))
        ' With no correlation, the correlation sheet is removed again.
        Assert.Equal({"Sheet1", "Sheet2"}, book.Worksheets.Cast(Of Excel.Worksheet).Select(Function(w) w.Name))
    End Sub

    <Fact>
    Public Sub ReportWindows_ListTheCells_AndTheNamesNotRecognisedOrDuplicated()
        ' Weights names a number rather than a range, and Twice is defined twice.
        OpenBook("Sheet1!A1" & vbTab & "=RiskUniform(0,1,RiskCorrmat(Weights,1))", "Sheet1!A2" & vbTab & "=RiskTheoMax(A1)",
                 "#name" & vbTab & "Weights" & vbTab & "=0.5", "#name" & vbTab & "Twice" & vbTab & "=Sheet1!$A$1",
                 "#name" & vbTab & "Twice" & vbTab & "=Sheet1!$A$2")
        Convert(False, True, False, False, False)

        Dim report As reportForm = OpenForm(Of reportForm)()
        Dim rows = report.DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).ToList()
        ' There is one row per cell; A2 keeps its formula, shown the same as original and
        ' converted.
        Assert.Equal(2, rows.Count)
        Assert.Equal({"Sheet1", "$A$2", "=RiskTheoMax(A1)", "=RiskTheoMax(A1)"},
                     Enumerable.Range(0, 4).Select(Function(i) rows(1).Cells(i).Value.ToString))
        Dim names As ReportAdvancedForm = OpenForm(Of ReportAdvancedForm)()
        Assert.Equal({"Weights The name is not recognized", "Twice Duplicate names found"},
                     names.ListView_Errors.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(1).Text))
    End Sub

    <Fact>
    Public Sub Report_GoesToNumberedSheetsAndWorkbookFiles_AndTheBookIsSavedUnderItsNewName()
        Dim book As Excel.Workbook = OpenBook("Sheet1!A1" & vbTab & "=RiskNormal(0,1)")
        Dim folder As String = Path.GetDirectoryName(book.FullName)
        ' Runs 1 and 2 send the report to sheets and runs 3 and 4 to workbooks; only run 1 saves
        ' the book under its new name.
        For run As Integer = 1 To 4
            ' Each run converts the active sheet, so Sheet1 is activated again after reports were
            ' added.
            Sheet(book, "Sheet1").Activate()
            Sheet(book, "Sheet1").Range("A1").Formula = "=RiskNormal(" & run & ",1)"
            Convert(False, False, run <= 2, run > 2, run = 1)
        Next

        ' Run 1's sheet is Conversion report; run 2's is numbered (1) and holds RiskNormal(2,1).
        Dim report As Excel.Worksheet = Sheet(book, "Conversion report (1)")
        Assert.Equal({"Worksheet name", "Cell location", "Original", "Converted", "Convertion comments"},
                     {"A1", "B1", "C1", "D1", "E1"}.Select(Function(c) report.Range(c).Text.ToString))
        Assert.Equal({"Sheet1", "$A$1", "RiskNormal(2,1)", "VoseNormal(2,1)", "success"},
                     {"A2", "B2", "C2", "D2", "E2"}.Select(Function(c) report.Range(c).Text.ToString))
        Assert.NotNull(Sheet(book, "Conversion report"))
        ' Run 3's workbook is saved as Conversion report .xlsx, and run 4's is open as Conversion
        ' report (1).xlsx with RiskNormal(4,1).
        Assert.True(IO.File.Exists(Path.Combine(folder, "Conversion report .xlsx")))
        Dim file As Excel.Workbook = App.Workbooks("Conversion report (1).xlsx")
        Assert.Equal("RiskNormal(4,1)", Sheet(file, "Sheet1").Range("C2").Text)

        ' The copy saved by run 1 holds that run's conversion.
        Dim saved As Excel.Workbook = App.Workbooks.Open(Path.Combine(folder, "BOOK Converted.xlsx"))
        Assert.Equal("=VoseNormal(1,1)", Formula(saved, "Sheet1", "A1"))
    End Sub

    <Fact>
    Public Sub ReportSheetNumberStillInUse_IsSkipped_AndFailuresAreShown_LeavingAlertsAndCalculationOn()
        ' The existing Conversion report (1) sheet sends the report to (2).
        Dim book As Excel.Workbook = OpenBook("#sheet" & vbTab & "Conversion report (1)", "#sheet" & vbTab & "Sheet1", "Sheet1!A1" & vbTab & "=RiskNormal(0,1)")
        ' A folder with the converted file's name makes the save fail and show one message box.
        Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(book.FullName), "BOOK Converted.xlsx"))
        Sheet(book, "Sheet1").Activate()
        Assert.Equal(1, MessageBoxesShownBy(Sub() Convert(False, False, True, False, True)))
        Assert.Equal("VoseNormal(0,1)", Sheet(book, "Conversion report (2)").Range("D2").Text)
        Assert.True(App.DisplayAlerts)

        Sheet(book, "Sheet1").Activate()
        ' A Cpk of the empty Z99 makes this run show one message box, after which calculation is
        ' automatic again.
        Sheet(book, "Sheet1").Range("A2").Formula = "=RiskCpk(Z99)"
        Assert.Equal(1, MessageBoxesShownBy(Sub() Convert(False, False, False, False, False)))
        Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, App.Calculation)
    End Sub

    <Fact>
    Public Sub Help_AsksTheHostForThePageOfTheConversion()
        OpenBook("Sheet1!A1" & vbTab & "1")
        ' Pages from earlier tests are dropped.
        helpPages.Clear()
        ConverterStart.Open(False)
        OpenForm(Of ATRISKForm)().Button1.PerformClick()
        ' Closing the first dialog lets OpenForm find the second one, opened for the other model
        ' kind.
        CloseForms()
        ConverterStart.Open(True)
        OpenForm(Of ATRISKForm)().Button1.PerformClick()

        ' Each mode asks for its own page.
        Assert.Equal({"Help_on_ModelRisk\AtRISK_model_converter.htm", "Help_on_ModelRisk\Crystal_Ball_model_converter.htm"}, helpPages)
    End Sub

End Class
