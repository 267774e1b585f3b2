' Lists the first column of the supplied table in lstItems and records the chosen item's text as
' Choice. Closing with OK is blocked until an item is selected, and a double-click records the
' item without the handler itself closing the form. ListData and ProgramFamily must be set before
' the form loads, because Me_Load reads them only once.
Imports PEx.Common
Imports PEx.Net.ssControls

Public Class frmChoose

#Region " Member Variables "

    Private mstrProgramFamily As String
    Private mdtListData As DataTable

    Private mstrChoice As String

#End Region

#Region " Form Events "

    Private Sub Me_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' DisableOKButton runs first, and EnableOKButton runs only once at least one row has been
        ' listed.
        DisableOKButton()

        If Not mdtListData Is Nothing Then
            Dim i As Short
            For i = 0 To mdtListData.Rows.Count - 1
                lstItems.Items.Add(mdtListData.Rows(i).Item(0))
            Next
            ' After the loop i equals Rows.Count, so an empty table runs 0 To -1, leaves i at 0,
            ' and never enables OK.
            If i > 0 Then EnableOKButton()
        End If

        If mstrProgramFamily = "Melnoro" Then
            ApplyFontToForm(Me, gcUOP.PreferredFontFace, gcUOP.PreferredFontSize)
        End If

    End Sub
    Private Sub frmChoose_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only an OK close is checked. Any other close keeps mstrChoice as it was, which may still
        ' hold a double-clicked item.
        If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
            If lstItems.SelectedItems.Count = 0 Then
                ' The warning cancels the close, so the user can pick an item.
                MessageBox.Show("You must select an item from the list!", _
                    LocalAppAndVersion(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                e.Cancel = True
            Else
                mstrChoice = lstItems.SelectedItem.ToString()
            End If
        Else
        End If

    End Sub
    Private Sub lstItems_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstItems.DoubleClick

        ' Clearing first means a double-click with nothing selected leaves Choice empty rather
        ' than holding an earlier pick.
        mstrChoice = ""
        If lstItems.SelectedItems.Count = 0 Then Exit Sub
        mstrChoice = lstItems.SelectedItem.ToString()

    End Sub

#End Region

#Region " Public Properties "

    Public Property ProgramFamily() As String
        Get
            Return mstrProgramFamily
        End Get
        Set(ByVal Value As String)
            mstrProgramFamily = Value
        End Set
    End Property
    Public Property ListData() As DataTable
        Get
            Return mdtListData
        End Get
        Set(ByVal Value As DataTable)
            mdtListData = Value
        End Set
    End Property
    Public ReadOnly Property Choice() As String
        Get
            Return mstrChoice
        End Get
    End Property

#End Region

End Class
