' Stand-in of the vendor framework (PEx.Net.frmMasterDialog, the base of the library's dialogs), written from
' the library's call sites. The logo is a blank placeholder.

Namespace PEx.Net

    ''' <summary>
    ''' Dialog base form: a top band (caption, comment, logo) and OK / Cancel buttons at the bottom right.
    ''' Derived content starts at (12, 50). OK closes with DialogResult.OK, Cancel (or Escape) with
    ''' DialogResult.Cancel. The OK button is hidden until OKButtonVisible is set.
    ''' </summary>
    Public Class frmMasterDialog
        Inherits Form

        Private ReadOnly pnlTop As New Panel()
        Private ReadOnly hdrCaption As New Label()
        Private ReadOnly hdrComment As New Label()
        Private ReadOnly picLogo As New PictureBox()
        Private ReadOnly btnOK As New Button()
        Private ReadOnly btnCancel As New Button()
        Private mblnLogoVisible As Boolean
        Private mblnTopBitsVisible As Boolean = True
        Private mblnOKButtonVisible As Boolean

        Public Sub New()
            MyBase.New()
            SuspendLayout()
            AutoScaleDimensions = New SizeF(6.0!, 13.0!)
            AutoScaleMode = AutoScaleMode.Font
            ClientSize = New Size(394, 372)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            pnlTop.SetBounds(0, 0, ClientSize.Width, 45)
            pnlTop.BackColor = Color.White
            hdrCaption.SetBounds(12, 4, ClientSize.Width - 70, 18)
            hdrCaption.Font = New Font(Font, FontStyle.Bold)
            hdrComment.SetBounds(12, 23, ClientSize.Width - 70, 18)
            picLogo.SetBounds(ClientSize.Width - 52, 4, 40, 37)
            picLogo.Visible = False
            pnlTop.Controls.AddRange(New Control() {hdrCaption, hdrComment, picLogo})
            btnCancel.Size = New Size(75, 23)
            btnCancel.Text = "&Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnOK.Size = New Size(75, 23)
            btnOK.Text = "&OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.Visible = False
            Controls.AddRange(New Control() {pnlTop, btnOK, btnCancel})
            AcceptButton = btnOK
            CancelButton = btnCancel
            ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' Keeps the band across the top and the buttons at the bottom right whatever size (and font scaling)
        ''' the derived form gives itself.
        ''' </summary>
        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Dim intWidth As Integer = ClientSize.Width, intGap As Integer = 12
            pnlTop.SetBounds(0, 0, intWidth, pnlTop.Height)
            picLogo.Left = intWidth - picLogo.Width - intGap
            hdrCaption.Width = Math.Max(0, picLogo.Left - hdrCaption.Left - 6)
            hdrComment.Width = hdrCaption.Width
            btnCancel.Location = New Point(intWidth - btnCancel.Width - intGap, ClientSize.Height - btnCancel.Height - intGap)
            btnOK.Location = New Point(btnCancel.Left - btnOK.Width - 6, btnCancel.Top)
        End Sub

        ''' <summary>Heading in the top band; also the window title.</summary>
        Public Property FormCaption As String
            Get
                Return hdrCaption.Text
            End Get
            Set(ByVal Value As String)
                hdrCaption.Text = Value
                Text = Value
            End Set
        End Property

        ''' <summary>Text under the heading.</summary>
        Public Property FormComment As String
            Get
                Return hdrComment.Text
            End Get
            Set(ByVal Value As String)
                hdrComment.Text = Value
            End Set
        End Property

        ''' <summary>Shows or hides the logo (a blank placeholder) in the top band.</summary>
        Public Property MelvizaLogoVisible As Boolean
            Get
                Return mblnLogoVisible
            End Get
            Set(ByVal Value As Boolean)
                mblnLogoVisible = Value
                picLogo.Visible = Value
            End Set
        End Property

        ''' <summary>Shows or hides the top band.</summary>
        Public Property TopBitsVisible As Boolean
            Get
                Return mblnTopBitsVisible
            End Get
            Set(ByVal Value As Boolean)
                mblnTopBitsVisible = Value
                pnlTop.Visible = Value
            End Set
        End Property

        Public Property OKButtonText As String
            Get
                Return btnOK.Text
            End Get
            Set(ByVal Value As String)
                btnOK.Text = Value
            End Set
        End Property

        ''' <summary>False by default: a dialog shows only its Cancel button until this is set.</summary>
        Public Property OKButtonVisible As Boolean
            Get
                Return mblnOKButtonVisible
            End Get
            Set(ByVal Value As Boolean)
                mblnOKButtonVisible = Value
                btnOK.Visible = Value
            End Set
        End Property

        Public Property CancelButtonText As String
            Get
                Return btnCancel.Text
            End Get
            Set(ByVal Value As String)
                btnCancel.Text = Value
            End Set
        End Property

        Public Sub EnableOKButton()
            btnOK.Enabled = True
        End Sub

        Public Sub DisableOKButton()
            btnOK.Enabled = False
        End Sub

    End Class

End Namespace
