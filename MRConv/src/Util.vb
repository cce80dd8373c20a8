' Adds a worksheet to the master workbook under the first free name MRCorrelation(n), counting n
' from 0. It records that worksheet as the correlation sheet, then reactivates the current
' worksheet.
Imports Microsoft.Office.Interop.Excel
Public Class Util
    Private settings As ConvertionSettings


    Public Sub New(ByVal settings As ConvertionSettings)
        Me.settings = settings
    End Sub

    Public Sub createCorrelationSheet(ByVal excelData As ExcelData)
        Dim notFound As Boolean = False
        Dim ok As Boolean
        Dim number As Integer
        ' Each pass rescans every sheet for one candidate name. If MRCorrelation(0) and (1) exist,
        ' passes try 0 and 1, then create MRCorrelation(2).
        While Not ok
            For i = 1 To excelData.getMasterWorkbook().Worksheets.Count
                If CType(excelData.getMasterWorkbook().Worksheets.Item(i), Worksheet).Name = "MRCorrelation" & "(" & number & ")" Then
                    notFound = True
                End If
            Next
            If notFound Then
                number += 1
                notFound = False
            Else
                Dim ws As Worksheet = excelData.getMasterWorkbook().Worksheets.Add()
                excelData.setCorrelationSheet(ws)

                excelData.getCorrelationSheet().Name = "MRCorrelation" & "(" & number & ")"
                ok = True
            End If
        End While
        ' Worksheets.Add activates the new sheet, so the current worksheet is activated again.
        excelData.getCurrentWorksheet().Activate()
    End Sub

End Class
