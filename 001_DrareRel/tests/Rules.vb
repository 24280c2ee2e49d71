''' <summary>The rules, branches and error paths under the calls that Jobs makes.</summary>
<Collection("db")>
Public Class Rules
    Private ReadOnly T As String = Db.T

    <Fact> Sub EncodedSettingsFile()
        ' Both values are cleared first, so the assertion can only pass if they are read again
        ' from the encoded file.
        StoreNo = "" : Server = ""
        ' The whole settings text is encoded with mode 0, and CreateINIFromCentral still reads it.
        Db.Load(CStr(RENROZOEncrypt(0, Db.Ini)))
        Assert.Equal({"1", "01", Db.Server}, {StoreNo, CashRegisterNo, Server})
    End Sub

    <Fact> Sub SettingsByStoreAndRegister()
        Dim s = "s" & T, r = "r" & T
        ' A name that already has an ini row keeps that row's "all" value. The write with False
        ' changes what GetFromINI returns to "st" without touching ini.
        Db.Exec("insert into ini values('" & s & "','all','','General',1,0,'AO')")
        SetINI(s, "st", False)
        ' For a new name, vAlwaysByRegister 1 puts "rg" into ini.
        SetINI(r, "rg", False, vAlwaysByRegister:=1)
        ' The later write with True makes GetFromINI return "rg2", but ini still holds "rg".
        SetINI(r, "rg2", True)
        Assert.Equal({"st", "rg2", "all", "rg"}, {GetFromINI(s), GetFromINI(r), CStr(Db.One("select inivalue from ini where ininame='" & s & "'")), CStr(Db.One("select inivalue from ini where ininame='" & r & "'"))})
    End Sub

    <Fact> Sub SqlModes()
        ' The fourth argument names a read mode. Empty, unknown and misspelled names must all
        ' still run the query.
        For Each n In {"", "uncommitted", "nolock", "READ UNCOMMITTED", "lock", "COMMITTED", "REPEATABLE", "REPEATABLE READ", "SNAPSHOT", "SERIALIZABLE", "SERIALIZE", "SERIALIZED"}
            Assert.Equal(1, CInt(SQLWithResults("select 1", False, , n).Rows(0)(0)))
            Assert.Equal("", SQLImmediate("declare @a int", False, , n))
        Next
        ' True leaves the connection open after the query.
        SQLWithResults("select 1", True)
        Assert.Equal(ConnectionState.Open, mySQLConnection.State)
        ' The next call with the default closes it again.
        SQLImmediate("declare @a int")
        Assert.Equal(ConnectionState.Closed, mySQLConnection.State)
        ' The threaded path returns the same results and error text as the plain one.
        Assert.Equal(2, CInt(SQLWithResults("select 2", vThreaded:=True).Rows(0)(0)))
        Assert.Equal("", SQLImmediate("declare @a int", vThreaded:=True))
    End Sub

    <Fact> Sub SqlErrorsAreKept()
        ' A failing query returns Nothing, and its error text is kept in SQLRes. SQLImmediate
        ' returns the text directly.
        Assert.Null(SQLWithResults("select * from nosuch" & T))
        Assert.Contains("nosuch" & T, SQLRes)
        Assert.Contains("nosuch" & T, SQLImmediate("delete from nosuch" & T))
        Assert.Null(SQLWithResults("select * from nosuch" & T, vThreaded:=True))
        Assert.Contains("nosuch" & T, SQLImmediate("delete from nosuch" & T, vThreaded:=True))
        ' Each of the four failures, two plain and two threaded, writes a sqlerrors row holding
        ' both the query and the error text.
        Assert.Equal(4, CInt(Db.One("select count(*) from sqlerrors where query like '%nosuch" & T & "%' and errortext like '%nosuch" & T & "%'")))
    End Sub

    <Fact> Sub DelTempDropsTables()
        Db.Exec("create table ##g" & T & " (a int)" & vbCrLf & "create table vrptempdb.dbo.v" & T & " (a int)")
        ' DelTemp drops both a ## global temporary table and a table in vrptempdb. The selects
        ' that follow fail and return Nothing because the tables are gone.
        DelTemp("##g" & T)
        DelTemp("vrptempdb.dbo.v" & T)
        Assert.Null(SQLWithResults("select * from ##g" & T))
        Assert.Null(SQLWithResults("select * from vrptempdb.dbo.v" & T))
    End Sub

    <Fact> Sub ReceiptNoOnDate()
        SetGlobalSetup("ReceiptNoBase", "Date", "Receipts")
        Try
            ' In Date mode the first number for a new id is the day as yyMMdd times 10000 plus 1,
            ' so it ends in 0001.
            Assert.Equal(CLng(Now.ToString("yyMMdd")) * 10000 + 1, FindRecNo("d" & T))
        Finally
            ' Number mode is restored even on failure, so later tests get counting numbers.
            SetGlobalSetup("ReceiptNoBase", "Number", "Receipts")
        End Try
    End Sub

    <Fact> Sub HtmlTables()
        Dim h = GenerateHTMLTable(Jobs.Tbl(), False)
        ' False leaves out the full-width style. Numeric columns are right-aligned and other
        ' columns aren't.
        Assert.DoesNotContain("100%", h)
        Assert.Contains("<th style=""white-space: nowrap;"">a</th>", h)
        Assert.Contains("<td style=""max-width: 100px;min-width:40px;Text-Align:right"">1</td><td style=""max-width: 100px;min-width:40px"">x</td>", h)
        Dim w = GenerateHTMLWebSuiteTable(Jobs.Tbl(), "vh")
        ' "vh" adds both the vertical and the horizontal border classes.
        Assert.Contains("table-borderedv  table-borderedh"">", w)
        Assert.Contains("<th style=""text-align:right"">a</th><th>b~t</th>", w)
        Assert.Contains("<td style=""text-align:right"">1</td><td>x</td>", w)
    End Sub

    <Fact> Sub CsvFileWithoutCrLfInData()
        Dim dt As New DataTable, f = Path.Combine(Db.Dir, "d" & T)
        dt.Columns.Add("t", GetType(String)) : dt.Columns.Add("n", GetType(Decimal)) : dt.Columns.Add("d", GetType(Date))
        dt.Rows.Add("a" & vbCrLf & "b", 1.5D, #3/4/2026#) : dt.Rows.Add("c", 2D, #3/4/2026 13:05#)
        ' "D" strips CR and LF inside values, so "a" CrLf "b" is written as "ab".
        SetINI("ExportRemoveCrLF", "D", True)
        Try
            DT2CSV(dt, f)
        Finally
            ' The setting is cleared even on failure, so later exports keep line breaks.
            SetINI("ExportRemoveCrLF", "", True)
        End Try
        ' With no header argument the file has no header line. A date without time is written as
        ' the date alone, and a date with time as both.
        Assert.Equal("""ab"",1.5,03/04/2026" & vbCrLf & """c"",2,03/04/2026 13:05:00" & vbCrLf, File.ReadAllText(f & ".csv"))
    End Sub

    <Fact> Sub Email2FromSettings()
        Dim att = Path.Combine(Db.Dir, "a2.txt")
        File.WriteAllText(att, "two")
        Using s As New Smtp()
            ' SendEmail2 reads the server, port, SSL flag, sender and password from these
            ' settings. The password is stored encoded with mode 0.
            For Each kv In {"aosmtpserver=127.0.0.1", "aosmtpport=" & s.Port, "aosmtpssl=0", "aosmtpemail=shop@x.com", "aosmtppassword=" & CStr(RENROZOEncrypt(0, "pw"))}
                ' The split stops at the first =, so any = inside the value stays in it.
                SetINI(kv.Split("="c, 2)(0), kv.Split("="c, 2)(1), True)
            Next
            Assert.True(SendEmail2("Shop", "Html" & T, "<b>hi</b>", True, {"to2@x.com"}, vAttachedFile:={att}), EmailError)
            Dim m = s.Mail()
            For Each part In {"X-MailFrom: shop@x.com", "X-RcptTo: to2@x.com", "Subject: Html" & T, "text/html", "<b>hi</b>", "name=a2.txt"}
                Assert.Contains(part, m)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Nothing listens on a fresh free port, so both sends must fail.
    ''' </summary>
    <Fact> Sub EmailFailureIsLogged()
        Dim port = Db.FreePort()
        Assert.False(SendEmail("Shop", "s", "b", False, {"to@x.com"}, {""}, {""}, "", "f1" & T & "@x.com", "pw", "0", port, "127.0.0.1"))
        Assert.NotEqual("", EmailError)
        Assert.False(SendEmail2("Shop", "s", "b", False, {"to@x.com"}, vUser:="f2" & T & "@x.com", vPass:="pw", vSSL:="0", vPort:=port, vSMTP:="127.0.0.1"))
        ' Each failure logs a Failed Email row with the sender in oldvalue. The LIKE pattern f_
        ' matches both f1 and f2.
        Assert.Equal(2, CInt(Db.One("select count(*) from activitylog where action='Failed Email' and oldvalue like 'f_" & T & "@x.com'")))
    End Sub

    <Fact> Sub AverageCostFallsBack()
        Db.Exec("insert into backoffice values('b" & T & "',2.5,'RE','2026-02-01')" & vbCrLf & "insert into backoffice values('b" & T & "',9,'RE','2026-01-01')" & vbCrLf &
                "insert into backoffice values('b" & T & "',8,'PO','2026-03-01')" & vbCrLf & "insert into rpiv (upc,storeid,unitcost,lastupdate) values('c" & T & "','1',3.5,'2026-02-01')" & vbCrLf &
                "insert into rpiv (upc,storeid,unitcost,lastupdate) values('c" & T & "','1',7,'2026-01-01')")
        ' With no averagecost row, the RE row with the later date in backoffice wins, giving 2.5
        ' rather than 9, and the PO row's 8 is ignored. Next comes the latest rpiv cost, 3.5
        ' rather than 7. With neither, the cost is 0.
        Assert.Equal({2.5D, 3.5D, 0D}, {GetAverageCost("b" & T), GetAverageCost("c" & T), GetAverageCost("none")})
    End Sub

    <Fact> Sub CheckDigitOf12()
        ' For twelve digits the UPC-A digit is used: odd positions 14 × 3 plus even positions 16
        ' give 58, so the check digit is 2.
        Assert.Equal("036000291452", VerifyCheckDigit("036000291450"))
    End Sub

    <Fact> Sub TruncateLast()
        ' A string shorter than the cut comes back unchanged.
        Assert.Equal({"ab", "a"}, {TruncateLastCharacters("abcd", 2), TruncateLastCharacters("a", 2)})
    End Sub

    <Fact> Sub ImagesByColourAndUrl()
        Dim p = Db.Pics(), port = Db.FreePort()
        ' Colour images are looked up as product^colour.jpg in the picture folder.
        File.WriteAllText(p & "p" & T & "^red.jpg", "")
        Db.Exec("insert into urlimages values('u" & T & "','blue',0,'http://127.0.0.1:" & port & "/u.jpg')")
        Using l As New HttpListener()
            l.Prefixes.Add("http://127.0.0.1:" & port & "/")
            l.Start()
            ' The listener answers exactly one request, with three bytes.
            Dim serve = Task.Run(Sub()
                                     Dim c = l.GetContext()
                                     c.Response.OutputStream.Write({1, 2, 3}, 0, 3)
                                     c.Response.Close()
                                 End Sub)
            ' A urlimages row makes GetImageFileName download the image and save it in the picture
            ' folder as product^colour.jpg.
            Assert.Equal({p & "p" & T & "^red.jpg", p & "u" & T & "^blue.jpg"}, {GetImageFileName("p" & T, "red"), GetImageFileName("u" & T, "blue")})
        End Using
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(p & "u" & T & "^blue.jpg"))
        Dim w = Path.Combine(Db.Dir, "web pics") ' the file is named the Windows way, "web pics\w.jpg", on Linux
        File.WriteAllText(w & "\w" & T & ".jpg", "")
        ' The hex T is read back as an integer to give the webproducts id.
        Db.Exec("insert into webproducts values(" & CInt("&H" & T) & ",'w" & T & "')" & vbCrLf & "insert into webimages values(" & CInt("&H" & T) & ",'w" & T & ".jpg',0)")
        ' DisplayWebImage Y makes the lookup go through webproducts and webimages to a file in
        ' WebPicFolder.
        SetINI("WebPicFolder", w, True) : SetINI("DisplayWebImage", "Y", True)
        Try
            Assert.Equal(w & "\w" & T & ".jpg", GetImageFileName("w" & T, ""))
        Finally
            ' Cleared even on failure, so later lookups go back to the picture folder.
            SetINI("DisplayWebImage", "", True)
        End Try
    End Sub
End Class
