' Converts the formulas of an Excel workbook and reports the result. launchAtRiskConvertion points
' the shared ExcelData at the active workbook, creates the correlation sheet and records duplicate
' workbook names. For the active sheet or for each worksheet, it then passes the used range to
' launchSheetConvertion and calls createMRCopulas. launchSheetConvertion hands each formula cell
' to AtRiskUtil, writes back what it returns and adds a ReportItem to the shared reportModel.
' Afterwards empty correlation sheets are deleted, the report is shown or copied into a sheet or
' workbook, and the workbook can be saved under a new name.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Linq

Public Class Launcher

    Private settings As ConvertionSettings
    Private m_excelData As ExcelData
    Private toBeConvertedSheets As Collection
    Private xlApp As Application
    Private xlBook As Workbook
    Private xlSheet As Worksheet
    Private convcell As Integer
    Private m_util As Util
    Private m_atRiskUtil As AtRiskUtil
    ''' <summary>
    ''' Shared, and replaced by a new ReportModel in every constructor call, so each new Launcher
    ''' starts with an empty report.
    ''' </summary>
    Public Shared reportModel As ReportModel
    Public Shared Locale As Localization
    Private m_stringMap As StringMap
    ''' <summary>
    ''' Unlike m_stringMap, which is recreated for every processing pass, this map lives for the
    ''' whole run and goes to every processCell call across all sheets.
    ''' </summary>
    Private correlationMap As StringMap
    Private Shared shNameObserved As String

    Public Shared m_bUseProgress As Boolean = False

    ''' <summary>
    ''' Settings and excelData are shared with Util and AtRiskUtil, so values set on excelData later
    ''' are seen by both. If creating AtRiskUtil throws, a localized message box is shown.
    ''' </summary>
    Public Sub New(ByRef settings As ConvertionSettings, ByRef excelData As ExcelData, ByVal app As Application)
        MyClass.settings = settings
        m_util = New Util(settings)
        m_excelData = excelData
        reportModel = New ReportModel
        m_stringMap = New StringMap
        correlationMap = New StringMap
        Try
            xlApp = app
            m_atRiskUtil = New AtRiskUtil(settings, excelData, xlApp)
        Catch ex As Exception
            MsgBox(Localization.GetLS("Error loading Excel"), MsgBoxStyle.Exclamation)
            Stop
        End Try
    End Sub

    ''' <summary>
    ''' Converts the formula cells of activeRange in place and adds one report item per processing
    ''' pass. The range's cell total and each cell's position feed the progress window, and the
    ''' status bar ends with the number of formulas written back.
    ''' </summary>
    Public Sub launchSheetConvertion(ByVal activeRange As Range)
        Dim xlCell As Range
        Dim newformula As String
        Dim tmpsm As New StringMap
        Dim matchfound As Boolean
        Dim rItem As ReportItem
        Dim closeAfterSave As Boolean
        Dim currentline As Integer
        Dim formulaCounter As Integer

        currentline = 0
        formulaCounter = 0
        closeAfterSave = False

        Dim comment As Object
        comment = Nothing

        Dim aAllRows As Long
        aAllRows = 10000
        Dim aAllColumns As Long
        aAllColumns = 10000
        Dim aCellsCount As Long = aAllRows * aAllColumns
        Try
            'get actual cell count
            aAllRows = activeRange.Rows.Count
            aAllColumns = activeRange.Columns.Count
            aCellsCount = aAllRows * aAllColumns
        Catch ex As Exception

        End Try

        If m_bUseProgress Then
            'For progress - cell total
            ConversionProgress.SetCellsCount(aCellsCount)
        End If

        Dim aCell As Range
        Dim aFirstColIndex As Long
        Dim aFirstRowIndex As Long

        Dim aCellIndex As Long
        Dim aIterIndex As Long
        Dim aCellCheck As Boolean

        ' The origin is taken before activeRange is narrowed to formula cells below, so positions
        ' stay relative to the whole range.
        aCell = activeRange.Cells.Item(1, 1)
        aFirstColIndex = aCell.Column
        aFirstRowIndex = aCell.Row
        aCellIndex = 0
        aIterIndex = 0
        aCellCheck = False

        Try
            ' From here on only cells holding formulas are visited; a range with none throws, and
            ' then no cell is converted.
            activeRange = activeRange.SpecialCells(XlCellType.xlCellTypeFormulas)
        Catch ex As Exception
            'Happens when there are no cells with formulas in activeRange
            aCellCheck = True
        End Try

        If aCellCheck = False Then
            For Each xlCell In activeRange

                If xlCell.HasFormula Then
                    If m_bUseProgress = True Then
                        'This if for progress
                        aCellIndex = (xlCell.Row - aFirstRowIndex) * aAllColumns + (xlCell.Column - aFirstColIndex) + 1

                        If aCellIndex > aCellsCount Then
                            aCellIndex = aCellsCount
                        End If

                        ConversionProgress.SetCellIndex(aCellIndex)
                    End If
                Else
                    ' Cells without a formula are only counted, and progress is sent for them on
                    ' every 100000th one, the first included because the count starts at 0.
                    If aIterIndex Mod 100000 = 0 Then
                        If m_bUseProgress = True Then
                            'This if for progress
                            aCellIndex = (xlCell.Row - aFirstRowIndex) * aAllColumns + (xlCell.Column - aFirstColIndex) + 1

                            If aCellIndex > aCellsCount Then
                                aCellIndex = aCellsCount
                            End If

                            ConversionProgress.SetCellIndex(aCellIndex)
                        End If
                    End If

                    aIterIndex = aIterIndex + 1
                    Continue For
                End If

                ' A cell can go through several passes: each pass converts once and adds a report
                ' item, and the loop repeats only while matchfound is True after processCell and
                ' the cell still has content to convert.
                Do While m_atRiskUtil.hasAtRiskContent(xlCell)
                    matchfound = False
                    ' Fresh for each pass. processCell works on these seeded keys; notProcessed
                    ' still reading "true" afterwards marks the pass as not converted, and an
                    ' optional comment key supplies the report text.
                    m_stringMap = New StringMap
                    rItem = New ReportItem

                    m_stringMap.addElement("newFormula", "")
                    m_stringMap.addElement("originalFormula", xlCell.Formula.ToString)
                    m_stringMap.addElement("notProcessed", "true")
                    formulaCounter = formulaCounter + 1

                    newformula = m_atRiskUtil.processCell(xlCell, m_stringMap, correlationMap, tmpsm, closeAfterSave, matchfound)

                    rItem.oldformula = ""
                    rItem.newformula = newformula
                    rItem.worksheet = xlCell.Worksheet.Name
                    rItem.cell = xlCell.AddressLocal()
                    ' An item already reported for the same sheet and cell is replaced, its old
                    ' formula kept and currentline lowered by one, so the report shows the first
                    ' original formula next to the latest result.
                    For Each ritemnew As ReportItem In reportModel.getDataSource
                        If ritemnew.worksheet = rItem.worksheet And ritemnew.cell = rItem.cell Then
                            rItem.oldformula = ritemnew.oldformula
                            reportModel.getDataSource.Remove(ritemnew)
                            currentline = currentline - 1
                            Exit For
                        End If
                    Next
                    If rItem.oldformula = "" Then
                        rItem.oldformula = m_stringMap.findElement("originalFormula").ToString
                    End If
                    If m_stringMap.findElement("notProcessed").ToString = "true" Then
                        rItem.converted = False
                    Else
                        rItem.converted = True
                    End If

                    ' Merged cells get the result in their top-left cell; a single cell gets it as
                    ' Formula, or as FormulaArray when closeAfterSave is True after processCell.
                    If rItem.converted Then
                        Try
                            If xlCell.MergeArea.Cells.Count > 1 Then
                                If Not closeAfterSave Then
                                    xlCell.MergeArea.Cells(1, 1) = newformula
                                Else
                                    xlCell.MergeArea.Cells(1, 1) = newformula
                                End If
                            Else
                                If Not closeAfterSave Then
                                    xlCell.Formula = newformula
                                Else
                                    xlCell.FormulaArray = newformula
                                End If
                            End If
                            currentline = currentline + 1
                            comment = m_stringMap.findElement("comment")
                            If Not IsNothing(comment) Then rItem.comment = comment.ToString
                        Catch ex As Exception
                            rItem.comment = Localization.GetLS("Unknown error converting this formula")
                        End Try
                    Else
                        comment = m_stringMap.findElement("comment")
                        If IsNothing(comment) Then
                            rItem.comment = Localization.GetLS("Could not convert formula")
                        Else
                            rItem.comment = comment.ToString
                        End If
                    End If
                    reportModel.addItem(rItem)

                    If Not matchfound Then Exit Do
                Loop
            Next
        End If

        xlApp.DisplayStatusBar = True
        xlApp.StatusBar = Localization.GetLS("Number of converted cells:") + currentline.ToString()
    End Sub

    ''' <summary>
    ''' Runs a whole conversion on the active workbook as the settings choose, then handles the
    ''' report and saving. Screen updating is off and the window minimized during the run; both are
    ''' restored near the end.
    ''' </summary>
    Public Sub launchAtRiskConvertion()

        m_bUseProgress = False

        convcell = 0
        Dim convWorkbook As Workbook = xlApp.ActiveWorkbook
        xlApp.DisplayStatusBar = False
        xlApp.ScreenUpdating = False
        Dim importCounter As Integer
        Dim ws As Worksheet
        Dim myRange As Range
        Dim oldWindowState As XlWindowState
        oldWindowState = xlApp.ActiveWindow.WindowState
        xlApp.ActiveWindow.WindowState = XlWindowState.xlMinimized
        Dim currentWs As Integer
        currentWs = 1
        ' The current-sheet and all-sheets options are checked separately, so with both set the
        ' active sheet is converted here and again in the loop below.
        If settings.getConvertCurrentSheet() Then
            ' Run gets the sheet count and Excel's window handle, and its result decides whether
            ' progress is reported.
            m_bUseProgress = ConversionProgress.Run(1, xlApp.Hwnd)

            xlSheet = CType(convWorkbook.ActiveSheet, Worksheet)
            If xlSheet Is Nothing Then
                MsgBox(Localization.GetLS("There is no active worksheet that can be converted. Open the file to be converted first and then try again"), MsgBoxStyle.Information)
                Stop
            Else
                m_excelData.setMasterWorkbook(convWorkbook)
                m_excelData.setCurrentWorksheet(CType(convWorkbook.ActiveSheet, Worksheet))
                ' ExcelData must already name the master workbook and current sheet, since
                ' createCorrelationSheet receives it and VerifyNamedRanges reads the master
                ' workbook.
                m_util.createCorrelationSheet(m_excelData)
                myRange = m_excelData.getCurrentWorksheet.UsedRange
                VerifyNamedRanges()
                If m_bUseProgress Then
                    ConversionProgress.SetWorksheetsCount(1)
                    ConversionProgress.SetWorksheetIndex(currentWs)
                End If
                launchSheetConvertion(myRange)
                m_atRiskUtil.createMRCopulas()
            End If
        End If
        If settings.getConvertAllWorksheets() Then
            m_bUseProgress = ConversionProgress.Run(convWorkbook.Worksheets.Count, xlApp.Hwnd)

            m_excelData.setMasterWorkbook(convWorkbook)
            m_excelData.setCurrentWorksheet(CType(convWorkbook.ActiveSheet, Worksheet))
            m_util.createCorrelationSheet(m_excelData)

            VerifyNamedRanges()
            If m_bUseProgress Then
                ConversionProgress.SetWorksheetsCount(convWorkbook.Worksheets.Count)
            End If

            For Each ws In convWorkbook.Worksheets
                Launcher.shNameObserved = ws.Name
                ws.Activate()
                m_excelData.setCurrentWorksheet(ws)
                myRange = ws.UsedRange
                If m_bUseProgress Then
                    ConversionProgress.SetWorksheetIndex(currentWs)
                End If
                launchSheetConvertion(myRange)
                m_atRiskUtil.createMRCopulas()
                currentWs += 1
            Next ws
        End If
        If m_bUseProgress Then
            ConversionProgress.CloseProgressWindow()
        End If
        xlApp.ActiveWindow.WindowState = oldWindowState
        For Each ws In convWorkbook.Worksheets
            ' Sheets whose name contains MRCorrelation and whose A1 and B1 are both empty are
            ' deleted, with alerts off so Excel asks for no confirmation.
            If InStr(ws.Name, "MRCorrelation") > 0 And (ws.Range("A1").Value Is Nothing And ws.Range("B1").Value Is Nothing) Then
                xlApp.DisplayAlerts = False
                ws.Delete()
                xlApp.DisplayAlerts = True
            End If
        Next
        ' The report, the report table and saving under a new name all happen only when the report
        ' holds at least one item.
        If Launcher.reportModel.getDataSource.Count > 0 Then
            If settings.getGenerateReport() Then
                Dim report As New reportForm(reportModel)
                report.Show()
                report.TopMost = True
                If Launcher.reportModel.reportListWrongNames.getSize > 0 Then
                    Dim reportAdvanced As New ReportAdvancedForm(reportModel, report.Bottom)
                    reportAdvanced.Show()
                End If
            End If
            importCounter = 0
            If settings.getloadtoSheet() Then
                ws = CType(convWorkbook.Worksheets.Add, Worksheet)
                For Each xlws As Worksheet In convWorkbook.Worksheets
                    ' Counts sheets already starting with the localized report title; with sheets
                    ' titled report and report (2) the count is 2, (2) is taken, so the new sheet
                    ' becomes report (3).
                    If xlws.Name Like Localization.GetLS("Conversion report") & "*" Then importCounter += 1
                Next
                If importCounter > 0 Then
                    ' A number still in use, after an earlier report sheet was deleted, is skipped.
                    While convWorkbook.Worksheets.Cast(Of Worksheet).Any(Function(sh) sh.Name = Localization.GetLS("Conversion report") & " (" & importCounter.ToString & ")")
                        importCounter += 1
                    End While
                    ws.Name = Localization.GetLS("Conversion report") & " (" & importCounter.ToString & ")"
                Else
                    ws.Name = Localization.GetLS("Conversion report")
                End If
            End If
            If settings.getloadtoBook Then
                Dim reportWorkbook As Workbook = xlApp.Workbooks.Add
                Dim appendix As String = ""
                importCounter = 0
                ' The counter rises until no .xlsx file with that name exists; the first name
                ' tried has an empty appendix, then (1), (2) and so on.
                While IO.File.Exists(Localization.GetLS("Conversion report") & " " & appendix & ".xlsx")
                    importCounter += 1
                    appendix = "(" & importCounter.ToString & ")"
                End While
                reportWorkbook.SaveAs(Localization.GetLS("Conversion report") & " " & appendix)
                ' With both report options set, ws now points at the new workbook's sheet, so the
                ' table below is written only there and the sheet added to the converted workbook
                ' stays empty.
                ws = CType(reportWorkbook.ActiveSheet, Worksheet)
            End If
            If settings.getloadtoSheet() Or settings.getloadtoBook Then
                With ws.Range("A1:E1")
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                End With
                ws.Range("A1").Value = Localization.GetLS("Worksheet name")
                ws.Range("B1").Value = Localization.GetLS("Cell location")
                ws.Range("C1").Value = Localization.GetLS("Original")
                ws.Range("D1").Value = Localization.GetLS("Converted")
                ws.Range("E1").Value = Localization.GetLS("Convertion comments")

                ws.Range("A1").ShrinkToFit = True
                ' Row r holds report item r-2, below the header row. Mid from position 2 drops the
                ' first character, for a formula its leading =, so the cells show formula text.
                For importCounter = 2 To Launcher.reportModel.getDataSource.Count + 1
                    ws.Range("A" & importCounter.ToString).Value = Launcher.reportModel.getDataSource.Item(importCounter - 2).worksheet
                    ws.Range("B" & importCounter.ToString).Value = Launcher.reportModel.getDataSource.Item(importCounter - 2).cell
                    ws.Range("C" & importCounter.ToString).Value = Mid(Launcher.reportModel.getDataSource.Item(importCounter - 2).oldformula, 2)
                    ws.Range("D" & importCounter.ToString).Value = Mid(Launcher.reportModel.getDataSource.Item(importCounter - 2).newformula, 2)
                    ws.Range("E" & importCounter.ToString).Value = Launcher.reportModel.getDataSource.Item(importCounter - 2).comment
                Next importCounter
                ws.Range("A:E").EntireColumn.AutoFit()
            End If
            ' An empty converted name skips saving; otherwise alerts are off so an existing file
            ' is overwritten without a prompt, and they come back on whether SaveAs succeeds or
            ' fails.
            If Not settings.getConvertedName() = "" Then
                Try
                    xlApp.DisplayAlerts = False
                    convWorkbook.SaveAs(settings.getConvertedName() & "." & settings.getConvertedExt())
                    xlApp.DisplayAlerts = True
                Catch ex As Exception
                    xlApp.DisplayAlerts = True
                    MsgBox(ex.Message)
                End Try
            End If
        End If
        xlApp.ScreenUpdating = True
    End Sub


    ''' <summary>
    ''' Adds each name of the master workbook seen for the second or later time to the report's
    ''' duplicate-name list. A name whose Name property throws is skipped.
    ''' </summary>
    Public Sub VerifyNamedRanges()

        Dim currentWb As Workbook
        currentWb = m_excelData.getMasterWorkbook()
        Dim currentName As String
        currentName = ""
        Dim namesMap As StringMap
        namesMap = New StringMap

        For Each xlName As Name In currentWb.Names
            Try
                currentName = xlName.Name
            Catch ex As Exception
                Continue For
            End Try

            If namesMap.contains(currentName) Then
                reportModel.reportListDuplicateNames.addElement(currentName, currentName)
            End If
            namesMap.addElement(currentName, currentName)
        Next

    End Sub
End Class
