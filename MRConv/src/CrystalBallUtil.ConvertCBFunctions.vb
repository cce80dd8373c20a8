' Rewrites worksheet formulas that call CB. functions into replacement formulas and records every
' attempt in a report. convertAllCBFunctions hands each worksheet's used range to
' convertCBFunctions, which runs convertCBCellF on each matching cell and writes the result back
' only when the cell's flag says it was processed. convertCBCellF alternates between eatNonCBPart,
' whose nextPart is copied as-is, and convertCBPart, which recognises one CB call by name, stores
' its type and arguments in the per-cell StringMap, and gets the replacement text from
' constructMRFunction. After a recognised call, removeNextCBComponent cuts that call off the
' remaining formula so the loop continues behind it. One StringMap is shared by all these calls
' for a cell and carries the original formula and the notProcessed flag that sets the report
' outcome.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CrystalBallUtil


    ''' <summary>
    ''' Strips the leading function call, including its closing parenthesis, from formula in place.
    ''' The caller expects formula to start at the CB call just converted. For example,
    ''' "CB.Normal(A1,(B1))+2" loses one character per pass: the first "(" sets depth 1, the inner
    ''' pair goes to 2 and back to 1, and the last ")" brings it to 0. That leaves "+2".
    ''' </summary>
    Public Sub removeNextCBComponent(ByRef formula As String)
        Dim leavewhile As Boolean = False
        Dim inQuotes As Boolean = False
        Dim foundOpenParen As Boolean = False
        Dim parenlevel As Integer = 0

        ' The pattern may match anywhere in the text. When there is no "CB." followed later by
        ' "(", nothing is removed.
        If formula Like "*CB.*(*" Then
            While leavewhile = False
                ' Each quote character flips the state, so a doubled quote inside a string literal
                ' flips twice and leaves it unchanged. Parentheses inside quoted text therefore do
                ' not change the depth.
                If Mid(formula, 1, 1) = """" Then
                    If inQuotes Then
                        inQuotes = False
                    Else
                        inQuotes = True
                    End If
                End If
                If Mid(formula, 1, 1) = "(" And Not inQuotes Then
                    foundOpenParen = True
                    parenlevel += 1
                End If
                If Mid(formula, 1, 1) = ")" And Not inQuotes Then
                    parenlevel -= 1
                End If
                ' foundOpenParen keeps the loop from stopping on the name characters, where the
                ' depth is still 0. Because the strip below runs in the same pass, the matching
                ' ")" is removed as well.
                If foundOpenParen And parenlevel = 0 Then
                    leavewhile = True
                End If
                formula = Mid(formula, 2)
            End While
        End If

    End Sub

    ''' <summary>
    ''' Converts the CB call at the front of formula. The replacement text, or the untouched rest of
    ''' the formula, is returned through nextPart. Each pattern needs formula to begin exactly with
    ''' "CB.&lt;name&gt;(", so any text before the call must already have been consumed by the
    ''' caller.
    ''' </summary>
    Public Sub convertCBPart(ByRef formula As String, ByRef r As Excel.Range, ByRef nextPart As String, ByRef stringmap As StringMap)

        Dim comment As String = ""
        nextPart = ""
        Dim found As Boolean = False

        ' The literal "(" right after each name keeps names that share a prefix apart. For
        ' example, "CB.Beta2(x)" fails "CB.Beta(*", so at most one of these blocks runs per call.
        If formula Like "CB.Beta(*" Then

            ' The "type" entry is what identifies the distribution or statistic in the StringMap.
            ' The numbered calls that follow store the arguments at those positions under the
            ' given key names.
            stringmap.addElement("type", "beta")
            addStringParameter(stringmap, formula, 1, "alpha")
            addStringParameter(stringmap, formula, 2, "beta")
            addStringParameter(stringmap, formula, 3, "scale")
            found = True

        End If

        If formula Like "CB.Beta2(*" Then

            stringmap.addElement("type", "beta2")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")
            addStringParameter(stringmap, formula, 3, "alpha")
            addStringParameter(stringmap, formula, 4, "beta")

            found = True

        End If

        If formula Like "CB.BetaPert(*" Then

            stringmap.addElement("type", "betapert")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "likeliest")
            addStringParameter(stringmap, formula, 3, "max")

            found = True

        End If

        If formula Like "CB.Binomial(*" Then

            stringmap.addElement("type", "binomial")
            addStringParameter(stringmap, formula, 1, "probability")
            addStringParameter(stringmap, formula, 2, "trials")

            found = True

        End If

        If formula Like "CB.DiscreteUniform(*" Then


            stringmap.addElement("type", "discruniform")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")

            found = True

        End If

        If formula Like "CB.Exponential(*" Then

            stringmap.addElement("type", "exponential")
            addStringParameter(stringmap, formula, 1, "rate")

            found = True

        End If

        If formula Like "CB.Gamma(*" Then


            stringmap.addElement("type", "gamma")
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "shape")

            found = True

        End If

        If formula Like "CB.Geometric(*" Then

            stringmap.addElement("type", "geometric")
            addStringParameter(stringmap, formula, 1, "probability")

            found = True

        End If

        If formula Like "CB.Hypergeometric(*" Then


            stringmap.addElement("type", "hypergeometric")
            addStringParameter(stringmap, formula, 1, "prob")
            addStringParameter(stringmap, formula, 2, "trials")
            addStringParameter(stringmap, formula, 3, "pop")

            found = True

        End If

        If formula Like "CB.Hypergeometric2(*" Then


            stringmap.addElement("type", "hypergeometric2")
            addStringParameter(stringmap, formula, 1, "success")
            addStringParameter(stringmap, formula, 2, "trials")
            addStringParameter(stringmap, formula, 3, "pop")

            found = True

        End If

        If formula Like "CB.Logistic(*" Then


            stringmap.addElement("type", "logistic")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "scale")

            found = True

        End If

        If formula Like "CB.Lognormal(*" Then


            stringmap.addElement("type", "lognormal")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")

            found = True

        End If

        If formula Like "CB.Lognormal2(*" Then


            stringmap.addElement("type", "lognormal2")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")

            found = True

        End If

        If formula Like "CB.MaxExtreme(*" Then


            stringmap.addElement("type", "maxextreme")
            addStringParameter(stringmap, formula, 1, "likeliest")
            addStringParameter(stringmap, formula, 2, "scale")

            found = True

        End If

        If formula Like "CB.MinExtreme(*" Then


            stringmap.addElement("type", "minextreme")
            addStringParameter(stringmap, formula, 1, "likeliest")
            addStringParameter(stringmap, formula, 2, "scale")

            found = True

        End If

        If formula Like "CB.NegBinomial(*" Then


            stringmap.addElement("type", "negbinomial")
            addStringParameter(stringmap, formula, 1, "probability")
            addStringParameter(stringmap, formula, 2, "shape")
            addStringParameter(stringmap, formula, 2, "shift")

            found = True

        End If

        If formula Like "CB.Normal(*" Then


            stringmap.addElement("type", "normal")
            addStringParameter(stringmap, formula, 1, "mean")
            addStringParameter(stringmap, formula, 2, "stddev")

            found = True

        End If

        If formula Like "CB.Pareto(*" Then


            stringmap.addElement("type", "pareto")
            addStringParameter(stringmap, formula, 1, "location")
            addStringParameter(stringmap, formula, 2, "shape")

            found = True

        End If

        If formula Like "CB.Poisson(*" Then


            stringmap.addElement("type", "poisson")
            addStringParameter(stringmap, formula, 1, "rate")

            found = True

        End If

        If formula Like "CB.StudentT(*" Then


            stringmap.addElement("type", "student")
            addStringParameter(stringmap, formula, 1, "midpoint")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "deg")

            found = True

        End If

        If formula Like "CB.Triangular(*" Then


            stringmap.addElement("type", "triangular")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "likeliest")
            addStringParameter(stringmap, formula, 3, "max")

            found = True

        End If

        If formula Like "CB.Uniform(*" Then


            stringmap.addElement("type", "uniform")
            addStringParameter(stringmap, formula, 1, "min")
            addStringParameter(stringmap, formula, 2, "max")

            found = True

        End If

        If formula Like "CB.Weibull(*" Then


            stringmap.addElement("type", "weibull")
            addStringParameter(stringmap, formula, 1, "shift")
            addStringParameter(stringmap, formula, 2, "scale")
            addStringParameter(stringmap, formula, 3, "shape")

            found = True

        End If

        If formula Like "CB.YesNo(*" Then

            stringmap.addElement("type", "yesno")
            addStringParameter(stringmap, formula, 1, "probability")

            found = True

        End If

        If formula Like "CB.GetAssumPercentFN(*" Then

            stringmap.addElement("type", "getassumper")
            addStringParameter(stringmap, formula, 1, "dist")
            addStringParameter(stringmap, formula, 2, "percent")

            found = True

        End If

        If formula Like "CB.GetCertaintyFN(*" Then

            stringmap.addElement("type", "getcertainty")
            addStringParameter(stringmap, formula, 1, "fore")
            addStringParameter(stringmap, formula, 2, "value")

            found = True

        End If

        If formula Like "CB.GetForePercentFN(*" Then

            stringmap.addElement("type", "getforepercent")
            addStringParameter(stringmap, formula, 1, "fore")
            addStringParameter(stringmap, formula, 2, "percent")

            found = True

        End If

        ' IterationsFN reads no arguments; only its type is recorded.
        If formula Like "CB.IterationsFN(*" Then

            stringmap.addElement("type", "iterations")


            found = True

        End If

        If formula Like "CB.GetForeStatFN(*" Then

            stringmap.addElement("type", "getforestat")
            addStringParameter(stringmap, formula, 1, "range")
            addStringParameter(stringmap, formula, 2, "index")

            ' The index may be a literal number or a reference. When it is not numeric, it is
            ' looked up as a range on the cell's own worksheet and that cell's value is used
            ' instead. An exception raised here is caught in convertCBFunctions, which keeps the
            ' original formula.
            comment = stringmap.findElement("index").ToString
            If Not IsNumeric(comment) Then
                comment = r.Worksheet.Range(comment).Value.ToString
            End If

            ' Only these index values count as recognised. Any other value leaves found False, so
            ' the call takes the unprocessed path below even though its arguments were already
            ' stored.
            Select Case comment
                Case "1"
                    found = True
                Case "2"
                    found = True
                Case "5"
                    found = True
                Case "6"
                    found = True
                Case "7"
                    found = True
                Case "8"
                    found = True
                Case "9"
                    found = True
                Case "10"
                    found = True
                Case "11"
                    found = True
                Case "12"
                    found = True
                Case "50"
                    found = True
                Case "51"
                    found = True
                Case "52"
                    found = True
                Case "53"
                    found = True
                Case "54"
                    found = True
                Case "55"
                    found = True
                Case "56"
                    found = True
                Case "57"
                    found = True
                Case "58"
                    found = True
                Case "59"
                    found = True
                Case "60"
                    found = True
                Case "61"
                    found = True
                Case "62"
                    found = True
                Case "63"
                    found = True
                Case "64"
                    found = True
            End Select

        End If

        ' An unrecognised call ends the conversion for the cell. The whole remaining text, from
        ' this call on, is returned unchanged and formula is emptied, which stops the loop in
        ' convertCBCellF.
        If Not found Then
            nextPart = formula
            formula = ""
            stringmap.addElement("notProcessed", "true")
        Else
            stringmap.addElement("notProcessed", "false")
        End If

        If found Then
            ' constructMRFunction builds the replacement from the values collected above. It must
            ' run before the original call is stripped from formula.
            nextPart = constructMRFunction(stringmap, r)
            removeNextCBComponent(formula)
        End If

    End Sub

    ''' <summary>
    ''' Builds the text for the "dist" value. A "=Vose..." formula that lacks "Object" gets "Object"
    ''' inserted before its first "(" and loses its leading "=". For example, "=VoseNormal(0,1)"
    ''' becomes "=VoseNormalObject(0,1)" and then "VoseNormalObject(0,1)". Any other value,
    ''' including one that already contains "Object", is returned exactly as stored.
    ''' </summary>
    Public Function constructMRDistObj(ByRef stringmap As StringMap) As String
        Dim dist As String = stringmap.findElement("dist").ToString
        Dim returnValue As String = ""

        If dist Like "=Vose*" And (Not dist Like "*Object*") Then
            returnValue = Mid(dist, 1, InStr(dist, "(") - 1) & "Object" & Mid(dist, InStr(dist, "("))
            returnValue = Mid(returnValue, 2)
        Else
            returnValue = dist

        End If

        constructMRDistObj = returnValue

    End Function

    ''' <summary>
    ''' Builds the new formula for one cell by concatenating, in order, the pieces that the two
    ''' helpers return through nextPart. The loop ends only once formula has been consumed to the
    ''' empty string, either piece by piece or by convertCBPart's unrecognised branch.
    ''' </summary>
    Public Function convertCBCellF(ByRef r As Excel.Range, ByRef stringmap As StringMap) As String
        Dim returnValue As String = ""
        Dim nextPart As String = ""
        ' The text starts with the formula's leading "=". It reaches the result only through
        ' eatNonCBPart's nextPart.
        Dim formula As String = CStr(r.Formula)

        While formula <> ""
            eatNonCBPart(formula, nextPart)
            returnValue = returnValue & nextPart
            ' A check is needed here because eatNonCBPart may use up the rest of the formula, and
            ' convertCBPart must not run on empty text.
            If formula <> "" Then
                convertCBPart(formula, r, nextPart, stringmap)
                returnValue = returnValue & nextPart
            End If
        End While

        convertCBCellF = returnValue

    End Function

    ''' <summary>
    ''' Converts every cell in activeRange whose formula contains a CB call and adds one report item
    ''' per such cell. A fresh StringMap is created for each cell, so values never carry over
    ''' between cells.
    ''' </summary>
    Public Sub convertCBFunctions(activeRange As Excel.Range)
        Try


            For Each r As Excel.Range In activeRange
                ' This is a cheap pre-filter on the whole formula text. Whether each call is
                ' actually recognised is decided later, in convertCBPart.
                If CStr(r.Formula) Like "=*CB.*(*" Then
                    Dim stringmap As New StringMap
                    Dim reportItem As New ReportItem
                    Dim formula As String
                    stringmap.addElement("newFormula", "")
                    ' The original text is stored without its leading "=", and that is the form
                    ' shown in the report.
                    stringmap.addElement("originalFormula", Mid(r.Formula.ToString, 2))
                    ' The cell starts as not processed. It only becomes converted if convertCBPart
                    ' records "false" for it.
                    stringmap.addElement("notProcessed", "true")

                    Try
                        formula = convertCBCellF(r, stringmap)
                    Catch ex As Exception
                        ' A formula that cannot be read is kept and reported as not converted,
                        ' and the rest of the range is still converted.
                        formula = CStr(r.Formula)
                        stringmap.addElement("notProcessed", "true")
                    End Try

                    reportItem.oldformula = ""
                    reportItem.newformula = formula
                    reportItem.worksheet = r.Worksheet.Name
                    reportItem.cell = r.AddressLocal()
                    reportItem.oldformula = stringmap.findElement("originalFormula").ToString
                    ' The report outcome comes only from this flag, not from comparing the old and
                    ' new formula text.
                    If stringmap.findElement("notProcessed").ToString = "true" Then
                        reportItem.converted = False
                    Else
                        reportItem.converted = True
                    End If


                    ' Unconverted cells are never written, so their formulas stay exactly as they
                    ' were.
                    If reportItem.converted = True Then
                        Try
                            r.Formula = formula
                            ' convcount counts only formulas that were actually written into the
                            ' sheet.
                            convcount += 1
                        Catch ex As Exception
                            ' If writing fails, the item still reports converted as True; only the
                            ' comment tells it apart from a successful write.
                            reportItem.comment = Localization.GetLS("Unknown error converting this formula")
                        End Try
                    Else
                        reportItem.comment = Localization.GetLS("Could not convert formula")
                    End If
                    reportModel.addItem(reportItem)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Converts the whole input workbook, one worksheet at a time, limited to each sheet's used
    ''' range.
    ''' </summary>
    Public Sub convertAllCBFunctions()
        Dim wb As Excel.Workbook = excelData.getInputWorkbook()

        For Each wsht As Excel.Worksheet In wb.Worksheets
            ' The current worksheet is set on excelData before its cells are converted, so it
            ' always matches the sheet being processed.
            excelData.setCurrentWorksheet(wsht)
            Dim activeRange As Excel.Range = wsht.UsedRange


            convertCBFunctions(activeRange)
        Next

    End Sub

End Class
