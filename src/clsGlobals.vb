' Holds application-wide state and constants as Shared fields and Consts, so any code reads the
' same values without creating an instance. Mutable shared fields hold the logon, titles, log
' paths, options, settings, licence details and flags; those with no initializer stay Nothing or
' False until startup code assigns them. The constants fix form sizes, the estimate grid's row and
' column positions, colour and font codes, prototype indexes, number formats, contract status and
' company type codes, and default unit and department codes.
Option Explicit On

Imports System.Drawing
Imports PEx.Common
Imports PEx.Net


Public Class clsGlobals

    ''' <summary>
    ''' The shared logon stays Nothing until it is assigned, so any code that reads its connect
    ''' string first depends on that assignment.
    ''' </summary>
    Public Shared gdl As PEx.Common.clsDatabaseLogon
    Public Shared gstrAppTitle As String
    Public Shared gstrDebugLogFile As String
    Public Shared gstrErrorLogFile As String
    Public Shared gcUOP As clsUserOptions

    ' Form dimensions
    Public Const gintMasterFormLargeWidth As Integer = 1000
    Public Const gintMasterFormLargeHeight As Integer = 775
    Public Const gintMasterFormMediumWidth As Integer = 840
    Public Const gintMasterFormMediumHeight As Integer = 650
    Public Const gintMasterFormSmallWidth As Integer = 710
    Public Const gintMasterFormSmallHeight As Integer = 540
    Public Const gintMasterGridFormWidth As Integer = 960
    Public Const gintMasterGridFormHeight As Integer = 480

    Public Const gintMasterDialogWidth As Integer = 480
    Public Const gintMasterDialogHeight As Integer = 360

    Public Shared gstrAppURLStem As String
    Public Shared gblnTesting As Boolean
    Public Shared gblnDebugging As Boolean
    Public Shared gblnEstimateOpen As Boolean

    ' =============================================================================
    ' Contract data segment - rows in cfEstimateSpread
    ' =============================================================================

    ' Header rows
    Public Const gintHeading1Text As Integer = 1
    ''' <summary>
    ''' Header rows run from 1 to 7 in order, with row 3 left as a blank separator between the first
    ''' and second heading blocks.
    ''' </summary>
    Public Const gintHeading1Data As Integer = 2
    Public Const gintHeadingBlank As Integer = 3
    Public Const gintHeading2Text As Integer = 4
    Public Const gintHeading2Data As Integer = 5
    Public Const gintHeading3Text As Integer = 6
    Public Const gintHeading3Data As Integer = 7

    ' Product rows
    Public Const gintHeadingNotes As Integer = 2
    ''' <summary>
    ''' No constant here names row 8. The notes heading shares index 2 with the first heading's data
    ''' row, and product rows begin at 10, directly under the button row.
    ''' </summary>
    Public Const gintButtonRow As Integer = 9
    Public Const gintFirstProductRow As Integer = 10

    ' =============================================================================
    ' Contract data segment - Columns in cfEstimateSpread
    ' =============================================================================

    ' Product columns
    Public Const gintCountCol As Integer = 1
    ''' <summary>
    ''' Columns run from 1 to 7 left to right: count, quantity, percent, buy price, buy value, sell
    ''' value, sell price.
    ''' </summary>
    Public Const gintQtyCol As Integer = 2
    Public Const gintPercentCol As Integer = 3
    Public Const gintBuyPriceCol As Integer = 4
    Public Const gintBuyValueCol As Integer = 5
    Public Const gintSellValueCol As Integer = 6
    Public Const gintSellPriceCol As Integer = 7

    ' =============================================================================
    ' Contract data segment - Colours (rgb) and fonts (.number) - committed in V1
    ' =============================================================================

    Public Const gintClear As Integer = -4142
    Public Const gintBlack As Integer = 0
    Public Const gintRed As Integer = 3
    Public Const gintFontGreyed As Integer = 15
    Public Const gintFontHidden As Integer = 2

    ''' <summary>
    ''' These Color fields have no initializer, so they hold Color.Empty until assigned; the integer
    ''' colour codes above are a separate set of values.
    ''' </summary>
    Public Shared gcolYellow As Color
    Public Shared gcolWhite As Color
    Public Shared gcolGrey As Color

    ' New from V3 Module
    Public Shared gcSTASS As clsSTASystemSettings
    Public Shared gcLicenceDetails As PEx.Common.clsLicenceDetails
    Public Shared gintFirstInvoiceForNewRoundings As Integer = 11355

    ''' <summary>
    ''' In Visual Basic, (4) is the upper bound, so this array has five elements, indexed 0 to 4.
    ''' </summary>
    Public Shared gstrAppVersion(4) As String

    ' Global values to set prototype CO index - needed to show that Cos are estimate Cos.
    Public Shared gintPrototypePO As Integer = 1
    ''' <summary>
    ''' These prototype indexes are not consecutive (1 to 4, then 11, 14, 18, 19). They are Shared
    ''' fields, not Consts, so they can be reassigned at runtime.
    ''' </summary>
    Public Shared gintPrototypeSO As Integer = 2
    Public Shared gintPrototypeGR As Integer = 3
    Public Shared gintPrototypeDS As Integer = 4
    Public Shared gintPrototypePI As Integer = 11
    Public Shared gintPrototypeSI As Integer = 14
    Public Shared gintPrototypeEstP As Integer = 18
    Public Shared gintPrototypeEstS As Integer = 19

    ' Currency configuration for quote table
    Public Const gstrFormatUSD As String = "[$$-409]#,##0.00"
    ''' <summary>
    ''' Each format puts a currency symbol and locale tag before "#,##0.00", so 1234.5 shows as
    ''' 1,234.50. The credit-limit format drops the decimals, so the same value shows as 1,235.
    ''' </summary>
    Public Const gstrFormatGBP As String = "[$£-809]#,##0.00"
    Public Const gstrFormatEUR As String = "[$€-2]#,##0.00"

    ' Currency format for contract report
    Public Const gstrFormatCreditLimit As String = "#,##0"

    Public Const gintMaxStatusToCopy As Integer = 4

    ' Separator character for Product Code string
    Public Shared gstrProductCodeSeparator As String = "/"

    Public Shared gstrDummyString As String = ssStrings.ssEncryptionKey()


    ' **************
    ' Contract stuff
    ' **************

    Public Shared gintContractStatusNI As Integer = 0
    ''' <summary>
    ''' Status codes jump from 2 to 10, so code must compare against these named values rather than
    ''' assume a continuous range.
    ''' </summary>
    Public Shared gintContractStatusNU As Integer = 1
    Public Shared gintContractStatusNC As Integer = 2
    Public Shared gintContractStatusFP As Integer = 10
    Public Shared gintContractStatusCL As Integer = 11
    Public Shared gintContractStatusZZ As Integer = 12

    Public Shared gintCoTypeSupplier As Integer = 8
    Public Shared gintCoTypeCustomer As Integer = 4
    Public Shared gintCoTypeAgent As Integer = 1
    Public Shared gintCoTypeShippingAgency As Integer = 11
    Public Shared gintCoTypeShippingLine As Integer = 6
    Public Shared gintCoTypeColdStore As Integer = 7

    ''' <summary>
    ''' Unit of measure codes are four-character zero-padded strings, so they compare as text;
    ''' "0005" does not equal "5".
    ''' </summary>
    Public Shared gstrDefaultOuterUoMCodeForTrader As String = "0009"
    Public Shared gstrDefaultOuterUoMCodeForEstimator As String = "0005"
    Public Shared gstrDefaultInnerUoMCodeForEstimator As String = "0003"

    Public Shared gstrDefaultDepartment As String = "0001"


#Region "Applicaton Information"

    ''' <summary>
    ''' Appends a fixed suffix to the title. An unset title concatenates as empty, giving " V4
    ''' System Files" with a leading space.
    ''' </summary>
    Public Shared Function LocalAppAndVersion() As String
        Return gstrAppTitle & " V4 System Files"
    End Function

#End Region

End Class
