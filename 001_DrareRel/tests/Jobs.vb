''' <summary>One test per task of DrareRel.Common, called as a program calls it.</summary>
<Collection("db")>
Public Class Jobs
    ''' <summary>
    ''' Db.T is the tick count in hex; appending it to every key, table and name keeps this run's
    ''' rows apart from rows that earlier runs left in the shared database.
    ''' </summary>
    Private ReadOnly T As String = Db.T

    <Fact> Sub Settings()
        Dim k = "k" & T
        ' The first write, with the extra "a, b" argument, sets the value to "a".
        SetINI(k, "a", False, "a, b")
        ' A second write with False leaves the value that is read back at "a".
        SetINI(k, "b", False)
        Assert.Equal("a", GetFromINI(k))
        ' Only the write with True replaces the value that GetFromINI returns.
        SetINI(k, "b", True)
        ' The server value comes from the settings file that Db loaded, so GetFromINI answers both
        ' for keys in the file and for keys written through SetINI.
        Assert.Equal({Db.Server, "b"}, {GetFromINI("server"), GetFromINI(k)})
        ' After the three writes the test expects exactly two inivalues rows for the key.
        Assert.Equal(2, CInt(Db.One("select count(*) from inivalues where ininame='" & k & "'")))
    End Sub

    <Fact> Sub Sql()
        Dim tb = "q" & T
        ' A line holding only go splits the text into batches, so the create runs before the
        ' insert that names the new table. An empty return means no error.
        Assert.Equal("", SQLImmediate("create table " & tb & " (a int)" & vbCrLf & "go" & vbCrLf & "insert into " & tb & " values(1)" & vbCrLf))
        ' SQLWithResults takes batches too and returns the rows of the final select, here 1 then
        ' 2.
        Dim dt = SQLWithResults("insert into " & tb & " values(2)" & vbCrLf & "go" & vbCrLf & "select a from " & tb & " order by a")
        Assert.Equal({1, 2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

    <Fact> Sub GlobalSetup()
        SetGlobalSetup("g" & T, "1", "Tests")
        SetGlobalSetup("g" & T, "2", "Tests")
        ' A second SetGlobalSetup overwrites the first value, and a name never set reads as an
        ' empty string.
        Assert.Equal({"2", ""}, {GetGlobalSetup("g" & T), GetGlobalSetup("none" & T)})
        Assert.Equal(1, CInt(Db.One("select count(*) from globalsetup where setupname='g" & T & "'")))
    End Sub

    <Fact> Sub Numbers()
        ' Number mode makes FindRecNo count up; ReceiptNoOnDate covers Date mode.
        SetGlobalSetup("ReceiptNoBase", "Number", "Receipts")
        ' Each counter is called twice, and the second value must be larger, so every call
        ' advances it.
        For Each f In New Func(Of Long)() {Function() FindRecNo("1"), Function() GetNextRecNo("1"), Function() GetNextSKU("demo")}
            Dim a = f()
            Assert.True(a > 0 AndAlso f() > a)
        Next
        ' An id not seen before starts at 1.
        Assert.Equal(1, FindRecNo("s" & T))
    End Sub

    Friend Shared Function Tbl() As DataTable
        Tbl = New DataTable
        ' The column named b~t shows how headers are cut: both CSV exports write only the part
        ' before ~, while the tab export and the web HTML table keep the whole name.
        Tbl.Columns.Add("a", GetType(Integer)) : Tbl.Columns.Add("b~t", GetType(String))
        Tbl.Rows.Add(1, "x") : Tbl.Rows.Add(2, "y")
    End Function

    <Fact> Sub Exports()
        Dim dt = Tbl(), f = Path.Combine(Db.Dir, "e" & T)
        ' The path gets .csv appended. Numbers are written bare and strings in quotes.
        DT2CSV(dt, f, True)
        Assert.Equal("a,b" & vbCrLf & "1,""x""" & vbCrLf & "2,""y""" & vbCrLf, File.ReadAllText(f & ".csv"))
        ' Each file export logs an activitylog row with action Export and the full file name in
        ' oldvalue.
        Assert.Equal(1, CInt(Db.One("select count(*) from activitylog where action='Export' and oldvalue='" & f & ".csv'")))
        Dim bad = Path.Combine(Db.Dir, "no" & T, "e")
        ' Exporting into a folder that doesn't exist raises nothing to the caller. The error text,
        ' which names the folder, goes into that row's notes instead.
        DT2CSV(dt, bad, True)
        Assert.Contains("no" & T, CStr(Db.One("select notes from activitylog where action='Export' and oldvalue='" & bad & ".csv'")))
        ' The overload without a path returns the text, and there the header names are quoted as
        ' well.
        Assert.Equal("""a"",""b""" & vbCrLf & "1,""x""" & vbCrLf & "2,""y""" & vbCrLf, DT2CSV(dt, True))
        ' DT2Tab quotes nothing and keeps full column names.
        Assert.Equal("a" & vbTab & "b~t" & vbCrLf & "1" & vbTab & "x" & vbCrLf & "2" & vbTab & "y" & vbCrLf, DT2Tab(dt, True))
    End Sub

    <Fact> Sub Encrypt()
        Dim e = CStr(RENROZOEncrypt(0, "pw=1;"))
        Assert.NotEqual("pw=1;", e)
        ' Mode 0 encodes and mode 1 decodes. Decoding text that was never encoded gives it back
        ' unchanged. SetMid("abcdef", 2, 3, "X") replaces the three characters from position 2,
        ' "bcd", with "X", giving "aXef".
        Assert.Equal({"pw=1;", "plain", "aXef"}, {CStr(RENROZOEncrypt(1, e)), CStr(RENROZOEncrypt(1, "plain")), SetMid("abcdef", 2, 3, "X")})
    End Sub

    <Fact> Sub Email()
        Dim att = Path.Combine(Db.Dir, "att.txt")
        File.WriteAllText(att, "attached")
        Using s As New Smtp()
            ' To, cc and bcc are arrays, and {""} stands for none. EmailError is the message xunit
            ' shows if the send fails.
            Assert.True(SendEmail("Shop", "Subj" & T, "Body text", False, {"to@x.com"}, {"cc@x.com"}, {""}, att, "from@x.com", "pw", "0", s.Port, "127.0.0.1"), EmailError)
            Dim m = s.Mail()
            ' The envelope recipients include the cc address, and the attachment arrives
            ' base64-encoded under its file name.
            For Each part In {"X-MailFrom: from@x.com", "X-RcptTo: to@x.com, cc@x.com", "From: ""Shop"" <from@x.com>", "To: to@x.com", "Cc: cc@x.com",
                              "Subject: Subj" & T, "Body text", "name=att.txt", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("attached"))}
                Assert.Contains(part, m)
            Next
        End Using
        Dim a = " to @x.com"
        Assert.True(IsEmailAddress(a) AndAlso a = "to@x.com" AndAlso Not IsEmailAddress("no"))
    End Sub

    <Fact> Sub Rights()
        ' rpusers maps each user to a group, and security rows grant or deny a function per group.
        ' The apostrophe is doubled to fit the SQL literal.
        Db.Exec("insert into rpusers values('a" & T & "','m" & T & "')" & vbCrLf & "insert into rpusers values('b" & T & "','n" & T & "')" & vbCrLf &
                "insert into security values('f" & T & "','m" & T & "','Allowed','')" & vbCrLf & "insert into security values('f" & T & "','n" & T & "','No','')" & vbCrLf &
                "insert into security values('ShowCost','m" & T & "','Allowed','')" & vbCrLf & "insert into security values('it''s" & T & "','m" & T & "','Allowed','')")
        ' User c has no rpusers row and is refused. IsShowCost follows the ShowCost row of the
        ' user's group. A function name containing an apostrophe must still be found.
        Assert.Equal({True, False, False, True, False, True}, {IsSecurityOK("f" & T, "a" & T), IsSecurityOK("f" & T, "b" & T), IsSecurityOK("f" & T, "c" & T), IsShowCost("a" & T), IsShowCost("b" & T), IsSecurityOK("it's" & T, "a" & T)})
    End Sub

    <Fact> Sub Activity()
        Dim n = CLng(GetNextSerialNo("1"))
        RecordActivity("Act" & T, "it's", "new", "Tests", 1, "a note")
        Dim r = SQLWithResults("select oldvalue, notes, serialno from activitylog where action='Act" & T & "'").Rows(0)
        ' The apostrophe in oldvalue is stored as a backtick. The logged serial number is n.
        Assert.Equal({"it`s", "a note", CStr(n)}, {CStr(r(0)), CStr(r(1)), CStr(r(2))})
        ' After the record, the next GetNextSerialNo call returns n + 1.
        Assert.Equal(n + 1, CLng(GetNextSerialNo("1")))
    End Sub

    <Fact> Sub Products()
        Db.Exec("insert into averagecost values('a" & T & "',1.5)")
        Dim p = Db.Pics()
        File.WriteAllText(p & "p" & T & ".png", "")
        ' The wrong last digit is replaced by the EAN-13 check digit. Weights 1,3,1,… over the
        ' first twelve digits sum to 89, and 90 − 89 gives 1. With no colour, GetImageFileName
        ' finds the .png in the picture folder.
        Assert.Equal({"4006381333931", p & "p" & T & ".png"}, {VerifyCheckDigit("4006381333930"), GetImageFileName("p" & T, "")})
        ' An averagecost row gives the cost directly.
        Assert.Equal(1.5D, GetAverageCost("a" & T))
    End Sub

    <Fact> Sub TempTables()
        Dim tb = GetTempTableName("pt")
        ' The name is built from the prefix, the store number 1 and the register 01 taken from the
        ' settings file.
        Assert.Equal("vrptempdb.dbo.pt_1_01", tb)
        Dim dt As New DataTable
        For Each c In {GetType(Integer), GetType(Long), GetType(Decimal), GetType(Double), GetType(Boolean), GetType(Date), GetType(String)}
            dt.Columns.Add(c.Name, c)
        Next
        dt.Rows.Add(1, 2L, 1.25D, 0.5, True, #12/15/2026 1:05:00 PM#, "x")
        ' An all-DBNull row checks that nulls of every listed type come back as DBNull.
        dt.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
        For Each d In {dt, Tbl()}
            ' Writing Tbl under the same name must give back only Tbl's columns, so an existing
            ' table of that name is replaced, not appended to.
            DataTableToSQLTable(d, tb)
            Dim back = SQLWithResults("select * from " & tb)
            Assert.Equal(Db.Cols(d), Db.Cols(back))
            Assert.Equal(d.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray), back.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray))
        Next
    End Sub
End Class
