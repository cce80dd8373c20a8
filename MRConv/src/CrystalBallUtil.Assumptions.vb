' Reads a distribution assumption's parameters from rows of the conversion report sheet and
' rewrites the assumption cell as a Vose worksheet formula, logging each cell to the report model.
' parseAssumptionArguments walks the report rows from the shared "reportrow" position, puts
' literal values into argumentMap and cell references into referenceMap under their row labels,
' and builds the class-level arguments text. createMRdistribution picks a Vose function by
' assumption type, pulls parameters from those maps by label, then writes the formula through
' setRawCellContent or logs the cell through ConvertUnable. Both report paths rebuild the old call
' from arguments, so that text only matches the assumption when parseAssumptionArguments ran for
' it first.
Imports Microsoft.Office.Core

Partial Public Class CrystalBallUtil

    'creates x=distriubtionfunction(....) where arguments will
    'come from assignments in argumentsMap and may come from 
    'referenceMap
    Sub createMRdistribution(ByVal map As StringMap, ByVal assumptionMap As StringMap, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal correlationPositions As StringMap)
        ' uformula is passed to every helper below and grown in place, so the order of the calls
        ' is the order of the arguments in the final formula.
        Dim uformula As String
        ' The state of support, set by the argument helpers and by the Discrete case, decides at
        ' the end whether the cell is rewritten or reported as unable to convert.
        Dim support As New Semaphor
        uformula = ""    'this should return an invalid formula
        Dim min, max, wsname, wbname As String

        ' Each label passed to the helpers must match a label read from column C of the report,
        ' because the helpers look it up in argumentMap or referenceMap by that exact text.
        Select Case assumptionMap.findElement("type").ToString
            Case "Exponential"
                initFormula(uformula, "=VoseExpon")
                ' Only the Exponential rate goes through the "inverse" transform; Poisson passes
                ' the same "Rate" label as it stands.
                addTransformedArgument(uformula, Nothing, "Rate", argumentMap, referenceMap, "inverse", support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Poisson"
                initFormula(uformula, "=VosePoisson")
                addArgument(uformula, Nothing, "Rate", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Geometric"
                initFormula(uformula, "=VoseGeometric")
                addArgument(uformula, Nothing, "Probability", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Yes-No"
                initFormula(uformula, "=VoseBernoulli")
                addArgument(uformula, Nothing, "Probability of Yes(1)", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Normal"
                initFormula(uformula, "=VoseNormal")
                addArgument(uformula, Nothing, "Mean", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Std. Dev.", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Uniform"
                initFormula(uformula, "=VoseUniform")
                addArgument(uformula, Nothing, "Minimum", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Maximum", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Maximum"
                initFormula(uformula, "=VoseExtValueMax")
                addArgument(uformula, Nothing, "Likeliest", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Minimum"
                initFormula(uformula, "=VoseExtValueMin")
                addArgument(uformula, Nothing, "Likeliest", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Logistic"
                initFormula(uformula, "=VoseLogistic")
                addArgument(uformula, Nothing, "Mean", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Pareto"
                initFormula(uformula, "=VosePareto")
                addArgument(uformula, Nothing, "Shape", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Location", argumentMap, referenceMap, support)    'in crystalball this is corrrect!
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Binomial"
                initFormula(uformula, "=VoseBinomial")
                addArgument(uformula, Nothing, "Trials", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Probability", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Negative"
                initFormula(uformula, "=VoseNegBin")
                addArgument(uformula, Nothing, "Shape", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Probability", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
                ' addMRShift reads the "shift" entry from argumentMap, so the entry has to be
                ' added before the call; the shift is only appended when a Shape value was read as
                ' a literal.
                If Not IsNothing(argumentMap.findElement("Shape")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Shape").ToString)
                    addMRShift(uformula, argumentMap)
                End If
            Case "Discrete"
                initFormula(uformula, "=VoseDUniform")
                wsname = map.findElement("wsname").ToString
                wbname = map.findElement("wbname").ToString
                ' Goes ahead when either map holds both Minimum and Maximum; a pair split across
                ' the two maps leaves both tests false and takes the Else branch.
                If Not (IsNothing(referenceMap.findElement("Minimum")) Or IsNothing(referenceMap.findElement("Maximum"))) Or Not (IsNothing(argumentMap.findElement("Minimum")) Or IsNothing(argumentMap.findElement("Maximum"))) Then
                    min = ""
                    max = ""

                    If ((Not IsNothing(referenceMap.findElement("Minimum")) And (Not IsNothing(referenceMap.findElement("Maximum"))))) Then
                        min = referenceMap.findElement("Minimum").ToString
                        max = referenceMap.findElement("Maximum").ToString
                    End If

                    ' Runs after the reference pair, so when both maps hold a full pair the
                    ' literal values from argumentMap win.
                    If (Not IsNothing(argumentMap.findElement("Minimum")) And (Not IsNothing(argumentMap.findElement("Maximum")))) Then
                        min = argumentMap.findElement("Minimum").ToString
                        max = argumentMap.findElement("Maximum").ToString
                    End If
                    ' A bound that is not a number is taken as a cell address on the assumption's
                    ' own sheet and replaced by that cell's Formula text; for example a Minimum of
                    ' "B4" holding the constant 3 becomes "3".
                    If Not IsNumeric(min) Then min = getRawCellContent(wbname, wsname, min)
                    If Not IsNumeric(max) Then max = getRawCellContent(wbname, wsname, max)
                    ' The generated values are stored under the label "values" so the ordinary
                    ' addArgument call can fetch them like any other parameter.
                    argumentMap.addElement("values", createValuesArray(min, max))
                    addArgument(uformula, Nothing, "values", argumentMap, referenceMap, support)
                    ' This case sets the semaphore itself: True once the values argument is in,
                    ' False through the Else branch when no complete pair exists, which sends the
                    ' cell to ConvertUnable.
                    support.trigger(True)
                    addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
                Else : support.trigger(False)
                End If
            Case "Triangular"
                initFormula(uformula, "=VoseTriangle")
                addArgument(uformula, Nothing, "Minimum", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Likeliest", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Maximum", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Lognormal"
                '"=VoseLognormal(30,-120,300,)"
                'VoseLognormal( x, s, ...)
                initFormula(uformula, "=VoseLognormal")
                ' The first Lognormal argument is built in pieces so it reads Mean - Location, for
                ' example 30 and 10 give 30-10; the same Location is then passed as the next
                ' argument and again as the shift below.
                addPartArgument(uformula, Nothing, "Mean", argumentMap, referenceMap, support)
                AddOperand(uformula, "-")
                addArgument(uformula, Nothing, "Location", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Std. Dev.", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(uformula, argumentMap)
                End If
            Case "BetaPERT"
                '"=VosePert(30,-120,300,)"
                'VosePert(min,likeliest, max,...)
                initFormula(uformula, "=VosePert")
                addArgument(uformula, Nothing, "Minimum", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Likeliest", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Maximum", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Gamma"
                '"=VoseGamma(30,-120,300,)"
                'VoseGamma(shape,scale,...)
                initFormula(uformula, "=VoseGamma")
                addArgument(uformula, Nothing, "Shape", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(uformula, argumentMap)
                End If
            Case "Student's" 'note Student's here
                '"=VoseStudent3(30,2,30,)" ' scale/(ndFree)^(1/2)    + Midpoint
                'VoseStudent3(50,3.45,80,1600,)
                'VoseStudent3(80,8,50)
                initFormula(uformula, "=VoseStudent3")
                ' The second argument becomes Scale*(DF/(DF-2))^(1/2); with Scale 2 and Deg.
                ' Freedom 4 that is 2*(4/(4-2))^(1/2), about 2.83. The closing operand carries
                ' listSeparator itself to end that argument before Deg. Freedom is added as the
                ' third.
                addArgument(uformula, Nothing, "Midpoint", argumentMap, referenceMap, support)
                addPartArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                AddOperand(uformula, "*(")
                addPartArgument(uformula, Nothing, "Deg. Freedom", argumentMap, referenceMap, support)
                AddOperand(uformula, "/(")
                addPartArgument(uformula, Nothing, "Deg. Freedom", argumentMap, referenceMap, support)
                AddOperand(uformula, "-2))^(1/2)" & listSeparator)
                addArgument(uformula, Nothing, "Deg. Freedom", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Hypergeometric"
                initFormula(uformula, "=VoseHyperGeo")
                addArgument(uformula, Nothing, "Success", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Trials", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Population", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Beta"
                '"Beta(Alpha=1,Beta=4,Minimum=-750, Maximum=1500)"

                initFormula(uformula, "=VoseBeta4")
                addArgument(uformula, Nothing, "Alpha", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Beta", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Minimum", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Maximum", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
            Case "Weibull" '"Weibull(Alpha=3, Beta=32)")
                '=VoseWeibull(alpha,beta)
                ''shift...alpha*((-LN(RAND()))^(1/beta))
                initFormula(uformula, "=VoseWeibull")
                addArgument(uformula, Nothing, "Shape", argumentMap, referenceMap, support)
                addArgument(uformula, Nothing, "Scale", argumentMap, referenceMap, support)
                addMRcorrelation(uformula, map, assumptionMap, correlationPositions)
                If Not IsNothing(argumentMap.findElement("Location")) Then
                    argumentMap.addElement("shift", argumentMap.findElement("Location").ToString)
                    addMRShift(uformula, argumentMap)
                End If
        End Select

        ' An assumption type not listed above leaves uformula as set by its initialisation, so the
        ' outcome then rests only on the semaphore's existing state.
        If support.getState() Then
            cleanupFormula(uformula)
            ' The report entry is built from the class-level arguments text plus the type, so it
            ' reflects the values parseAssumptionArguments collected.
            setRawCellContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, uformula, assumptionMap.findElement("type").ToString)
            ' Called with the same cell and the new formula, after the formula has been written.
            removeCBContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, uformula)
        Else
            ConvertUnable(map.findElement("wbname").ToString, map.findElement("wsname").ToString, assumptionMap.findElement("cell").ToString, assumptionMap.findElement("type").ToString)
        End If

    End Sub

    ''' <summary>
    ''' The report sheet is read relative to A1, so Offset(r, c) is sheet row r+1 and column c+1:
    ''' column C holds each argument label, column E its value and column G any referenced cell. The
    ''' "reportrow" entry of map is advanced past every row consumed, so the caller sees where the
    ''' next block starts.
    ''' </summary>
    Sub parseAssumptionArguments(ByVal map As StringMap, ByVal AsmName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal ConvCell As Object)
        Dim curRef, curVal, uformula As String
        Dim keepitgoes As Object
        Dim reportsheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim reportrange As Microsoft.Office.Interop.Excel.Range
        Dim rownum As Integer
        Dim wsname = map.findElement("wsname").ToString
        reportsheet = excelData.getConversionReportSheet

        ' Activating the sheet and selecting A1 fixes the anchor that every Offset below is
        ' measured from.
        reportsheet.Activate()
        reportrange = reportsheet.Range("A1")
        reportrange.Select()


        curVal = ""
        ' arguments is a class-level field, so it is reset here before this assumption's values
        ' are appended.
        arguments = ""

        'the current row of the report is concerned with the function name...should always be good for reading.
        curRef = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 2).Text.ToString
        ' The first label sits two rows below reportrow; rownum keeps that distance for every
        ' later read.
        rownum = 2
        ' When that label is blank and the row below it names the assumption in column B, the
        ' labels start two rows lower, so rownum becomes 4.
        If curRef = "" And reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 1).Text.ToString.IndexOf(AsmName) >= 0 Then
            curRef = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + 4, 2).Text.ToString
            rownum = 4
        End If

        ' With no label found, neither map is touched and arguments stays empty.
        If curRef <> "" Then
            ' A non-empty column G means the argument came from a cell; the text is stripped of
            ' outer brackets and passed to chopSymbol with "=".
            If (reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 6).Text.ToString <> "") Then
                uformula = removeBrackets(reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 6).Text.ToString)
                chopSymbol(uformula, "=")
                ' With no converted cell to compare against, the reference is kept as it stands
                ' and the loop records it in referenceMap.
                If IsNothing(ConvCell) Then GoTo skipover
                ' A reference to some other cell, bare or qualified as "wsname!cell", is kept;
                ' only a reference back to the converted cell itself falls through to read the
                ' literal value instead.
                If Not (ConvCell.ToString = uformula Or (wsname & "!" & ConvCell.ToString) = uformula) Then
                    referenceMap.addElement(curRef, uformula)
                    GoTo skipover
                End If
            End If
            uformula = "" ' this would get set at the bottom anyway, but refenceCell has resulted nothing
            ' The display format is swapped for the General format while Text is read, so the
            ' value comes without formatting from the sheet, then the saved format is put back.
            keepitgoes = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat
            reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)
            curVal = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).Text.ToString
            reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat = keepitgoes
            ' Drops one leading character, such as a currency sign, when the rest is numeric; for
            ' example "€12.5" becomes "12.5". listSeparator is then removed so a value cannot split the
            ' argument list.
            If Not (IsNumeric(curVal)) And IsNumeric(Mid(curVal, 2)) Then curVal = Mid(curVal, 2)
            ' A leading $ is dropped even when the rest is not numeric, which the step above would
            ' not do.
            If startsWith(curVal, "$") Then curVal = Mid(curVal, 2)
            curVal = Replace(curVal, listSeparator, "")
skipover:
            ' Each pass stores the current row, then reads the next one; a blank label in column C
            ' ends the loop.
            While curRef <> "" 'continue processing lines
                ' An empty uformula means the current row held a literal, so it goes into
                ' argumentMap; otherwise the reference goes into referenceMap, and either one is
                ' appended to arguments.
                If uformula = "" Then
                    argumentMap.addElement(curRef, curVal)
                    arguments = arguments & listSeparator & curVal
                Else
                    referenceMap.addElement(curRef, uformula)
                    arguments = arguments & listSeparator & uformula
                End If

                ' Str puts a leading space before non-negative numbers, which Convert.ToInt32
                ' accepts as leading whitespace on the next read. For example, reportrow 10 with
                ' rownum 2 moves the next read from sheet row 13 to row 14.
                map.addElement("reportrow", Str(Convert.ToInt32(map.findElement("reportrow")) + 1))

                ' The new label decides whether the loop runs again.
                curRef = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 2).Text.ToString
                If Not reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 6).Text.ToString = "" Then
                    uformula = removeBrackets(reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 6).Text.ToString)
                    chopSymbol(uformula, "=")
                    ' A kept reference skips the value read, so uformula survives to the next pass
                    ' and is stored as a reference; a reference back to the converted cell is read
                    ' as a literal instead.
                    If IsNothing(ConvCell) OrElse Not (ConvCell.ToString = uformula Or (wsname & "!" & ConvCell.ToString) = uformula) Then GoTo existintoformula
                End If
                uformula = "" ' this would get set at the bottom anyway, but refenceCell has resulted nothing
                keepitgoes = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat
                reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)
                curVal = reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).Text.ToString
                reportrange.Offset(Convert.ToInt32(map.findElement("reportrow")) + rownum, 4).NumberFormat = keepitgoes
                If Not (IsNumeric(curVal)) And IsNumeric(Mid(curVal, 2)) Then curVal = Mid(curVal, 2)
                If startsWith(curVal, "$") Then curVal = Mid(curVal, 2)
                curVal = Replace(curVal, listSeparator, "")
existintoformula:
            End While
        End If
        ' Each argument was appended with a leading listSeparator, so the first character is dropped. This
        ' only holds while listSeparator is a single character.
        If InStr(arguments, listSeparator) = 1 Then arguments = Mid(arguments, 2)

    End Sub

    ''' <summary>
    ''' Strips one pair of outer brackets only when the text both starts with "(" and ends with ")";
    ''' "(A1)" gives "A1", while "A1" and the empty string are returned unchanged.
    ''' </summary>
    Public Function removeBrackets(ByVal str As String) As String
        If Mid(str, 1, 1) = "(" And Mid(str, Len(str), 1) = ")" Then
            Return Mid(str, 2, Len(str) - 2)
        End If
        Return str
    End Function

    ''' <summary>
    ''' A report row whose text ends with "(cont'd)" marks a block that continues an earlier one.
    ''' </summary>
    Public Function isContinuation(ByVal map As StringMap) As Boolean
        'cont'd
        If endsWith(getRawReportContent(map, 1), "(cont'd)") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Logs a cell that could not be converted and leaves the cell itself unchanged; old and new
    ''' formula show the same text, for example type "Normal" with arguments "10,2" gives
    ''' "Normal(10,2)" in both.
    ''' </summary>
    Public Sub ConvertUnable(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String, ByVal oldfrm As String)
        Dim reportItem As ReportItem
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet

        ' xlApp.Sheets looks up sheets in the active workbook, so the workbook is activated before
        ' the sheet is fetched by name.
        xlApp.Workbooks(wbName).Activate()
        worksheet = xlApp.Sheets(wsName) 'The worksheet we are working on
        reportItem = New ReportItem()
        If arguments <> "" Then
            reportItem.oldformula = oldfrm & "(" & arguments & ")"
        Else : reportItem.oldformula = oldfrm
        End If

        If arguments <> "" Then
            reportItem.newformula = oldfrm & "(" & arguments & ")"
        Else : reportItem.newformula = oldfrm
        End If

        reportItem.worksheet = worksheet.Name
        ' AddressLocal gives the cell address in the user's local notation for the report.
        reportItem.cell = worksheet.Range(cellName).AddressLocal
        reportItem.converted = False
        reportItem.comment = Localization.GetLS("Unable to convert")
        Me.reportModel.addItem(reportItem)
    End Sub

    ''' <summary>
    ''' Writes the converted formula into the assumption cell and logs the old call from the type
    ''' and arguments next to the new formula.
    ''' </summary>
    Public Sub setRawCellContent(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String, ByVal formula As String, ByVal oldfrm As String)
        Dim reportItem As ReportItem
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet

        xlApp.Workbooks(wbName).Activate()
        worksheet = xlApp.Sheets(wsName) 'The worksheet we are working on          
        worksheet.Select()

        reportItem = New ReportItem()
        If arguments <> "" Then
            reportItem.oldformula = oldfrm & "(" & arguments & ")"
        Else : reportItem.oldformula = oldfrm
        End If

        reportItem.newformula = formula
        reportItem.worksheet = worksheet.Name
        reportItem.cell = worksheet.Range(cellName).AddressLocal
        reportItem.converted = True
        ' The count goes up before the write, so a formula that fails to write is still counted.
        convcount = convcount + 1 ' just rely on the same code to count properly
        Try
            worksheet.Range(cellName).Formula = formula
        Catch ex As Exception
            reportItem.comment = Localization.GetLS("Unknown error converting this formula")
        End Try
        Me.reportModel.addItem(reportItem)
    End Sub

    ''' <summary>
    ''' Returns the cell's Formula text, which is the formula when the cell has one and the constant
    ''' as text otherwise; the Discrete case uses it to turn a bound given as a cell address into
    ''' that cell's content.
    ''' </summary>
    Public Function getRawCellContent(ByVal wbName As String, ByVal wsName As String, ByVal cellName As String) As String
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet

        xlApp.Workbooks(wbName).Activate()
        worksheet = xlApp.Sheets(wsName) 'The worksheet we are working on          
        worksheet.Select()
        Return worksheet.Range(cellName).Formula.ToString
    End Function

End Class
