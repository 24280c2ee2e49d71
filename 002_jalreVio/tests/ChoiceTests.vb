''' <summary>Which promotions CalcPromotions chooses. A chosen 10% receipt promotion takes 1.00 off a line of 10.</summary>
Public Class ChoiceTests
    Inherits PosTest

    ''' <summary>
    ''' Each call empties both tables, adds a 10% receipt promotion plus the given column/value
    ''' pairs, and runs CalcPromotions on one unit at 10. Only the line values decide the result:
    ''' the text Calc returns is not examined, so an error also gives False.
    ''' </summary>
    Private Shared Function Applies(ParamArray f() As Object) As Boolean
        Exec("delete from promotions") : Exec("delete from " & Lines)
        ' The caller's pairs go in first. Promo keys its dictionary without regard to case, so a
        ' caller pair with the same name as a receipt field would be overwritten.
        Promo(4, f.Concat({"TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10}).ToArray())
        Sale("TA 10 1")
        Calc()
        Return Got() = "1.00/9.00"
    End Function

    <Fact> Sub DatesTimeOfDayWeekdaysStores()
        ' hm gives a time of day on 1 January 1900, h hours after now, wrapping past midnight. At
        ' 23:15, hm(2) is 01:15, so the window from hm(2) to hm(3) never holds the current time.
        Dim n = Now, hm = Function(h As Integer) New Date(1900, 1, 1).AddHours((n.Hour + h) Mod 24).AddMinutes(n.Minute)
        Assert.True(Applies())
        Exec("update promotions set EndDate=@p0", Today.AddDays(-1)) ' the promotion has ended: its discount comes off
        Check("0.00/10.00")
        Assert.False(Applies("StartDate", Today.AddDays(1), "EndDate", Today.AddDays(2)))
        Assert.True(Applies("StartTimeOfDay", New Date(1900, 1, 1, 0, 0, 0), "EndTimeOfDay", New Date(1900, 1, 1, 23, 59, 0)))
        Assert.False(Applies("StartTimeOfDay", hm(2), "EndTimeOfDay", hm(3)))
        ' Day names come from the invariant culture, so they are English abbreviations. Today's
        ' name is one entry of the comma list; if today is Saturday it appears twice.
        Assert.True(Applies("Weekdays", "Sat," & n.ToString("ddd", CultureInfo.InvariantCulture)))
        Assert.False(Applies("Weekdays", n.AddDays(1).ToString("ddd", CultureInfo.InvariantCulture)))
        Assert.True(Applies("Stores", "3," & StoreNo))
        Assert.False(Applies("Stores", "7"))
    End Sub

    <Fact> Sub CustomerRequired_MembersOnly_BirthMonth_Class()
        Assert.False(Applies("CustomerRequired", 1))
        ' C1 has member "N", a birthday in January 1900 and no class, so only the
        ' customer-required check can pass.
        Customer("C1", "N", New Date(1900, 1, 1), "")
        Assert.True(Applies("CustomerRequired", 1))
        Assert.False(Applies("MembersOnly", 1))
        Assert.False(Applies("BirthMonth", 1)) ' no birthday on file
        Assert.False(Applies("BirthDay", 1))
        Assert.False(Applies("CustTypes", ",A,B,")) ' no class is "(empty)"
        Customer("C2", "Y", New Date(1990, Today.Month, 1), "B")
        Assert.True(Applies("MembersOnly", 1))
        Assert.True(Applies("BirthMonth", 1))
        Assert.True(Applies("CustTypes", ",A,B,"))
        Customer("C3", "Y", New Date(1990, Today.Month, 1).AddMonths(1), "C")
        Assert.False(Applies("BirthMonth", 1))
        Assert.False(Applies("CustTypes", ",A,B,"))
        Customer("C4", "Y", New Date(2000, Today.Month, Today.Day), "")
        Assert.True(Applies("BirthDay", 1))
        ' If today is the 1st, the day becomes 2, so the date stays in this month but is never
        ' today.
        Customer("C5", "Y", New Date(2000, Today.Month, If(Today.Day = 1, 2, 1)), "")
        Assert.False(Applies("BirthDay", 1)) ' the birth month, not the day
    End Sub

    <Fact> Sub AskCashier_OnlyWhenTheCashierActivatedIt()
        Assert.False(Applies("AskCashier", 1))
        ' At this point max(ID)+1 is the id that Applies' single insert is expected to get, and
        ' the list also holds a non-numeric entry.
        Promotions.CashierActivatedPromotions = "x, " & (SQLWithResults("select max(ID) from promotions").Rows(0)(0) + 1)
        Assert.True(Applies("AskCashier", 1))
        Promotions.CashierActivatedPromotions = "0"
        Assert.False(Applies("AskCashier", 1))
    End Sub

    <Fact> Sub CustomerWhiteAndBlackLists()
        List(20, "customerid", "W", "C1") : List(21, "customerid", "B", "C1")
        Assert.True(Applies("CustListID", 21)) ' no customer passes a black list
        Assert.False(Applies("CustListID", 20))
        Customer("C1", "N", New Date(1900, 1, 1), "")
        ' Customer replaces the POSCustomer row, so C1 becomes the current customer. That customer
        ' passes white list 20 and is stopped by black list 21.
        Assert.True(Applies("CustListID", 20))
        Assert.False(Applies("CustListID", 21))
        Customer("C2", "N", New Date(1900, 1, 1), "")
        Assert.False(Applies("CustListID", 20))
        Assert.True(Applies("CustListID", 21))
    End Sub

    <Fact> Sub ExcludeList_LeavesItsItemsAlone()
        List(22, "upc", "W", "TB")
        Promo(4, "ExcludeListID", 22, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Promo(4, "Priority", -1, "ListID", 99, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 50) ' list 99 has no header: skipped
        Sale("TA 10 1", "TB 8 1")
        ' TB is on exclude list 22, so only TA gets the 10%.
        Check("1.00/9.00 0.00/8.00")
    End Sub

    <Fact> Sub DoubleDip_SecondPromotionOnlyWhenItAllowsIt()
        Promo(4, "Priority", 1, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Dim id = Promo(4, "Priority", 2, "TotalReceiptDiscountType", "%", "TotalReceiptDiscountFigure", 10)
        Sale("TA 10 1")
        Check("1.00/9.00")
        SetPromo(id, "AllowDoubleDip", 1)
        ' 10% of what the first left: 0.90 more
        Check("1.90/8.10")
    End Sub
End Class
