''' <summary>Each promotion type as CalcPromotions runs it. Expected values are worked out from the code's rules.</summary>
Public Class TypeTests
    Inherits PosTest

    <Fact> Sub Bogo_BuyTwoGetOneFree_OddUnitGetsItsPercent()
        Dim id = Promo(1, "BogoBuyQty", 2, "BogoGetQty", 1, "BogoDiscountType", "%", "BogoDiscountFigure", 100, "BogoOddQtyDiscountPct", 10)
        Sale("TA 10 3", "TB 4 1")
        ' units by price: A A (buy) A (get, 100%) B (odd, 10% of 4)
        Check("10.00/20.00 0.40/3.60")
        CheckBesideLongerId(id, "10.00/20.00 0.40/3.60")
    End Sub

    <Fact> Sub MixAndMatch_ThreeForTen_OverAListOfTwoColumns()
        List(5, "mg,sg", "W", "M1,M2" & vbTab & "S1")
        Dim id = Promo(2, "ListID", 5, "MixAndMatchQty", 3, "TotalAmountAfterDiscount", 10)
        Sale("TA 5 2 M1 S1", "TB 3 2 M2 S1", "TC 7 1 M1 S2")
        ' A A B make the set (13 for 10: 3 off, shared 1.15 1.15 0.70); the other B is odd; C is not on the list
        Check("2.30/7.70 0.70/5.30 0.00/7.00")
        CheckBesideLongerId(id, "2.30/7.70 0.70/5.30 0.00/7.00")
    End Sub

    <Fact> Sub QtyDiscount_UngroupedLeavesTheCheapestUnitsAtFullPrice_GroupedPricesAll()
        Dim id = Promo(3, "BuyQty1", 3, "SellForAmount1", 4, "BuyQty2", 4, "SellForAmount2", 3)
        Sale("TA 10 4", "TB 6 2")
        ' ungrouped: four units at 3 (the four A, 40 -> 12), the two B stay at 6
        Check("28.00/12.00 0.00/12.00")
        SetPromo(id, "IsGrouped", 1)
        ' grouped: all six at 3 = 18, i.e. 34 off 52 shared by unit price: 6.54 per A, 3.92 per B
        Check("26.16/13.84 7.84/4.16")
        CheckBesideLongerId(id, "26.16/13.84 7.84/4.16")
    End Sub

    <Fact> Sub QtyDiscount_PercentForm_HighestTierReached()
        Dim id = Promo(3, "BogoDiscountType", "%", "BuyQty1", 2, "SellForAmount1", 10, "BuyQty2", 4, "SellForAmount2", 25)
        Sale("TA 10 3", "TB 4 1")
        Check("7.50/22.50 1.00/3.00")
        CheckBesideLongerId(id, "7.50/22.50 1.00/3.00")
    End Sub

    <Fact> Sub TotalReceipt_Dollars_Percent_BelowMinimum()
        Dim id = Promo(4, "MinTotalReceiptAmount", 20, "TotalReceiptDiscountType", "$", "TotalReceiptDiscountFigure", 6)
        Sale("TA 10 2", "TB 5 1")
        ' 6 shared by unit price over 25: 2.40 2.40, the last takes 1.20
        Check("4.80/15.20 1.20/3.80")
        CheckBesideLongerId(id, "4.80/15.20 1.20/3.80")
        SetPromo(id, "TotalReceiptDiscountType", "%") : SetPromo(id, "TotalReceiptDiscountFigure", 10)
        Check("2.00/18.00 0.50/4.50")
        SetPromo(id, "MinTotalReceiptAmount", 30)
        Check("0.00/20.00 0.00/5.00")
    End Sub

    <Fact> Sub Trip_SpendOnAllLines_DiscountOnTheTripList()
        List(6, "upc", "W", "TC")
        Dim id = Promo(5, "TripAmount", 20, "TripDiscountType", "$", "TripFigure", 3, "TripListID", 6)
        Sale("TA 10 2", "TC 4 2")
        Check("0.00/20.00 3.00/5.00")
        CheckBesideLongerId(id, "0.00/20.00 3.00/5.00")
        ' a 10% promotion that allows no double dip takes every line first: the trip has no line left
        Exec($"update {Lines} set promotions=''")
        Promo(4, "Priority", -1, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Check("2.00/18.00 0.80/7.20")
    End Sub

    <Fact> Sub Bracketed_HighestBracketReached()
        Dim id = Promo(6, "BracketAmount1", 10, "BracketPCT1", 5, "BracketAmount2", 30, "BracketPCT2", 10, "BracketAmount3", 50, "BracketPCT3", 20)
        Sale("TA 10 3", "TB 5 1")
        ' 35 reaches bracket 2: 10%
        Check("3.00/27.00 0.50/4.50")
        CheckBesideLongerId(id, "3.00/27.00 0.50/4.50")
    End Sub

    <Fact> Sub Bag_ItemsNotOnABlackList()
        List(7, "upc", "B", "TA")
        Dim id = Promo(7, "ItemsInBagListID", 7, "ItemsInBagDiscount", 25)
        Sale("TA 10 1", "TB 8 2")
        Check("0.00/10.00 4.00/12.00")
        CheckBesideLongerId(id, "0.00/10.00 4.00/12.00")
    End Sub

    <Fact> Sub Injection_RunsTheSettingsQueriesAndTagsTheLines()
        Exec("insert into injection (injectionid, injectionname, query) values (5, 'two off B', @p0)",
             "update postemp set discount=2,discountamount=2,subtotal=saleprice*quantity-2,autodiscountapplied=1 where upc=`TB` and subsubgroup=`` and ^storeno^=1")
        SetINI("POSCalcInjection", "5", True)
        Promotions.injectionChecked = True
        Dim id = Promo(8)
        Sale("TA 10 1", "TB 8 1")
        Check("0.00/10.00 2.00/6.00")
        Assert.Equal($",{id} ,{id}", String.Join(" ", SQLWithResults($"select promotions from {Lines} order by id").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' a percent left on a line of two is split over its units before a later promotion takes 10% more
        Exec("update injection set query=@p0", "update postemp set discounttype=`%`,discount=10,autodiscountapplied=1 where upc=`TA`")
        Exec($"update {Lines} set quantity=2, subtotal=20 where upc='TA'")
        Promo(4, "Priority", 1, "AllowDoubleDip", 1, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Check("3.80/16.20 0.80/7.20")
    End Sub

    <Fact> Sub DiscountTable_OnSalePercentByUpc()
        Exec("insert into onsale (OnSaleType, OnSaleID, OnSaleMethod, OnSaleFigure, FromDate, ToDate, StoreID) values ('U', 'TD', 'percent', 25, @p0, @p1, 'zzzzz')", Today.AddDays(-1), Today.AddDays(1))
        Dim id = Promo(9)
        Sale("TD 20 2", "TA 10 1")
        Check("10.00/30.00 0.00/10.00")
        CheckBesideLongerId(id, "10.00/30.00 0.00/10.00")
    End Sub

    <Fact> Sub Bundle_EachBuyItemWithAGetItemCostsTheFigure()
        List(10, "upc", "W", "TE") : List(11, "upc", "W", "TF")
        Dim id = Promo(10, "ListID", 10, "TripListID", 11, "BogoBuyQty", 1, "BogoGetQty", 1, "BogoDiscountType", "A", "BogoDiscountFigure", 20)
        Sale("TE 15 2", "TF 10 3")
        ' two bundles E+F (50 for 40): 10 off shared 3 3 2 2; the third F is in no bundle
        Check("6.00/24.00 4.00/26.00")
        CheckBesideLongerId(id, "6.00/24.00 4.00/26.00")
        ' two E and one F for 20; the third E starts a bundle that no F completes
        SetPromo(id, "BogoBuyQty", 2)
        Exec($"update {Lines} set quantity=case upc when 'TE' then 3 else 2 end")
        Check("15.00/30.00 5.00/15.00")
        ' after 10% off every line: the third E and the second F, in no bundle, keep their 10%
        SetPromo(id, "AllowDoubleDip", 1)
        Promo(4, "Priority", -1, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Check("16.50/28.50 6.00/14.00")
        ' E on both lists, one unit a bundle: its 10% counts once
        SetPromo(id, "BogoBuyQty", 1) : SetPromo(id, "TripListID", 10)
        Check("25.50/19.50 2.00/18.00")
    End Sub

    <Fact> Sub Markdown_WithoutCap_WithCap()
        Dim id = Promo(11, "BogoDiscountType", "%", "BogoDiscountFigure", 10)
        Sale("TA 10 2", "TB 5 1")
        Check("2.00/18.00 0.50/4.50")
        SetPromo(id, "BogoDiscountType", "$") : SetPromo(id, "BogoDiscountFigure", 4) : SetPromo(id, "BracketAmount6", 10)
        ' 4 off each unit from the dearest until the cap of 10: 4 4 2
        Check("8.00/12.00 2.00/3.00")
        CheckBesideLongerId(id, "8.00/12.00 2.00/3.00")
        ' after 10% off every line: 4 more off each unit, up to the cap of 10 on top of what the lines had
        Promo(4, "Priority", -1, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Check("10.00/10.00 2.50/2.50")
        SetPromo(id, "BogoDiscountType", "A") : SetPromo(id, "BogoDiscountFigure", 4) : SetPromo(id, "BracketAmount6", 0)
        Check("12.00/8.00 1.00/4.00") ' each unit comes to 4
    End Sub

    <Fact> Sub Dynamic_KitAtAFixedPrice()
        Exec("insert into promotiondynamic (id, kitid, upc) values (12, 'K1', 'TG')")
        Exec("insert into promotiondynamic (id, kitid, upc) values (12, 'K2', 'TH')")
        Exec("insert into PromotionListsHdr (id, listname) values (12, 'Combo')")
        Dim id = Promo(12, "ListID", 12, "BogoDiscountType", "$", "BogoDiscountFigure", 15)
        Sale("TG 12 1", "TH 8 1", "TA 10 1")
        ' the kit of G and H (20) for 15: 25% off each
        Check("3.00/9.00 2.00/6.00 0.00/10.00")
        Assert.Equal("Combo Combo ", String.Join(" ", SQLWithResults($"select promotions from {Lines} order by id").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' 5 dollars off the kit of 20 is 25% off each too
        SetPromo(id, "BogoDiscountType", "A") : SetPromo(id, "BogoDiscountFigure", 5)
        Exec($"update {Lines} set promotions='', discount=0, subtotal=saleprice*quantity")
        Check("3.00/9.00 2.00/6.00 0.00/10.00")
    End Sub
End Class
