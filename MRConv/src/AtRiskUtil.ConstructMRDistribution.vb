Imports Microsoft.Office.Interop.Excel

Partial Public Class AtRiskUtil
    ''' <summary>
    ''' Builds the target add-in formula text for one parsed source function. The "type" entry of
    ''' stringmap picks the target function. After the Select, correlation, bounds and shift are
    ''' added for every type except makeinput. The "deleted" type returns an empty string.
    ''' </summary>
    Public Function constructMRDistribution(ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef location As Range, tempMap As StringMap) As String
        ' Starts empty and goes to every helper call below, which build onto it, so whatever the
        ' Select leaves here is the text that correlation, bounds, shift and the final
        ' cleanupformula work on. If no Case writes to it, it reaches those helpers still empty.
        Dim formula As String = ""
        ' Holds text from a nested builder: the distribution text from constructMRFunctions in the
        ' comp, splice and theo cases, or the GetSixSigma result that extractParameter reads by
        ' position. Each new call overwrites it, so its value must be added to formula before the
        ' next call is made.
        Dim mainfunction As String
        ' "type" must be present, because ToString is called on it here. An unmatched type leaves
        ' formula empty, and only the helpers after the Select act on it.
        Select Case stringmap.findElement("type").ToString()
            ' collect takes no argument from stringmap. Any further arguments come only from the
            ' shared correlation, bounds and shift steps after the Select.
            Case "collect"
                initFormula(formula, "VoseInput")
            Case "output"
                initFormula(formula, "VoseOutput")
                ' outputname, outputrange and outputpos go to addOptionalArgument as raw objects,
                ' without ToString. Any of them can therefore be missing from stringmap without
                ' this case throwing.
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputname"))
                ' The empty argument holds the second slot, so outputrange and outputpos stay in
                ' the third and fourth positions.
                addOptionalArgument(formula, Nothing, "")
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputrange"))
                addOptionalArgument(formula, Nothing, stringmap.findElement("outputpos"))
            ' Each distribution case reads its parameters by key from stringmap and adds them in
            ' the order written, so here alpha comes first and beta second. The parser must store
            ' exactly these key names, because findElement returning Nothing makes ToString throw.
            Case "beta"
                initFormula(formula, "VoseBeta")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            ' expon takes a single argument, read from the alpha key.
            Case "expon"
                initFormula(formula, "VoseExpon")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
            Case "binomial"
                initFormula(formula, "VoseBinomial")
                addArgument(formula, Nothing, stringmap.findElement("n").ToString())
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
            ' normal reads its second argument from the rho entry, so the parser must store that
            ' parameter under rho for this case to build.
            Case "normal"
                initFormula(formula, "VoseNormal")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString())
                addArgument(formula, Nothing, stringmap.findElement("rho").ToString())
            Case "chisq"
                initFormula(formula, "VoseChiSq")
                addArgument(formula, Nothing, stringmap.findElement("nu").ToString())
            Case "erf"
                initFormula(formula, "VoseErf")
                addArgument(formula, Nothing, stringmap.findElement("h").ToString())
            Case "erlang"
                initFormula(formula, "VoseErlang")
                addArgument(formula, Nothing, stringmap.findElement("m").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            Case "gamma"
                initFormula(formula, "VoseGamma")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            Case "geometric"
                initFormula(formula, "VoseGeometric")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
            ' hypergeo writes n, D and M in that order. The keys are used as written.
            Case "hypergeo"
                initFormula(formula, "VoseHypergeo")
                addArgument(formula, Nothing, stringmap.findElement("n").ToString())
                addArgument(formula, Nothing, stringmap.findElement("D").ToString())
                addArgument(formula, Nothing, stringmap.findElement("M").ToString())
            ' extvalue maps to VoseExtValueMax. extvaluemin further down reads the same a and b
            ' keys in the same order and maps to VoseExtValueMin, so only the function name tells
            ' the two apart.
            Case "extvalue"
                initFormula(formula, "VoseExtValueMax")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            Case "invgauss"
                initFormula(formula, "VoseInvGauss")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString())
                addArgument(formula, Nothing, stringmap.findElement("lambda").ToString())
            Case "logistic"
                initFormula(formula, "VoseLogistic")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            ' lognorm maps to VoseLognormal. lognorm2 further down reads the same mu and sigma
            ' keys but maps to VoseLognormalE.
            Case "lognorm"
                initFormula(formula, "VoseLognormal")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString())
                addArgument(formula, Nothing, stringmap.findElement("sigma").ToString())
            Case "negbin"
                initFormula(formula, "VoseNegBin")
                addArgument(formula, Nothing, stringmap.findElement("s").ToString())
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
            Case "pareto"
                initFormula(formula, "VosePareto")
                addArgument(formula, Nothing, stringmap.findElement("theta").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
            ' The middle value of a three-point shape is read from a different key in each case:
            ' mostlik here, mostl for pert, base for vary and mode for doubletriang. A parser
            ' change must keep each key matched to its own case.
            Case "triangle"
                initFormula(formula, "VoseTriangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("mostlik").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "uniform"
                initFormula(formula, "VoseUniform")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "weibull"
                initFormula(formula, "VoseWeibull")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            Case "student"
                initFormula(formula, "VoseStudent")
                addArgument(formula, Nothing, stringmap.findElement("nu").ToString())
            Case "rayleigh"
                initFormula(formula, "VoseRayleigh")
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            Case "poisson"
                initFormula(formula, "VosePoisson")
                addArgument(formula, Nothing, stringmap.findElement("lambda").ToString())
            Case "pert"
                initFormula(formula, "VosePert")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("mostl").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            ' pareto2 reads p and q, while pareto above reads theta and a. The two share no keys.
            Case "pareto2"
                initFormula(formula, "VosePareto2")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
                addArgument(formula, Nothing, stringmap.findElement("q").ToString())
            Case "pearson5"
                initFormula(formula, "VosePearson5")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            ' pearson6 writes its two shape values, alpha1 and alpha2, before beta.
            Case "pearson6"
                initFormula(formula, "VosePearson6")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            ' betageneral maps to VoseBeta4 and writes the two shape values before the min and max
            ' bounds.
            Case "betageneral"
                initFormula(formula, "VoseBeta4")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "lognorm2"
                initFormula(formula, "VoseLognormalE")
                addArgument(formula, Nothing, stringmap.findElement("mu").ToString())
                addArgument(formula, Nothing, stringmap.findElement("sigma").ToString())
            ' intuniform maps to VoseStepUniform. The step value is the third argument, after min
            ' and max.
            Case "intuniform"
                initFormula(formula, "VoseStepUniform")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, stringmap.findElement("step").ToString())
            Case "loglogistic"
                initFormula(formula, "VoseLoglogistic")
                addArgument(formula, Nothing, stringmap.findElement("alpha").ToString())
                addArgument(formula, Nothing, stringmap.findElement("beta").ToString())
            ' cumul, cumuld and general all read min, max, xarray and parray in that order. They
            ' differ only in the target function: VoseCumulA, VoseCumulD or VoseRelative.
            Case "cumul"
                initFormula(formula, "VoseCumulA")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString())
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString())
            Case "cumuld"
                initFormula(formula, "VoseCumulD")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString())
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString())
            ' discrete takes the value array and then the probability array. duniform below takes
            ' only the value array.
            Case "discrete"
                initFormula(formula, "VoseDiscrete")
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString())
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString())
            Case "duniform"
                initFormula(formula, "VoseDUniform")
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString())
            Case "general"
                initFormula(formula, "VoseRelative")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, stringmap.findElement("xarray").ToString())
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString())
            ' histogram takes min, max and parray, and no xarray.
            Case "histogram"
                initFormula(formula, "VoseHistogram")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, stringmap.findElement("parray").ToString())
            ' johnsonsb writes alpha1, alpha2, a and then b.
            Case "johnsonsb"
                initFormula(formula, "VoseJohnsonB")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            Case "johnsonsu"
                initFormula(formula, "VoseJohnsonU")
                addArgument(formula, Nothing, stringmap.findElement("alpha1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("alpha2").ToString())
                ' For johnsonsu, b comes before a, which is the reverse of johnsonsb. Keep this
                ' order when editing either case.
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
            Case "bernoulli"
                initFormula(formula, "VoseBernoulli")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
            Case "cauchy"
                initFormula(formula, "VoseCauchy")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            ' dagum writes b first, followed by a1 and a2.
            Case "dagum"
                initFormula(formula, "VoseDagum")
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a2").ToString())
            ' doubletriang maps to VoseSplitTriangle with six arguments: min, mode, max, a literal
            ' 0, p and a literal 1. For example, min 1, mode 2, max 5 and p 0.3 give the arguments
            ' 1, 2, 5, 0, 0.3, 1 in that order.
            Case "doubletriang"
                initFormula(formula, "VoseSplitTriangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("mode").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
                addArgument(formula, Nothing, "0")
                addArgument(formula, Nothing, stringmap.findElement("p").ToString())
                addArgument(formula, Nothing, "1")
            Case "extvaluemin"
                initFormula(formula, "VoseExtValueMin")
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            Case "f"
                initFormula(formula, "VoseF")
                addArgument(formula, Nothing, stringmap.findElement("x").ToString())
                addArgument(formula, Nothing, stringmap.findElement("y").ToString())
            ' fatiguelife maps to VoseFatigue in the order g, b, a, which is not the order of the
            ' key names' letters.
            Case "fatiguelife"
                initFormula(formula, "VoseFatigue")
                addArgument(formula, Nothing, stringmap.findElement("g").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
            Case "frechet"
                initFormula(formula, "VoseGEV")
                ' Frechet is rewritten as VoseGEV with location b+g, scale b/a and shape 1/a. The
                ' parts stay as formula text, so cell references still work. For example, a=2,
                ' b=3, g=1 gives VoseGEV(3+1, 3/2, 1/2), which is location 4, scale 1.5 and shape
                ' 0.5.
                Dim b As String = stringmap.findElement("b").ToString()
                ' b and a are read once into locals because each of them appears in two of the
                ' three arguments built below.
                Dim a As String = stringmap.findElement("a").ToString()
                addArgument(formula, Nothing, b + "+" + stringmap.findElement("g").ToString())
                addArgument(formula, Nothing, b + "/" + a)
                addArgument(formula, Nothing, "1/" + a)
            ' hypsecant maps to VoseHS with g and then b.
            Case "hypsecant"
                initFormula(formula, "VoseHS")
                addArgument(formula, Nothing, stringmap.findElement("g").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
            ' kumaraswamy maps to VoseKumaraswamy4 and writes the shape values a1 and a2 before
            ' min and max.
            Case "kumaraswamy"
                initFormula(formula, "VoseKumaraswamy4")
                addArgument(formula, Nothing, stringmap.findElement("a1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a2").ToString())
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "laplace"
                initFormula(formula, "VoseLaplace")
                addArgument(formula, Nothing, stringmap.findElement("m").ToString())
                addArgument(formula, Nothing, stringmap.findElement("s").ToString())
            ' levy writes c before a.
            Case "levy"
                initFormula(formula, "VoseLevy")
                addArgument(formula, Nothing, stringmap.findElement("c").ToString())
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
            Case "reciprocal"
                initFormula(formula, "VoseReciprocal")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "trigen"
                initFormula(formula, "VoseTriangleAlt")
                ' The first three values are copied through unchanged. Only the two percentage
                ' arguments below are rewritten.
                addArgument(formula, Nothing, stringmap.findElement("a").ToString())
                addArgument(formula, Nothing, stringmap.findElement("b").ToString())
                addArgument(formula, Nothing, stringmap.findElement("c").ToString())
                ' P and Q are divided by 100, so a source value of 10 becomes 10/100, which is
                ' 0.1. They stay as text, so cell references are scaled the same way.
                addArgument(formula, Nothing, stringmap.findElement("P").ToString() + "/100")
                addArgument(formula, Nothing, stringmap.findElement("Q").ToString() + "/100")
            Case "vary"
                ' vary becomes a triangle, with base as the middle argument.
                initFormula(formula, "VoseTriangle")
                addArgument(formula, Nothing, stringmap.findElement("min").ToString())
                addArgument(formula, Nothing, stringmap.findElement("base").ToString())
                addArgument(formula, Nothing, stringmap.findElement("max").ToString())
            Case "stddev"
                initFormula(formula, "VoseSimStdev")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                ' simnumber goes to addOptionalArgument as the raw object, without ToString, so it
                ' may be missing here. Values passed to addArgument must be present, or ToString
                ' throws.
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' mean, min, max, kurtosis, variance and skewness, like stddev, take one required
            ' location and an optional simnumber. They differ only in the target function.
            Case "mean"
                initFormula(formula, "VoseSimMean")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "min"
                initFormula(formula, "VoseSimMin")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "max"
                initFormula(formula, "VoseSimMax")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "kurtosis"
                initFormula(formula, "VoseSimKurtosis")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "variance"
                initFormula(formula, "VoseSimVariance")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "skewness"
                initFormula(formula, "VoseSimSkewness")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "targetD"
                ' The "1-" prefix goes into initFormula as part of the function name text, so the
                ' cell gets the complement of VoseSimProbability. xtoq below builds the same text.
                initFormula(formula, "1-VoseSimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' xtop writes the same arguments as targetD and xtoq but without the "1-" prefix, so
            ' the end of the method does not wrap it in parentheses.
            Case "xtop"
                initFormula(formula, "VoseSimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' xtoq builds exactly the text targetD builds. Both are wrapped in parentheses after
            ' the Select.
            Case "xtoq"
                initFormula(formula, "1-VoseSimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("targval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' percentile passes perval unchanged. ptox below builds identical text.
            Case "percentile"
                initFormula(formula, "VoseSimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "percentileD"
                initFormula(formula, "VoseSimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                ' The upper-tail percentile is written as the complement of perval. For example,
                ' perval 0.9 becomes "1-0.9", which is 0.1. qtox does the same; percentile and
                ' ptox pass perval unchanged.
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "ptox"
                initFormula(formula, "VoseSimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' qtox builds exactly the text percentileD builds, with perval written as its
            ' complement.
            Case "qtox"
                initFormula(formula, "VoseSimPercentile")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' Both halves read location and simnumber from stringmap again, so VoseSimMax and
            ' VoseSimMin always refer to the same cell and simulation number.
            Case "range"
                initFormula(formula, "VoseSimMax")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
                ' cleanupformula runs here just as it does at the end. This finishes the
                ' VoseSimMax part the same way before "-VoseSimMin(" starts a second call on the
                ' same location and simnumber.
                cleanupformula(formula)
                ' This text starts the second call straight after the ")" that cleanupformula just
                ' added. The final cleanupformula after the Select then closes VoseSimMin, and the
                ' end of the method wraps the whole difference in parentheses.
                formula += "-VoseSimMin("
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "simtable"
                initFormula(formula, "VoseSimTable")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                ' The empty second argument goes through addArgument rather than
                ' addOptionalArgument, so VoseSimTable always gets a second slot.
                addArgument(formula, Nothing, "")
            Case "comp"
                initFormula(formula, "VoseAggregateMC")
                ' The first nested function, built from index 1 with False as the last argument,
                ' becomes the first argument of VoseAggregateMC. It is added before index 2 is
                ' built because mainfunction is reused.
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, False)
                addArgument(formula, Nothing, mainfunction)
                ' The second nested function, built from index 2 with True, is the severity text.
                ' It may have bounds and shift spliced into it below before it is added.
                mainfunction = constructMRFunctions(stringmap, 2, correlationmap, True)
                ' deduct and limit are kept as raw objects so the IsNothing test below can tell
                ' whether each was given.
                Dim ded = stringmap.findElement("deduct")
                Dim lim = stringmap.findElement("limit")
                ' Bounds and shift are added only when both deduct and limit are present. If
                ' either is missing, the severity function is passed through unchanged.
                If Not IsNothing(ded) And Not IsNothing(lim) Then
                    ' Everything from the last ")" of the severity text onward is dropped, so the
                    ' bounds and shift land inside that call as further arguments. The ")"
                    ' appended after VoseShift(...) closes it again. The severity text must
                    ' contain ")", or Substring is given a length of -1 and throws.
                    mainfunction = mainfunction.Substring(0, mainfunction.LastIndexOf(")"))
                    ' The bounds run from the deductible to deductible plus limit. For example,
                    ' deduct 100 and limit 500 give VoseXBounds over 100 to 100+500, which is 600,
                    ' and the next line adds VoseShift(-100), so the payout runs from 0 to 500.
                    mainfunction += listSeparator + "VoseXBounds(" + ded.ToString() + listSeparator + ded.ToString() + "+" + lim.ToString() + ")" + listSeparator
                    ' Worked through with a comma as listSeparator: a severity text of
                    ' VoseLognormal(10,2), deduct 100 and limit 500 becomes
                    ' VoseLognormal(10,2,VoseXBounds(100,100+500),VoseShift(-100)). The first ")"
                    ' of the "))" closes VoseShift, and the second restores the one that Substring
                    ' removed.
                    mainfunction += "VoseShift(-" + ded.ToString() + "))"
                End If
                ' This runs whether or not bounds were spliced in, so VoseAggregateMC always
                ' receives both nested functions.
                addArgument(formula, Nothing, mainfunction)
            Case "splice"
                initFormula(formula, "VoseSplice")
                ' splice builds both nested functions with True and adds the first before building
                ' the second, because mainfunction is reused. The splice point follows as the
                ' third argument.
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                mainfunction = constructMRFunctions(stringmap, 2, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, stringmap.findElement("point").ToString())
            ' Each theo statistic wraps one nested function, built from index 1 with True, in the
            ' matching Vose function. theostdev, theokurt, theomax, theomean, theomin and
            ' theovariance below have the same shape.
            Case "theoskew"
                initFormula(formula, "VoseSkewness")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theostdev"
                initFormula(formula, "VoseStDev")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theokurt"
                initFormula(formula, "VoseKurtosis")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theomax"
                initFormula(formula, "VoseMax")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theomean"
                initFormula(formula, "VoseMean")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theomin"
                initFormula(formula, "VoseMin")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theovariance"
                initFormula(formula, "VoseVariance")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            ' VoseSimulate gets the nested function and perval unchanged. theoptox below builds
            ' identical text.
            Case "theopercentile"
                initFormula(formula, "VoseSimulate")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString())
            ' This case writes "1-" before perval, as percentileD does. theoqtox below builds
            ' identical text.
            Case "theopercentileD"
                initFormula(formula, "VoseSimulate")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString())
            Case "theoptox"
                initFormula(formula, "VoseSimulate")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, stringmap.findElement("perval").ToString())
            Case "theoqtox"
                initFormula(formula, "VoseSimulate")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, "1-" + stringmap.findElement("perval").ToString())
            Case "theorange"
                initFormula(formula, "VoseMax")
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                ' As in the range case, VoseMax is closed here so that "-VoseMin(" can follow
                ' directly. The final cleanupformula after the Select closes the VoseMin call.
                cleanupformula(formula)
                formula += "-VoseMin("
                ' The nested function is built a second time with the same arguments, so VoseMin
                ' gets the same distribution text as VoseMax.
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
            Case "theotarget"
                initFormula(formula, "VoseProb")
                ' The target value comes before the distribution text, and a literal 1 closes the
                ' call. theotargetd and theoxtoq use the same arguments under the "1-" prefix.
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString())
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                ' The closing literal 1 is written in every VoseProb case: theotarget,
                ' theotargetd, theoxtop and theoxtoq.
                addArgument(formula, Nothing, "1")
            Case "theotargetd"
                initFormula(formula, "1-VoseProb")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString())
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, "1")
            ' theoxtop builds exactly the text theotarget builds.
            Case "theoxtop"
                initFormula(formula, "VoseProb")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString())
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, "1")
            Case "theoxtoq"
                initFormula(formula, "1-VoseProb")
                addArgument(formula, Nothing, stringmap.findElement("targetval").ToString())
                mainfunction = constructMRFunctions(stringmap, 1, correlationmap, True)
                addArgument(formula, Nothing, mainfunction)
                addArgument(formula, Nothing, "1")
            ' The six-sigma cases read parameters by position from the GetSixSigma text. The
            ' lower-only variants (cpklower, pnclower, ppmlower, zlower) take position 1, and the
            ' upper-only variants take position 2. Position 3 is used only by cpm, 4 by the
            ' shift-based ones, and 5 by the x-bound ones. simnumber is required in every
            ' six-sigma case: its ToString throws if findElement returns Nothing.
            Case "cp"
                ' data is used twice. It is the first argument of the target function and also the
                ' input to GetSixSigma, whose returned text extractParameter then splits by
                ' position.
                initFormula(formula, "VoseSixSigmaCp")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                ' tempMap is used only in the six-sigma cases, where it is passed to GetSixSigma
                ' together with stringmap.
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                ' simnumber goes through addArgument here, unlike in the statistics cases, so it
                ' always fills the last slot of a six-sigma call.
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "cpk"
                initFormula(formula, "VoseSixSigmaCpk")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "cpklower"
                initFormula(formula, "VoseSixSigmaCpkLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "cpkupper"
                initFormula(formula, "VoseSixSigmaCpkUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            ' cpm is the only case that reads position 3, added after positions 1 and 2.
            Case "cpm"
                initFormula(formula, "VoseSixSigmaCpm")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 3).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "dpm"
                initFormula(formula, "VoseSixSigmaDefectPPM")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "riskK"
                initFormula(formula, "VoseSixSigmaK")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            ' lowerxbound and upperxbound each take only position 5 from the GetSixSigma text.
            Case "lowerxbound"
                initFormula(formula, "VoseSixSigmaLowerBound")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 5).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            ' pnc adds positions 1, 2 and 4. sigmalevel and yv below read the same three positions
            ' in the same order.
            Case "pnc"
                initFormula(formula, "VoseSixSigmaProbDefectShift")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            ' pnclower and ppmlower take position 1 and the shift at position 4. pncupper and
            ' ppmupper take position 2 and position 4.
            Case "pnclower"
                initFormula(formula, "VoseSixSigmaProbDefectShiftLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "pncupper"
                initFormula(formula, "VoseSixSigmaProbDefectShiftUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "ppmlower"
                initFormula(formula, "VoseSixSigmaDefectShiftPPMLower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "ppmupper"
                initFormula(formula, "VoseSixSigmaDefectShiftPPMUpper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "sigmalevel"
                initFormula(formula, "VoseSixSigmaSigmaLevel")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "upperxbound"
                initFormula(formula, "VoseSixSigmaUpperBound")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 5).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "yv"
                initFormula(formula, "VoseSixSigmaYield")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 4).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "zlower"
                initFormula(formula, "VoseSixSigmaZlower")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            ' zmin reads positions 1 and 2, as cp, cpk, dpm and riskK do.
            Case "zmin"
                initFormula(formula, "VoseSixSigmaZmin")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 1).ToString())
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "zupper"
                initFormula(formula, "VoseSixSigmaZupper")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString())
                mainfunction = GetSixSigma(stringmap.findElement("data").ToString, stringmap, tempMap)
                addArgument(formula, Nothing, extractParameter(mainfunction, 2).ToString())
                addArgument(formula, Nothing, stringmap.findElement("simnumber").ToString())
            Case "correctcorrmat"
                initFormula(formula, "VoseValidCorrmat")
                addArgument(formula, Nothing, stringmap.findElement("mat").ToString())
                ' arr is set only by this case. Nothing in this method reads it, so its effect
                ' lies with whoever reads it after this call.
                arr = True
            ' currentiter and currentsim take no arguments from stringmap.
            Case "currentiter"
                initFormula(formula, "VoseCurrentSample")
            Case "currentsim"
                initFormula(formula, "VoseCurrentSim")
            Case "makeinput"
                initFormula(formula, "VoseInput")
                ' The same local holds inputname and then inputunits. Each is tested for Nothing
                ' separately before ToString is called on it.
                Dim name As Object
                name = stringmap.findElement("inputname")
                ' Name and units are each added only when present. If the name is missing, the
                ' units take the first optional slot.
                If Not IsNothing(name) Then
                    addOptionalArgument(formula, Nothing, name.ToString)
                End If
                name = stringmap.findElement("inputunits")
                If Not IsNothing(name) Then
                    addOptionalArgument(formula, Nothing, name.ToString)
                End If
                cleanupformula(formula)
                ' Returns early, so correlation, bounds, shift, the wrapping in parentheses and
                ' the "deleted" handling below never apply to makeinput. The result has the form
                ' VoseInput(...)+param.
                Return formula + "+" + stringmap.findElement("param").ToString()
            ' coeffofvariance, meanabsdev and stderrofmean follow the statistics pattern: a
            ' required location and an optional simnumber.
            Case "coeffofvariance"
                initFormula(formula, "VoseSimCofV")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "correl"
                initFormula(formula, "VoseSimCorrelation")
                addArgument(formula, Nothing, stringmap.findElement("ref1").ToString())
                addArgument(formula, Nothing, stringmap.findElement("ref2").ToString())
                ' corrtype is read as a raw object and compared as text, so a numeric 1 stored in
                ' the map also counts if its ToString gives "1".
                Dim corrtype As Object = stringmap.findElement("corrtype")
                ' Only the exact text "1" passes 1. Any other value, "0" included, passes 0.
                ' corrtype must be present, or ToString throws.
                If corrtype.ToString = "1" Then
                    addArgument(formula, Nothing, "1")
                Else
                    addArgument(formula, Nothing, "0")
                End If
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' data maps to VoseSimValue and needs both location and sample. simnumber alone is
            ' optional.
            Case "data"
                initFormula(formula, "VoseSimValue")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("sample").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "meanabsdev"
                initFormula(formula, "VoseSimMeanDeviation")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "stderrofmean"
                initFormula(formula, "VoseSimMSE")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            ' target reads its threshold from the value key, while targetD, xtop and xtoq read
            ' targval. The parser must store each under the key its case expects.
            Case "target"
                initFormula(formula, "VoseSimProbability")
                addArgument(formula, Nothing, stringmap.findElement("location").ToString())
                addArgument(formula, Nothing, stringmap.findElement("value").ToString())
                addOptionalArgument(formula, Nothing, stringmap.findElement("simnumber"))
            Case "dataсorrel"
                ' A missing correltype leaves the Select with formula still empty, so no function
                ' is opened for this case.
                Dim [type] As Object = stringmap.findElement("correltype")
                If IsNothing([type]) Then
                    Exit Select
                End If
                ' The text "1" picks the worksheet CORREL function over the two ranges. Any other
                ' value picks VoseSpearman with the same two arguments.
                If [type].ToString = "1" Then
                    initFormula(formula, "CORREL")
                Else
                    initFormula(formula, "VoseSpearman")
                End If
                addArgument(formula, Nothing, stringmap.findElement("range1").ToString)
                addArgument(formula, Nothing, stringmap.findElement("range2").ToString)
            ' resample maps to VoseSample over the data entry, which must be present.
            Case "resample"
                initFormula(formula, "VoseSample")
                addArgument(formula, Nothing, stringmap.findElement("data").ToString)
        End Select
        'check for correlation
        addMRcorrelation(formula, stringmap, correlationmap)
        ' Bounds and shift are added after correlation and before the final cleanupformula, for
        ' every type that reaches this point, statistics included.
        addMRBounds(formula, stringmap)
        ' addMRBounds, just above, removes lBound, rBound, lBoundP and rBoundP from stringmap once
        ' it has written them, so this method changes the map it is given. Whatever addMRShift
        ' appends follows any VoseXBounds or VosePBounds arguments.
        addMRShift(formula, stringmap)
        ' Trailing separators left by the bounds step are trimmed before the closing bracket is
        ' added. With a comma as the separator, text ending in VoseXBounds(1,5), becomes
        ' VoseXBounds(1,5)).
        cleanupformula(formula)
        ' Each comparison below calls findElement("type") again. VB's Or evaluates all three
        ' comparisons rather than stopping at the first match.
        If Not IsNothing(stringmap.findElement("type")) Then
            If stringmap.findElement("type").ToString = "range" _
                Or stringmap.findElement("type").ToString = "targetD" _
                Or stringmap.findElement("type").ToString = "xtoq" Then
                ' range is a difference, and targetD and xtoq start with "1-". The parentheses
                ' keep each one a single term when the result is put inside a larger expression.
                ' Without them, 2*1-X would be read as (2*1)-X.
                formula = "(" + formula + ")"
            ElseIf stringmap.findElement("type").ToString = "deleted" Then
                ' Any text the helpers above produced for a deleted function is thrown away, and
                ' the cell formula becomes empty.
                formula = ""
            End If
        End If
        ' makeinput has already returned above. Every other type ends here, with the wrapped text
        ' for range, targetD and xtoq and an empty string for deleted.
        Return formula
    End Function
End Class
