' Picks the promotions that apply to the current store, time, weekday, customer and cashier
' choices, then clears earlier automatic discounts on the sale lines in PosTemp and runs each
' chosen promotion's calculation in priority order. CalcPromotions builds the selection query,
' copies the result to a temp table, and lets FilterByCustomerList apply customer black and white
' lists before the reset and the dispatch loop. The loop hands per-promotion state to the
' calculators through module fields: DiscountList holds the candidate lines, AllowDoubleDip prunes
' them, and CreateTempTable expands them into one row per unit while summing TotalQuantity. Option
' Compare Text makes string tests such as = "Y" or = "W" case-insensitive.
Option Compare Text
Imports DrareRel.Common
Partial Public Module Promotions
    ''' <summary>
    ''' Lines of PosTemp that match the current promotion's list, minus excluded UPCs, cheapest unit
    ''' first; rebuilt for each promotion in the loop and pruned by AllowDoubleDip.
    ''' </summary>
    Private DiscountList As DataTable
    ''' <summary>
    ''' Reset to zero and summed by CreateTempTable over the quantities of the DiscountList lines it
    ''' expands.
    ''' </summary>
    Private TotalQuantity As Integer
    Private QtyDiscRemainingQty As Integer
    ''' <summary>
    ''' Customer tied to this store and register, or "" when none is attached; decides which
    ''' customer filters go into the selection query and which list checks FilterByCustomerList
    ''' runs.
    ''' </summary>
    Private PromoCustomerID As String
    Public onSale As DataTable
    Public SalePrice As Decimal
    Public NewSalePrice As Decimal
    Public UsePromotionsAdmin As String
    Public CouponDisablesMixAndMatch As String
    Public injectionChecked As Boolean
    ''' <summary>
    ''' Read again from the INI at the start of each CalcPromotions call.
    ''' </summary>
    Public POSCalcInjection As String

    Public DiscType As String = ""
    Public Discount As Decimal = 0
    Public Excluded As Boolean = False
    Public WD As String = ""
    Public WhyDiscounted As String = ""
    Public QtyDiscQType As String = "D"
    ''' <summary>
    ''' Comma-separated promotion ids the cashier switched on; PromotionIdList keeps only the
    ''' numeric parts before they reach SQL.
    ''' </summary>
    Public CashierActivatedPromotions As String = ""
    Public isBadInjection As Boolean = False

    ''' <summary>
    ''' Returns the error texts collected while applying promotions, or "" when every step
    ''' succeeded.
    ''' </summary>
    Public Function CalcPromotions() As String
        Dim o As String = ""
        Try
            Dim EMsgAddition As String
            Dim TempTableSelectedPromotions As String
            Dim dt As DataTable
            Dim tp As String
            Dim outdt As DataTable
            Dim selectCriteria As String
            Dim isDoubleDip As Boolean
            Dim ExcludeTemp As String
            Dim ExcludeDT As DataTable
            ' CreateINIFromCentral runs first outside rppos7, so the GetFromINI read below uses
            ' the file it writes.
            If My.Application.Info.AssemblyName <> "rppos7" Then CreateINIFromCentral("c:\pos\renrozo.ini")
            POSCalcInjection = GetFromINI("POSCalcInjection")
            ' Quotes in the store and register numbers are doubled so they stay inside the SQL
            ' string literals.
            dt = SQLWithResults($"select * from {RENROZOTempDB}.dbo.POSCustomer with (nolock) where storeid='{Replace(StoreNo, "'", "''")}' and register='{Replace(CashRegisterNo, "'", "''")}'", False)
            If dt.Rows.Count > 0 Then
                PromoCustomerID = dt(0)("customerid")
            Else
                PromoCustomerID = ""
            End If
            TempTableSelectedPromotions = GetTempTableName("SelectedPromotions")
            DelTemp(TempTableSelectedPromotions)
            ' Time windows are compared as four-digit HHMM text, e.g. 0930 lies between 0800 and
            ' 1700; a promotion whose start and end times are equal passes at any time of day.
            ' Weekdays must hold the three-letter day name that dateName returns.
            tp = $"select Coalesce(ID,0) as ID,Coalesce(IsActive,0) as IsActive,Coalesce(Description,'') as Description,Coalesce(PromotionType,0) as PromotionType,Coalesce(Priority,0) as Priority,
Coalesce(AskCashier,0) as AskCashier,Coalesce(AllowDoubleDip,0) as AllowDoubleDip,Coalesce(Stores,'') as Stores,StartDate,EndDate,Coalesce(StartTimeOfDay,'') as StartTimeOfDay,
Coalesce(EndTimeOfDay,'') as EndTimeOfDay,Coalesce(Weekdays,'') as Weekdays,Coalesce(CustomerRequired,0) as CustomerRequired,Coalesce(MembersOnly,0) as MembersOnly,
Coalesce(CustTypes,'') as CustTypes,Coalesce(BirthDay,0) as BirthDay,Coalesce(BirthMonth,0) as BirthMonth,Coalesce(ListID,0) as ListID,Coalesce(ActivateWhenTender,0) as ActivateWhenTender,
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
from promotions with (nolock)
                        where    
                        promotiontype<>8 and isActive=1 
                        and convert(date,getdate()) between startdate and enddate

                        and ((concat(right(concat('0',datepart(hour,getdate())),2),right(concat('0',datepart(minute,getdate())),2))
                        between
                        concat(right(concat('0',datepart(hour,starttimeofday)),2),right(concat('0',datepart(minute,starttimeofday)),2))
                        and 
                        concat(right(concat('0',datepart(hour,endtimeofday)),2),right(concat('0',datepart(minute,endtimeofday)),2))) or (starttimeofday=endtimeofday))

                        and (Weekdays='' or weekdays like ('%' + left(dateName(dw,getdate()),3) + '%'))
                        And (Stores='' or Stores like ('%{Replace(StoreNo, "'", "''")}%'))"
            ' With no customer attached, promotions that require one are left out.
            If PromoCustomerID = "" Then
                tp &= vbCrLf & "and customerrequired=0"
            Else
                ' Row 0 is read with no count check, so an attached customer ID must exist in
                ' rpcust.
                dt = SQLWithResults($"select * from rpcust with (nolock) where customerid='{Replace(PromoCustomerID, "'", "''")}'", True)
                ' Non-members lose members-only promotions.
                If dt(0)("member") <> "Y" Then
                    tp &= vbCrLf & "and membersonly<>1"
                End If
                ' This date marks a customer with no birthday on file, and birthday and birth-month
                ' promotions are then excluded.
                If dt(0)("birthday") = "1/1/1900" Then
                    tp &= vbCrLf & "and birthmonth<>1 and birthday<>1"
                Else
                    Dim x As Date = dt(0)("birthday")
                    ' The month and day are formatted into the SQL as two-digit numbers. For a
                    ' customer born on 7 March, a birthday promotion passes only on 7 March, while
                    ' a birth-month promotion passes on any day in March.
                    tp &= vbCrLf & $"and not (birthday=1 and ({x:MM}<>datepart(month,getdate()) or {x:dd}<>datepart(day,getdate())))"
                    tp &= vbCrLf & $"and not (birthmonth=1 and {x:MM}<>datepart(month,getdate()))"
                End If
                ' An empty class becomes "(empty)", so a promotion can target classless customers
                ' by listing ",(empty),". CustTypes must be comma-delimited with leading and
                ' trailing commas, e.g. ",A,B,".
                If dt(0)("custclass") = "" Then dt(0)("custclass") = "(empty)"
                tp &= vbCrLf & $"and  (custtypes='' or custtypes like '%,{Replace(dt(0)("custclass").ToString(), "'", "''")},%')"
            End If
            Dim cashierIds As String = PromotionIdList(CashierActivatedPromotions)
            If cashierIds = "" Then
                tp &= vbCrLf & "and askcashier=0"
            Else
                ' Ask-cashier promotions are dropped unless the cashier activated them; with the
                ' list "5,9", only ask-cashier promotions 5 and 9 can remain.
                tp &= vbCrLf & $"and id not in (select id from promotions with (nolock) where askcashier=1 and id not in ({cashierIds}))"
            End If

            ' Type 8 rows join through the union with only the isActive filter, so no date, time,
            ' store or customer rule applies to them. The final Order By sorts the whole union by
            ' priority.
            tp &= vbCrLf & "union
        select Coalesce(ID,0) as ID,Coalesce(IsActive,0) as IsActive,Coalesce(Description,'') as Description,Coalesce(PromotionType,0) as PromotionType,Coalesce(Priority,0) as Priority,
Coalesce(AskCashier,0) as AskCashier,Coalesce(AllowDoubleDip,0) as AllowDoubleDip,Coalesce(Stores,'') as Stores,StartDate,EndDate,Coalesce(StartTimeOfDay,'') as StartTimeOfDay,
Coalesce(EndTimeOfDay,'') as EndTimeOfDay,Coalesce(Weekdays,'') as Weekdays,Coalesce(CustomerRequired,0) as CustomerRequired,Coalesce(MembersOnly,0) as MembersOnly,
Coalesce(CustTypes,'') as CustTypes,Coalesce(BirthDay,0) as BirthDay,Coalesce(BirthMonth,0) as BirthMonth,Coalesce(ListID,0) as ListID,Coalesce(ActivateWhenTender,0) as ActivateWhenTender,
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
From Promotions with (nolock) Where promotiontype = 8 and isActive=1
                     Order By priority"
            outdt = SQLWithResults(tp, True)
            ' With no promotion selected the loop below has nothing to run, but the reset still takes
            ' off the discounts applied automatically on an earlier pass.
            If outdt.Rows.Count > 0 Then
                ' The rows are stored in a SQL temp table because FilterByCustomerList reads them
                ' back from there and returns the surviving set in priority order.
                DataTableToSQLTable(outdt, TempTableSelectedPromotions)
                outdt = FilterByCustomerList(TempTableSelectedPromotions)
            End If

            ' A failure here ends the calculation before any discount is reset.
            EMsgAddition = RemoveQtyDiscSalePrice()
            If EMsgAddition <> "" Then Return "Error in RemoveQtyDiscSalePrice Routin in Promotions" & vbCrLf & EMsgAddition
            ' Only automatic discounts on lines with positive quantity are cleared. When
            ' CouponDisablesMixAndMatch is Y, couponed lines keep their automatic discount.
            tp = $"update {PosTemp} set discount=0,Promotions='',discounttype='$',discountamount=0,autodiscountapplied=0,subtotal=saleprice*quantity where autodiscountapplied=1 and quantity>0"
            If CouponDisablesMixAndMatch = "Y" Then
                tp &= vbCrLf & "and coupontype=''"
            End If
            ' Nulls become 0 or "", because AllowDoubleDip reads Promotions as a string and tests
            ' it against "".
            tp &= vbCrLf & $"update {PosTemp} set discountAmount=case when discountAmount is null then 0 else discountAmount end,
Promotions=case when Promotions is null then '' else Promotions end,
Season=case when Season Is null then '' else Season end"
            SQLImmediate(tp, True)
            ' The reset above already put the subtotals back to price times quantity, so promotions start
            ' from undiscounted prices. CalcSubTotals only touches lines still marked autodiscountapplied=1
            ' (the couponed lines that CouponDisablesMixAndMatch kept).
            CalcSubTotals("")
            ExcludeTemp = GetTempTableName("PromotionTemp")
            isDoubleDip = False
            ' Each promotion sees the line state left by the promotions handled before it, so
            ' priority order decides which one claims a line first.
            For Each r As DataRow In outdt.Rows
                ' Dynamic pricing skips list matching and the double-dip check; its calculator
                ' chooses its own lines.
                If r("promotiontype") <> 12 Then ' do not make a method for dynamic.  need to set what gets selected and looped thru in dynamic method
                    selectCriteria = GetMatchListQuery(r, "listid")
                    ' An empty match-list query skips this promotion; the later ones still run.
                    If selectCriteria = "" Then Continue For
                    ' The exclude query is spliced in with "and x.upc=upc" appended, so it has to
                    ' end inside a where clause; any line whose UPC it returns is removed.
                    ExcludeTemp = GetMatchListQuery(r, "ExcludeListId")
                    If ExcludeTemp <> "" Then
                        ExcludeDT = SQLWithResults(ExcludeTemp, True)
                    End If
                    ' Sorting by subtotal/quantity puts the lowest unit price first for the
                    ' calculators that walk DiscountList.
                    selectCriteria = $"select * from ({selectCriteria}) x where not exists({ExcludeTemp} and x.upc=upc) order by subtotal/quantity"
                    DiscountList = SQLWithResults(selectCriteria, True)
                    If DiscountList.Rows.Count = 0 Then Continue For
                    ' Without double dip, lines already carrying a promotion are taken out of
                    ' DiscountList; the promotion is skipped when none are left.
                    isDoubleDip = AllowDoubleDip(r)
                    If isDoubleDip = False Then Continue For
                End If
                ' Each calculator overwrites o, so the text gathered so far is kept here and
                ' joined back in. With earlier "A" and new "B" the result is "A", a line break,
                ' then "B"; with new "" it stays "A".
                Dim earlier As String = o
                ' A type outside 1 to 12 matches no case and changes nothing.
                Select Case r("promotiontype")
                    Case Is = 1
                        o = CalcPromotionBogo(r)
                    Case Is = 2
                        o = CalcPromotionMixMatch(r)
                    Case Is = 3
                        o = CalcPromotionQtyDiscount(r)
                    Case Is = 4
                        o = CalcPromotionTotalReceipt(r)
                    Case Is = 5
                        o = CalcPromotionTrip(r)
                    Case Is = 6
                        o = CalcPromotionBracketed(r)
                    Case Is = 7
                        o = CalcPromotionBag(r)
                    Case Is = 8
                        o = ExecuteInjection(r)
                    Case Is = 9
                        o = CalcPromotionDiscountTable(r)
                    Case Is = 10
                        o = CalcPromotionBundle(r)
                    Case Is = 11
                        o = CalcPromotionMarkdown(r)
                    Case Is = 12 ' dynamic pricing
                        o = CalcPromotionDynamic(r)
                End Select
                If earlier <> "" Then o = earlier & If(o = "", "", vbCrLf & o)
            Next
            ' The error texts of all promotions handled are returned, one after another.
            Return o
        Catch ex As Exception
            ' Errors already gathered are kept ahead of the general message.
            Return o & vbCrLf & "Call RENROZO Error in Calculate Promotions"
        End Try
    End Function
    ''' <summary>
    ''' Keeps the parts that parse as Long and rejoins them with commas, e.g. " 5, x,12" gives
    ''' "5,12"; Nothing or an input with no numbers gives "".
    ''' </summary>
    Private Function PromotionIdList(ids As String) As String
        Dim parts As New List(Of String)
        If ids Is Nothing Then Return ""
        For Each s As String In Split(ids, ",")
            Dim n As Long
            If Long.TryParse(Trim(s), n) Then parts.Add(n.ToString())
        Next
        Return String.Join(",", parts)
    End Function
#Region "Filter, Sub Totals, Double Dip, Create Temp"
    ''' <summary>
    ''' Returns the promotions allowed for PromoCustomerID, ordered by priority. It returns Nothing
    ''' when the input table is empty or any step throws.
    ''' </summary>
    Private Function FilterByCustomerList(sqlTbl As String) As DataTable
        Try
            Dim tbX As DataTable = SQLWithResults($"select * from {sqlTbl}", True)
            Dim FilteredPromotions As String = GetTempTableName("FilteredPromotions")
            Dim tp As String
            DelTemp(FilteredPromotions)
            Dim PromoListyn As String = ""
            If tbX Is Nothing Then Return Nothing
            If tbX.Rows.Count = 0 Then Return Nothing
            ' The where 1=2 clause copies the columns with no rows, so the result is an empty
            ' table when no promotion survives.
            tp = $"select * into {FilteredPromotions} from {sqlTbl} where 1=2"
            Dim updatesql As String = ""
            For Each r As DataRow In tbX.Rows
                ' Promotions with no customer list are always kept.
                If Val(r("custlistid")) <> 0 Then
                    ' Row 0 is read directly, so the list header must exist.
                    PromoListyn = SQLWithResults($"select blackorwhite from promotionlistshdr with (nolock) where id={Val(r("custlistid"))}", True).Rows(0)(0)
                    ' A W list keeps the promotion only for customers in the list. Any other value
                    ' keeps it when no customer is attached or when the customer is absent from
                    ' the list.
                    If PromoListyn = "W" Then
                        If SQLWithResults($"select * from promotionlistsview where id={Val(r("custlistid"))} and content='{Replace(PromoCustomerID, "'", "''")}'", True).Rows.Count > 0 Then updatesql &= Val(r("id")) & ","
                    Else
                        If PromoCustomerID = "" Then
                            updatesql &= Val(r("id")) & ","
                        Else
                            If Not SQLWithResults($"select * from promotionlistsview where id={Val(r("custlistid"))} and content='{Replace(PromoCustomerID, "'", "''")}'", True).Rows.Count > 0 Then updatesql &= Val(r("id")) & ","
                        End If
                    End If
                Else
                    updatesql &= Val(r("id")) & ","
                End If
            Next
            If updatesql <> "" Then
                ' The trailing comma is dropped, so "3,7," becomes "3,7" for the IN clause.
                updatesql = $"insert into {FilteredPromotions} select * from {sqlTbl} where id in({TruncateLastCharacters(updatesql, 1)})"
                tp &= vbCrLf & updatesql
            End If
            SQLImmediate(tp, True)
            Return SQLWithResults($"select * from {FilteredPromotions} order by priority", False)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recomputes discountAmount and subtotal for automatically discounted lines, then passes
    ''' Reason to WhyDisc. Errors are swallowed.
    ''' </summary>
    Public Sub CalcSubTotals(Reason As String)
        Try
            ' A percent uses the current subtotal before it is recomputed below, e.g. subtotal 20
            ' at 10 gives 2.
            Dim tp As String = $"update {PosTemp} set discountAmount=(subtotal * discount) / 100 where discounttype='%' and autodiscountapplied=1 and quantity>0"
            ' A dollar discount is capped at the line's full price, e.g. price 3, quantity 2 and
            ' discount 10 becomes 6. This cap also covers lines without an automatic discount.
            tp &= vbCrLf & $"update {PosTemp} Set discount=saleprice*quantity where discount>saleprice*quantity And quantity>0 and discounttype='$' and saleprice>0"
            tp &= vbCrLf & $"update {PosTemp} Set discountAmount=discount where discounttype='$' and autodiscountapplied=1 and quantity>0  and saleprice>0"
            ' This must run last so the percent step above has already read the old subtotal.
            tp &= vbCrLf & $"update {PosTemp} set subtotal=(saleprice*quantity)-discountamount where autodiscountapplied=1 and quantity>0  and saleprice>0"
            SQLImmediate(tp, True)
            WhyDisc(Reason)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True without changes when the promotion allows double dip. Otherwise it removes
    ''' every DiscountList line whose Promotions field is not empty, and returns False when no line
    ''' is left or an error occurs.
    ''' </summary>
    Public Function AllowDoubleDip(r As DataRow) As Boolean
        Try ' when double dip is not allowed remove line from DiscountList if line is used in previous promotion

            If r("allowdoubledip") = 1 Then Return True

            Dim lrp As String
            Dim lrplst() As String
            Dim RemoveLines As New List(Of DataRow)
            For Each r2 As DataRow In DiscountList.Rows
                lrp = r2("Promotions")
                If lrp = "" Then Continue For
                ' The first character is dropped before splitting. Split always returns at least
                ' one element, so any non-empty value removes the line.
                lrp = lrp.Substring(1)
                lrplst = Split(lrp, ",")
                If lrplst.Count > 0 Then
                    RemoveLines.Add(r2)
                End If
            Next
            For Each line In RemoveLines
                DiscountList.Rows.Remove(line)
            Next
            If DiscountList.Rows.Count <= 0 Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds temp table tb with PosTemp's columns and one row per unit of each DiscountList line,
    ''' with discounts turned into per-unit dollar amounts. Returns "" on success or an error text.
    ''' </summary>
    Public Function CreateTempTable(tb As String, DiscList As DataTable) As String
        Try
            TotalQuantity = 0
            DelTemp(tb)
            Dim tp As String
            Dim sqlTemp As DataTable
            Dim EMsg As String
            ' Only the column list is used, and it comes back even when PosTemp has no rows.
            sqlTemp = SQLWithResults($"select top 1 * from {PosTemp}", True)
            ' Id is cast to int 0 and placed first; the other PosTemp columns follow in their
            ' returned order.
            tp = "select cast(0 as int) as id "
            For Each c As DataColumn In sqlTemp.Columns
                If c.ColumnName <> "id" Then tp &= "," & c.ColumnName
            Next
            tp &= $" into {tb} from {PosTemp} where 1=2"
            SQLImmediate(tp, True)
            tp = ""
            If DiscList.Rows.Count > 0 Then
                For Each r As DataRow In DiscList.Rows
                    ' A line of quantity 3 is inserted three times, while a quantity of zero or
                    ' less inserts nothing but is still added to TotalQuantity.
                    For i As Object = 1 To r("Quantity")
                        tp &= vbCrLf & $"insert into {tb} Select * from {PosTemp} where id={r("id")}"
                    Next
                    TotalQuantity += r("quantity")
                Next
            End If
            ' The division uses the original quantity, e.g. a 6 dollar discount on 3 units becomes
            ' 2 per row.
            tp &= vbCrLf & $"update {tb} Set discount=discount/quantity where discountType='$'"
            ' This runs after the dollar split: the percent of the line subtotal is divided by
            ' quantity here, once.
            tp &= vbCrLf & $"update {tb} set discount=discount/100*subtotal/quantity,discounttype='$' where discountType='%'"
            ' This covers the rows converted from percent as well. Quantity becomes 1 only after
            ' both divisions, so price 10 with 2 off gives subtotal 8 on each unit row.
            tp &= vbCrLf & $"update {tb} set subtotal=saleprice-discount,quantity=1 where discountType='$'"
            EMsg = SQLImmediate(tp, True)
            If EMsg = "" Then Return ""
            Return "Error in promo create temp tb" & vbCrLf & EMsg
        Catch ex As Exception
            Return "Error in promo create temp tb" & vbCrLf & ex.Message
        End Try
    End Function
#End Region
End Module
