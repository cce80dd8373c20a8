''' <summary>
''' Shows the named-range problems held by a ReportModel in a two-column list. It lists each key of
''' the wrong-names map, then each key of the duplicate-names map, each with a fixed localized
''' description. Once the form loads, its top edge is set to the position given to the constructor.
''' </summary>
Public Class ReportAdvancedForm
    Private reportModel As ReportModel
    Private PositionTop As Integer
    Public Sub New(ByVal reportModel As ReportModel, ByVal PositionTop As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.reportModel = reportModel
        Me.PositionTop = PositionTop
        Me.Text = Localization.GetLS("Named ranges errors")
    End Sub

    Private Sub ReportAdvancedForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim width As Integer = Me.ListView_Errors.ClientRectangle.Width - 2
        ' The name column takes a quarter of the client width less 2, truncated. For a 402-pixel
        ' list that is 100, leaving 300 for the description.
        Dim div As Integer = Int(width * 0.25)

        Me.ListView_Errors.Columns.Add(Localization.GetLS("Name"), div)

        Me.ListView_Errors.Columns.Add(Localization.GetLS("Error Description"), width - div)

        For i As Integer = 1 To reportModel.reportListWrongNames.getSize()
            Dim lstitem As ListViewItem = Me.ListView_Errors.Items.Add(reportModel.reportListWrongNames.getKey(i))
            lstitem.SubItems.Add(Localization.GetLS("The name is not recognized"))
        Next

        For i As Integer = 1 To reportModel.reportListDuplicateNames.getSize()
            Dim lstitem As ListViewItem = Me.ListView_Errors.Items.Add(reportModel.reportListDuplicateNames.getKey(i))
            lstitem.SubItems.Add(Localization.GetLS("Duplicate names found"))
        Next

        Me.Top = PositionTop
    End Sub
End Class
