' Converts a Crystal Ball report sheet in Excel into new model content in two passes over the same
' rows. The first pass reads only the assumption blocks and collects their correlations. Those
' correlations become a matrix plus Vose validation and copula array formulas on the correlation
' sheet. The second pass classifies each row again and builds forecast, distribution and
' decision-variable output, giving the distributions the order of the copula columns. A StringMap
' (reportmap) is shared by the helpers and carries the cursor "reportrow", the limit "lastusedrow"
' and the current "wbname", "wsname" and "category"; detectWorkbook and detectCategory must run on
' a row before any detector that reads those keys. removeCBContent is a separate helper that runs
' two Crystal Ball dev-kit macros on one cell and then writes a formula back into it.
Imports System.IO
Imports Microsoft.Office.Interop


Partial Public Class CrystalBallUtil
    'This section defines classes and variables that will be used at several
    'places along the converter

#Region "CYDAZO specifics"

    ''' <summary>
    ''' Activates the workbook and selects the target cell before calling the two dev-kit macros
    ''' through xlApp.Run, so the macros run with that workbook and cell active. The given formula
    ''' is written into the cell only after both macros have returned.
    ''' </summary>
    Public Sub removeCBContent(ByVal wbName As String, ByVal sheetName As String, ByVal location As String, ByRef formula As String)


        xlApp.Workbooks(wbName).Activate()
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(xlApp.Sheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)

        ws.Range(location).Select()

        Call xlApp.Run("'CBDevKit.xla'!cb.ResetND")

        Call xlApp.Run("'CBDevKit.xla'!cb.clearDataND")
        ws.Range(location).Formula = formula

    End Sub

    ''' <summary>
    ''' Returns False, with a message, only when no title column is found in row 1. Otherwise it
    ''' removes the (cont'd) rows, runs both passes to the last used row and returns True.
    ''' </summary>
    Public Function parsereport() As Boolean
        'Parses the Crystal Ball report and calls functions to create content in the output workbook


        Dim reportmap As New StringMap
        Dim forecastmap As StringMap
        Dim assumptionmap As StringMap
        Dim decvarmap As StringMap
        Dim executionmap As StringMap
        Dim referencemap As StringMap
        Dim paramap As StringMap
        Dim correlationMap As ThirdStringMap

        Dim rowpos As Integer
        Dim temp As String
        Dim category As String

        correlationMap = New ThirdStringMap

        ' detectTitleColumn returns -1 when A1 through AC1 are all empty, and that value stops the
        ' conversion here.
        reportmap.addElement("titlecolumn", detectTitleColumn.ToString)
        If Convert.ToInt32(reportmap.findElement("titlecolumn")) = -1 Then
            MsgBox(Localization.GetLS("Unable to create Crystal Ball report"))
            Return False
        End If

        ' The (cont'd) rows are deleted before lastusedrow is measured, so the row limit matches
        ' the shortened report.
        removeContSections()

        reportmap.addElement("lastusedrow", detectLastRow.ToString)


        'Create Sheet where correlation information will go
        createCorrelationSheet()

        reportmap.addElement("reportrow", "1")
        ' Rows are compared as strings converted back to integers because the map stores every
        ' value as text.
        Do While CInt(reportmap.findElement("reportrow")) < CInt(reportmap.findElement("lastusedrow"))
            detectWorkbook(reportmap)
            detectCategory(reportmap)

            category = reportmap.findElement("category").ToString
            Select Case category
                Case "assumption"
                    'Only gather correlation data, so that, when the assumption is found
                    'again as shaded area, correlation for other variables (preceding
                    'this one in model order) can be faithfully created in the new
                    'correlation matrix
                    assumptionmap = New StringMap
                    ' In this pass the type and arguments are not read; only the name, the cell
                    ' and the correlation rows are needed to fill correlationMap.
                    detectAssumptionName(reportmap, assumptionmap)
                    detectCellName(reportmap, assumptionmap)
                    ' parseCorrelation moves reportrow to the end of this assumption block, so its
                    ' remaining rows are not classified again in this pass.
                    parseCorrelation(reportmap, assumptionmap, correlationMap)
            End Select
            rowpos = Convert.ToInt32(reportmap.findElement("reportrow"))
            ' Str adds a leading space to non-negative numbers (for example " 5"), and the CInt
            ' and Convert.ToInt32 reads above accept it.
            reportmap.addElement("reportrow", Str(rowpos + 1))

        Loop

        'Create Correlation DATA and Plotting FUNCTION
        Dim correlationPositions As New StringMap
        ' With no correlations the sheet stays empty and correlationPositions stays an empty map,
        ' which is still passed to createMRdistribution below.
        If correlationMap.getSize > 0 Then createcorrelationdata(correlationMap, correlationPositions)


        ' Clearing the map drops the cursor along with the stale wbname, wsname and category
        ' values, so the second pass starts from row 1 as the first did.
        reportmap.setsize(0)

        executionmap = New StringMap


        reportmap.addElement("titlecolumn", detectTitleColumn.ToString)
        reportmap.addElement("lastusedrow", detectLastRow.ToString)

        reportmap.addElement("reportrow", "1")
        Do While CInt(reportmap.findElement("reportrow")) < CInt(reportmap.findElement("lastusedrow"))
            detectWorkbook(reportmap)
            detectCategory(reportmap)

            ' arguments is a class member, reset on every row so no value from the previous block
            ' carries over.
            arguments = ""

            ' Each block is built only when the matching convertionSettings getter returns True.
            ' The continuation categories (_c) are matched but do nothing.
            If Not IsNothing(reportmap.findElement("category")) Then
                category = reportmap.findElement("category").ToString
                Select Case category
                    Case "forecast"
                        If convertionSettings.getSkipForecasts Then
                            forecastmap = New StringMap
                            detectForecastName(reportmap, forecastmap)
                            detectCellName(reportmap, forecastmap)
                            forecastmap.addElement("formula", getRawCellFormula(reportmap.findElement("wbname").ToString, _
                                                                                reportmap.findElement("wsname").ToString, _
                                                                                forecastmap.findElement("cell").ToString))
                            createMROutput(reportmap, forecastmap)
                        End If
                    Case "forecast_c"
                    Case "assumption"

                        If convertionSettings.getSkipAssumptions Then
                            assumptionmap = New StringMap
                            paramap = New StringMap
                            referencemap = New StringMap

                            'detect Assumption Type and Name
                            detectAssumptionType(reportmap, assumptionmap)
                            ' The type is read before detectAssumptionName and detectCellName run,
                            ' and parseAssumptionArguments uses it to read the distribution
                            ' parameters.
                            temp = assumptionmap.findElement("type").ToString
                            detectAssumptionName(reportmap, assumptionmap)
                            detectCellName(reportmap, assumptionmap)

                            parseAssumptionArguments(reportmap, temp, paramap, _
                                                     referencemap, assumptionmap.findElement("cell").ToString)


                            ' Correlations are parsed again only to move reportrow past the block;
                            ' entries already present from the first pass go into the same
                            ' correlationMap.
                            parseCorrelation(reportmap, assumptionmap, correlationMap)


                            createMRdistribution(reportmap, assumptionmap, paramap, _
                                                 referencemap, correlationPositions)
                        End If
                    Case "assumption_c"
                    Case "decvar"
                        If convertionSettings.getSkipDecVariables Then
                            decvarmap = New StringMap
                            referencemap = New StringMap

                            detectDecvarName(reportmap, decvarmap)
                            detectDecvarBounds(reportmap, decvarmap, referencemap)
                            detectDecvarType(reportmap, decvarmap)
                            detectDevarStepsize(reportmap, decvarmap, referencemap)
                            detectCellName(reportmap, decvarmap)

                            createMRdecvar(reportmap, decvarmap, referencemap)
                        End If
                    Case "decvar_c"
                End Select

            End If
            reportmap.addElement("reportrow", Str(Convert.ToInt32(reportmap.findElement("reportrow")) + 1))

        Loop

        Return True

    End Function

    ''' <summary>
    ''' Scans the rows after the current heading for a "Correlated with:" label in column B. Each
    ''' following row with text in column C then becomes one triple: the sheet-qualified assumption
    ''' cell, the correlated variable, and the coefficient formula. An empty column C ends the list.
    ''' For example, assumption cell B5 on sheet Model correlated with "Cost (C7)" gives the keys
    ''' "='Model'!B5" and "='Model'!C7".
    ''' </summary>
    Sub parseCorrelation(ByVal map As StringMap, ByVal assumptionMap As StringMap, ByVal correlationMap As ThirdStringMap)


        Dim reportsheet As Excel.Worksheet
        Dim collectdata As Excel.Range
        Dim correlatedVariable As String
        Dim correlationFormula As String
        Dim correlationfound As Boolean

        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        collectdata = reportsheet.Range("A1")
        collectdata.Select()

        correlationfound = False

        ' Column A stays empty on every row inside the current block, so the loop stops at the
        ' next heading, or at the last used row when the block ends the report. On exit reportrow
        ' is the last row of the block, and the caller's increment moves onto that heading.
        Do While CInt(map.findElement("reportrow")) < CInt(map.findElement("lastusedrow")) AndAlso collectdata.Offset(map.findElement("reportrow"), 0).Text.ToString = ""

            ' The label is compared in localized form, so it matches reports produced in the
            ' current UI language.
            If collectdata.Offset(map.findElement("reportrow"), 1).Text.ToString = Localization.GetLS("Correlated with") & ":" Then
                correlationfound = True
            End If

            If correlationfound Then
                If collectdata.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 2).Text.ToString <> "" Then
                    ' The correlated cell reference is taken as the last word of the column C
                    ' text, with brackets removed.
                    correlatedVariable = removeBrackets(extractLastWord(collectdata.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 2).Text.ToString))

                    If InStr(correlatedVariable, "!") = 0 Then
                        ' Unqualified references get the current sheet prefix in the same
                        ' "='sheet'!" form as the assumption key, so createcorrelationdata can
                        ' match the two sides.
                        correlatedVariable = "='" & map.findElement("wsname").ToString & "'!" & correlatedVariable
                    End If

                    correlationFormula = collectdata.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 8).Formula.ToString

                    If correlationFormula <> "" Then
                        correlationFormula = removeBrackets(correlationFormula)
                        If InStr(correlationFormula, "!") = 0 Then
                            chopSymbol(correlationFormula, "=")
                            correlationFormula = "='" & map.findElement("wsname").ToString & "'!" & correlationFormula
                        End If
                    Else
                        correlationFormula = collectdata.Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 7).Formula.ToString
                    End If

                    correlationMap.addElement("='" & map.findElement("wsname").ToString & "'!" & assumptionMap.findElement("cell").ToString, _
                                                correlatedVariable, _
                                                correlationFormula)
                Else
                    correlationfound = False
                End If
            End If

            map.addElement("reportrow", Str(Convert.ToInt32(map.findElement("reportrow")) + 1))

        Loop

    End Sub

    ''' <summary>
    ''' Returns the text before the first space, or the whole string when it has no space. For
    ''' example, "Normal distribution" gives "Normal".
    ''' </summary>
    Function extractFirstWord(ByVal str As String) As String

        Dim pos As Integer

        pos = InStr(str, " ")

        If pos = 0 Then
            extractFirstWord = str
        Else
            extractFirstWord = Mid(str, 1, pos - 1)
        End If
    End Function

    ''' <summary>
    ''' Repeatedly cuts the string after its first space until no space is left. For example, "Cost
    ''' of goods (C7)" becomes "of goods (C7)", then "goods (C7)", then "(C7)". A string without
    ''' spaces, including an empty one, is returned unchanged.
    ''' </summary>
    Function extractLastWord(ByVal str As String) As String

        Dim pos As Integer
        Dim formula As String
        pos = InStr(str, " ")
        formula = str
        Do While pos <> 0
            pos = InStr(formula, " ")
            formula = Mid(formula, pos + 1)
        Loop

        extractLastWord = formula

    End Function

    ''' <summary>
    ''' Works in place on the ByRef argument. For example, "==A1" with symbol "=" becomes "A1".
    ''' </summary>
    Sub chopSymbol(ByRef formula As String, ByVal symbol As String)

        'This function is used to remove leading occurrences of a symbol (such as
        'equals signs) which would otherwise cause a problem when writing a formula

        Do While Mid(formula, 1, 1) = symbol
            formula = Mid(formula, 2)
        Loop

    End Sub

    ''' <summary>
    ''' Builds an n by n matrix from B2 on the correlation sheet, with one row and one column for
    ''' each distinct first key of correlationMap. The validated matrix is placed in rows n+5 to
    ''' 2n+4 and the copula array in row n+3. For n = 3 the matrix is B2:D4, the validation block is
    ''' B8:D10 and the copulas are A6:C6.
    ''' </summary>
    Sub createcorrelationdata(ByVal correlationMap As ThirdStringMap, _
                              ByRef correlationPositions As StringMap)
        'This creates correlation data and plotting formulae

        Dim i As Integer
        Dim row As Integer
        Dim column As Integer
        Dim namecorprefvector As New StringMap
        Dim correlationsheet As Excel.Worksheet
        Dim markettable As Excel.Range

        'location of correlation matrix
        row = 0
        column = 0

        correlationsheet = excelData.getCorrelationSheet
        correlationsheet.Activate()

        For i = 1 To correlationMap.getSize

            ' Keys are added in order of first appearance, and that order sets the heading row,
            ' the heading column and the copula column of each key.
            If Not (namecorprefvector.contains((correlationMap.getFirstKey(i)))) Then

                correlationsheet.Range("B1").Offset(0, column).Value = correlationMap.getFirstKey(i) 'Markets Factors Headings
                correlationsheet.Range("A2").Offset(column, 0).Value = correlationMap.getFirstKey(i) 'Markets Factors Headings
                namecorprefvector.addElement(correlationMap.getFirstKey(i), "")
                column = column + 1

            End If

        Next

        For row = 1 To namecorprefvector.getSize
            For column = 1 To namecorprefvector.getSize

                ' A cell is filled only when a triple was stored with its row key first; the
                ' mirror cell stays 0 unless the report listed the pair in that direction too.
                If Not IsNothing(correlationMap.findElement(namecorprefvector.getKey(row), namecorprefvector.getKey(column))) Then
                    correlationsheet.Range("A1").Offset(row, column).Value = correlationMap.findElement(namecorprefvector.getKey(row), namecorprefvector.getKey(column)) 'correlations of Market Table
                Else
                    correlationsheet.Range("A1").Offset(row, column).Value = 0
                End If

            Next
        Next

        ' The diagonal is set to 1 after filling, overwriting any value a self-correlation entry
        ' may have written there.
        For row = 1 To namecorprefvector.getSize
            For column = 1 To namecorprefvector.getSize
                If row = column Then
                    correlationsheet.Range("A1").Offset(row, column).Value = 1
                End If
            Next
        Next

        column = namecorprefvector.getSize

        'setting correlation formulas
        ' Function to validate Correlation Matrix (Vose)
        markettable = correlationsheet.Range(correlationsheet.Range("A1").Offset(namecorprefvector.getSize + 4, 1), _
        correlationsheet.Range("A1").Offset(2 * namecorprefvector.getSize + 3, namecorprefvector.getSize))
        markettable.Select()
        ' The validation array formula covers the whole matrix block from B2 to its lower-right
        ' corner, which is n-1 rows and columns further on.
        markettable.FormulaArray = "=vosevalidcorrmat(" & correlationsheet.Range(correlationsheet.Range("B2"), correlationsheet.Range("B2").Offset(column - 1, column - 1)).Address & ")"

        ' Creates Vose Copulas for each distribution that needs to be corrrelated
        Dim inputrange As Excel.Range
        Dim outputrange As Excel.Range
        inputrange = correlationsheet.Range(correlationsheet.Range("A1").Offset(namecorprefvector.getSize + 4, 1), _
                                            correlationsheet.Range("A1").Offset(2 * namecorprefvector.getSize + 3, namecorprefvector.getSize))

        ' Function to create the Copulas
        outputrange = correlationsheet.Range(correlationsheet.Range("A1").Offset(column + 2, 0), correlationsheet.Range("A1").Offset(column + 2, namecorprefvector.getSize - 1))
        outputrange.Select()
        outputrange.FormulaArray = "=VoseCopulaMultiNormal(" & inputrange.Address & ")"


        ' The key order of namecorprefvector is the copula column order, and this order is handed
        ' back to parsereport for creating the distributions.
        correlationPositions = namecorprefvector

    End Sub

    ''' <summary>
    ''' Uses the A1 offset i, so row i+1 is tested for a column A label ending in "(cont'd)". When
    ''' such a row is deleted, the row that moves up into its place is deleted too if all of its
    ''' cells are empty. The loop limit is re-read through detectLastRow on every iteration because
    ''' each deletion shortens the sheet.
    ''' </summary>
    Sub removeContSections()
        'Removes all unnecessary (cont'd) labels from database

        Dim i As Integer
        Dim foundcontlables As Boolean = True

        i = 1

        Dim reportsheet As Excel.Worksheet

        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        'Remove cont section for better report matrix
        Do While i <= detectLastRow()
            If endsWith(reportsheet.Range("A1").Offset(i, 0).Text.ToString, "(cont'd)") Then
                ' Alerts are switched off only around the deletions and switched back on before
                ' the next row is checked.
                xlApp.DisplayAlerts = False
                reportsheet.Range("A1").Offset(i, 0).EntireRow.Delete()
                'Remove rows that are left empty in case the number of assumptions changes
                'between source file and destination file
                foundcontlables = True
                For Each c As Excel.Range In reportsheet.Range("A1").Offset(i, 0).EntireRow
                    If c.Text.ToString <> "" Then
                        foundcontlables = False
                    End If
                Next
                If foundcontlables = True Then
                    reportsheet.Range("A1").Offset(i, 0).EntireRow.Delete()
                End If
                xlApp.DisplayAlerts = True
            End If

            i += 1

        Loop

    End Sub

    Function detectLastRow() As Integer
        'Finds last row used in report matrix

        Dim reportsheet As Excel.Worksheet

        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        ' Returns the row count of UsedRange, which the callers use as the index of the last row.
        detectLastRow = reportsheet.UsedRange.Rows.Count

    End Function

    ''' <summary>
    ''' Returns the zero-based offset of the first non-empty cell in row 1. For example, text first
    ''' appearing in C1 stops the loop at i = 3 and returns 2.
    ''' </summary>
    Function detectTitleColumn() As Integer
        'Finds column used to classify contents (forecast cell, max, min, etc) of report matrix.
        'The maximum column considered to be title column is "AC"

        Dim i As Integer
        Dim columnpos As Excel.Range
        Dim reportsheet As Excel.Worksheet

        i = 1

        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        columnpos = reportsheet.Range("A1")

        columnpos.Select()

        Do While columnpos.Text.ToString = "" And i < 30

            columnpos = columnpos.Offset(0, 1)
            i += 1

        Loop

        ' i reaches 30 only when all 29 cells from A1 to AC1 are empty.
        If i < 30 Then
            Return i - 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Sets wbname and wsname only when both can be extracted from column 1 of the current row.
    ''' Otherwise earlier values stay in the map for later rows. parsereport ignores the Boolean
    ''' result.
    ''' </summary>
    Function detectWorkbook(ByVal map As StringMap) As Boolean


        Dim content As String
        Dim sheetname As String

        content = extractWorkbookName(getRawReportContent(map, 1))
        sheetname = extractWorksheetName(getRawReportContent(map, 1))

        If content <> "" And sheetname <> "" Then
            map.addElement("wbname", content)
            map.addElement("wsname", sheetname)
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' Matches the literal English prefixes (unlike the localized "Correlated with" label).
    ''' isContinuation decides whether the _c suffix is added. An empty category is written when
    ''' nothing matches, so the previous row's category never carries over.
    ''' </summary>
    Sub detectCategory(ByVal map As StringMap)


        Dim rowcontent As String = ""
        Dim categoryfound As Boolean = False

        rowcontent = getRawReportContent(map, 1)

        If startsWith(rowcontent, "Forecast:") Then
            If isContinuation(map) Then
                map.addElement("category", "forecast_c")
            Else
                map.addElement("category", "forecast")
            End If
            categoryfound = True
        End If

        If startsWith(rowcontent, "Assumption:") Then
            If isContinuation(map) Then
                map.addElement("category", "assumption_c")
            Else
                map.addElement("category", "assumption")
            End If
            categoryfound = True
        End If

        If startsWith(rowcontent, "Decision Variable:") Then
            If isContinuation(map) Then
                map.addElement("category", "decvar_c")
            Else
                map.addElement("category", "decvar")
            End If
            categoryfound = True
        End If

        If Not categoryfound Then map.addElement("category", "")

    End Sub

    Sub detectAssumptionName(ByVal map As StringMap, ByVal assumptionMap As StringMap)

        Dim reportsheet As Excel.Worksheet
        Dim activerow As Integer
        Dim content As String


        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        reportsheet.Range("A1").Select()

        activerow = Convert.ToInt32(map.findElement("reportrow")) 'Last row checked
        ' Unlike parseCorrelation, this reads row reportrow itself, the heading row, through an A1
        ' offset of reportrow-1.
        content = reportsheet.Range("A1").Offset(activerow - 1, 0).Text.ToString

        ' The 12 characters of "Assumption: " are dropped. For example, "Assumption: Price" gives
        ' "Price".
        assumptionMap.addElement("name", Mid(content, Len("Assumption: ") + 1))

    End Sub

    Sub detectAssumptionType(ByVal map As StringMap, ByVal assumptionMap As StringMap)

        Dim reportsheet As Excel.Worksheet
        Dim content As String

        reportsheet = excelData.getConversionReportSheet
        reportsheet.Activate()

        reportsheet.Range("A1").Select()

        ' Column B two rows below the heading holds the type text. If that cell is empty, the cell
        ' two rows lower is used, and only its first word is stored.
        content = reportsheet.Range("A1").Offset(Convert.ToInt32(map.findElement("reportrow")) + 1, 1).Text.ToString

        If content = "" Then content = reportsheet.Range("A1").Offset(Convert.ToInt32(map.findElement("reportrow")) + 3, 1).Text.ToString

        assumptionMap.addElement("type", extractFirstWord(content))

    End Sub


#End Region

End Class
