<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSurcharges
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.dgvData = New System.Windows.Forms.DataGridView()
        Me.colContractNo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colInvoiceNo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSurchargeCode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSurchargeName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLSValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPercentage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPrice = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colQty = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCalcValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLocked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colDetail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsGrid = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmsGridDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsGridShowDetail = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.dgvData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsGrid.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvData
        '
        Me.dgvData.AllowUserToDeleteRows = False
        Me.dgvData.AllowUserToResizeRows = False
        Me.dgvData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvData.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colContractNo, Me.colInvoiceNo, Me.colSurchargeCode, Me.colSurchargeName, Me.colLSValue, Me.colPercentage, Me.colPrice, Me.colQty, Me.colCalcValue, Me.colLocked, Me.colDetail})
        Me.dgvData.ContextMenuStrip = Me.cmsGrid
        Me.dgvData.Location = New System.Drawing.Point(3, 3)
        Me.dgvData.Name = "dgvData"
        Me.dgvData.RowHeadersWidth = 12
        Me.dgvData.Size = New System.Drawing.Size(594, 369)
        Me.dgvData.TabIndex = 0
        '
        'colContractNo
        '
        Me.colContractNo.HeaderText = "Contract"
        Me.colContractNo.Name = "colContractNo"
        Me.colContractNo.ReadOnly = True
        Me.colContractNo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colInvoiceNo
        '
        Me.colInvoiceNo.HeaderText = "Invoice"
        Me.colInvoiceNo.Name = "colInvoiceNo"
        Me.colInvoiceNo.ReadOnly = True
        Me.colInvoiceNo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colSurchargeCode
        '
        Me.colSurchargeCode.HeaderText = "Code"
        Me.colSurchargeCode.Name = "colSurchargeCode"
        Me.colSurchargeCode.ReadOnly = True
        Me.colSurchargeCode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colSurchargeName
        '
        Me.colSurchargeName.HeaderText = "Surcharge Name"
        Me.colSurchargeName.Name = "colSurchargeName"
        Me.colSurchargeName.ReadOnly = True
        Me.colSurchargeName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colLSValue
        '
        Me.colLSValue.HeaderText = "Value"
        Me.colLSValue.Name = "colLSValue"
        '
        'colPercentage
        '
        Me.colPercentage.HeaderText = "Percentage"
        Me.colPercentage.Name = "colPercentage"
        '
        'colPrice
        '
        Me.colPrice.HeaderText = "Price"
        Me.colPrice.Name = "colPrice"
        '
        'colQty
        '
        Me.colQty.HeaderText = "Qty"
        Me.colQty.Name = "colQty"
        '
        'colCalcValue
        '
        Me.colCalcValue.HeaderText = "Calculated Value"
        Me.colCalcValue.Name = "colCalcValue"
        Me.colCalcValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colLocked
        '
        Me.colLocked.FalseValue = "0"
        Me.colLocked.HeaderText = "Locked"
        Me.colLocked.Name = "colLocked"
        Me.colLocked.TrueValue = "1"
        '
        'colDetail
        '
        Me.colDetail.HeaderText = "Detail"
        Me.colDetail.Name = "colDetail"
        '
        'cmsGrid
        '
        Me.cmsGrid.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsGridDelete, Me.cmsGridShowDetail})
        Me.cmsGrid.Name = "cmsGrid"
        Me.cmsGrid.Size = New System.Drawing.Size(136, 48)
        '
        'cmsGridDelete
        '
        Me.cmsGridDelete.Image = My.Resources.Resources.document_delete16
        Me.cmsGridDelete.Name = "cmsGridDelete"
        Me.cmsGridDelete.Size = New System.Drawing.Size(135, 22)
        Me.cmsGridDelete.Text = "Delete"
        '
        'cmsGridShowDetail
        '
        Me.cmsGridShowDetail.Image = My.Resources.Resources.document_information16
        Me.cmsGridShowDetail.Name = "cmsGridShowDetail"
        Me.cmsGridShowDetail.Size = New System.Drawing.Size(135, 22)
        Me.cmsGridShowDetail.Text = "Show detail"
        '
        'ucSurcharges
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dgvData)
        Me.Name = "ucSurcharges"
        Me.Size = New System.Drawing.Size(600, 375)
        CType(Me.dgvData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsGrid.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvData As System.Windows.Forms.DataGridView
    Friend WithEvents cmsGrid As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmsGridDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsGridShowDetail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents colContractNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colInvoiceNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colSurchargeCode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colSurchargeName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLSValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPercentage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPrice As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colQty As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCalcValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLocked As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colDetail As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
