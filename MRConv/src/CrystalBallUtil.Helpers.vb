' Reads formulas and report cells from Excel workbooks through the shared xlApp and excelData
' objects, builds new formula strings piece by piece, and parses CB. function calls back apart. A
' formula is built by calling initFormula first, then argument adders that each append a piece
' ending in listSeparator, then cleanupFormula, which trims the trailing separators and adds the
' closing parenthesis. The map-based adders report through the Semaphor whether the named argument
' was found. Parsing uses eatNonCBPart to split off text before the next CB. call and
' extractParameter to pull out one argument by position. Correlation sheets named MRCorrelation,
' MRCorrelation1 and so on are created here and later deleted if they stay empty.
Partial Public Class CrystalBallUtil

    'Auxiliary function returns raw cell formula from a given cell as a string
    Public Function getRawCellFormula(wbName As String, wsName As String, cellName As String) As String
        Dim s As String
        ' Activating the workbook matters because xlApp.Sheets on the next line resolves the sheet
        ' name against the active workbook. This changes the active workbook and selection as a
        ' side effect.
        xlApp.Workbooks(wbName).Activate()
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = xlApp.Sheets(wsName)
        ws.Select()
        s = ws.Range(cellName).Formula.ToString
        ' Only a leading "=" is stripped, so "=CB.Normal(1,2)" becomes "CB.Normal(1,2)" and a
        ' plain constant comes back unchanged.
        If startsWith(s, "=") Then
            Return Mid(s, 2, Len(s) - 1)
        End If
        Return s
    End Function

    Public Function getRawReportContent(ByVal map As StringMap, ByVal column As Integer) As String
        Dim row As Integer = Convert.ToInt32(map.findElement("reportrow"))

        ' Row and column are 1-based, so reportrow 3 and column 2 offset A1 to B3; Text returns
        ' the value as Excel displays it.
        Return excelData.getConversionReportSheet.Range("A1").Offset(row - 1, column - 1).Text.ToString
    End Function

    Public Function startsWith(str As String, prefix As String) As Boolean
        ' An empty prefix returns True, since Mid(str, 1, 0) is "".
        If Len(prefix) > Len(str) Then
            Return False
        End If
        If Mid(str, 1, Len(prefix)) = prefix Then
            Return True
        End If
        Return False
    End Function

    Public Function endsWith(str As String, suffix As String) As Boolean
        If Len(suffix) > Len(str) Then
            Return False
        End If
        ' Mid clamps the oversized length, so this compares the last Len(suffix) characters:
        ' "Sheet1!A1" with "A1" starts at position 8.
        If Mid(str, Len(str) - Len(suffix) + 1, Len(str)) = suffix Then
            Return True
        End If
        Return False
    End Function

    Public Sub closeWorkbook(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        ' False closes without saving, so unsaved changes are discarded.
        wb.Close(False)
    End Sub

    Public Function extractWorkbookName(ByVal raw As String) As String
        ' "[Book1.xlsx]Sheet1" gives "Book1.xlsx"; brackets that are missing or reversed give "".
        Dim i1 As Integer = InStr(raw, "[")
        Dim i2 As Integer = InStr(raw, "]")
        If (i1 > 0 And i2 > i1) Then
            Return Mid(raw, i1 + 1, i2 - i1 - 1)
        End If
        Return ""
    End Function

    Public Function extractWorksheetName(ByVal raw As String) As String
        ' Everything after the first "]" is returned, so "[Book1.xlsx]Sheet1" gives "Sheet1".
        Dim i As Integer = InStr(raw, "]")
        If i > 0 Then
            Return Mid(raw, i + 1, Len(raw) - i)
        End If
        Return ""
    End Function

    Public Function WorksheetExists(wb As Microsoft.Office.Interop.Excel.Workbook, worksheetName As String) As Boolean

        Dim s As Microsoft.Office.Interop.Excel.Worksheet

        ' If the sheet lookup fails, s stays Nothing, reading s.Name raises an error that is
        ' skipped, and the function keeps its default False.
        On Error Resume Next
        s = wb.Sheets(worksheetName)
        WorksheetExists = (s.Name <> "")
        On Error GoTo 0

    End Function

    Public Sub initFormula(ByRef formula As String, ByVal ty As String)
        ' Overwrites any previous content, so ty "X" leaves formula as "X(".
        formula = ty + "("
    End Sub

    'Check arguments and add it to formula string
    Public Sub addArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal semaphor As Semaphor)
        ' An argument missing from both maps leaves formula untouched and signals False.
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Return
        End If

        semaphor.trigger(True)
        Dim arg As Object
        ' referenceMap takes precedence over argumentMap when both hold the name.
        If Not IsNothing(referenceMap.findElement(argName)) Then
            arg = referenceMap.findElement(argName)
        Else
            arg = argumentMap.findElement(argName)
        End If
        If IsNothing(name) Then
            ' Every argument is followed by listSeparator; cleanupFormula removes the last one.
            formula = formula + arg.ToString + listSeparator
            Return
        End If
        ' With a name the value is wrapped: name "N" and value 5 append "N(5)" plus listSeparator.
        formula = formula + name.ToString + "(" + arg.ToString + ")" + listSeparator
    End Sub

    'Check arguments and add it to formula string
    Public Sub addPartArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal semaphor As Semaphor)
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Return
        End If

        semaphor.trigger(True)
        Dim arg As Object
        If Not IsNothing(referenceMap.findElement(argName)) Then
            arg = referenceMap.findElement(argName)
        Else
            arg = argumentMap.findElement(argName)
        End If
        If IsNothing(name) Then
            ' No trailing listSeparator is added, so AddOperand can join parts into one expression.
            formula = formula + arg.ToString
            Return
        End If
        ' With name "N" and value 5 this appends just "N(5)".
        formula = formula + name.ToString + "(" + arg.ToString + ")"
    End Sub

    'Add Operand to formula string
    Public Sub AddOperand(ByRef formula As String, ByVal Operand As String)
        ' The operand is appended verbatim, with no separator.
        formula = formula + Operand
    End Sub


    Public Sub addTransformedArgument(ByRef formula As String, ByVal name As Object, ByVal argName As String, ByVal argumentMap As StringMap, ByVal referenceMap As StringMap, ByVal transformation As String, ByVal semaphor As Semaphor)
        If Not argumentExists(argumentMap, referenceMap, argName) Then
            semaphor.trigger(False)
            Return
        End If

        semaphor.trigger(True)
        ' Only "inverse" sets arg, so value 4 becomes "1/4"; any other transformation appends an
        ' empty argument.
        Dim arg As String = ""
        If Not IsNothing(referenceMap.findElement(argName)) Then
            Select Case transformation
                Case "inverse"
                    arg = "1/" + referenceMap.findElement(argName).ToString
            End Select
        Else
            Select Case transformation
                Case "inverse"
                    arg = "1/" + argumentMap.findElement(argName).ToString
            End Select
        End If
        If IsNothing(name) Then
            formula = formula + arg + listSeparator
            Return
        End If
        formula = formula + name.ToString + "(" + arg + ")" + listSeparator
    End Sub

    Public Function argumentExists(ByVal argmap As StringMap, ByVal refmap As StringMap, ByVal name As String) As Boolean
        ' Or evaluates both lookups; the name only has to be present in one map.
        If argmap.contains(name) Or refmap.contains(name) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function createValuesArray(ByVal min As String, ByVal max As String) As String
        Dim formula As String = "{"
        While Convert.ToInt32(min) <= Convert.ToInt32(max)
            formula += min + listSeparator
            ' Str adds a leading space to non-negative numbers, so min 1 and max 3 give "{1" listSeparator "
            ' 2" listSeparator " 3}"; min greater than max gives "{}". A max equal to Integer.MaxValue
            ' overflows the increment.
            min = Str(Convert.ToInt32(min) + 1)
        End While
        ' Removes the separator left after the last value before the closing brace.
        trimSymbol(formula, listSeparator)
        formula += "}"

        Return formula
    End Function

    'Trim the last symbol from formula string
    Public Sub trimSymbol(ByRef formula As String, ByVal symbol As String)
        If Len(formula) = 0 Then
            Return
        End If
        ' All trailing copies are removed, not just one: "a,,," trims to "a". Only one character
        ' is compared, so symbol is expected to be a single character.
        While Mid(formula, Len(formula), 1) = symbol
            If Len(formula) > 0 Then
                formula = Mid(formula, 1, Len(formula) - 1)
            End If
            ' Exiting here is needed because Mid with a start of 0 on an empty string would raise
            ' an error.
            If Len(formula) = 0 Then
                Exit While
            End If
        End While
    End Sub

    'Trims the comma from formula string and adds closing parenthesis
    Public Sub cleanupFormula(ByRef formula As String)
        ' With a comma separator, "X(1,2," becomes "X(1,2)".
        trimSymbol(formula, listSeparator)
        formula = formula + ")"
    End Sub

    'This function adds VoseShift to formula if necessary
    Public Sub addMRShift(ByRef formula As String, ByVal map As StringMap)
        ' Nothing is appended when the map has no "shift" entry.
        If Not IsNothing(map.findElement("shift")) Then
            formula = formula + "VoseShift(" + map.findElement("shift").ToString() + ")" + listSeparator
        End If
    End Sub

    'This function adds MRcorrelations to formula if necessary
    Public Sub addMRcorrelation(ByRef formula As String, ByVal map As StringMap, ByVal stringmap As StringMap, ByVal correlationMap As StringMap)
        ' The active sheet is used only as an anchor for Offset to compute a cell address.
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = excelData.getInputWorkbook.ActiveSheet
        ' Without a correlation for this cell only listSeparator is appended, so later argument positions
        ' stay the same.
        If Not correlationMap.contains("='" + map.findElement("wsname").ToString + "'!" + stringmap.findElement("cell").ToString) Then
            formula = formula + listSeparator
            Return
        End If
        ' The key is "='wsname'!cell". The row is getSize + 3 and the column is the key's index,
        ' so size 3 and index 2 give "$B$6" after the correlation sheet name.
        formula = formula + excelData.getCorrelationSheet.Name + "!" + ws.Range("a1").Offset(correlationMap.getSize + 2, correlationMap.getElementIndex("='" + map.findElement("wsname").ToString + "'!" + stringmap.findElement("cell").ToString) - 1).Address + listSeparator
    End Sub

    'This function creates empty correlation Sheet
    Public Sub createCorrelationSheet()
        Dim i As Integer = 1
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = excelData.getInputWorkbook
        wb.Activate()
        Dim s As Microsoft.Office.Interop.Excel.Worksheet
        ' Uses the first free name: MRCorrelation, then MRCorrelation1, MRCorrelation2 and so on.
        If WorksheetExists(wb, "MRCorrelation") Then
            While WorksheetExists(wb, "MRCorrelation" + CStr(i))
                i += 1
            End While
            ' Excel makes a newly added sheet active, so ActiveSheet below refers to this same
            ' sheet, which is stored before it is renamed.
            s = wb.Sheets.Add
            excelData.setCorrelationSheet(s)
            s = wb.ActiveSheet
            s.Name = "MRCorrelation" + CStr(i)
        Else
            s = wb.Sheets.Add
            excelData.setCorrelationSheet(s)
            s = wb.ActiveSheet
            s.Name = "MRCorrelation"
        End If
    End Sub
    'This function removes ConversionReport Sheet
    Public Sub removeReportSheet()
        ' Alerts are turned off so Delete does not ask for confirmation.
        xlApp.DisplayAlerts = False

        ' Any error jumps to restoreAlerts so alerts are always switched back on.
        On Error GoTo restoreAlerts

        Dim s As Microsoft.Office.Interop.Excel.Worksheet
        ' Only the active workbook is searched, and every sheet with the report name is deleted.
        For Each s In xlApp.ActiveWorkbook.Worksheets
            If s.Name = excelData.getConversionReportName Then
                s.Delete()
            End If
        Next
restoreAlerts:
        On Error GoTo 0

        xlApp.Application.DisplayAlerts = True
    End Sub

    Public Function worksheetIsEmpty(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal worksheetName As String) As Boolean
        worksheetIsEmpty = False
        If WorksheetExists(wb, worksheetName) Then
            ' A sheet with no content reports UsedRange $A$1, and so does a sheet whose only used
            ' cell is A1. A sheet that does not exist gives False.
            If wb.Sheets(worksheetName).UsedRange.Address = "$A$1" Then
                worksheetIsEmpty = True
            End If
        End If
    End Function


    'Method which removes unused correlation sheets
    Public Sub removeUnusedCorrelationSheets()
        Dim i As Integer = 1
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = excelData.getInputWorkbook
        wb.Activate()


        If worksheetIsEmpty(wb, "MRCorrelation") Then
            xlApp.DisplayAlerts = False
            wb.Sheets("MRCorrelation").Delete()
            xlApp.DisplayAlerts = True
        End If
        ' Numbered sheets are checked upward from 1, and the loop stops at the first number that
        ' does not exist.
        While WorksheetExists(wb, "MRCorrelation" & i)
            If worksheetIsEmpty(wb, "MRCorrelation" & i) Then
                xlApp.DisplayAlerts = False
                wb.Sheets("MRCorrelation" & i).Delete()
                xlApp.DisplayAlerts = True
            End If
            i = i + 1
        End While
    End Sub

    'Method which parses CB cells with other functions once at a time
    Public Function hasCBCont(ByVal r As String) As Boolean
        ' The text must begin with "CB." and contain a "(" somewhere after it: "CB.Normal(1,2)"
        ' matches, "x+CB.Normal(1)" does not.
        If r Like "CB.*(*" Then Return True
        Return False
    End Function

    'Method which seperates functions once at a time
    Public Sub eatNonCBPart(ByRef formula As String, ByRef nextPart As String)
        Dim i As Integer = 1
        ' Tries each start position until the rest of the string begins a CB. call; with none
        ' found, i ends at Len + 1.
        While Not hasCBCont(Mid(formula, i))
            i = i + 1
            If i > Len(formula) Then
                Exit While
            End If
        End While
        ' "1+CB.Uniform(0,1)" gives nextPart "1+" and leaves "CB.Uniform(0,1)". With no CB. call,
        ' nextPart takes the whole string and formula becomes "".
        nextPart = Mid(formula, 1, i - 1)
        formula = Mid(formula, i)
    End Sub

    'Method which extracts parameters from MR formulas
    Public Function extractParameter(ByRef formula As String, ByRef param As Integer)
        ' param is the 1-based argument index, and the result is returned as an untyped Object.
        Dim i As Integer
        Dim pos As Integer = 0
        Dim argIndex As Integer = 1
        Dim parenDepth As Integer = 0
        Dim braceDepth As Integer = 0
        Dim result As String = ""
        Dim inQuotes As Boolean = False
        Dim scanning As Boolean = True
        'Find Start
        i = InStr(formula, "(") 'get Start of formula
        ' Scanning starts just after the first "(", and formulas without one return "".
        pos = i + 1
        If i = 0 Then
            Return result
        End If
        ' Walks the text after the first "(", splitting on listSeparator only at paren and brace depth zero
        ' and outside double quotes; argIndex is the 1-based index of the current argument.
        While argIndex <= param And pos <= Len(formula) And scanning
            If Mid(formula, pos, 1) = """" Then
                If inQuotes Then
                    inQuotes = False
                Else
                    inQuotes = True
                End If
            End If
            If Mid(formula, pos, 1) = "(" And Not inQuotes Then
                parenDepth = parenDepth + 1
            End If
            If Mid(formula, pos, 1) = "{" And Not inQuotes Then
                braceDepth = braceDepth + 1
            End If
            If Mid(formula, pos, 1) = ")" And Not inQuotes Then
                parenDepth = parenDepth - 1
            End If
            If Mid(formula, pos, 1) = "}" And Not inQuotes Then
                braceDepth = braceDepth - 1
            End If
            If Not inQuotes Then
                If (parenDepth = 0 And braceDepth = 0) Then
                    If Mid(formula, pos, 1) = listSeparator Then
                        argIndex = argIndex + 1
                    End If
                End If
            End If


            If inQuotes Then
                If argIndex = param Then
                    result = result + Mid(formula, pos, 1)
                End If
            Else
                ' An empty argument returns " " instead of "": "F(1,,3)" with param 2 gives " ".
                If argIndex > param And result = "" Then
                    result = " "
                End If
                ' The call's own closing parenthesis drops the depth to -1 and ends the scan, so
                ' "F(1,2)" with param 2 gives "2".
                If parenDepth = -1 Then
                    scanning = False
                End If
                ' Nested text is kept whole: "F(1,G(2,3),4)" with param 2 gives "G(2,3)". Quote
                ' characters are also kept, because the opening quote is added once inQuotes is
                ' set and the closing one is added after it is cleared.
                If parenDepth <> 0 And parenDepth <> -1 And argIndex = param Then
                    result = result + Mid(formula, pos, 1)
                Else
                    If Mid(formula, pos, 1) <> listSeparator And parenDepth <> -1 And param = argIndex Then
                        result = result + Mid(formula, pos, 1)
                    End If
                    ' A listSeparator nested inside braces stays part of the argument, so an array constant
                    ' is returned whole.
                    If Mid(formula, pos, 1) = listSeparator And braceDepth <> 0 And param = argIndex Then
                        result = result + Mid(formula, pos, 1)
                    End If
                End If

            End If

            pos = pos + 1
        End While
        Return result
    End Function

    Public Sub addStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)
        ' Stores argument number param of the first call in formula under name.
        map.addElement(name, extractParameter(formula, param).ToString)
    End Sub

    ''' <summary>
    ''' This overload appends a ready-made argument string, with no map lookup and no semaphor
    ''' signal.
    ''' </summary>
    Public Sub addArgument(ByRef formula As String, ByRef name As Object, ByRef argument As String)
        If name Is Nothing Then
            formula = formula + argument + listSeparator
            Return
        End If
        formula = formula + name.ToString + "(" + argument.ToString + ")" + listSeparator
    End Sub


End Class
