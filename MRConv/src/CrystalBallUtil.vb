' Converts the active workbook's simulation model and then reports each converted cell. The run
' first checks that the add-in is connected. It then runs a short add-in simulation, converts the
' functions and parses the report before writing the collected rows to forms, a new worksheet
' and/or a new workbook. The fields are shared state: excelData holds the input workbook and the
' report sheet name, reportModel gathers the report rows, and convcount feeds the final status-bar
' count. The constructor must succeed first, because every other method depends on xlApp.
Imports System.IO
Imports System.Linq

Partial Public Class CrystalBallUtil

    Private excelData As ExcelData
    Private convertionSettings As ConvertionSettings
    Private xlApp As Microsoft.Office.Interop.Excel.Application
    Private reportModel As ReportModel
    ''' <summary>
    ''' Read once from Excel's regional settings, so it matches the separator the user's Excel
    ''' expects in formulas.
    ''' </summary>
    Private listSeparator As String
    ''' <summary>
    ''' Starts at zero for each instance and is shown in the status bar when the conversion ends.
    ''' </summary>
    Private convcount As Integer
    Private arguments As String

    Public Sub New(ByVal settings As ConvertionSettings, ByVal exclData As ExcelData, ByVal app As Microsoft.Office.Interop.Excel.Application)
        convertionSettings = settings
        excelData = exclData
        reportModel = New ReportModel()

        Try
            xlApp = app
            listSeparator = xlApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlListSeparator).ToString
            convcount = 0
        Catch ex As Exception
            MsgBox(GetLS("Error loading Excel"), MsgBoxStyle.Exclamation)
            Stop
        End Try
    End Sub

    ''' <summary>
    ''' Scans the COM add-ins and returns True for the first one whose description starts with the
    ''' twelve characters "Crystal Ball" and that is connected; And evaluates both tests.
    ''' </summary>
    Public Function isCBRunning() As Boolean
        For Each addinCurrent As Microsoft.Office.Core.COMAddIn In xlApp.COMAddIns
            If Left(addinCurrent.Description, 12) = "Crystal Ball" And CBool(addinCurrent.Connect) = True Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub startCrystalBallConversion()
        'Report Sheet name and data store
        excelData.setConversionReportName("tmpCBReport")
        ' Runs before display settings change, so an early exit leaves Excel's display as it was.
        If isCBRunning() = False Then
            MsgBox(GetLS("Crystal Ball must be running in order to convert models to ModelRisk. Start Crystal Ball and try again"), MsgBoxStyle.Information)
            Exit Sub
        End If
        xlApp.DisplayStatusBar = False
        xlApp.ScreenUpdating = False


        'get original workbook
        excelData.setInputWorkbook(xlApp.ActiveWorkbook)
        Dim wsResult As Microsoft.Office.Interop.Excel.Worksheet
        Dim newbook As Microsoft.Office.Interop.Excel.Workbook

        ' The window state is saved here and restored after the report sheet is removed.
        Dim winState As Microsoft.Office.Interop.Excel.XlWindowState = xlApp.ActiveWindow.WindowState
        xlApp.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized


        'prepare error report
        prepareReport()
        'convert model
        convertAllCBFunctions()
        'parse
        If parsereport() = True Then
            removeUnusedCorrelationSheets()
        End If

        Dim counter As Integer
        ' The temporary report sheet is removed whether or not parsing succeeded.
        removeReportSheet()

        xlApp.ActiveWindow.WindowState = winState

        newbook = excelData.getInputWorkbook

        ' With no report rows, the forms, output sheets, add-in reset and save are all skipped,
        ' but the status bar is still restored.
        If reportModel.getDataSource().Count > 0 Then
            If convertionSettings.getGenerateReport = True Then
                Dim reportEd As New reportForm(reportModel)
                reportEd.Show()
                If reportModel.reportListWrongNames.getSize() > 0 Then
                    Dim repAdv As New ReportAdvancedForm(reportModel, reportEd.Bottom)
                    repAdv.Show()
                End If
            End If


            counter = 0

            If convertionSettings.getloadtoSheet() = True Then
                wsResult = newbook.Worksheets.Add()
                For Each ws As Microsoft.Office.Interop.Excel.Worksheet In newbook.Worksheets
                    If ws.Name Like GetLS("Conversion report") & "*" Then counter += 1
                Next
                ' For example, with "Conversion report" and "Conversion report (1)" present,
                ' counter reaches 2, and the new sheet gets "(2)" unless that name is taken.
                ' Sheets with the default name Excel gives the new sheet are not counted.
                If counter > 0 Then
                    ' A number still in use, after an earlier report sheet was deleted, is skipped.
                    While newbook.Worksheets.Cast(Of Microsoft.Office.Interop.Excel.Worksheet).Any(Function(sh) sh.Name = GetLS("Conversion report") & " (" & counter.ToString & ")")
                        counter += 1
                    End While
                    wsResult.Name = GetLS("Conversion report") & " (" & counter.ToString & ")"
                Else
                    wsResult.Name = GetLS("Conversion report")
                End If
            End If

            If convertionSettings.getloadtoBook() = True Then

                Dim newBookCR As Microsoft.Office.Interop.Excel.Workbook
                newBookCR = xlApp.Workbooks.Add
                Dim filename As String
                filename = ""
                counter = 0
                ' The first candidate has an empty suffix, leaving a trailing space before
                ' ".xlsx", and each clash tries the next number: " (1)", " (2)", and so on.
                While File.Exists(GetLS("Conversion report") & " " & filename & ".xlsx") = True
                    counter += 1
                    filename = "(" & counter.ToString() & ")"
                End While
                newBookCR.SaveAs(GetLS("Conversion report") & " " & filename)
                wsResult = newBookCR.ActiveSheet()
            End If

            ' When both options are on, wsResult refers to the new workbook's sheet, because that
            ' branch assigns it last.
            If convertionSettings.getloadtoSheet() Or convertionSettings.getloadtoBook Then
                With wsResult.Range("A1:E1") 'header
                    .Font.Bold = True
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End With
                With wsResult.Range("A1")
                    .Value = GetLS("Worksheet name")
                End With
                With wsResult.Range("B1")
                    .Value = GetLS("Cell location")
                End With
                With wsResult.Range("C1")
                    .Value = GetLS("Original")
                End With
                With wsResult.Range("D1")
                    .Value = GetLS("Converted")
                End With
                With wsResult.Range("E1")
                    .Value = GetLS("Convertion comments")
                End With
                wsResult.Range("A1").ShrinkToFit = True

                ' Report entry k (zero-based) goes to row k + 2, below the header. For example,
                ' three entries fill rows 2 to 4.
                For i As Integer = 2 To reportModel.getDataSource().Count + 1
                    With wsResult.Range("A" & i.ToString())
                        .Value = reportModel.getDataSource(i - 2).worksheet
                    End With
                    With wsResult.Range("B" & i.ToString())
                        .Value = reportModel.getDataSource(i - 2).cell
                    End With
                    With wsResult.Range("C" & i.ToString())
                        .Value = Mid(reportModel.getDataSource(i - 2).oldformula, 1)
                    End With
                    With wsResult.Range("D" & i.ToString())
                        ' For converted entries, Mid from position 2 drops the first character of
                        ' the new formula, so "=A1" is written as "A1". Mid from position 1 keeps
                        ' the whole string.
                        If reportModel.getDataSource(i - 2).converted = True Then
                            .Value = Mid(reportModel.getDataSource(i - 2).newformula, 2)
                        Else
                            .Value = Mid(reportModel.getDataSource(i - 2).newformula, 1)
                        End If
                    End With
                    With wsResult.Range("E" & i.ToString())
                        .Value = reportModel.getDataSource(i - 2).comment
                    End With
                Next
                With wsResult.Range("A:E")
                    .EntireColumn.AutoFit
                End With

            End If

            ' Resets the add-in again after the report is written, matching the reset done before
            ' the short simulation.
            xlApp.Run("'CBDevKit.xla'!cb.ResetND")

            ' Saves only when a converted name is set. The file name is the name and the extension
            ' joined by a dot.
            If convertionSettings.getConvertedName() <> "" Then
                Try
                    ' With alerts off, no overwrite prompt appears. Alerts are turned back on both
                    ' after success and in the error path.
                    xlApp.DisplayAlerts = False
                    newbook.SaveAs(convertionSettings.getConvertedName() & "." & convertionSettings.getConvertedExt())
                    xlApp.DisplayAlerts = True
                Catch ex As Exception
                    xlApp.DisplayAlerts = True
                    MsgBox(ex.Message)
                End Try

            End If
        End If

        xlApp.DisplayStatusBar = True
        xlApp.StatusBar = GetLS("Number of converted cells:") & convcount.ToString
        xlApp.ScreenUpdating = True

    End Sub

    ''' <summary>
    ''' The input workbook is activated first so the add-in macros that follow act on it.
    ''' </summary>
    Public Sub prepareReport()

        excelData.getInputWorkbook.Activate()
        runSmallSimulation()
        prepareReportSettings()
    End Sub

    ''' <summary>
    ''' Resets the add-in, runs a short simulation and then calls CheckData, in that order, so the
    ''' check works on fresh results.
    ''' </summary>
    Public Sub runSmallSimulation()
        xlApp.Run("'CBDevKit.xla'!cb.ResetND")
        xlApp.Run("'CBDevKit.xla'!cb.Simulation", 2, , True)
        xlApp.Run("'CBDevKit.xla'!cb.CheckData")
    End Sub


End Class
