Option Compare Text

Imports DrareRel.Common

Partial Public Module Promotions

    ''' <summary>
    ''' Returns "" when the promotion row fails its checks, when nothing is run or when the run
    ''' succeeds; otherwise it returns error text. With a row, the promotion's id is also stamped
    ''' onto PosTemp.
    ''' </summary>
    Public Function ExecuteInjection(Optional r1 As DataRow = Nothing) As String
        Try
            If Not r1 Is Nothing Then
                If PromotionAdminInjection(r1) = False Then Return ""
            End If

            Dim result As String, Query As String = ""
            ' Once isBadInjection is set, every later call returns "" at once.
            If isBadInjection Then Return ""
            POSCalcInjection = GetFromINI("POSCalcInjection")
            If POSCalcInjection <> "" And injectionChecked Then
                ' Saves the current customer for this store and register in POSCustomer, which
                ' GetOnSalePrice reads back.
                If UsePromotionsAdmin = "Y" Then
                    result = "If Not exists(Select * from " & RENROZOTempDB & ".dbo.POSCustomer with (nolock) where storeid='" & StoreNo & "' and register='" & CashRegisterNo & "')"
                    result += vbCrLf & "insert into " & RENROZOTempDB & ".dbo.POSCustomer values('" & StoreNo & "','" & CashRegisterNo & "','" & Replace(PromoCustomerID, "'", "''") & "')"
                    result += vbCrLf & "else"
                    result += vbCrLf & "update " & RENROZOTempDB & ".dbo.POSCustomer set customerid='" & Replace(PromoCustomerID, "'", "''") & "' where storeid='" & StoreNo & "' and register='" & CashRegisterNo & "'"
                    SQLImmediate(result)
                End If

                ' POSCalcInjection is a comma list of ids. Positive ids run first, then negative
                ' ids whose name has no "Legacy", each group in id order.
                For Each r As DataRow In SQLWithResults("select query from injection with (nolock) where injectionid>0 and injectionid in(" & POSCalcInjection & ") order by injectionID").Rows
                    Query += vbCrLf & r("Query")
                Next

                For Each r As DataRow In SQLWithResults("select query from injection with (nolock) where injectionid<0 and injectionid in(" & POSCalcInjection & ") and not injectionname like '%Legacy%' order by injectionID").Rows
                    Query += vbCrLf & r("Query")
                Next

                ' "^storeno^" must be replaced before bare "storeno". With store 12, "^storeno^"
                ' becomes 12 and any other "storeno" becomes '12'.
                Query = Replace(Query, "`", "'")
                Query = Replace(Query, "postemp", PosTemp)
                Query = Replace(Query, "^storeno^", StoreNo)
                Query = Replace(Query, "storeno", "'" & StoreNo & "'")
                Query = Replace(Query, "^storeID^", StoreNo)
                Query = Replace(Query, "^Register^", CashRegisterNo)
                If Query = "" Then GoTo Skipinjection
                ' "subsubgroup" is replaced before "subgroup". The other order would turn it into
                ' "subsg".
                Query = Replace(Query, "serianno", "id")
                Query = Replace(Query, "maingroup", "mg")
                Query = Replace(Query, "subsubgroup", "ssg")
                Query = Replace(Query, "subgroup", "sg")
                Query = Replace(Query, "serianno", "id")
                ' With True, SQLImmediate returns error text, so any non-empty result ends the
                ' call.
                result = SQLImmediate(Query, True)
                If result <> "" Then Return "Injection Error"

                If result Like "*renrozo*" Or result Like "*" & GetFromINI("storename") & "*" Then Return result
                If result <> "" Then
                    isBadInjection = True
                    Return "Bad injection syntax, injection is ignored"
                End If
                WhyDisc("injected rule " & POSCalcInjection)
                If Not r1 Is Nothing Then
                    ' A comma is appended before matching, so the last id in the list also
                    ' matches. ",3,7" becomes ",3,7," and matches '%,7,%', so rerunning adds
                    ' nothing.
                    Query = $"update {PosTemp} set promotions=concat(promotions,',{r1("id")}') where not concat(promotions,',') like '%,{r1("id")},%'"
                    SQLImmediate(Query, True)
                End If
            End If
Skipinjection:
            Return ""
        Catch ex As Exception
            ' Errors come back as message text rather than being thrown.
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' True when the promotion with this id is active now for this store, customer and cashier.
    ''' </summary>
    Public Function PromotionAdminInjection(r As DataRow) As Boolean
        ' Times are compared as HHMM strings; 9:05 becomes "0905", and the zero padding keeps
        ' string order equal to time order. Equal start and end times mean all day. The weekday
        ' matches on the first three letters of its name.
        Dim Q As String = $"select * from promotions with (nolock) where id={r("id")}
And isactive=1 and
Convert(Date, getdate()) between startdate And enddate
And ((concat(right(concat('0',datepart(hour,getdate())),2),right(concat('0',datepart(minute,getdate())),2))
                        between
        concat(Right(concat('0',datepart(hour,starttimeofday)),2),right(concat('0',datepart(minute,starttimeofday)),2))
                        And
                        concat(Right(concat('0',datepart(hour,endtimeofday)),2),right(concat('0',datepart(minute,endtimeofday)),2))) or (starttimeofday=endtimeofday))

And (Weekdays='' or weekdays like ('%' + left(dateName(dw,getdate()),3) + '%'))
And (Stores='' or Stores like ('%{StoreNo}%'))"
        ' Without a customer, only promotions that need no customer qualify.
        If PromoCustomerID = "" Then
            Q += vbCrLf & "and customerrequired=0"
        Else
            ' A customer with no rpcust row makes dtCust(0) throw, and ExecuteInjection's Catch
            ' returns that message.
            Dim dtCust As DataTable = SQLWithResults($"select * from rpcust with (nolock) where customerid='{Replace(PromoCustomerID, "'", "''")}'", True)
            If dtCust(0)("member") <> "Y" Then Q += vbCrLf & "and membersonly<>1"
            ' A 1/1/1900 birthday rules out promotions with either birth flag.
            If dtCust(0)("birthday") = "1/1/1900" Then
                Q += vbCrLf & "and birthmonth<>1 and birthday<>1"
            Else
                Dim BirthDate As Date = dtCust(0)("birthday")
                ' Birthday promotions pass only on the exact day and month, and birth-month
                ' promotions only in that month.
                Q += vbCrLf & $"and not (birthday=1 and ({BirthDate:MM}<>datepart(month,getdate()) or {BirthDate:dd}<>datepart(day,getdate())))"
                Q += vbCrLf & $"and not (birthmonth=1 and {BirthDate:MM}<>datepart(month,getdate()))"
            End If
            ' An empty class is matched as "(empty)" inside the comma-wrapped custtypes list.
            If dtCust(0)("custclass") = "" Then dtCust(0)("custclass") = "(empty)"
            Q += vbCrLf & $"and  (custtypes='' or custtypes like '%,{Replace(dtCust(0)("custclass"), "'", "''")},%')"
        End If

        ' Promotions that ask the cashier pass only when their id is in
        ' CashierActivatedPromotions.
        If CashierActivatedPromotions = "" Then
            Q += vbCrLf + "and askcashier=0"
        Else
            Q += vbCrLf + $"and id not in (select id from promotions with (nolock) where askcashier=1 and id not in ({CashierActivatedPromotions}))"
        End If
        Dim dt = SQLWithResults(Q, True)
        If dt.Rows.Count > 0 Then Return True Else Return False
    End Function
End Module
