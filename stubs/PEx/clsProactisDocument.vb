' Stand-in of the vendor framework (PEx.Common clsProactisDocument, clsProactisDocumentItem), written from the
' library's call sites: a document header of DSDBA.DOCUMENTS read, and a line of DSDBA.DOCUMENT_ITEMS saved.

Namespace PEx.Common

    ''' <summary>
    ''' Read-only view of one DSDBA.DOCUMENTS header. Set ConnectString and Company, then DocumentNo or
    ''' Reference1, and call Retrieve. Failures go to ErrorMessage.
    ''' </summary>
    Public Class clsProactisDocument

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property DocumentNo As String = ""
        Public Property Reference As String = ""
        Public Property Reference1 As String = ""
        Public Property Reference2 As String = ""
        Public Property Reference3 As String = ""
        Public Property Reference4 As String = ""
        Public Property Reference5 As String = ""
        Public Property Reference6 As String = ""
        Public Property Ledger As String = ""
        Public Property Account As String = ""
        Public Property DocumentCurrency As String = ""
        Public Property DocumentNetValue As Double
        Public Property DocumentExchRate As Double
        Public Property ErrorMessage As String = ""

        ''' <summary>
        ''' blnByReference False: loads the document DocumentNo of Company. True: loads the document of
        ''' Company whose REFERENCE_1 is Reference1 and DOCUMENT_TYPE is strDocumentType, leaving out cancelled
        ''' ones (STATUS 'ZZ'), and sets DocumentNo; when several match, the one with the highest number.
        ''' True when found.
        ''' </summary>
        Public Function Retrieve(ByVal blnByReference As Boolean, Optional ByVal strDocumentType As String = "") As Boolean
            Try
                Dim dt As DataTable
                If blnByReference Then
                    dt = GetTable(ConnectString, "SELECT * FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND REFERENCE_1 = @Ref1" &
                                  " AND DOCUMENT_TYPE = @Type AND ISNULL(STATUS, '') <> 'ZZ'",
                                  "@Company", If(Company, ""), "@Ref1", If(Reference1, ""), "@Type", If(strDocumentType, ""))
                Else
                    dt = GetTable(ConnectString, "SELECT * FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                                  "@Company", If(Company, ""), "@DocNo", If(DocumentNo, ""))
                End If
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "Document " & If(blnByReference, strDocumentType & " for " & Reference1, DocumentNo) & " not found."
                    Return False
                End If
                Dim dr As DataRow = dt.Rows(0)
                For Each drRow As DataRow In dt.Rows
                    If NumberOf(ColStr(drRow, "DOCUMENT_NO")) > NumberOf(ColStr(dr, "DOCUMENT_NO")) Then dr = drRow
                Next
                DocumentNo = ColStr(dr, "DOCUMENT_NO")
                Reference = ColStr(dr, "REFERENCE")
                Reference1 = ColStr(dr, "REFERENCE_1")
                Reference2 = ColStr(dr, "REFERENCE_2")
                Reference3 = ColStr(dr, "REFERENCE_3")
                Reference4 = ColStr(dr, "REFERENCE_4")
                Reference5 = ColStr(dr, "REFERENCE_5")
                Reference6 = ColStr(dr, "REFERENCE_6")
                Ledger = ColStr(dr, "LEDGER")
                Account = ColStr(dr, "ACCOUNT")
                DocumentCurrency = ColStr(dr, "DOCUMENT_CURRENCY")
                DocumentNetValue = ColDbl(dr, "DOCUMENT_NET_VALUE")
                DocumentExchRate = ColDbl(dr, "EXCHANGE_RATE")
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The number at the end of a document number ("SFSI12" gives 12); 0 when there is none.
        ''' </summary>
        Private Shared Function NumberOf(ByVal strDocNo As String) As Long
            Dim lngNo As Long
            Long.TryParse(strDocNo.Substring(LabelLength(strDocNo)), lngNo)
            Return lngNo
        End Function

    End Class

    ''' <summary>
    ''' One line of DSDBA.DOCUMENT_ITEMS, keyed by Company, DocumentNo, ItemId and ReplicaItemSeq. Save inserts
    ''' or updates it. Failures go to ErrorMessage.
    ''' </summary>
    Public Class clsProactisDocumentItem

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property DocumentNo As String = ""
        Public Property ItemId As String = ""
        Public Property ReplicaItemSeq As Integer
        Public Property Description As String = ""
        Public Property Quantity As Double
        Public Property DeliveredQuantity As Double
        Public Property InvoicedQuantity As Double
        Public Property UomCode As String
        Public Property PricePerUomCode As String
        Public Property OuterUoM As String
        Public Property OuterQty As Double
        Public Property InnerQty As Double = 1
        Public Property InnerConvFactor As Double = 1
        Public Property ParentDocumentNo As String
        Public Property ContractItemID As Integer
        Public Property Status As String
        Public Property VatValue As Double
        Public Property StockSublocation As String
        Public Property ErrorMessage As String = ""

        ''' <summary>
        ''' Inserts the line, or updates it when its key exists, writing every property. Document price and
        ''' net value are left to the library's recalculation. strOption (always "") changes nothing. True
        ''' on success.
        ''' </summary>
        Public Function Save(ByVal strOption As String) As Boolean
            Try
                If String.IsNullOrEmpty(DocumentNo) OrElse String.IsNullOrEmpty(ItemId) Then
                    ErrorMessage = "Document number and item id are required."
                    Return False
                End If
                Dim keys = Map("COMPANY", Company, "DOCUMENT_NO", DocumentNo, "ITEM_ID", ItemId, "REPLICA_ITEM_SEQ", ReplicaItemSeq)
                Dim values = Map("DESCRIPTION", Description, "QUANTITY", Quantity, "DELIVERED_QUANTITY", DeliveredQuantity,
                                 "INVOICED_QUANTITY", InvoicedQuantity, "UOM_CODE", UomCode, "PRICE_PER_UOM_CODE", PricePerUomCode,
                                 "OUTER_UOM", OuterUoM, "OUTER_QTY", OuterQty, "INNER_QTY", InnerQty, "INNER_CONV_FACTOR", InnerConvFactor,
                                 "PARENT_DOCUMENT_NO", ParentDocumentNo, "CONTRACT_ITEMID", ContractItemID, "STATUS", Status,
                                 "VAT_VALUE", VatValue, "STOCK_SUBLOCATION", StockSublocation)
                If SaveRow(ConnectString, "DSDBA.DOCUMENT_ITEMS", keys, values) = 1 Then Return True
                ErrorMessage = "Line " & DocumentNo & "/" & ItemId & " was not saved."
                Return False
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
