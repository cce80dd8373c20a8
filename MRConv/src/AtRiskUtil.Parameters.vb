' Copies positional arguments of a formula string into named entries of a StringMap, with
' extractParameter(formula, n) returning the n-th argument. addUnits scans the arguments for one
' starting with "RiskUnits(" and stores that call's first argument under "units", or under
' "inputunits" when isMakeInput is True. addOptionalParameters then runs a fixed sequence of add
' calls over the same formula.
Partial Public Class AtRiskUtil

    Public Sub addOptionalStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)
        ' When the argument at this position is absent the map is left untouched, so callers
        ' cannot tell a missing argument from one never requested.
        If extractParameter(formula, param) Is Nothing Then

            Exit Sub
        End If
        map.addElement(name, extractParameter(formula, param).ToString)


    End Sub

    Public Sub addUnits(ByRef map As StringMap, ByRef formula As String, ByVal isMakeInput As Boolean)
        Dim temp As String
        Dim counter As Integer = 1
        temp = extractParameter(formula, counter).ToString
        Dim numberOfParams As Integer
        If Not isMakeInput Then
            numberOfParams = totalNumberOfParameters(formula)

            For counter = 1 To numberOfParams
                temp = extractParameter(formula, counter).ToString

                ' Only the first matching argument is stored because of Exit For.
                chopSymbol(temp, " ")
                If startsWith(temp, "RiskUnits(") Then
                    map.addElement("units", extractParameter(temp, 1).ToString)

                    Exit For
                End If
            Next
        Else

            numberOfParams = totalNumberOfParameters(formula)

            For counter = 1 To numberOfParams
                temp = extractParameter(formula, counter).ToString

                chopSymbol(temp, " ")
                If startsWith(temp, "RiskUnits(") Then
                    map.addElement("inputunits", extractParameter(temp, 1).ToString)

                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Has no presence check, so the position must exist.
    ''' </summary>
    Public Sub addStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)
        map.addElement(name, extractParameter(formula, param).ToString)
    End Sub

    Public Sub addOptionalParameters(ByRef stringmap As StringMap, ByRef correlationmap As StringMap, ByRef formula As String)


        addShift(stringmap, formula)
        addUnits(stringmap, formula, False)
        addBounds(stringmap, formula)
        addPBounds(stringmap, formula)
        addName(stringmap, formula, False)
        addStatic(stringmap, formula)
        addCorrelationName(stringmap, formula)
        addCorrelationCoeff(stringmap, formula)
        ' This is the only step that writes to correlationmap; all the others write to stringmap.
        addGeneralCorrelation(correlationmap, formula)
        addCorrelationIndex(stringmap, formula)

    End Sub


End Class
