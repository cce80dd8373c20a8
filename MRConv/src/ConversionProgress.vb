''' <summary>
''' The progress window of a conversion: one bar for the worksheets and one for the cells of the
''' current worksheet. The conversion runs on the UI thread, so every change repaints the window.
''' </summary>
Public Class ConversionProgress
    Inherits Form

    ''' <summary>
    ''' The window handle of the open progress window, so that it can be closed properly.
    ''' </summary>
    Public Shared m_ProgressWnd As IntPtr
    Private Shared window As ConversionProgress
    Private ReadOnly worksheetsBar As New ProgressBar With {.Dock = DockStyle.Top}
    Private ReadOnly cellsBar As New ProgressBar With {.Dock = DockStyle.Top}

    Private Sub New()
        Text = Localization.GetLS("Conversion progress")
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(320, 46)
        Controls.Add(cellsBar)
        Controls.Add(worksheetsBar)
    End Sub

    ''' <summary>
    ''' Shows the window for worksheetCount sheets over the window ownerHwnd. Returns True when it
    ''' is shown.
    ''' </summary>
    Public Shared Function Run(ByVal worksheetCount As Integer, ByVal ownerHwnd As Integer) As Boolean
        CloseProgressWindow()
        Try
            window = New ConversionProgress()
            SetWorksheetsCount(worksheetCount)
            window.Show(NativeWindow.FromHandle(New IntPtr(ownerHwnd)))
            m_ProgressWnd = window.Handle
            window.Refresh()
            Return True
        Catch ex As Exception
            window = Nothing
            Return False
        End Try
    End Function

    Public Shared Sub SetWorksheetsCount(ByVal count As Integer)
        SetBar(window?.worksheetsBar, count, 0)
    End Sub

    Public Shared Sub SetWorksheetIndex(ByVal index As Integer)
        SetBar(window?.worksheetsBar, -1, index)
    End Sub

    Public Shared Sub SetCellsCount(ByVal count As Long)
        SetBar(window?.cellsBar, count, 0)
    End Sub

    Public Shared Sub SetCellIndex(ByVal index As Long)
        SetBar(window?.cellsBar, -1, index)
    End Sub

    ''' <summary>
    ''' Sets the bar's total (unless it is -1) and position, then repaints the window.
    ''' </summary>
    Private Shared Sub SetBar(ByVal bar As ProgressBar, ByVal total As Long, ByVal position As Long)
        If bar Is Nothing Then Exit Sub
        If total >= 0 Then bar.Maximum = CInt(Math.Min(Math.Max(total, 1), Integer.MaxValue))
        bar.Value = CInt(Math.Min(Math.Max(position, 0), bar.Maximum))
        window.Refresh()
    End Sub

    Public Shared Sub CloseProgressWindow()
        If window IsNot Nothing Then
            window.Close()
            window.Dispose()
            window = Nothing
        End If
        m_ProgressWnd = IntPtr.Zero
    End Sub
End Class
