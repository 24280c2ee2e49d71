' Applies receipt promotions to the lines of the current sale and checks whether a line may take
' another promotion. Both calculators follow the same steps: they copy DiscountList into a named
' temp table, change the rows in a DataTable, and write them back. They then push the summed
' discounts into the PosTemp sale lines, tag each line with the promotion id and call
' CalcSubTotals. They return an empty string both on success and when the promotion does not
' apply, and an error message otherwise. DoubleDipItem reads the comma tag list those updates
' build, so its answer depends on which promotions ran before.
Option Compare Text

Imports System.Data.SqlClient
Imports DrareRel.Common

Partial Public Module Promotions


    ''' <summary>
    ''' Answers True only when the line carries no promotion yet, or when none of its recorded
    ''' promotions forbids double dipping and the candidate promotion allows it; any exception gives
    ''' False.
    ''' </summary>
    Public Function DoubleDipItem(promotion As DataRow, item As DataRow) As Boolean
        Try

            Dim result = True
            Dim promoIds() As String
            Dim promostring As String
            Dim query As String
            promostring = item("Promotions")
            ' An untagged line returns True without checking the candidate promotion's own
            ' AllowDoubleDip flag.
            If promostring = "" Then
                Return result
            End If

            ' The calculators build the tag list as ",12,15", so dropping the first character
            ' leaves "12,15" for Split.
            promostring = promostring.Substring(1)
            promoIds = Split(promostring, ",")
            Dim promoid As Long
            ' Every entry must parse as a whole number before the list goes into the SQL IN
            ' clause; one bad entry, as in "12,x", makes the answer False.
            For Each p In promoIds
                If Not Long.TryParse(p, promoid) Then
                    Return False
                End If
            Next
            ' Only the row count of this query is used: any recorded promotion with AllowDoubleDip
            ' 0 blocks the line, so the long column list does not change the result.
            query = $"select Coalesce(ID,0) as ID,Coalesce(IsActive,0) as IsActive,Coalesce(Description,'') as Description,Coalesce(PromotionType,0) as PromotionType,Coalesce(Priority,0) as Priority,
Coalesce(AskCashier,0) as AskCashier,Coalesce(AllowDoubleDip,0) as AllowDoubleDip,Coalesce(Stores,'') as Stores,StartDate,EndDate,Coalesce(StartTimeOfDay,'') as StartTimeOfDay,
Coalesce(EndTimeOfDay,'') as EndTimeOfDay,Coalesce(Weekdays,'') as Weekdays,Coalesce(CustomerRequired,0) as CustomerRequired,Coalesce(MembersOnly,0) as MembersOnly,
Coalesce(CustTypes,'') as CustTypes,Coalesce(BirthDay,'1/1/1900') as BirthDay,Coalesce(BirthMonth,0) as BirthMonth,Coalesce(ListID,0) as ListID,Coalesce(ActivateWhenTender,0) as ActivateWhenTender,
Coalesce(Usercode,'') as Usercode,LastUpdate,Coalesce(BogoBuyQty,0) as BogoBuyQty,Coalesce(BogoGetQty,0) as BogoGetQty,Coalesce(BogoDiscountType,'') as BogoDiscountType,
Coalesce(BogoDiscountFigure,0) as BogoDiscountFigure,Coalesce(BogoOddQtyDiscountPct,0) as BogoOddQtyDiscountPct,Coalesce(MixAndMatchQty,0) as MixAndMatchQty,
Coalesce(TotalAmountAfterDiscount,0) as TotalAmountAfterDiscount,Coalesce(IsGrouped,0) as IsGrouped,Coalesce(BuyQty1,0) as BuyQty1,Coalesce(SellForAmount1,0) as SellForAmount1,
Coalesce(BuyQty2,0) as BuyQty2,Coalesce(SellForAmount2,0) as SellForAmount2,Coalesce(BuyQty3,0) as BuyQty3,Coalesce(SellForAmount3,0) as SellForAmount3,Coalesce(BuyQty4,0) as BuyQty4,
Coalesce(SellForAmount4,0) as SellForAmount4,Coalesce(BuyQty5,0) as BuyQty5,Coalesce(SellForAmount5,0) as SellForAmount5,Coalesce(BuyQty6,0) as BuyQty6,
Coalesce(SellForAmount6,0) as SellForAmount6,Coalesce(MinTotalReceiptAmount,0) as MinTotalReceiptAmount,Coalesce(TotalReceiptDiscountType,'') as TotalReceiptDiscountType,
Coalesce(TotalReceiptDiscountFigure,0) as TotalReceiptDiscountFigure,Coalesce(TripAmount,0) as TripAmount,Coalesce(TripDiscountType,'') as TripDiscountType,
Coalesce(TripFigure,0) as TripFigure,Coalesce(TripListID,0) as TripListID,Coalesce(BracketAmount1,0) as BracketAmount1,Coalesce(BracketPCT1,0) as BracketPCT1,
Coalesce(BracketAmount2,0) as BracketAmount2,Coalesce(BracketPCT2,0) as BracketPCT2,Coalesce(BracketAmount3,0) as BracketAmount3,Coalesce(BracketPCT3,0) as BracketPCT3,
Coalesce(BracketAmount4,0) as BracketAmount4,Coalesce(BracketPCT4,0) as BracketPCT4,Coalesce(BracketAmount5,0) as BracketAmount5,Coalesce(BracketPCT5,0) as BracketPCT5,
Coalesce(BracketAmount6,0) as BracketAmount6,Coalesce(BracketPCT6,0) as BracketPCT6,Coalesce(ItemsInBagListID,0) as ItemsInBagListID,Coalesce(ItemsInBagDiscount,0) as ItemsInBagDiscount,
Coalesce(CustListID,0) as CustListID,Coalesce(ExcludeListID,0) as ExcludeListID 
from promotions with (nolock) where allowdoubledip=0 and id in ({promostring})"
            Dim result1 = SQLWithResults(query)
            If result1.Rows.Count > 0 Then
                result = False
                Return result
            End If

            ' Reached only when every earlier promotion allows sharing, so the candidate promotion
            ' must allow it as well.
            If promotion("allowdoubledip") = 0 Then
                result = False
            End If

            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Groups a buy side (the discount list) and a get side (the promotion's trip list) into
    ''' bundles by price, keeps only as many bundles as both sides can fill, and spreads the bundle
    ''' discount across the kept units.
    ''' </summary>
    Public Function CalcPromotionBundle(r As DataRow) As String


        Try
            Dim result As String
            Dim BogoBuyQty As Integer = r("bogobuyqty")
            Dim BogoGetQty As Integer = r("bogogetqty")
            Dim BogoDiscountType As String = r("bogoDiscounttype")
            Dim bogodiscountfigure As String = r("bogodiscountfigure")
            ' The temp table names come from GetTempTableName, so the SQL below reaches each table
            ' only through these variables.
            Dim tempTable = GetTempTableName("promoBundle1")
            result = CreateTempTable(tempTable, DiscountList)
            If result <> "" Then
                Return result
            End If

            ' Fewer units than one buy bundle means there is nothing to do, and this is checked
            ' before the trip list is loaded.
            If TotalQuantity = 0 Or TotalQuantity < BogoBuyQty Then
                Return ""
            End If

            ' Subtotal is reset to the net line value so the sort below ranks rows by net unit
            ' price, highest first, which puts the dearest units in the lowest bundle numbers.
            result = $"update {tempTable} set subtotal=saleprice*quantity-discount"
            SQLImmediate(result)
            Dim bundleitems = SQLWithResults($"select *,cast(0 as integer) as BundleID from {tempTable} order by subtotal/quantity desc")
            ' An empty query or an empty trip list means the promotion has no get side, and it is
            ' skipped without an error.
            result = GetMatchListQuery(r, "triplistid")
            If result = "" Then
                Return ""
            End If

            Dim triplist = SQLWithResults(result)
            If triplist.Rows.Count = 0 Then
                Return ""
            End If

            Dim tempTripListItemsTable = GetTempTableName("promoBundle2")
            result = CreateTempTable(tempTripListItemsTable, triplist)
            If result <> "" Then
                Return result
            End If

            ' This compares BogoGetQty with the same TotalQuantity used for the buy side; it is
            ' not recounted from the trip list.
            If TotalQuantity = 0 Or TotalQuantity < BogoGetQty Then
                Return ""
            End If

            result = $"update {tempTripListItemsTable} set subtotal=saleprice*quantity-discount"
            SQLImmediate(result)
            Dim triplistitems = SQLWithResults($"select *,cast(0 as integer) as BundleID from {tempTripListItemsTable} order by subtotal/quantity desc")

            'get the Bundle ID for each item
            Dim bgcount As Integer = BogoBuyQty
            ' Rows are numbered in runs of BogoBuyQty: with BogoBuyQty 3 and seven rows the ids
            ' are 1,1,1,2,2,2,3. The get side below is numbered the same way with BogoGetQty.
            Dim bundleid As Integer = 1
            For f = 0 To bundleitems.Rows.Count - 1
                If bgcount = 0 Then
                    bgcount = BogoBuyQty
                    bundleid += 1
                End If
                bundleitems(f).Item("BundleId") = bundleid
                bgcount = bgcount - 1
            Next

            bgcount = BogoGetQty
            bundleid = 1
            For f = 0 To triplistitems.Rows.Count - 1
                If bgcount = 0 Then
                    bgcount = BogoGetQty
                    bundleid += 1
                End If
                triplistitems(f).Item("BundleId") = bundleid
                bgcount = bgcount - 1
            Next

            ' Find the last bundle number on each side and how many rows it holds. With
            ' BogoBuyQty 2 and rows numbered 1,1,2,2,3 this ends with newbundleid 3 and lastbundlerows 1.
            Dim newbundleid As Integer = 1
            Dim lastbundlerows As Integer = 0
            For f = 0 To bundleitems.Rows.Count - 1
                If bundleitems(f).Item("bundleid") > newbundleid Then
                    newbundleid = bundleitems(f).Item("bundleid")
                    lastbundlerows = 1
                Else
                    lastbundlerows = lastbundlerows + 1
                End If
            Next

            Dim newtripid As Integer = 1
            Dim lasttriprows As Integer = 0
            For f = 0 To triplistitems.Rows.Count - 1
                If triplistitems(f).Item("bundleid") > newtripid Then
                    newtripid = triplistitems(f).Item("bundleid")
                    lasttriprows = 1
                Else
                    lasttriprows = lasttriprows + 1
                End If
            Next

            ' Keep only as many bundles as the side with fewer bundles can fill completely,
            ' dropping a short last bundle. When both sides have the same count, a short last
            ' bundle on either side is dropped. Example: a buy side of 3 bundles with the last
            ' one short and a get side of 4 bundles gives max 2.
            Dim max As Integer
            If newbundleid < newtripid Then
                If lastbundlerows = BogoBuyQty Then
                    max = newbundleid
                Else
                    max = newbundleid - 1
                End If
            Else
                If lasttriprows = BogoGetQty Then
                    max = newtripid
                Else
                    max = newtripid - 1
                End If
            End If
            ' When the counts tie, this overrides the get-side result: with 3 bundles on each
            ' side, a full get side and a short buy side, max becomes 2.
            If newbundleid = newtripid And lastbundlerows <> BogoBuyQty Then max = newbundleid - 1

            ' Trimming happens in SQL: both tables are written with their BundleID column, rows
            ' above max are deleted, and the rest are read back. When max is 0 neither side is
            ' trimmed and every row goes on to the discount steps.
            If max <> 0 Then
                DataTableToSQLTable(bundleitems, tempTable)
                DataTableToSQLTable(triplistitems, tempTripListItemsTable)
                SQLImmediate($"delete from {tempTable} where bundleid > {max}")
                SQLImmediate($"delete from {tempTripListItemsTable} where bundleid > {max}")
                'refill the tables
                bundleitems = SQLWithResults($"select * from {tempTable}")
                triplistitems = SQLWithResults($"select * from {tempTripListItemsTable}")
            End If

            Dim bq As Integer = bundleitems.Rows.Count
            Dim tlq As Integer = triplistitems.Rows.Count
            ' Assigning the result of / to an Integer rounds to the nearest even whole number: 4
            ' rows with BogoBuyQty 2 give 2 bundles, and 5 rows give 2.5, which rounds to 2.
            Dim bundlecount As Integer = bq / BogoBuyQty
            ' acum is the net value of every kept unit on both sides and is the base for the
            ' proportional shares below.
            Dim acum As Decimal = 0
            For b = 0 To bundleitems.Rows.Count - 1
                acum = acum + (bundleitems(b).Item("subtotal") / bundleitems(b).Item("quantity"))
            Next
            For b = 0 To triplistitems.Rows.Count - 1
                acum = acum + (triplistitems(b).Item("subtotal") / triplistitems(b).Item("quantity"))
            Next

            Dim Bundlevalue As Decimal
            ' Option Compare Text makes these tests case-insensitive, so "a" takes the same branch
            ' as "A". "$" gives a fixed discount per bundle. "A" gives the discount that brings
            ' each bundle down to the figure: acum 30, figure 10 and 2 bundles give 30-20 = 10.
            ' Any other type keeps the figure as a percentage.
            If BogoDiscountType = "$" Then
                Bundlevalue = CDbl(bogodiscountfigure) * bundlecount
            ElseIf BogoDiscountType = "A" Then
                Bundlevalue = CDbl(acum) - (CDbl(bogodiscountfigure) * bundlecount)
            Else
                Bundlevalue = CDec(bogodiscountfigure)
            End If

            ' qq counts down across both loops, so only the very last kept row takes the rounding
            ' remainder.
            Dim qq As Integer = bq + tlq
            Dim acumdiscount As Decimal = 0
            For bb = 0 To bundleitems.Rows.Count - 1
                Dim itemr As Decimal

                ' Each row except the last gets Bundlevalue times its share of acum, rounded to
                ' cents, and the last takes what is left so the cents add up. Example: Bundlevalue
                ' 10 and three units at 4 give 3.33, 3.33 and 10-6.66 = 3.34.
                If BogoDiscountType = "$" Or BogoDiscountType = "A" Then
                    If qq = 1 Then
                        itemr = CDec((Bundlevalue - acumdiscount).ToString("F2"))
                        acumdiscount = 0
                    Else
                        itemr = bundleitems(bb).Item("subtotal") / bundleitems(bb).Item("quantity") / acum * Bundlevalue
                        acumdiscount = CDbl(acumdiscount) + CDbl(itemr.ToString("F2"))
                    End If
                    bundleitems(bb).Item("discount") = (bundleitems(bb).Item("discount") * 1.0) + itemr.ToString("F2")
                Else
                    ' The percentage branch adds the figure percent of the row's net unit value,
                    ' so 20 percent of 7.50 adds 1.50; nothing is rounded here.
                    bundleitems(bb).Item("discount") = bundleitems(bb).Item("discount") + ((bundleitems(bb).Item("subtotal") / bundleitems(bb).Item("quantity")) * bogodiscountfigure / 100.0)
                End If
                ' Every row leaves marked "$" whichever branch ran, because the amount just added
                ' is a currency amount.
                bundleitems(bb).Item("discounttype") = "$"
                qq = qq - 1
            Next
            For bb = 0 To triplistitems.Rows.Count - 1
                Dim itemr As Decimal

                If BogoDiscountType = "$" Or BogoDiscountType = "A" Then
                    If qq = 1 Then
                        itemr = CDec((Bundlevalue - acumdiscount).ToString("F2"))
                        acumdiscount = 0
                    Else
                        itemr = triplistitems(bb).Item("subtotal") / triplistitems(bb).Item("quantity") / acum * Bundlevalue
                        acumdiscount = CDbl(acumdiscount) + CDbl(itemr.ToString("F2"))
                    End If
                    triplistitems(bb).Item("discount") = (triplistitems(bb).Item("discount") * 1.0) + itemr.ToString("F2")
                Else
                    triplistitems(bb).Item("discount") = triplistitems(bb).Item("discount") + ((triplistitems(bb).Item("subtotal") / triplistitems(bb).Item("quantity")) * bogodiscountfigure / 100.0)
                End If
                triplistitems(bb).Item("discounttype") = "$"
                qq = qq - 1
            Next
            'change the discount type
            bundleitems.Merge(triplistitems)
            DataTableToSQLTable(bundleitems, tempTable)
            ' Converting the column to decimal(12,2) rounds the percentage-branch amounts to cents
            ' before they are summed.
            SQLImmediate($"alter table {tempTable} alter column discount decimal(12,2)")
            ' The temp discount already holds the line's earlier discount plus this
            ' promotion's share, so the update replaces a.discount rather than adding to it.
            ' Grouping by id sums rows of the same sale line; each row carries one unit's part of
            ' the earlier discount (saleprice*quantity-subtotal), so units left out of every
            ' bundle add theirs back and a line on both lists counts it once. The NOT LIKE guard skips lines
            ' already tagged with this promotion, and the tag appended is ",id", the form
            ' DoubleDipItem strips at the front.
            result = $"update {tempTable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount+(a.saleprice*a.quantity-a.subtotal)*(a.quantity-b.units)/a.quantity,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r("id")}') 
        from {PosTemp} a,
            (select id,discounttype,sum(discount) as discount,count(*) as units 
            from {tempTable} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{r("id")},%'"
            SQLImmediate(result)
            ' Subtotals are recalculated under the "Bundle" label before the empty success result;
            ' the catch below turns any failure into a message instead of throwing.
            CalcSubTotals("Bundle")
            Return ""
        Catch ex As Exception
            Return $"Error in Calc Promo bundle{vbCrLf}{ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Marks down the receipt's lines from the highest net unit price downward, or only the top
    ''' one, and stops once the discount it has added reaches the cap in BracketAmount6.
    ''' </summary>
    Public Function CalcPromotionMarkdown(r As DataRow) As String

        'This markdown promo will discount every item in the receipt, so it is necessary to add up all of the discounts
        'Calculation will do this
        'Cycle through all of the items in the receipt in order from most expensive to cheapest
        '   Sum up the discount
        '       if the sum of discounts is equal to bracket 6 then set this bracket to discount the amount and the res to 0
        '       if bracket6 is 0 (set to 99999) the discount is not added to the accum discount
        '       When the accum discount is = or higher than max bracket then apply the reminder to the last item
        Try

            ' The 99999 is written into the promotion row itself, so the caller's row keeps it
            ' after this call, and a cap entered as exactly 99999 acts the same as no cap.
            If r("bracketamount6") = 0 Then
                r("bracketamount6") = 99999
            End If

            Dim result As String
            Dim tempTable = GetTempTableName("promoMarkDown")
            result = CreateTempTable(tempTable, DiscountList)
            If result <> "" Then
                Return result
            End If

            ' Unlike the bundle calculation, subtotal is not reset here; rows are sorted and
            ' priced on the subtotal already in DiscountList.
            If TotalQuantity = 0 Then
                Return ""
            End If


            Dim BogoDiscountType As String = r("BogoDiscountType")
            Dim bogodiscountfigure As String = r("BogoDiscountFigure")
            Dim BundleItems As DataTable
            ' BogoBuyQty 1 limits the markdown to the single dearest row; any other value covers
            ' every row.
            If r("BogoBuyQty") = 1 Then
                BundleItems = SQLWithResults($"select top 1 * from {tempTable} order by subtotal/quantity desc")
            Else
                BundleItems = SQLWithResults($"select * from {tempTable} order by subtotal/quantity desc")
            End If
            'calculate the discounts
            Dim accumdiscount As Decimal = 0
            ' accumdiscount counts only what this promotion adds to each line (new discount minus
            ' existing), not the lines' earlier discounts.
            For b = 0 To BundleItems.Rows.Count - 1
                ' Each type gives the line's whole discount: its existing discount plus this
                ' markdown. "A" makes the line come to the figure.
                If BogoDiscountType = "A" Then
                    bogodiscountfigure = BundleItems(b).Item("discount") + BundleItems(b).Item("subtotal") - r("BogoDiscountFigure")
                End If
                If BogoDiscountType = "$" Then
                    bogodiscountfigure = r("BogoDiscountFigure")
                End If
                If BogoDiscountType = "%" Then
                    ' The percentage works from one unit's net value: 20 percent on a unit netting
                    ' 5 adds 1, whatever the line quantity.
                    bogodiscountfigure = BundleItems(b).Item("discount") + (BundleItems(b).Item("subtotal") / BundleItems(b).Item("quantity") * r("BogoDiscountFigure") / 100.0)
                End If
                ' The "$" figure is set in two steps: first to the promotion figure, then raised
                ' by the row's existing discount.
                If BogoDiscountType = "$" Then
                    bogodiscountfigure = bogodiscountfigure + BundleItems(b).Item("discount")
                End If
                ' The cap is tested before the row is changed, so once it is met the remaining
                ' rows keep their discount untouched.
                If accumdiscount >= r("bracketamount6") And r("bracketamount6") > 0 Then Exit For
                If r("bracketamount6") = 99999 Then
                    BundleItems(b).Item("discount") = bogodiscountfigure
                Else
                    ' When the row's increase would pass the cap, only the remainder is added and
                    ' the loop ends. Example: with a cap of 20, 15 already added and an increase
                    ' of 8, only 5 is added.
                    If accumdiscount + bogodiscountfigure - BundleItems(b).Item("discount") <= r("bracketamount6") Then
                        If r("bracketamount6") > 0 Then accumdiscount = accumdiscount + bogodiscountfigure - BundleItems(b).Item("discount")
                        BundleItems(b).Item("discount") = bogodiscountfigure
                    Else
                        BundleItems(b).Item("discount") += (r("bracketamount6") - accumdiscount)
                        BundleItems(b).Item("discounttype") = "$"
                        Exit For
                    End If
                End If
                BundleItems(b).Item("discounttype") = "$"
            Next
            ' Rows go back to the temp table holding whole-line discounts, which is why the update
            ' below replaces a.discount instead of adding to it.
            DataTableToSQLTable(BundleItems, tempTable)
            SQLImmediate($"alter table {tempTable} alter column discount decimal(12,2)")
            ' PosTemp lines with no row in the temp table keep their discount. The NOT LIKE guard
            ' and the ",id" tag work as in the bundle update. The '%' conversion uses the
            ' bogodiscountfigure value left by the last pass of the loop.
            result = $"update {tempTable} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * {bogodiscountfigure} / 100.0 where discounttype='%'
                    update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r("id")}') from {PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {tempTable} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{r("id")},%'"
            SQLImmediate(result)
            ' Subtotals are recalculated under the "Criteria Based" label, and an empty string
            ' reports success; any exception comes back as a message.
            CalcSubTotals("Criteria Based")
            Return ""
        Catch ex As Exception
            Return $"Error in Calc Promo Markdown{vbCrLf}{ex.Message}"
        End Try
    End Function


End Module
