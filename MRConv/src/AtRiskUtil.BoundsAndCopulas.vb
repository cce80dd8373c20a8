Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class AtRiskUtil

    ''' <summary>
    ''' Closes a built call: the trailing list separators are trimmed and ")" is added.
    ''' </summary>
    Public Sub cleanupformula(ByRef formula As String)
        formula = formula.TrimEnd(listSeparator.ToCharArray()) & ")"
    End Sub

    ''' <summary>
    ''' Adds the bounds that addBounds and addPBounds stored as VoseXBounds and VosePBounds
    ''' arguments, each followed by listSeparator. An empty bound, which comes back as " ", is left empty.
    ''' </summary>
    Public Sub addMRBounds(ByRef formula As String, ByRef map As StringMap)

        If map.findElement("lBound") IsNot Nothing Then
            formula = formula & "VoseXBounds(" & map.findElement("lBound").ToString.Trim & listSeparator & map.findElement("rBound").ToString.Trim & ")" & listSeparator
            map.ClearElement("lBound")
            map.ClearElement("rBound")
        End If
        If map.findElement("lBoundP") IsNot Nothing Then
            formula = formula & "VosePBounds(" & map.findElement("lBoundP").ToString.Trim & listSeparator & map.findElement("rBoundP").ToString.Trim & ")" & listSeparator
            map.ClearElement("lBoundP")
            map.ClearElement("rBoundP")
        End If

    End Sub

    ''' <summary>
    ''' Turns each block that addMRcorrelation left on the correlation sheet into its copula array
    ''' formula. A RiskCorrmat row holds the matrix reference and becomes VoseCopulaMultiNormal over
    ''' that matrix; a RiskDepC/RiskIndepC pair holds the coefficient and becomes the two-variable
    ''' VoseCopulaBiNormal with it. Rows that already hold a formula are left as they are.
    ''' </summary>
    Public Sub createMRCopulas()

        Dim workSheet As Excel.Worksheet = excelData.getCorrelationSheet()
        Dim used As Excel.Range = workSheet.UsedRange

        For row As Integer = used.Row To used.Row + used.Rows.Count - 1
            Dim first As Excel.Range = workSheet.Range("A" & row)
            If first.Value Is Nothing OrElse first.HasFormula Then Continue For

            Dim last As Excel.Range = first
            While last.Offset(0, 1).Value IsNot Nothing
                last = last.Offset(0, 1)
            End While

            Dim content As String = first.Formula.ToString
            If IsNumeric(content) Then
                workSheet.Range(first, last).FormulaArray = "=VoseCopulaBiNormal(" & content & ")"
            Else
                workSheet.Range(first, last).FormulaArray = "=VoseCopulaMultiNormal(" & content & ")"
            End If
        Next

    End Sub

End Class
