' Holds the Excel objects and names that one conversion run shares between classes: the workbook
' being converted, the sheet being converted now, the correlation sheet, the input workbook, and
' the conversion report's name, sheet and workbook. Each field has a plain setter and getter with
' no checks, so a getter returns Nothing until its setter has been called.
Option Strict On
Imports Microsoft.Office.Interop.Excel
Public Class ExcelData
    ''' <summary>
    ''' Launcher sets this to the active workbook before the correlation sheet is created, and
    ''' VerifyNamedRanges reads its names.
    ''' </summary>
    Private masterWorkbook As Workbook
    ''' <summary>
    ''' Launcher moves this to each worksheet in turn just before that sheet's used range is
    ''' converted.
    ''' </summary>
    Private currentWorksheet As Worksheet
    Private correlationWorksheet As Worksheet
    Private titleColumn As String
    Private inputWorkbook As Workbook
    Private conversionReportName As String
    Private conversionReportSheet As Worksheet
    Private conversionReportWorkbook As Workbook

    Public Sub setMasterWorkbook(wb As Workbook)
        masterWorkbook = wb
    End Sub

    Public Function getMasterWorkbook() As Workbook
        getMasterWorkbook = masterWorkbook
    End Function

    Public Sub setCurrentWorksheet(ws As Worksheet)
        currentWorksheet = ws
    End Sub

    Public Function getCurrentWorksheet() As Worksheet
        getCurrentWorksheet = currentWorksheet
    End Function

    Public Function getCorrelationSheet() As Worksheet
        getCorrelationSheet = correlationWorksheet
    End Function

    Public Sub setCorrelationSheet(ws As Worksheet)
        correlationWorksheet = ws
    End Sub

    Public Sub setTitleColumn(column As String)
        titleColumn = column
    End Sub

    Public Function getTitleColumn() As String
        getTitleColumn = titleColumn
    End Function

    Public Sub setConversionReportName(name As String)
        conversionReportName = name
    End Sub

    Public Function getConversionReportName() As String
        getConversionReportName = conversionReportName
    End Function

    Public Sub setConversionReportSheet(sh As Worksheet)
        conversionReportSheet = sh
    End Sub

    Public Function getConversionReportSheet() As Worksheet
        getConversionReportSheet = conversionReportSheet
    End Function

    Public Sub setConversionReportWorkbook(wb As Workbook)
        conversionReportWorkbook = wb
    End Sub

    Public Function getConversionReportWorkbook() As Workbook
        getConversionReportWorkbook = conversionReportWorkbook
    End Function

    Public Sub setInputWorkbook(wb As Workbook)
        inputWorkbook = wb
    End Sub

    Public Function getInputWorkbook() As Workbook
        getInputWorkbook = inputWorkbook
    End Function
End Class
