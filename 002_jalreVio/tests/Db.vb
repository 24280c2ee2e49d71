<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of every test: the settings file, an empty receipt with no promotions, and small makers of
''' promotion, list, customer and sale rows. Items have upcs starting with T and product TP.
''' </summary>
Public MustInherit Class PosTest
    Protected Const Lines As String = "vrptempdb.dbo.POSTemp"
    Private Shared Ready As Boolean

    Protected Sub New()
        If Not Ready Then
            ' CalcPromotions reads c:\pos\renrozo.ini itself (this host is not rppos7): on Linux a file in the working folder.
            File.WriteAllText("c:\pos\renrozo.ini", "[RENROZO]" & vbCrLf & "odbcdatabase=RENROZO" & vbCrLf & "odbcuserid=sa" & vbCrLf & "odbcpassword=sa" & vbCrLf &
                "server=" & If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN"), "127.0.0.1,1433") & vbCrLf & "storeno=1" & vbCrLf & "cashregisterno=01" & vbCrLf & "ConnectionTimeOut=30" & vbCrLf)
            CreateINIFromCentral("c:\pos\renrozo.ini")
            Ready = True
        End If
        For Each t In {"promotions", "PromotionListsHdr", "PromotionListsView", "promotiondynamic", "rpcust", "onsale", "injection", "vrptempdb.dbo.POSCustomer", Lines, "inventory where upc like 'T%'", "rpproducts where productid='TP'"}
            Exec("delete from " & t)
        Next
        Exec("insert into rpproducts (productid, allowdiscount) values ('TP', 1)")
        Promotions.CashierActivatedPromotions = "" : Promotions.UsePromotionsAdmin = "Y" : Promotions.injectionChecked = False
    End Sub

    Protected Shared Sub Exec(q As String, ParamArray v() As Object)
        Using c As New SqlConnection(Cnn), cmd As New SqlCommand(q, c)
            For i = 0 To v.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, v(i))
            Next
            c.Open() : cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>An active promotion of the type, running from yesterday to tomorrow, with these column/value pairs.</summary>
    Protected Shared Function Promo(type As Integer, ParamArray f() As Object) As Integer
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"IsActive", 1}, {"PromotionType", type}, {"StartDate", Today.AddDays(-1)}, {"EndDate", Today.AddDays(1)}}
        For i = 0 To f.Length - 1 Step 2
            d(CStr(f(i))) = f(i + 1)
        Next
        Exec($"insert into promotions ({String.Join(",", d.Keys)}) values ({String.Join(",", d.Keys.Select(Function(k, i) "@p" & i))})", d.Values.ToArray())
        Return SQLWithResults("select max(ID) from promotions").Rows(0)(0)
    End Function

    Protected Shared Sub SetPromo(id As Integer, col As String, v As Object)
        Exec($"update promotions set {col}=@p0 where ID=@p1", v, id)
    End Sub

    Protected Shared Sub List(id As Integer, column As String, blackOrWhite As String, ParamArray content() As String)
        Exec("insert into PromotionListsHdr (id, listname, listcolumn, blackorwhite) values (@p0, @p1, @p1, @p2)", id, column, blackOrWhite)
        For Each c In content
            Exec("insert into PromotionListsView (id, listcolumn, content) values (@p0, @p1, @p2)", id, column, c)
        Next
    End Sub

    Protected Shared Sub Customer(id As String, member As String, birthday As Date, custClass As String)
        Exec("insert into rpcust (customerid, member, birthday, custclass) values (@p0, @p1, @p2, @p3)", id, member, birthday, custClass)
        Exec("delete from vrptempdb.dbo.POSCustomer")
        Exec("insert into vrptempdb.dbo.POSCustomer (storeid, register, customerid) values (@p0, @p1, @p2)", StoreNo, CashRegisterNo, id)
    End Sub

    ''' <summary>Sale lines as "upc price quantity [mg [sg]]", each with its inventory row in store 1.</summary>
    Protected Shared Sub Sale(ParamArray items() As String)
        For Each s In items
            Dim p = (s & " _ _").Split(" "c).Select(Function(x) If(x = "_", "", x)).ToArray()
            Dim price = Decimal.Parse(p(1), CultureInfo.InvariantCulture), qty = Integer.Parse(p(2))
            Exec("insert into inventory (upc, storeid, productid, mg, sg) values (@p0, @p1, 'TP', @p2, @p3)", p(0), StoreNo, p(3), p(4))
            Exec($"insert into {Lines} (upc, productid, quantity, saleprice, subtotal, mg, sg) values (@p0, 'TP', @p1, @p2, @p3, @p4, @p5)", p(0), qty, price, price * qty, p(3), p(4))
        Next
    End Sub

    Protected Shared Function Calc() As String
        PosTemp = Lines
        Return Promotions.CalcPromotions()
    End Function

    ''' <summary>Runs the promotion again, allowed to double dip, on undiscounted lines that already hold a promotion whose id begins with its digits.</summary>
    Protected Shared Sub CheckBesideLongerId(id As Integer, expected As String)
        SetPromo(id, "AllowDoubleDip", 1)
        Exec($"update {Lines} set promotions=@p0, discount=0, discountamount=0, autodiscountapplied=0, subtotal=saleprice*quantity", "," & id & "0")
        Check(expected)
    End Sub

    ''' <summary>Each line's discount/subtotal in line order, e.g. "1.00/9.00 0.00/5.00".</summary>
    Protected Shared Function Got() As String
        Return String.Join(" ", SQLWithResults($"select discount, subtotal from {Lines} order by id").Rows.Cast(Of DataRow).Select(
            Function(r) CDec(r(0)).ToString("0.00", CultureInfo.InvariantCulture) & "/" & CDec(r(1)).ToString("0.00", CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>Runs CalcPromotions, which must report no error, and compares every line.</summary>
    Protected Shared Sub Check(expected As String)
        Dim o = Calc()
        Assert.True(String.IsNullOrEmpty(o), o)
        Assert.Equal(expected, Got())
    End Sub
End Class
