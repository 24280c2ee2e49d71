''' <summary>GetOnSalePrice on a sale line: the item's on-sale rows by type, then the customer's.</summary>
Public Class OnSaleTests
    Inherits PosTest

    Private Shared Sub OnSale(type As String, id As String, method As String, figure As Decimal)
        Exec("insert into onsale (OnSaleType, OnSaleID, OnSaleMethod, OnSaleFigure, FromDate, ToDate, StoreID) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
             type, id, method, figure, Today.AddDays(-1), Today.AddDays(1), StoreNo)
    End Sub

    ''' <summary>GetOnSalePrice on the one sale line as Promotions calls it, as "type amount".</summary>
    Private Shared Function Price() As String
        Dim s = Promotions.GetOnSalePrice(SQLWithResults($"select * from {Lines}"), True).Split(vbTab)
        Return s(0) & " " & CDec(s(1)).ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    <Fact> Sub LowestItemPriceWins_ThenALowerCustomerPrice()
        Exec($"insert into {Lines} (upc, productid, quantity, saleprice, subtotal, vendorid, sg) values ('TA', 'TP', 1, 20, 20, 'V1', 'S1')")
        OnSale("V", "V1", "percent", 10) ' 18
        OnSale("P", "TP", "Amount", 15) ' 15
        OnSale("S", "S1", "Discount", 3) ' 17
        Assert.Equal("$ 5", Price())
        Customer("C1", "N", New Date(1900, 1, 1), "")
        OnSale("E", "C1", "percent", 30) ' 14
        Assert.Equal("% 30", Price())
    End Sub

    <Fact> Sub ExcludedItem_Figure30001_GetsNoDiscount()
        Exec($"insert into {Lines} (upc, productid, quantity, saleprice, subtotal, mg) values ('TA', 'TP', 1, 20, 20, 'M1')")
        OnSale("G", "M1", "percent", 30001)
        OnSale("U", "TA", "percent", 25)
        Assert.Equal("$ 0", Price())
        ' the line handled after it keeps its own discount
        Exec($"update {Lines} set upc='TB', mg='M2'")
        OnSale("G", "M2", "percent", 10)
        Assert.Equal("% 10", Price())
    End Sub
End Class
