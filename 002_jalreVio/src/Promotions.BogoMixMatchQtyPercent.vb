' Applies three kinds of promotion to the current sale lines, using the promotion row r:
' buy-X-get-Y, mix and match at a fixed group price, and tiered quantity discounts. Each function
' copies DiscountList into a fresh temp table and reads it back with the dearest unit first. It
' marks and discounts the rows in memory, writes the table back, turns percent discounts into
' money, and merges the summed discounts per line id into PosTemp before calling CalcSubTotals. An
' empty string means success or nothing to do. Option Compare Text makes string tests such as the
' "G" and "$" checks case-insensitive.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Math
Imports DrareRel.Common
Imports System.Text.RegularExpressions

Partial Public Module Promotions

    ''' <summary>
    ''' Splits the units into complete buy/get sets and leftover odd units, gives the get units a
    ''' money or percent discount, and gives the odd units the odd-quantity percent.
    ''' </summary>
    Function CalcPromotionBogo(ByVal r As DataRow) As String
        Try
            'dim the quantities we need according to the bogo and make sure there is enough to cover promo
            Dim s As String
            Dim temppromotable = GetTempTableName("promobogo")
            s = CreateTempTable(temppromotable, DiscountList)
            ' A non-empty result from CreateTempTable is an error message and goes straight back
            ' to the caller.
            If s <> "" Then
                Return s
            End If
            If TotalQuantity = 0 Then
                Return ""
            End If
            Dim bogoquantity As Integer = Val(r("BogoBuyQty")) + Val(r("BogoGetQty"))
            Dim remainder As Integer
            Dim getunits As Integer
            Dim buyunits As Integer
            ' With fewer units than one full set, no bogo applies and nothing is written.
            If TotalQuantity >= bogoquantity Then
                remainder = TotalQuantity Mod bogoquantity
                ' Worked example: buy 2 get 1 with 7 units gives sets of 3, remainder 1,
                ' getunits 2 units to get, and buyunits 4 units to buy.
                getunits = Floor(TotalQuantity / bogoquantity) * r("BogoGetQty")
                buyunits = TotalQuantity - (remainder + getunits)
            Else ' not enough amount for bogo
                Return ""
            End If
            Dim setunits As Integer = buyunits + getunits
            Dim oddnumber As Integer = remainder
            ' Sorting by unit price descending lets the dearest units fill the buy slots of each
            ' set, so the cheaper ones become gets; the blank one-character column receives B, G
            ' or O.
            Dim t = "select *,cast('' as varchar(1)) as BuyGetOrOdd from " & temppromotable & " order by subtotal/quantity desc"
            Dim dt = SQLWithResults(t)

            ' fill the buy get odd fields here
            Dim getpricetotal As Decimal
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each row counts as one unit. A row whose position i mod the set size is below
                ' BogoBuyQty is a buy slot, and the rest of the set are get slots; e.g. buy 2 get
                ' 1 marks the rows B, B, G, B, B, G.
                If setunits <> 0 And (i Mod bogoquantity) < r("BogoBuyQty") Then
                    dt(i)("BuyGetOrOdd") = "B"
                End If
                If setunits <> 0 And (i Mod bogoquantity) >= r("BogoBuyQty") Then
                    dt(i)("BuyGetOrOdd") = "G"
                    getpricetotal += dt(i)("subtotal") / dt(i)("quantity")
                End If
                ' Once every set unit is used, leftover rows become odd units and get
                ' BogoOddQtyDiscountPct percent of their unit price added as a money discount.
                If (setunits = 0 And oddnumber <> 0) Then
                    dt(i)("BuyGetOrOdd") = "O"
                    oddnumber -= 1
                    dt(i)("discounttype") = "$"
                    dt(i)("discount") += ((dt(i)("subtotal") / dt(i)("quantity")) * r("BogoOddQtyDiscountPct")) / 100
                Else
                    setunits -= 1
                End If
            Next
            'calculate discount here and push it to the datatable
            'calculate bogo here and push it to the datatable
            Dim calctotaldiscount As Decimal = 0 'as far as bogo discount goes
            ' discountcount counts down over the get rows, so the last get row is the one reached
            ' when it equals 1.
            Dim discountcount As Integer = getunits
            For i As Integer = 0 To dt.Rows.Count - 1
                If dt(i)("BuyGetOrOdd") = "G" Then
                    If r("BogoDiscountType") = "$" Then
                        dt(i)("discounttype") = "$"
                        ' The money total is the figure times the number of sets, shared across
                        ' the get rows by unit price. Earlier shares are rounded to cents and
                        ' accumulated, and the last get row takes the rest so that the shares add
                        ' up exactly. E.g. a total of 20 with get prices 6 and 4 gives 12.00, then
                        ' 20 - 12.00 = 8.00.
                        If discountcount = 1 Then
                            ' getunits / BogoGetQty is the number of complete sets; e.g. a 5.00
                            ' figure over 2 sets gives 10.00 in total.
                            dt(i)("discount") = (dt(i)("discount") + (r("bogodiscountfigure") * (getunits / r("BogoGetQty")))) - calctotaldiscount
                            calctotaldiscount = 0
                        Else
                            Dim totaldiscountget As Decimal = ((dt(i)("subtotal") / dt(i)("quantity") / getpricetotal) * (r("bogodiscountfigure") * (getunits / r("BogoGetQty"))))
                            ' ToString("F2") rounds the share to two decimals, and the string is
                            ' converted back to a number when it is added.
                            dt(i)("discount") += totaldiscountget.ToString("F2")
                            calctotaldiscount += totaldiscountget.ToString("F2")
                        End If
                    Else
                        dt(i)("discounttype") = "$"
                        'add the discount
                        'calculate the discount that has to be there for eg if bogoam is 3 but buyunits is 6 getting +100%
                        dt(i)("discount") += ((dt(i)("subtotal") / dt(i)("quantity")) * r("bogodiscountfigure")) / 100
                    End If
                    discountcount -= 1
                End If
            Next
            ' The marked table replaces the temp table's contents, and narrowing discount to
            ' decimal(12,2) fixes the amounts to cents before the merge.
            DataTableToSQLTable(dt, temppromotable)
            SQLImmediate("alter table " & temppromotable & " alter column discount decimal(12,2)")

            ' Quotes are doubled so that the id can sit inside the SQL string literals below.
            Dim promoid As String = Convert.ToString(r("id")).Replace("'", "''")
            ' The first statement turns the remaining percent rows into money per unit. The second
            ' sums the discounts per line id, marks the PosTemp line as auto-discounted and
            ' appends the promotion id to its Promotions list. The like test on the comma-wrapped
            ' list skips lines that already carry this promotion.
            t = $"update {temppromotable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{promoid}') 
        from {PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {temppromotable} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{promoid},%'"
            SQLImmediate(t)
            ' Subtotals are recomputed only after PosTemp holds the new discounts.
            CalcSubTotals("Bogo")
            Return ""
        Catch ex As Exception
            ' Any failure is reported back as text instead of being thrown.
            Return "Error Promo bogo" & vbCrLf & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Prices complete groups of mixandmatchqty units at totalamountafterdiscount per group by
    ''' taking the gap between the grouped units' prices and the group prices off the grouped rows.
    ''' </summary>
    Function CalcPromotionMixMatch(ByVal r As DataRow) As String
        Try
            'dim the quantities we need according to the bogo and make sure there is enough to cover promo
            Dim s As String
            Dim temppromotable = GetTempTableName("promomixmatch")
            s = CreateTempTable(temppromotable, DiscountList)
            If s <> "" Then
                Return s
            End If
            If TotalQuantity = 0 Then
                Return ""
            End If
            Dim t = "select *,cast('' as varchar(1)) as MixOrOdd from " & temppromotable & " order by subtotal/quantity desc"
            Dim dt = SQLWithResults(t)
            ' With too few units for one group, nothing changes.
            If TotalQuantity < r("mixandmatchqty") Then
                Return ""
            End If
            Dim remainder As Integer
            ' multiplyBy is the number of units in complete groups, not the number of groups; e.g.
            ' groups of 3 over 7 units give remainder 1 and 6 grouped units.
            remainder = TotalQuantity Mod r("mixandmatchqty")
            Dim multiplyBy As Integer
            multiplyBy = (TotalQuantity - remainder)

            Dim ActualTotal As Decimal = 0
            Dim totalmatch As Integer = multiplyBy
            Dim oddnumber As Integer = remainder
            Dim Discountleft As Decimal = 0
            For i As Integer = 0 To dt.Rows.Count - 1
                ' The dearest multiplyBy rows are marked M and their unit prices summed. The rows
                ' after them, up to the remainder, become O with money type but get no discount
                ' here.
                If totalmatch <> 0 Then
                    dt(i)("MixOrOdd") = "M"
                    ActualTotal += dt(i)("subtotal") / dt(i)("quantity")
                End If
                If totalmatch = 0 And oddnumber <> 0 Then
                    dt(i)("MixOrOdd") = "O"
                    oddnumber -= 1
                    dt(i)("discountType") = "$"
                Else
                    totalmatch -= 1
                End If
            Next
            ' prepare discount left from here
            Discountleft = ActualTotal - (r("totalamountafterdiscount") * (multiplyBy / r("mixandmatchqty")))

            totalmatch = multiplyBy
            Dim calculatetotaldiscount As Decimal = 0
            Dim calcdiscount As Decimal
            For i As Integer = 0 To dt.Rows.Count - 1
                If dt(i)("MixOrOdd") = "M" Then
                    ' Each matched row takes a share of Discountleft in proportion to its unit
                    ' price, rounded to cents. The last one takes whatever the earlier shares
                    ' left, so the total comes out exact.
                    If totalmatch = 1 Then
                        calcdiscount = Discountleft - calculatetotaldiscount
                        calculatetotaldiscount = 0
                    Else
                        calcdiscount = (dt(i)("subtotal") / dt(i)("quantity") / ActualTotal) * Discountleft
                        calculatetotaldiscount += calcdiscount.ToString("F2")
                    End If
                    dt(i)("discount") += calcdiscount.ToString("F2")
                    dt(i)("discounttype") = "$"
                    totalmatch = totalmatch - 1
                End If
            Next
            DataTableToSQLTable(dt, temppromotable)
            SQLImmediate("alter table " & temppromotable & " alter column discount decimal(12,2)")

            Dim promoid As String = Convert.ToString(r("id")).Replace("'", "''")
            t = $"update {temppromotable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{promoid}') from {PosTemp} a,
(select id,discounttype,sum(discount) as discount 
from {temppromotable} group by id,discounttype) b 
where a.id=b.id and not concat(a.Promotions,',') like '%,{promoid},%'"

            SQLImmediate(t)
            CalcSubTotals("Mix and Match")
        Catch ex As Exception
            Return "Error in Calc Promo mix and match" & vbCrLf & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Picks one rate from up to five quantity tiers by the number of rows left after
    ''' FilterDoubleDip and applies it as a percent of each row's unit price.
    ''' </summary>
    Function CalcPromotionQtyDiscount2(ByVal r As DataRow) As String
        Try
            Dim s As String
            Dim temppromotable = GetTempTableName("promoQtyDiscount")
            s = CreateTempTable(temppromotable, DiscountList)
            If s <> "" Then
                Return s
            End If
            If TotalQuantity = 0 Then
                Return ""
            End If
            Dim t = "select * from " & temppromotable & " order by subtotal/quantity desc"
            Dim dt = SQLWithResults(t)
            ' Rows are counted after this filter, so the tier depends on the rows it returns, not
            ' on TotalQuantity.
            dt = FilterDoubleDip(dt, r)

            Dim TotalNumberOfitems As Integer
            TotalNumberOfitems = dt.Rows.Count
            Dim discountamount As Decimal = 0
            ' Tiers are tried from 5 down to 1, and the first one with a nonzero buyqty that the
            ' row count reaches wins; a zero buyqty skips that tier. E.g. 4 rows with buyqty4 = 5
            ' and buyqty3 = 3 picks sellforamount3. If no tier matches, the rate stays 0.
            If r("buyqty5") <> 0 And TotalNumberOfitems >= r("buyqty5") Then
                discountamount = r("sellforamount5")
            ElseIf r("buyqty4") <> 0 And TotalNumberOfitems >= r("buyqty4") Then
                discountamount = r("sellforamount4")
            ElseIf r("buyqty3") <> 0 And TotalNumberOfitems >= r("buyqty3") Then
                discountamount = r("sellforamount3")
            ElseIf r("buyqty2") <> 0 And TotalNumberOfitems >= r("buyqty2") Then
                discountamount = r("sellforamount2")
            ElseIf r("buyqty1") <> 0 And TotalNumberOfitems >= r("buyqty1") Then
                discountamount = r("sellforamount1")
            End If
            For i As Integer = 0 To dt.Rows.Count - 1
                dt(i)("discounttype") = "$"
                ' sellforamount works as a percent, so a 20.00 unit price at 10 adds 2.00 as
                ' money.
                dt(i)("discount") += ((dt(i)("subtotal") / dt(i)("quantity")) * discountamount) / 100
            Next
            DataTableToSQLTable(dt, temppromotable)
            SQLImmediate("alter table " & temppromotable & " alter column discount decimal(12,2)")

            Dim promoid As String = Convert.ToString(r("id")).Replace("'", "''")
            ' Same merge as the other promotions, except that saleprice is also grouped and copied
            ' back into PosTemp.
            t = $"update {temppromotable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.saleprice=b.saleprice,a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,
a.Promotions=concat(a.Promotions,',','{promoid}') from {PosTemp} a,
(select id,saleprice,discounttype,sum(discount) as discount 
from {temppromotable} group by id,discounttype,saleprice) b 
where a.id=b.id and not concat(a.Promotions,',') like '%,{promoid},%'"
            SQLImmediate(t)
            CalcSubTotals("Qty Discount")
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo Disc2" & vbCrLf & ex.Message
        End Try
    End Function
End Module
