Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop.Excel
Imports System.Math

Partial Public Class AtRiskUtil


#Region "Convert Part"
    ''' <summary>
    ''' Part of convertAtRisk. Converts a creates a MR formula from a standart @Risk distibution function.
    ''' </summary>
    ''' <param name="formula">string : to convert</param>
    ''' <param name="r">range to add optional parameters</param>
    ''' <param name="stringmap">formula components</param>
    ''' <param name="nextPart">next @Risk componenet in the formula. Default is empty String</param>
    ''' <returns>true - if function fully processed. Otherwise false</returns>
    ''' <remarks>The use of cell comments is temporary solution, cause the corresponding options are not implemented in the tool.
    ''' </remarks>
    Public Function convertAtRiskPart(ByRef formula As String, ByRef r As Microsoft.Office.Interop.Excel.Range,
                                      ByRef nextPart As String, ByRef stringmap As StringMap, ByRef correlationmap As StringMap,
                                      ByVal tempMap As StringMap) As Boolean
        ' Only the function at the very start of formula is recognised, because every pattern
        ' begins with the function name and ends in "*". Any nested or following component is left
        ' for a later call.
        Dim built As Boolean = False
        ' isOutput is set only by the RiskOutput branch and cleared again in the RiskMakeInput
        ' branch. Together with built and usingParameters it chooses between the two exit paths at
        ' the end, but it never feeds the return value.
        Dim isOutput As Boolean = False
        ' usingParameters is set only by the RiskCollect branch. It sends a formula down the
        ' processed path without counting it as built, so for RiskCollect the caller gets False
        ' back while the map still holds notProcessed = false.
        Dim usingParameters As Boolean = False
        ' Both exit paths reassign nextPart. Clearing it first means an exception raised partway
        ' leaves it empty rather than holding the caller's earlier value.
        nextPart = ""
        ' The uppercased copy is taken once and every Like test below compares it with a pattern
        ' that was also passed through ToUpper, so matching ignores case whatever Option Compare
        ' is in effect; riskbeta(2,5) and RISKBETA(2,5) take the same branch. Because the copy
        ' never changes during matching, all checks look at the same text while formula itself is
        ' handed to the argument readers.
        Dim atriskDistr As String
        ' bounded holds whatever addInputs returns after matching. It is read only on the
        ' processed path, where a True value makes addMRInput run on the constructed text; on the
        ' unprocessed path it is computed and then ignored.
        Dim bounded As Boolean

        'ouput distributions
        If formula.ToUpper Like "RiskOutput(*".ToUpper Then
            ' The type is recorded before any argument is looked at, so even RiskOutput() with
            ' nothing inside is handled as an output and reaches construction with type "output".
            stringmap.addElement("type", "output")
            ' Output arguments one to three are all optional. The fourth is read separately below.
            addOptionalStringParameter(stringmap, formula, 1, "outputname")
            ' Positions 1, 2 and 3 are requested under outputname, outputrange and outputpos. For
            ' RiskOutput("Profit") only position 1 carries text, and it is asked for under
            ' outputname.
            addOptionalStringParameter(stringmap, formula, 2, "outputrange")
            addOptionalStringParameter(stringmap, formula, 3, "outputpos")
            ' The fourth argument goes into tempMap rather than stringmap, keyed by the host cell,
            ' so it reaches constructMRDistribution through that map. An empty fourth argument
            ' stores nothing.
            Dim outputValue As String = extractParameter(formula, 4).ToString
            ' The key is "ss" plus the relative A1 address without "$", so an output in cell B5 is
            ' stored under "ssB5".
            If outputValue <> "" Then tempMap.addElement("ss" & r.AddressLocal(False, False, XlReferenceStyle.xlA1), outputValue)

            ' addUnits is given False here and True in the RiskMakeInput branch. That flag is the
            ' only difference between the two calls, which both pass the whole formula text.
            addUnits(stringmap, formula, False)

            ' Setting isOutput instead of built routes outputs through construction while the
            ' function still returns False for them. A caller that needs to know whether an output
            ' was consumed should read notProcessed rather than the return value.
            isOutput = True
        End If

        ' RiskCollect reads no arguments. usingParameters alone sends it down the processed path,
        ' while built stays False.
        If formula.ToUpper Like "RiskCollect(*".ToUpper() Then
            ' "collect" is the only key this branch writes itself. Any further keys for
            ' RiskCollect come from addOptionalParameters and addInputs on the shared processed
            ' path.
            stringmap.addElement("type", "collect")

            usingParameters = True
        End If

        ' The uppercase copy is used only for matching. Parameters are still read from formula, so
        ' cell references and text arguments keep their original case.
        atriskDistr = formula.ToUpper
        ' Every check is a separate If, not an ElseIf, so all of them run and the last assignment
        ' to built decides the result. Each pattern ends in "(" so that one name that is a prefix
        ' of another cannot capture it: "RISKPARETO2(" does not match "RISKPARETO(*", and
        ' RiskCp/RiskCpk, RiskCumul/RiskCumulD and RiskTarget/RiskTargetD stay apart in the same
        ' way.
        If atriskDistr Like "RiskBeta(*".ToUpper Then
            ' Every distribution branch follows the same shape: write the type, request each
            ' positional argument by index starting at 1, then set built. For RiskBeta(2,5),
            ' position 1 (2) is requested under alpha and position 2 (5) under beta.
            stringmap.addElement("type", "beta")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            ' built = True is what counts this formula as converted and makes the function return
            ' True, unless a later list check resets it to False.
            built = True
        End If
        If atriskDistr Like "RiskExpon(*".ToUpper Then
            ' The stored type need not equal the function name: RiskExpon is stored as "expon",
            ' RiskGeomet as "geometric" and RiskTriang as "triangle". Later code receives these
            ' strings in the map, so changing a type value here changes what every consumer of the
            ' map sees.
            stringmap.addElement("type", "expon")
            addStringParameter(stringmap, formula, 1, "alpha")
            built = True
        End If
        If atriskDistr Like "RiskBinomial(*".ToUpper Then
            stringmap.addElement("type", "binomial")
            ' Binomial takes its trial count from position 1 as "n" and its probability from
            ' position 2 as "p". The same key "p" is reused by Geomet, Negbin, Bernoulli and
            ' others, so the type decides how "p" is meant.
            addStringParameter(stringmap, formula, 1, "n")
            addStringParameter(stringmap, formula, 2, "p")
            built = True
        End If
        If atriskDistr Like "RiskNormal(*".ToUpper Then
            stringmap.addElement("type", "normal")
            addStringParameter(stringmap, formula, 1, "mu")
            ' The normal's second argument is stored under the key "rho". Anything that reads a
            ' normal from the map must look it up under that exact key.
            addStringParameter(stringmap, formula, 2, "rho")
            built = True
        End If
        If atriskDistr Like "RiskChiSq(*".ToUpper Then
            stringmap.addElement("type", "chisq")
            addStringParameter(stringmap, formula, 1, "nu")
            ' ChiSq has one positional argument, nu, which it shares with Student further down;
            ' only the type string tells the two maps apart.
            built = True
        End If
        If atriskDistr Like "RiskErf(*".ToUpper Then
            stringmap.addElement("type", "erf")
            addStringParameter(stringmap, formula, 1, "h")
            built = True
        End If
        If atriskDistr Like "RiskErlang(*".ToUpper Then
            stringmap.addElement("type", "erlang")
            addStringParameter(stringmap, formula, 1, "m")
            ' Erlang keys its first argument as "m", the same key Laplace uses for its first
            ' argument, so here too only the type gives "m" its meaning.
            addStringParameter(stringmap, formula, 2, "beta")
            built = True
        End If
        If atriskDistr Like "RiskGamma(*".ToUpper Then
            stringmap.addElement("type", "gamma")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            built = True
        End If
        If atriskDistr Like "RiskGeomet(*".ToUpper Then
            stringmap.addElement("type", "geometric")
            addStringParameter(stringmap, formula, 1, "p")
            built = True
        End If
        If atriskDistr Like "RiskHypergeo(*".ToUpper Then
            stringmap.addElement("type", "hypergeo")
            addStringParameter(stringmap, formula, 1, "n")
            ' Hypergeo passes keys with mixed case exactly as written ("n", "D", "M"). Code that
            ' reads them back has to use the same spellings.
            addStringParameter(stringmap, formula, 2, "D")
            addStringParameter(stringmap, formula, 3, "M")
            built = True
        End If
        If atriskDistr Like "RiskExtvalue(*".ToUpper Then
            stringmap.addElement("type", "extvalue")
            ' Extvalue and ExtValueMin both record "a" and "b" from positions 1 and 2.
            ' "RISKEXTVALUE(*" needs "(" straight after EXTVALUE, so RiskExtValueMin lands only in
            ' its own branch below.
            addStringParameter(stringmap, formula, 1, "a")
            addStringParameter(stringmap, formula, 2, "b")
            built = True
        End If
        If atriskDistr Like "RiskInvgauss(*".ToUpper Then
            stringmap.addElement("type", "invgauss")
            addStringParameter(stringmap, formula, 1, "mu")
            addStringParameter(stringmap, formula, 2, "lambda")
            built = True
        End If
        If atriskDistr Like "RiskLogistic(*".ToUpper Then
            stringmap.addElement("type", "logistic")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            built = True
        End If
        If atriskDistr Like "RiskLognorm(*".ToUpper Then
            stringmap.addElement("type", "lognorm")
            addStringParameter(stringmap, formula, 1, "mu")
            ' Lognorm and Lognorm2 both store mu and sigma. Only the type value, "lognorm" or
            ' "lognorm2", records which form the formula used.
            addStringParameter(stringmap, formula, 2, "sigma")
            built = True
        End If
        If atriskDistr Like "RiskNegbin(*".ToUpper Then
            stringmap.addElement("type", "negbin")
            addStringParameter(stringmap, formula, 1, "s")
            addStringParameter(stringmap, formula, 2, "p")
            built = True
        End If
        If atriskDistr Like "RiskPareto(*".ToUpper Then
            stringmap.addElement("type", "pareto")
            ' Pareto stores theta from position 1 and "a" from position 2, while Pareto2 uses "p"
            ' and "q", so the two share no argument keys.
            addStringParameter(stringmap, formula, 1, "theta")
            addStringParameter(stringmap, formula, 2, "a")
            built = True
        End If
        If atriskDistr Like "RiskTriang(*".ToUpper Then
            stringmap.addElement("type", "triangle")
            ' Triang records min, mostlik and max from positions 1 to 3. RiskTriang(0,5,10) asks
            ' for 0 as min, 5 as mostlik and 10 as max.
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "mostlik")
            addStringParameter(stringmap, formula, 3, "max")
            built = True
        End If
        If atriskDistr Like "RiskUniform(*".ToUpper Then
            stringmap.addElement("type", "uniform")
            addStringParameter(stringmap, formula, 1, "min")
            ' Uniform records min from position 1 and max from position 2. RiskIntUniform below
            ' uses the same two keys and adds a fixed step.
            addStringParameter(stringmap, formula, 2, "max")
            built = True
        End If
        If atriskDistr Like "RiskWeibull(*".ToUpper Then
            stringmap.addElement("type", "weibull")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            built = True
        End If
        If atriskDistr Like "RiskStudent(*".ToUpper Then
            stringmap.addElement("type", "student")
            addStringParameter(stringmap, formula, 1, "nu")
            built = True
        End If
        If atriskDistr Like "RiskRayleigh(*".ToUpper Then
            stringmap.addElement("type", "rayleigh")
            addStringParameter(stringmap, formula, 1, "b")
            built = True
        End If
        If atriskDistr Like "RiskPoisson(*".ToUpper Then
            stringmap.addElement("type", "poisson")
            addStringParameter(stringmap, formula, 1, "lambda")
            built = True
        End If
        If atriskDistr Like "RiskPert(*".ToUpper Then
            stringmap.addElement("type", "pert")
            addStringParameter(stringmap, formula, 1, "min")
            ' Pert stores its middle value as "mostl", Triang as "mostlik" and DoubleTriang as
            ' "mode", so the three triangle-like types do not share a key for that value.
            addStringParameter(stringmap, formula, 2, "mostl")
            addStringParameter(stringmap, formula, 3, "max")
            built = True
        End If
        ' Pareto2 is tested after Pareto, but the order makes no difference here: the "(" in each
        ' pattern stops both from matching the same text, so at most one of them sets the type.
        If atriskDistr Like "RiskPareto2(*".ToUpper Then
            stringmap.addElement("type", "pareto2")
            addStringParameter(stringmap, formula, 1, "p")
            addStringParameter(stringmap, formula, 2, "q")
            built = True
        End If
        If atriskDistr Like "RiskPearson5(*".ToUpper Then
            stringmap.addElement("type", "pearson5")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            built = True
        End If
        If atriskDistr Like "RiskPearson6(*".ToUpper Then
            stringmap.addElement("type", "pearson6")
            addStringParameter(stringmap, formula, 1, "alpha1")
            addStringParameter(stringmap, formula, 2, "alpha2")
            addStringParameter(stringmap, formula, 3, "beta")
            built = True
        End If
        ' "RISKBETA(*" does not match RiskBetaGeneral(, because the character after BETA is G and
        ' not "(". Only this branch fires for it, and it records four arguments against Beta's
        ' two.
        If atriskDistr Like "RiskBetaGeneral(*".ToUpper Then
            stringmap.addElement("type", "betageneral")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            addStringParameter(stringmap, formula, 3, "min")
            addStringParameter(stringmap, formula, 4, "max")
            built = True
        End If
        ' The "2" must come straight before "(" for this pattern to match, so RiskLognorm(…) never
        ' reaches this branch and RiskLognorm2(…) never reaches the one above.
        If atriskDistr Like "RiskLognorm2(*".ToUpper Then
            stringmap.addElement("type", "lognorm2")
            addStringParameter(stringmap, formula, 1, "mu")
            addStringParameter(stringmap, formula, 2, "sigma")
            built = True
        End If
        If atriskDistr Like "RiskIntUniform(*".ToUpper Then
            stringmap.addElement("type", "intuniform")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            ' RiskIntUniform has no step argument, so a fixed step of 1 is recorded.
            ' RiskIntUniform(1,6) gives min 1, max 6, step 1.
            stringmap.addElement("step", "1")
            built = True
        End If
        If atriskDistr Like "RiskLoglogistic(*".ToUpper Then
            stringmap.addElement("type", "loglogistic")
            ' Loglogistic reads its arguments in the order shift, beta, alpha. Dagum also starts
            ' with "shift", so position 1 is the shift in both.
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "beta")
            addStringParameter(stringmap, formula, 3, "alpha")
            built = True
        End If
        If atriskDistr Like "RiskCumul(*".ToUpper Then
            stringmap.addElement("type", "cumul")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            ' Array arguments go through the same reader as scalars. A range such as A1:A5 or an
            ' array constant at position 3 is requested under xarray just as it appears in the
            ' formula text.
            addStringParameter(stringmap, formula, 3, "xarray")
            addStringParameter(stringmap, formula, 4, "parray")
            built = True
        End If
        If atriskDistr Like "RiskCumulD(*".ToUpper Then
            ' CumulD records exactly the same four keys from the same positions as Cumul; only the
            ' type value "cumuld" distinguishes them.
            stringmap.addElement("type", "cumuld")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            addStringParameter(stringmap, formula, 3, "xarray")
            addStringParameter(stringmap, formula, 4, "parray")
            built = True
        End If
        If atriskDistr Like "RiskDiscrete(*".ToUpper Then
            stringmap.addElement("type", "discrete")
            addStringParameter(stringmap, formula, 1, "xarray")
            ' Discrete has no min or max: values come from position 1 as xarray and their
            ' probabilities from position 2 as parray.
            addStringParameter(stringmap, formula, 2, "parray")
            built = True
        End If
        If atriskDistr Like "RiskDuniform(*".ToUpper Then
            stringmap.addElement("type", "duniform")
            addStringParameter(stringmap, formula, 1, "xarray")
            ' Duniform reads a single xarray and records no probabilities at all.
            built = True
        End If
        If atriskDistr Like "RiskGeneral(*".ToUpper Then
            stringmap.addElement("type", "general")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            addStringParameter(stringmap, formula, 3, "xarray")
            addStringParameter(stringmap, formula, 4, "parray")
            built = True
        End If
        ' Both spellings map to the same histogram type with the same three arguments.
        If atriskDistr Like "RiskHistogram(*".ToUpper Or _
            atriskDistr Like "RiskHistogrm(*".ToUpper Then
            stringmap.addElement("type", "histogram")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            ' Histogram has no xarray: after min and max, its third argument is stored as parray,
            ' unlike Cumul and General, which take parray from position 4.
            addStringParameter(stringmap, formula, 3, "parray")
            built = True
        End If
        If atriskDistr Like "RiskJohnsonSB(*".ToUpper Then
            stringmap.addElement("type", "johnsonsb")
            addStringParameter(stringmap, formula, 1, "alpha1")
            addStringParameter(stringmap, formula, 2, "alpha2")
            addStringParameter(stringmap, formula, 3, "a")
            ' JohnsonSB and JohnsonSU record the same four keys from the same positions; only the
            ' type differs.
            addStringParameter(stringmap, formula, 4, "b")
            built = True
        End If
        If atriskDistr Like "RiskJohnsonSU(*".ToUpper Then
            stringmap.addElement("type", "johnsonsu")
            addStringParameter(stringmap, formula, 1, "alpha1")
            addStringParameter(stringmap, formula, 2, "alpha2")
            addStringParameter(stringmap, formula, 3, "a")
            addStringParameter(stringmap, formula, 4, "b")
            built = True
        End If
        If atriskDistr Like "RiskBernoulli(*".ToUpper Then
            stringmap.addElement("type", "bernoulli")
            addStringParameter(stringmap, formula, 1, "p")
            built = True
        End If
        If atriskDistr Like "RiskCauchy(*".ToUpper Then
            stringmap.addElement("type", "cauchy")
            addStringParameter(stringmap, formula, 1, "a")
            addStringParameter(stringmap, formula, 2, "b")
            built = True
        End If
        If atriskDistr Like "RiskCompound(*".ToUpper Then
            ' No type is recorded here, and built is False. Unless a later check sets it again,
            ' the formula takes the unprocessed path with only this note attached.
            Dim comment As String = "ModelRisk does not convert the RiskCompound function because it violates Excel's rules on function calculation causing ambiguity. The ModelRisk equivalent function is LantarioAggregateMC. Consult the ModelRisk help file for guidance on how to use this function"
            ' Only a comment key is added here. The map for RiskCompound therefore holds no type
            ' and no positional arguments, and the localized text is whatever GetLS returns for
            ' the English string.
            stringmap.addElement("comment", Localization.GetLS(comment))
            built = False
        End If
        If atriskDistr Like "RiskDagum(*".ToUpper Then
            stringmap.addElement("type", "dagum")
            ' Dagum reads shift, b, a1 and a2 from positions 1 to 4. The keys a1 and a2 are also
            ' used by Kumaraswamy, where they sit at positions 1 and 2.
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "b")
            addStringParameter(stringmap, formula, 3, "a1")
            addStringParameter(stringmap, formula, 4, "a2")
            built = True
        End If
        If atriskDistr Like "RiskDoubleTriang(*".ToUpper Then
            stringmap.addElement("type", "doubletriang")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "mode")
            addStringParameter(stringmap, formula, 3, "max")
            ' DoubleTriang records a fourth argument under "p" after min, mode and max.
            addStringParameter(stringmap, formula, 4, "p")
            built = True
        End If
        If atriskDistr Like "RiskExtValueMin(*".ToUpper Then
            stringmap.addElement("type", "extvaluemin")
            addStringParameter(stringmap, formula, 1, "a")
            addStringParameter(stringmap, formula, 2, "b")
            built = True
        End If
        If atriskDistr Like "RiskF(*".ToUpper Then
            ' "RISKF(*" needs "(" right after F, so RiskFit, RiskFrechet and RiskFatigueLife never
            ' match it. Without the parenthesis every name starting with RiskF would also be
            ' tagged as type f.
            stringmap.addElement("type", "f")
            addStringParameter(stringmap, formula, 1, "x")
            addStringParameter(stringmap, formula, 2, "y")
            built = True
        End If
        If atriskDistr Like "RiskFatigueLife(*".ToUpper Then
            stringmap.addElement("type", "fatiguelife")
            ' FatigueLife and Frechet read g, b and a from the same three positions, and HypSecant
            ' reads g and b from the first two.
            addStringParameter(stringmap, formula, 1, "g")
            addStringParameter(stringmap, formula, 2, "b")
            addStringParameter(stringmap, formula, 3, "a")
            built = True
        End If
        If atriskDistr Like "RiskFrechet(*".ToUpper Then
            stringmap.addElement("type", "frechet")
            addStringParameter(stringmap, formula, 1, "g")
            addStringParameter(stringmap, formula, 2, "b")
            addStringParameter(stringmap, formula, 3, "a")
            built = True
        End If
        If atriskDistr Like "RiskHypSecant(*".ToUpper Then
            stringmap.addElement("type", "hypsecant")
            addStringParameter(stringmap, formula, 1, "g")
            addStringParameter(stringmap, formula, 2, "b")
            built = True
        End If
        If atriskDistr Like "RiskKumaraswamy(*".ToUpper Then
            stringmap.addElement("type", "kumaraswamy")
            addStringParameter(stringmap, formula, 1, "a1")
            addStringParameter(stringmap, formula, 2, "a2")
            addStringParameter(stringmap, formula, 3, "min")
            addStringParameter(stringmap, formula, 4, "max")
            built = True
        End If
        If atriskDistr Like "RiskLaplace(*".ToUpper Then
            stringmap.addElement("type", "laplace")
            ' Laplace records m and s from positions 1 and 2.
            addStringParameter(stringmap, formula, 1, "m")
            addStringParameter(stringmap, formula, 2, "s")
            built = True
        End If
        If atriskDistr Like "RiskLevy(*".ToUpper Then
            stringmap.addElement("type", "levy")
            addStringParameter(stringmap, formula, 1, "a")
            ' Levy stores its second argument under "c", a key otherwise used only by Trigen's
            ' third argument.
            addStringParameter(stringmap, formula, 2, "c")
            built = True
        End If
        If atriskDistr Like "RiskReciprocal(*".ToUpper Then
            stringmap.addElement("type", "reciprocal")
            addStringParameter(stringmap, formula, 1, "min")
            ' Reciprocal records min and max, the same keys and positions as Uniform.
            addStringParameter(stringmap, formula, 2, "max")
            built = True
        End If
        If atriskDistr Like "RiskTrigen(*".ToUpper Then
            stringmap.addElement("type", "trigen")
            addStringParameter(stringmap, formula, 1, "a")
            addStringParameter(stringmap, formula, 2, "b")
            addStringParameter(stringmap, formula, 3, "c")
            addStringParameter(stringmap, formula, 4, "P")
            ' Trigen is the only distribution here with five positional arguments. Positions 4 and
            ' 5 are stored under uppercase "P" and "Q", next to lowercase a, b and c.
            addStringParameter(stringmap, formula, 5, "Q")
            built = True
        End If
        If atriskDistr Like "RiskVary(*".ToUpper Then
            stringmap.addElement("type", "vary")
            ' Vary requests all six positions through the required reader, including rangetype,
            ' steps and distribution, so none of them is read through the optional path.
            addStringParameter(stringmap, formula, 1, "base")
            addStringParameter(stringmap, formula, 2, "min")
            addStringParameter(stringmap, formula, 3, "max")
            addStringParameter(stringmap, formula, 4, "rangetype")
            addStringParameter(stringmap, formula, 5, "steps")
            addStringParameter(stringmap, formula, 6, "distribution")
            ' All six arguments are recorded, and the cell also gets this note about how the
            ' function is interpreted.
            stringmap.addElement("comment", Localization.GetLS("Interpreted using the default Triangle distribution"))

            built = True
        End If
        If atriskDistr Like "RiskSplice(*".ToUpper Then
            stringmap.addElement("type", "splice")
            ' Splice records two distribution arguments and a splice point. Each dist argument is
            ' requested as text, so any nested function it holds stays inside that string and is
            ' not matched here.
            addStringParameter(stringmap, formula, 1, "dist1")
            addStringParameter(stringmap, formula, 2, "dist2")
            addStringParameter(stringmap, formula, 3, "point")
            built = True
        End If
        ' The statistics functions from here on share one shape: a required location, then an
        ' optional simnumber (or a required second value before it).
        If atriskDistr Like "RiskStdDev(*".ToUpper Then
            stringmap.addElement("type", "stddev")
            addStringParameter(stringmap, formula, 1, "location")
            ' For RiskStdDev(A1,2), A1 is requested as location and 2 as simnumber. For
            ' RiskStdDev(A1), position 2 goes only to the optional reader, while location is still
            ' requested through the required one.
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskMean(*".ToUpper Then
            stringmap.addElement("type", "mean")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskKurtosis(*".ToUpper Then
            stringmap.addElement("type", "kurtosis")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        ' The type values "min" and "max" match the key names that Uniform and Triang use for
        ' their bounds, but one is stored as the type value and the other as a key, so they do not
        ' overlap in the map.
        If atriskDistr Like "RiskMin(*".ToUpper Then
            stringmap.addElement("type", "min")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskMax(*".ToUpper Then
            stringmap.addElement("type", "max")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskKurtosis(*".ToUpper Then
            stringmap.addElement("type", "kurtosis")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskVariance(*".ToUpper Then
            stringmap.addElement("type", "variance")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskSkewness(*".ToUpper Then
            stringmap.addElement("type", "skewness")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskTargetD(*".ToUpper Then
            ' "targetD" and "percentileD" keep an uppercase D, while the other type values here
            ' are all lowercase.
            stringmap.addElement("type", "targetD")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "targval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskXtoP(*".ToUpper Then
            stringmap.addElement("type", "xtop")
            addStringParameter(stringmap, formula, 1, "location")
            ' XtoP and XtoQ share one layout: location, a required target value under targval, and
            ' an optional simnumber at position 3.
            addStringParameter(stringmap, formula, 2, "targval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskXtoQ(*".ToUpper Then
            stringmap.addElement("type", "xtoq")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "targval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskPercentile(*".ToUpper Then
            stringmap.addElement("type", "percentile")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "perval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        ' "RISKPERCENTILE(*" needs "(" right after PERCENTILE, so RiskPercentileD(A1,0.9) lands
        ' only here, with A1 as location and 0.9 as perval.
        If atriskDistr Like "RiskPercentileD(*".ToUpper Then
            stringmap.addElement("type", "percentileD")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "perval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskPtoX(*".ToUpper Then
            ' PtoX and QtoX request perval at position 2, the same key Percentile uses, while XtoP
            ' and XtoQ use targval.
            stringmap.addElement("type", "ptox")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "perval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskQtoX(*".ToUpper Then
            stringmap.addElement("type", "qtox")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "perval")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskRange(*".ToUpper Then
            stringmap.addElement("type", "range")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskCoeffOfVariation(*".ToUpper Then
            stringmap.addElement("type", "coeffofvariance")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskCorrel(*".ToUpper Then
            stringmap.addElement("type", "correl")
            ' Correl requests two references and corrtype at positions 1 to 3, and simnumber moves
            ' to position 4 as an optional argument.
            addStringParameter(stringmap, formula, 1, "ref1")
            addStringParameter(stringmap, formula, 2, "ref2")
            addStringParameter(stringmap, formula, 3, "corrtype")
            addOptionalStringParameter(stringmap, formula, 4, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskData(*".ToUpper Then
            stringmap.addElement("type", "data")
            addStringParameter(stringmap, formula, 1, "location")
            ' Data requests sample as a required second argument, before the optional simnumber at
            ' position 3.
            addStringParameter(stringmap, formula, 2, "sample")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskMeanAbsDev(*".ToUpper Then
            stringmap.addElement("type", "meanabsdev")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskStdErrOfMean(*".ToUpper Then
            stringmap.addElement("type", "stderrofmean")
            addStringParameter(stringmap, formula, 1, "location")
            addOptionalStringParameter(stringmap, formula, 2, "simnumber")
            built = True
        End If
        If atriskDistr Like "RiskTarget(*".ToUpper Then
            stringmap.addElement("type", "target")
            addStringParameter(stringmap, formula, 1, "location")
            ' Target stores its second argument as "value", whereas TargetD, XtoP and XtoQ use
            ' "targval" for the same position.
            addStringParameter(stringmap, formula, 2, "value")
            addOptionalStringParameter(stringmap, formula, 3, "simnumber")
            built = True
        End If
        ' Simtable records notsim as "0" alongside its data argument.
        If atriskDistr Like "RiskSimtable(*".ToUpper Then
            stringmap.addElement("type", "simtable")
            ' Simtable requests a single argument under "data".
            addStringParameter(stringmap, formula, 1, "data")
            stringmap.addElement("notsim", "0")
            built = True
        End If
        ' The RiskTheo* functions record only a note, with no type and built False. Unless a later
        ' check flags them, the whole formula is returned through nextPart with the note kept.
        If atriskDistr Like "RiskTheoSkewness(*".ToUpper Then
            ' RiskTheoSkewness(A1) cannot match "RISKSKEWNESS(*", because the text starts with
            ' RISKTHEO. Only this block fires for it, so no type or argument is recorded.
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoStdDev(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoKurtosis(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoMode(*".ToUpper Then
            ' Every RiskTheo* branch stores the same localized text, so the note alone does not
            ' say which function was met; the nextPart handed back still holds the original
            ' formula.
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoMax(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoMean(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoMin(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoVariance(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoPercentile(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoPercentileD(*".ToUpper Then
            ' "RISKTHEOPERCENTILE(*" does not match RiskTheoPercentileD(, since D stands where the
            ' pattern expects "(". Only one of the two branches fires, and both add the same note.
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoPtoX(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoQtoX(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoRange(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoTarget(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoTargetD(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoXtoP(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        If atriskDistr Like "RiskTheoXtoQ(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("Unable to convert. Suggested remedy is to remove if this is not necessary for the model and try again"))
            built = False
        End If
        ' Unlike the statistics functions above, these process-capability functions read simnumber
        ' and sixsigma with the required reader, not the optional one.
        If atriskDistr Like "RiskCp(*".ToUpper Then
            ' "RISKCP(*" does not match RiskCpk(, RiskCpm(, RiskCpkLower( or RiskCpkUpper(,
            ' because the character after CP is not "(". Each of those names reaches only its own
            ' branch.
            stringmap.addElement("type", "cp")
            addStringParameter(stringmap, formula, 1, "data")
            ' Here simnumber is requested at position 2 before sixsigma at position 3, whereas the
            ' statistics functions place simnumber after their location and value arguments.
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskCpk(*".ToUpper Then
            stringmap.addElement("type", "cpk")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskCpkLower(*".ToUpper Then
            stringmap.addElement("type", "cpklower")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskCpkUpper(*".ToUpper Then
            stringmap.addElement("type", "cpkupper")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskCpm(*".ToUpper Then
            stringmap.addElement("type", "cpm")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskDPM(*".ToUpper Then
            stringmap.addElement("type", "dpm")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        ' "RISKK(*" needs "(" directly after the second K, so RiskKurtosis and RiskKumaraswamy
        ' never fall into this branch.
        If atriskDistr Like "RiskK(*".ToUpper Then
            ' The type value here keeps the "risk" prefix ("riskK"), unlike the other
            ' process-capability types.
            stringmap.addElement("type", "riskK")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskLowerXBound(*".ToUpper Then
            stringmap.addElement("type", "lowerxbound")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskPNC(*".ToUpper Then
            ' RiskPNC is kept apart from RiskPNCLower and RiskPNCUpper by the same "(" anchor, and
            ' all three record data, simnumber and sixsigma from positions 1 to 3.
            stringmap.addElement("type", "pnc")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskPNCLower(*".ToUpper Then
            stringmap.addElement("type", "pnclower")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskPNCUpper(*".ToUpper Then
            stringmap.addElement("type", "pncupper")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskPPMLower(*".ToUpper Then
            ' PPMLower and PPMUpper share the layout of the other capability functions; only the
            ' type value differs.
            stringmap.addElement("type", "ppmlower")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskPPMUpper(*".ToUpper Then
            stringmap.addElement("type", "ppmupper")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskSigmaLevel(*".ToUpper Then
            stringmap.addElement("type", "sigmalevel")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskUpperXBound(*".ToUpper Then
            stringmap.addElement("type", "upperxbound")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskYV(*".ToUpper Then
            stringmap.addElement("type", "yv")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskZlower(*".ToUpper Then
            ' Zlower, Zmin and Zupper each record the same three keys, and only the type string
            ' separates them.
            stringmap.addElement("type", "zlower")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskZmin(*".ToUpper Then
            stringmap.addElement("type", "zmin")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If
        If atriskDistr Like "RiskZupper(*".ToUpper Then
            stringmap.addElement("type", "zupper")
            addStringParameter(stringmap, formula, 1, "data")
            addStringParameter(stringmap, formula, 2, "simnumber")
            addStringParameter(stringmap, formula, 3, "sixsigma")
            built = True
        End If

        If atriskDistr Like "RiskCorrectCorrmat(*".ToUpper Then
            stringmap.addElement("type", "correctcorrmat")
            ' CorrectCorrmat requests a single argument under "mat".
            addStringParameter(stringmap, formula, 1, "mat")
            built = True
        End If
        'if uses internal statistics functions
        '--------------------------------------
        If atriskDistr Like "RiskCurrentIter(*".ToUpper Then
            ' CurrentIter and CurrentSim read no arguments yet set built. They are converted and
            ' return True with only their type plus whatever the shared optional and input steps
            ' add.
            stringmap.addElement("type", "currentiter")
            built = True
        End If
        If atriskDistr Like "RiskCurrentSim(*".ToUpper Then
            stringmap.addElement("type", "currentsim")
            built = True
        End If
        If atriskDistr Like "RiskMakeInput(*".ToUpper Then
            stringmap.addElement("type", "makeinput")
            ' MakeInput requests its first argument as "param". The name and units that follow are
            ' read from the same text, so the argument positions they use refer to the unchanged
            ' formula.
            addStringParameter(stringmap, formula, 1, "param")
            ' Name and units are taken from the same formula after the first argument, and the
            ' same True flag is passed to both readers.
            addName(stringmap, formula, True)
            addUnits(stringmap, formula, True)
            ' RiskOutput and RiskMakeInput are both tested at the start of formula, so they cannot
            ' both match. The reset keeps the output path closed for this branch regardless.
            isOutput = False
            ' built is set for MakeInput, so unlike RiskOutput the function returns True for it.
            built = True
        End If

        If atriskDistr Like "RiskCopula(*".ToUpper Then
            ' A RiskCopula formula goes through two identical tests, and each calls addElement
            ' with the same comment text.
            stringmap.addElement("comment", Localization.GetLS("See LantarioCopulaXxx functions in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskCopula(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioCopulaXxx functions in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskFit(*".ToUpper Then
            ' RiskFit gets only a note. "RISKFIT(*" is distinct from "RISKF(*" because the
            ' character after F differs.
            stringmap.addElement("comment", Localization.GetLS("See ModelRisk distribution fitting functions"))
            built = False
        End If
        'time series functions
        '------------------------
        If atriskDistr Like "RiskAPARCH(*".ToUpper Then
            ' Each time-series branch records only a note naming a suggested replacement and
            ' leaves built False, so these formulas are returned whole through nextPart.
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeAPARCH function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskAR1(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeAR1 function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskAR2(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeAR2 function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskARCH(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeARCH function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskARMA(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeARMA function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskEGARCH(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeEGARCH function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskGARCH(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeGARCH function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskGBM(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeGBM function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskGBMJD(*".ToUpper Then
            ' The note text for RiskGBMJD names a different replacement from the one for RiskGBM,
            ' even though both patterns start with RISKGBM; the "(" anchor keeps them apart.
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeGBMAJ function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskBMMR(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeGBMVR function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskBMMRJD(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeGBMAJVR function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskGBMSeasonal(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeSeasonalGBM function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskMA1(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeMA1 function in ModelRisk"))
            built = False
        End If
        If atriskDistr Like "RiskMA2(*".ToUpper Then
            stringmap.addElement("comment", Localization.GetLS("See LantarioTimeMA2 function in ModelRisk"))
            built = False
        End If
        ' These list checks come after all the specific matches and force built to False. A name
        ' that matched above and also appears in a list therefore ends up unconverted, even though
        ' its type and arguments were already recorded. The lists are tested against the
        ' uppercased copy.
        If IsLikeOneInList(noStandartDistList, atriskDistr) Then
            ' The five list checks are separate Ifs. A name found in more than one list gets
            ' addElement called with a comment once per matching list, and built ends up False
            ' either way.
            stringmap.addElement("comment", Localization.GetLS("Consider using standard distribution parameters"))
            built = False
        End If
        If IsLikeOneInList(fitFunctionsList, atriskDistr) Then
            stringmap.addElement("comment", Localization.GetLS("ModelRisk uses fitted distribution functions"))
            built = False
        End If
        If IsLikeOneInList(projectFunctionsList, atriskDistr) Then
            stringmap.addElement("comment", Localization.GetLS("Review Lantario Software's Tamara project risk analysis software"))
            built = False
        End If
        If IsLikeOneInList(tsFunctionsList, atriskDistr) Then
            stringmap.addElement("comment", Localization.GetLS("See how time series models are fit to data in ModelRisk"))
            built = False
        End If
        If IsLikeOneInList(deletedFunctionsList, atriskDistr) Then
            ' Deleted functions get type "deleted" but built False, so they leave through the
            ' unprocessed path with the formula handed back.
            stringmap.addElement("type", "deleted")
            ' The deleted branch adds both a type and a comment, but because built is False the
            ' formula still goes back through nextPart.
            stringmap.addElement("comment", Localization.GetLS("Deleted. Not necessary for model"))
            built = False
        End If
        ' RiskDataCorrel and RiskResample are tested after the list checks, so their built = True
        ' stands even if one of the lists also matched them. Moving them above the lists would
        ' change that outcome.
        If atriskDistr Like "RiskDataCorrel(*".ToUpper Then
            ' DataCorrel requests range1, range2 and correltype through the required reader at
            ' positions 1 to 3.
            stringmap.addElement("type", "dataсorrel")
            addStringParameter(stringmap, formula, 1, "range1")
            addStringParameter(stringmap, formula, 2, "range2")
            addStringParameter(stringmap, formula, 3, "correltype")
            built = True
        End If
        If atriskDistr Like "RiskResample(*".ToUpper Then
            stringmap.addElement("type", "resample")
            ' Resample requests index from position 1 and data from position 2.
            addStringParameter(stringmap, formula, 1, "index")
            addStringParameter(stringmap, formula, 2, "data")
            ' Resample is still converted; the note is attached in addition to the recorded type.
            stringmap.addElement("comment", Localization.GetLS("Consider using ModelRisk SIDs for resampling from other model results"))
            built = True
        End If

        ' A formula counts as handled when it is an output, a collect or set built. Anything else
        ' is handed back whole through nextPart, and formula is cleared so that nothing below
        ' reads its arguments.
        If Not isOutput And Not built And Not usingParameters Then
            ' For a name that no branch recognises and no list matches, such as an unknown Risk
            ' function, nextPart receives the whole formula, formula becomes empty and the
            ' function returns False.
            nextPart = formula
            ' formula is ByRef, so the caller's own variable is left empty after this path.
            formula = ""

            ' notProcessed is stored as the text "true" or "false", not as a Boolean.
            stringmap.addElement("notProcessed", "true")
        Else
            stringmap.addElement("notProcessed", "false")

        End If
        ' addInputs runs on both paths, so on the unprocessed path it is called with an empty
        ' formula.
        bounded = addInputs(stringmap, formula)
        ' This condition is the exact complement of the earlier test, so each call takes exactly
        ' one of the two paths. On this path construction, the optional bounds step and removal of
        ' the component all run, in that order.
        If built Or isOutput Or usingParameters Then
            ' Optional parameters are added after the type and positional arguments and before
            ' construction, so the builder receives a complete map.
            addOptionalParameters(stringmap, correlationmap, formula)
            ' nextPart is replaced by the constructed text here, so on this path the caller never
            ' gets the original formula back through nextPart. tempMap is the same map the output
            ' branch filled.
            nextPart = constructMRDistribution(stringmap, correlationmap, r, tempMap)
            ' bounded comes from addInputs above and is used only on this path. addMRInput runs
            ' after construction, so it acts on the finished text in nextPart.
            If bounded Then
                ' addMRInput receives the constructed text and the same map that construction
                ' used, and is called only when addInputs reported bounds for this formula.
                addMRInput(nextPart, stringmap)
            End If
            ' The component is removed from formula last. Every reader above extracts arguments by
            ' position from the same text, so removing it earlier would shift those positions.
            removeNextAtRiskComponent(formula)
        End If
        ' The result is built alone, not the processed state. RiskOutput and RiskCollect are
        ' marked notProcessed = false yet return False, so callers must not read False as "left
        ' untouched".
        Return built
    End Function
#End Region


End Class
