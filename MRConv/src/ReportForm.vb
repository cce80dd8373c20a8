Public Class reportForm
    Private reportModel As ReportModel

    Public Sub New(ByVal reportModel As ReportModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.reportModel = reportModel

        ' Each column binds to a ReportItem property through DataPropertyName, so these strings
        ' must match worksheet, cell, oldformula, newformula and comment exactly. The converted
        ' property is not shown.
        Dim dict1 As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dict1.DataPropertyName = "worksheet"
        dict1.Name = Localization.GetLS("Worksheet name")
        Me.DataGridView1.Columns.Add(dict1)

        Dim dict2 As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dict2.DataPropertyName = "cell"
        dict2.Name = Localization.GetLS("Cell location")
        DataGridView1.Columns.Add(dict2)

        Dim dict3 As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dict3.DataPropertyName = "oldformula"
        dict3.Name = Localization.GetLS("Original")
        Me.DataGridView1.Columns.Add(dict3)

        Dim dict4 As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dict4.DataPropertyName = "newformula"
        dict4.Name = Localization.GetLS("Converted")
        Me.DataGridView1.Columns.Add(dict4)

        Dim dict5 As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dict5.DataPropertyName = "comment"
        dict5.Name = Localization.GetLS("Convertion comments")
        Me.DataGridView1.Columns.Add(dict5)

        ' Automatic columns are turned off so the grid shows only the five columns above, not one
        ' per public property.
        Me.DataGridView1.AutoGenerateColumns = False
        Me.DataGridView1.AutoSize = True
        ' The grid binds to the model's own list, not a copy. List(Of T) raises no change events,
        ' so items added after binding do not appear by themselves.
        Me.DataGridView1.DataSource = reportModel.getDataSource()

        Me.Text = Localization.GetLS("Conversion report")
    End Sub

    Private Sub reportForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub reportForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' This drops the form's reference to the model when it closes.
        reportModel = Nothing
    End Sub
End Class
