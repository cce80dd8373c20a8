Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Plays the spreadsheet program with the converter add-in loaded:
''' Host.exe atrisk|crystalball [WORKBOOK] [--crystal-ball] [--no-help]
''' It opens the workbook file in the spreadsheet stand-in, loads the Crystal Ball stand-in when
''' asked, registers the help macro unless told not to, opens the converter and runs until its
''' last window closes, then prints the status bar and the workbooks still open.
''' </summary>
Module Host

    Sub Main(ByVal args() As String)
        If args.Length = 0 OrElse (args(0) <> "atrisk" And args(0) <> "crystalball") Then
            Console.Error.WriteLine("usage: Host.exe atrisk|crystalball [WORKBOOK] [--crystal-ball] [--no-help]")
            Environment.Exit(2)
        End If

        Dim app As New Excel.ApplicationClass()
        For Each arg As String In args.Skip(1)
            If arg = "--crystal-ball" Then
                CrystalBall.AddIn.Load(app)
            ElseIf arg <> "--no-help" Then
                app.Workbooks.Open(arg)
            End If
        Next
        If Not args.Contains("--no-help") Then
            Excel.ApplicationClass.RegisterMacro("LantarioMRHelpLaunch",
                Function(page) MsgBox("Help page asked for: " & page(0).ToString, MsgBoxStyle.Information))
        End If

        MRConv.ConverterStart.Open(args(0) = "crystalball")

        Dim idle As New Timer With {.Interval = 200}
        AddHandler idle.Tick, Sub() If Application.OpenForms.Count = 0 Then Application.ExitThread()
        idle.Start()
        Application.Run()
        Console.WriteLine("Status bar: " & app.StatusBar.ToString)
        For Each book As Excel.Workbook In app.Workbooks
            Console.WriteLine(book.Name)
            For Each sheet As Excel.Worksheet In book.Worksheets
                For Each cell As Excel.Range In sheet.UsedRange
                    If cell.Formula <> "" Then Console.WriteLine(sheet.Name & "!" & cell.AddressLocal(False, False) & vbTab & cell.Formula)
                Next
            Next
        Next
    End Sub

End Module
