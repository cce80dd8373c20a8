' Keeps several groups of Like patterns for Risk-prefixed worksheet functions, sorted by category,
' and offers two checks: whether a cell formula seems to call such a function, and whether a text
' matches any pattern in a given group. The constructor must run first, since it fills every group
' and reads the list separator from the running Excel instance. Both checks uppercase both sides
' before comparing, so matching ignores case.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class AtRiskUtil

    'attributes
    Private excelData As ExcelData
    Private convertionSettings As ConvertionSettings
    Private convcell As Excel.Range
    Private listSeparator As String
    Private arr As Boolean
    Private corrow As Integer
    ''' <summary>
    ''' Each entry is a Like pattern ending in "(*", so it matches only a text that begins with that
    ''' exact function name followed by an opening parenthesis, whatever arguments come after.
    ''' </summary>
    Private noStandartDistList As List(Of String)
    Private fitFunctionsList As List(Of String)
    Private projectFunctionsList As List(Of String)
    Private tsFunctionsList As List(Of String)
    Private deletedFunctionsList As List(Of String)


    ''' <summary>
    ''' The settings and workbook data are only stored here. None of the pattern groups depend on
    ''' them.
    ''' </summary>
    Public Sub New(settings As ConvertionSettings, excelData As ExcelData, xlApp As Excel.Application)
        Me.convertionSettings = settings
        Me.excelData = excelData
        arr = False
        ' Read once from Excel's regional settings, so it holds "," or ";" to suit that
        ' installation's locale.
        listSeparator = xlApp.International(Excel.XlApplicationInternational.xlListSeparator).ToString
        corrow = 0
        noStandartDistList = New List(Of String) From {"RiskBetaGeneralAlt(*", "RiskBetaGeneralAltD(*", "RiskBetaSubj(*", "RiskCauchyAlt(*", _
                                                        "RiskCauchyAltD(*", "RiskExponAlt(*", "RiskExtValueAlt(*", "RiskExtValueAltD(*", _
                                                        "RiskExtValueMinAlt(*", "RiskExtValueMinAltD(*", "RiskFatigueLifeAlt(*", "RiskFatigueLifeAltD(*", _
                                                        "RiskFrechetAlt(*", "RiskFrechetAltD(*", "RiskGammaAlt(*", "RiskGammaAltD(*", _
                                                        "RiskHypSecantAlt(*", "RiskHypSecantAltD(*", "RiskInvGaussAlt(*", "RiskInvGaussAltD(*", _
                                                        "RiskJohnsonMoments(*", "RiskLaplaceAlt(*", "RiskLaplaceAltD(*", "RiskLevyAlt(*", _
                                                        "RiskLevyAltD(*", "RiskLogisticAlt(*", "RiskLogisticAltD(*", "RiskLogLogisticAlt(*", _
                                                        "RiskLogLogisticAltD(*", "RiskLognormAlt(*", "RiskLognormAltD(*", "RiskNormalAlt(*", _
                                                        "RiskNormalAltD(*", "RiskParetoAlt(*", "RiskParetoAltD(*", "RiskPareto2Alt(*", _
                                                        "RiskPareto2AltD(*", "RiskPearson5Alt(*", "RiskPearson5AltD(*", "RiskPertAlt(*", _
                                                        "RiskPertAltD(*", "RiskRayleighAlt(*", "RiskRayleighAltD(*", "RiskTriangeAlt(*", _
                                                        "RiskTriangeAltD(*", "RiskUniformAlt(*", "RiskUniformAltD(*", "RiskWeibullAlt(*", _
                                                        "RiskWeibullAltD(*"}
        fitFunctionsList = New List(Of String) From {"RiskFit(*", "RiskFitDistribution(*", "RiskFitStatistic(*", _
                                                        "RiskFitParameter(*"}
        projectFunctionsList = New List(Of String) From {"RiskProjectAddDelay(*", "RiskProjectAddCost(*", _
                                                        "RiskProjectRemoveTask(*", "RiskProjectResourceAdd(*", "RiskProjectResourceRemove(*", "RiskProjectResourceUse(*"}
        tsFunctionsList = New List(Of String) From {"RiskTSTransform(*", "RiskTSIntegrate(*", _
                                                        "RiskTSSeasonality(*", "RiskTSSync(*"}
        deletedFunctionsList = New List(Of String) From {"RiskCategory(*", "RiskConvergence(*", _
                                                            "RiskIsDate(*", "RiskLibrary(*", "RiskLock(*", "RiskSeed(*", "RiskStatic(*", _
                                                            "RiskFitDescription(*", "RiskCIMean(*", "RiskConvergenceLevel(*", "RiskMode(*", _
                                                            "RiskSensitivity(*", "RiskSensitivityStatChange(*"}
    End Sub

    '  content of a cell
    Public Function hasAtRiskContent(ByVal r As Excel.Range) As Boolean
        'variables
        Dim FuncTag As String
        'operations
        FuncTag = r.Formula.ToString.ToUpper
        ' Like must match the whole string, so this needs a leading "=", then "RISK", then a later
        ' "(". For example "=A1+RiskNormal(0,1)" gives True, while "=SUM(A1)" and a plain constant
        ' such as 5 give False. Any function whose name contains RISK before a parenthesis also
        ' passes.
        If FuncTag Like "=*Risk*(*".ToUpper Then
            hasAtRiskContent = True
        Else
            hasAtRiskContent = False
        End If
    End Function

    ''' <summary>
    ''' Returns at the first matching pattern, so the order of entries doesn't change the result. An
    ''' empty list gives False. The list is only read, never changed.
    ''' </summary>
    Public Function IsLikeOneInList(ByRef someList As List(Of String), test As String) As Boolean
        For Each regula As String In someList
            ' Uppercasing both sides makes "riskfit(A1:A9)" match "RiskFit(*". Because the pattern
            ' is anchored at the start, "=RiskFit(A1)" with its leading "=" does not match.
            If (test.ToUpper Like regula.ToUpper) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
