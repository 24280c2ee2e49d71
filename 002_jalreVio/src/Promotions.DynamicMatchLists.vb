' Applies promotion pricing to the lines of the PosTemp sale table by building SQL text and
' running it. CalcPromotionDynamic claims one free line per kit of a dynamic bundle, converts the
' promotion's discount type into a percent, and writes discount, subtotal and promotion name back
' to those lines. GetMatchListQuery builds the query for the lines a promotion list matches and
' wraps it in shared eligibility filters. RemoveQtyDiscSalePrice and FilterDoubleDip undo or
' screen out lines already touched by promotions. Option Compare Text makes string = and Like
' case-insensitive, so values such as "W" or "excludeListID" match in any case.
Option Compare Text

Imports DrareRel.Common

Partial Public Module Promotions

    ''' <summary>
    ''' Returns "" both on success and when the bundle cannot be completed, and returns an error
    ''' message only when an exception is caught.
    ''' </summary>
    Public Function CalcPromotionDynamic(r As DataRow) As String
        Try
            Dim ID As Integer = r("listid")
            Dim s As String = $"select distinct kitid from promotiondynamic where id={ID}"
            Dim dt As DataTable = SQLWithResults(s, True)
            Dim dtt As DataTable
            Dim excludeList As String = ""
            Dim nPrice As Decimal = 0
            ' Takes one line per distinct kit. Lines chosen for earlier kits are excluded, so a
            ' single sale line cannot fill two kits.
            For Each r1 As DataRow In dt.Rows
                Dim kitID As String = r1("kitid").ToString().Replace("'", "''")
                ' A line qualifies only if it has a positive quantity and carries no promotion
                ' yet.
                s = $"select top 1 a.* from {PosTemp} a,promotiondynamic b where a.quantity>0 and a.upc=b.upc and b.id={ID} and b.kitid='{kitID}' and promotions=''"
                ' excludeList holds the ids chosen so far, each followed by a comma (for example
                ' "12,15,"). The final comma is cut before the list goes into "not in".
                If excludeList <> "" Then
                    s = s & vbCrLf & $"and a.id not in({TruncateLastCharacters(excludeList, 1)})"
                End If
                dtt = SQLWithResults(s, True)
                ' If any kit has no free line, the bundle is incomplete. The function returns at
                ' once and updates no line.
                If dtt.Rows.Count = 0 Then
                    Return ""
                Else
                    excludeList += dtt(0)("ID") & ","
                    ' Sums the unit sale price of one line per kit. Quantity is not used here.
                    nPrice += dtt(0)("Saleprice")
                End If
            Next

            Dim discountFigure As Decimal
            ' discountFigure starts at 0, so an unrecognised discount type leaves every bundle
            ' line undiscounted.
            Select Case r("bogodiscounttype")
                Case "A" 'dollars off
                    If nPrice > r("bogodiscountfigure") Then
                        ' This is the percent taken off each bundle line. With lines totalling
                        ' 20.00 and a figure of 5, it gives 25. If the total does not exceed the
                        ' figure, it stays 0, which also avoids dividing by zero.
                        discountFigure = (r("bogodiscountfigure") * 100) / nPrice
                    End If
                ' The percent that brings the bundle down to the fixed price. With lines totalling
                ' 20.00 and a price of 15, (5 * 100) / 20 gives 25. If the total is at or below
                ' the price, it stays 0.
                Case "$" 'fixed price
                    If nPrice > r("bogodiscountfigure") Then
                        discountFigure = (((nPrice - r("bogodiscountfigure")) * 100) / nPrice)
                    End If
                ' The figure is already a percent and is used as is.
                Case "%" 'percent off
                    discountFigure = r("bogodiscountfigure")
            End Select
            ' Single quotes are doubled on the next line because the name is embedded in a quoted
            ' SQL literal.
            Dim promoName As String = SQLWithResults($"select listname from promotionlistshdr with(nolock)where id={ID}", False)(0)(0)
            promoName = promoName.Replace("'", "''")
            ' The discount is taken from one unit's price on each line. With saleprice 8, a 25
            ' percent figure and quantity 2, discount is 2 and subtotal is 16 - 2 = 14.
            s = $"update {PosTemp} set discounttype='$',discount=saleprice * {discountFigure} / 100.00,promotions='{promoName}',subtotal=saleprice * quantity-saleprice * {discountFigure} / 100.00 " & vbCrLf &
                $"where id in({TruncateLastCharacters(excludeList, 1)})"
            SQLImmediate(s, True)
        Catch ex As Exception
            Return "Error in Calc Promo bundle" & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' listidType names the column of r that holds the list id. The result is SQL text, or "" if
    ''' anything throws.
    ''' </summary>
    Public Function GetMatchListQuery(r As DataRow, listidType As String) As String
        Try
            Dim s As String
            Dim listID As Integer = r(listidType)
            ' An exclude list id of 0 yields a query that matches no rows, so nothing is excluded.
            ' This return also skips the eligibility filters below.
            If listID = 0 And listidType = "excludeListID" Then
                Return $"select top 1 * from {PosTemp} where 1=2"
            End If
            ' For a positive id, the header says whether the list is a whitelist ("W") or a
            ' blacklist, and which inventory column it keys on.
            If listID > 0 Then
                Dim dt As DataTable = SQLWithResults($"select listcolumn,blackorwhite from PromotionListsHdr with (nolock) where id={listID}", False)
                Dim blackOrWhite As String = dt(0)("blackorwhite")
                Dim listColumn As String = dt(0)("listcolumn")
                If blackOrWhite = "W" Then
                    ' A comma in listcolumn means several columns. The stored content is split by
                    ' tab into one value group per column. The script quotes every value, so
                    ' "A,B<tab>X" becomes "'A','B'" and "'X'". Groups are paired with column names
                    ' by position.
                    If listColumn Like "*,*" Then
                        s = $"declare @LC varchar(max)=(select listcolumn from PromotionListsView where id={listID})" & vbCrLf &
                            $"declare @LD varchar(max)=(select content from PromotionListsView where id={listID})" & vbCrLf &
                            "set @LD=concat('''',replace(replace(replace(@LD,'''',''''''),',',''','''),char(9),concat('''',char(9),'''')),'''')" & vbCrLf &
                            "select a.value as Field,b.value as Data from" & vbCrLf &
                            "(SELECT ROW_NUMBER() over (order by cast(getdate() as timestamp)) as RowNum,value FROM STRING_SPLIT(@LC,',')) a inner join " & vbCrLf &
                            "(SELECT ROW_NUMBER() over (order by cast(getdate() as timestamp)) as RowNum,value FROM STRING_SPLIT(@LD,char(9))) b " & vbCrLf &
                            "on a.RowNum=b.RowNum"
                        ' Each result row pairs a field name with a ready-made quoted value list
                        ' for an "in" clause.
                        Dim dtFields As DataTable = SQLWithResults(s, True)
                        s = $"select a.* from {PosTemp} a with (nolock), inventory b" & vbCrLf &
                            $"where a.upc=b.upc and b.storeid='{StoreNo}' " & vbCrLf &
                            "and a.quantity>0 "
                        ' Each field adds its own AND condition, so a line must match every listed
                        ' column.
                        For Each fieldRow As DataRow In dtFields.Rows
                            s += $" and a.{QuoteIdentifier(fieldRow("field").ToString())} in({fieldRow("data")})"
                        Next
                    Else
                        ' Single-column whitelist: the line's inventory value in that column must
                        ' equal one of the list's content rows.
                        s = $"select a.* from {PosTemp} a with (nolock), PromotionListsView b, inventory c" & vbCrLf &
                            $"where a.upc=c.upc and c.storeid='{StoreNo}' " & vbCrLf &
                            $"and a.quantity>0 and c.{QuoteIdentifier(listColumn)}=b.content and b.id={listID}"
                    End If
                Else
                    ' Blacklist: keeps lines whose inventory value in the list column does not
                    ' appear in the list.
                    s = $"select a.* from {PosTemp} a with (nolock),inventory c " & vbCrLf &
                        $"where a.upc=c.upc and c.storeid='{StoreNo}' and a.quantity>0 and c.{QuoteIdentifier(listColumn)} not in(select content from PromotionListsView b where c.{QuoteIdentifier(listColumn)}=b.content and b.id={listID})"
                End If
            Else
                ' Without a list, all lines with a positive quantity are candidates.
                s = $"select * from {PosTemp} where 1=1 and quantity>0"
            End If
            ' Drops lines carrying a nonzero discount that was not applied automatically, so
            ' manual discounts are left alone.
            s += vbCrLf & "and not (discount<>0 and autodiscountapplied=0)"
            If CouponDisablesMixAndMatch = "Y" Then
                s += vbCrLf & "and coupontype=''"
            End If
            ' The outer wrapper keeps only products that allow discounts and have a positive
            ' price. It also excludes the "lwy payment" line and UPCs starting with "!!".
            Return "select a.* from (" & s & ") a, rpproducts b where a.productid=b.productid and b.allowdiscount=1 and a.saleprice>0" & vbCrLf &
                "          and a.upc<>'lwy payment' and left(upc,2)<>'!!'"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Targets lines whose promotion was applied automatically but left a zero discount. When
    ''' QtyDiscQType is not "R", the rows go back unchanged and the update matches nothing.
    ''' </summary>
    Public Function RemoveQtyDiscSalePrice() As String
        Dim dt As DataTable
        Dim s As String
        Dim salePrice As Decimal
        Dim tempTable As String
        Try
            s = $"select * from {PosTemp} where discount=0 and autodiscountapplied=1 and promotions<>'' and quantity>0"
            dt = SQLWithResults(s, True)
            If QtyDiscQType = "R" Then
                For Each row As DataRow In dt.Rows
                    Dim upc As String = row("upc").ToString().Replace("'", "''")
                    ' Reads the store's saleprice for this UPC. If no row is found, indexing
                    ' throws and the caught error message is returned.
                    salePrice = SQLWithResults($"select saleprice from rpiv with (nolock) where upc='{upc}' and storeid='{StoreNo}'", True)(0)(0)
                    row("saleprice") = salePrice
                    row("promotions") = ""
                    row("discount") = 0
                    ' This in-memory subtotal is not copied back. The update below sets only
                    ' saleprice, discount and promotions, and CalcSubTotals recomputes subtotals
                    ' afterwards.
                    row("subtotal") = row("saleprice") * row("quantity") - row("discount")
                Next
            End If
            tempTable = GetTempTableName("tempTable")
            ' Copying the rows into a temp table lets one set-based update join them to PosTemp by
            ' id.
            DataTableToSQLTable(dt, tempTable)
            ' Only lines where a value actually differs are written.
            s = $"update a set a.saleprice=b.saleprice,a.discount=b.discount,a.promotions=b.promotions from {PosTemp} a, {tempTable} b " & vbCrLf &
                "where a.id=b.id and (a.saleprice<>b.saleprice or a.discount<>b.discount or a.promotions<>b.promotions)"
            SQLImmediate(s, True)
            CalcSubTotals("")
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo remove saleprice" & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of dt that are not tied to a promotion disallowing double dipping. Returns
    ''' Nothing on any error, including a non-numeric promotion id.
    ''' </summary>
    Public Function FilterDoubleDip(dt As DataTable, r As DataRow) As DataTable
        Dim dtFiltered As DataTable
        Dim s As String
        Dim promoIDs() As String
        Try
            ' Copy then Clear keeps the columns of dt but no rows.
            dtFiltered = dt.Copy()
            dtFiltered.Rows.Clear()
            For Each row As DataRow In dt.Rows
                Dim promos As String = row("Promotions")
                If promos <> "" Then
                    ' The promotions field starts with a separator, which is dropped, so ",12,15"
                    ' becomes "12,15".
                    promos = promos.Substring(1)
                    promoIDs = Split(promos, ",", -1, CompareMethod.Text)
                    For i As Integer = 0 To promoIDs.Length - 1
                        Dim promoID As Long
                        ' Parsing each id as Long means only digits and commas reach the "in" list
                        ' below.
                        If Not Long.TryParse(promoIDs(i).Trim(), promoID) Then
                            Throw New FormatException("Invalid promotion id: " & promoIDs(i))
                        End If
                        promoIDs(i) = promoID.ToString()
                    Next
                    promos = String.Join(",", promoIDs)
                    s = "select Coalesce(ID,0) as ID,Coalesce(IsActive,0) as IsActive,Coalesce(Description,'') as Description,Coalesce(PromotionType,0) as PromotionType,Coalesce(Priority,0) as Priority," & vbCrLf &
                        "Coalesce(AskCashier,0) as AskCashier,Coalesce(AllowDoubleDip,0) as AllowDoubleDip,Coalesce(Stores,'') as Stores," & vbCrLf &
                        "StartDate,EndDate,Coalesce(StartTimeOfDay,'') as StartTimeOfDay,Coalesce(EndTimeOfDay,'') as EndTimeOfDay,Coalesce(Weekdays,'') as Weekdays," & vbCrLf &
                        "Coalesce(CustomerRequired,0) as CustomerRequired,Coalesce(MembersOnly,0) as MembersOnly,Coalesce(CustTypes,'') as CustTypes," & vbCrLf &
                        "Coalesce(BirthDay,'1/1/1900') as BirthDay,Coalesce(BirthMonth,0) as BirthMonth,Coalesce(ListID,0) as ListID," & vbCrLf &
                        "Coalesce(ActivateWhenTender,0) as ActivateWhenTender,Coalesce(Usercode,'') as Usercode,LastUpdate,Coalesce(BogoBuyQty,0) as BogoBuyQty,Coalesce(BogoGetQty,0) as BogoGetQty," & vbCrLf &
                        "Coalesce(BogoDiscountType,'') as BogoDiscountType,Coalesce(BogoDiscountFigure,0) as BogoDiscountFigure,Coalesce(BogoOddQtyDiscountPct,0) as BogoOddQtyDiscountPct," & vbCrLf &
                        "Coalesce(MixAndMatchQty,0) as MixAndMatchQty,Coalesce(TotalAmountAfterDiscount,0) as TotalAmountAfterDiscount,Coalesce(IsGrouped,0) as IsGrouped,Coalesce(BuyQty1,0) as BuyQty1," & vbCrLf &
                        "Coalesce(SellForAmount1,0) as SellForAmount1,Coalesce(BuyQty2,0) as BuyQty2,Coalesce(SellForAmount2,0) as SellForAmount2,Coalesce(BuyQty3,0) as BuyQty3," & vbCrLf &
                        "Coalesce(SellForAmount3,0) as SellForAmount3,Coalesce(BuyQty4,0) as BuyQty4,Coalesce(SellForAmount4,0) as SellForAmount4,Coalesce(BuyQty5,0) as BuyQty5," & vbCrLf &
                        "Coalesce(SellForAmount5,0) as SellForAmount5,Coalesce(BuyQty6,0) as BuyQty6,Coalesce(SellForAmount6,0) as SellForAmount6,Coalesce(MinTotalReceiptAmount,0) as MinTotalReceiptAmount," & vbCrLf &
                        "Coalesce(TotalReceiptDiscountType,'') as TotalReceiptDiscountType,Coalesce(TotalReceiptDiscountFigure,0) as TotalReceiptDiscountFigure,Coalesce(TripAmount,0) as TripAmount," & vbCrLf &
                        "Coalesce(TripDiscountType,'') as TripDiscountType,Coalesce(TripFigure,0) as TripFigure,Coalesce(TripListID,0) as TripListID,Coalesce(BracketAmount1,0) as BracketAmount1," & vbCrLf &
                        "Coalesce(BracketPCT1,0) as BracketPCT1,Coalesce(BracketAmount2,0) as BracketAmount2,Coalesce(BracketPCT2,0) as BracketPCT2,Coalesce(BracketAmount3,0) as BracketAmount3," & vbCrLf &
                        "Coalesce(BracketPCT3,0) as BracketPCT3,Coalesce(BracketAmount4,0) as BracketAmount4,Coalesce(BracketPCT4,0) as BracketPCT4,Coalesce(BracketAmount5,0) as BracketAmount5," & vbCrLf &
                        "Coalesce(BracketPCT5,0) as BracketPCT5,Coalesce(BracketAmount6,0) as BracketAmount6,Coalesce(BracketPCT6,0) as BracketPCT6,Coalesce(ItemsInBagListID,0) as ItemsInBagListID," & vbCrLf &
                        "Coalesce(ItemsInBagDiscount,0) as ItemsInBagDiscount,Coalesce(CustListID,0) as CustListID,Coalesce(ExcludeListID,0) as ExcludeListID" & vbCrLf &
                        $"from promotions with (nolock) where allowdoubledip=0 and id in ({promos})"
                    ' Only the row count matters. A single listed promotion with allowdoubledip=0
                    ' drops the whole row.
                    If SQLWithResults(s, True).Rows.Count > 0 Then
                        Continue For
                    End If
                End If
                ' Values are added as a new row because a DataRow cannot belong to two tables.
                dtFiltered.Rows.Add(row.ItemArray)
            Next
            Return dtFiltered
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps a column name in brackets and doubles any "]", so "a]b" becomes "[a]]b]" and cannot
    ''' close the bracket early.
    ''' </summary>
    Private Function QuoteIdentifier(name As String) As String
        Return "[" & name.Trim().Replace("]", "]]") & "]"
    End Function
End Module
