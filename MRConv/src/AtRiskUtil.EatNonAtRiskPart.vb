' Moves the text before the first position where hasAtRiskC accepts the remainder into nextPart,
' and leaves the rest in formula.
Option Strict Off
Option Explicit On
Partial Public Class AtRiskUtil

    Sub eatNonAtRiskPart(ByRef formula As String, ByRef nextPart As String)

        Dim pos As Integer

        'find the start of an @RISK function
        pos = 1
        Do While Not hasAtRiskC(Mid(formula, pos))
            pos = pos + 1
            If pos > Len(formula) Then Exit Do
        Loop

        ' With no match, pos ends at Len+1, so nextPart takes the whole formula and formula ends
        ' empty.
        nextPart = Mid(formula, 1, pos - 1)
        formula = Mid(formula, pos)

    End Sub

End Class
