''' <summary>
''' Presents a list for the user to pick one item from. The caller sets ListData, and optionally
''' ProgramFamily, before the form loads, then reads Choice. Load binds the table's DESCRIPTION and
''' CODE columns to the list and enables OK only when data was given. The form records the choice on
''' double-click or on closing with OK, and it refuses to close with OK until an item is selected.
''' </summary>
Public Class frmSelect
    Private mstrProgramFamily As String
    Private mdtListData As DataTable
    Private mintChoice As Integer

#Region "Events"
    Private Sub me_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.DisableOKButton()

        If Not mdtListData Is Nothing Then
            lstItems.DataSource = mdtListData
            ' The table must contain DESCRIPTION and CODE columns, and each CODE value must
            ' convert to an Integer for CInt below.
            lstItems.DisplayMember = "DESCRIPTION"
            lstItems.ValueMember = "CODE"
            Me.EnableOKButton()
        End If


        ' The preferred font applies only to the "Melnoro" program family.
        If mstrProgramFamily = "Melnoro" Then
            PEx.Net.ssControls.ApplyFontToForm(Me, gcUOP.PreferredFontFace, gcUOP.PreferredFontSize)
        End If

    End Sub
    Private Sub frmChoose_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
Handles MyBase.FormClosing
        ' Setting e.Cancel keeps the dialog open, so the user must select an item or close it
        ' another way.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            If lstItems.SelectedItems.Count = 0 Then
                MessageBox.Show("You must select an item from the list!", LocalAppAndVersion, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                e.Cancel = True
            Else
                mintChoice = CInt(lstItems.SelectedValue)
            End If
        Else

        End If
    End Sub


    Private Sub lstItems_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstItems.DoubleClick
        ' Assigning Nothing to an Integer stores 0, so Choice reads 0 when nothing is selected.
        mintChoice = Nothing
        If lstItems.SelectedItems.Count = 0 Then
            Exit Sub
        End If


        ' A double-click only records the choice. It does not close the form.
        mintChoice = CInt(lstItems.SelectedValue)

    End Sub
#End Region

    '*************************************************
    '***             Public Properties             ***
    '*************************************************

#Region "Properties"

    Public Property ProgramFamily() As String
        Get
            ProgramFamily = mstrProgramFamily
        End Get

        Set(ByVal strProgramFamily As String)
            mstrProgramFamily = strProgramFamily
        End Set

    End Property


    Public Property ListData() As DataTable
        Get
            ListData = mdtListData
        End Get

        Set(ByVal dtListData As DataTable)
            mdtListData = dtListData
        End Set

    End Property

    Public ReadOnly Property Choice() As Integer
        Get
            Choice = mintChoice
        End Get
    End Property
#End Region
End Class
