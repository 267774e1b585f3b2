Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to My Project/Resources.resx (the menu images of ucSurcharges).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Melnoro.Common.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property document_delete16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("document_delete16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property document_information16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("document_information16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
