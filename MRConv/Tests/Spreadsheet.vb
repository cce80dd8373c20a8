Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Plays the spreadsheet program for the tests: workbook files written from lines, the running
''' instance, and the windows the converter leaves open.
''' </summary>
Public Module Spreadsheet

    Public ReadOnly App As Excel.Application = New Excel.ApplicationClass()

    ''' <summary>
    ''' A fresh folder as the current directory, with no workbook open in the spreadsheet program.
    ''' </summary>
    Public Function NewFolder() As String
        For Each wb As Excel.Workbook In App.Workbooks
            wb.Close(False)
        Next
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Directory.SetCurrentDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes the workbook file BOOK.xlsx in a fresh folder and opens it.
    ''' </summary>
    Public Function OpenBook(ByVal ParamArray lines() As String) As Excel.Workbook
        Dim file As String = Path.Combine(NewFolder(), "BOOK.xlsx")
        IO.File.WriteAllLines(file, lines)
        Return App.Workbooks.Open(file)
    End Function

    Public Function Sheet(ByVal wb As Excel.Workbook, ByVal name As String) As Excel.Worksheet
        Return CType(wb.Worksheets(name), Excel.Worksheet)
    End Function

    Public Function Formula(ByVal wb As Excel.Workbook, ByVal sheetName As String, ByVal cell As String) As String
        Return Sheet(wb, sheetName).Range(cell).Formula.ToString
    End Function

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Runs action, closing each message box that it shows, and returns how many it showed.
    ''' </summary>
    Public Function MessageBoxesShownBy(ByVal action As Action) As Integer
        Dim shown As Integer = 0
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       shown += 1
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return shown
    End Function

    Public Sub CloseForms()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
    End Sub

End Module
