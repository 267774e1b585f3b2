' Shows three modal dialogs from Melnoro.Common, each set up with a caption, a comment and the
' logo visibility from the logon object, and each centred on screen. The two chooser functions
' read the form's Choice after ShowDialog returns, inside a Using block, so the form is disposed
' only after the value has been read. The credit information form is disposed by hand after it
' closes.
#Region " Imports  "

Imports PEx.Common

#End Region

Public Class clsShowSeafoodForms

#Region " Public Shared Sub/Functions "

    ''' <summary>
    ''' Lists the first column of dtListData and blocks until the dialog closes. Passing
    ''' "Melnoro" as strProgramFamily makes the form apply the user's preferred font. Returns
    ''' the selected text, or Nothing when no selection was recorded.
    ''' </summary>
    Public Shared Function ShowChooseStringForm(ByVal dl As clsDatabaseLogon, ByVal strCaption As String, _
        ByVal strComments As String, ByVal strProgramFamily As String, ByVal dtListData As DataTable) As String

        Using frmChoose As New Melnoro.Common.frmChoose()

        With frmChoose
            .FormCaption = strCaption
            .FormComment = strComments
            .MelvizaLogoVisible = dl.MelvizaLogoVisible
            .TopBitsVisible = True
            .OKButtonText = "&Select"
            .OKButtonVisible = True
            .ProgramFamily = strProgramFamily
            .ListData = dtListData

            .StartPosition = FormStartPosition.CenterScreen
            .ShowDialog()
            ' Dispose at End Using runs after Choice has been evaluated for the Return, so the
            ' selection survives the form's disposal.
            Return .Choice
        End With
        End Using

    End Function
    ''' <summary>
    ''' Follows ShowChooseStringForm step for step but uses the selection form and returns that
    ''' form's Choice as an Integer.
    ''' </summary>
    Public Shared Function ShowChooseValueForm(ByVal dl As clsDatabaseLogon, ByVal strCaption As String, _
        ByVal strComments As String, ByVal strProgramFamily As String, ByVal dtListData As DataTable) As Integer

        Using frmSelect As New Melnoro.Common.frmSelect()

        With frmSelect
            .FormCaption = strCaption
            .FormComment = strComments
            .MelvizaLogoVisible = dl.MelvizaLogoVisible
            .TopBitsVisible = True
            .OKButtonText = "&Select"
            .OKButtonVisible = True
            .ProgramFamily = strProgramFamily
            .ListData = dtListData

            .StartPosition = FormStartPosition.CenterScreen
            .ShowDialog()
            Return .Choice
        End With
        End Using

    End Function
    ''' <summary>
    ''' Only a single close button is set up, labelled "&amp;Done", and the credit table is handed
    ''' to the form for display.
    ''' </summary>
    Public Shared Function ShowCreditLimitInfo(ByVal dl As clsDatabaseLogon, ByVal strCaption As String, ByVal strComments As String, ByVal dtCreditInfo As DataTable, ByVal strContractNo As String) As Object

        Dim frmSCI As New Melnoro.Common.frmCreditInfo()

        With frmSCI
            .FormCaption = strCaption
            .FormComment = strComments
            .MelvizaLogoVisible = dl.MelvizaLogoVisible
            .TopBitsVisible = True
            .CancelButtonText = "&Done"
            .CreditInfo = dtCreditInfo
            .StartPosition = FormStartPosition.CenterScreen
            .ShowDialog()
        End With
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
        ' explicitly.
        frmSCI.Dispose()
        frmSCI = Nothing

    End Function

#End Region

End Class
