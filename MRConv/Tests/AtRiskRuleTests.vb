Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The rules of the @RISK conversion, one cell at a time through AtRiskUtil.processCell on the
''' spreadsheet stand-in, and the formula helpers they rest on.
''' </summary>
Public Class AtRiskRuleTests

    ''' <summary>
    ''' D1 and E2 hold 1, the diagonal of the D1:E2 matrix used by the corrmat tests. C1 holds 2,
    ''' which is read both as a shift and as a matrix position. The name Missing refers to #REF! and
    ''' so to no range.
    ''' </summary>
    Private ReadOnly book As Excel.Workbook = OpenBook("Sheet1!D1" & vbTab & "1", "Sheet1!E2" & vbTab & "1", "Sheet1!C1" & vbTab & "2",
                                                       "#name" & vbTab & "Missing" & vbTab & "=#REF!")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test works on its own workbook and data.
    ''' </summary>
    Private ReadOnly data As New ExcelData()
    Private ReadOnly util As AtRiskUtil
    ''' <summary>
    ''' The correlation and output maps live as long as the instance, so they carry over between
    ''' Convert calls within one test.
    ''' </summary>
    Private ReadOnly correlations As New StringMap()
    Private ReadOnly outputs As New StringMap()
    ''' <summary>
    ''' Each Convert call replaces this map, so findElement on it reads only what the latest
    ''' conversion recorded, such as a comment or the notProcessed flag.
    ''' </summary>
    Private map As StringMap

    Public Sub New()
        data.setMasterWorkbook(book)
        data.setCurrentWorksheet(Sheet(book, "Sheet1"))
        ' The correlation sheet has to exist before any conversion, because corrmat and DepC
        ' conversions write their references into 'MRCorrelation(0)'.
        Call New Util(New ConvertionSettings()).createCorrelationSheet(data)
        ' reportModel is shared, so a fresh one keeps names reported by earlier tests out of
        ' reportListWrongNames.
        Launcher.reportModel = New ReportModel()
        util = New AtRiskUtil(New ConvertionSettings(), data, App)
    End Sub

    ''' <summary>
    ''' Writes formula into cell of Sheet1 and returns what processCell makes of it.
    ''' </summary>
    Private Function Convert(ByVal formula As String, Optional ByVal cell As String = "B5") As String
        ' Statistic tests pass C5, so the converted formula refers to B5 from another cell.
        Dim r As Excel.Range = Sheet(book, "Sheet1").Range(cell)
        r.Formula = formula
        map = New StringMap()
        Return util.processCell(r, map, correlations, outputs)
    End Function

    <Fact>
    Public Sub Distributions_TakeTheirVoseNameAndArgumentOrder()
        Assert.Equal("=VoseNormal(10,B2)", Convert("=RiskNormal(10,B2)"))
        Assert.Equal("=VosePert(1,2,3)*2", Convert("=RiskPert(1,2,3)*2"))
        ' JohnsonSU keeps its first two arguments and swaps the last two: (1,2,3,4) becomes
        ' (1,2,4,3).
        Assert.Equal("=VoseJohnsonU(1,2,4,3)", Convert("=RiskJohnsonSU(1,2,3,4)"))
        ' Frechet(1,3,2) becomes a GEV: 3+1 adds the first argument to the second, 3/2 divides the
        ' second by the third, and 1/2 is one over the third.
        Assert.Equal("=VoseGEV(3+1,3/2,1/2)", Convert("=RiskFrechet(1,3,2)"))
        ' The Trigen percentiles 10 and 90 are written as fractions, 10/100 and 90/100.
        Assert.Equal("=VoseTriangleAlt(1,2,3,10/100,90/100)", Convert("=RiskTrigen(1,2,3,10,90)"))
        Assert.Equal("=VoseStepUniform(1,6,1)", Convert("=riskintuniform(1,6)"))
        ' DoubleTriang's probability 0.5 is placed between a 0 and a 1 after the three points.
        Assert.Equal("=VoseSplitTriangle(1,2,3,0,0.5,1)", Convert("=RiskDoubleTriang(1,2,3,0.5)"))
        Assert.Equal("=VoseDiscrete({1,2},{0.5,0.5})", Convert("=RiskDiscrete({1,2},{0.5,0.5})"))
        ' Vary(2,1,3) is read as base 2 between 1 and 3 and reordered to a Triangle of minimum,
        ' base and maximum; it also leaves the default-interpretation comment in map.
        Assert.Equal("=VoseTriangle(1,2,3)", Convert("=RiskVary(2,1,3)"))
        Assert.Equal("Interpreted using the default Triangle distribution", map.findElement("comment"))
        ' Distributions nested as Splice arguments take the Object form of their Vose name.
        Assert.Equal("=VoseSplice(VoseNormalObject(1,2),VoseExponObject(3),5)", Convert("=RiskSplice(RiskNormal(1,2),RiskExpon(3),5)"))
        ' None of these conversions wrote to the correlation sheet, so a far cell of it stays
        ' empty.
        Assert.Null(Sheet(book, "MRCorrelation(0)").Range("V100").Value)
    End Sub

    <Fact>
    Public Sub OptionalArguments_BecomeInputShiftAndBounds()
        ' Name and Units leave the distribution and become a VoseInput added in front of it.
        Assert.Equal("=VoseInput(""Cost"",""EUR"")+VoseNormal(1,2)", Convert("=RiskNormal(1,2,RiskName(""Cost""),RiskUnits(""EUR""))"))
        ' The shift goes into the fourth argument, leaving the third empty.
        Assert.Equal("=VoseNormal(1,2,,VoseShift(C1))", Convert("=RiskNormal(1,2,RiskShift(C1))"))
        ' Loglogistic(2.5,3,4) reverses to (4,3), and its first argument joins the shift: 2.5 plus
        ' Shift(1) gives VoseShift(2.5+1).
        Assert.Equal("=VoseLoglogistic(4,3,,VoseShift(2.5+1))", Convert("=RiskLoglogistic(2.5,3,4,RiskShift(1))"))
        Assert.Equal("=VoseLoglogistic(4,3,,VoseShift(C1+1))", Convert("=RiskLoglogistic(C1,3,4,RiskShift(1))"))
        ' Truncate gives value bounds and TruncateP gives probability bounds; an empty lower bound
        ' stays empty.
        Assert.Equal("=VoseNormal(1,2,,VoseXBounds(0,5),VosePBounds(,0.9))", Convert("=RiskNormal(1,2,RiskTruncate(0,5),RiskTruncateP(,0.9))"))
        ' A parenthesis inside a quoted name does not end the Name call.
        Assert.Equal("=VoseInput(""a)b"")+VoseNormal(1,2)", Convert("=RiskNormal(1,2,RiskName(""a)b""))"))
    End Sub

    <Fact>
    Public Sub OutputsAndStatistics_BecomeVoseOutputAndSimulationFunctions()
        ' The output's second argument moves to the third place, leaving the second empty.
        Assert.Equal("=VoseOutput(""Profit"",,""A"")+C1", Convert("=RiskOutput(""Profit"",""A"")+C1"))
        Assert.Equal("=VoseSimMean(B5,2)", Convert("=RiskMean(B5,2)", "C5"))
        Assert.Equal("=VoseSimMSE(B5)", Convert("=RiskStdErrOfMean(B5)", "C5"))
        ' Range becomes max minus min, wrapped in parentheses.
        Assert.Equal("=(VoseSimMax(B5)-VoseSimMin(B5))", Convert("=RiskRange(B5)", "C5"))
        ' TargetD(B5,3) becomes one minus the probability at 3. PercentileD likewise becomes the
        ' percentile at 1-0.9.
        Assert.Equal("=(1-VoseSimProbability(B5,3))", Convert("=RiskTargetD(B5,3)", "C5"))
        Assert.Equal("=VoseSimPercentile(B5,1-0.9)", Convert("=RiskPercentileD(B5,0.9)", "C5"))
        Assert.Equal("=VoseSimCorrelation(B5,C1,1)", Convert("=RiskCorrel(B5,C1,1)", "C5"))
        ' DataCorrel's third argument picks the measure: 1 gives CORREL and 2 gives VoseSpearman.
        Assert.Equal("=CORREL(D1:D9,E1:E9)", Convert("=RiskDataCorrel(D1:D9,E1:E9,1)", "C5"))
        Assert.Equal("=VoseSpearman(D1:D9,E1:E9)", Convert("=RiskDataCorrel(D1:D9,E1:E9,2)", "C5"))
    End Sub

    <Fact>
    Public Sub SixSigma_ReadsTheOutputBeforeAndAfterItIsConverted()
        ' B5 is written without conversion, so the first Cpk finds the limits 1 and 10 in the
        ' unconverted output.
        Sheet(book, "Sheet1").Range("B5").Formula = "=RiskOutput(""Y"",,,RiskSixSigma(1,10,5,1.5,6))"
        Assert.Equal("=VoseSixSigmaCpk($B$5,1,10)", Convert("=RiskCpk($B$5)", "C5"))
        ' After B5 is converted with limits 2 and 20, Cpk reads them from the converted formula.
        Convert("=RiskOutput(""Y"",,,RiskSixSigma(2,20,5,1.5,6))")
        Assert.Equal("=VoseSixSigmaCpk($B$5,2,20)", Convert("=RiskCpk($B$5)", "C5"))
    End Sub

    <Fact>
    Public Sub WhatCannotBeConverted_KeepsItsFormulaWithAComment()
        Assert.Equal("=RiskTheoMean(B1)", Convert("=RiskTheoMean(B1)"))
        ' Unsupported functions keep their formula and set the notProcessed flag.
        Assert.Equal("true", map.findElement("notProcessed"))
        ' Seed, NormalAlt and Copula are kept as written and only get a comment.
        Assert.Equal("=RiskSeed(3)", Convert("=RiskSeed(3)"))
        Assert.Equal("Deleted. Not necessary for model", map.findElement("comment"))
        Assert.Equal("=RiskNormalAlt(5%,1,95%,2)", Convert("=RiskNormalAlt(5%,1,95%,2)"))
        Assert.Equal("Consider using standard distribution parameters", map.findElement("comment"))
        Assert.Equal("=RiskCopula(1,2)", Convert("=RiskCopula(1,2)"))
        Assert.Equal("See LantarioCopulaXxx functions in CYDAZO", map.findElement("comment"))
    End Sub

    <Fact>
    Public Sub Corrmat_FillsItsRowWithTheMatrix_ThenTheCopula()
        ' Matrix position 1 takes column A of the correlation row.
        Assert.Equal("=VoseUniform(0,1,'MRCorrelation(0)'!$A$1)", Convert("=RiskUniform(0,1,RiskCorrmat(D1:E2,1))", "B5"))
        ' The position can be a cell: C1 holds 2, so this variable takes column B.
        Assert.Equal("=VoseUniform(0,2,'MRCorrelation(0)'!$B$1)", Convert("=RiskUniform(0,2,RiskCorrmat(D1:E2,C1))", "B6"))
        Dim row As Excel.Range = Sheet(book, "MRCorrelation(0)").Range("A1:B1")
        ' Until the copulas are built, the row holds the matrix reference as an array formula.
        Assert.Equal("'Sheet1'!D1:E2", row.FormulaArray)

        ' createMRCopulas turns the row into a multivariate copula over the same matrix, spread
        ' across the row's cells.
        util.createMRCopulas()
        Assert.Equal("=VoseCopulaMultiNormal('Sheet1'!D1:E2)", row.FormulaArray)
        Assert.Equal("=VoseCopulaMultiNormal('Sheet1'!D1:E2)", row.Offset(0, 1).Formula)
        ' Converting another variable of the same matrix afterwards does not overwrite the built
        ' copula.
        Convert("=RiskUniform(0,3,RiskCorrmat(D1:E2,1))", "B7")
        Assert.Equal("=VoseCopulaMultiNormal('Sheet1'!D1:E2)", row.FormulaArray)
    End Sub

    <Fact>
    Public Sub DepC_PairSharesARowWithItsCoefficient_ThenTheTwoVariableCopula()
        ' IndepC names the pair and takes column A; DepC with the same name takes column B beside
        ' it.
        Assert.Equal("=VoseNormal(0,1,'MRCorrelation(0)'!$A$1)", Convert("=RiskNormal(0,1,RiskIndepC(""Pair""))", "B5"))
        Assert.Equal("=VoseNormal(5,1,'MRCorrelation(0)'!$B$1)", Convert("=RiskNormal(5,1,RiskDepC(""Pair"",0.8))", "B6"))
        util.createMRCopulas()
        ' The pair's coefficient 0.8 becomes a two-variable copula over the row.
        Assert.Equal("=VoseCopulaBiNormal(0.8)", Sheet(book, "MRCorrelation(0)").Range("A1:B1").FormulaArray)
    End Sub

    <Fact>
    Public Sub CorrmatOfANameThatIsNoRange_IsReportedAsNotRecognised()
        ' Missing refers to #REF!, so it is no range and lands in the report's wrong-names list.
        Convert("=RiskNormal(0,1,RiskCorrmat(Missing,1))")
        Assert.Equal("Missing", Launcher.reportModel.reportListWrongNames.getKey(1))
    End Sub

    <Fact>
    Public Sub CleanupFormula_TrimsEveryTrailingSeparatorAndCloses()
        Dim f As String = "VoseNormal(1,2,,"
        ' cleanupformula changes its argument in place, dropping every trailing comma and adding
        ' the closing parenthesis.
        util.cleanupformula(f)
        Assert.Equal("VoseNormal(1,2)", f)
    End Sub

    <Fact>
    Public Sub ExtractParameter_KeepsNestedCallsQuotesAndArrays_AndTellsEmptyFromMissing()
        Dim f As String = "F(G(1,2),""a,b"",{1,2},,x)"
        ' Indices start at 1. An empty argument comes back as a single space and an index past the
        ' last as an empty string, so the two can be told apart.
        Assert.Equal({"G(1,2)", """a,b""", "{1,2}", " ", "x", ""}, Enumerable.Range(1, 6).Select(Function(i) util.extractParameter(f, i).ToString))
        ' A string with no call has no arguments.
        Assert.Equal("", util.extractParameter("no call", 1))
        ' All five arguments of F are counted, the empty one included; F() has none.
        Assert.Equal(5, util.totalNumberOfParameters(f))
        Assert.Equal(0, util.totalNumberOfParameters("F()"))
    End Sub

    <Fact>
    Public Sub HasAtRiskC_MatchesOnlyAWholeFunctionNameAtTheStart()
        ' Matching ignores case, needs a known function name and fails when the name does not
        ' start the string.
        Assert.True(util.hasAtRiskC("riskcumuld(1,2)"))
        Assert.True(util.hasAtRiskC("RiskStdErrOfMean(B5)"))
        Assert.False(util.hasAtRiskC("RiskFoo(1)"))
        Assert.False(util.hasAtRiskC("1+RiskNormal(1,2)"))
    End Sub

    <Fact>
    Public Sub StringMap_ReplacesInPlace_ClearsByName_AndReportsMissingNames()
        Dim m As New StringMap()
        m.addElement("a", "1")
        m.addElement("b", "2")
        ' A second add of a keeps its index 1 and replaces its value, so the size stays 2.
        m.addElement("a", "3")
        Assert.Equal({2, 1}, {m.getSize(), m.getElementIndex("a")})
        Assert.Equal("3", m.findElement("a"))
        ' Clearing a leaves the size at 2 and b at index 2, so no entry shifts; a reports -1
        ' afterwards.
        m.ClearElement("a")
        Assert.Equal({2, -1, 2}, {m.getSize(), m.getElementIndex("a"), m.getElementIndex("b")})
        Assert.False(m.contains("a"))
        ' An unknown name gives Nothing.
        Assert.Null(m.findElement("zzz"))
    End Sub

End Class
