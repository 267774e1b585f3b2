<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCreditInfo
    Inherits PEx.Net.frmMasterDialog

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreditInfo))
        Me.gbCreditInfo = New System.Windows.Forms.GroupBox()
        Me.lblCurrencyData = New System.Windows.Forms.Label()
        Me.lblUninvoicedData = New System.Windows.Forms.Label()
        Me.lblCreditLimitBal2 = New System.Windows.Forms.Label()
        Me.lblCreditLimitBal1 = New System.Windows.Forms.Label()
        Me.lblThisContract = New System.Windows.Forms.Label()
        Me.lblCreditLimitBal2Data = New System.Windows.Forms.Label()
        Me.lblCreditLimitBal1Data = New System.Windows.Forms.Label()
        Me.lblThisContractData = New System.Windows.Forms.Label()
        Me.lblUninvoiced = New System.Windows.Forms.Label()
        Me.lblUnPaidsData = New System.Windows.Forms.Label()
        Me.lblUnPaids = New System.Windows.Forms.Label()
        Me.lblCreditLimitData = New System.Windows.Forms.Label()
        Me.lblCreditLimit = New System.Windows.Forms.Label()
        Me.gbCreditInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbCreditInfo
        '
        Me.gbCreditInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbCreditInfo.Controls.Add(Me.lblCurrencyData)
        Me.gbCreditInfo.Controls.Add(Me.lblUninvoicedData)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimitBal2)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimitBal1)
        Me.gbCreditInfo.Controls.Add(Me.lblThisContract)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimitBal2Data)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimitBal1Data)
        Me.gbCreditInfo.Controls.Add(Me.lblThisContractData)
        Me.gbCreditInfo.Controls.Add(Me.lblUninvoiced)
        Me.gbCreditInfo.Controls.Add(Me.lblUnPaidsData)
        Me.gbCreditInfo.Controls.Add(Me.lblUnPaids)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimitData)
        Me.gbCreditInfo.Controls.Add(Me.lblCreditLimit)
        Me.gbCreditInfo.Location = New System.Drawing.Point(12, 50)
        Me.gbCreditInfo.Name = "gbCreditInfo"
        Me.gbCreditInfo.Size = New System.Drawing.Size(315, 174)
        Me.gbCreditInfo.TabIndex = 29
        Me.gbCreditInfo.TabStop = False
        Me.gbCreditInfo.Text = "Credit information"
        '
        'lblCurrencyData
        '
        Me.lblCurrencyData.AutoSize = True
        Me.lblCurrencyData.Location = New System.Drawing.Point(265, 24)
        Me.lblCurrencyData.Name = "lblCurrencyData"
        Me.lblCurrencyData.Size = New System.Drawing.Size(39, 13)
        Me.lblCurrencyData.TabIndex = 1
        Me.lblCurrencyData.Text = "Label1"
        '
        'lblUninvoicedData
        '
        Me.lblUninvoicedData.Location = New System.Drawing.Point(196, 72)
        Me.lblUninvoicedData.Name = "lblUninvoicedData"
        Me.lblUninvoicedData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblUninvoicedData.Size = New System.Drawing.Size(62, 13)
        Me.lblUninvoicedData.TabIndex = 0
        Me.lblUninvoicedData.Text = "0"
        Me.lblUninvoicedData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCreditLimitBal2
        '
        Me.lblCreditLimitBal2.AutoSize = True
        Me.lblCreditLimitBal2.Location = New System.Drawing.Point(12, 144)
        Me.lblCreditLimitBal2.Name = "lblCreditLimitBal2"
        Me.lblCreditLimitBal2.Size = New System.Drawing.Size(164, 13)
        Me.lblCreditLimitBal2.TabIndex = 0
        Me.lblCreditLimitBal2.Text = "Credit available after this contract"
        '
        'lblCreditLimitBal1
        '
        Me.lblCreditLimitBal1.AutoSize = True
        Me.lblCreditLimitBal1.Location = New System.Drawing.Point(12, 96)
        Me.lblCreditLimitBal1.Name = "lblCreditLimitBal1"
        Me.lblCreditLimitBal1.Size = New System.Drawing.Size(173, 13)
        Me.lblCreditLimitBal1.TabIndex = 0
        Me.lblCreditLimitBal1.Text = "Credit available before this contract"
        '
        'lblThisContract
        '
        Me.lblThisContract.AutoSize = True
        Me.lblThisContract.Location = New System.Drawing.Point(12, 120)
        Me.lblThisContract.Name = "lblThisContract"
        Me.lblThisContract.Size = New System.Drawing.Size(104, 13)
        Me.lblThisContract.TabIndex = 0
        Me.lblThisContract.Text = "This contract (value)"
        '
        'lblCreditLimitBal2Data
        '
        Me.lblCreditLimitBal2Data.Location = New System.Drawing.Point(196, 144)
        Me.lblCreditLimitBal2Data.Name = "lblCreditLimitBal2Data"
        Me.lblCreditLimitBal2Data.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCreditLimitBal2Data.Size = New System.Drawing.Size(62, 13)
        Me.lblCreditLimitBal2Data.TabIndex = 0
        Me.lblCreditLimitBal2Data.Text = "0"
        Me.lblCreditLimitBal2Data.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCreditLimitBal1Data
        '
        Me.lblCreditLimitBal1Data.Location = New System.Drawing.Point(196, 96)
        Me.lblCreditLimitBal1Data.Name = "lblCreditLimitBal1Data"
        Me.lblCreditLimitBal1Data.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCreditLimitBal1Data.Size = New System.Drawing.Size(62, 13)
        Me.lblCreditLimitBal1Data.TabIndex = 0
        Me.lblCreditLimitBal1Data.Text = "0"
        Me.lblCreditLimitBal1Data.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblThisContractData
        '
        Me.lblThisContractData.Location = New System.Drawing.Point(196, 120)
        Me.lblThisContractData.Name = "lblThisContractData"
        Me.lblThisContractData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblThisContractData.Size = New System.Drawing.Size(62, 13)
        Me.lblThisContractData.TabIndex = 0
        Me.lblThisContractData.Text = "0"
        Me.lblThisContractData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblUninvoiced
        '
        Me.lblUninvoiced.AutoSize = True
        Me.lblUninvoiced.Location = New System.Drawing.Point(12, 72)
        Me.lblUninvoiced.Name = "lblUninvoiced"
        Me.lblUninvoiced.Size = New System.Drawing.Size(166, 13)
        Me.lblUninvoiced.TabIndex = 0
        Me.lblUninvoiced.Text = "Uninvoiced contracts (total value)"
        '
        'lblUnPaidsData
        '
        Me.lblUnPaidsData.Location = New System.Drawing.Point(196, 48)
        Me.lblUnPaidsData.Name = "lblUnPaidsData"
        Me.lblUnPaidsData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblUnPaidsData.Size = New System.Drawing.Size(62, 13)
        Me.lblUnPaidsData.TabIndex = 0
        Me.lblUnPaidsData.Text = "0"
        Me.lblUnPaidsData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblUnPaids
        '
        Me.lblUnPaids.AutoSize = True
        Me.lblUnPaids.Location = New System.Drawing.Point(12, 48)
        Me.lblUnPaids.Name = "lblUnPaids"
        Me.lblUnPaids.Size = New System.Drawing.Size(141, 13)
        Me.lblUnPaids.TabIndex = 0
        Me.lblUnPaids.Text = "Unpaid invoices (total value)"
        '
        'lblCreditLimitData
        '
        Me.lblCreditLimitData.Location = New System.Drawing.Point(196, 24)
        Me.lblCreditLimitData.Name = "lblCreditLimitData"
        Me.lblCreditLimitData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCreditLimitData.Size = New System.Drawing.Size(62, 13)
        Me.lblCreditLimitData.TabIndex = 0
        Me.lblCreditLimitData.Text = "0"
        Me.lblCreditLimitData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCreditLimit
        '
        Me.lblCreditLimit.AutoSize = True
        Me.lblCreditLimit.Location = New System.Drawing.Point(12, 24)
        Me.lblCreditLimit.Name = "lblCreditLimit"
        Me.lblCreditLimit.Size = New System.Drawing.Size(58, 13)
        Me.lblCreditLimit.TabIndex = 0
        Me.lblCreditLimit.Text = "Credit Limit"
        '
        'frmCreditInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(339, 283)
        Me.Controls.Add(Me.gbCreditInfo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmCreditInfo"
        Me.Text = ""
        Me.Controls.SetChildIndex(Me.gbCreditInfo, 0)
        Me.gbCreditInfo.ResumeLayout(False)
        Me.gbCreditInfo.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbCreditInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblUninvoicedData As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimitBal1 As System.Windows.Forms.Label
    Friend WithEvents lblThisContract As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimitBal1Data As System.Windows.Forms.Label
    Friend WithEvents lblThisContractData As System.Windows.Forms.Label
    Friend WithEvents lblUninvoiced As System.Windows.Forms.Label
    Friend WithEvents lblUnPaidsData As System.Windows.Forms.Label
    Friend WithEvents lblUnPaids As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimitData As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimit As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimitBal2 As System.Windows.Forms.Label
    Friend WithEvents lblCreditLimitBal2Data As System.Windows.Forms.Label
    Friend WithEvents lblCurrencyData As System.Windows.Forms.Label
End Class
