' Turns a distribution or simulation-result description held in a StringMap into the text of a
' spreadsheet formula call. constructMRFunction picks the target function from the map's "type"
' entry and starts the text with initFormula. It then appends each parameter with addArgument and
' finishes through addMRShift and cleanupFormula. Parameters are copied as strings, so each one
' can be a literal number, a cell reference or a small expression built here, such as 1/rate.
' Forecast statistics also read values by running add-in macros through xlApp, and one case
' subtracts a run preference after the call is closed.
Option Strict Off 
Option Explicit On
Imports Microsoft.VisualBasic.DateAndTime
Partial Public Class CrystalBallUtil
    ''' <summary>
    ''' Returns formula text for the description in stringmap. location is read only by the
    ''' getforestat case, where a non-numeric index is looked up as an address on the worksheet that
    ''' contains location. Each value is read from stringmap by key and converted with ToString, so
    ''' the map must hold every key the chosen case asks for. MRFunction changes only through the
    ''' helper calls and the few direct concatenations below.
    ''' </summary>
    Public Function constructMRFunction(ByRef stringmap As StringMap, ByRef location As Microsoft.Office.Interop.Excel.Range) As String
        ' Stays Nothing unless index code "58" sets it, and only then is a subtraction appended
        ' after the formula is closed.
        Dim shift As Object
        Dim MRFunction As String
        ' Starting empty means a type matching no case below adds nothing here, and the closing
        ' steps after the Select then run on the empty string.
        MRFunction = ""
        Dim arg As String

        Dim arg1 As String
        Dim arg2 As String
        Dim fore As String
        Dim i1 As Object
        Dim i2 As Object
        Dim i3 As Object
        Dim wbname As String
        Dim wkshtname As String
        Dim currentsample As String
        Dim type As String

        ' Cases are chosen by exact string match on the "type" entry.
        type = stringmap.findElement("type").ToString
        Select Case type
            Case "beta"
                initFormula(MRFunction, "VoseBeta")

                ' In every case the order of the addArgument calls fixes each value's position in
                ' the call, so swapping two calls would swap parameters such as alpha and beta
                ' without any error.
                arg = stringmap.findElement("alpha").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("beta").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "beta2"
                initFormula(MRFunction, "VoseBeta4")

                ' Same alpha and beta keys as "beta", followed by min and max, giving four
                ' positional arguments.
                arg = stringmap.findElement("alpha").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("beta").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("min").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("max").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "betapert"
                'PERT distribution
                initFormula(MRFunction, "VosePert")

                ' Positions run min, likeliest, max, the same order the triangular case uses.
                arg = stringmap.findElement("min").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("max").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "binomial"

                initFormula(MRFunction, "VoseBinomial")

                arg = stringmap.findElement("trials").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "discruniform"
                initFormula(MRFunction, "VoseDUniform")

                ' Each bound can be a number or a cell reference.
                arg1 = stringmap.findElement("min").ToString
                arg2 = stringmap.findElement("max").ToString
                ' The workbook and sheet names are looked up only in this case, because only
                ' discruniform resolves references to raw cell content.
                wbname = excelData.getInputWorkbook().Name
                wkshtname = excelData.getCurrentWorksheet().Name
                ' A non-numeric bound is treated as a reference and replaced by the raw content of
                ' that cell on the input workbook's current worksheet, so a bound of B3 becomes
                ' whatever B3 holds, while a numeric bound such as 10 is kept as the text 10.
                If Not IsNumeric(arg1) Then
                    arg1 = getRawCellContent(wbname, wkshtname, arg1)
                End If
                If Not IsNumeric(arg2) Then
                    arg2 = getRawCellContent(wbname, wkshtname, arg2)
                End If

                ' Both bounds are merged into one argument by createValuesArray, so VoseDUniform
                ' receives a single argument here rather than a separate min and max.
                arg = createValuesArray(arg1, arg2)
                addArgument(MRFunction, Nothing, arg)

            Case "exponential"

                initFormula(MRFunction, "VoseExpon")

                ' The rate is passed as its reciprocal, written as an expression for the
                ' spreadsheet to evaluate. A rate of 4 gives the text 1/4, and a rate given as C2
                ' gives 1/C2. A rate of 0 divides by zero when the cell evaluates.
                arg = "1/" + stringmap.findElement("rate").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "gamma"

                initFormula(MRFunction, "VoseGamma")

                arg = stringmap.findElement("shape").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "geometric"

                initFormula(MRFunction, "VoseGeometric")

                arg = stringmap.findElement("probability").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "hypergeometric2"

                initFormula(MRFunction, "VoseHypergeo")

                ' The success count is passed as given, with trials and population after it.
                arg = stringmap.findElement("success").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("trials").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("pop").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "hypergeometric"

                initFormula(MRFunction, "VoseHypergeo")

                ' The success count is derived as probability times population and written as an
                ' expression. For example, prob 0.3 and pop 50 give 0.3*50, which evaluates to 15
                ' and fills the same first position that "success" fills in hypergeometric2. Both
                ' forms end with the same trials and pop arguments.
                arg = stringmap.findElement("prob").ToString + "*" + stringmap.findElement("pop").ToString


                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("trials").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("pop").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "logistic"

                initFormula(MRFunction, "VoseLogistic")

                arg = stringmap.findElement("mean").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "lognormal"

                initFormula(MRFunction, "VoseLognormal")

                arg = stringmap.findElement("mean").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "lognormal2"

                ' Reads the same mean and stddev keys as "lognormal"; only the target function
                ' name differs.
                initFormula(MRFunction, "VoseLognormalE")

                arg = stringmap.findElement("mean").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "maxextreme"

                initFormula(MRFunction, "VoseExtValueMax")

                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "minextreme"

                ' Shares the likeliest and scale keys with maxextreme and differs only in the
                ' function name.
                initFormula(MRFunction, "VoseExtValueMin")

                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "negbinomial"

                initFormula(MRFunction, "VoseNegBin")

                arg = stringmap.findElement("shape").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("probability").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "normal"

                initFormula(MRFunction, "VoseNormal")

                arg = stringmap.findElement("mean").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("stddev").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "pareto"

                initFormula(MRFunction, "VosePareto")

                ' "location" here is a key in the map, not the location parameter of this
                ' function.
                arg = stringmap.findElement("shape").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("location").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "poisson"

                initFormula(MRFunction, "VosePoisson")

                arg = stringmap.findElement("rate").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "student"

                initFormula(MRFunction, "VoseStudent3")
                ' The arguments are the midpoint, then a rescaled spread, then the degrees of
                ' freedom.
                arg = stringmap.findElement("midpoint").ToString
                addArgument(MRFunction, Nothing, arg)
                ' The scale is multiplied by the square root of deg/(deg-2), written as an
                ' expression. Scale 2 and deg 6 give 2*(6/(6-2))^(1/2), about 2.449. The deg text
                ' appears twice, so a reference is repeated as written. When the spreadsheet
                ' evaluates it, a deg of 2 makes the divisor zero, and a deg below 2 makes the
                ' root's argument negative.
                arg = stringmap.findElement("scale").ToString + "*(" + stringmap.findElement("deg").ToString + "/(" + stringmap.findElement("deg").ToString + "-2))^(1/2)"
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("deg").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "triangular"

                initFormula(MRFunction, "VoseTriangle")

                arg = stringmap.findElement("min").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("likeliest").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("max").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "uniform"

                initFormula(MRFunction, "VoseUniform")

                arg = stringmap.findElement("min").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("max").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "weibull"

                initFormula(MRFunction, "VoseWeibull")

                arg = stringmap.findElement("shape").ToString
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("scale").ToString
                addArgument(MRFunction, Nothing, arg)

            Case "yesno"

                initFormula(MRFunction, "VoseBernoulli")

                arg = stringmap.findElement("probability").ToString
                addArgument(MRFunction, Nothing, arg)


            Case "getassumper"
                'Simulate
                initFormula(MRFunction, "VoseSimulate")

                ' The first argument is distribution text built by constructMRDistObj from the
                ' same stringmap. The percent becomes a fraction expression, so a percent of 90
                ' gives 90/100.
                arg = constructMRDistObj(stringmap)
                addArgument(MRFunction, Nothing, arg)
                arg = stringmap.findElement("percent").ToString + "/100"
                addArgument(MRFunction, Nothing, arg)


            Case "getcertainty"
                'VoseSimProbability(range,value)
                initFormula(MRFunction, "VoseSimProbability")
                ' fore is read before value, but positions are set by the addArgument calls, so
                ' the forecast comes first and the value second.
                fore = stringmap.findElement("fore").ToString
                arg = stringmap.findElement("value").ToString
                addArgument(MRFunction, Nothing, fore)
                addArgument(MRFunction, Nothing, arg)

            Case "getforepercent"
                'VoseSimPercentile
                initFormula(MRFunction, "VoseSimPercentile")
                fore = stringmap.findElement("fore").ToString
                ' Same fraction conversion as in getassumper: a percent of 5 gives 5/100.
                arg = stringmap.findElement("percent").ToString + "/100"
                addArgument(MRFunction, Nothing, fore)
                addArgument(MRFunction, Nothing, arg)
            Case "iterations"
                'VoseCurrentSim
                initFormula(MRFunction, "VoseCurrentSim")
            ' iterations adds no arguments, so its call is completed only by the closing steps
            ' after the Select.
            Case "getforestat"
                currentsample = stringmap.findElement("index").ToString
                ' A non-numeric index is taken as an address on the sheet that holds location and
                ' replaced by that cell's value as text. The cases below compare strings, so the
                ' cell must yield exactly text such as 2. Text like 2.5 matches no case.
                If Not (IsNumeric(currentsample)) Then
                    currentsample = location.Worksheet.Range(currentsample).Value.ToString
                End If
                ' An index that matches none of these codes leaves MRFunction empty. The closing
                ' steps at the end of the function still run on the empty string.
                ' GetFore reads the forecast range on the active sheet, so the current worksheet is
                ' activated before any capability case calls it.
                excelData.getCurrentWorksheet.Activate()
                Select Case currentsample
                    Case "1"
                        ' Code 1 takes no range argument. Codes 2 through 11 each pass the map's
                        ' range as their only argument.
                        initFormula(MRFunction, "VoseCurrentSample")
                    Case "2"
                        initFormula(MRFunction, "VoseSimMean")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "5"
                        initFormula(MRFunction, "VoseSimStdev")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "6"
                        initFormula(MRFunction, "VoseSimVariance")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "7"
                        initFormula(MRFunction, "VoseSimSkewness")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "8"
                        initFormula(MRFunction, "VoseSimKurtosis")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "9"
                        initFormula(MRFunction, "VoseSimCofV")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "10"
                        initFormula(MRFunction, "VoseSimMin")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)

                    Case "11"
                        initFormula(MRFunction, "VoseSimMax")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                    Case "12"
                        ' Code 12 writes a difference of two calls over the same range, max minus
                        ' min. cleanupFormula completes the first call, and then the second
                        ' function name is appended directly, with its opening parenthesis. The
                        ' range argument that follows goes into that second call, which the
                        ' closing steps after the outer Select complete. With range A1:A10, both
                        ' calls read A1:A10.
                        initFormula(MRFunction, "VoseSimMax")
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        cleanupFormula(MRFunction)
                        MRFunction = MRFunction + "-VoseSimMin("
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)

                    Case "50"

                        ' Codes 50 to 64 read values for the forecast range by running the
                        ' add-in's GetFore macro through xlApp, passing the same range text that
                        ' becomes the formula's first argument. The value from code 20 is kept in
                        ' i1, from 21 in i2 and from 22 in i3. They are read once per run call,
                        ' when the formula is built, and are placed after the range.
                        initFormula(MRFunction, "VoseSixSigmaCp")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        addArgument(MRFunction, Nothing, i2)

                    Case "51"
                        initFormula(MRFunction, "VoseSixSigmaCpkLower")
                        ' Code 51 needs only the code-20 value, and code 52 below needs only the
                        ' code-21 value.
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)


                    Case "52"
                        initFormula(MRFunction, "VoseSixSigmaCpkUpper")
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)

                        addArgument(MRFunction, Nothing, i2)

                    Case "53"
                        initFormula(MRFunction, "VoseSixSigmaCpk")

                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        addArgument(MRFunction, Nothing, i2)
                    Case "54"
                        initFormula(MRFunction, "VoseSixSigmaCpm")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)

                        ' Code 54 is the only case that also reads code 22, which it passes as the
                        ' fourth argument.
                        i3 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 22)

                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        addArgument(MRFunction, Nothing, i2)
                        addArgument(MRFunction, Nothing, i3)
                    Case "55"
                        initFormula(MRFunction, "VoseSixSigmaZlower")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)

                    Case "56"
                        initFormula(MRFunction, "VoseSixSigmaZupper")
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i2)

                    Case "57"
                        ' The function name begins with a minus sign, so the whole call is
                        ' negated, and 0 and 1 fill its first two positions. i2 is read before i1,
                        ' but i1 still goes to the lower call and i2 to the upper.
                        initFormula(MRFunction, "-VoseNormal")
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)
                        arg = "1"
                        addArgument(MRFunction, Nothing, arg)
                        ' The two defect-probability calls are written inline as one argument. i1
                        ' and i2 are embedded as literal text through CStr, joined with the listSeparator
                        ' separator, and given a shift of 0. The pair is then passed as the third
                        ' argument of -VoseNormal(0, 1, ...).
                        arg = "VoseSixSigmaProbDefectShiftLower(" & stringmap.findElement("range").ToString & listSeparator & CStr(i1) & listSeparator & "0)+VoseSixSigmaProbDefectShiftUpper(" & stringmap.findElement("range").ToString & listSeparator & CStr(i2) & listSeparator & "0)"
                        addArgument(MRFunction, Nothing, arg)

                    Case "58"
                        ' Builds the same text as code 57. Afterwards, code 58 also reads a run
                        ' preference that is subtracted from the finished formula.
                        initFormula(MRFunction, "-VoseNormal")

                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)
                        arg = "1"
                        addArgument(MRFunction, Nothing, arg)
                        arg = "VoseSixSigmaProbDefectShiftLower(" & stringmap.findElement("range").ToString & listSeparator & CStr(i1) & listSeparator & "0)+VoseSixSigmaProbDefectShiftUpper(" & stringmap.findElement("range").ToString & listSeparator & CStr(i2) & listSeparator & "0)"
                        addArgument(MRFunction, Nothing, arg)
                        ' This is the only place shift is set. The GetRunPrefs macro runs with
                        ' code 54, and its result is appended only after cleanupFormula, so it
                        ' stays outside the call's arguments.
                        shift = xlApp.Run("'CBDevKit.xla'!cb.GetRunPrefs", 54)
                    Case "59"
                        ' Codes 59 to 64 end with a literal 0 after the range and the macro
                        ' values. 59 and 62 use only the code-20 value, 60 and 63 only the code-21
                        ' value, and 61 and 64 use both, i1 first.
                        initFormula(MRFunction, "VoseSixSigmaProbDefectShiftLower")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)

                    Case "60"
                        initFormula(MRFunction, "VoseSixSigmaProbDefectShiftUpper")
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i2)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)
                    Case "61"
                        initFormula(MRFunction, "VoseSixSigmaProbDefectShift")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        addArgument(MRFunction, Nothing, i2)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)
                    Case "62"
                        initFormula(MRFunction, "VoseSixSigmaDefectShiftPPMLower")
                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)

                    Case "63"
                        initFormula(MRFunction, "VoseSixSigmaDefectShiftPPMUpper")
                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)
                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i2)
                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)
                    Case "64"
                        initFormula(MRFunction, "VoseSixSigmaDefectShiftPPM")

                        i1 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 20)

                        i2 = xlApp.Run("'CBDevKit.xla'!cb.GetFore", stringmap.findElement("range").ToString, 21)


                        arg = stringmap.findElement("range").ToString
                        addArgument(MRFunction, Nothing, arg)
                        addArgument(MRFunction, Nothing, i1)
                        addArgument(MRFunction, Nothing, i2)

                        arg = "0"
                        addArgument(MRFunction, Nothing, arg)

                End Select
        End Select

        ' A list separator is added after the last argument before addMRShift receives the map, so
        ' anything it adds follows the existing arguments in the same call. This uses the same
        ' listSeparator that joins the inline arguments in codes 57 and 58.
        MRFunction = MRFunction + listSeparator
        addMRShift(MRFunction, stringmap)

        ' cleanupFormula runs after addMRShift, so its handling of the text's end also covers what
        ' addMRShift added. It must run before the shift subtraction, or that subtraction would
        ' fall inside the argument list.
        cleanupFormula(MRFunction)

        If shift IsNot Nothing Then
            ' shift is an Object, so CStr converts whatever the macro returned. A shift of 1.5
            ' appends -1.5 to the closed formula, and a shift of 0 still appends -0.
            MRFunction = MRFunction & "-" & CStr(shift)
        End If
        ' The result is returned by assigning to the function name, which works the same as a
        ' Return statement here.
        constructMRFunction = MRFunction

    End Function

End Class
