' Stand-in of the vendor framework (PEx.Common clsDocumentSubItem, clsDocumentSurcharge, clsSurcharge, clsItem),
' written from the library's call sites: record classes of the document system's tables.

Namespace PEx.Common

    ''' <summary>
    ''' One sub-item of PCSDBA.D_DOCUMENT_SUBITEMS, keyed by Company, DocumentNo (full number), ItemId,
    ''' ReplicaItemSeq and SubitemSeq. Save inserts or updates it. Failures go to ErrorMessage.
    ''' </summary>
    Public Class clsDocumentSubItem

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property DocumentNo As String = ""
        Public Property ItemId As String = ""
        Public Property ReplicaItemSeq As Integer
        Public Property SubitemSeq As Integer
        Private mdblPercentage As Double
        Private mblnPercentageSet As Boolean
        ''' <summary>PERCENTAGE; stays NULL unless set.</summary>
        Public Property Percentage As Double
            Get
                Return mdblPercentage
            End Get
            Set(ByVal Value As Double)
                mdblPercentage = Value
                mblnPercentageSet = True
            End Set
        End Property
        Public Property Quantity As Double
        Public Property DeliveredQuantity As Double
        Public Property Description As String
        Public Property Qualifier As String
        Public Property DocumentGrossPrice As Double
        Public Property DocumentClaim As Double
        Public Property DocumentCommission As Double
        Public Property DocumentNetPrice As Double
        Public Property OriginalShippedQuantity As Double
        Public Property LineNo As Integer
        Public Property ContractItemID As Integer
        Public Property ErrorMessage As String = ""

        ''' <summary>
        ''' Inserts the sub-item, or updates it when its key exists. PERCENTAGE stays NULL unless Percentage
        ''' was set. strOption (always "") changes nothing. True on success.
        ''' </summary>
        Public Function Save(ByVal strOption As String) As Boolean
            Try
                If String.IsNullOrEmpty(DocumentNo) OrElse String.IsNullOrEmpty(ItemId) Then
                    ErrorMessage = "Document number and item id are required."
                    Return False
                End If
                Dim keys = Map("COMPANY", Company, "DOCUMENT_NO", DocumentNo, "ITEM_ID", ItemId, "REPLICA_ITEM_SEQ", ReplicaItemSeq,
                               "SUBITEM_SEQ", SubitemSeq)
                Dim values = Map("PERCENTAGE", If(mblnPercentageSet, CObj(mdblPercentage), Nothing), "QUANTITY", Quantity,
                                 "DELIVERED_QUANTITY", DeliveredQuantity, "DESCRIPTION", Description, "QUALIFIER", Qualifier,
                                 "DOCUMENT_GROSS_PRICE", DocumentGrossPrice, "DOCUMENT_CLAIM", DocumentClaim,
                                 "DOCUMENT_COMMISSION", DocumentCommission, "DOCUMENT_NET_PRICE", DocumentNetPrice,
                                 "ORIGINAL_SHIPPED_QUANTITY", OriginalShippedQuantity, "LINE_NO", LineNo, "CONTRACT_ITEMID", ContractItemID)
                If SaveRow(ConnectString, "PCSDBA.D_DOCUMENT_SUBITEMS", keys, values) = 1 Then Return True
                ErrorMessage = "Sub-item " & DocumentNo & "/" & ItemId & "/" & SubitemSeq & " was not saved."
                Return False
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One surcharge of a document in PCSDBA.D_DOCUMENT_SURCHARGES, keyed by Company, DocumentLabel,
    ''' DocumentNo (the number without its label), SurchargeCode and SurchargeReplicaSeq. Failures go to
    ''' ErrorMessage.
    ''' </summary>
    Public Class clsDocumentSurcharge

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property DocumentLabel As String = ""
        Public Property DocumentNo As Integer
        Public Property SurchargeCode As String = ""
        Public Property SurchargeReplicaSeq As Integer
        Public Property SurchargePercentage As Double
        Public Property SurchargeValue As Double
        Public Property SurchargePrice As Double
        Public Property SurchargeQuantity As Double
        Public Property SurchargeDetail As String = ""
        Public Property ErrorMessage As String = ""

        Private Const mstrKeySQL As String = " FROM PCSDBA.D_DOCUMENT_SURCHARGES WHERE COMPANY = @Company AND DOCUMENT_LABEL = @Label" &
            " AND DOCUMENT_NO = @DocNo AND SURCHARGE_CODE = @Code AND SURCHARGE_REPLICA_SEQ = @Seq"

        Private Function KeyParams() As Object()
            Return New Object() {"@Company", If(Company, ""), "@Label", If(DocumentLabel, ""), "@DocNo", DocumentNo,
                                 "@Code", If(SurchargeCode, ""), "@Seq", SurchargeReplicaSeq}
        End Function

        Private Function KeySet() As Boolean
            If String.IsNullOrEmpty(DocumentLabel) OrElse DocumentNo = 0 OrElse String.IsNullOrEmpty(SurchargeCode) Then
                ErrorMessage = "Document label, document number and surcharge code are required."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Loads the surcharge by its key into the value properties. False when the key is unset or no row
        ''' matches.
        ''' </summary>
        Public Function Retrieve() As Boolean
            Try
                If Not KeySet() Then Return False
                Dim dt As DataTable = GetTable(ConnectString, "SELECT *" & mstrKeySQL, KeyParams())
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "Surcharge " & SurchargeCode & " of " & DocumentLabel & DocumentNo & " not found."
                    Return False
                End If
                Dim dr As DataRow = dt.Rows(0)
                SurchargePercentage = ColDbl(dr, "SURCHARGE_PERCENTAGE")
                SurchargeValue = ColDbl(dr, "SURCHARGE_VALUE")
                SurchargePrice = ColDbl(dr, "SURCHARGE_PRICE")
                SurchargeQuantity = ColDbl(dr, "SURCHARGE_QUANTITY")
                SurchargeDetail = ColStr(dr, "SURCHARGE_DETAIL")
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts or updates the surcharge by its key, writing every value column (zeros included). True on
        ''' success.
        ''' </summary>
        Public Function Save() As Boolean
            Try
                If Not KeySet() Then Return False
                Dim keys = Map("COMPANY", Company, "DOCUMENT_LABEL", DocumentLabel, "DOCUMENT_NO", DocumentNo,
                               "SURCHARGE_CODE", SurchargeCode, "SURCHARGE_REPLICA_SEQ", SurchargeReplicaSeq)
                Dim values = Map("SURCHARGE_PERCENTAGE", SurchargePercentage, "SURCHARGE_VALUE", SurchargeValue,
                                 "SURCHARGE_PRICE", SurchargePrice, "SURCHARGE_QUANTITY", SurchargeQuantity,
                                 "SURCHARGE_DETAIL", If(SurchargeDetail, ""))
                If SaveRow(ConnectString, "PCSDBA.D_DOCUMENT_SURCHARGES", keys, values) = 1 Then Return True
                ErrorMessage = "Surcharge " & SurchargeCode & " was not saved."
                Return False
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the surcharge by its key. Returns the rows deleted: 0 on failure or when none matched.
        ''' </summary>
        Public Function Delete() As Integer
            Try
                If Not KeySet() Then Return 0
                Dim intRows As Integer = Execute(ConnectString, "DELETE" & mstrKeySQL, KeyParams())
                If intRows = 0 Then ErrorMessage = "Surcharge " & SurchargeCode & " of " & DocumentLabel & DocumentNo & " not found."
                Return intRows
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return 0
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One surcharge of the master list PCSDBA.M_SURCHARGES, keyed by Company and SurchargeCode.
    ''' </summary>
    Public Class clsSurcharge

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property SurchargeCode As String = ""
        Public Property SurchargeApplication As String = ""
        Public Property ErrorMessage As String = ""

        ''' <summary>
        ''' Loads the surcharge; False when it is not found.
        ''' </summary>
        Public Function Retrieve() As Boolean
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT * FROM PCSDBA.M_SURCHARGES WHERE COMPANY = @Company AND SURCHARGE_CODE = @Code",
                                               "@Company", If(Company, ""), "@Code", If(SurchargeCode, ""))
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "Surcharge " & SurchargeCode & " not found."
                    Return False
                End If
                SurchargeApplication = ColStr(dt.Rows(0), "SURCHARGE_APPLICATION")
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One stock item of the document system's item master (DSDBA.ITEMS), keyed by Company and ItemId.
    ''' </summary>
    Public Class clsItem

        Public Property ConnectString As String = ""
        Public Property Company As String = ""
        Public Property ItemId As String = ""
        Public Property Status As String
        Public Property GoodsOrService As String
        Public Property BatchTracking As String
        Public Property DeactZeroBatch As String
        Public Property TaxCode As String
        Public Property SkuUnits As String
        Public Property StockItem As String
        Public Property StockDescModule As String
        Public Property UomGroup As String
        Public Property AveragePrice As Double
        Public Property FixedPrice As Double
        Public Property AlternativePrice As Double
        Public Property Inspection As String
        Public Property BackOrders As String
        Public Property CarriageItem As String
        Public Property SalesUom As String
        Public Property PurchUom As String
        Public Property GenericItem As String
        Public Property PostCostOfSales As String
        Public Property InsertedBy As String
        Public Property ErrorMessage As String = ""

        Private Const mstrTable As String = "DSDBA.ITEMS"

        ''' <summary>
        ''' Loads the item; False when it does not exist. The two flags (always False, False) change nothing.
        ''' </summary>
        Public Function Retrieve(ByVal blnFlag1 As Boolean, ByVal blnFlag2 As Boolean) As Boolean
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT * FROM " & mstrTable & " WHERE COMPANY = @Company AND ITEM_ID = @ItemId",
                                               "@Company", If(Company, ""), "@ItemId", If(ItemId, ""))
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "Item " & ItemId & " not found."
                    Return False
                End If
                Dim dr As DataRow = dt.Rows(0)
                For Each kv As KeyValuePair(Of String, Object) In Values()
                    If dr.Table.Columns.Contains(kv.Key) AndAlso Not dr.IsNull(kv.Key) Then
                        CallByName(Me, ColumnToProperty(kv.Key), CallType.Let, dr(kv.Key))
                    End If
                Next
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts (or updates) the item and returns its ItemId; "" on failure.
        ''' </summary>
        Public Function Save() As String
            Try
                If String.IsNullOrEmpty(ItemId) Then
                    ErrorMessage = "Item id is required."
                    Return ""
                End If
                If SaveRow(ConnectString, mstrTable, Map("COMPANY", Company, "ITEM_ID", ItemId), Values()) = 1 Then Return ItemId
                ErrorMessage = "Item " & ItemId & " was not saved."
                Return ""
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Column name and value of every property but the key.
        ''' </summary>
        Private Function Values() As Dictionary(Of String, Object)
            Return Map("STATUS", Status, "GOODS_OR_SERVICE", GoodsOrService, "BATCH_TRACKING", BatchTracking,
                       "DEACT_ZERO_BATCH", DeactZeroBatch, "TAX_CODE", TaxCode, "SKU_UNITS", SkuUnits, "STOCK_ITEM", StockItem,
                       "STOCK_DESC_MODULE", StockDescModule, "UOM_GROUP", UomGroup, "AVERAGE_PRICE", AveragePrice,
                       "FIXED_PRICE", FixedPrice, "ALTERNATIVE_PRICE", AlternativePrice, "INSPECTION", Inspection,
                       "BACK_ORDERS", BackOrders, "CARRIAGE_ITEM", CarriageItem, "SALES_UOM", SalesUom, "PURCH_UOM", PurchUom,
                       "GENERIC_ITEM", GenericItem, "POST_COST_OF_SALES", PostCostOfSales, "INSERTED_BY", InsertedBy)
        End Function

        Private Shared Function ColumnToProperty(ByVal strColumn As String) As String
            Return Replace(StrConv(Replace(strColumn, "_", " "), VbStrConv.ProperCase), " ", "")
        End Function

    End Class

End Namespace
