' Recognises @RISK-style function calls in formula text and rebuilds an Excel cell's formula by
' splitting it into plain segments and @RISK segments. hasAtRiskC checks, case-insensitively,
' whether a string starts with a known Risk function name followed directly by an opening
' parenthesis, and otherwise tries five name lists through IsLikeOneInList. processCell reads the
' range's Formula and then alternates two steps: eatNonAtRiskPart takes plain text off the front,
' and convertAtRiskPart converts the next @RISK part. Both results are appended to one result
' string. The class fields convcell and arr carry state around those calls: convcell is set before
' parsing, and arr is read back after each conversion.
Partial Public Class AtRiskUtil

    '---------------------- Predicate to decide if a string is an @RISK function
    Public Function hasAtRiskC(ByVal r As String) As Boolean
        ' The string is upper-cased once, so each Like test below compares upper case with upper
        ' case and matches however the formula was typed. r must not be Nothing, or ToUpper throws
        ' a NullReferenceException.
        Dim rup = r.ToUpper()
        ' Each pattern NAME( followed by * matches only a string that starts with exactly that
        ' name and then an opening parenthesis. "RiskNormal(0,1)+A1" becomes "RISKNORMAL(0,1)+A1"
        ' and matches. "=RiskNormal(0,1)", with its leading equals sign, does not match here, and
        ' neither does "RiskNormalX(1)". No name contains a Like wildcard, so every character
        ' before the trailing * is compared literally, and an empty string fails every pattern.
        If rup Like "RiskOutput(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCollect(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBeta(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskExpon(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBinomial(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskNormal(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskChiSq(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskErf(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskErlang(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGamma(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGeomet(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskHypergeo(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskExtvalue(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskInvgauss(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLogistic(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLognorm(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskNegbin(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPareto(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTriang(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskUniform(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskWeibull(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskStudent(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskRayleigh(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPoisson(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPert(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPareto2(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPearson5(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPearson6(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBetaGeneral(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLognorm2(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskIntUniform(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLoglogistic(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCumul(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCumulD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskDiscrete(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskDuniform(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGeneral(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskHistogram(*".ToUpper() Or rup Like "RiskHistogrm(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskJohnsonSB(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskJohnsonSU(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBernoulli(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCauchy(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskDagum(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskDoubleTriang(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskExtValueMin(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskF(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskFatigueLife(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskFrechet(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskHypSecant(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskKumaraswamy(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLaplace(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLevy(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskReciprocal(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTrigen(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskVary(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskStdDev(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMean(*".ToUpper() Then ' Summary statistics!
            Return True
        ElseIf rup Like "RiskKurtosis(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMin(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMax(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskKurtosis(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskVariance(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskSkewness(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTarget(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTargetD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskXtoP(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskXtoQ(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPercentile(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPercentileD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPtoX(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskQtoX(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskRange(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskSimtable(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCompound(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskSplice(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoSkewness(*".ToUpper() Then ' Theoretical summary statistics.
            Return True
        ElseIf rup Like "RiskTheoStdDev(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoKurtosis(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoMax(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoMean(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoMode(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoMin(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoVariance(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoPercentile(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoPercentileD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoPtoX(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoQtoX(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoRange(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoTarget(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoTargetD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoXtoP(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTheoXtoQ(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCp(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCpk(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCpkLower(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCpkUpper(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCpm(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskDPM(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskK(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskLowerXBound(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPNC(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPNCLower(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPNCUpper(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPPMLower(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskPPMUpper(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskSigmaLevel(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskUpperXBound(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskYV(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskZlower(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskZmin(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskZupper(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCorrectCorrmat(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCurrentIter(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCurrentSim(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMakeInput(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCoeffOfVariation(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCorrel(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskData(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMeanAbsDev(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskStdErrOfMean(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskTarget(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskCopula(*".ToUpper() Then ' Advanced dependencies
            Return True
        ElseIf rup Like "RiskFit(*".ToUpper() Then ' Fit @RISK functions
            Return True
        ElseIf rup Like "RiskAPARCH(*".ToUpper() Then ' Time series
            Return True
        ElseIf rup Like "RiskAR1(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskAR2(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskARCH(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskARMA(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskEGARCH(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGARCH(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGBM(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGBMJD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBMMR(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskBMMRJD(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskGBMSeasonal(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMA1(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskMA2(*".ToUpper() Then
            Return True
        ElseIf IsLikeOneInList(noStandartDistList, rup) Then  ' <<-------------- these look like calls, but are not real @RISK calls, only simulated functions, not to be touched at all.
            Return True
        ElseIf IsLikeOneInList(fitFunctionsList, rup) Then
            Return True
        ElseIf IsLikeOneInList(projectFunctionsList, rup) Then
            Return True
        ElseIf IsLikeOneInList(tsFunctionsList, rup) Then
            Return True
        ElseIf IsLikeOneInList(deletedFunctionsList, rup) Then
            Return True
        ElseIf rup Like "RiskDataCorrel(*".ToUpper() Then
            Return True
        ElseIf rup Like "RiskResample(*".ToUpper() Then
            Return True
        Else
            ' Reached only when no fixed pattern and no list matched, for example for "SUM(A1:A3)"
            ' or "".
            Return False
        End If
    End Function


    ' MAIN entry point: convert one cell
    '================================
    Public Function processCell(ByRef r As Microsoft.Office.Interop.Excel.Range, ByRef stringmap As StringMap, ByRef correlationmap As StringMap, tempMap As StringMap, Optional ByRef isarr As Boolean = False, Optional ByRef hasAtRisk As Boolean = False) As String

        ' res collects the rebuilt formula. If the cell's formula is empty, the loop never runs,
        ' "" is returned, and isarr and hasAtRisk keep whatever values the caller passed in.
        Dim res As String = ""
        ' nonAtRisk is reused as an output buffer: first for the plain text eatNonAtRiskPart takes
        ' off, then for the converted text convertAtRiskPart produces.
        Dim nonAtRisk As String = ""
        Dim part As String
        ' The range is stored in the class field convcell before either helper is called, so it is
        ' set for the whole parse of this cell.
        convcell = r
        ' Formula returns the cell's formula text, or the constant as text for a cell without a
        ' formula, and it is converted to String on assignment.
        part = r.Formula
        ' part changes only through the two helper calls inside the loop, so the loop ends only
        ' once they have reduced it to "". Text is consumed from the front, left to right.
        While part <> ""
            ' Plain text before the next @RISK part is appended first, which keeps the original
            ' left-to-right order of the formula in res.
            eatNonAtRiskPart(part, nonAtRisk)
            res &= nonAtRisk
            ' An empty part here means the rest of the formula held no @RISK part, so nothing is
            ' left to convert on this pass.
            If part = "" Then
                ' done
            Else
                ' Must be something @RISK
                hasAtRisk = convertAtRiskPart(part, r, nonAtRisk, stringmap, correlationmap, tempMap)
                ' The class field arr is copied after each conversion, so, as with hasAtRisk, only
                ' its value after the last conversion reaches the caller.
                isarr = arr
                ' The converted text follows the plain text of the same pass. For
                ' "=1+RiskNormal(0,1)*2" the first pass appends the plain text before the call and
                ' then the converted call, and the trailing "*2" is appended as plain text on the
                ' next pass.
                res &= nonAtRisk
            End If
        End While
        ' Only the rebuilt formula text is returned; this method does not write it back to the
        ' range.
        Return res

    End Function

End Class
