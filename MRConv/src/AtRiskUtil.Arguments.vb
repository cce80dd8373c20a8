' Parses spreadsheet formulas built from Risk-prefixed function calls and assembles Vose-prefixed
' formula text from what it finds. extractParameter is the core scanner. The add* readers walk a
' formula's top-level arguments with it and totalNumberOfParameters, find property calls such as
' RiskShift, RiskTruncate, RiskName or RiskCorrmat, and store their arguments in a StringMap under
' fixed keys. The addMR* writers and the argument helpers later read those keys and append text to
' a formula being built, each piece followed by listSeparator, and some of them clear keys after
' use so a value is written once. Correlation data goes onto the correlation sheet at rows
' computed from an entry's position in the correlation map, and constructMRFunctions uses cell
' V100 of that sheet as scratch space.
Imports Microsoft.Office.Interop

Partial Public Class AtRiskUtil


    ''' <summary>
    ''' The "sixsigma" entry of stringmap wins. Otherwise the fourth argument of cell s's formula is
    ''' used if it contains "Risk", and failing that tempmap's "ss" entry of cell s, which is kept
    ''' under the cell's relative address.
    ''' </summary>
    Public Function GetSixSigma(ByVal s As String, ByVal stringmap As StringMap, ByVal tempmap As StringMap) As String


        If stringmap.findElement("sixsigma").ToString = "" Then
            If InStr(excelData.getCurrentWorksheet.Range(s).Formula.ToString, "Risk") > 0 Then
                GetSixSigma = excelData.getCurrentWorksheet.Range(s).Formula.ToString
                ' extractParameter returns "" when the formula has fewer than four arguments and "
                ' " when the fourth is empty, so either can come back from here.
                GetSixSigma = extractParameter(GetSixSigma, 4).ToString
            Else
                ' The key is "ss" followed by the relative A1 address, e.g. "ssB7" for cell B7.
                GetSixSigma = tempmap.findElement("ss" & excelData.getCurrentWorksheet.Range(s).AddressLocal(False, False, Excel.XlReferenceStyle.xlA1)).ToString
            End If
        Else
            GetSixSigma = stringmap.findElement("sixsigma").ToString
        End If


    End Function

    ''' <summary>
    ''' num picks dist1 when it is 1 and dist2 for any other value. A numeric distribution is
    ''' returned unchanged; otherwise the text becomes formula text, Risk calls are passed through
    ''' processCell, and the result is returned without its first character.
    ''' </summary>
    Public Function constructMRFunctions(ByRef stringmap As StringMap, ByVal num As Integer, ByRef correlationmap As StringMap, Optional ByVal obj As Boolean = True) As String

        Dim f As New StringMap
        Dim c As Excel.Range
        Dim dist As String
        Dim tempMRstring As String


        ' V100 on the correlation sheet is scratch space: the Risk formula is written there so
        ' processCell can work on it as a cell, and the cell is emptied afterwards.
        c = excelData.getCorrelationSheet.Range("V100")

        If num = 1 Then
            dist = stringmap.findElement("dist1").ToString
        Else
            dist = stringmap.findElement("dist2").ToString
        End If

        tempMRstring = ""


        If IsNumeric(dist) Then

            constructMRFunctions = dist

        Else

            ' Text with no Risk or Vose call and no arithmetic operator is taken as a cell address
            ' on the current worksheet, and that cell's formula is used with its leading "="
            ' dropped, e.g. a cell holding "=RiskNormal(10,2)" gives "RiskNormal(10,2)".
            If InStr(dist.ToUpper, "Risk".ToUpper) = 0 And InStr(dist.ToUpper, "Vose".ToUpper) = 0 And InStr(dist, "+") = 0 And InStr(dist, "-") = 0 And InStr(dist, "*") = 0 And InStr(dist, "/") = 0 Then
                dist = Mid(excelData.getCurrentWorksheet.Range(dist).Formula.ToString, 2)
            End If


            ' Only Risk text without any Vose call goes through processCell, with fresh maps so
            ' earlier entries don't carry in. The else branch adds "=" because the final Mid drops
            ' the first character.
            If InStr(dist.ToUpper, "Vose".ToUpper) = 0 And InStr(dist.ToUpper, "Risk".ToUpper) > 0 Then
                c.Formula = "=" & dist
                f = New StringMap
                Dim dmap As New StringMap
                tempMRstring = processCell(c, f, correlationmap, dmap)
                c.Value = ""
            Else
                tempMRstring = "=" & dist
            End If

            ' Inserts "Object" before the first "(" after each "Vose", e.g.
            ' "=VoseNormal(VoseUniform(0,1),1)" becomes
            ' "=VoseNormalObject(VoseUniformObject(0,1),1)". Each new search starts at m + 1, and
            ' "Object" contains no "Vose", so each call is renamed once.
            If obj = True Then
                Dim m As Integer
                Dim d As Integer
                m = tempMRstring.IndexOf("Vose")
                d = tempMRstring.IndexOf("(", m + 1)
                ' The loop ends when no further "Vose" is found (m is -1) or no "(" follows it (d
                ' is -1).
                While m >= 0 And d > 0
                    tempMRstring = tempMRstring.Insert(d, "Object")
                    m = tempMRstring.IndexOf("Vose", m + 1)
                    d = tempMRstring.IndexOf("(", m + 1)
                End While
            End If

            constructMRFunctions = Mid(tempMRstring, 2)

        End If

    End Function

    ''' <summary>
    ''' Removes characters from the front of formula up to and including the parenthesis that closes
    ''' the first call, e.g. "RiskNormal(1,2)+RiskShift(3)" becomes "+RiskShift(3)". Parentheses
    ''' inside double-quoted text are not counted. Nothing changes unless the text, ignoring case,
    ''' contains "Risk" followed somewhere by "(".
    ''' </summary>
    Public Sub removeNextAtRiskComponent(ByRef formula As String)

        Dim modeFound As Boolean
        Dim modeCnt As Boolean
        Dim s As Boolean
        modeFound = False
        modeCnt = False
        Dim depth As Integer
        depth = 0

        ' Both sides are uppercased because Like compares case-sensitively under VB's default
        ' binary comparison.
        If formula.ToUpper Like "*Risk*(*".ToUpper Then

            While modeFound = False


                ' Each double quote flips modeCnt, so an escaped "" pair leaves the quote state as
                ' it was.
                If Mid(formula, 1, 1) = """" Then
                    If modeCnt = True Then
                        modeCnt = False
                    Else
                        modeCnt = True
                    End If
                End If

                If Mid(formula, 1, 1) = "(" And modeCnt = False Then
                    s = True
                    depth = depth + 1
                End If

                If Mid(formula, 1, 1) = ")" And modeCnt = False Then
                    depth = depth - 1
                End If

                ' s records that an opening parenthesis has been seen, so text before the first
                ' "(" at depth 0 doesn't end the scan. The closing character is still removed
                ' below before the loop stops.
                If s = True And depth = 0 Then
                    modeFound = True

                End If

                formula = Mid(formula, 2)

            End While
        End If


    End Sub

    ''' <summary>
    ''' Returns argument number param (1-based) of the first parenthesised call in formula, keeping
    ''' its nested calls, braces and quoted text intact. Only a listSeparator character outside quotes,
    ''' parentheses and braces separates arguments. Returns "" when there is no "(" or fewer than
    ''' param arguments. An argument that exists but is empty comes back as " ", so callers can tell
    ''' the two cases apart.
    ''' </summary>
    Public Function extractParameter(ByRef formula As String, ByRef param As Integer)

        Dim modeFound As Boolean
        Dim modeCnt As Boolean
        Dim varCnt As Integer
        modeFound = False
        modeCnt = False
        Dim s As Boolean
        s = False
        varCnt = 1
        Dim depth As Integer
        Dim cnt As Integer
        depth = 0
        cnt = 0
        extractParameter = ""
        Dim lexit As Boolean

        lexit = False

        Dim l As Integer
        Dim openPos As Integer
        ' Scanning starts just past the first "(", so depth counts nesting relative to that call
        ' and falls to -1 at its closing parenthesis.
        openPos = InStr(formula, "(")
        l = openPos + 1

        If openPos <> 0 Then
            ' The loop stops once the wanted argument is complete (varCnt passes param), at the
            ' end of the text, or at the closing parenthesis. For example,
            ' "RiskNormal(10,RiskShift(2))" with a comma separator and param 2 returns
            ' "RiskShift(2)". Leading spaces of an argument are kept.
            While varCnt <= param And l <= Len(formula) And lexit = False
                ' A double quote toggles modeCnt. While it is set, brackets and separators are
                ' plain text.
                If Mid(formula, l, 1) = """" Then
                    If modeCnt = True Then
                        modeCnt = False
                    Else
                        modeCnt = True
                    End If
                End If

                If Mid(formula, l, 1) = "(" And modeCnt = False Then
                    depth = depth + 1
                End If
                If Mid(formula, l, 1) = "{" And modeCnt = False Then
                    cnt = cnt + 1
                End If

                If Mid(formula, l, 1) = ")" And modeCnt = False Then
                    depth = depth - 1
                End If
                If Mid(formula, l, 1) = "}" And modeCnt = False Then
                    cnt = cnt - 1
                End If

                ' Only a listSeparator at top level moves to the next argument. One inside braces, as in an
                ' array constant, is copied as part of the argument below.
                If modeCnt = False And depth = 0 And cnt = 0 Then
                    If Mid(formula, l, 1) = listSeparator Then
                        varCnt = varCnt + 1
                    End If
                End If

                ' Both quote characters are copied: the opening one here, because modeCnt is
                ' already set, and the closing one by the unquoted branch below.
                If modeCnt = True Then
                    If varCnt = param Then
                        extractParameter = extractParameter & Mid(formula, l, 1)
                    End If
                Else
                    ' Reaching the separator after an empty argument leaves the result "" with
                    ' varCnt past param, and " " marks that case. With "RiskNormal(10,,20)", param
                    ' 2 gives " ", param 3 gives "20" and param 4 gives "".
                    If varCnt > param And extractParameter = "" Then
                        extractParameter = " "
                    End If
                    ' depth -1 means the call's own closing parenthesis, so the scan stops and
                    ' that character is not copied.
                    If depth = -1 Then
                        lexit = True
                    End If
                    ' Inside a nested call everything, separators included, belongs to the current
                    ' argument.
                    If depth <> 0 And Not depth = -1 Then
                        If varCnt = param Then
                            extractParameter = extractParameter & Mid(formula, l, 1)
                        End If
                    Else
                        If Mid(formula, l, 1) <> listSeparator And Not depth = -1 Then
                            If param = varCnt Then
                                extractParameter = extractParameter & Mid(formula, l, 1)
                            End If
                        End If
                        If Mid(formula, l, 1) = listSeparator And cnt <> 0 Then
                            If param = varCnt Then
                                extractParameter = extractParameter & Mid(formula, l, 1)
                            End If
                        End If
                    End If
                End If

                l = l + 1
            End While
        End If

    End Function

    ''' <summary>
    ''' Asks extractParameter for arguments 1, 2, ... until it returns "". An empty argument comes
    ''' back as " " and still counts, so "RiskNormal(10,,20)" gives 3, while "f()" or text with no
    ''' "(" gives 0. Each probe rescans the formula from the start.
    ''' </summary>
    Public Function totalNumberOfParameters(ByRef formula As String) As Integer

        totalNumberOfParameters = 1
        While extractParameter(formula, totalNumberOfParameters).ToString <> ""
            totalNumberOfParameters = totalNumberOfParameters + 1
        End While

        totalNumberOfParameters = totalNumberOfParameters - 1

    End Function

    ''' <summary>
    ''' Strips repeated leading copies of symbol. Only the first character of formula is compared,
    ''' so a symbol longer than one character never matches. The readers below use it to drop the
    ''' spaces that extractParameter keeps after a separator.
    ''' </summary>
    Public Sub chopSymbol(ByRef formula As String, ByRef symbol As String)

        While Mid(formula, 1, 1) = symbol
            formula = Mid(formula, 2)
        End While

    End Sub


    ''' <summary>
    ''' Case-insensitive prefix test. A prefix longer than str gives False, and an empty prefix
    ''' gives True.
    ''' </summary>
    Public Function startsWith(ByRef str As String, ByRef prefix As String) As Boolean

        Dim prefixUpper As String
        Dim strUpper As String

        strUpper = str.ToUpper
        prefixUpper = prefix.ToUpper

        If Len(prefixUpper) > Len(strUpper) Then
            startsWith = False
        ElseIf Mid(strUpper, 1, Len(prefixUpper)) = prefixUpper Then
            startsWith = True
        Else
            startsWith = False
        End If

    End Function

    ''' <summary>
    ''' Finds the first top-level argument starting with RiskShift( and stores that call's first
    ''' argument under "shift". An existing value is extended with "+", e.g. "5" and RiskShift(3)
    ''' give "5+3", so shifts from several formulas add up until addMRShift writes and clears them.
    ''' </summary>
    Public Sub addShift(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        Dim totalCumulativeShift As String
        Dim p As Integer
        totalCumulativeShift = 0
        p = 1
        tmpParameter = extractParameter(formula, p).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskShift(") Then
                If map.findElement("shift") IsNot Nothing Then
                    totalCumulativeShift = map.findElement("shift")
                    map.addElement("shift", totalCumulativeShift & "+" & extractParameter(tmpParameter, 1).ToString)
                Else
                    map.addElement("shift", extractParameter(tmpParameter, 1).ToString)
                End If
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Stores RiskTruncate's two arguments as lBound and rBound. An omitted lower bound, as in
    ''' RiskTruncate(,10), comes back as " ", and an omitted final upper bound comes back as "". The
    ''' "(" in the prefix keeps RiskTruncateP from matching here.
    ''' </summary>
    Public Sub addBounds(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskTruncate(") Then
                map.addElement("lBound", extractParameter(tmpParameter, 1).ToString)
                map.addElement("rBound", extractParameter(tmpParameter, 2).ToString)
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Same search for RiskTruncateP, with the bounds stored under lBoundP and rBoundP.
    ''' </summary>
    Public Sub addPBounds(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskTruncateP(") Then
                map.addElement("lBoundP", extractParameter(tmpParameter, 1).ToString)
                map.addElement("rBoundP", extractParameter(tmpParameter, 2).ToString)
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Unlike the other readers, this one doesn't stop at the first match. It checks every
    ''' top-level argument, so RiskName, RiskUnits and RiskCollect can each be picked up, and a
    ''' repeated call goes through addElement again. Returns True when any of the three was found.
    ''' </summary>
    Public Function addInputs(ByRef map As StringMap, ByRef formula As String) As Boolean

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString
        Dim r As Boolean
        r = False

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskName(") Then
                map.addElement("inpname", extractParameter(tmpParameter, 1).ToString)
                r = True
            End If
            If startsWith(tmpParameter, "RiskUnits(") Then
                map.addElement("inpunits", extractParameter(tmpParameter, 1).ToString)
                r = True
            End If

            If startsWith(tmpParameter, "RiskCollect(") Then
                ' Only the key's presence matters: addMRInput tests it but writes no value for it.
                map.addElement("inpcollect", String.Empty)
                r = True
            End If

        Next i

        Return r

    End Function

    ''' <summary>
    ''' isMakeInput only chooses the key, "inputname" instead of "name", under which the first
    ''' RiskName argument is stored.
    ''' </summary>
    Public Sub addName(ByRef map As StringMap, ByRef formula As String, ByVal isMakeInput As Boolean)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString

        If isMakeInput = False Then
            For i As Integer = 1 To totalNumberOfParameters(formula)

                tmpParameter = extractParameter(formula, i).ToString
                chopSymbol(tmpParameter, " ")

                If startsWith(tmpParameter, "RiskName(") Then
                    map.addElement("name", extractParameter(tmpParameter, 1).ToString)
                    Exit Sub
                End If

            Next i
        Else
            For i As Integer = 1 To totalNumberOfParameters(formula)

                tmpParameter = extractParameter(formula, i).ToString
                chopSymbol(tmpParameter, " ")

                If startsWith(tmpParameter, "RiskName(") Then
                    map.addElement("inputname", extractParameter(tmpParameter, 1).ToString)
                    Exit Sub
                End If

            Next i

        End If

    End Sub

    ''' <summary>
    ''' Stores the first argument of the first RiskStatic call under "static".
    ''' </summary>
    Public Sub addStatic(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskStatic(") Then
                map.addElement("static", extractParameter(tmpParameter, 1).ToString)
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Takes the second argument of RiskDepC, e.g. 0.8 from RiskDepC("A",0.8), as "corrCoeff". The
    ''' first argument is read by addCorrelationName.
    ''' </summary>
    Public Sub addCorrelationCoeff(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskDepC(") Then
                map.addElement("corrCoeff", extractParameter(tmpParameter, 2).ToString)
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' For RiskCorrmat, the matrix reference gets the current sheet's name in quotes when no
    ''' workbook name contains it and it has no "!", e.g. B2:D4 on sheet Model becomes
    ''' 'Model'!B2:D4, and the result is stored under "corrMat". For RiskIndepC or RiskDepC, the
    ''' first argument is stored unchanged under "corrDepMat".
    ''' </summary>
    Public Sub addCorrelationName(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        tmpParameter = extractParameter(formula, 1).ToString
        Dim name As String
        Dim workSheet As Excel.Worksheet

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskCorrmat(") Then
                name = extractParameter(tmpParameter, 1).ToString
                Dim lexist As Boolean
                lexist = False
                For Each n As Excel.Name In excelData.getMasterWorkbook().Names
                    ' IndexOf is a case-sensitive substring test, so a workbook name that merely
                    ' contains the text also counts as a match.
                    If n.Name.IndexOf(name) >= 0 Then
                        lexist = True
                        Exit For
                    End If
                Next
                If lexist = False Then
                    workSheet = excelData.getCurrentWorksheet()
                    If name.IndexOf("!") < 0 Then
                        name = "'" & workSheet.Name & "'!" & name
                    End If
                End If
                map.addElement("corrMat", name)
                Exit Sub
            End If
            If startsWith(tmpParameter, "RiskIndepC(") Or startsWith(tmpParameter, "RiskDepC(") Then
                map.addElement("corrDepMat", extractParameter(tmpParameter, 1).ToString)
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Records one correlation entry keyed by its reference. RiskDepC and RiskIndepC get "1", and a
    ''' RiskCorrmat range gets its side length, the square root of its cell count, so a 3x3 matrix
    ''' gives 3.
    ''' </summary>
    Public Sub addGeneralCorrelation(ByRef map As StringMap, ByRef formula As String)

        Dim name As String
        Dim workSheet As Excel.Worksheet
        workSheet = excelData.getCurrentWorksheet()
        Dim tmpParameter As String
        Dim refersToRange As Excel.Range

        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskCorrmat(") Or startsWith(tmpParameter, "RiskDepC(") Or startsWith(tmpParameter, "RiskIndepC(") Then
                workSheet = excelData.getCurrentWorksheet()
                name = ""

                name = extractParameter(tmpParameter, 1).ToString
                If startsWith(tmpParameter, "RiskDepC(") Or startsWith(tmpParameter, "RiskIndepC(") Then
                    map.addElement(name, "1")
                    Exit Sub
                End If
                Dim lexist As Boolean
                lexist = False
                ' A matching workbook name whose RefersToRange fails is added to the report's
                ' wrong-names list and the search goes on. Any match at all, resolved or not,
                ' skips the sheet lookup below.
                For Each n As Excel.Name In excelData.getMasterWorkbook().Names
                    If n.Name.IndexOf(name) >= 0 Then
                        Dim lexist1 As Boolean
                        lexist1 = True
                        Try
                            refersToRange = n.RefersToRange
                        Catch ex As Exception
                            lexist1 = False
                            Launcher.reportModel.reportListWrongNames.addElement(name, name)
                        End Try

                        lexist = True
                        If lexist1 = True Then Exit For
                    End If
                Next
                Dim lexist2 As Boolean
                lexist2 = True
                ' With no matching workbook name, a non-numeric reference is tried on the current
                ' sheet and then through the application. The sheet qualification is added either
                ' way unless the text already has "!".
                If lexist = False And Not IsNumeric(name) Then
                    Try
                        refersToRange = workSheet.Range(name)
                    Catch ex As Exception
                        lexist2 = False
                    End Try
                    If lexist2 = False Then
                        Try
                            refersToRange = excelData.getMasterWorkbook.Application.Range(name)
                            lexist2 = True
                        Catch ex As Exception
                            lexist2 = False
                        End Try
                    End If
                    If name.IndexOf("!") < 0 Then
                        name = "'" & workSheet.Name & "'!" & name
                    End If

                End If
                ' If nothing resolved, refersToRange is still Nothing, the Cells call throws, and
                ' the catch gives 1. Otherwise the Double from Math.Sqrt is rounded to Integer on
                ' assignment, e.g. 9 cells give 3 and 10 cells also give 3.
                Dim len As Integer
                If lexist2 = True Then
                    Try
                        len = Math.Sqrt(refersToRange.Cells.Count)
                    Catch ex As Exception
                        len = 1
                    End Try
                Else
                    len = 1
                End If
                map.addElement(name, len)

                Exit Sub
            End If


        Next i

    End Sub

    ''' <summary>
    ''' Sets corrIndex, which addMRcorrelation uses to pick a column. It is RiskCorrmat's second
    ''' argument, 1 for RiskIndepC, or 2 for RiskDepC.
    ''' </summary>
    Public Sub addCorrelationIndex(ByRef map As StringMap, ByRef formula As String)

        Dim tmpParameter As String
        Dim name As String
        Dim workSheet As Excel.Worksheet
        workSheet = excelData.getCurrentWorksheet()

        tmpParameter = extractParameter(formula, 1).ToString

        For i As Integer = 1 To totalNumberOfParameters(formula)

            tmpParameter = extractParameter(formula, i).ToString
            chopSymbol(tmpParameter, " ")

            If startsWith(tmpParameter, "RiskCorrmat(") Then
                name = extractParameter(tmpParameter, 2).ToString
                If Not IsNumeric(name) Then
                    ' A non-numeric index is treated as a cell reference on the current sheet, and
                    ' that cell's value is used.
                    name = workSheet.Range(name).Value.ToString
                End If
                map.addElement("corrIndex", name) : Exit Sub
            End If
            If startsWith(tmpParameter, "RiskIndepC(") Then map.addElement("corrIndex", "1") : Exit Sub
            If startsWith(tmpParameter, "RiskDepC(") Then map.addElement("corrIndex", "2") : Exit Sub

        Next i

    End Sub

    ''' <summary>
    ''' Starts a call as ty plus "(", discarding whatever formula held.
    ''' </summary>
    Public Sub initFormula(ByRef formula As String, ByRef ty As String)
        formula = ty & "("
    End Sub

    ''' <summary>
    ''' Nothing is appended when argument is Nothing. With name Nothing the argument is written
    ''' bare, otherwise as name(argument); either way listSeparator follows.
    ''' </summary>
    Public Sub addOptionalArgument(ByRef formula As String, ByRef name As Object, ByRef argument As Object)

        If argument Is Nothing Then Exit Sub

        If name Is Nothing Then
            formula = formula & argument.ToString & listSeparator
        Else
            formula = formula & name.ToString & "(" & argument.ToString & ")" & listSeparator
        End If

    End Sub

    ''' <summary>
    ''' Unlike addOptionalArgument, this has no Nothing check on argument, so the slot is always
    ''' written: bare when name is Nothing, otherwise as name(argument), followed by listSeparator.
    ''' </summary>
    Public Sub addArgument(ByRef formula As String, ByRef name As Object, ByRef argument As String)

        If name Is Nothing Then
            formula = formula & argument & listSeparator
        Else
            formula = formula & name.ToString & "(" & argument.ToString & ")" & listSeparator
        End If

    End Sub

    ''' <summary>
    ''' Writes correlation data to the correlation sheet and appends a sheet-qualified reference to
    ''' one of its cells, plus listSeparator, to formula. Rows come from the position of the entry in
    ''' correlationmap, so reordering that map moves every later block.
    ''' </summary>
    Public Sub addMRcorrelation(ByRef formula As String, ByRef stringmap As StringMap, ByVal correlationmap As StringMap)

        Dim workSheet As Excel.Worksheet
        Dim masterWorkBook As Excel.Workbook
        Dim totalOffset As Integer
        workSheet = excelData.getCurrentWorksheet
        masterWorkBook = excelData.getMasterWorkbook

        Dim tmpRange As Excel.Range

        If stringmap.findElement("corrMat") IsNot Nothing Then

            Dim name As String
            name = stringmap.findElement("corrMat").ToString

            Dim namePure As String

            workSheet = excelData.getCorrelationSheet()
            namePure = name.Substring(name.IndexOf("!") + 1)
            Dim mapIndex As Integer
            ' RiskCorrmat blocks are two rows apart, so entry k starts at row 2*(k-1)+1; for
            ' example, the third entry starts at A5.
            mapIndex = correlationmap.getElementIndex(name)
            totalOffset = 0
            If mapIndex > 1 Then
                For i As Integer = 1 To mapIndex - 1 Step 1
                    totalOffset = totalOffset + 2
                Next
            End If

            Dim targetOffset As Integer
            targetOffset = 0
            ' The map value is the matrix size, so the range spans that many columns, e.g. size 3
            ' on row 5 gives A5:C5. With no value, the range is the single cell.
            If Not IsNothing(correlationmap.findElement(name)) Then
                targetOffset = CType(correlationmap.findElement(name), Integer) - 1
            End If
            If totalOffset > 0 Then
                tmpRange = workSheet.Range("A1").Offset(totalOffset, 0)
            Else
                tmpRange = workSheet.Range("A1")
            End If

            Dim tmpRange0 As Excel.Range

            tmpRange0 = tmpRange
            tmpRange = workSheet.Range(tmpRange0, tmpRange.Offset(0, targetOffset))
            ' The reference is written across the row as an array formula unless the row's formula
            ' already contains VoseCopulaMultiNormal. A reference starting with a single quote
            ' gets a second one prepended first.
            If CType(tmpRange.FormulaArray, String).IndexOf("VoseCopulaMultiNormal") = -1 Then
                Dim s As String
                s = stringmap.findElement("corrMat").ToString
                If s.Length > 0 Then
                    If s(0) = "'" AndAlso s(1) <> "'" Then
                        s = "'" & s
                    End If
                End If
                tmpRange.FormulaArray = s
            End If

            ' corrIndex picks the column of the returned cell. With corrIndex 2 and the block at
            ' A5, the correlation sheet's name and $B$5 are appended, since AddressLocal defaults
            ' to absolute references.
            totalOffset = CType(stringmap.findElement("corrIndex").ToString, Integer) - 1

            formula = formula & "'" & workSheet.Name & "'!" & tmpRange0.Offset(0, totalOffset).AddressLocal(, , Excel.XlReferenceStyle.xlA1) & listSeparator

        ElseIf stringmap.findElement("corrDepMat") IsNot Nothing Then

            Dim name As String
            name = stringmap.findElement("corrDepMat").ToString

            Dim namePure As String

            workSheet = excelData.getCorrelationSheet()

            namePure = name.Substring(name.IndexOf("!") + 1)
            Dim mapIndex As Integer
            ' Here each earlier entry takes its numeric map value plus one rows, so earlier values
            ' "1" and "3" put this block at row 7 (offset (1+1)+(3+1)=6). An entry with a
            ' non-numeric value takes one row.
            mapIndex = correlationmap.getElementIndex(name)
            totalOffset = 0
            If mapIndex > 1 Then
                For i As Integer = 1 To mapIndex - 1 Step 1
                    Dim s As String
                    s = correlationmap.findElement(correlationmap.getKey(i)).ToString
                    If IsNumeric(s) Then totalOffset = totalOffset + CType(s, Integer)
                    totalOffset = totalOffset + 1
                Next
            End If

            ' The range spans the entry's value plus one columns, one more than in the RiskCorrmat
            ' branch, and receives corrCoeff as an array formula.
            Dim targetOffset As Integer
            targetOffset = 0
            If Not IsNothing(correlationmap.findElement(name)) Then
                targetOffset = CType(correlationmap.findElement(name), Integer)
            End If
            If totalOffset > 0 Then
                tmpRange = workSheet.Range("A1").Offset(totalOffset, 0)
            Else
                tmpRange = workSheet.Range("A1")
            End If

            Dim tmpRange0 As Excel.Range

            tmpRange0 = tmpRange

            tmpRange = workSheet.Range(tmpRange0, tmpRange.Offset(0, targetOffset))

            tmpRange.FormulaArray = (stringmap.findElement("corrCoeff"))
            ' corrIndex, which addCorrelationIndex sets to 1 for RiskIndepC and 2 for RiskDepC,
            ' picks the column of the cell whose address is appended.
            totalOffset = stringmap.findElement("corrIndex") - 1

            formula = formula & "'" & workSheet.Name & "'!" & tmpRange0.Offset(0, totalOffset).AddressLocal(, , Excel.XlReferenceStyle.xlA1) & listSeparator

        Else
            ' With no correlation, listSeparator is still appended so the argument slot is kept.
            formula = formula & listSeparator
        End If


    End Sub

    ''' <summary>
    ''' Writes the accumulated shift as a VoseShift argument and clears the key, so a second call
    ''' adds nothing until addShift stores a new value.
    ''' </summary>
    Public Sub addMRShift(ByRef formula As String, ByRef map As StringMap)

        If map.findElement("shift") IsNot Nothing Then
            formula = formula & "VoseShift(" & map.findElement("shift").ToString & ")" & listSeparator
            map.ClearElement("shift")
        End If

    End Sub

    ''' <summary>
    ''' Builds a VoseInput call from the name and units that addInputs stored, prepends it to
    ''' formula with "+", and clears the three keys. inpcollect only triggers the block; its value
    ''' is never written.
    ''' </summary>
    Public Sub addMRInput(ByRef formula As String, ByRef map As StringMap)

        If (map.findElement("inpname") IsNot Nothing Or map.findElement("inpunits") IsNot Nothing Or map.findElement("inpcollect") IsNot Nothing) Then

            Dim name As Object
            Dim argument As Object
            Dim str As String
            str = ""
            initFormula(str, "VoseInput")

            name = Nothing
            argument = map.findElement("inpname")
            addOptionalArgument(str, name, argument)

            ' Here name and argument are passed in swapped order, so addOptionalArgument sees name
            ' Nothing and argument "" and appends a bare separator, which keeps the empty name
            ' slot.
            If map.findElement("inpname") Is Nothing Then
                argument = Nothing
                name = ""
                addOptionalArgument(str, argument, name)

            End If

            name = Nothing
            argument = map.findElement("inpunits")
            addOptionalArgument(str, name, argument)

            ' This swapped call and the plain one after it each append a bare separator. A name N
            ' and units U give "VoseInput(N,U,,," before cleanupformula runs; with no units there
            ' is one separator fewer.
            argument = Nothing
            name = ""
            addOptionalArgument(str, argument, name)

            name = Nothing
            argument = ""
            addOptionalArgument(str, name, argument)

            cleanupformula(str)

            ' The call is prepended only when formula doesn't already contain the same text, so
            ' repeated passes don't stack copies. Clearing the keys afterwards also stops a later
            ' call on the same map from adding it again.
            If formula.IndexOf(str) = -1 Then
                formula = str & "+" & formula
            End If

            map.ClearElement("inpname")
            map.ClearElement("inpunits")
            map.ClearElement("inpcollect")

        End If

    End Sub

End Class
