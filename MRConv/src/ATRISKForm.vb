' Options dialog that gathers conversion choices from its controls into a ConvertionSettings
' object and hands them, with the running spreadsheet instance, to the Crystal Ball or @RISK
' converter. Load derives the default converted-file name and extension from the active workbook
' and localizes every caption. The convert handler switches calculation to manual, closes the
' form, runs the chosen converter and then restores calculation. The public flags must be set by
' the caller before the form is shown, and FormClosed clears them along with the stored name.
Imports Microsoft.Office.Interop
Imports System.Resources

Public Class ATRISKForm

    Public AtRiskConv As Boolean
    Public CrystalBallConv As Boolean
    ''' <summary>
    ''' Full path of the active workbook without its extension, plus a localized suffix; filled on
    ''' Load and passed to the settings when renaming is ticked.
    ''' </summary>
    Private NwName As String
    ''' <summary>
    ''' Extension of the active workbook without its dot, or "xlsx" when the workbook name has no
    ''' extension.
    ''' </summary>
    Private ext As String
    ''' <summary>
    ''' The running spreadsheet program. Where the runtime has no COM, CreateObject gives its one
    ''' running instance.
    ''' </summary>
    Private Shared Function GetExcel() As Excel.Application
        ' A COMException from GetActiveObject, such as when no instance is running, is not caught
        ' here and reaches the caller.
        Try
            Return CType(Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application"), Excel.Application)
        Catch ex As NotImplementedException
            Return CType(CreateObject("Excel.Application"), Excel.Application)
        End Try
    End Function

    ''' <summary>
    ''' Shared check callers can make before opening the dialog; it shows the same message as Load
    ''' and returns False when no workbook is active.
    ''' </summary>
    Public Shared Function IsAllowed() As Boolean

        Dim xlApp As Excel.Application = GetExcel()

        If (xlApp.ActiveWorkbook Is Nothing) Then
            MsgBox(Localization.GetLS("Open any existing Workbook to use ModelRisk Conversion Tools"))
            Return False
        End If
        Return True
    End Function


    Private Sub convertBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles convertBtn.Click
        Activate()

        Dim xlApp As Excel.Application = GetExcel()
        ' The calculation mode is saved so that both the success path and the Catch block can put
        ' it back after conversion.
        Dim calcState As Excel.XlCalculation = xlApp.Calculation
        xlApp.Calculation = Excel.XlCalculation.xlCalculationManual

        Dim excelData As ExcelData = New ExcelData()
        Dim mySettings As ConvertionSettings = New ConvertionSettings()



        ' All settings are read from the controls before any Close call, because FormClosed clears
        ' NwName and ext.
        mySettings.setConvertCurrentSheet(activeSheetRadio.Checked)
        mySettings.setConvertAllWorksheets(allSheetsRadio.Checked)
        mySettings.setGenerateReport(generateReportCheck.Checked)

        If OutputReportToExcel.Checked Then
            mySettings.setloadtoSheet(NewSheet.Checked)
            mySettings.setloadtoBook(NewWorkbook.Checked)
        Else
            mySettings.setloadtoSheet(False)
            mySettings.setloadtoBook(False)
        End If

        If RenameConvertedFile.Checked Then
            mySettings.setConvertedName(NwName)
            mySettings.setConvertedExt(ext)
        Else
            ' The empty name is set for an unticked box; the extension is left at its default
            ' then.
            mySettings.setConvertedName("")
        End If

        mySettings.setReportName(reportNameTxt.Text)

        Try
            ' The Crystal Ball path runs only when at least one of the three element boxes is
            ' ticked; with none ticked, nothing is converted for that product.
            If CrystalBallConv = True And (assumCheck.Checked = True Or forecastCheck.Checked = True Or decisionVariablesCheck.Checked = True) Then
                mySettings.setSkipAssumptions(assumCheck.Checked)
                mySettings.setSkipForecasts(forecastCheck.Checked)
                mySettings.setSkipDecVariables(decisionVariablesCheck.Checked)

                Dim crystalBallUtil As CrystalBallUtil = New CrystalBallUtil(mySettings, excelData, xlApp)
                ' The dialog is closed before the long-running conversion starts, so it is not
                ' left open behind the progress window.
                Me.Close()
                crystalBallUtil.startCrystalBallConversion()

            End If

            If AtRiskConv = True Then
                Dim launcher As Launcher = New Launcher(mySettings, excelData, xlApp)
                Me.Close()
                launcher.launchAtRiskConvertion()

            End If

            If xlApp.DisplayStatusBar = False Then
                xlApp.DisplayStatusBar = True
            End If
            xlApp.Calculation = calcState

        Catch ex As Exception

            ' A progress window may already be open when the converter throws, so it is closed
            ' before the message is shown.
            If Launcher.m_bUseProgress Then ConversionProgress.CloseProgressWindow()

            xlApp.Calculation = calcState
            xlApp.ScreenUpdating = True
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub ATRISKForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Activate()

        Dim xlApp As Excel.Application = GetExcel()

        If (xlApp.ActiveWorkbook Is Nothing) Then
            MsgBox(Localization.GetLS("Open any existing Workbook to use ModelRisk Conversion Tools"))
            Exit Sub
        End If

        ' Name has no folder and FullName has the full path; both end in the same extension, so
        ' one length is cut from each.
        Dim fullName As String = xlApp.ActiveWorkbook.Name
        ' This local Integer shadows the ext field, which is reached through Me.ext below.
        Dim ext As Integer

        ' The first dot is used, so "Model.xls" (length 9, dot at index 4) gives ext = 5 and a
        ' display name of "Model" plus the suffix; a name starting with a dot or with no dot gets
        ' ext = 0.
        If fullName.IndexOf(".") > 0 Then
            ext = (fullName.Length - fullName.IndexOf("."))
        Else
            ext = 0
        End If

        NewName.Text = Mid(fullName, 1, fullName.Length - ext) + " " + Localization.GetLS("Converted")
        NwName = Mid(xlApp.ActiveWorkbook.FullName, 1, xlApp.ActiveWorkbook.FullName.Length - ext) + " " + Localization.GetLS("Converted")

        ' With FullName "C:\d\Model.xls" (length 14) and ext 4, Mid starts at 12 and yields "xls",
        ' skipping the dot; with ext 0 the start lies past the end and Mid returns "".
        Me.ext = Mid(xlApp.ActiveWorkbook.FullName, (xlApp.ActiveWorkbook.FullName.Length - ext + 2))
        If Me.ext = "" Then Me.ext = "xlsx"

        ' Setting these boxes raises their CheckedChanged handlers, which enable the dependent
        ' controls.
        generateReportCheck.Checked = True
        OutputReportToExcel.Checked = True
        NewSheet.Checked = True
        RenameConvertedFile.Checked = True

        GroupBox3.Text = Localization.GetLS("Important")
        CBLabel.Text = Localization.GetLS("Crystal Ball must be running in order to convert models to ModelRisk. Start Crystal Ball and try again")
        AtRiskLabel.Text = Localization.GetLS("It is not necessary for @RISK to be running or installed to convert models to ModelRisk")
        AtRiskGroupBox.Text = Localization.GetLS("Convert")
        activeSheetRadio.Text = Localization.GetLS("Only the active worksheet")
        allSheetsRadio.Text = Localization.GetLS("All sheets in the active workbook")
        GroupBox2.Text = Localization.GetLS("Conversion report")
        generateReportCheck.Text = Localization.GetLS("Show conversion report when finished")
        reportNameLbl.Text = Localization.GetLS("Report name:")
        reportNameTxt.Text = Localization.GetLS("Conversion report")
        OutputReportToExcel.Text = Localization.GetLS("Output the conversion report to Excel")
        NewSheet.Text = Localization.GetLS("New sheet")
        NewWorkbook.Text = Localization.GetLS("New workbook")
        GroupBox1.Text = Localization.GetLS("Rename file")
        RenameConvertedFile.Text = Localization.GetLS("Rename the converted file")
        RenameLabel.Text = Localization.GetLS("New name:")
        Button1.Text = Localization.GetLS("Help")
        convertBtn.Text = Localization.GetLS("Convert")
        cancelBtn.Text = Localization.GetLS("Cancel")
        CBGroupBox.Text = Localization.GetLS("Model elements to convert")
        assumCheck.Text = Localization.GetLS("Convert assumptions")
        decisionVariablesCheck.Text = Localization.GetLS("Convert decision variables")
        forecastCheck.Text = Localization.GetLS("Convert forecasts")

    End Sub

    Private Sub cancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelBtn.Click
        Me.Close()
    End Sub

    Private Sub generateReportCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles generateReportCheck.CheckedChanged

    End Sub


    Private Sub cancelBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancelBtn.MouseHover
        cancelBtn.BackgroundImage = My.Resources.ButtonBackHover
    End Sub

    Private Sub cancelBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancelBtn.MouseLeave
        cancelBtn.BackgroundImage = My.Resources.ButtonBack
    End Sub

    Private Sub convertBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles convertBtn.MouseHover
        convertBtn.BackgroundImage = My.Resources.ButtonBackHover
    End Sub

    Private Sub convertBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles convertBtn.MouseLeave
        convertBtn.BackgroundImage = My.Resources.ButtonBack
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Activate()

        Try
            Dim xlApp As Excel.Application = GetExcel()

            If AtRiskConv = True Then
                ' The help page is opened by running a macro in the spreadsheet program, with a
                ' path chosen by the active converter type.
                xlApp.Run("LantarioMRHelpLaunch", "Help_on_ModelRisk\AtRISK_model_converter.htm")
            Else
                xlApp.Run("LantarioMRHelpLaunch", "Help_on_ModelRisk\Crystal_Ball_model_converter.htm")
            End If
        Catch ex As Exception

            ' Any failure of the macro call gives this same fixed message, whatever its cause.
            MsgBox("Error: File not found")

        End Try
    End Sub

    Private Sub Button1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.MouseHover
        Button1.BackgroundImage = My.Resources.ButtonBackHover
    End Sub

    Private Sub Button1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.MouseLeave
        Button1.BackgroundImage = My.Resources.ButtonBack
    End Sub

    Private Sub OutputReportToExcel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutputReportToExcel.CheckedChanged

        ' The sheet and workbook choices only matter when the report goes to the spreadsheet; the
        ' convert handler ignores them otherwise.
        If OutputReportToExcel.Checked Then
            NewSheet.Enabled = True
            NewWorkbook.Enabled = True
        Else
            NewSheet.Enabled = False
            NewWorkbook.Enabled = False
        End If

    End Sub

    Private Sub RenameConvertedFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenameConvertedFile.CheckedChanged

        ' Only the label and text box are toggled; the convert handler decides from the box
        ' whether NwName is used.
        If RenameConvertedFile.Checked Then
            NewName.Enabled = True
            RenameLabel.Enabled = True
        Else
            NewName.Enabled = False
            RenameLabel.Enabled = False
        End If

    End Sub

    Private Sub ATRISKForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        ' Clearing the flags makes a reused instance of this form run no converter unless the
        ' caller sets a flag again.
        AtRiskConv = False
        CrystalBallConv = False

        NwName = Nothing
        ext = Nothing
    End Sub

    'Gets the HWND of the main progress bar window so as to be able to close it properly
#Region "WndProc"
    Protected Overrides Sub WndProc(ByRef recWinMessage As System.Windows.Forms.Message)
        ' The handle of any message with this custom id is stored for ConversionProgress; every
        ' message, this one included, still goes on to the base handler.
        If recWinMessage.Msg = 2024 Then
            ConversionProgress.m_ProgressWnd = recWinMessage.HWnd
        End If

        MyBase.WndProc(recWinMessage)
    End Sub
#End Region

End Class
