' Stand-in of the vendor framework (PEx.Common.clsCalculations), written from the library's call sites:
' the unit conversions the library's own SQL applies (DSDBA.UNITS_OF_MEASURE, pounds per kilo).

Namespace PEx.Common

    ''' <summary>
    ''' Quantity, price and value conversions of document lines. Base unit is the kilo (CONV_FACTOR of a unit
    ''' is its size in kilos; the pound, unit "0004", is 1 / pounds per kilo). Signs are kept.
    ''' </summary>
    Public Class clsCalculations

        Private Const mstrPoundUom As String = "0004"

        ''' <summary>
        ''' Factor and group of a unit from DSDBA.UNITS_OF_MEASURE; factor 1 and group 0 when the unit is
        ''' unknown or cannot be read.
        ''' </summary>
        Private Shared Sub GetUnit(ByVal dl As clsDatabaseLogon, ByVal strUom As String, ByVal dblPoundsPerKilo As Double,
                                   ByRef dblFactor As Double, ByRef intGroup As Integer)
            dblFactor = 1 : intGroup = 0
            Try
                Dim dt As DataTable = GetTable(dl.ConnectString, "SELECT CONV_FACTOR, GROUP_CODE FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = @Uom",
                                               "@Uom", If(strUom, ""))
                If dt.Rows.Count > 0 Then
                    If Not dt.Rows(0).IsNull("CONV_FACTOR") Then dblFactor = CDbl(dt.Rows(0)("CONV_FACTOR"))
                    If Not dt.Rows(0).IsNull("GROUP_CODE") Then intGroup = CInt(dt.Rows(0)("GROUP_CODE"))
                End If
            Catch
            End Try
            If strUom = mstrPoundUom AndAlso dblPoundsPerKilo <> 0 Then dblFactor = 1 / dblPoundsPerKilo
            If dblFactor = 0 Then dblFactor = 1
        End Sub

        ''' <summary>
        ''' Kilos of a sub-item quantity counted in outer units: qty × inner quantity × inner conversion
        ''' factor × the delivery unit's factor. When the outer unit is itself a weight (group -1) the quantity
        ''' is already a weight and only the unit factor applies.
        ''' </summary>
        Public Shared Function GetItemQuantity(ByVal dl As clsDatabaseLogon, ByVal qty As Object, ByVal strOuterUoM As String,
                                               ByVal dblInnerQty As Double, ByVal dblConvFactor As Double, ByVal strUomCode As String,
                                               ByVal dblPoundsPerKilo As Double) As Double
            Dim dblQty As Double = ToDbl(qty)
            If dblQty = 0 Then Return 0
            Dim dblUom As Double, intUomGroup As Integer, dblOuter As Double, intOuterGroup As Integer
            GetUnit(dl, strUomCode, dblPoundsPerKilo, dblUom, intUomGroup)
            GetUnit(dl, strOuterUoM, dblPoundsPerKilo, dblOuter, intOuterGroup)
            If intOuterGroup = -1 Then Return dblQty * dblUom
            Return dblQty * dblInnerQty * dblConvFactor * dblUom
        End Function

        ''' <summary>
        ''' A price per price unit turned into a price per kilo: price / the price unit's factor. blnNet False
        ''' converts the gross price; True the gross price less claim and commission.
        ''' </summary>
        Public Shared Function GetItemPricePerKilo(ByVal dl As clsDatabaseLogon, ByVal grossPrice As Object, ByVal claim As Object,
                                                   ByVal commission As Object, ByVal strUomCode As String, ByVal strOuterUoM As String,
                                                   ByVal strPricePerUom As String, ByVal blnNet As Boolean, ByVal dblPoundsPerKilo As Double) As Double
            Dim dblPrice As Double = ToDbl(grossPrice)
            If blnNet Then dblPrice -= ToDbl(claim) + ToDbl(commission)
            Dim dblPer As Double, intGroup As Integer
            GetUnit(dl, strPricePerUom, dblPoundsPerKilo, dblPer, intGroup)
            Return dblPrice / dblPer
        End Function

        ''' <summary>
        ''' Value of a quantity at a price per kilo. blnLessClaimAndCommission deducts claim and commission
        ''' (per price unit, turned into per kilo). blnQuantityInOuterUnits converts dblQty from outer units to
        ''' kilos first (as GetItemQuantity); False takes it as kilos already.
        ''' </summary>
        Public Shared Function GetLineValue(ByVal dl As clsDatabaseLogon, ByVal blnLessClaimAndCommission As Boolean, ByVal dblQty As Double,
                                            ByVal dblPricePerKilo As Double, ByVal claim As Object, ByVal commission As Object,
                                            ByVal strPricePerUom As String, ByVal dblInnerQty As Double, ByVal dblConvFactor As Double,
                                            ByVal strUomCode As String, ByVal blnQuantityInOuterUnits As Boolean, ByVal dblPoundsPerKilo As Double) As Double
            Dim dblKilos As Double = dblQty
            If blnQuantityInOuterUnits Then
                Dim dblUom As Double, intGroup As Integer
                GetUnit(dl, strUomCode, dblPoundsPerKilo, dblUom, intGroup)
                dblKilos = dblQty * dblInnerQty * dblConvFactor * dblUom
            End If
            Dim dblPrice As Double = dblPricePerKilo
            If blnLessClaimAndCommission Then
                Dim dblPer As Double, intGroup As Integer
                GetUnit(dl, strPricePerUom, dblPoundsPerKilo, dblPer, intGroup)
                dblPrice -= (ToDbl(claim) + ToDbl(commission)) / dblPer
            End If
            Return dblKilos * dblPrice
        End Function

    End Class

End Namespace
