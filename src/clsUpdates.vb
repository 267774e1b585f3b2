' Keeps a contract's documents consistent in DSDBA.DOCUMENTS, DSDBA.DOCUMENT_ITEMS and
' PCSDBA.D_DOCUMENT_SUBITEMS, where the documents of one contract are tied together by
' REFERENCE_1. The two ...FromSubItems functions roll sub-item quantities and prices up into line
' totals on an estimate, a shipment-type document and an invoice. The item and sub-item copy
' helpers refresh one line of a shipment or invoice from the contract's PO, SO or DS document, and
' UpdateShipmentAndInvoiceItemFromContract calls them in a fixed order that ends with those
' roll-ups. CopyContract builds a new header, SO and PO documents, items and sub-items from an
' existing contract, then runs the roll-ups on the result. The other functions each run a few SQL
' statements (deletes, a status reset, a LINE_NO re-sequence, a bank assignment) or keep an audit
' usage counter, and the class holds no state between calls.
Imports System.Windows.Forms

''' <summary>
''' Shared helpers over contract documents, their lines (DSDBA.DOCUMENT_ITEMS) and sub-items
''' (PCSDBA.D_DOCUMENT_SUBITEMS). Each method opens its own connection from dl.ConnectString and only
''' the sub-item replacement uses a transaction. A multi-step method that stops part-way leaves its earlier steps
''' saved.
''' </summary>
Public Class clsUpdates

    ''' <summary>
    ''' Recomputes QUANTITY, DELIVERED_QUANTITY, DOCUMENT_PRICE, DOCUMENT_NET_VALUE and OUTER_QTY on
    ''' the lines of up to three purchase-side documents from their sub-items: the estimate (type
    ''' PO), the document (type GR) and the invoice (type SI). Each document is found by its
    ''' explicit number or, when that argument is empty, by the contract number placed in
    ''' Reference1. blnEstimateOnly is tested before blnInvoiceOnly, so when both are True only the
    ''' estimate is processed. blnFixOQ affects only the estimate pass. No Catch covers the passes,
    ''' so an exception reaches the caller once the Finally has closed the connection.
    ''' </summary>
    Public Shared Function UpdatePurchaseContractFromSubItems( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String, _
        ByVal blnEstimateOnly As Boolean, _
        ByVal blnIncDocUpdate As Boolean, _
        ByVal blnInvoiceOnly As Boolean, _
        Optional ByVal strEstimateNumber As String = "", _
        Optional ByVal strDocumentNumber As String = "", _
        Optional ByVal strInvoiceNumber As String = "", _
        Optional ByVal blnFixOQ As Boolean = False _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String
        Dim cnLook As SqlClient.SqlConnection
        Dim intIndex As Integer
        Dim intIndexSub As Integer
        ' Each document object is filled only in the modes that need it and stays Nothing
        ' otherwise; the passes below reach an object only when its matching blnOK flag is still
        ' True.
        Dim pdEst As PEx.Common.clsProactisDocument = Nothing
        Dim pdDoc As PEx.Common.clsProactisDocument = Nothing
        Dim pdInv As PEx.Common.clsProactisDocument = Nothing
        Dim cmLook As SqlClient.SqlCommand
        Dim daLook As SqlClient.SqlDataAdapter
        Dim dsLook As DataSet
        Dim rowLook As DataRow
        Dim cmLookSub As SqlClient.SqlCommand
        Dim daLookSub As SqlClient.SqlDataAdapter
        Dim dsLookSub As DataSet
        Dim rowLookSub As DataRow
        Dim cbLook As SqlClient.SqlCommandBuilder
        Dim dblQty As Double
        ' Three running totals for the current line, reset for every line: index 0 the converted
        ' ordered quantity, index 1 the converted delivered quantity, index 2 an unconverted sum
        ' that is written to OUTER_QTY. Dim arrTotQty(2) gives indexes 0 to 2.
        Dim arrTotQty(2) As Double
        Dim dblPricePerKg As Double
        ' Holds the sum, over price groups, of converted quantity times the price from
        ' GetItemPricePerKilo. It is later divided by a quantity total to give a weighted average
        ' DOCUMENT_PRICE.
        Dim dblTotWeight As Double
        Dim dblTotalValue As Double
        ' These flags decide which of the three passes run. Each starts True and is cleared when
        ' its document is not wanted or its Retrieve returns False, so one missing document skips
        ' its own pass without stopping the others.
        Dim blnOKEstimate As Boolean = True
        Dim blnOKDocument As Boolean = True
        Dim blnOKInvoice As Boolean = True
        Dim dblInnerQty As Double
        Dim dblConvFactor As Double
        Dim strDeliveryPacking As String
        Dim strPricePer As String
        Dim strOuterUoM As String

        ' The connection is opened before the Try, so a failure to open reaches the caller
        ' directly. Once it is open, the Finally closes it even when a retrieval or SQL step
        ' throws.
        cnLook = New SqlClient.SqlConnection
        cnLook.ConnectionString = dl.ConnectString
        cnLook.Open()
        Try

        ' The estimate is always built and retrieved first, even when invoice-only mode discards
        ' it afterwards.
        pdEst = New PEx.Common.clsProactisDocument
        pdEst.ConnectString = dl.ConnectString
        pdEst.Company = dl.CompanyCode

        'Get estimate
        If strEstimateNumber <> "" Then
            ' With an explicit number, Retrieve(False) loads that document. Otherwise Retrieve is
            ' called with the contract number in Reference1 and the type PO. A False result only
            ' clears blnOKEstimate and shows no message in this purchase version.
            pdEst.DocumentNo = strEstimateNumber
            If pdEst.Retrieve(False) = False Then
                blnOKEstimate = False
            End If
        Else
            pdEst.Reference1 = strContractNo
            If pdEst.Retrieve(True, "PO") = False Then
                blnOKEstimate = False
            End If
        End If

        'Get the other 2 documents
        'Document (goods receipt) could be supplied, otherwise get using contract no.
        'Also, only get document (goods receipt) if told to...

        If blnEstimateOnly Then
            ' Estimate-only mode clears the document and invoice flags and leaves pdDoc and pdInv
            ' as Nothing; the flags protect the passes below from using them.
            blnOKDocument = False
            blnOKInvoice = False
            pdDoc = Nothing
            pdInv = Nothing

        ElseIf blnInvoiceOnly Then
            'Only getting the purchase invoice
            blnOKEstimate = False
            ' Invoice-only mode drops the estimate already retrieved and never builds pdDoc, so
            ' only the invoice pass can run. The invoice is found by strInvoiceNumber, or by
            ' Reference1 with type SI.
            blnOKDocument = False
            pdEst = Nothing
            pdDoc = Nothing
            pdInv = New PEx.Common.clsProactisDocument
            pdInv.ConnectString = dl.ConnectString
            pdInv.Company = dl.CompanyCode
            If strInvoiceNumber <> "" Then
                pdInv.DocumentNo = strInvoiceNumber
                If pdInv.Retrieve(False) = False Then
                    blnOKInvoice = False
                End If
            Else
                pdInv.Reference1 = strContractNo
                If pdInv.Retrieve(True, "SI") = False Then
                    blnOKInvoice = False
                End If
            End If

        Else

            ' Default mode retrieves both the GR document and the SI invoice, each by its explicit
            ' number when one is given and by contract reference otherwise. A failed lookup
            ' switches off only its own pass.
            pdDoc = New PEx.Common.clsProactisDocument
            pdDoc.ConnectString = dl.ConnectString
            pdDoc.Company = dl.CompanyCode
            If strDocumentNumber <> "" Then
                pdDoc.DocumentNo = strDocumentNumber
                If pdDoc.Retrieve(False) = False Then
                    blnOKDocument = False
                End If
            Else
                pdDoc.Reference1 = strContractNo
                If pdDoc.Retrieve(True, "GR") = False Then
                    blnOKDocument = False
                End If
            End If

            pdInv = New PEx.Common.clsProactisDocument
            pdInv.ConnectString = dl.ConnectString
            pdInv.Company = dl.CompanyCode
            If strInvoiceNumber <> "" Then
                pdInv.DocumentNo = strInvoiceNumber
                If pdInv.Retrieve(False) = False Then
                    blnOKInvoice = False
                End If
            Else
                pdInv.Reference1 = strContractNo
                If pdInv.Retrieve(True, "SI") = False Then
                    blnOKInvoice = False
                End If
            End If

        End If

        ' Using disposes the already open connection at End Using, and every SqlCommand in the
        ' three passes is created on it.
        Using cnLook

            ' Document pass. The GR document's lines are loaded into a DataSet in ITEM_ID,
            ' REPLICA_ITEM_SEQ order so that edited rows can be written back through a command
            ' builder.
            If blnOKDocument Then
                'Do the document
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                ' The SELECT lists every column the roll-up writes plus the packaging columns it
                ' reads. A SqlCommandBuilder can only generate an UPDATE for columns that appear
                ' in its adapter's SELECT.
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                ' If(..., "") passes an empty string when DocumentNo is Nothing. A parameter whose
                ' value is Nothing would be reported by the server as not supplied.
                cmLook.Parameters.AddWithValue("@DocNo", If(pdDoc.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                ' The command builder created just above supplies the UPDATE that daLook.Update
                ' uses. Update is called once per line inside the loop, and the adapter accepts
                ' each row it writes, so each call sends only the line just changed.
                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        ' Sub-items are summed per distinct combination of gross price, claim and
                        ' commission. Each row of the result is one price group: column 0 is
                        ' summed QUANTITY, column 1 summed DELIVERED_QUANTITY, and columns 2 to 4
                        ' are the three grouping values. The price helpers then run once per
                        ' group, not once per sub-item.
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        ' A fresh command and DataSet are built for every line because the key
                        ' values change on each pass of the loop.
                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        ' In this pass the sub-item key comes from the line itself, so each GR
                        ' line reads only its own sub-items.
                        cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        ' Totals are reset for every line. Without the reset, the previous line's
                        ' sums would carry into the next one.
                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        ' Null packaging columns fall back to fixed codes, and INNER_QTY and
                        ' INNER_CONV_FACTOR fall back to 1, before they are passed to the
                        ' clsCalculations helpers.
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                ' Both sums are converted with GetItemQuantity, using the line's
                                ' packaging values and gcSTASS.PoundsPerKilo. The ordered quantity
                                ' is converted first and then dblQty is overwritten by the
                                ' converted delivered quantity, so the price and value steps below
                                ' use delivered quantity in this pass.
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(1), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(1) += dblQty

                                ' The price is recomputed for each group from its gross price,
                                ' claim and commission, and the weighted sum adds delivered
                                ' quantity times that price. Example: groups delivering 10 at 2.0
                                ' and 30 at 3.0 give 20 + 90 = 110 over a delivered total of 40,
                                ' so DOCUMENT_PRICE becomes 2.75.
                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                dblTotWeight += dblQty * dblPricePerKg

                                ' GetLineValue is given the same delivered quantity and price
                                ' together with claim and commission. The value for each group is
                                ' added into the line's net value.
                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' OUTER_QTY gets the DELIVERED_QUANTITY sum as stored, added
                                ' without GetItemQuantity conversion.
                                arrTotQty(2) += rowLookSub(1)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)
                            ' The line is overwritten even when it has no sub-items. An empty
                            ' group table leaves every total at 0, so QUANTITY,
                            ' DELIVERED_QUANTITY, DOCUMENT_PRICE, DOCUMENT_NET_VALUE and OUTER_QTY
                            ' all become 0.
                            rowLook("DELIVERED_QUANTITY") = arrTotQty(1)

                            'Doc price in contract
                            If arrTotQty(1) = 0 Then
                                ' Dividing a Double by a zero delivered total would give Infinity
                                ' or NaN, so the price is set to 0 instead.
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(1)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With

            End If

            ' Estimate pass. Lines are recalculated the same way, but the sub-items come from the
            ' GR document when the document pass was enabled, so the estimate totals follow that
            ' document. Otherwise each line reads the estimate's own sub-items.
            If blnOKEstimate Then
                'Do the estimate
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                ' The estimate's own number selects its lines. Invoice-only mode has already
                ' cleared blnOKEstimate, so pdEst is never Nothing at this point.
                cmLook.Parameters.AddWithValue("@DocNo", If(pdEst.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        ' With blnOKDocument the key is pdDoc's number plus this estimate line's
                        ' ITEM_ID and REPLICA_ITEM_SEQ. An estimate line that has no matching GR
                        ' sub-items therefore gets all-zero totals.
                        If blnOKDocument Then
                            cmLookSub.Parameters.AddWithValue("@DocNo", If(pdDoc.DocumentNo, ""))
                        Else
                            cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        End If
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                'NB for estimate, calculation must be reversed as quantity and delivered qty in subitems entered
                                'as negatives (as with Sales Order)

                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(1), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(1) += dblQty

                                ' The delivered quantity is converted before the ordered quantity
                                ' here, the reverse of the document pass. So dblQty holds the
                                ' converted ordered quantity when price and value are computed,
                                ' and the price is averaged over arrTotQty(0).
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                ' Example for this pass: converted ordered quantities 20 at 1.5
                                ' and 20 at 2.5 give 30 + 50 = 80 over an ordered total of 40, so
                                ' DOCUMENT_PRICE becomes 2.0.
                                dblTotWeight += dblQty * dblPricePerKg

                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' OUTER_QTY is rebuilt only when blnFixOQ is set, and then from
                                ' the QUANTITY sum as stored. Otherwise the stored OUTER_QTY is
                                ' written back unchanged.
                                If blnFixOQ Then arrTotQty(2) += rowLookSub(0)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)
                            rowLook("DELIVERED_QUANTITY") = arrTotQty(1)

                            'Doc price in contract
                            If arrTotQty(0) = 0 Then
                                ' A zero ordered total gives price 0 rather than a Double division
                                ' by zero.
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(0)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            If blnFixOQ Then rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With


            End If

            ' Invoice pass. Only QUANTITY, DOCUMENT_PRICE, DOCUMENT_NET_VALUE and OUTER_QTY are
            ' written, so DELIVERED_QUANTITY and INVOICED_QUANTITY keep their stored values.
            If blnOKInvoice Then
                'Do the invoice
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                ' Lines are taken from the invoice retrieved above, either by explicit number or
                ' by contract reference.
                cmLook.Parameters.AddWithValue("@DocNo", If(pdInv.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        ' Invoice lines read their own sub-items and never the GR document's.
                        cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                ' Only the ordered sum in column 0 is converted here, and it
                                ' drives the price and value for the group.
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                dblTotWeight += dblQty * dblPricePerKg

                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' Unlike the estimate pass, OUTER_QTY is always rebuilt here from
                                ' the QUANTITY sum as stored, whatever blnFixOQ says.
                                arrTotQty(2) += rowLookSub(0)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)

                            'Doc price in contract
                            If arrTotQty(0) = 0 Then
                                ' A zero ordered total gives price 0 rather than a division by
                                ' zero.
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(0)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With

            End If

        End Using

        'Tidy up
        daLook = Nothing
        dsLook = Nothing
        daLookSub = Nothing
        dsLookSub = Nothing
        If blnIncDocUpdate Then
        End If
        pdEst = Nothing
        pdDoc = Nothing

        Finally
        ' Close runs on both the normal and the exception path. After End Using has disposed the
        ' connection it has no further effect.
        cnLook.Close()
        End Try

        ' This is reached only when nothing above threw. True therefore means the method ran to
        ' the end, not that any document was found, because a failed Retrieve just skips its pass.
        blnOK = True

        Try
        Catch exCon As Exception
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Sales counterpart of UpdatePurchaseContractFromSubItems, with the same arguments and the
    ''' same three passes. Here the estimate has type SO, the document DS and the invoice SI. It
    ''' also shows a message box when the estimate cannot be loaded, and it writes
    ''' INVOICED_QUANTITY, equal to the converted delivered total, in the document and estimate
    ''' passes.
    ''' </summary>
    Public Shared Function UpdateSalesContractFromSubItems( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String, _
        ByVal blnEstimateOnly As Boolean, _
        ByVal blnIncDocUpdate As Boolean, _
        ByVal blnInvoiceOnly As Boolean, _
        Optional ByVal strEstimateNumber As String = "", _
        Optional ByVal strDocumentNumber As String = "", _
        Optional ByVal strInvoiceNumber As String = "", _
        Optional ByVal blnFixOQ As Boolean = False _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String
        Dim cnLook As SqlClient.SqlConnection
        Dim intIndex As Integer
        Dim intIndexSub As Integer
        Dim pdEst As PEx.Common.clsProactisDocument = Nothing
        Dim pdDoc As PEx.Common.clsProactisDocument = Nothing
        Dim pdInv As PEx.Common.clsProactisDocument = Nothing
        Dim cmLook As SqlClient.SqlCommand
        Dim daLook As SqlClient.SqlDataAdapter
        Dim dsLook As DataSet
        Dim rowLook As DataRow
        Dim cmLookSub As SqlClient.SqlCommand
        Dim daLookSub As SqlClient.SqlDataAdapter
        Dim dsLookSub As DataSet
        Dim rowLookSub As DataRow
        Dim cbLook As SqlClient.SqlCommandBuilder
        Dim dblQty As Double
        Dim arrTotQty(2) As Double
        Dim dblPricePerKg As Double
        Dim dblTotWeight As Double
        Dim dblTotalValue As Double
        Dim blnOKEstimate As Boolean = True
        Dim blnOKDocument As Boolean = True
        Dim blnOKInvoice As Boolean = True
        Dim dblInnerQty As Double
        Dim dblConvFactor As Double
        Dim strDeliveryPacking As String
        Dim strPricePer As String
        Dim strOuterUoM As String

        cnLook = New SqlClient.SqlConnection
        cnLook.ConnectionString = dl.ConnectString
        cnLook.Open()
        Try

        pdEst = New PEx.Common.clsProactisDocument
        pdEst.ConnectString = dl.ConnectString
        pdEst.Company = dl.CompanyCode

        'Get estimate
        If strEstimateNumber <> "" Then
            pdEst.DocumentNo = strEstimateNumber
            If pdEst.Retrieve(False) = False Then
                blnOKEstimate = False
                ' The failure is shown to the user but does not stop the method, so the document
                ' and invoice passes still run.
                MessageBox.Show("Error loading sales estimate for update!" & vbNewLine & pdEst.ErrorMessage, LocalAppAndVersion(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            pdEst.Reference1 = strContractNo
            If pdEst.Retrieve(True, "SO") = False Then
                blnOKEstimate = False
                MessageBox.Show("Error loading sales contract for update!" & vbNewLine & pdEst.ErrorMessage, LocalAppAndVersion(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        'Get the other 2 documents
        'Document (goods receipt) could be supplied, otherwise get using contract no.
        'Also, only get document (goods receipt) if told to...

        If blnEstimateOnly Then
            ' Estimate-only mode, exactly as in the purchase version: only the estimate pass can
            ' run.
            blnOKDocument = False
            blnOKInvoice = False
            pdDoc = Nothing
            pdInv = Nothing

        ElseIf blnInvoiceOnly Then
            'Only getting the sales invoice
            blnOKEstimate = False
            blnOKDocument = False
            pdEst = Nothing
            pdDoc = Nothing
            ' The invoice is looked up by number or by contract reference with type SI. A failed
            ' invoice lookup shows no message, unlike the estimate lookup.
            pdInv = New PEx.Common.clsProactisDocument
            pdInv.ConnectString = dl.ConnectString
            pdInv.Company = dl.CompanyCode
            If strInvoiceNumber <> "" Then
                pdInv.DocumentNo = strInvoiceNumber
                If pdInv.Retrieve(False) = False Then
                    blnOKInvoice = False
                End If
            Else
                pdInv.Reference1 = strContractNo
                If pdInv.Retrieve(True, "SI") = False Then
                    blnOKInvoice = False
                End If
            End If

        Else
            pdDoc = New PEx.Common.clsProactisDocument
            pdDoc.ConnectString = dl.ConnectString
            pdDoc.Company = dl.CompanyCode
            If strDocumentNumber <> "" Then
                pdDoc.DocumentNo = strDocumentNumber
                If pdDoc.Retrieve(False) = False Then
                    blnOKDocument = False
                End If
            Else
                pdDoc.Reference1 = strContractNo
                ' With no explicit number, the sales document is looked up by type DS, where the
                ' purchase version uses GR.
                If pdDoc.Retrieve(True, "DS") = False Then
                    blnOKDocument = False
                End If
            End If

            pdInv = New PEx.Common.clsProactisDocument
            pdInv.ConnectString = dl.ConnectString
            pdInv.Company = dl.CompanyCode
            If strInvoiceNumber <> "" Then
                pdInv.DocumentNo = strInvoiceNumber
                If pdInv.Retrieve(False) = False Then
                    blnOKInvoice = False
                End If
            Else
                pdInv.Reference1 = strContractNo
                If pdInv.Retrieve(True, "SI") = False Then
                    blnOKInvoice = False
                End If
            End If
        End If

        ' Every command in the three passes runs on this one connection, which End Using disposes.
        Using cnLook

            ' Document pass over the DS lines: converted ordered and delivered totals, a price
            ' weighted by delivered quantity, and the summed line value.
            If blnOKDocument Then
                'Do the document
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                cmLook.Parameters.AddWithValue("@DocNo", If(pdDoc.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        ' Each DS line is summed from its own sub-items, grouped by gross price,
                        ' claim and commission.
                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                ' Ordered is converted before delivered, so price and value use
                                ' the delivered quantity, and DOCUMENT_PRICE is averaged over
                                ' arrTotQty(1).
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(1), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(1) += dblQty

                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                dblTotWeight += dblQty * dblPricePerKg

                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' OUTER_QTY is built from the DELIVERED_QUANTITY sum as stored.
                                arrTotQty(2) += rowLookSub(1)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)
                            rowLook("DELIVERED_QUANTITY") = arrTotQty(1)
                            ' INVOICED_QUANTITY gets the same converted delivered total, so the
                            ' two columns are equal on each DS line this pass writes.
                            rowLook("INVOICED_QUANTITY") = arrTotQty(1)

                            'Doc price in contract
                            If arrTotQty(1) = 0 Then
                                ' A zero delivered total gives price 0 instead of a division by
                                ' zero.
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(1)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With

            End If

            ' Estimate pass. It reads the DS sub-items when the document pass was enabled and the
            ' estimate's own sub-items otherwise, as in the purchase version.
            If blnOKEstimate Then
                'Do the estimate
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                cmLook.Parameters.AddWithValue("@DocNo", If(pdEst.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        ' The DS document number is combined with this estimate line's ITEM_ID and
                        ' REPLICA_ITEM_SEQ. A line with no matching DS sub-items gets zero totals.
                        If blnOKDocument Then
                            cmLookSub.Parameters.AddWithValue("@DocNo", If(pdDoc.DocumentNo, ""))
                        Else
                            cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        End If
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                'NB for estimate, calculation must be reversed as quantity and delivered qty in subitems entered
                                'as negatives (as with Sales Order)

                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(1), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(1) += dblQty

                                ' The ordered quantity is converted last, so it is what drives
                                ' price and value, and the average below divides by arrTotQty(0).
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                dblTotWeight += dblQty * dblPricePerKg

                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' OUTER_QTY is only summed and written when blnFixOQ is True.
                                If blnFixOQ Then arrTotQty(2) += rowLookSub(0)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)
                            rowLook("DELIVERED_QUANTITY") = arrTotQty(1)
                            ' Estimate lines also get INVOICED_QUANTITY equal to the converted
                            ' delivered total.
                            rowLook("INVOICED_QUANTITY") = arrTotQty(1)

                            'Doc price in contract
                            If arrTotQty(0) = 0 Then
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                ' Example: converted ordered quantities 10 at 4.0 and 30 at 2.0
                                ' give 40 + 60 = 100 over 40, so the price is 2.5.
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(0)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            If blnFixOQ Then rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With

            End If

            ' Invoice pass. QUANTITY, DOCUMENT_PRICE, DOCUMENT_NET_VALUE and OUTER_QTY are written
            ' from the invoice's own sub-items, and DELIVERED_QUANTITY and INVOICED_QUANTITY are
            ' left as stored.
            If blnOKInvoice Then
                'Do the invoice
                strSQL = "SELECT DOCUMENT_NO,"
                strSQL += vbNewLine
                strSQL += " ITEM_ID,"
                strSQL += vbNewLine
                strSQL += " REPLICA_ITEM_SEQ,"
                strSQL += vbNewLine
                strSQL += " QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DELIVERED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " INVOICED_QUANTITY,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_PRICE,"
                strSQL += vbNewLine
                strSQL += " DOCUMENT_NET_VALUE,"
                strSQL += vbNewLine
                strSQL += " PRICE_PER_UOM_CODE,"
                strSQL += vbNewLine
                strSQL += " OUTER_QTY,"
                strSQL += vbNewLine
                strSQL += " OUTER_UOM,"
                strSQL += vbNewLine
                strSQL += " INNER_QTY,"
                strSQL += vbNewLine
                strSQL += " INNER_CONV_FACTOR,"
                strSQL += vbNewLine
                strSQL += " UOM_CODE"
                strSQL += vbNewLine
                strSQL += " FROM DSDBA.DOCUMENT_ITEMS"
                strSQL += vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo"
                strSQL += vbNewLine
                strSQL += " ORDER BY ITEM_ID, REPLICA_ITEM_SEQ"

                'Create Command Object
                cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
                cmLook.Parameters.AddWithValue("@DocNo", If(pdInv.DocumentNo, ""))
                'Create Adapater
                daLook = New SqlClient.SqlDataAdapter
                'Create DataSet
                dsLook = New DataSet("dsItems")
                'SelectCommand
                daLook.SelectCommand = cmLook
                'Fill DataSet
                daLook.Fill(dsLook, "Items")
                'Create Command Builder - used to do updates
                cbLook = New SqlClient.SqlCommandBuilder(daLook)

                With dsLook.Tables(0)

                    For intIndex = 0 To .Rows.Count - 1

                        rowLook = dsLook.Tables(0).Rows(intIndex)

                        'Document rows...set up sub-items datadapter first (for subitem quantity)

                        strSQL = "SELECT SUM(QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " SUM(DELIVERED_QUANTITY),"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"
                        strSQL += vbNewLine
                        strSQL += " FROM PCSDBA.D_DOCUMENT_SUBITEMS"
                        strSQL += vbNewLine
                        strSQL += " WHERE DOCUMENT_NO = @DocNo"
                        strSQL += vbNewLine
                        strSQL += " AND ITEM_ID = @ItemID"
                        strSQL += vbNewLine
                        strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
                        strSQL += vbNewLine
                        strSQL += " GROUP BY DOCUMENT_GROSS_PRICE,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_CLAIM,"
                        strSQL += vbNewLine
                        strSQL += " DOCUMENT_COMMISSION"

                        cmLookSub = New SqlClient.SqlCommand(strSQL, cnLook)
                        ' The invoice line's own DOCUMENT_NO keys the sub-item lookup.
                        cmLookSub.Parameters.AddWithValue("@DocNo", rowLook("DOCUMENT_NO"))
                        cmLookSub.Parameters.AddWithValue("@ItemID", rowLook("ITEM_ID"))
                        cmLookSub.Parameters.AddWithValue("@RIS", rowLook("REPLICA_ITEM_SEQ"))
                        daLookSub = New SqlClient.SqlDataAdapter
                        dsLookSub = New DataSet("dsSubItems")
                        daLookSub.SelectCommand = cmLookSub
                        daLookSub.Fill(dsLookSub, "SubItems")

                        arrTotQty(0) = 0   'pcs qty
                        arrTotQty(1) = 0   'delivered qty
                        arrTotQty(2) = 0   'outer qty

                        dblPricePerKg = 0
                        dblTotWeight = 0
                        dblTotalValue = 0

                        'We need some item specific values:
                        If rowLook.IsNull("OUTER_UOM") Then strOuterUoM = "0005" Else strOuterUoM = rowLook("OUTER_UOM")
                        If rowLook.IsNull("INNER_QTY") Then dblInnerQty = 1 Else dblInnerQty = rowLook("INNER_QTY")
                        If rowLook.IsNull("INNER_CONV_FACTOR") Then dblConvFactor = 1 Else dblConvFactor = rowLook("INNER_CONV_FACTOR")
                        If rowLook.IsNull("UOM_CODE") Then strDeliveryPacking = "0003" Else strDeliveryPacking = rowLook("UOM_CODE")
                        If rowLook.IsNull("PRICE_PER_UOM_CODE") Then strPricePer = "0003" Else strPricePer = rowLook("PRICE_PER_UOM_CODE")

                        With dsLookSub.Tables(0)
                            'Now loop through sub-items
                            For intIndexSub = 0 To .Rows.Count - 1

                                rowLookSub = dsLookSub.Tables(0).Rows(intIndexSub)

                                ' Only the ordered sum is converted, and it is used for price and
                                ' value.
                                dblQty = PEx.Common.clsCalculations.GetItemQuantity(dl, rowLookSub(0), strOuterUoM, dblInnerQty, dblConvFactor, strDeliveryPacking, gcSTASS.PoundsPerKilo)
                                arrTotQty(0) += dblQty

                                dblPricePerKg = PEx.Common.clsCalculations.GetItemPricePerKilo(dl, rowLookSub(2), rowLookSub(3), rowLookSub(4), strDeliveryPacking, strOuterUoM, strPricePer, False, gcSTASS.PoundsPerKilo)
                                dblTotWeight += dblQty * dblPricePerKg

                                dblTotalValue += PEx.Common.clsCalculations.GetLineValue(dl, True, dblQty, dblPricePerKg, rowLookSub(3), rowLookSub(4), strPricePer, dblInnerQty, dblConvFactor, strDeliveryPacking, _
                                    False, gcSTASS.PoundsPerKilo)

                                ' OUTER_QTY is always rebuilt from the QUANTITY sum as stored.
                                arrTotQty(2) += rowLookSub(0)

                            Next intIndexSub

                            'Delivered qty
                            rowLook("QUANTITY") = arrTotQty(0)

                            'Doc price in contract
                            If arrTotQty(0) = 0 Then
                                rowLook("DOCUMENT_PRICE") = 0
                            Else
                                rowLook("DOCUMENT_PRICE") = dblTotWeight / arrTotQty(0)
                            End If

                            'And line value
                            rowLook("DOCUMENT_NET_VALUE") = dblTotalValue

                            'Outer (pack) qty
                            rowLook("OUTER_QTY") = arrTotQty(2)

                            'Now save the item line back to the database
                            daLook.Update(dsLook, "Items")

                        End With

                    Next intIndex

                End With

            End If


        End Using

        'Tidy up
        daLook = Nothing
        dsLook = Nothing
        daLookSub = Nothing
        dsLookSub = Nothing
        If blnIncDocUpdate Then
        End If
        pdEst = Nothing
        pdDoc = Nothing
        pdInv = Nothing

        Finally
        cnLook.Close()
        End Try

        ' As in the purchase version, True only says the method ran to the end; exceptions from
        ' the passes reach the caller.
        blnOK = True

        Try
        Catch exCon As Exception
        End Try

        Return blnOK

    End Function


    ''' <summary>
    ''' Copies SUBITEM_SEQ, plus the four price columns for DS and GR documents, from a contract's
    ''' SO or PO sub-items onto the sub-items of its documents of type strDocType. A target sub-item
    ''' is paired with a source sub-item that has the same ITEM_ID, REPLICA_ITEM_SEQ and
    ''' DESCRIPTION, both documents having REFERENCE_1 equal to strContractNo. It returns True only
    ''' when at least one row changed; any exception is caught and gives False.
    ''' </summary>
    Public Shared Function FixUpDocument( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String, _
        ByVal strDocType As String _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim intItems As Integer = 0
        Dim strSQL As String

        ' The connection is opened outside the Try, so a failure to open reaches the caller. Every
        ' later exception is caught.
        Dim cnCommand As New SqlClient.SqlConnection
        cnCommand.ConnectionString = dl.ConnectString
        cnCommand.Open()

        Try
            Dim cmCommand As SqlClient.SqlCommand

            Using cnCommand

                cmCommand = New SqlClient.SqlCommand

                With cmCommand
                    .Connection = cnCommand

                    'Set SQL
                    strSQL = "UPDATE PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    strSQL += " SET SUBITEM_SEQ = DSI.SUBITEM_SEQ" & vbNewLine
                    ' For SI only SUBITEM_SEQ is copied. Any type other than DS, GR or SI also
                    ' gets just SUBITEM_SEQ.
                    Select Case strDocType
                        Case "DS", "GR"
                            strSQL += "," & vbNewLine
                            strSQL += " DOCUMENT_GROSS_PRICE = DSI.DOCUMENT_GROSS_PRICE," & vbNewLine
                            strSQL += " DOCUMENT_COMMISSION = DSI.DOCUMENT_COMMISSION," & vbNewLine
                            strSQL += " DOCUMENT_CLAIM = DSI.DOCUMENT_CLAIM," & vbNewLine
                            strSQL += " DOCUMENT_NET_PRICE = DSI.DOCUMENT_NET_PRICE" & vbNewLine
                        Case "SI"
                            'do nout
                    End Select

                    ' The line starts with --, so the server ignores the rest of it up to the
                    ' newline, and the FROM clause that follows completes the UPDATE.
                    strSQL += " --SELECT D.REFERENCE_1, DSI.* " & vbNewLine
                    ' The unaliased DOCUMENTS and DOCUMENT_ITEMS are the target side. D, DI and
                    ' DSI are a second copy of the same tables that supplies the values.
                    strSQL += " FROM DSDBA.DOCUMENTS " & vbNewLine
                    strSQL += " INNER JOIN DSDBA.DOCUMENT_ITEMS " & vbNewLine
                    strSQL += " ON DSDBA.DOCUMENTS.DOCUMENT_NO = DSDBA.DOCUMENT_ITEMS.DOCUMENT_NO" & vbNewLine
                    strSQL += " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    strSQL += " ON DSDBA.DOCUMENT_ITEMS.DOCUMENT_NO = PCSDBA.D_DOCUMENT_SUBITEMS.DOCUMENT_NO" & vbNewLine
                    strSQL += " AND DSDBA.DOCUMENT_ITEMS.ITEM_ID = PCSDBA.D_DOCUMENT_SUBITEMS.ITEM_ID" & vbNewLine
                    strSQL += " AND DSDBA.DOCUMENT_ITEMS.REPLICA_ITEM_SEQ = PCSDBA.D_DOCUMENT_SUBITEMS.REPLICA_ITEM_SEQ" & vbNewLine
                    strSQL += " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
                    ' Joining on REFERENCE_1 alone pairs every document of the contract with every
                    ' other one. The type tests and the item, sequence and description tests in
                    ' the WHERE narrow this to the intended source rows.
                    strSQL += " ON D.REFERENCE_1 = DSDBA.DOCUMENTS.REFERENCE_1" & vbNewLine
                    strSQL += " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbNewLine
                    strSQL += " ON D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbNewLine
                    strSQL += " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSI" & vbNewLine
                    strSQL += " ON DI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbNewLine
                    strSQL += " AND DI.ITEM_ID = DSI.ITEM_ID" & vbNewLine
                    strSQL += " AND DI.REPLICA_ITEM_SEQ = DSI.REPLICA_ITEM_SEQ" & vbNewLine
                    strSQL += " WHERE DSDBA.DOCUMENTS.DOCUMENT_TYPE = @DocType" & vbNewLine
                    ' DS and SI take their values from the SO, and GR from the PO. For any other
                    ' strDocType no type is set on D, so D can be any document with that
                    ' reference, including the target itself.
                    Select Case strDocType
                        Case "DS", "SI"
                            strSQL += " AND D.DOCUMENT_TYPE = 'SO'" & vbNewLine
                        Case "GR"
                            strSQL += " AND D.DOCUMENT_TYPE = 'PO'" & vbNewLine
                    End Select
                    strSQL += " AND DSDBA.DOCUMENT_ITEMS.ITEM_ID = DI.ITEM_ID" & vbNewLine
                    strSQL += " AND DSDBA.DOCUMENT_ITEMS.REPLICA_ITEM_SEQ = DI.REPLICA_ITEM_SEQ" & vbNewLine
                    ' Matching on DESCRIPTION is what ties a target sub-item to a source sub-item.
                    ' If several source sub-items of the item share a description, SQL Server does
                    ' not define which one supplies the values.
                    strSQL += " AND PCSDBA.D_DOCUMENT_SUBITEMS.DESCRIPTION = DSI.DESCRIPTION" & vbNewLine
                    strSQL += " AND D.REFERENCE_1 = @ContractNo"
                    .CommandText = strSQL
                    .Parameters.AddWithValue("@DocType", If(strDocType, ""))
                    .Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))

                    'Execute
                    intItems = .ExecuteNonQuery

                    'All fine
                    If intItems > 0 Then blnOK = True

                End With

            End Using

        Catch ex As Exception
        End Try

        cnCommand.Close()

        Return blnOK

    End Function

    ''' <summary>
    ''' Deletes the DOCUMENT_ITEMS lines tied to one contract item, limited to documents whose type
    ''' is in strDocTypes. It returns the number of lines removed, or 0 when the statement threw.
    ''' Sub-items in PCSDBA.D_DOCUMENT_SUBITEMS are not touched; DeleteSubItemsForContractItem
    ''' handles those.
    ''' </summary>
    Public Shared Function DeleteDocItemsForContractItem( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal intContractItemID As Integer, _
        ByVal strDocTypes As String _
        ) As Integer

        Dim intItems As Integer = 0
        Dim strSQL As String

        Dim cnCommand As New SqlClient.SqlConnection
        cnCommand.ConnectionString = dl.ConnectString
        cnCommand.Open()

        Try
            Dim cmCommand As SqlClient.SqlCommand

            Using cnCommand

                cmCommand = New SqlClient.SqlCommand

                With cmCommand
                    .Connection = cnCommand

                    'Set SQL
                    strSQL = "DELETE FROM DSDBA.DOCUMENT_ITEMS" & vbNewLine
                    strSQL += " WHERE CONTRACT_ITEMID = @ContractItemID" & vbNewLine
                    ' strDocTypes is appended as SQL text directly after IN, so it must already be
                    ' a complete parenthesised list such as ('DS','SI'). The subquery finds each
                    ' line's own document type; a line whose document row is missing gets NULL,
                    ' which IN never matches, so that line is kept.
                    strSQL += " AND (SELECT DOCUMENT_TYPE FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = DSDBA.DOCUMENT_ITEMS.DOCUMENT_NO) IN " & strDocTypes
                    .CommandText = strSQL
                    .Parameters.AddWithValue("@ContractItemID", intContractItemID)

                    'Execute
                    intItems = .ExecuteNonQuery

                End With

            End Using

        Catch ex As Exception
        End Try

        cnCommand.Close()

        Return intItems

    End Function

    ''' <summary>
    ''' Deletes sub-items in one of four ways chosen by blnForce and strInvoiceNo. It returns the
    ''' row count, or 0 after an exception.
    ''' </summary>
    Public Shared Function DeleteSubItemsForContractItem( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal intContractItemID As Integer, _
        ByVal strDocTypes As String, _
        Optional ByVal strInvoiceNo As String = "", _
        Optional ByVal blnForce As Boolean = False _
        ) As Integer

        Dim intItems As Integer = 0
        Dim strSQL As String

        Dim cnCommand As New SqlClient.SqlConnection
        cnCommand.ConnectionString = dl.ConnectString
        cnCommand.Open()

        Try
            Dim cmCommand As SqlClient.SqlCommand

            Using cnCommand

                cmCommand = New SqlClient.SqlCommand

                With cmCommand
                    .Connection = cnCommand

                    'Set SQL
                    strSQL = "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    ' With blnForce the contract item filter is dropped. A given strInvoiceNo then
                    ' removes every sub-item of that document; without one, every sub-item of
                    ' every document whose type is in strDocTypes is removed.
                    If blnForce Then
                        If strInvoiceNo <> "" Then
                            strSQL += " WHERE DOCUMENT_NO = @InvoiceNo" & vbNewLine
                        Else
                            ' As in DeleteDocItemsForContractItem, strDocTypes must be a ready
                            ' parenthesised SQL list, because it is joined to the text directly.
                            strSQL += " WHERE (SELECT DOCUMENT_TYPE FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = PCSDBA.D_DOCUMENT_SUBITEMS.DOCUMENT_NO) IN " & strDocTypes
                        End If
                    Else
                        ' Without blnForce, the contract item always narrows the delete, and then
                        ' either the single document or the type list narrows it further.
                        strSQL += " WHERE CONTRACT_ITEMID = @ContractItemID" & vbNewLine
                        If strInvoiceNo <> "" Then
                            strSQL += " AND DOCUMENT_NO = @InvoiceNo" & vbNewLine
                        Else
                            strSQL += " AND (SELECT DOCUMENT_TYPE FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = PCSDBA.D_DOCUMENT_SUBITEMS.DOCUMENT_NO) IN " & strDocTypes
                        End If
                    End If
                    .CommandText = strSQL
                    ' Both parameters are added whichever branch built the SQL. The server accepts
                    ' parameters that the statement does not reference.
                    .Parameters.AddWithValue("@InvoiceNo", If(strInvoiceNo, ""))
                    .Parameters.AddWithValue("@ContractItemID", intContractItemID)

                    'Execute
                    intItems = .ExecuteNonQuery

                End With

            End Using

        Catch ex As Exception
        End Try

        cnCommand.Close()

        Return intItems

    End Function

    ''' <summary>
    ''' Removes the '[Count]' sub-items filed under ITEM_ID 'Estimate' from a document and from its
    ''' counterpart, and returns how many rows went, or 0 after an exception.
    ''' </summary>
    Public Shared Function DeleteSubItemsShowingCount( _
    ByVal dl As PEx.Common.clsDatabaseLogon, _
    ByVal strDocumentNo As String _
    ) As Integer

        Dim intItems As Integer = 0
        Dim strSQL As String

        Dim cnCommand As New SqlClient.SqlConnection
        cnCommand.ConnectionString = dl.ConnectString
        cnCommand.Open()

        Try
            Dim cmCommand As SqlClient.SqlCommand

            Using cnCommand

                cmCommand = New SqlClient.SqlCommand

                With cmCommand
                    .Connection = cnCommand

                    'Set SQL
                    strSQL = "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    ' ITEM_ID and DESCRIPTION are fixed literals, so only those marker sub-items
                    ' are deleted, never ordinary sub-items of the two documents.
                    strSQL += " WHERE DOCUMENT_NO in (@DocNo,@DocNoPurchase)" & vbNewLine
                    strSQL += " AND ITEM_ID = 'Estimate'" & vbNewLine
                    strSQL += " AND DESCRIPTION = '[Count]'" & vbNewLine
                    .CommandText = strSQL
                    .Parameters.AddWithValue("@DocNo", If(strDocumentNo, ""))
                    ' The counterpart name comes from replacing SFES with SFEP. Example: SFES123
                    ' gives SFEP123, so both documents are cleared in one statement. A number
                    ' without SFES gives the same value twice, so only that document is affected.
                    .Parameters.AddWithValue("@DocNoPurchase", If(Replace(strDocumentNo, "SFES", "SFEP"), ""))

                    'Execute
                    intItems = .ExecuteNonQuery

                End With

            End Using

        Catch ex As Exception
        End Try

        cnCommand.Close()

        Return intItems

    End Function

    ''' <summary>
    ''' Brings one contract item (strItemID, intRIS) into the contract's DS and GR documents and,
    ''' unless blnShipmentOnly, into its invoice, then recalculates line totals. The order is fixed:
    ''' lines first, then sub-items, then roll-ups. The roll-ups walk the document lines and sum the
    ''' sub-items, so both must already be written. blnAddItem is passed to
    ''' AddOrUpdateItemFromSourceDocument unchanged.
    ''' </summary>
    Public Shared Function UpdateShipmentAndInvoiceItemFromContract( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String, _
        ByVal strItemID As String, _
        ByVal intRIS As Integer, _
        ByVal blnAddItem As Boolean, _
        ByVal blnShipmentOnly As Boolean _
        ) As Boolean

        Dim blnOK As Boolean = False

        'Need - contract to get original items from, item details and shipment loaded into instance
        Dim intDocNo As Integer
        Dim strDocNos As String
        Dim strInvNo As String

        ' The lookup result is parsed as two parts separated by |: the left part is a number used
        ' to build the SFDS and SFGR names, and the right part is the invoice number.
        strDocNos = clsLookups.GetOnlyInvoiceForContract(dl, strContractNo)

        If strDocNos <> "" Then
            Try
                ' The left part is assigned to an Integer, so a non-numeric value throws and lands
                ' in the Catch before anything is updated. Example: 42|abc updates SFDS42 and
                ' SFGR42, and then invoice abc.
                intDocNo = PEx.Net.ssStrings.ssLeftOfChar(strDocNos, "|")
                strInvNo = PEx.Net.ssStrings.ssRightOfChar(strDocNos, "|")

                'Update purchase docs
                AddOrUpdateItemFromSourceDocument(dl, "SFDS" & intDocNo.ToString, _
                    strItemID, intRIS, strContractNo, False, False, blnAddItem)
                ' SFDS is refreshed from the SO line (blnPU False) and SFGR from the PO line
                ' (blnPU True). The Boolean results of these four helper calls are not read; each
                ' helper shows its own message on failure, and the sequence carries on.
                AddOrUpdateItemFromSourceDocument(dl, "SFGR" & intDocNo.ToString, _
                    strItemID, intRIS, strContractNo, True, False, blnAddItem)
                UpdateSubItemsFromSourceDocument(dl, "SFDS" & intDocNo.ToString, _
                    strItemID, intRIS, strContractNo, False, False)
                UpdateSubItemsFromSourceDocument(dl, "SFGR" & intDocNo.ToString, _
                    strItemID, intRIS, strContractNo, True, False)
                ' The purchase roll-up covers the estimate, GR and SI found by contract reference.
                ' The sales roll-up runs only if the purchase one returned True, and blnOK takes
                ' the sales result.
                If UpdatePurchaseContractFromSubItems(dl, strContractNo, False, True, False) Then
                    blnOK = UpdateSalesContractFromSubItems(dl, strContractNo, False, True, False)
                End If

                'Update shipmentsales docs
                If Not blnShipmentOnly Then
                    ' The invoice line and sub-items are refreshed from the contract's DS document
                    ' (blnSI True). The invoice's line totals are then recalculated from its new
                    ' sub-items.
                    AddOrUpdateItemFromSourceDocument(dl, strInvNo, strItemID, intRIS, strContractNo, False, True, blnAddItem)
                    UpdateSubItemsFromSourceDocument(dl, strInvNo, strItemID, intRIS, strContractNo, False, True)
                    ' This final roll-up is invoice-only and names strInvNo, so only that
                    ' invoice's lines are recalculated. The sales estimate and DS keep what the
                    ' earlier call wrote.
                    UpdateSalesContractFromSubItems(dl, strContractNo, False, True, True, , , strInvNo)
                End If

            Catch ex As Exception
                ' TestMode shows the bare exception text; otherwise a heading and the application
                ' title are added. blnOK keeps whatever it held when the exception hit.
                If dl.TestMode Then
                    MessageBox.Show(ex.Message)
                Else
                    MessageBox.Show("Error updating Shipment/Invoice:" & vbNewLine & ex.Message, _
                                    dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End Try
        Else
            ' An empty lookup shows the retrieved text and returns False without touching any
            ' document.
            MessageBox.Show("Error identifying Shipment/Invoice to update:" & vbNewLine & _
                            "Retrieved: " & strDocNos, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Return blnOK

    End Function

    ''' <summary>
    ''' Copies LINE_NO from one item's sub-items on the contract's SO onto the sub-items of every
    ''' other document of the contract that have the same ITEM_ID, REPLICA_ITEM_SEQ and SUBITEM_SEQ.
    ''' It returns True when every update ran, and False after an exception, which is shown to the
    ''' user.
    ''' </summary>
    Public Shared Function ReorderShipmentAndInvoiceItemFromContract( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String, _
        ByVal strItemID As String, _
        ByVal intRIS As Integer _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String
        Dim cnUpdate As SqlClient.SqlConnection
        Dim cmDocs As SqlClient.SqlCommand
        Dim daDocs As SqlClient.SqlDataAdapter
        Dim dsDocs As DataSet
        Dim cmRead As SqlClient.SqlCommand
        Dim daRead As SqlClient.SqlDataAdapter
        Dim dsRead As DataSet
        Dim rowRead As DataRow
        Dim intRow As Int16
        Dim intDoc As Int16
        Dim strDocs As String

        cnUpdate = New SqlClient.SqlConnection
        cnUpdate.ConnectionString = dl.ConnectString
        cnUpdate.Open()

        Try

            'Get blank sales shipment doc - just the 1!

            strSQL = "SELECT DOCUMENT_NO" & vbNewLine
            strSQL += " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSQL += " WHERE REFERENCE_1 = @ContractNo" & vbNewLine
            ' Every document on the contract except the PO and SO is a target, however many there
            ' are.
            strSQL += " AND DOCUMENT_TYPE NOT IN ('PO','SO')"

            cmDocs = New SqlClient.SqlCommand(strSQL, cnUpdate)
            cmDocs.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            daDocs = New SqlClient.SqlDataAdapter
            dsDocs = New DataSet("dsDocs")
            daDocs.SelectCommand = cmDocs
            daDocs.Fill(dsDocs, "Docs")

            'Assume only 1 sales shipment doc for now

            strDocs = "("

            ' One placeholder is built per target document. Example: two documents give "(" then
            ' "(@Doc0,@Doc1,", and Left drops the last comma to give "(@Doc0,@Doc1)".
            For intRow = 0 To dsDocs.Tables(0).Rows.Count - 1
                strDocs += "@Doc" & intRow.ToString & ","
            Next

            ' With no targets the list becomes (NULL). IN (NULL) matches no row, so each UPDATE
            ' below runs but changes nothing.
            If dsDocs.Tables(0).Rows.Count = 0 Then strDocs += "NULL,"
            strDocs = Left(strDocs, strDocs.Length - 1)
            strDocs += ")"

            'Now get shipment (shipment/invoice) subitems

            strSQL = "SELECT * FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
            ' DOCUMENT_NO = (subquery) requires the contract to have at most one SO. With two, SQL
            ' Server raises an error at Fill, before any update, and the Catch reports it. With
            ' none, no sub-items are read.
            strSQL += " WHERE DOCUMENT_NO = " & vbNewLine
            strSQL += " (SELECT DOCUMENT_NO" & vbNewLine
            strSQL += " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSQL += " WHERE REFERENCE_1 = @ContractNo" & vbNewLine
            strSQL += " AND DOCUMENT_TYPE = 'SO')" & vbNewLine
            strSQL += " AND ITEM_ID = @ItemID" & vbNewLine
            strSQL += " AND REPLICA_ITEM_SEQ = @RIS" & vbNewLine
            ' Rows come in the SO's LINE_NO order. Because each update targets one SUBITEM_SEQ,
            ' target sub-items with no counterpart on the SO keep their current LINE_NO.
            strSQL += " ORDER BY LINE_NO"

            cmRead = New SqlClient.SqlCommand(strSQL, cnUpdate)
            cmRead.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            cmRead.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
            cmRead.Parameters.AddWithValue("@RIS", intRIS)
            daRead = New SqlClient.SqlDataAdapter
            dsRead = New DataSet("dsSubItems")
            daRead.SelectCommand = cmRead
            daRead.Fill(dsRead, "SubItems")

            'Loop through subitems...all should be aligned with contract

            For intRow = 0 To dsRead.Tables(0).Rows.Count - 1

                rowRead = dsRead.Tables(0).Rows(intRow)

                strSQL = "UPDATE PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                strSQL += " SET LINE_NO = @LineNo" & vbNewLine
                strSQL += " WHERE DOCUMENT_NO IN " & strDocs & "" & vbNewLine
                strSQL += " AND ITEM_ID = @ItemID" & vbNewLine
                strSQL += " AND REPLICA_ITEM_SEQ = @RIS" & vbNewLine
                strSQL += " AND SUBITEM_SEQ = @SubitemSeq"

                ' A new command is built for each sub-item, and every @DocN placeholder is bound
                ' again from dsDocs in the same order the names were built in strDocs.
                Dim cmUpdate As New SqlClient.SqlCommand(strSQL, cnUpdate)
                For intDoc = 0 To dsDocs.Tables(0).Rows.Count - 1
                    cmUpdate.Parameters.AddWithValue("@Doc" & intDoc.ToString, dsDocs.Tables(0).Rows(intDoc)(0))
                Next
                ' The SO row supplies both the new LINE_NO and the SUBITEM_SEQ that selects the
                ' target rows.
                cmUpdate.Parameters.AddWithValue("@LineNo", rowRead("LINE_NO"))
                cmUpdate.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
                cmUpdate.Parameters.AddWithValue("@RIS", intRIS)
                cmUpdate.Parameters.AddWithValue("@SubitemSeq", rowRead("SUBITEM_SEQ"))

                cmUpdate.ExecuteNonQuery()

            Next

            'Tidy up
            daRead = Nothing
            dsRead = Nothing
            daDocs = Nothing
            dsDocs = Nothing

            'Indicate all went OK

            blnOK = True

        Catch ex As Exception
            If dl.TestMode Then
                MessageBox.Show(ex.Message)
            Else
                MessageBox.Show("Error re-ordering Shipment/Invoice:" & vbNewLine & ex.Message, _
                                dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        'Close connection
        cnUpdate.Close()

        ' False comes only from the Catch path.
        Return blnOK

    End Function

    ''' <summary>
    ''' Writes one line into strDocToUpdate through clsProactisDocumentItem.Save, using as source
    ''' the line with the same ITEM_ID and REPLICA_ITEM_SEQ on the contract's PO (blnPU) or SO.
    ''' Nothing is written unless exactly one source line is found. The result is True whenever no
    ''' exception occurred, including when no source line matched or Save failed.
    ''' </summary>
    Public Shared Function AddOrUpdateItemFromSourceDocument( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strDocToUpdate As String, _
        ByVal strItemID As String, _
        ByVal intRIS As Integer, _
        ByVal strContractNo As String, _
        ByVal blnPU As Boolean, _
        ByVal blnSI As Boolean, _
        ByVal blnAdding As Boolean _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String
        Dim cnUpdate As SqlClient.SqlConnection
        Dim cmUpdate As SqlClient.SqlCommand
        Dim daUpdate As SqlClient.SqlDataAdapter
        Dim dsUpdate As DataSet
        Dim rowUpdate As DataRow
        Dim pdi As PEx.Common.clsProactisDocumentItem
        Dim strError As String

        cnUpdate = New SqlClient.SqlConnection
        cnUpdate.ConnectionString = dl.ConnectString
        cnUpdate.Open()

        Try

            'Get item on related contract estimate

            strSQL = "SELECT DI.*" & vbNewLine
            strSQL += " FROM DSDBA.DOCUMENT_ITEMS DI" & vbNewLine
            strSQL += " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            strSQL += " ON D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbNewLine
            If blnPU Then
                strSQL += " WHERE D.DOCUMENT_TYPE = 'PO'" & vbNewLine
            Else
                strSQL += " WHERE D.DOCUMENT_TYPE = 'SO'" & vbNewLine
            End If
            ' The source must be on a PO or SO whose REFERENCE_1 is the contract number; the
            ' target document plays no part in the lookup.
            strSQL += " AND D.REFERENCE_1 = @ContractNo" & vbNewLine
            strSQL += " AND DI.ITEM_ID = @ItemID" & vbNewLine
            strSQL += " AND DI.REPLICA_ITEM_SEQ = @RIS"

            cmUpdate = New SqlClient.SqlCommand(strSQL, cnUpdate)
            cmUpdate.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            cmUpdate.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
            cmUpdate.Parameters.AddWithValue("@RIS", intRIS)
            daUpdate = New SqlClient.SqlDataAdapter
            dsUpdate = New DataSet("dsLookup")
            daUpdate.SelectCommand = cmUpdate
            daUpdate.Fill(dsUpdate, "Lookup")

            ' Zero or several source lines skip the write without a message.
            If dsUpdate.Tables(0).Rows.Count = 1 Then

                rowUpdate = dsUpdate.Tables(0).Rows(0)

                'Got required record - create PDI object
                pdi = New PEx.Common.clsProactisDocumentItem
                pdi.ConnectString = dl.ConnectString
                pdi.Company = dl.CompanyCode
                'Assign details from estimate item
                pdi.DocumentNo = strDocToUpdate
                pdi.ItemId = strItemID
                pdi.ReplicaItemSeq = intRIS
                ' These columns are read without null checks. A DBNull in any of them throws, and
                ' the Catch shows the error and returns a False result.
                pdi.Description = rowUpdate("DESCRIPTION")
                pdi.Quantity = rowUpdate("QUANTITY")
                pdi.UomCode = rowUpdate("UOM_CODE")
                pdi.PricePerUomCode = rowUpdate("PRICE_PER_UOM_CODE")
                pdi.OuterQty = rowUpdate("OUTER_QTY")
                pdi.OuterUoM = rowUpdate("OUTER_UOM")
                pdi.InnerQty = rowUpdate("INNER_QTY")
                pdi.InnerConvFactor = rowUpdate("INNER_CONV_FACTOR")
                ' ParentDocumentNo records the PO or SO the line came from, and VAT is fixed at 0.
                pdi.ParentDocumentNo = rowUpdate("DOCUMENT_NO")

                pdi.VatValue = 0

                'Set contract ID
                pdi.ContractItemID = rowUpdate("CONTRACT_ITEMID")

                ' blnSI lines get status B, and their delivered and invoiced quantities are left
                ' unset. Other lines get status D, delivered and invoiced quantities both equal to
                ' the source QUANTITY, and stock sublocation 0002.
                If blnSI Then

                    'Sales invoice item
                    pdi.Status = "B"

                Else

                    'Purchase goods received item
                    pdi.Status = "D"
                    pdi.DeliveredQuantity = rowUpdate("QUANTITY")
                    pdi.InvoicedQuantity = rowUpdate("QUANTITY")
                    pdi.StockSublocation = "0002"

                End If

                'Save it
                If pdi.Save("") Then

                    'OK
                Else

                    'Failed to add item/sub-item
                    strError = "Error Code " & pdi.ErrorMessage
                    ' A failed Save is reported in an error message box, and the method still
                    ' reaches blnOK = True.
                    MessageBox.Show("An Error occurred adding/updating this item:" & vbNewLine & _
                                    strError, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    strError = Format(Date.Today, "dd/MM/yy") & " Error in clsUpdates|AddOrUpdateItemFromSourceDocument: " & strError

                End If

            End If

            'Tidy up
            daUpdate = Nothing
            dsUpdate = Nothing

            ' This is reached even when no source line matched or Save failed, so True here only
            ' means no exception was thrown.
            blnOK = True

        Catch ex As Exception
            MessageBox.Show("An Error occurred adding/updating this item:" & vbNewLine & _
                            ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        'Close connection
        cnUpdate.Close()

        Return blnOK

    End Function

    ''' <summary>
    ''' Replaces the sub-items of one item (ITEM_ID, REPLICA_ITEM_SEQ) on strDocToUpdate with copies
    ''' of the same item's sub-items from the contract's DS document (blnSI), PO (blnPU) or SO,
    ''' found through REFERENCE_1. blnSI takes precedence over blnPU. It returns True only when both
    ''' statements ran and the transaction committed.
    ''' </summary>
    Public Shared Function UpdateSubItemsFromSourceDocument( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strDocToUpdate As String, _
        ByVal strItemID As String, _
        ByVal intRIS As Integer, _
        ByVal strContractNo As String, _
        ByVal blnPU As Boolean, _
        ByVal blnSI As Boolean _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String
        Dim cnUpdate As SqlClient.SqlConnection
        Dim cmUpdate As SqlClient.SqlCommand
        Dim trUpdate As SqlClient.SqlTransaction = Nothing

        cnUpdate = New SqlClient.SqlConnection
        cnUpdate.ConnectionString = dl.ConnectString
        cnUpdate.Open()

        Try

            'Clear any existing record in shipment sub-item for subitem

            trUpdate = cnUpdate.BeginTransaction()
            cmUpdate = New SqlClient.SqlCommand
            cmUpdate.Connection = cnUpdate
            cmUpdate.Transaction = trUpdate

            'Set SQL
            strSQL = "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
            ' The delete is keyed on the target document, item and sequence only, so every
            ' sub-item of that line goes, whatever its SUBITEM_SEQ.
            strSQL += " WHERE DOCUMENT_NO =  @DocNo" & vbNewLine
            strSQL += " AND ITEM_ID = @ItemID" & vbNewLine
            strSQL += " AND REPLICA_ITEM_SEQ = @RIS"
            ' The delete and the insert share one transaction. If the insert fails, both are
            ' rolled back, the old sub-items for this item stay, and the method returns
            ' False.
            cmUpdate.CommandText = strSQL
            cmUpdate.Parameters.AddWithValue("@DocNo", If(strDocToUpdate, ""))
            cmUpdate.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
            cmUpdate.Parameters.AddWithValue("@RIS", intRIS)

            'Execute
            cmUpdate.ExecuteNonQuery()

            'Now add sub-items from estimate

            strSQL = "INSERT PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
            ' The copy keeps SUBITEM_SEQ, prices and quantities but puts @DocNo in DOCUMENT_NO.
            ' LINE_NO and CONTRACT_ITEMID are not in the column list, so the new rows get whatever
            ' the table supplies for columns that are left out.
            strSQL += " (COMPANY," & vbNewLine
            strSQL += " DOCUMENT_NO," & vbNewLine
            strSQL += " ITEM_ID," & vbNewLine
            strSQL += " REPLICA_ITEM_SEQ," & vbNewLine
            strSQL += " SUBITEM_SEQ," & vbNewLine
            strSQL += " QUALIFIER," & vbNewLine
            strSQL += " DESCRIPTION," & vbNewLine
            strSQL += " PERCENTAGE," & vbNewLine
            strSQL += " QUANTITY," & vbNewLine
            strSQL += " DELIVERED_QUANTITY," & vbNewLine
            strSQL += " DOCUMENT_GROSS_PRICE," & vbNewLine
            strSQL += " DOCUMENT_CLAIM," & vbNewLine
            strSQL += " DOCUMENT_COMMISSION," & vbNewLine
            strSQL += " DOCUMENT_NET_PRICE," & vbNewLine
            strSQL += " ORIGINAL_SHIPPED_QUANTITY)" & vbNewLine
            strSQL += " SELECT DSI.COMPANY," & vbNewLine
            strSQL += " @DocNo," & vbNewLine
            strSQL += " DSI.ITEM_ID," & vbNewLine
            strSQL += " DSI.REPLICA_ITEM_SEQ," & vbNewLine
            strSQL += " DSI.SUBITEM_SEQ," & vbNewLine
            strSQL += " DSI.QUALIFIER," & vbNewLine
            strSQL += " DSI.DESCRIPTION," & vbNewLine
            strSQL += " DSI.PERCENTAGE," & vbNewLine
            strSQL += " DSI.QUANTITY," & vbNewLine
            strSQL += " DSI.DELIVERED_QUANTITY," & vbNewLine
            strSQL += " DSI.DOCUMENT_GROSS_PRICE," & vbNewLine
            strSQL += " DSI.DOCUMENT_CLAIM," & vbNewLine
            strSQL += " DSI.DOCUMENT_COMMISSION," & vbNewLine
            strSQL += " DSI.DOCUMENT_NET_PRICE," & vbNewLine
            strSQL += " DSI.ORIGINAL_SHIPPED_QUANTITY" & vbNewLine
            strSQL += " FROM DSDBA.DOCUMENT_ITEMS DI" & vbNewLine
            strSQL += " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            strSQL += " ON D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbNewLine
            strSQL += " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSI" & vbNewLine
            strSQL += " ON DI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbNewLine
            strSQL += " AND DI.ITEM_ID = DSI.ITEM_ID" & vbNewLine
            strSQL += " AND DI.REPLICA_ITEM_SEQ = DSI.REPLICA_ITEM_SEQ" & vbNewLine
            ' If several documents of the chosen type carry the contract reference, sub-items from
            ' all of them are inserted.
            If blnSI Then
                strSQL += " WHERE D.DOCUMENT_TYPE = 'DS'" & vbNewLine
            Else
                If blnPU Then
                    strSQL += " WHERE D.DOCUMENT_TYPE = 'PO'" & vbNewLine
                Else
                    strSQL += " WHERE D.DOCUMENT_TYPE = 'SO'" & vbNewLine
                End If
            End If
            strSQL += " AND D.REFERENCE_1 = @ContractNo" & vbNewLine
            strSQL += " AND DI.ITEM_ID = @ItemID" & vbNewLine
            strSQL += " AND DI.REPLICA_ITEM_SEQ = @RIS"

            'Set SQL
            cmUpdate.CommandText = strSQL
            ' @DocNo, @ItemID and @RIS, added for the DELETE, stay on the command and are reused
            ' by the INSERT, so only @ContractNo has to be added.
            cmUpdate.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))

            'Execute
            cmUpdate.ExecuteNonQuery()

            ' The commit makes the delete and the insert visible together.
            trUpdate.Commit()

            'Indicate all went OK

            blnOK = True

        Catch ex As Exception
            ' Rollback is tried only while the transaction still has a connection.
            ' SqlTransaction.Connection becomes Nothing once the transaction has completed, so a
            ' finished transaction is not rolled back again.
            If trUpdate IsNot Nothing AndAlso trUpdate.Connection IsNot Nothing Then trUpdate.Rollback()
            MessageBox.Show("An Error occurred updating the sub-items of this item:" & vbNewLine & _
                            ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        'Close connection
        cnUpdate.Close()

        Return blnOK

    End Function

    ''' <summary>
    ''' Copies contract strContractOld into strContractNew, or into a newly numbered contract when
    ''' strContractNew is empty, and returns the new number; failures return the initial value of
    ''' strContractNumberNew. Order: the header is saved, then new PO and SO documents numbered from
    ''' the header's DocumentNo, then contract items with their lines and sub-items, then estimate
    ''' roll-ups, then a second header save. blnSilent only suppresses the plain success message.
    ''' </summary>
    Public Shared Function CopyContract( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractOld As String, _
        Optional ByVal strContractNew As String = "", _
        Optional ByVal blnSilent As Boolean = False _
        ) As String

        Dim strContractNumberNew As String = ""
        Dim csohOld As New clsSTAContractHeader
        Dim csohNew As New clsSTAContractHeader
        Dim blnNewContract As Boolean = False

        Dim intReturn As Integer
        Dim blnOK As Boolean
        Dim intNo As Integer
        Dim strDocNoEst As String
        Dim strDocNoPrev As String
        Dim pdEst As PEx.Common.clsProactisDocument
        Dim pdPrev As PEx.Common.clsProactisDocument
        Dim docSO As PEx.Common.clsDocument
        Dim docPO As PEx.Common.clsDocument
        Dim intId As Integer
        Dim strDocNoSO As String
        Dim strDocNoPO As String

        ' cnLook serves only the SELECTs below. The header, document, item and sub-item objects
        ' are given dl.ConnectString and save through it, not through cnLook.
        Dim cnLook As New SqlClient.SqlConnection
        cnLook.ConnectionString = dl.ConnectString
        cnLook.Open()

        Dim strSQL As String
        Dim cmLook As SqlClient.SqlCommand
        Dim daLook As SqlClient.SqlDataAdapter
        Dim dsLook As DataSet
        Dim rowLook As DataRow
        Dim cmLook2 As SqlClient.SqlCommand
        Dim daLook2 As SqlClient.SqlDataAdapter
        Dim dsLook2 As DataSet
        Dim rowLook2 As DataRow
        Dim cmLook3 As SqlClient.SqlCommand
        Dim daLook3 As SqlClient.SqlDataAdapter
        Dim dsLook3 As DataSet
        Dim rowLook3 As DataRow

        Dim intRow As Integer
        Dim intSubRow As Integer
        Dim csiNew01 As clsSTAContractItem
        Dim pdi01 As PEx.Common.clsProactisDocumentItem
        Dim pdi02 As PEx.Common.clsProactisDocumentItem
        Dim pdb01 As PEx.Common.clsDocumentSubItem
        Dim pdi02Sub As PEx.Common.clsDocumentSubItem
        Dim strItemID As String
        Dim intRIS As Integer

        Dim blnSummUpdateError As Boolean


        Try

            'Retrieve contract to copy from

            csohOld.ConnectString = dl.ConnectString
            csohOld.ContractNumber = strContractOld
            ' Every early exit sets the objects built so far to Nothing and returns
            ' strContractNumberNew, which is only filled in at the very end.
            If csohOld.Retrieve = False Then
                MessageBox.Show("Could not retrieve contract to copy from." & vbNewLine & csohOld.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                csohOld = Nothing
                Return strContractNumberNew
            End If

            'new contract no
            If strContractNew = "" Then
                ' Only a generated number makes blnNewContract True. A supplied number is treated
                ' as an existing contract, whose header is then overwritten field by field.
                strContractNew = clsSTAContractHeader.GetNewContractNumber(dl, Date.Today)
                blnNewContract = True
            End If

            'Store in new contract object - copying details from old one

            csohNew.ConnectString = dl.ConnectString
            csohNew.ContractNumber = strContractNew
            ' Retrieve loads the existing header, including the DocumentNo used as intNo below;
            ' its result is not checked.
            If blnNewContract = False Then csohNew.Retrieve()
            csohNew.Containers = csohOld.Containers
            csohNew.SupplierID = csohOld.SupplierID
            csohNew.CustomerID = csohOld.CustomerID
            csohNew.ProfitCurrency = csohOld.ProfitCurrency
            csohNew.Alert = csohOld.Alert
            csohNew.DateQualifier = csohOld.DateQualifier
            ' Shipment and completion fields are reset rather than copied, so the copy starts with
            ' no shipment date, no completion flags and no cancellation. Progress is NC for a new
            ' contract and copied otherwise.
            csohNew.ShipmentText = ""
            csohNew.Origin = csohOld.Origin
            csohNew.Destination = csohOld.Destination
            csohNew.Via = csohOld.Via
            csohNew.Creator = csohOld.Creator
            csohNew.Notes = csohOld.Notes
            csohNew.Etd = csohOld.Etd
            csohNew.Eta = csohOld.Eta
            csohNew.AdminNotes = csohOld.AdminNotes
            csohNew.TraderNotes = csohOld.TraderNotes
            csohNew.EstimateNotes = csohOld.EstimateNotes
            'Ignore the following by setting to 'new' values
            csohNew.ShipmentDate = Nothing
            csohNew.ShippingComplete = 0
            csohNew.ClaimsComplete = 0
            If blnNewContract Then
                csohNew.Progress = "NC"
            Else
                csohNew.Progress = csohOld.Progress
            End If
            csohNew.Closed = Nothing
            csohNew.WasCancelled = 0
            csohNew.CashContract = csohOld.CashContract

            'assign a new sIdx value
            If blnNewContract Then
                ' A new header gets its DocumentNo from AssignDocumentNo, and intNo then numbers
                ' the new SFSO and SFPO documents.
                blnOK = csohNew.AssignDocumentNo()
                If Not blnOK Then
                    MessageBox.Show("Could not assign a valid order reference to this contract!", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    csohOld = Nothing
                    csohNew = Nothing
                    Return strContractNumberNew
                End If
            End If
            intNo = csohNew.DocumentNo
            'and save
            If Not (csohNew.SaveToDatabase = strContractNew) Then
                MessageBox.Show("Error saving new contract (1)." & vbNewLine & csohNew.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                csohOld = Nothing
                csohNew = Nothing
                Return strContractNumberNew
            End If

            'STA_CONTRACT_ITEMS table section

            Dim blnDocsOK As Boolean = True

            'Get estimate with PO & SO docs (just do sales & purchase estimates)-
            strDocNoEst = "SFSO" & csohOld.DocumentNo.ToString
            ' The old documents are named from the old header: DocumentNo 57 gives SFSO57 and,
            ' through Replace, SFPO57.
            strDocNoPrev = Replace(strDocNoEst, "SFSO", "SFPO")

            pdEst = New PEx.Common.clsProactisDocument
            pdEst.ConnectString = dl.ConnectString
            pdEst.Company = dl.CompanyCode
            pdEst.DocumentNo = strDocNoEst
            ' If the old SO cannot be retrieved, blnDocsOK is cleared without a message. No new
            ' documents are made and the roll-ups are skipped, but the contract items are still
            ' copied.
            If pdEst.Retrieve(False) = False Then
                blnDocsOK = False
            End If

            If blnDocsOK Then

                pdPrev = New PEx.Common.clsProactisDocument
                pdPrev.ConnectString = dl.ConnectString
                pdPrev.Company = dl.CompanyCode
                pdPrev.DocumentNo = strDocNoPrev
                ' Unlike the SO, a missing PO ends the copy with a message, after the header has
                ' already been saved.
                If pdPrev.Retrieve(False) = False Then
                    MessageBox.Show("Could not retrieve PORD to copy from." & vbNewLine & pdPrev.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    Return strContractNumberNew
                End If

                'Do the documents

                docSO = New PEx.Common.clsDocument(Nothing)
                docSO.DatabaseLogon = dl
                'Checking, just in case
                'Possibility to use existing document (prototype) for a new contract
                If docSO.AlreadyExists("SFSO" & intNo.ToString) Then
                    docSO.DocumentNumber = "SFSO" & intNo.ToString
                End If
                ' CreateNew gets the SO prototype and intNo; the PO below uses gintPrototypePO the
                ' same way.
                docSO.CreateNew(False, gintPrototypeSO, , intNo)

                'Add match document if required
                If pdEst.Reference = "" Then
                    'Do nowt
                    docSO.DocumentReference = ""
                Else
                    'Put in placeholder. Too hard, and not vital (I dont think!)
                    docSO.DocumentReference = "Ref Not Copied"
                End If
                ' Reference1 carries the new contract number. The roll-ups at the end, and the
                ' other lookups in this class, find a contract's documents through this column.
                docSO.Reference1 = strContractNew
                docSO.Reference2 = pdEst.Reference2
                docSO.Reference3 = pdEst.Reference3
                docSO.Reference4 = pdEst.Reference4
                docSO.Reference5 = pdEst.Reference5
                docSO.Reference6 = pdEst.Reference6
                docSO.CreateUser = dl.UserName
                docSO.CreateDate = Date.Today
                docSO.DocumentType = "SO"
                docSO.DocumentDate = Date.Today
                docSO.Ledger = pdEst.Ledger
                docSO.Account = pdEst.Account
                docSO.UseClientAccountAddress = False
                docSO.PopulateAccountAddress()
                docSO.DocCurrencyCode = pdEst.DocumentCurrency
                docSO.AccCurrencyCode = pdEst.DocumentCurrency
                docSO.Department = gstrDefaultDepartment
                ' ExtRecID is the old contract's customer on the SO and, below, its supplier on
                ' the PO.
                docSO.ExtRecID = csohOld.CustomerID

                docPO = New PEx.Common.clsDocument(Nothing)
                docPO.DatabaseLogon = dl
                'Checking, just in case.
                'Possibility to use existing document (prototype) for a new contract
                If docPO.AlreadyExists("SFPO" & intNo.ToString) Then
                    docPO.DocumentNumber = "SFPO" & intNo.ToString
                End If
                docPO.CreateNew(False, gintPrototypePO, , intNo)
                'Add match document if required
                If pdPrev.Reference = "" Then
                    'Do nowt
                    docPO.DocumentReference = ""
                Else
                    'Put in placeholder. Too hard, and not vital (I dont think!)
                    docPO.DocumentReference = "Ref Not Copied"
                End If
                docPO.Reference1 = strContractNew
                docPO.Reference2 = pdPrev.Reference2
                docPO.Reference3 = pdPrev.Reference3
                docPO.Reference4 = pdPrev.Reference4
                docPO.Reference5 = pdPrev.Reference5
                docPO.Reference6 = pdPrev.Reference6
                docPO.CreateUser = dl.UserName
                docPO.CreateDate = Date.Today
                docPO.DocumentType = "PO"
                docPO.DocumentDate = Date.Today
                docPO.Ledger = pdPrev.Ledger
                docPO.Account = pdPrev.Account
                docPO.UseClientAccountAddress = False
                docPO.PopulateAccountAddress()
                docPO.DocCurrencyCode = pdPrev.DocumentCurrency
                docPO.AccCurrencyCode = pdPrev.DocumentCurrency
                docPO.Department = gstrDefaultDepartment
                docPO.ExtRecID = csohOld.SupplierID

                'Validate and save new documents
                If docPO.Validate = False Then
                    MessageBox.Show("Error validating purchase contract!" & vbNewLine & _
                                    PEx.Common.clsProactisLookups.GetImportErrorText(dl, docPO.ReturnCode), _
                                    dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    docPO = Nothing
                    Return strContractNumberNew
                End If
                ' The PO is validated and inserted before the SO. After Insert, ReturnCode 1000 is
                ' the only value accepted, and GetImportErrorText turns any other code into the
                ' text shown.
                docPO.Insert("SFPO", intNo)
                If Not (docPO.ReturnCode = 1000) Then
                    MessageBox.Show("Error saving purchase contract!" & vbNewLine & _
                                    PEx.Common.clsProactisLookups.GetImportErrorText(dl, docPO.ReturnCode), _
                                    dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    docPO = Nothing
                    Return strContractNumberNew
                Else
                    strDocNoPO = docPO.DocumentNumber
                End If
                If docSO.Validate = False Then
                    MessageBox.Show("Error validating sales contract!" & vbNewLine & _
                                    PEx.Common.clsProactisLookups.GetImportErrorText(dl, docSO.ReturnCode), _
                                    dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    docPO = Nothing
                    docSO = Nothing
                    Return strContractNumberNew
                End If
                docSO.Insert("SFSO", intNo)
                If Not (docSO.ReturnCode = 1000) Then
                    MessageBox.Show("Error saving sales contract!" & vbNewLine & _
                                    PEx.Common.clsProactisLookups.GetImportErrorText(dl, docSO.ReturnCode), _
                                    dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    docPO = Nothing
                    docSO = Nothing
                    Return strContractNumberNew
                Else
                    strDocNoSO = docSO.DocumentNumber
                End If

            End If

            'Remove any existing contract items
            intReturn = csohNew.DeleteContractItems(blnOK)
            ' blnOK is passed into DeleteContractItems and read back as the outcome of clearing
            ' the items already on the new contract, which matters when copying into an existing
            ' contract.
            If blnOK = False Then
                MessageBox.Show("Error deleting existing contract items!", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                csohOld = Nothing
                csohNew = Nothing
                pdEst = Nothing
                pdPrev = Nothing
                docPO = Nothing
                docSO = Nothing
                Return strContractNumberNew
            End If

            'Get existing contract items
            strSQL = "SELECT * FROM PCSDBA.STA_CONTRACT_ITEMS" & vbNewLine
            strSQL += " WHERE CONTRACTNUMBER = @ContractNo"

            'Create Command Object, adapater, dataset
            cmLook = New SqlClient.SqlCommand(strSQL, cnLook)
            ' Items are read from the old contract. Because the new contract was just cleared, the
            ' loop only adds items.
            cmLook.Parameters.AddWithValue("@ContractNo", If(strContractOld, ""))
            daLook = New SqlClient.SqlDataAdapter
            dsLook = New DataSet("dsLookup1")

            'SelectCommand
            daLook.SelectCommand = cmLook

            'Fill DataSet
            daLook.Fill(dsLook, "Lookup1")

            'Create new entries in STA CONTRACT ITEMS
            For intRow = 0 To dsLook.Tables(0).Rows.Count - 1
                rowLook = dsLook.Tables(0).Rows(intRow)

                csiNew01 = New clsSTAContractItem
                csiNew01.ConnectString = dl.ConnectString
                csiNew01.ContractNumber = strContractNew
                ' Null source columns are skipped, so the new item keeps its own starting values.
                ' AsPercent is read without a null check, so a null there throws and ends the copy
                ' through the Catch.
                If rowLook.IsNull("ProductID") = False Then csiNew01.ProductID = rowLook("ProductID")
                If rowLook.IsNull("PackingID") = False Then csiNew01.PackingID = rowLook("PackingID")
                If rowLook.IsNull("PackingAdditional") = False Then csiNew01.PackingAdditional = rowLook("PackingAdditional")
                If rowLook.IsNull("F1") = False Then csiNew01.F1 = rowLook("F1")
                If rowLook.IsNull("F2") = False Then csiNew01.F2 = rowLook("F2")
                If rowLook.IsNull("PackedWeight") = False Then csiNew01.PackedWeight = rowLook("PackedWeight")
                If rowLook.IsNull("ProductAdditional") = False Then csiNew01.ProductAdditional = rowLook("ProductAdditional")
                csiNew01.AsPercent = rowLook("AsPercent")
                If rowLook.IsNull("About") = False Then csiNew01.About = rowLook("About")
                If rowLook.IsNull("Total") = False Then csiNew01.Total = rowLook("Total")
                If rowLook.IsNull("ItemQty") = False Then csiNew01.ItemQty = rowLook("ItemQty")
                If rowLook.IsNull("SalePriceBase") = False Then csiNew01.SalePriceBase = rowLook("SalePriceBase")
                If rowLook.IsNull("SalePricePer") = False Then csiNew01.SalePricePer = rowLook("SalePricePer")
                If rowLook.IsNull("PurchasePriceBase") = False Then csiNew01.PurchasePriceBase = rowLook("PurchasePriceBase")
                If rowLook.IsNull("PurchasePricePer") = False Then csiNew01.PurchasePricePer = rowLook("PurchasePricePer")
                If rowLook.IsNull("BrandID") = False Then csiNew01.BrandID = rowLook("BrandID")

                'Save new item
                intId = csiNew01.Save
                ' Save returns the new ContractItemID, with 0 meaning failure. That id replaces
                ' the old one on every line and sub-item copied below.
                If intId = 0 Then
                    MessageBox.Show("Error saving new contract item (1)." & vbNewLine & csiNew01.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    csohOld = Nothing
                    csohNew = Nothing
                    pdEst = Nothing
                    pdPrev = Nothing
                    docPO = Nothing
                    docSO = Nothing
                    csiNew01 = Nothing
                    Return strContractNumberNew
                End If

                'Copy entries in document items

                'Get related document item
                strSQL = "SELECT * FROM DSDBA.DOCUMENT_ITEMS" & vbNewLine
                strSQL += " WHERE DOCUMENT_NO = @DocNo" & vbNewLine
                strSQL += " AND CONTRACT_ITEMID = @ContractItemID"

                cmLook2 = New SqlClient.SqlCommand(strSQL, cnLook)
                ' The old SO line is found through the old ContractItemID. New lines and sub-items
                ' are made only when exactly one line matches, so any other item is copied to the
                ' contract alone.
                cmLook2.Parameters.AddWithValue("@DocNo", strDocNoEst)
                cmLook2.Parameters.AddWithValue("@ContractItemID", rowLook("ContractItemID"))
                daLook2 = New SqlClient.SqlDataAdapter
                dsLook2 = New DataSet("dsLookup2")
                daLook2.SelectCommand = cmLook2
                daLook2.Fill(dsLook2, "Lookup2")

                If dsLook2.Tables(0).Rows.Count = 1 Then
                    rowLook2 = dsLook2.Tables(0).Rows(0)

                    'Add draft purchase item from estimate
                    strItemID = rowLook2("item_ID")
                    intRIS = rowLook2("replica_item_seq")

                    pdi01 = New PEx.Common.clsProactisDocumentItem
                    pdi01.ConnectString = dl.ConnectString
                    pdi01.Company = dl.CompanyCode
                    pdi01.DocumentNo = strDocNoSO
                    ' Both new lines reuse the old ITEM_ID and REPLICA_ITEM_SEQ and start with
                    ' quantity 0 and status B. Their quantities are filled in later by the roll-up
                    ' from the copied sub-items.
                    pdi01.ItemId = strItemID
                    pdi01.ReplicaItemSeq = intRIS

                    pdi02 = New PEx.Common.clsProactisDocumentItem
                    pdi02.ConnectString = dl.ConnectString
                    pdi02.Company = dl.CompanyCode
                    pdi02.DocumentNo = strDocNoPO
                    pdi02.ItemId = strItemID
                    pdi02.ReplicaItemSeq = intRIS

                    pdi01.Description = rowLook2("Description")
                    pdi01.Quantity = 0
                    pdi01.Status = "B"
                    pdi01.ContractItemID = intId

                    pdi02.Description = rowLook2("Description")
                    pdi02.Quantity = 0
                    pdi02.Status = "B"
                    pdi02.ContractItemID = intId

                    pdi01.OuterQty = rowLook2("outer_qty")
                    pdi02.OuterQty = rowLook2("outer_qty")
                    pdi01.OuterUoM = rowLook2("outer_uom")
                    pdi02.OuterUoM = rowLook2("outer_uom")
                    pdi01.InnerQty = rowLook2("inner_qty")
                    pdi02.InnerQty = rowLook2("inner_qty")
                    pdi01.InnerConvFactor = rowLook2("inner_conv_factor")
                    pdi02.InnerConvFactor = rowLook2("inner_conv_factor")
                    pdi01.UomCode = rowLook2("uom_code")
                    pdi02.UomCode = rowLook2("uom_code")
                    ' The SO line takes the old SO line's price-per code. The PO line takes the
                    ' old PO line's code only when exactly one PO line matches, and otherwise
                    ' keeps whatever clsProactisDocumentItem starts with.
                    pdi01.PricePerUomCode = rowLook2("price_per_uom_code")
                    'to avoid not null error
                    strSQL = "SELECT * FROM DSDBA.DOCUMENT_ITEMS" & vbNewLine
                    strSQL += " WHERE DOCUMENT_NO = @DocNo" & vbNewLine
                    strSQL += " AND CONTRACT_ITEMID = @ContractItemID"

                    cmLook2 = New SqlClient.SqlCommand(strSQL, cnLook)
                    cmLook2.Parameters.AddWithValue("@DocNo", strDocNoPrev)
                    cmLook2.Parameters.AddWithValue("@ContractItemID", rowLook("ContractItemID"))
                    daLook2 = New SqlClient.SqlDataAdapter
                    dsLook2 = New DataSet("dsLookup2")
                    daLook2.SelectCommand = cmLook2
                    daLook2.Fill(dsLook2, "Lookup2")

                    If dsLook2.Tables(0).Rows.Count = 1 Then
                        rowLook2 = dsLook2.Tables(0).Rows(0)

                        pdi02.PricePerUomCode = rowLook2("price_per_uom_code")

                    End If

                    ' The PO line is saved before the SO line; a failure at the SO line leaves the
                    ' PO line in place.
                    If pdi02.Save("") = False Then
                        'Failed to add item/sub-item
                        MessageBox.Show("An Error occurred saving your purchase item:" & vbNewLine & _
                                        pdi02.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        csohOld = Nothing
                        csohNew = Nothing
                        pdEst = Nothing
                        pdPrev = Nothing
                        docPO = Nothing
                        docSO = Nothing
                        csiNew01 = Nothing
                        pdi02 = Nothing
                        Return strContractNumberNew
                    End If
                    If pdi01.Save("") = False Then
                        'Failed to add item/sub-item
                        MessageBox.Show("An Error occurred saving your sales item:" & vbNewLine & _
                                        pdi01.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        csohOld = Nothing
                        csohNew = Nothing
                        pdEst = Nothing
                        pdPrev = Nothing
                        docPO = Nothing
                        docSO = Nothing
                        csiNew01 = Nothing
                        pdi02 = Nothing
                        pdi01 = Nothing
                        Return strContractNumberNew
                    End If

                    'Get subitems and add to the new ones
                    strSQL = "SELECT * FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    strSQL += " WHERE DOCUMENT_NO = @DocNo" & vbNewLine
                    strSQL += " AND ITEM_ID = @ItemID" & vbNewLine
                    strSQL += " AND REPLICA_ITEM_SEQ = @RIS"


                    cmLook3 = New SqlClient.SqlCommand(strSQL, cnLook)
                    ' Sub-items are read from the old SO and written to the new SO with delivered
                    ' and original shipped quantities reset to 0, keeping SUBITEM_SEQ, prices and
                    ' qualifier.
                    cmLook3.Parameters.AddWithValue("@DocNo", strDocNoEst)
                    cmLook3.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
                    cmLook3.Parameters.AddWithValue("@RIS", intRIS)
                    daLook3 = New SqlClient.SqlDataAdapter
                    dsLook3 = New DataSet("dsLookup3")
                    daLook3.SelectCommand = cmLook3
                    daLook3.Fill(dsLook3, "Lookup3")

                    For intSubRow = 0 To dsLook3.Tables(0).Rows.Count - 1
                        rowLook3 = dsLook3.Tables(0).Rows(intSubRow)
                        pdb01 = New PEx.Common.clsDocumentSubItem
                        pdb01.ConnectString = dl.ConnectString
                        pdb01.Company = dl.CompanyCode
                        pdb01.DocumentNo = strDocNoSO
                        pdb01.ItemId = strItemID
                        pdb01.ReplicaItemSeq = intRIS
                        pdb01.SubitemSeq = rowLook3("SUBITEM_SEQ")
                        ' PERCENTAGE is the only optional column; the others are read directly, so
                        ' a null in any of them throws into the Catch.
                        If rowLook3.IsNull("PERCENTAGE") = False Then pdb01.Percentage = rowLook3("PERCENTAGE")
                        pdb01.Quantity = rowLook3("QUANTITY")
                        pdb01.DeliveredQuantity = 0
                        pdb01.Description = rowLook3("DESCRIPTION")
                        pdb01.Qualifier = rowLook3("QUALIFIER")
                        pdb01.DocumentGrossPrice = rowLook3("DOCUMENT_GROSS_PRICE")
                        pdb01.DocumentClaim = rowLook3("DOCUMENT_CLAIM")
                        pdb01.DocumentCommission = rowLook3("DOCUMENT_COMMISSION")
                        pdb01.DocumentNetPrice = rowLook3("DOCUMENT_NET_PRICE")
                        pdb01.OriginalShippedQuantity = 0
                        ' LINE_NO is copied, so the new sub-items keep the old line order.
                        pdb01.LineNo = rowLook3("LINE_NO")
                        pdb01.ContractItemID = intId
                        If pdb01.Save("") = False Then
                            'Failed to add item/sub-item
                            MessageBox.Show("An Error occurred saving your sales sub-item:" & vbNewLine & _
                                            pdb01.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            csohOld = Nothing
                            csohNew = Nothing
                            pdEst = Nothing
                            pdPrev = Nothing
                            docPO = Nothing
                            docSO = Nothing
                            csiNew01 = Nothing
                            pdi02 = Nothing
                            pdi01 = Nothing
                            pdb01 = Nothing
                            Return strContractNumberNew
                        End If
                    Next

                    strSQL = "SELECT * FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbNewLine
                    strSQL += " WHERE DOCUMENT_NO = @DocNo" & vbNewLine
                    strSQL += " AND ITEM_ID = @ItemID" & vbNewLine
                    strSQL += " AND REPLICA_ITEM_SEQ = @RIS"


                    cmLook3 = New SqlClient.SqlCommand(strSQL, cnLook)
                    ' The old PO's sub-items go to the new PO the same way, each carrying the new
                    ' ContractItemID.
                    cmLook3.Parameters.AddWithValue("@DocNo", strDocNoPrev)
                    cmLook3.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
                    cmLook3.Parameters.AddWithValue("@RIS", intRIS)
                    daLook3 = New SqlClient.SqlDataAdapter
                    dsLook3 = New DataSet("dsLookup3")
                    daLook3.SelectCommand = cmLook3
                    daLook3.Fill(dsLook3, "Lookup3")

                    For intSubRow = 0 To dsLook3.Tables(0).Rows.Count - 1
                        rowLook3 = dsLook3.Tables(0).Rows(intSubRow)
                        pdi02Sub = New PEx.Common.clsDocumentSubItem
                        pdi02Sub.ConnectString = dl.ConnectString
                        pdi02Sub.Company = dl.CompanyCode
                        pdi02Sub.DocumentNo = strDocNoPO
                        pdi02Sub.ItemId = strItemID
                        pdi02Sub.ReplicaItemSeq = intRIS
                        pdi02Sub.SubitemSeq = rowLook3("SUBITEM_SEQ")
                        If rowLook3.IsNull("PERCENTAGE") = False Then pdi02Sub.Percentage = rowLook3("PERCENTAGE")
                        pdi02Sub.Quantity = rowLook3("QUANTITY")
                        pdi02Sub.DeliveredQuantity = 0
                        pdi02Sub.Description = rowLook3("DESCRIPTION")
                        pdi02Sub.Qualifier = rowLook3("QUALIFIER")
                        pdi02Sub.DocumentGrossPrice = rowLook3("DOCUMENT_GROSS_PRICE")
                        pdi02Sub.DocumentClaim = rowLook3("DOCUMENT_CLAIM")
                        pdi02Sub.DocumentCommission = rowLook3("DOCUMENT_COMMISSION")
                        pdi02Sub.DocumentNetPrice = rowLook3("DOCUMENT_NET_PRICE")
                        pdi02Sub.OriginalShippedQuantity = 0
                        pdi02Sub.LineNo = rowLook3("LINE_NO")
                        pdi02Sub.ContractItemID = intId
                        If pdi02Sub.Save("") = False Then
                            'Failed to add item/sub-item
                            MessageBox.Show("An Error occurred saving your purchase sub-item:" & vbNewLine & _
                                            pdi02Sub.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            csohOld = Nothing
                            csohNew = Nothing
                            pdEst = Nothing
                            pdPrev = Nothing
                            docPO = Nothing
                            docSO = Nothing
                            csiNew01 = Nothing
                            pdi02 = Nothing
                            pdi01 = Nothing
                            pdb01 = Nothing
                            pdi02Sub = Nothing
                            Return strContractNumberNew
                        End If
                    Next

                End If

            Next

            'Update contract summary from sub item details
            'But only if doc nos available (i.e. if not deleted, and there were docs for both PO & SO)
            If blnDocsOK Then
                'Purchase sum
                If UpdatePurchaseContractFromSubItems(dl, strContractNew, True, False, False) = False Then
                    ' Both roll-ups run in estimate-only mode and find the new SO and PO through
                    ' Reference1, which holds strContractNew, so the new estimate lines are
                    ' recalculated from the copied sub-items.
                    blnSummUpdateError = True
                End If
                'Sales sum
                If UpdateSalesContractFromSubItems(dl, strContractNew, True, False, False) = False Then
                    blnSummUpdateError = True
                End If
            End If

            'Update contract new values for docno and save - gets assigned first transfer reference on POR
            If blnDocsOK Then csohNew.DocumentNo = Convert.ToInt32(Replace(strDocNoSO, "SFSO", ""))
            ' The header's DocumentNo is reset to the numeric part of the new SO number, for
            ' example SFSO1234 gives 1234, and the header is saved a second time. Without
            ' documents it keeps intNo.
            If Not (csohNew.SaveToDatabase = strContractNew) Then
                MessageBox.Show("Error saving new contract (2)." & vbNewLine & csohNew.ErrorMessage, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                csohOld = Nothing
                csohNew = Nothing
                pdEst = Nothing
                pdPrev = Nothing
                docPO = Nothing
                docSO = Nothing
                csiNew01 = Nothing
                pdi02 = Nothing
                pdi01 = Nothing
                pdb01 = Nothing
                pdi02Sub = Nothing
                Return strContractNumberNew
            End If

            csohOld = Nothing
            csohNew = Nothing
            pdEst = Nothing
            pdPrev = Nothing
            docPO = Nothing
            docSO = Nothing
            csiNew01 = Nothing
            pdi02 = Nothing
            pdi01 = Nothing
            pdb01 = Nothing
            pdi02Sub = Nothing

            strContractNumberNew = strContractNew
            ' A roll-up problem still returns the new number and always shows a message, even when
            ' blnSilent is True.
            If blnSummUpdateError Then
                MessageBox.Show("Contract copied OK, but update of summary values reported a problem. New Contract is " & strContractNew & ".", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                If blnSilent = False Then
                    MessageBox.Show("Contract copied OK. New Contract is " & strContractNew & ".", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            ' An exception shows a message and leaves strContractNumberNew as it stood, which is
            ' empty unless the failure came after the final assignment.
            MessageBox.Show("Failed to copy contract." & vbNewLine & ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Finally closes cnLook on every path; the later Close call on the closed connection
            ' has no effect.
            cnLook.Close()
        End Try

        'Close connection
        daLook = Nothing
        dsLook = Nothing
        daLook2 = Nothing
        dsLook2 = Nothing
        daLook3 = Nothing
        dsLook3 = Nothing
        cnLook.Close()

        Return strContractNumberNew

    End Function

    ''' <summary>
    ''' Reopens a contract's PO and SO: document status becomes UA with the cancellation fields
    ''' cleared, then every line of those documents gets status B. It returns True when either
    ''' statement changed a row. Exceptions are caught and return the value reached so far.
    ''' </summary>
    Public Shared Function UnCancelOrders( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal strContractNo As String _
        ) As Boolean

        Dim blnOK As Boolean = False
        Dim strSQL As String

        Dim cnCommand As New SqlClient.SqlConnection
        cnCommand.ConnectionString = dl.ConnectString
        cnCommand.Open()

        Try
            Dim cmCommand As SqlClient.SqlCommand

            Using cnCommand

                cmCommand = New SqlClient.SqlCommand

                With cmCommand
                    .Connection = cnCommand

                    'Set SQL
                    strSQL = "UPDATE DSDBA.DOCUMENTS" & vbNewLine
                    ' The cancellation user, date and reason are set to NULL rather than to
                    ' blanks.
                    strSQL += " SET STATUS = 'UA'," & vbNewLine
                    strSQL += " CANCELLED_BY = NULL," & vbNewLine
                    strSQL += " CANCELLATION_DATE = NULL," & vbNewLine
                    strSQL += " CANCEL_REASON = NULL" & vbNewLine
                    strSQL += " WHERE DOCUMENT_TYPE IN ('PO','SO')" & vbNewLine
                    strSQL += " AND REFERENCE_1 = @ContractNo"
                    .CommandText = strSQL
                    .Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))

                    'Execute
                    If .ExecuteNonQuery > 0 Then blnOK = True

                    'Set SQL
                    strSQL = "UPDATE DSDBA.DOCUMENT_ITEMS" & vbNewLine
                    strSQL += " SET STATUS = 'B'" & vbNewLine
                    strSQL += " WHERE DOCUMENT_NO IN " & vbNewLine
                    strSQL += " (SELECT DOCUMENT_NO" & vbNewLine
                    strSQL += " FROM DSDBA.DOCUMENTS" & vbNewLine
                    strSQL += " WHERE DOCUMENT_TYPE IN ('PO','SO')" & vbNewLine
                    strSQL += " AND REFERENCE_1 = @ContractNo)"
                    ' The second statement reuses the @ContractNo parameter already on the
                    ' command, and the two updates are not wrapped in one transaction.
                    .CommandText = strSQL

                    'Execute
                    If .ExecuteNonQuery > 0 Then blnOK = True

                End With

            End Using

        Catch ex As Exception
        End Try

        cnCommand.Close()

        Return blnOK

    End Function

    ''' <summary>
    ''' Sets BankID on the STA_COMPANIES row whose CompanyID is lngCustomerID. Exceptions pass to
    ''' the caller after the Finally closes the connection.
    ''' </summary>
    Public Shared Function SetBankForCustomer( _
        ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal lngCustomerID As Long, _
        ByVal intBankID As Integer _
        ) As Integer

        Dim blnOK As Boolean = False
        Dim cnUpdate As New SqlClient.SqlConnection
        Dim cmUpdate As SqlClient.SqlCommand
        Dim strSQL As String

        cnUpdate.ConnectionString = dl.ConnectString
        cnUpdate.Open()
        Try

        strSQL = "UPDATE PCSDBA.STA_COMPANIES" & vbNewLine
        strSQL += " SET BankID = @BankID" & vbNewLine
        strSQL += " WHERE CompanyID = @CustomerID"
        cmUpdate = New SqlClient.SqlCommand
        cmUpdate.Connection = cnUpdate
        cmUpdate.CommandText = strSQL
        cmUpdate.Parameters.AddWithValue("@BankID", intBankID)
        cmUpdate.Parameters.AddWithValue("@CustomerID", lngCustomerID)

        ' Success means at least one row changed; a CompanyID with no row gives False.
        If cmUpdate.ExecuteNonQuery > 0 Then blnOK = True

        Finally
        cnUpdate.Close()
        End Try

        ' CInt converts the Boolean the Visual Basic way: a changed row returns -1 and no change
        ' returns 0.
        Return CInt(blnOK)

    End Function


    ''' <summary>
    ''' Keeps a per-user usage count for an object type and name through clsSTAObjectAuditUse. An
    ''' existing entry is incremented, a missing one starts at 1, and LastUpdated becomes today.
    ''' Retrieve and Save errors go to strErrorLOgFile instead of being shown.
    ''' </summary>
    Public Shared Sub AddObjectAuditEntry( _
            ByVal dl As PEx.Common.clsDatabaseLogon, _
            ByVal strWindowsUserName As String, _
            ByVal strObjectType As String, _
            ByVal strObjectName As String, _
            ByVal strErrorLOgFile As String _
            )

        Dim csoaou As clsSTAObjectAuditUse
        Dim strUser As String

        'Get the user's logon name
        strUser = PEx.Net.ssStrings.ssRightOfChar(strWindowsUserName, "\")
        ' A fixed set of Windows names and database logons is mapped to one shared user name, and
        ' the If below skips auditing for that name, compared without regard to case.
        If strUser = "Sam" Then strUser = "SamT"
        If strUser = "sam.taylor" Then strUser = "SamT"
        If strUser.ToUpper = "DEVELOPER" Then strUser = "SamT"
        If dl.UserName = "SA" Then strUser = "SamT"
        If dl.UserName = "DSDBA" Then strUser = "SamT"
        If dl.UserName = "SQSDBA" Then strUser = "SamT"
        If dl.UserName = "PSFADMIN" Then strUser = "SamT"

        If strUser.ToUpper <> "SAMT" Then

            'Retrieve object based on type, name and user
            csoaou = New clsSTAObjectAuditUse
            csoaou.ConnectString = dl.ConnectString
            csoaou.ObjectType = strObjectType
            csoaou.ObjectName = strObjectName
            csoaou.ObjectUser = strUser
            ' Retrieve looks up the entry by the type, name and user set just above.
            If csoaou.Retrieve Then
                'Found - increase usage by 1
                csoaou.Usage += 1I
            Else
                'Error retrieving or not found
                If csoaou.ErrorMessage <> "" Then
                    PEx.Net.ssLogFiles.AddToFileWithTimestamp(strErrorLOgFile, "Error retrieving object audit entry: " & csoaou.ErrorMessage)
                End If
                ' A failed Retrieve is logged when it has an error message and is then treated
                ' like a missing entry, so Save is still called with Usage 1.
                csoaou.Usage = 1I
            End If
            ' Date.Today stores the date with a midnight time.
            csoaou.LastUpdated = Date.Today

            'Save (either add or update)
            If csoaou.Save Then
                'Fine
            Else
                'Not saved...log it and watch out for problems
                If csoaou.ErrorMessage <> "" Then
                    ' Save failures are logged only when ErrorMessage is non-empty, and are never
                    ' shown to the user.
                    PEx.Net.ssLogFiles.AddToFileWithTimestamp(strErrorLOgFile, "Error saving object audit entry: " & csoaou.ErrorMessage)
                End If
            End If

            csoaou = Nothing

        End If

    End Sub


End Class
