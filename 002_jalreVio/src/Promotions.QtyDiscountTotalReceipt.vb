' Applies two kinds of price promotion to the lines of a sale: tiered quantity deals and
' whole-receipt discounts. Both functions copy the qualifying lines into a temporary SQL table
' through CreateTempTable and adjust discounts or prices in memory. They then write the table back
' and run one SQL batch that folds the per-line results into PosTemp, records the promotion id in
' each line's Promotions list and calls CalcSubTotals. CalculateDiscount prices the quantity tiers
' and reports leftover units through the shared QtyDiscRemainingQty. Option Compare Text makes the
' string tests here case-insensitive.
Option Compare Text

Imports VB = Microsoft.VisualBasic
Imports DrareRel.Common

Partial Public Module Promotions

    ''' <summary>
    ''' Returns the CreateTempTable message if there is one, or an error text if anything throws.
    ''' Otherwise it returns an empty string, including when there is no quantity or no tier
    ''' matches.
    ''' </summary>
    Public Function CalcPromotionQtyDiscount(r As DataRow) As String
        Try
            ' Percentage-type promotions are handled wholly by CalcPromotionQtyDiscount2, and its
            ' result is not passed back.
            If r!bogodiscounttype = "%" Then
                CalcPromotionQtyDiscount2(r)
                Return ""
            End If
            Dim CreateTempTableQuery As String = ""
            Dim TempTable = GetTempTableName("promoQtyDiscount")
            CreateTempTableQuery = CreateTempTable(TempTable, DiscountList)

            If CreateTempTableQuery <> "" Then
                Return CreateTempTableQuery
            End If
            If TotalQuantity = 0 Then
                Return ""
            End If
            ' Rows come with the most expensive unit first, so the costliest units get the tier
            ' price and the cheapest become leftovers.
            Dim IndivItems2 = SQLWithResults($"select *,cast('' as varchar(1)) as DiscQty from {TempTable} order by subtotal/quantity desc", True)
            ' For type R, the rpiv sale price for this store replaces the line price and the
            ' subtotal is rebuilt from it. If no rpiv row matches, dt2(0)(0) throws and the Catch
            ' returns the error text.
            If QtyDiscQType = "R" Then
                For Each rp As DataRow In IndivItems2.Rows
                    Dim dt2 = SQLWithResults($"select saleprice from rpiv with (nolock) where upc='{Replace(rp!upc.ToString(), "'", "''")}' and storeid='{Replace(StoreNo, "'", "''")}'", True)
                    rp!saleprice = CDec(dt2(0)(0))
                    rp!subtotal = rp!saleprice * rp!quantity - rp!discount
                Next
            End If
            IndivItems2.DefaultView.Sort = "subtotal DESC"
            ' Reset before the call because CalculateDiscount writes this value only when some
            ' quantity fits no tier.
            QtyDiscRemainingQty = 0
            ' Holds the tier price for the matched units, not the amount taken off.
            Dim TotalDiscount = CalculateDiscount(r, TotalQuantity)
            If TotalDiscount = 0 Then
                Return ""
            End If
            Dim IndivItems2COPY As DataTable = IndivItems2.Copy
            IndivItems2COPY.Rows.Clear()
            ' Leftover units that fit no tier are taken off the end of the list, which holds the
            ' cheapest units. They go into the copy so they stay untouched and are merged back
            ' before the write-back.
            If QtyDiscRemainingQty > 0 Then
                For i = 1 To QtyDiscRemainingQty
                    Dim itemArray As Object() = IndivItems2(IndivItems2.Rows.Count - 1).ItemArray
                    IndivItems2COPY.Rows.Add(itemArray)
                    IndivItems2.Rows.RemoveAt(IndivItems2.Rows.Count - 1)
                Next
            End If
            Dim TotalSubtotal As Decimal
            Dim CQty As Integer
            Dim updatedTotalItemSubTotal As Decimal
            updatedTotalItemSubTotal = 0
            ' Each row counts as one unit here, and the loop sums the unit prices of the units
            ' that get the tier price.
            CQty = TotalQuantity - QtyDiscRemainingQty
            For i = 0 To IndivItems2.Rows.Count - 1
                If CQty < 1 Then Exit For
                updatedTotalItemSubTotal += IndivItems2(i)!subtotal / IndivItems2(i)!quantity
                CQty -= 1
            Next

            ' Amount taken off is the regular price of the matched units minus their tier price.
            Dim TDiscount = updatedTotalItemSubTotal - TotalDiscount
            Dim EachSubtotalDiscount As Decimal = TDiscount / (TotalQuantity - QtyDiscRemainingQty)
            Dim itemDiscount As Decimal
            CQty = TotalQuantity - QtyDiscRemainingQty
            For i = 0 To IndivItems2.Rows.Count - 1
                If CQty < 1 Then Continue For
                If QtyDiscQType = "R" Then
                    IndivItems2(i)!discount = 0
                    ' Type R clears prior discounts and sets each matched unit to the average tier
                    ' price.
                    IndivItems2(i)!saleprice = TotalDiscount / (TotalQuantity - QtyDiscRemainingQty)
                Else
                    ' The discount is split in proportion to unit price and rounded to cents, and
                    ' the last unit takes the rest so the parts add to exactly TDiscount. For
                    ' example, 3.00 over units of 5.00, 3.00 and 2.00 gives 1.50, 0.90 and 0.60.
                    If CQty = 1 Then
                        itemDiscount = TDiscount - TotalSubtotal
                        TotalSubtotal = 0
                    Else
                        itemDiscount = IndivItems2(i)!subtotal / IndivItems2(i)!quantity / updatedTotalItemSubTotal * TDiscount
                        TotalSubtotal += itemDiscount.ToString("F2")
                    End If
                    ' Added to any discount the row already carries. The F2 string is converted
                    ' back to a number for the sum.
                    IndivItems2(i)!discount += itemDiscount.ToString("F2")
                    IndivItems2(i)!discountType = "$"
                End If
                CQty -= 1
            Next

            IndivItems2.Merge(IndivItems2COPY)
            DataTableToSQLTable(IndivItems2, TempTable)
            ' The column is fixed at two decimals before the SQL below sums it.
            SQLImmediate($"alter table {TempTable} alter column discount decimal(12,2)", True)
            ' The batch turns leftover percent discounts into dollars per unit, then sums the
            ' discount per line id into PosTemp. The like test on the id wrapped in commas keeps a
            ' line from getting this promotion twice, because it matches the comma and id that
            ' concat appends.
            CreateTempTableQuery = $"update {TempTable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.saleprice=b.saleprice,a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,
a.Promotions=concat(a.Promotions,',','{Replace(r!id.ToString(), "'", "''")}') from {PosTemp} a,
(select id,saleprice,discounttype,sum(discount) as discount 
from {TempTable} group by id,discounttype,saleprice) b 
where a.id=b.id and not concat(a.Promotions,',') like '%,{Replace(r!id.ToString(), "'", "''")},%'"
            SQLImmediate(CreateTempTableQuery, True)
            CalcSubTotals("Qty Discount")
            Return ""

        Catch ex As Exception
            Return "Error in Calc Promo Qty Disc" & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks tiers 5 down to 1 and takes the first one whose buyqty is nonzero and not above
    ''' quantity. Grouped promotions price every unit at that tier. Otherwise full multiples are
    ''' priced there and the remainder is priced by a recursive call. Units that fit no tier go to
    ''' QtyDiscRemainingQty and are priced 0, and an exception also gives 0.
    ''' </summary>
    Public Function CalculateDiscount(r As DataRow, quantity As Integer) As Decimal
        Try
            Dim Dis As Decimal

            If r!buyqty5 <> 0 And quantity >= r!buyqty5 Then
                If r!isgrouped = 1 Then
                    Dis = quantity * r!sellforamount5
                    Return Dis
                End If
                Dim m As Integer = quantity Mod r!buyqty5
                Dim q As Integer = quantity - m
                Dis = q * r!sellforamount5
                If Not m = 0 Then
                    Dis += CalculateDiscount(r, m)
                Else
                    ' Here q equals quantity, so this repeats the value computed just above.
                    Dis = quantity * r!sellforamount5
                End If
                Return Dis
            ElseIf r!buyqty4 <> 0 And quantity >= r!buyqty4 Then
                If r!isgrouped = 1 Then
                    Dis = quantity * r!sellforamount4
                    Return Dis
                End If
                Dim m As Integer = quantity Mod r!buyqty4
                Dim q As Integer = quantity - m
                Dis = q * r!sellforamount4
                If Not m = 0 Then
                    Dis += CalculateDiscount(r, m)
                Else
                    Dis = quantity * r!sellforamount4
                End If
                Return Dis
            ElseIf r!buyqty3 <> 0 And quantity >= r!buyqty3 Then
                If r!isgrouped = 1 Then
                    Dis = quantity * r!sellforamount3
                    Return Dis
                End If
                Dim m As Integer = quantity Mod r!buyqty3
                Dim q As Integer = quantity - m
                Dis = q * r!sellforamount3
                If Not m = 0 Then
                    Dis += CalculateDiscount(r, m)
                Else
                    Dis = quantity * r!sellforamount3
                End If
                Return Dis
            ElseIf r!buyqty2 <> 0 And quantity >= r!buyqty2 Then
                If r!isgrouped = 1 Then
                    Dis = quantity * r!sellforamount2
                    Return Dis
                End If
                ' For example, 5 units with buyqty2=3 at 4.00 and buyqty1=2 at 5.00 give m=2 and
                ' q=3, which prices 12.00. The call for 2 then matches tier 1 for 10.00, for a
                ' total of 22.00.
                Dim m As Integer = quantity Mod r!buyqty2
                Dim q As Integer = quantity - m
                Dis = q * r!sellforamount2
                If Not m = 0 Then
                    Dis += CalculateDiscount(r, m)
                Else
                    Dis = quantity * r!sellforamount2
                End If
                Return Dis
            ElseIf r!buyqty1 <> 0 And quantity >= r!buyqty1 Then
                If r!isgrouped = 1 Then
                    Dis = quantity * r!sellforamount1
                    Return Dis
                End If
                Dim m As Integer = quantity Mod r!buyqty1
                Dim q As Integer = quantity - m
                Dis = q * r!sellforamount1
                If Not m = 0 Then
                    Dis += CalculateDiscount(r, m)
                Else
                    Dis = quantity * r!sellforamount1
                End If
                Return Dis
            End If
            ' Reached only when quantity is below every set tier, so QtyDiscRemainingQty ends as
            ' the final remainder of the recursion.
            QtyDiscRemainingQty = quantity
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Spreads a receipt-wide discount over the temp table rows once their summed unit prices reach
    ''' MinTotalReceiptAmount. Below that amount nothing is written or recalculated.
    ''' </summary>
    Public Function CalcPromotionTotalReceipt(r As DataRow) As String
        Try
            Dim CreateTempTableQuery As String = ""
            Dim TempTable = GetTempTableName("promoTotalReceipt")
            CreateTempTableQuery = CreateTempTable(TempTable, DiscountList)
            If CreateTempTableQuery <> "" Then
                Return CreateTempTableQuery
            End If
            If TotalQuantity = 0 Then
                Return ""
            End If
            Dim IndivItems2 = SQLWithResults($"select * from {TempTable} order by subtotal/quantity desc", True)
            Dim TotalSubtotal As Decimal
            TotalSubtotal = 0
            ' Sums one unit price per row, not the line subtotals.
            For i = 0 To IndivItems2.Rows.Count - 1
                TotalSubtotal += IndivItems2(i)!subtotal / IndivItems2(i)!quantity
            Next
            Dim TotalDiscount As Decimal
            TotalDiscount = r!TotalReceiptDiscountFigure
            Dim itemDiscount As Decimal
            Dim TotalSubtotal2 As Decimal
            If TotalSubtotal >= r!MinTotalReceiptAmount Then
                For i = 0 To IndivItems2.Rows.Count - 1
                    ' Dollar discounts are split by unit price with the cents remainder on the
                    ' last row, as in the quantity path. For example, 2.00 over unit prices of
                    ' 6.00 and 4.00 gives 1.20, then 0.80.
                    If r!TotalReceiptDiscountType = "$" Then
                        If i = IndivItems2.Rows.Count - 1 Then
                            itemDiscount = TotalDiscount - TotalSubtotal2
                            TotalSubtotal2 = 0
                        Else
                            itemDiscount = IndivItems2(i)!subtotal / IndivItems2(i)!quantity / TotalSubtotal * TotalDiscount
                            TotalSubtotal2 += itemDiscount.ToString("F2")
                        End If
                        IndivItems2(i)!discount += itemDiscount.ToString("F2")
                        IndivItems2(i)!discountType = "$"
                    Else
                        ' Percent discounts are turned into dollars per unit at once; for example,
                        ' 10 percent on a 4.00 unit adds 0.40.
                        IndivItems2(i)!discounttype = "$"
                        IndivItems2(i)!discount += IndivItems2(i)!subtotal / IndivItems2(i)!quantity * TotalDiscount / 100.0
                    End If
                Next
                DataTableToSQLTable(IndivItems2, TempTable)
                SQLImmediate($"alter table {TempTable} alter column discount decimal(12,2)", True)
                CreateTempTableQuery = $"update {TempTable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{Replace(r!id.ToString(), "'", "''")}') 
        from {PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {TempTable} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{Replace(r!id.ToString(), "'", "''")},%'"
            End If
            ' CreateTempTableQuery is still empty when the minimum was not met, so the update and
            ' subtotal step are skipped.
            If CreateTempTableQuery <> "" Then
                SQLImmediate(CreateTempTableQuery, True)
                CalcSubTotals("Total Receipt")
            End If
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo total receipt" & vbCrLf & ex.Message
        End Try
    End Function

End Module
