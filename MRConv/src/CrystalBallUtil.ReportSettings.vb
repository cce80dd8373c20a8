' Sets report options in the CBDevKit.xla add-in by calling its cb.CreateRptND macro through
' Excel's Application.Run, once per option code with a value. It then calls the macro with code 1
' alone and stores the active sheet and workbook in excelData. xlApp and excelData are members of
' the partial class that prepareReportSettings uses directly.
Imports Xl = Microsoft.Office.Interop.Excel

Partial Public Class CrystalBallUtil
    Public Sub prepareReportSettings()
        ' Each call passes an option code as the first argument and its value as the second; the
        ' macro path string is repeated on every line.
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 2, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 3, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 4, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 5, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 6, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 7, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 10, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 11, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 12, 1)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 14, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 16, True)
        ' Codes 17 and 35 are each sent several times, told apart by a third argument that runs 1
        ' through 8 across the two codes.
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 17, False, 1)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 17, False, 2)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 17, False, 3)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 35, False, 4)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 35, False, 5)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 35, True, 6)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 35, True, 7)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 35, True, 8)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 19, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 20, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 21, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 22, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 23, True)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 24, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 25, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 26, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 27, False)
        ' This option's value is a string taken from excelData rather than a Boolean or number.
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 33, excelData.getConversionReportName())
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 34, True)
        ' The list holds the same numbers 1 to 8 used as third arguments above.
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 36, "6,7,8,1,2,3,4,5")
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 37, False)
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 38, False)
        ' Code 1 with no value is sent last, after every option above.
        xlApp.Run("'CBDevKit.xla'!cb.CreateRptND", 1)

        ' The sheet and workbook that are active once the macro returns are stored, so these lines
        ' must follow the final call.
        excelData.setConversionReportSheet(xlApp.ActiveSheet)
        excelData.setConversionReportWorkbook(xlApp.ActiveWorkbook)

    End Sub
End Class
