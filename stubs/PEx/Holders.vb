' Stand-in of the vendor framework (PEx.Common clsDatabaseLogon, clsUserOptions, clsLicenceDetails,
' clsGlobal_Static), written from the library's call sites. Plain holders set by the program that creates them.

Namespace PEx.Common

    ''' <summary>
    ''' The logon of the running program: connection string, company, user and application texts.
    ''' </summary>
    Public Class clsDatabaseLogon

        Private mstrAppAndVersion(4) As String

        ''' <summary>SqlClient connection string of the database.</summary>
        Public Property ConnectString As String = ""
        ''' <summary>Company code, the COMPANY column of the document system's tables.</summary>
        Public Property CompanyCode As String = ""
        ''' <summary>Database logon name.</summary>
        Public Property UserName As String = ""
        ''' <summary>Developer switch (SQL to the clipboard, raw messages).</summary>
        Public Property TestMode As Boolean
        ''' <summary>Path of the error log; may be empty.</summary>
        Public Property ErrorLogFile As String = ""
        Public Property MelvizaLogoVisible As Boolean

        ''' <summary>
        ''' Application texts by slot: 2 = title with version, 4 = bare version. "" for an unset slot.
        ''' </summary>
        Public Property AppAndVersion(ByVal intIndex As Integer) As String
            Get
                If intIndex < 0 OrElse intIndex > mstrAppAndVersion.GetUpperBound(0) Then Return ""
                Return If(mstrAppAndVersion(intIndex), "")
            End Get
            Set(ByVal Value As String)
                If intIndex > mstrAppAndVersion.GetUpperBound(0) Then ReDim Preserve mstrAppAndVersion(intIndex)
                mstrAppAndVersion(intIndex) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The user's display options.
    ''' </summary>
    Public Class clsUserOptions
        Public Property PreferredFontFace As String = ""
        Public Property PreferredFontSize As Single
    End Class

    ''' <summary>
    ''' Licence details of the running program (the library only holds a reference).
    ''' </summary>
    Public Class clsLicenceDetails
    End Class

    ''' <summary>
    ''' Imports target only (clsPopulate); its helpers live in PEx.Net.ssGlobal_Static.
    ''' </summary>
    Public Module clsGlobal_Static
    End Module

End Namespace
