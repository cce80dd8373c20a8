' Collects a conversion's results: formula records in a list that reportForm binds to, and two
' StringMaps of problem names whose keys ReportAdvancedForm lists.
Imports Microsoft.Office.Interop.Excel
Public Class ReportModel
    Private reportList As List(Of ReportItem)
    Public reportListWrongNames As StringMap
    Public reportListDuplicateNames As StringMap

    Public Sub New()
        reportList = New List(Of ReportItem)
        reportListWrongNames = New StringMap
        reportListDuplicateNames = New StringMap
    End Sub

    Public Sub addItem(ByVal item As ReportItem)
        reportList.Add(item)
    End Sub
    Public Sub removeItem(ByVal item As ReportItem)
        reportList.Remove(item)
    End Sub
    Public Function getDataSource() As List(Of ReportItem)
        Return reportList
    End Function
End Class
