''' <summary>
''' The point-of-sale program's part around the promotions: mono rppos7.exe SETTINGS.INI SALE.CSV [CUSTOMERID] [ACTIVATED-IDS] [injection].
''' Its assembly name is rppos7, so CalcPromotions leaves the settings file to it.
''' SALE.CSV has a header line, then upc,productid,quantity,saleprice,mg per sale line.
''' It sets the engine's switches as a point-of-sale program does: UsePromotionsAdmin and CouponDisablesMixAndMatch
''' from the settings, the ids of the promotions the cashier activated (a comma list; empty for none), and whether
''' the cashier checked injection.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono rppos7.exe SETTINGS.INI SALE.CSV [CUSTOMERID] [ACTIVATED-IDS] [injection]")
            Return 1
        End If
        CreateINIFromCentral(args(0))
        Promotions.UsePromotionsAdmin = GetFromINI("UsePromotionsAdmin")
        Promotions.CouponDisablesMixAndMatch = GetFromINI("CouponDisablesMixAndMatch")
        Promotions.CashierActivatedPromotions = If(args.Length > 3, args(3), "")
        Promotions.injectionChecked = args.Length > 4 AndAlso args(4) = "injection"
        PosTemp = RENROZOTempDB & ".dbo.POSTemp"
        Exec("delete from " & PosTemp)
        For Each l In File.ReadAllLines(args(1)).Skip(1).Where(Function(x) x.Trim() <> "")
            Dim v = l.Split(","c)
            Dim qty = Integer.Parse(v(2)), price = Decimal.Parse(v(3), CultureInfo.InvariantCulture)
            Exec($"insert into {PosTemp} (upc, productid, quantity, saleprice, subtotal, mg) values (@p0, @p1, @p2, @p3, @p4, @p5)", v(0), v(1), qty, price, price * qty, v(4))
        Next
        Exec($"delete from {RENROZOTempDB}.dbo.POSCustomer where storeid=@p0 and register=@p1", StoreNo, CashRegisterNo)
        If args.Length > 2 Then Exec($"insert into {RENROZOTempDB}.dbo.POSCustomer (storeid, register, customerid) values (@p0, @p1, @p2)", StoreNo, CashRegisterNo, args(2))

        Dim result = Promotions.CalcPromotions()

        Console.WriteLine("{0,-14}{1,5}{2,10}{3,10}{4,10}  {5}", "upc", "qty", "price", "discount", "subtotal", "promotions")
        For Each r As DataRow In SQLWithResults($"select upc, quantity, saleprice, discount, subtotal, promotions from {PosTemp} order by id").Rows
            Console.WriteLine("{0,-14}{1,5}{2,10:0.00}{3,10:0.00}{4,10:0.00}  {5}", r(0), r(1), r(2), r(3), r(4), r(5))
        Next
        Console.WriteLine("CalcPromotions returned: """ & result & """")
        Return 0
    End Function

    Sub Exec(q As String, ParamArray v() As Object)
        Using c As New SqlConnection(Cnn), cmd As New SqlCommand(q, c)
            For i = 0 To v.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, v(i))
            Next
            c.Open() : cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
