' Reads forecast and decision-variable details out of the conversion report worksheet and turns
' them into replacement cell formulas. Each detect method finds its row through the "reportrow"
' entry of the position map and reads a fixed column offset from A1. It stores a literal value in
' the forecast or decvar map, or, for a cell reference, an entry in the reference map. The create
' methods then assemble a formula from those maps and write it into the cell named by "wbname",
' "wsname" and "cell". detectDecvarType must run before detectDevarStepsize and createMRdecvar,
' since both branch on the "type" entry.
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core


Partial Public Class CrystalBallUtil

    ''' <summary>
    ''' Detect the cell name.
    ''' Cell: B72
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="forecastMap">forecast map to add information to</param>
    ''' 
    Public Sub detectCellName(ByVal map As StringMap, ByVal forecastMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        ' The sheet is activated first because Excel only lets a range be selected on the active
        ' sheet.
        conversionReportSheet.Activate()

        conversionReportSheet.Range("A1").Select()

        Dim reportrow As Integer
        reportrow = Convert.ToInt32(map.findElement("reportrow"))

        Dim cellfull As String
        ' Offset(reportrow - 1, 9) from A1 lands on column J of row reportrow itself, so for
        ' reportrow 72 the text is read from J72.
        cellfull = conversionReportSheet.Range("A1").Offset(reportrow - 1, 9).Text.ToString

        Dim cellname As String
        ' Mid keeps everything after the prefix, so "Cell: B72" becomes "B72"; text without the
        ' prefix loses its first six characters anyway.
        cellname = Mid(cellfull, Len("Cell: ") + 1)

        forecastMap.addElement("cell", cellname)

    End Sub

    ''' <summary>
    ''' Detect the forecast name
    ''' Forecast: Showers Margin %50
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="forecastMap">forecast map to add information to</param>
    ''' 
    Public Sub detectForecastName(ByVal map As StringMap, ByVal forecastMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        conversionReportSheet.Activate()

        conversionReportSheet.Range("A1").Select()

        Dim reportrow As Integer
        reportrow = Convert.ToInt32(map.findElement("reportrow"))

        Dim namefull As String
        ' The forecast title sits in column A of the report row, with the same row arithmetic as
        ' detectCellName.
        namefull = conversionReportSheet.Range("A1").Offset(reportrow - 1, 0).Text.ToString

        Dim name As String
        ' Strips the ten-character "Forecast: " prefix, so "Forecast: Showers Margin %50" yields
        ' "Showers Margin %50".
        name = Mid(namefull, Len("Forecast: ") + 1)

        forecastMap.addElement("name", name)

    End Sub
    ''' <summary>
    ''' Detect the decvar name
    ''' Decision Variable: Promotion Duration
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="decvarMap">decvarMap to add information to</param>
    ''' 
    Public Sub detectDecvarName(ByVal map As StringMap, ByVal decvarMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        conversionReportSheet.Activate()

        conversionReportSheet.Range("A1").Select()

        Dim reportrow As Integer
        reportrow = Convert.ToInt32(map.findElement("reportrow"))

        Dim namefull As String
        ' The decision variable title is in column A of the report row; its name follows the
        ' "Decision Variable: " prefix.
        namefull = conversionReportSheet.Range("A1").Offset(reportrow - 1, 0).Text.ToString
        arguments = Mid(namefull, Len("Decision Variable: ") + 1)

        Dim name As String
        ' The name is stored already quoted, so it can be placed in the generated formula as a
        ' string literal without further escaping.
        name = addQuotes(Mid(namefull, Len("Decision Variable: ") + 1))

        decvarMap.addElement("name", name)

    End Sub

    Public Function addQuotes(ByVal str As String) As String
        ' Chr(34) is the double-quote character, so "Promotion Duration" comes back as
        ' "\"Promotion Duration\"".
        Return (Chr(34) & str & Chr(34))
    End Function

    ''' <summary>
    ''' Detect stepsize if discrete decision variable
    ''' Promotion Duration 36,14977 = Select(2;1;3) (99,60683;99,42424;99,76355) 23,51114 (40,4699) 36,77321 (0) 31,57874 (115,8605) 6 35,09899
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="decvarMap">decvarMap to add information to</param>
    ''' <param name="referenceMap">map containing the reference</param>
    ''' 
    Public Sub detectDevarStepsize(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        conversionReportSheet.Activate()

        Dim stepsize As String
        Dim name As String
        Dim tempformat As Object
        Dim range1 As Excel.Range

        range1 = conversionReportSheet.Range("A1")
        range1.Select()


        ' Only discrete variables carry a step size; for any other type neither map is changed,
        ' and createMRdecvar's Continuous branch never asks for "stepsize".
        If decvarMap.findElement("type").ToString = "Discrete" Then

            stepsize = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 5, 5).Text.ToString

            ' Offset(reportrow + 6, 6) is column G, seven rows below the report row. Text there
            ' means the step size came from a cell reference, so it is recorded in the reference
            ' map rather than as a value.
            If range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 6).Text.ToString <> "" Then
                stepsize = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 6).Text.ToString
                chopSymbol(stepsize, "=")
                referenceMap.addElement("stepsize", stepsize)
            Else
                ' The current format is saved so the cell can be switched to the General format
                ' and then restored after reading.
                tempformat = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat

                range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)

                ' Under the General format, Text gives the bare number without currency or digit
                ' grouping from the report's own format.
                name = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).Text.ToString

                range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 6, 4).NumberFormat = tempformat

                ' A leading "$" is dropped, so "$2" becomes "2".
                If startsWith(name, "$") Then
                    name = Mid(name, 2)
                End If

                ' Every listSeparator is removed because createMRdecvar uses listSeparator between
                ' formula arguments, and a stray one would split this value into two arguments.
                name = Replace(name, listSeparator, "")

                decvarMap.addElement("stepsize", name)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detect the decvar type
    ''' Decision Variable discrete
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="decvarMap">decvarMap to add information to</param>
    ''' 
    Public Sub detectDecvarType(ByVal map As StringMap, ByVal decvarMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        conversionReportSheet.Activate()

        conversionReportSheet.Range("A1").Select()

        Dim typefull As String
        ' The type text is in column B, seven rows below the report row. Only its last word is
        ' kept, so "Decision Variable discrete" yields "discrete".
        typefull = conversionReportSheet.Range("A1").Offset(Convert.ToInt32(map.findElement("reportrow")) + 5, 1).Text.ToString

        Dim type As String
        type = extractLastWord(typefull)

        decvarMap.addElement("type", type)

    End Sub
    ''' <summary>
    ''' Detect the decvar bounds
    ''' Decision Variable discrete
    ''' Lower Bound 10 =MIN(B78) 14,7 (11) 38,63471 (20,007) 49,9585 (20,8911) 54,22886 (21,1888)
    ''' Upper Bound 54,1 =MAX(B78) 14,7 (54,1) 38,63471 (38,8902) 49,9585 (47,2302) 54,22886
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="decvarMap">decvarMap to add information to</param>
    ''' <param name="referenceMap">map containing the reference</param>
    ''' 
    Public Sub detectDecvarBounds(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        Dim conversionReportSheet As Excel.Worksheet
        conversionReportSheet = excelData.getConversionReportSheet()
        conversionReportSheet.Activate()

        Dim lowBound As String
        Dim highBound As String
        Dim lowBoundf As String
        Dim highBoundf As String
        Dim tempformat As Object
        Dim range1 As Excel.Range

        range1 = conversionReportSheet.Range("A1")
        range1.Select()

        ' Lower and upper bound rows are three and four rows below the report row, as Offset adds
        ' one to the row given.
        lowBound = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 2).Text.ToString
        highBound = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 2).Text.ToString

        ' Column G holds text only when the bound is a formula reference such as "=MIN(B78)"; the
        ' "=" is chopped and the result goes to the reference map.
        If range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 6).Text.ToString <> "" Then
            lowBound = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 6).Text.ToString

            chopSymbol(lowBound, "=")
            referenceMap.addElement("lowBound", lowBound)

        Else
            lowBound = ""
            ' For a literal bound, column E is read under the General format and then restored,
            ' the same way detectDevarStepsize reads the step size.
            tempformat = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat

            range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)

            lowBoundf = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).Text.ToString

            range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 2, 4).NumberFormat = tempformat

            If startsWith(lowBoundf, "$") Then
                lowBoundf = Mid(lowBoundf, 2)
            End If

            ' Separator characters are stripped so the bound stays one argument in the generated
            ' formula.
            lowBoundf = Replace(lowBoundf, listSeparator, "")

            decvarMap.addElement("lowBound", lowBoundf)

        End If

        If range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 6).Text.ToString <> "" Then


            ' Unlike the lower bound, the upper-bound reference is passed through removeBrackets
            ' before the "=" is chopped.
            highBound = removeBrackets(range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 6).Text.ToString)
            chopSymbol(highBound, "=")
            referenceMap.addElement("highBound", highBound)

        Else
            highBound = ""
            tempformat = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat

            range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)

            ' Reads the literal upper bound the same way as the lower bound: General format, strip
            ' "$", remove separators.
            highBoundf = range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).Text.ToString

            range1.Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 4).NumberFormat = tempformat


            If startsWith(highBoundf, "$") Then
                highBoundf = Mid(highBoundf, 2)
            End If

            highBoundf = Replace(highBoundf, listSeparator, "")

            decvarMap.addElement("highBound", highBoundf)

        End If



    End Sub

    ''' <summary>
    ''' Create MR Code for decvar & add it to cell
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="decvarMap">decvar map</param>
    ''' <param name="referenceMap">map containing the reference</param>
    ''' 
    Public Sub createMRdecvar(ByVal map As StringMap, ByVal decvarMap As StringMap, ByVal referenceMap As StringMap)

        Dim mrformula As String
        ' One Semaphor is shared across every addArgument call for this variable, and its state
        ' decides below whether the formula is written.
        Dim semaphor As Semaphor

        semaphor = New Semaphor

        mrformula = ""
        Dim type As String
        type = ""

        ' The type string must match "Discrete" or "Continuous" exactly. Any other value adds no
        ' arguments and leaves mrformula empty.
        Select Case decvarMap.findElement("type").ToString
            Case "Discrete"

                initFormula(mrformula, "VoseOptDecisionDiscrete")
                ' Each addArgument call is given both maps, so an argument such as lowBound can
                ' come from a literal value or from a recorded reference.
                addArgument(mrformula, Nothing, "name", decvarMap, referenceMap, semaphor)
                addArgument(mrformula, Nothing, "lowBound", decvarMap, referenceMap, semaphor)
                addArgument(mrformula, Nothing, "highBound", decvarMap, referenceMap, semaphor)
                addArgument(mrformula, Nothing, "stepsize", decvarMap, referenceMap, semaphor)

                ' A final TRUE argument is appended after the bounds and step size, followed by a
                ' separator that cleanupFormula handles afterwards.
                mrformula = mrformula & "TRUE" & listSeparator

                type = "Discrete"

            Case "Continuous"

                initFormula(mrformula, "VoseOptDecisionContinuous")
                addArgument(mrformula, Nothing, "name", decvarMap, referenceMap, semaphor)
                addArgument(mrformula, Nothing, "lowBound", decvarMap, referenceMap, semaphor)
                addArgument(mrformula, Nothing, "highBound", decvarMap, referenceMap, semaphor)

                mrformula = mrformula & "TRUE" & listSeparator

                type = "Continuous"

        End Select

        ' When the state is false, the cell is left unchanged and reported through ConvertUnable
        ' with the variable type.
        If semaphor.getState() Then
            cleanupFormula(mrformula)
            Dim wsname As String
            wsname = map.findElement("wsname").ToString
            Dim wbname As String
            wbname = map.findElement("wbname").ToString
            Dim cell As String
            cell = decvarMap.findElement("cell").ToString
            Dim before As String
            before = getRawCellContent(wbname, wsname, cell)

            ' If the target cell held a plain number, it is kept as an addend. For a cell holding
            ' 25, the result is "=25+" followed by the decision formula.
            If (IsNumeric(before)) Then
                mrformula = "=" & before & "+" & mrformula
            End If

            ' The note passed with the new content is the type plus " decision variable", such as
            ' "Discrete decision variable".
            setRawCellContent(wbname, wsname, cell, mrformula, type & " decision variable")
            ' Crystal Ball content is removed only after the new formula has been written.
            removeCBContent(wbname, wsname, cell, mrformula)

        Else
            ConvertUnable(map.findElement("wbname").ToString, map.findElement("wsname").ToString, decvarMap.findElement("cell").ToString, decvarMap.findElement("type").ToString)
        End If

    End Sub

    ''' <summary>
    ''' Create MR Code for output & add it to cell
    ''' </summary>
    ''' <param name="map">map containing the information about the position in the report</param>
    ''' <param name="forecastMap">forecast map</param>
    ''' 
    Public Sub createMROutput(ByVal map As StringMap, ByVal forecastMap As StringMap)

        Dim mrformula As String
        mrformula = ""
        Dim name As String
        name = ""

        ' A missing name still produces an output, with VoseOutput called with no arguments.
        If Not IsNothing(forecastMap.findElement("name")) Then
            name = forecastMap.findElement("name").ToString
            ' Titles ending in "(cont'd)" leave mrformula empty, so nothing is written for those
            ' continuation entries.
            If Not name Like "*(cont'd)" Then
                ' The stored formula is added after the output call. For name "Sales" and formula
                ' "SUM(B2:B5)", the cell becomes =VoseOutput("Sales")+SUM(B2:B5).
                mrformula = "=VoseOutput(" & Chr(34) & name & Chr(34) & ")+" & forecastMap.findElement("formula").ToString
            End If


        Else
            mrformula = "=VoseOutput()+" & forecastMap.findElement("formula").ToString
        End If

        ' An empty formula means a skipped continuation entry, so the cell and its Crystal Ball
        ' content are left untouched.
        If mrformula <> "" Then

            ' The note is "Forecast: " plus the name, which stays empty when the forecast had no
            ' name.
            setRawCellContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, forecastMap.findElement("cell").ToString, mrformula, "Forecast: " & name)

            removeCBContent(map.findElement("wbname").ToString, map.findElement("wsname").ToString, forecastMap.findElement("cell").ToString, mrformula)

        End If

    End Sub


End Class
