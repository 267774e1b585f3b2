''' <summary>
''' Shows a credit summary for one contract from a DataTable that the caller supplies through
''' CreditInfo before the form loads. On load, the first row supplies the credit limit and currency.
''' Rows are then split by their DataType column into the contract's own value, other uninvoiced
''' amounts and unpaid amounts. These figures produce two balances, one before and one after this
''' contract, and each is written to a label.
''' </summary>
Public Class frmCreditInfo
    Private mdtCreditInfo As DataTable
    Private mstrContractNo As String

    Private Sub Me_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadCreditInfo()

    End Sub
    Private Sub LoadCreditInfo()
        Dim row As DataRow
        Dim Using_this_contract As Double
        Dim Other_uninvoiced_contracts As Double
        Dim unpaids As Double

        ' Requires CreditInfo to be set and to hold at least one row, because row 0 is read
        ' without a check.
        row = mdtCreditInfo.Rows(0)
        Dim mCreditLimit As Double = row("DocumentValue")
        Dim mCurrency As String = row("Currency")


        ''Get using this contract value
        Dim dvCreditInfo As DataView
        dvCreditInfo = New DataView(mdtCreditInfo)
        dvCreditInfo.RowFilter = "DataType = 'Contract'"
        ' Every Contract row replaces the previous value, so only the last matching row counts.
        For Each drCreditInfo As DataRowView In dvCreditInfo
            ' A row with CashContract = 1 adds nothing to the amount used against the limit.
            If drCreditInfo("CashContract") = 1 Then
                Using_this_contract = 0 'Cash contract has not effect to credit
            Else
                Using_this_contract = drCreditInfo("DocumentValue")
            End If

        Next
        dvCreditInfo = New DataView(mdtCreditInfo)
        dvCreditInfo.RowFilter = "DataType = 'Uninvoiced'"
        For Each drCreditInfo As DataRowView In dvCreditInfo
            Other_uninvoiced_contracts = Other_uninvoiced_contracts + drCreditInfo("DocumentValue")
        Next
        dvCreditInfo = New DataView(mdtCreditInfo)
        dvCreditInfo.RowFilter = "DataType = 'Unpaid'"
        For Each drCreditInfo As DataRowView In dvCreditInfo
            unpaids = unpaids + drCreditInfo("DocumentValue")
        Next

        ' The "#,##0" format rounds to a whole number and adds group separators, so 1234.6 is
        ' shown as "1,235".
        lblCreditLimitData.Text = Format(mCreditLimit, "#,##0")
        lblCurrencyData.Text = mCurrency
        lblUnPaidsData.Text = Format(unpaids, "#,##0")

        lblUninvoicedData.Text = Format(Other_uninvoiced_contracts, "#,##0")
        ' With a limit of 100,000, unpaids of 30,000 and uninvoiced amounts of 20,000, this
        ' balance is 50,000.
        lblCreditLimitBal1Data.Text = Format(mCreditLimit - unpaids - Other_uninvoiced_contracts, "#,##0")
        lblThisContractData.Text = Format(Using_this_contract, "#,##0")

        ' Continuing the example, if this contract uses 15,000, the remaining balance is 35,000.
        lblCreditLimitBal2Data.Text = Format(mCreditLimit - unpaids - Other_uninvoiced_contracts - Using_this_contract, "#,##0")


    End Sub


#Region "Properties"
    Public WriteOnly Property CreditInfo() As DataTable
        Set(ByVal value As DataTable)
            mdtCreditInfo = value
        End Set
    End Property


    Public WriteOnly Property ContractNo() As String
        Set(ByVal value As String)
            mstrContractNo = value
        End Set
    End Property

#End Region

End Class
