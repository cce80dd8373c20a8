''' <summary>
''' Shows a ReportModel's conversion items in a grid with five text columns, each bound by
''' DataPropertyName to a ReportItem property of the same name. The grid is bound once in the
''' constructor to the model's own list, and the form drops its model reference when closed.
''' </summary>
Public Class reportForm
    Private reportModel As ReportModel

    Public Sub New(ByVal reportModel As ReportModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.reportModel = reportModel

        Dim worksheetColumn As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        ' These strings must match the ReportItem property names exactly, or the column has
        ' nothing to bind to.
        worksheetColumn.DataPropertyName = "worksheet"
        worksheetColumn.Name = Localization.GetLS("Worksheet name")
        Me.DataGridView1.Columns.Add(worksheetColumn)

        Dim cellColumn As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        cellColumn.DataPropertyName = "cell"
        cellColumn.Name = Localization.GetLS("Cell location")
        DataGridView1.Columns.Add(cellColumn)

        Dim originalColumn As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        originalColumn.DataPropertyName = "oldformula"
        originalColumn.Name = Localization.GetLS("Original")
        Me.DataGridView1.Columns.Add(originalColumn)

        Dim convertedColumn As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        convertedColumn.DataPropertyName = "newformula"
        convertedColumn.Name = Localization.GetLS("Converted")
        Me.DataGridView1.Columns.Add(convertedColumn)

        Dim commentColumn As System.Windows.Forms.DataGridViewColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        commentColumn.DataPropertyName = "comment"
        commentColumn.Name = Localization.GetLS("Convertion comments")
        Me.DataGridView1.Columns.Add(commentColumn)

        ' Set before DataSource so the grid does not also generate columns for every public
        ' property, such as converted, next to the five defined above.
        Me.DataGridView1.AutoGenerateColumns = False
        Me.DataGridView1.AutoSize = True
        ' Binds the model's own list object, so the grid reads the ReportItem objects directly
        ' from the model.
        Me.DataGridView1.DataSource = reportModel.getDataSource()

        Me.Text = Localization.GetLS("Conversion report")
    End Sub

    Private Sub reportForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub reportForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        reportModel = Nothing
    End Sub
End Class
