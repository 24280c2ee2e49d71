' Works out the best current sale discount for one item row from item-level promotions and then a
' customer-level one, and returns the discount type and amount separated by a tab. GetOnSalePrice
' resets shared module state and calls ReadSalePrice once per promotion key. Each candidate
' replaces NewSalePrice only if it is strictly lower, so the cheapest price wins and earlier keys
' keep ties. Text comparisons here ignore case because of Option Compare Text.
Option Compare Text
Imports DrareRel.Common
Imports System.Data.SqlClient
Imports System.Data
Partial Public Module Promotions

    Public Function GetOnSalePrice(dt As DataTable, Optional VCameFromPromotionsVB As Boolean = False) As String
        ' Reset first, because every ReadSalePrice compares against NewSalePrice and may set
        ' Excluded; both prices start at the row's own sale price.
        Discount = 0 ' reset
        Excluded = False
        SalePrice = dt(0).Item("saleprice")
        NewSalePrice = dt(0).Item("saleprice")
        WD = "" ' WhyDiscounted 
        ' Item promotions are read when the flag is N, or when it is Y and the caller passes True,
        ' in the order vendor, MG, product, UPC, SG, SSG, PU1 to PU4, using only the first row of
        ' dt.
        If UsePromotionsAdmin = "N" Or (UsePromotionsAdmin = "Y" And VCameFromPromotionsVB) Then
            ReadSalePrice("V", dt(0).Item("vendorid"), dt(0).Item("saleprice"))
            ReadSalePrice("G", dt(0).Item("MG"), dt(0).Item("saleprice"))
            ReadSalePrice("P", dt(0).Item("ProductID"), dt(0).Item("saleprice"))
            ReadSalePrice("U", dt(0).Item("UPC"), dt(0).Item("saleprice"))
            ReadSalePrice("S", dt(0).Item("SG"), dt(0).Item("saleprice"))
            ReadSalePrice("B", dt(0).Item("SSG"), dt(0).Item("saleprice"))
            ReadSalePrice("1", dt(0).Item("PU1"), dt(0).Item("saleprice"))
            ReadSalePrice("2", dt(0).Item("PU2"), dt(0).Item("saleprice"))
            ReadSalePrice("3", dt(0).Item("PU3"), dt(0).Item("saleprice"))
            ReadSalePrice("4", dt(0).Item("PU4"), dt(0).Item("saleprice"))
        End If
        ' now look by customerID
        Dim customerid As String
        ' The customer comes from the first POSCustomer row for this store and register; with no
        ' row there is no customer discount.
        Dim dtC As DataTable = SQLWithResults($"select * from {RENROZOTempDB}.dbo.POSCustomer with (nolock) where storeid='{SqlText(StoreNo)}' and register='{SqlText(CashRegisterNo)}'", False)

        If dtC.Rows.Count > 0 Then
            customerid = dtC(0).Item("Customerid")
        Else
            customerid = ""

        End If
        If customerid <> "" Then ' only calc onsale for onsale.onsaletype 'E customer scenarios
            Dim strOnSale As String
            ' Unlike ReadSalePrice, the date window here is strict at both ends; a figure of 30001
            ' is returned as 0, which marks exclusion.
            strOnSale = "select OnSaleType,OnSaleID,OnSaleMethod,case OnSaleFigure when 30001 then 0 else onsalefigure " & vbCrLf &
            "end as OnSaleFigure,FromDate,Todate,lastModified,UserCode,StoreID from onsale with (nolock) " & vbCrLf &
            $"where onsaletype='E' and onsaleid='{SqlText(customerid)}' and storeid in('{SqlText(StoreNo)}','zzzzz') " &
            "and fromdate<getdate() and todate>getdate() order by storeid"
            onSale = SQLWithResults(strOnSale, False)
            If onSale.Rows.Count > 0 Then
                If onSale(0)("onsalefigure") = 0 Then ' become 30001
                    Excluded = True
                End If
            End If
            If onSale.Rows.Count > 0 Then
                ' The customer promotion is computed from the original sale price but must beat
                ' the price already lowered by item promotions. Example with saleprice 20 and an
                ' item price of 15: percent 30 gives 14 and wins; Discount 4 gives 16 and loses.
                Select Case onSale(0)("onsalemethod")
                    Case Is = "percent"
                        If dt(0)("saleprice") * (100 - onSale(0)("onSaleFigure")) / 100 < NewSalePrice Then
                            NewSalePrice = dt(0)("saleprice") * (100 - onSale(0)("onSaleFigure")) / 100
                            DiscType = "%"
                            Discount = onSale(0)("onSaleFigure")
                            WD = "Customer Discount"

                        End If
                    Case Is = "Amount"
                        If onSale(0)("onsalefigure") < NewSalePrice Then
                            NewSalePrice = onSale(0)("onsalefigure")
                            DiscType = "$"
                            Discount = dt(0)("saleprice") - (onSale(0)("onsalefigure"))
                            WD = "Customer Discount"
                        End If
                    Case Is = "Discount"
                        If (dt(0)("saleprice") - onSale(0)("onSaleFigure")) < NewSalePrice Then
                            NewSalePrice = dt(0)("saleprice") - onSale(0)("onSaleFigure")
                            DiscType = "$"
                            Discount = onSale(0)("onsalefigure")
                            WD = "Customer Discount"
                        End If
                End Select
            End If
        End If
        ' An exclusion from any promotion with figure 0 overrides whatever was found, so the
        ' result is a zero dollar discount.
        If Excluded Then
            DiscType = "$"
            Discount = 0
        End If
        If Discount > 0 And WD <> "" Then
            WhyDisc(WD)
        End If
        ' For example "%", a tab, then "25".
        Return DiscType & vbTab & Discount
    End Function

    ''' <summary>
    ''' An empty key is skipped; otherwise only the first row, ordered by storeid, among this
    ''' store's and 'zzzzz' rows active now is used.
    ''' </summary>
    Public Sub ReadSalePrice(vOnSaleType As String, vOnSaleID As String, vSalePrice As Decimal)
        If vOnSaleID = "" Then Exit Sub
        Dim strOnSale As String = $"select OnSaleType,OnSaleID,OnSaleMethod,case OnSaleFigure when 30001 then 0 else onsalefigure end as OnSaleFigure,FromDate,Todate," & vbCrLf &
            $"        lastModified,UserCode,StoreID from onsale with (nolock) where onsaletype='{SqlText(vOnSaleType)}' and onsaleid='{SqlText(vOnSaleID)}' " & vbCrLf &
            "        and storeid in('" & SqlText(StoreNo) & "','zzzzz') and getdate() between fromdate and todate order by storeid"
        onSale = SQLWithResults(strOnSale, False)
        If onSale.Rows.Count > 0 Then
            ' Processing still continues below; for an Amount row a 0 figure sets NewSalePrice to
            ' 0, and GetOnSalePrice cancels the discount afterwards.
            If onSale(0)("onsalefigure") = 0 Then ' become 30001
                Excluded = True
            End If
            Dim saleReason As String = ""
            Select Case vOnSaleType
                Case "V"
                    saleReason = $"On Sale By Vendor For: {vOnSaleID}"
                Case "G"
                    saleReason = $"On Sale By MG For: {vOnSaleID}"
                Case "P"
                    saleReason = $"On Sale By Product For: {vOnSaleID}"
                Case "U"
                    saleReason = $"On Sale By UPC For: {vOnSaleID}"
                Case "S"
                    saleReason = $"On Sale By SG For: {vOnSaleID}"
                Case "B"
                    saleReason = $"On Sale By SSG For: {vOnSaleID}"
                Case "1"
                    saleReason = $"On Sale By PU1 For: {vOnSaleID}"
                Case "2"
                    saleReason = $"On Sale By PU2 For: {vOnSaleID}"
                Case "3"
                    saleReason = $"On Sale By PU3 For: {vOnSaleID}"
                Case "4"
                    saleReason = $"On Sale By PU4 For: {vOnSaleID}"
            End Select
            ' With vSalePrice 20: percent 25 gives 15 with Discount 25; Amount 12 sets the price
            ' to 12 with Discount 8; Discount 5 gives 15 with Discount 5.
            Select Case onSale(0)("onsalemethod")
                Case Is = "percent"
                    If vSalePrice * (100 - onSale(0)("onSaleFigure")) / 100 < NewSalePrice Then
                        NewSalePrice = vSalePrice * (100 - onSale(0)("onSaleFigure")) / 100
                        DiscType = "%"
                        Discount = onSale(0)("onSaleFigure")
                        WD = String.Format("{0}% {1}", Discount, saleReason)
                    End If
                Case Is = "Amount"
                    If onSale(0)("onsalefigure") < NewSalePrice Then
                        NewSalePrice = onSale(0)("onsalefigure")
                        DiscType = "$"
                        Discount = vSalePrice - (onSale(0)("onsalefigure"))
                        WD = saleReason & " by Amount"
                    End If
                Case Is = "Discount"
                    If (vSalePrice - onSale(0)("onSaleFigure")) < NewSalePrice Then
                        NewSalePrice = vSalePrice - onSale(0)("onSaleFigure")
                        DiscType = "$"
                        Discount = onSale(0)("onsalefigure")
                        WD = String.Format("${0} {1}", onSale(0)("onsalefigure"), saleReason)
                    End If
            End Select
        End If
    End Sub

    Public Sub WhyDisc(vX As String)
        ' The reason is added on a new line only if WhyDiscounted does not already contain it,
        ' ignoring case, so repeated calls don't duplicate it.
        If InStr(WhyDiscounted, vX) = 0 Then
            WhyDiscounted = WhyDiscounted & vbCrLf & vX
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes so values can sit inside the quoted SQL literals built above.
    ''' </summary>
    Private Function SqlText(value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Module
