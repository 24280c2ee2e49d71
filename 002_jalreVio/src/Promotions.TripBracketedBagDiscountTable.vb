' Four promotion calculators share one pattern: copy the relevant cart rows (DiscountList or a
' matched item list) into a named temp table, read them back sorted by unit price
' (subtotal/quantity) highest first, and add each row's discount in memory as a dollar amount.
' Each then writes the table back and runs one SQL batch that copies the summed discount per id
' into Common.PosTemp and appends the promotion id to that row's Promotions list, followed by
' CalcSubTotals. Each returns an empty string when nothing applies or all went well, the
' CreateTempTable error text if that step fails, or a message on an exception. Option Compare Text
' makes the string comparisons below case-insensitive.
Option Compare Text
Imports DrareRel

Partial Module Promotions

    ''' <summary>
    ''' The threshold total comes from the whole DiscountList, but only rows matching the
    ''' promotion's trip list, minus any already carrying a promotion that forbids double dipping,
    ''' receive the discount.
    ''' </summary>
    Function CalcPromotionTrip(r As System.Data.DataRow) As String
        Try
            Dim dt As DataTable
            Dim SQL As String
            Dim ss As Decimal
            Dim tq As Decimal
            Dim tripqty As Integer
            Dim tripamt As Decimal
            Dim tpct As Decimal
            Dim means As String
            Dim TempTableName As String
            TempTableName = Common.GetTempTableName("promotripSelect")
            SQL = CreateTempTable(TempTableName, DiscountList)
            If SQL <> "" Then Return SQL
            ' With TotalQuantity at zero the promotion is skipped before any subtotal/quantity
            ' division runs.
            If TotalQuantity = 0 Then Return ""
            dt = Common.SQLWithResults(String.Format("select * from {0} order by subtotal/quantity desc", TempTableName), True)
            ss = 0
            ' ss adds one unit price per row, not quantity-weighted: rows of 3 units at subtotal
            ' 30 and 1 unit at subtotal 5 give 10 + 5 = 15.
            For i As Integer = 0 To dt.Rows.Count - 1
                ss += dt(i)!subtotal / dt(i)!quantity
            Next
            SQL = GetMatchListQuery(r, "triplistid")
            ' An empty match query means there is nothing to discount.
            If SQL = "" Then
                Return ""
            End If
            dt = Common.SQLWithResults(SQL, True)
            If dt.Rows.Count = 0 Then
                Return ""
            End If
            TempTableName = Common.GetTempTableName("promotripDisc")
            SQL = CreateTempTable(TempTableName, dt)
            If SQL <> "" Then Return SQL
            If TotalQuantity = 0 Then Return ""
            dt = Common.SQLWithResults(String.Format("select * from {0} where promotions<>''", TempTableName), True)
            For Each r1 As DataRow In dt.Rows
                ' Promotions is a comma list and the loop starts at index 1, skipping the first
                ' element; any listed promotion with allowdoubledip=0 deletes the row from the
                ' temp table so it gets no trip discount.
                Dim j() As String = Split(r1!promotions, ",")
                For i1 As Integer = 1 To j.Count - 1
                    If Common.SQLWithResults(String.Format("select * from promotions where id={0} and allowdoubledip=0", j(i1)), True).Rows.Count > 0 Then
                        Common.SQLImmediate(String.Format("delete {0} where id={1}", TempTableName, r1!id), True)
                    End If
                Next
            Next
            dt = Common.SQLWithResults(String.Format("select * from {0} order by subtotal/quantity desc", TempTableName), True)
            If dt.Rows.Count = 0 Then Return ""
            tq = 0

            tripqty = 0
            Dim tripamount As Decimal
            Dim tripadjDecimal As Decimal
            ' The trip discount applies only when the DiscountList unit-price total reaches the
            ' promotion's tripamount.
            If ss >= r!tripamount Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    tq += dt(i)!subtotal / dt(i)!quantity
                    tripqty += dt(i)!quantity
                Next
                If r!tripdiscounttype = "%" Then
                    tpct = r!tripfigure
                    means = "%"
                Else
                    tripamt = r!tripfigure
                    ' In dollar mode tpct holds the amount per unit, and it is used only in the
                    ' SQL text for rows still marked '%'.
                    tpct = tripamt / tripqty
                    means = "$"
                End If
                For i As Integer = 0 To dt.Rows.Count - 1
                    If means = "$" Then
                        ' The dollar amount is split in proportion to each row's unit price, and
                        ' the last (cheapest) row takes the remainder so the rounded shares add up
                        ' exactly: tripamt 10 over three unit prices of 1 gives 3.33, 3.33, then
                        ' 10 - 6.66 = 3.34.
                        If i = dt.Rows.Count - 1 Then
                            tripamount = tripamt - tripadjDecimal
                            tripadjDecimal = 0
                        Else
                            tripamount = dt(i)!subtotal / dt(i)!quantity / tq * tripamt
                            ' ToString("F2") rounds to cents and is implicitly converted back to
                            ' Decimal, so the running total tracks the amounts actually applied.
                            tripadjDecimal += tripamount.ToString("F2")
                        End If

                        dt(i)!discount += tripamount.ToString("F2")
                        dt(i)!discountType = "$"
                    Else
                        dt(i)!discounttype = "$"
                        ' Percent mode adds one unit's worth: subtotal 30, quantity 3, tripfigure
                        ' 10 adds 1.00.
                        dt(i)!discount += dt(i)!subtotal / dt(i)!quantity * tpct / 100.0
                    End If
                Next
                Common.DataTableToSQLTable(dt, TempTableName)
                ' The discount column is narrowed to cents before the update reads it.
                Common.SQLImmediate($"alter table {TempTableName} alter column discount decimal(12,2)", True)


                ' Because each row's discount was incremented from the value it already carried,
                ' assigning the summed b.discount to a.discount keeps that value plus this
                ' promotion's share; the LIKE guard applies a promotion once per row, e.g.
                ' Promotions ",3" becomes ",3," and matches id 3, so the row is skipped.
                SQL = $"update {TempTableName} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * {tpct} / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r!id}') from {Common.PosTemp} a,
(select id,discounttype,sum(discount) as discount 
from {TempTableName} group by id,discounttype) b 
where a.id=b.id and not concat(a.Promotions,',') like '%,{r!id},%'"


                Common.SQLImmediate(SQL, True)
                CalcSubTotals("Trip")
            End If
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo trip" & vbNewLine & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Every DiscountList row gets one percentage, chosen by the unit-price total from five bracket
    ''' thresholds.
    ''' </summary>
    Function CalcPromotionBracketed(r As System.Data.DataRow) As String
        Try
            Dim dt As DataTable
            Dim SQL As String
            Dim ss As Decimal
            Dim tpct As Double
            Dim TempTableName As String
            TempTableName = Common.GetTempTableName("promoBracketed")
            SQL = CreateTempTable(TempTableName, DiscountList)
            If SQL <> "" Then Return SQL
            If TotalQuantity = 0 Then Return ""
            dt = Common.SQLWithResults(String.Format("select * from {0} order by subtotal/quantity desc", TempTableName), True)
            ss = 0
            For i As Integer = 0 To dt.Rows.Count - 1
                ss += dt(i)!subtotal / dt(i)!quantity
            Next


            tpct = 0
            ' Checks run from bracket 5 down and the first met wins, so the highest met threshold
            ' sets the percentage; a zero amount marks an unused bracket. Amounts 50 and 100 with
            ' percentages 5 and 10 and ss of 120 give 10.
            If r!bracketamount5 <> 0 And ss >= r!bracketamount5 Then tpct = r!bracketpct5 Else If r!bracketamount4 <> 0 And ss >= r!bracketamount4 Then tpct = r!bracketpct4 Else If r!bracketamount3 <> 0 And ss >= r!bracketamount3 Then tpct = r!bracketpct3 Else If r!bracketamount2 <> 0 And ss >= r!bracketamount2 Then tpct = r!bracketpct2 Else If r!bracketamount1 <> 0 And ss >= r!bracketamount1 Then tpct = r!bracketpct1
            For i As Integer = 0 To dt.Rows.Count - 1
                dt(i)!discounttype = "$"
                dt(i)!discount += dt(i)!subtotal / dt(i)!quantity * tpct / 100.0
            Next

            Common.DataTableToSQLTable(dt, TempTableName)
            Common.SQLImmediate($"alter table {TempTableName} alter column discount decimal(12,2)", True)
            SQL = $"update {TempTableName} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r!id}') 
        from {Common.PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {TempTableName} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{r!id},%'"
            ' If no bracket was met, PosTemp and subtotals are left untouched.
            If tpct <> 0 Then
                Common.SQLImmediate(SQL, True)
                CalcSubTotals("Bracketed")
            End If

            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo brackets" & vbNewLine & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Rows matching the bag list get a flat percentage, provided DiscountList is not empty.
    ''' </summary>
    Public Function CalcPromotionBag(r As System.Data.DataRow) As String
        Try
            Dim sql As String
            Dim bagdt As DataTable
            Dim TempTableName As String
            If DiscountList.Rows.Count = 0 Then Return ""
            sql = GetMatchListQuery(r, "itemsinbaglistid")
            If sql = "" Then
                Return ""
            End If
            bagdt = Common.SQLWithResults(sql, True)
            If bagdt.Rows.Count = 0 Then Return ""
            TempTableName = Common.GetTempTableName("promoBagDisc")
            sql = CreateTempTable(TempTableName, bagdt)
            If sql <> "" Then Return sql
            If TotalQuantity = 0 Then Return ""

            Dim dt As DataTable

            dt = Common.SQLWithResults(String.Format("select * from {0} order by subtotal/quantity desc", TempTableName), True)

            Dim tpct As Decimal
            For i As Integer = 0 To dt.Rows.Count - 1
                dt(i)!discounttype = "$"
                ' Adds one unit's worth of the percentage: subtotal 30, quantity 3,
                ' itemsinbagdiscount 10 adds 1.00.
                dt(i)!discount += dt(i)!subtotal / dt(i)!quantity * r!itemsinbagdiscount / 100.0
            Next
            ' tpct is read only by the SQL text for rows still marked '%'.
            tpct = r!itemsinbagdiscount
            Common.DataTableToSQLTable(dt, TempTableName)
            Common.SQLImmediate($"alter table {TempTableName} alter column discount decimal(12,2)", True)

            sql = $"update {TempTableName} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * {tpct} / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r!id}') 
            from {Common.PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {TempTableName} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{r!id},%'"
            Common.SQLImmediate(sql, True)
            CalcSubTotals("Bag")
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo bag" & vbNewLine & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Each DiscountList row that DoubleDipItem accepts gets the discount GetOnSalePrice reports
    ''' for it, as a percentage of unit price or as a dollar amount.
    ''' </summary>
    Public Function CalcPromotionDiscountTable(r As System.Data.DataRow) As String

        Try

            Dim sql As String
            Dim TempTableName As String
            TempTableName = Common.GetTempTableName("promoDiscountTable")
            sql = CreateTempTable(TempTableName, DiscountList)

            If sql <> "" Then Return sql
            If TotalQuantity = 0 Then Return ""

            Dim s, ss, adj As String
            Dim discdt, dt As DataTable
            Dim dr2 As DataRow()
            Dim pct, disc As Decimal

            dt = Common.SQLWithResults($"select * from {TempTableName}", True)

            For i As Integer = 0 To dt.Rows.Count - 1
                If DoubleDipItem(r, dt(i)) Then
                    dr2 = dt.Select($"id = {dt(i)!id}")
                    If dr2.Length > 0 Then
                        ' Rows sharing this id are copied out to feed GetOnSalePrice, whose result
                        ' is split on tab: the first part is the type marker and the last is the
                        ' amount, which Val turns into 0 when it is not numeric.
                        discdt = dr2.CopyToDataTable()
                        s = GetOnSalePrice(discdt, True)
                        ss = Split(s, vbTab).First
                        adj = Split(s, vbTab).Last
                        disc = Val(adj)
                        If ss = "%" Then
                            dt(i)!discount += dt(i)!subtotal / dt(i)!quantity * Val(adj) / 100.0
                            dt(i)!discountType = "$"
                        Else
                            ' A dollar discount shrinks by the markdown already given: saleprice
                            ' 20 and subtotal 15 give pct 25, so a discount of 4 becomes 4 - 0.25
                            ' * 4 = 3; a zero saleprice leaves it whole.
                            If dt(i)!saleprice <> 0 Then pct = (dt(i)!saleprice - dt(i)!subtotal) / dt(i)!saleprice * 100 Else pct = 0
                            If pct <> 0 Then
                                disc -= (pct / 100) * disc
                            End If
                            dt(i)!discount += disc
                            dt(i)!discountType = "$"
                        End If
                    End If
                End If
            Next

            Common.DataTableToSQLTable(dt, TempTableName)
            Common.SQLImmediate($"alter table {TempTableName} alter column discount decimal(12,2)", True)
            ' The b.discount<>0 condition keeps rows that gained no discount from being flagged or
            ' having the promotion id appended.
            sql = $"update {TempTableName} set discounttype='$', discount=subtotal/cast(quantity as decimal(18,2)) * discount / 100.0 where discounttype='%'
        update a set a.autodiscountapplied=1,a.discount=b.discount,a.discounttype=b.discounttype,a.Promotions=concat(a.Promotions,',','{r!id}') 
        from {Common.PosTemp} a,
            (select id,discounttype,sum(discount) as discount 
            from {TempTableName} group by id,discounttype) b 
            where a.id=b.id and not concat(a.Promotions,',') like '%,{r!id},%' and b.discount<>0 "
            Common.SQLImmediate(sql, True)
            CalcSubTotals("Disc Table")
            Return ""
        Catch ex As Exception
            Return "Error in Calc Promo discount tb" & vbNewLine & ex.Message
        End Try
    End Function

End Module
