Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports CsvHelper
Imports System.Net
Imports System.Net.Mail
Imports System.Threading

''' <summary>
''' Shared helpers that run SQL on one module-wide SqlConnection, read settings from a decoded ini
''' text and from database setting tables, export DataTables as CSV, tab or HTML text, send mail and
''' locate product images. CreateINIFromCentral must run first: it loads iniLine and fills StoreNo,
''' CashRegisterNo and the connection string Cnn, and most other helpers build their queries from
''' those globals. Queries go through SQLWithResults, which returns a table, or SQLImmediate, which
''' returns error text. Both split scripts on go lines, retry once after repairing a temp-table
''' collation conflict, and log other failures to sqlerrors. The last error text is left in the
''' shared SQLRes field, which callers read right after each call.
''' </summary>
Public Module Common
    ''' <summary>
    ''' Replaced after every successful SQLWithResults call with a new adapter built on that call's
    ''' command, so it refers to the most recent successful query.
    ''' </summary>
    Public BoundAdapter As SqlDataAdapter

    ''' <summary>
    ''' Reads or writes a variable in the current user's environment scope. Under Option Compare
    ''' Text, "get" or "SET" also match, and any other vGetOrSet does nothing and returns "". A Set
    ''' returns "". An exception from either call is reported as the fixed text RENROZO Error!
    ''' instead of being thrown.
    ''' </summary>
    Public Function RenrozoEnvironment(vGetOrSet As String, vElement As String, Optional vValue As String = "") As String
        Dim xResult As String = ""
        'vGetOrSet="Get" or "Set"
        Try
            If vGetOrSet = "Get" Then xResult = Environment.GetEnvironmentVariable(vElement, EnvironmentVariableTarget.User)
            If vGetOrSet = "Set" Then Environment.SetEnvironmentVariable(vElement, vValue, EnvironmentVariableTarget.User)
        Catch ex As Exception
            xResult = "RENROZO Error!"
        End Try
        Return xResult
    End Function

    Public CommandLineArgs As String() = Environment.GetCommandLineArgs()
    Public SavedRow As DataRow

    ''' <summary>
    ''' The one connection shared by SQLWithResults, SQLImmediate and DataTableToSQLTable. Each of
    ''' them opens it only when it is Closed, so a new connection string takes effect only after the
    ''' connection has been closed.
    ''' </summary>
    Public mySQLConnection As New SqlClient.SqlConnection

    Public RCSThread As Thread
    Public RMEThread As Thread
    Public SigThread As Thread

    Public ReqID As Long
    ''' <summary>
    ''' Error text of the latest query. SQLWithResults and SQLImmediate clear it when they start and
    ''' fill it with the exception message on failure, so read it right after the call, before
    ''' another query overwrites it.
    ''' </summary>
    Public SQLRes As String
    Public DeviceType As String
    Public ApprovedReqID As Long
    Public KillPass As String

    Public ProcessPressed As Boolean
    Public skipdate As Date

    Public linkid As String

    Public DisplayAReceiptRecNo As Double
    Public DisplayAReceiptStoreId As String
    Public iniConnectionTimeout As Integer = 15
    Public SkipTerminalServerChecking As Boolean = False
    Public SecurityRes As Boolean = False
    Public TenderName As String = ""
    Public DateFormat As String = ""
    ''' <summary>
    ''' Overwritten by RENROZOEncrypt in mode 1 with the code of the last character of a
    ''' Chr(8)-format text; it sets the block length of the final reversal step.
    ''' </summary>
    Public Seed As Long = 0
    ''' <summary>
    ''' Whole ini text after decoding, set by CreateINIFromCentral; GetFromINI searches it for
    ''' key=value lines.
    ''' </summary>
    Public iniLine As String = ""
    Public ODBCDataBase As String = ""
    Public ODBCPassword As String = ""
    Public ODBCUserID As String = ""
    Public StoreNo As String = ""
    Public CashRegisterNo As String = ""
    ''' <summary>
    ''' Default connection string built by CreateINIFromCentral; used whenever a query is called
    ''' without vCnn.
    ''' </summary>
    Public Cnn As String = ""
    Public Server As String = ""
    Public mylang As String = ""
    Public UserCode As String = ""

    ''' <summary>
    ''' Only the nine listed keys are read from iniLine. Any other name is looked up through the
    ''' database function dbo.getini with the current StoreNo and CashRegisterNo, so it needs Cnn
    ''' set and a working connection. Option Compare Text makes the key test case-insensitive, which
    ''' is why CreateINIFromCentral can ask for ODBCDatabase. Any exception, including a failed
    ''' query that returns no table, gives "".
    ''' </summary>
    Public Function GetFromINI(vName As String) As String
        Dim xValue As String
        Try
            If vName Is Nothing Then Return ""
            If vName = "" Then Return ""
            If vName = "DSN" _
                Or vName = "odbcdatabase" _
                Or vName = "odbcpassword" _
                Or vName = "odbcuserid" _
                Or vName = "server" _
                Or vName = "serverversion" _
                Or vName = "storeno" _
                Or vName = "cashregisterno" _
                Or vName = "ConnectionTimeOut" Then
                ' The key is searched together with the line break before it, so a key must follow
                ' a CrLf; a key on the very first line of iniLine is not found and yields "".
                ' Example: in "X"+CrLf+"server=db1"+CrLf, InStr returns 2 and xStart becomes 4,
                ' the first letter of the key.
                Dim xStart As Integer = InStr(iniLine, vbCrLf & vName & "=", vbTextCompare)
                If xStart <> 0 Then
                    xStart += 2
                    ' Continuing the example, the next CrLf is at 14. A key on the last line has
                    ' no CrLf after it, so the end is set just past the text.
                    Dim xEnd As Integer = InStr(xStart, iniLine, vbCrLf, vbTextCompare)
                    If xEnd = 0 Then xEnd = Len(iniLine) + 1
                    ' The value starts after the key and its equals sign: start 4+6+1 = 11 and
                    ' length 14-4-6-1 = 3 give db1, which is then trimmed.
                    xValue = Trim(Mid(iniLine, xStart + Len(vName) + 1, xEnd - xStart - Len(vName) - 1))
                Else
                    xValue = ""
                End If
                ' A literal Null in the file is treated as an empty value.
                If xValue = "Null" Then xValue = ""
                If IsDBNull(xValue) Then xValue = ""
                If xValue Is Nothing Then xValue = ""
            Else
                xValue = SQLWithResults("select dbo.getini('" & vName & "','" & StoreNo & "','" & CashRegisterNo & "')", True).Rows(0)(0)
            End If
            Return xValue
        Catch x As Exception
            Return ""
        End Try
    End Function

    Public Sub RecordSqlError(Q As String, vErrorText As String)
        Dim xq As String = String.Format("insert into SQLErrors(StoreID, Register, ExeName, UserCode, LastUpdate, Query, ErrorNumber, ErrorText)" & vbCrLf & " values('{0}','{1}','websuiteDLL','sys',getdate(),'{2}',0,'{3}')StoreID,Register,ExeName,Usercode,LastUpdate,Query,ErrorNumber,ErrorText,", StoreNo, CashRegisterNo, Q.Replace("'", "`"), vErrorText.Replace("'", "`"))
    End Sub

    ''' <summary>
    ''' Produces the next receipt number for a store. When the global setup ReceiptNoBase is Date
    ''' and the date-based function returns a row, that number is used. Otherwise, or when it
    ''' returns no rows, the GetRecNo procedure is run. Any exception yields 0, so 0 means no number
    ''' was obtained.
    ''' </summary>
    Public Function FindRecNo(vStoreID As String) As Long
        Dim q, xReg As String
        Try
            If GetGlobalSetup("ReceiptNoBase") = "Date" Then
                q = "select dbo.GetRecNoDateBase('" & vStoreID & "','" & CashRegisterNo & "')"
                Dim xDT As DataTable = SQLWithResults(q, vThreaded:=False)
                If SQLRes <> "" Then RecordSqlError(q, SQLRes)
                ' When SQLWithResults fails it returns Nothing, so this test throws and the
                ' function returns 0 instead of falling through to GetRecNo.
                If xDT.Rows.Count > 0 Then Return CLng(xDT.Rows(0)(0))
            End If
            ' The real register number is passed only when RegUniqueReceiptNo is Y; otherwise
            ' every register passes the same key !!.
            If GetFromINI("RegUniqueReceiptNo") <> "Y" Then
                xReg = "!!"
            Else
                xReg = CashRegisterNo
            End If
            ' The script declares an output variable, runs GetRecNo into it and selects it, so the
            ' number comes back as the single cell of the result table.
            q = "DECLARE @Return_Value Int, @RecNo bigint" & vbCrLf
            q &= "EXEC  GetRecNo" & vbCrLf
            q &= "        @Store = '" & vStoreID & "'," & vbCrLf
            q &= "        @Register = '" & xReg & "'," & vbCrLf
            q &= "        @RecNo =@RecNo output" & vbCrLf
            q &= "        Select @RecNo"
            Return CLng(SQLWithResults(q, vThreaded:=False).Rows(0)(0))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets the next SKU from the GetNextSKU procedure for vUser. The one-cell result is converted
    ''' through the module's own Val, so a non-numeric result becomes 0, and any exception also
    ''' returns 0.
    ''' </summary>
    Public Function GetNextSKU(vUser As String) As Long
        Try
            Dim xRes As String = ""
            Dim xq As String = "DECLARE @return_value bigint," & vbCrLf & "        @SKU bigint" & vbCrLf & "SELECT  @SKU = @SKU" & vbCrLf &
            "EXEC    @return_value = [dbo].[GetNextSKU]" & vbCrLf &
            "        @UserCode = N'" & vUser & "'," & vbCrLf &
            "        @SKU = @SKU OUTPUT" & vbCrLf &
            "SELECT  @SKU as N'@SKU'"
            xRes = Val(SQLWithResults(xq, True).Rows(0)(0))
            Dim xCount As Integer = SQLWithResults("select top 1 upc from rpiv (nolock) where upc='" & xRes & "'", True, 500000, "nolock").Rows.Count
            Return xRes
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public ExportWithHeaders As Boolean = True

    ''' <summary>
    ''' Runs a query on the shared connection and returns its rows. The text may be a script with go
    ''' separator lines: every batch but the last runs through SQLImmediate, and only the last batch
    ''' fills the returned table. If the connection cannot be opened or a failure gets logged, the
    ''' result is Nothing and SQLRes holds the message, so callers must check before touching Rows.
    ''' vCnn replaces Cnn only when the shared connection is closed.
    ''' </summary>
    Public Function SQLWithResults(x As String, Optional ByVal keepAlive As Boolean = False, Optional vTimeOut As Integer = 500000, Optional IsolationLevel As String = "", Optional ByVal vCnn As String = "", Optional ByVal vThreaded As Boolean = False, Optional vParameters As SqlParameter() = Nothing) As DataTable
        Dim dt As DataTable = Nothing

        x = Trim(x)
        ' A script that starts with a go line loses that line.
        If RENROZOLeft(x, 4) = "go" & vbCrLf Then x = Mid(x, 5, Len(x) - 3)

        ' Each run of two spaces before GO becomes one space before a lower-case go. The binary
        ' compare keeps the loop from matching its own lower-case result; a text compare would
        ' match "  go" again and never end.
        While InStr(x, "  GO", vbBinaryCompare) > 0
            x = x.Replace("  GO", " go")
        End While
        x = x.Replace(vbCrLf & " GO", vbCrLf & "go")

        ' Trailing CrLf pairs, and a final GO or go preceded by whitespace, are removed two
        ' characters at a time.
        While (RENROZORight(" " & x, 3).Trim() = "GO" Or RENROZORight(x, 2) = vbCrLf)
            x = TruncateLastCharacters(x, 2)
        End While

        ' String.Split is ordinal, so only a lower-case go alone on its line separates batches.
        ' Example: "create table ##t(a int)"+CrLf+"go"+CrLf+"select * from ##t" gives two parts;
        ' the create runs immediately and the select fills the table.
        Dim Arr() As String = x.Split({vbCrLf & "go" & vbCrLf}, StringSplitOptions.None)
        If Arr.Count > 1 Then
            For u As Integer = 0 To Arr.Count - 2
                If Arr(u) <> "" Then
                    x = Arr(u)
                    ' Earlier batches run with leaveOpen so the connection stays open for the rest
                    ' of the script. SQLRes is cleared below, so after the call it reflects only
                    ' the last batch.
                    SQLImmediate(x, True, vTimeOut)
                End If
            Next
            x = Arr.Last()
        End If

        Dim xCnn As String
        Dim sqlCommand As SqlCommand
        dt = New DataTable
        SQLRes = ""
        If vCnn <> "" Then xCnn = vCnn Else xCnn = Cnn

        Try
            ' The connection string is changed only while the connection is closed, because it
            ' cannot be set on an open connection. When an earlier call left the connection open,
            ' vCnn is ignored.
            If mySQLConnection.State = ConnectionState.Closed Then mySQLConnection.ConnectionString = xCnn : mySQLConnection.Open()
        Catch ex As Exception
            SQLRes = "Error openning connection"
            Return Nothing
        End Try

        ' Names are matched case-insensitively and turned into a SET TRANSACTION ISOLATION LEVEL
        ' prefix placed in front of the query text in the same batch; an unknown name gives no
        ' prefix.
        If IsolationLevel <> "" Then
            Select Case IsolationLevel
                Case "uncommitted", "nolock", "READ UNCOMMITTED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED "
                Case "lock", "COMMITTED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED "
                Case "REPEATABLE", "REPEATABLE READ" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL REPEATABLE READ "
                Case "SNAPSHOT" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL SNAPSHOT "
                Case "SERIALIZABLE", "SERIALIZE", "SERIALIZED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL SERIALIZABLE "
                Case Else : IsolationLevel = ""
            End Select
        End If

        Dim SQLAdapter As SqlDataAdapter
        Dim xcounter As Integer
        sqlCommand = New SqlCommand(IsolationLevel & x, mySQLConnection)
        sqlCommand.CommandTimeout = 120
        SQLAdapter = New SqlDataAdapter(sqlCommand)
        sqlCommand.CommandType = CommandType.Text
        If vParameters IsNot Nothing Then sqlCommand.Parameters.AddRange(vParameters)
        ' The default 500000 marks "no timeout given" and becomes 100000 seconds. Any other value
        ' replaces the 120 set above, including 0, which SqlCommand treats as no limit.
        If vTimeOut <> 500000 Then sqlCommand.CommandTimeout = vTimeOut Else sqlCommand.CommandTimeout = 100000
        xcounter = 0
        ' xcounter controls the retries. Success or a logged failure sets it to 9 to leave the
        ' loop. The collation repair sets it to 2 so the query runs once more, and because the
        ' repair is tried only while xcounter is 0, a second failure is logged instead.
        While xcounter < 9
            Try
                If Not vThreaded Then
                    SQLAdapter.Fill(dt)
                Else
                    ' In threaded mode the fill runs on a task while this thread polls every 100
                    ' ms. After 60 seconds the command is cancelled and the code waits for the
                    ' task to end, so when the command timeout is longer, the cancel rather than
                    ' the timeout limits the wait.
                    Dim SdaTask = Task.Factory.StartNew(Sub()
                                                            Try
                                                                SQLAdapter.Fill(dt)
                                                            Catch ex As Exception
                                                                SQLRes = ex.Message
                                                                Throw
                                                            End Try
                                                        End Sub)
                    Dim sw As System.Diagnostics.Stopwatch = New Stopwatch
                    sw.Start()
                    While Not SdaTask.IsCompleted And sw.ElapsedMilliseconds < 60000
                        Thread.Sleep(100)
                    End While
                    sw.Stop()
                    If Not SdaTask.IsCompleted Then sqlCommand.Cancel() : SpinWait.SpinUntil(Function() SdaTask.IsCompleted)
                    ' A fault inside the task is rethrown here with the message the task stored in
                    ' SQLRes, so the Catch below handles both modes the same way.
                    If SdaTask.IsFaulted Then Throw New Exception(SQLRes)
                End If
                BoundAdapter = New SqlDataAdapter(sqlCommand)

                SQLWithResults = dt
                sqlCommand.Dispose()
                SQLAdapter.Dispose()
                ' With keepAlive the connection stays open, and the next call reuses it and
                ' ignores its own vCnn.
                If Not keepAlive Then mySQLConnection.Close()
                xcounter = 9
            Catch ex As Exception

                ' A collation conflict in a query that names a ## global temporary table gets one
                ' repair attempt. The table name is cut from the first ## up to and including the
                ' first space, ], ) or comma, so "select * from ##t1 where" yields "##t1 " with
                ' its trailing space. That table's varchar columns are re-collated before the
                ' retry.
                If InStr(ex.Message, "collation conflict", vbTextCompare) > 0 And InStr(x, "##", vbTextCompare) > 0 And xcounter = 0 Then
                    xcounter = 2
                    If InStr(x, "##", vbTextCompare) > 0 Then
                        Dim xTable As String = Mid(x, InStr(x, "##", vbTextCompare))
                        If InStr(xTable, " ", vbTextCompare) > 0 Then xTable = RENROZOLeft(xTable, InStr(xTable, " ", vbTextCompare))
                        If InStr(xTable, "]", vbTextCompare) > 0 Then xTable = RENROZOLeft(xTable, InStr(xTable, "]", vbTextCompare))
                        If InStr(xTable, ")", vbTextCompare) > 0 Then xTable = RENROZOLeft(xTable, InStr(xTable, ")", vbTextCompare))
                        If InStr(xTable, ",", vbTextCompare) > 0 Then xTable = RENROZOLeft(xTable, InStr(xTable, ",", vbTextCompare))
                        ChangeTempDBTableCollation(xTable)
                    End If
                Else
                    xcounter = 9
                    SQLRes = ex.Message
                    ' Any other failure is written to sqlerrors on the same command, with single
                    ' quotes turned into backquotes. If that insert also fails, the function
                    ' returns Nothing at once.
                    Dim xq2 As String = "insert into sqlerrors (storeid,register,exename,usercode,lastupdate,query,errornumber,errortext) " & "values('" + StoreNo + "','" + CashRegisterNo + "','Websuite','" + UserCode + "',getdate(),'" + x.Replace("'", "`") +
                     "',0,'" + ex.Message.Replace("'", "`") + "')"
                    sqlCommand.CommandText = xq2

                    sqlCommand.CommandTimeout = vTimeOut
                    Try
                        sqlCommand.ExecuteNonQuery()
                    Catch ex2 As Exception
                        Return Nothing
                    End Try
                End If
            End Try
        End While
        sqlCommand.Dispose()
    End Function

    ''' <summary>
    ''' Runs a statement or a go-separated script without returning rows; it returns "" on success
    ''' or an error message. Each batch gets its own command on the shared connection. A failing
    ''' batch is logged to sqlerrors and the next batch still runs, so the returned text comes from
    ''' the last failure. The connection is closed after the last batch unless leaveOpen is True.
    ''' </summary>
    Public Function SQLImmediate(x As String, Optional leaveOpen As Boolean = False, Optional vTimeOut As Integer = 500000, Optional IsolationLevel As String = "", Optional ByVal vCnn As String = "", Optional vThreaded As Boolean = False) As String
        Dim xRes As String = ""
        While InStr(x, "  GO", vbBinaryCompare) > 0
            x = x.Replace("  GO", " go")
        End While
        x = x.Replace(vbCrLf & " GO", vbCrLf & "go")

        ' Trailing line breaks are removed first, then one final GO. In the other order a GO
        ' followed by a CrLf would not be at the end and would stay.
        While (RENROZORight(x, 2) = vbCrLf)
            x = TruncateLastCharacters(x, 2)
        End While

        If RENROZORight(" " & x, 3).Trim() = "GO" Then x = TruncateLastCharacters(x, 2)

        Dim Arr() As String = x.Split({vbCrLf & "go" & vbCrLf}, StringSplitOptions.None)
        For i As Integer = 0 To Arr.Count - 1
            If Arr(i) <> "" Then
                x = Arr(i)
                Dim sqlCommand As New SqlCommand
                Dim xCnn As String
                If vCnn <> "" Then xCnn = vCnn Else xCnn = Cnn
                If IsolationLevel <> "" Then
                    Select Case IsolationLevel
                        Case "uncommitted", "nolock", "READ UNCOMMITTED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED "
                        Case "lock", "COMMITTED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED "
                        Case "REPEATABLE", "REPEATABLE READ" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL REPEATABLE READ "
                        Case "SNAPSHOT" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL SNAPSHOT "
                        Case "SERIALIZABLE", "SERIALIZE", "SERIALIZED" : IsolationLevel = "SET TRANSACTION ISOLATION LEVEL SERIALIZABLE "
                        Case Else : IsolationLevel = ""
                    End Select
                End If

                ' SQLRes is cleared for each batch, so after a script it shows only the last
                ' batch, while the return value keeps the last failure.
                SQLRes = ""
                Try
                    ' If the connection cannot be opened, a non-empty message is returned at once
                    ' and no later batch runs.
                    If mySQLConnection.State = ConnectionState.Closed Then mySQLConnection.ConnectionString = xCnn : mySQLConnection.Open()
                Catch ex As Exception
                    SQLImmediate = ex.Message
                    xRes = ex.Message
                    SQLRes = xRes
                    Dim xq1 As String = "insert into sqlerrors (storeid,register,exename,usercode,lastupdate,query,errornumber,errortext) " & "values('" + StoreNo + "','" + CashRegisterNo + "','Websuite','" + UserCode + "',getdate(),'" + x.Replace("'", "`") +
                     "',0,'" + ex.Message.Replace("'", "`") + "')"
                    sqlCommand.CommandText = xq1
                    If vTimeOut = 0 Then sqlCommand.CommandTimeout = 500000 Else sqlCommand.CommandTimeout = vTimeOut
                    Try
                        sqlCommand.ExecuteNonQuery()
                    Catch ex2 As Exception
                        sqlCommand.Dispose()
                        Return ex2.Message
                    End Try
                    Return xRes
                End Try

                Dim xcounter As Integer = 0
                While xcounter < 9
                    Try
                        sqlCommand.Connection = mySQLConnection
                        sqlCommand.CommandText = IsolationLevel & x
                        ' A vTimeOut of 0 or less keeps the command's default timeout. The default
                        ' 500000 is used as given, whereas SQLWithResults turns it into 100000.
                        If vTimeOut > 0 Then sqlCommand.CommandTimeout = vTimeOut
                        If Not vThreaded Then
                            sqlCommand.ExecuteNonQuery()
                        Else
                            ' Uses the same 100 ms polling and 60-second cancel as SQLWithResults;
                            ' the task stores its message in xRes so it can be rethrown below.
                            Dim SdaTask = Task.Factory.StartNew(Sub()
                                                                    Try
                                                                        sqlCommand.ExecuteNonQuery()
                                                                    Catch ex As Exception
                                                                        xRes = ex.Message
                                                                        SQLRes = xRes
                                                                        Throw
                                                                    End Try
                                                                End Sub)
                            Dim sw As System.Diagnostics.Stopwatch = New Stopwatch
                            sw.Start()
                            While Not SdaTask.IsCompleted And sw.ElapsedMilliseconds < 60000
                                Thread.Sleep(100)
                            End While
                            sw.Stop()
                            If Not SdaTask.IsCompleted Then sqlCommand.Cancel() : SpinWait.SpinUntil(Function() SdaTask.IsCompleted)
                            If SdaTask.IsFaulted Then Throw New Exception(xRes)
                        End If
                        SQLImmediate = ""
                        xcounter = 9
                    Catch ex As Exception
                        ' The same single collation repair as SQLWithResults, with the table name
                        ' cut from the first ## through the first space, ], ) or comma.
                        If InStr(ex.Message, "collation conflict", vbTextCompare) > 0 And InStr(x, "##", vbTextCompare) > 0 And xcounter = 0 Then
                            xcounter = 2
                            Dim xTable As String = Mid(x, InStr(x, "##", vbTextCompare))
                            If InStr(xTable, " ", vbTextCompare) > 0 Then xTable = Left(xTable, InStr(xTable, " ", vbTextCompare))
                            If InStr(xTable, "]", vbTextCompare) > 0 Then xTable = Left(xTable, InStr(xTable, "]", vbTextCompare))
                            If InStr(xTable, ")", vbTextCompare) > 0 Then xTable = Left(xTable, InStr(xTable, ")", vbTextCompare))
                            If InStr(xTable, ",", vbTextCompare) > 0 Then xTable = Left(xTable, InStr(xTable, ",", vbTextCompare))
                            ChangeTempDBTableCollation(xTable)
                        Else
                            xcounter = 9
                            SQLImmediate = ex.Message
                            xRes = ex.Message
                            SQLRes = xRes
                            Dim xq1 As String = "insert into sqlerrors (storeid,register,exename,usercode,lastupdate,query,errornumber,errortext) "
                            xq1 &= vbCrLf & String.Format("values('{0}','{1}','Websuite','", StoreNo, CashRegisterNo) + UserCode + "',getdate(),'" + x.Replace("'", "`") +
                     "',0,'" + ex.Message.Replace("'", "`") + "')"
                            sqlCommand.CommandText = xq1
                            sqlCommand.CommandTimeout = vTimeOut
                            Try
                                sqlCommand.ExecuteNonQuery()
                            Catch ex2 As Exception
                                sqlCommand.Dispose()
                                Return xRes
                            End Try
                        End If
                    End Try
                End While
                ' Only the last batch may close the connection, so all batches of the script run
                ' on the same open connection.
                If i + 1 = Arr.Count Then
                    If Not leaveOpen Then
                        Try
                            mySQLConnection.Close()
                        Catch ex As Exception

                        End Try
                    End If
                End If
                sqlCommand.Dispose()
            End If
        Next
        Return xRes
    End Function

    ''' <summary>
    ''' Gives the varchar columns of a temporary table the collation of the program's database, and
    ''' does nothing when that collation already equals tempdb's. Otherwise the table's varchar
    ''' columns are read from tempdb's catalog and one ALTER COLUMN per column is run as its own
    ''' batch. Other string types are left as they are.
    ''' </summary>
    Public Sub ChangeTempDBTableCollation(vTable As String)
        Dim defCol As String = SQLWithResults("select collation_name from sys.databases where name='" & ODBCDataBase & "'", True).Rows(0)(0)
        Dim tempdbCol As String = SQLWithResults("select collation_name from sys.databases where name='tempdb'", True).Rows(0)(0)
        If defCol = tempdbCol Then Exit Sub
        ' use tempdb switches the shared connection's database, and that connection stays open
        ' because every call here passes keepAlive or leaveOpen. The use statements added below
        ' switch it back to ODBCDataBase so that later queries do not run in tempdb.
        Dim xq As String = "use tempdb"
        xq &= vbCrLf & "SELECT c.name as ColName, t.name as ColType,c.max_length"
        xq &= vbCrLf & "FROM sys.columns AS c"
        xq &= vbCrLf & "JOIN sys.types AS t ON c.user_type_id=t.user_type_id"
        xq &= vbCrLf & "where OBJECT_NAME(c.OBJECT_ID)='" & vTable & "' and t.name='varchar'"
        Dim dtR As DataTable = SQLWithResults(xq, True)
        xq = ""
        For Each R As DataRow In dtR.Rows
            ' max_length is -1 for varchar(max), so any value not above 0 becomes max; a
            ' max_length of 50 gives varchar(50).
            Dim xLen As String = If(R("max_length") > 0, R("max_length"), "max")
            xq += vbCrLf & "ALTER TABLE " & vTable & " ALTER COLUMN " & R("colname") & " varchar(" & xLen & ") COLLATE " & defCol
            xq &= vbCrLf & "go"
        Next
        If xq <> "" Then
            xq &= vbCrLf & "use " & ODBCDataBase
            xq &= vbCrLf + "go"
            SQLImmediate(xq, True)
        Else
            SQLImmediate("use " & ODBCDataBase, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes a DataTable to a CSV file through CsvHelper, then logs the export with
    ''' RecordActivity, passing the error message if writing failed; no exception leaves the sub.
    ''' The ExportRemoveCrLF setting controls line-break removal: a value containing H strips CrLf
    ''' from headers, and one containing D strips it from data.
    ''' </summary>
    Public Sub DT2CSV(ByRef dt As DataTable, fileName As String, Optional withHeaders As Boolean = False)
        Try
            Dim errormsg As String = ""
            Dim fixnumeric As Boolean = True
            Dim RemoveCrLf As String = GetFromINI("ExportRemoveCrLF")
            ' .csv is appended only when the name contains no .csv anywhere, ignoring case, so
            ' "Sales.CSV" is kept and "Sales" becomes "Sales.csv".
            If InStr(fileName, ".csv", vbTextCompare) = 0 Then fileName = fileName & ".csv"
            fixnumeric = True
            Try
                Using writer = File.CreateText(fileName)
                    Using csv = New CsvWriter(writer)

                        If withHeaders Then
                            For Each column As DataColumn In dt.Columns
                                Dim xC As String = column.ColumnName
                                If InStr(xC, "~") > 0 Then
                                    ' A header is cut before its first ~, so "Price~2" is written
                                    ' as "Price". A name that starts with ~ stays whole, because
                                    ' RENROZOLeft treats a length of 0 as the full string.
                                    xC = RENROZOLeft(xC, InStr(xC, "~") - 1)
                                End If
                                If InStr(RemoveCrLf, "H", vbTextCompare) > 0 Then
                                    xC = xC.Replace(vbCrLf, "")
                                End If
                                csv.WriteField(xC)
                            Next
                            csv.NextRecord()
                        End If

                        Dim isText As Boolean = False
                        For Each row As DataRow In dt.Rows
                            For i As Integer = 0 To dt.Columns.Count - 1

                                ' The type name is compared case-insensitively under Option
                                ' Compare Text. System.String, System.Char and System.TimeSpan
                                ' columns therefore set isText, which is passed to WriteField as
                                ' its quoting flag.
                                If fixnumeric Then
                                    Select Case dt.Columns(i).DataType.ToString
                                        Case "system.string", "system.char", "system.timespan"
                                            isText = True
                                        Case Else
                                            isText = False
                                    End Select
                                End If

                                Dim xValue
                                ' DBNull cells are written as empty fields.
                                If IsDBNull(row(i)) Then
                                    xValue = ""
                                Else
                                    xValue = row(i)
                                End If
                                If InStr(RemoveCrLf, "D", vbTextCompare) > 0 Then
                                    csv.WriteField(CStr(xValue).Replace(vbCrLf, ""), isText)
                                Else
                                    csv.WriteField(xValue, isText)
                                End If
                            Next
                            csv.NextRecord()
                        Next

                    End Using
                End Using
            Catch ex As Exception
                errormsg = ex.Message
            End Try
            RecordActivity("Export", fileName, fileName, "Websuite", 0, errormsg)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds CSV text in memory. fixnumeric is never N here, so header names are always quoted,
    ''' string-typed columns are quoted and all other columns are written bare. Each line is built
    ''' with a trailing comma that Mid then cuts off. A table with no columns makes that length
    ''' negative; the exception is caught and "" is returned.
    ''' </summary>
    Public Function DT2CSV(ByRef dt As DataTable, Optional withHeaders As Boolean = False) As String
        'Call with dt as DataTable, withHeaders as boolean default to false
        'Return the CSV as string response with data embedded, lines separated by <Crlf>
        Try
            Dim xRes As String = ""
            Dim xReply As String = ""
            Dim fixnumeric As String = ""
            If withHeaders Then
                For Each column As DataColumn In dt.Columns
                    Dim xC As String = column.ColumnName
                    If InStr(xC, "~") <> 0 Then xC = RENROZOLeft(xC, InStr(xC, "~") - 1)
                    If fixnumeric = "N" Then
                        xRes &= xC & ","
                    Else
                        xRes &= """" & xC & ""","
                    End If
                Next
                xRes = Mid(xRes, 1, xRes.Length - 1)
                xReply &= xRes
                xRes = ""
                xReply &= vbCrLf
            End If
            For Each Row As DataRow In dt.Rows
                For Each col As DataColumn In dt.Columns
                    ' DataType.Name is String, which equals "string" under Option Compare Text, so
                    ' this test separates text columns from the rest.
                    If col.DataType.Name <> "string" Or fixnumeric = "N" Then
                        xRes += Row(col.ColumnName) & ","
                    Else
                        xRes += """" & Row(col.ColumnName) & ""","
                    End If
                Next
                xRes = Mid(xRes, 1, xRes.Length - 1) & vbCrLf
                xReply &= xRes
                xRes = ""
            Next
            Return xReply
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same layout as the string DT2CSV, but with tab separators and no quoting or ~ trimming of
    ''' headers. The trailing tab of each line is removed, and any exception gives "".
    ''' </summary>
    Public Function DT2Tab(ByRef dt As DataTable, Optional withHeaders As Boolean = False) As String
        'Call with dt as DataTable, withHeaders as boolean default to false
        Try
            Dim xRes As String = ""
            Dim xReply As String = ""
            If withHeaders Then
                For Each column As DataColumn In dt.Columns
                    xRes &= column.ColumnName & vbTab
                Next
                xRes = Mid(xRes, 1, xRes.Length - 1) & vbCrLf
                xReply &= xRes
                xRes = ""
            End If
            For Each Row As DataRow In dt.Rows
                For Each col As DataColumn In dt.Columns
                    xRes += Row(col.ColumnName) & vbTab
                Next
                xRes = Mid(xRes, 1, xRes.Length - 1) & vbCrLf
                xReply &= xRes
                xRes = ""
            Next
            Return xReply
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Mode 0 encodes text into the Chr(1) digit format. Mode 1 decodes either that format or a
    ''' Chr(8) format, and returns any text that starts with neither marker unchanged, which lets
    ''' callers pass plain values through it. An exception returns the current contents of xString.
    ''' </summary>
    Public Function RENROZOEncrypt(vMode As Integer, xString As String)  'Mode 0 Encrypt, Mode 1 decrypt
        Dim i As Long
        Dim xVal As Integer
        Dim xStr, xString2 As String
        Try
            If xString Is Nothing Then xString = ""
            xString2 = xString
            If vMode = 0 Then
                ' The key xVal is the last two digits of a random number, raised by 50 when below
                ' 10, so it lies between 10 and 99 and fits the two digits stored after the
                ' marker.
                xVal = Right(CInt(Rnd() * 12345), 2)
                If xVal < 10 Then xVal += 50
                xStr = xString : xString = ""
                For i = 1 To Len(xStr) Step 1
                    ' Each character becomes three digits holding its code plus xVal: with xVal
                    ' 23, A (65) gives 088.
                    xString &= Right("00" & xVal + Asc(Mid(xStr, i, 1)), 3)
                Next
                xString = New String(xString.Reverse().ToArray())
                ' The digit string is reversed and prefixed with Chr(1) and the two key digits, so
                ' A with key 23 is stored as Chr(1)+"23"+"880".
                xString = Chr(1) & xVal & xString
                xString2 = xString
            End If
            If vMode = 1 Then
                If Left(xString2, 1) = Chr(1) Then
                    'Version 1 decryption
                    xStr = xString
                    ' Decoding reads the key from positions 2 and 3, reverses the rest and
                    ' subtracts the key from each three-digit group: "880" reversed is "088", and
                    ' 88-23 = 65 gives A.
                    xVal = Mid(xStr, 2, 2)
                    xStr = Mid(xStr, 4)
                    xStr = StrReverse(xStr)
                    xString = ""
                    For i = 1 To Len(xStr) Step 3
                        xString &= ChrW(Mid(xStr, i, 3) - xVal)
                    Next
                    Return xString
                End If

                If Left(xString2, 1) <> Chr(8) Then Return xString
                ' In the Chr(8) format, the code of the last character is the block length, kept
                ' in the shared Seed field.
                Seed = Asc(Right(xString2, 1))
                ' When the character before it is ÿ, each piece between ÿ separators holds a
                ' position followed by a letter. A D puts a double quote at that position and any
                ' other letter a single quote. The text is then cut at the first ÿ and the Seed
                ' character appended again, so the steps below see the same layout.
                If Mid(xString2, Len(xString2) - 1, 1) = "ÿ" Then
                    Dim aXstring() As String = xString2.Split("ÿ"c)
                    For i = 1 To UBound(aXstring) - 1
                        xString2 = SetMid(xString2, Left(aXstring(i), Len(aXstring(i)) - 1), 1, If(Right(aXstring(i), 1) = "D", """", "'"))
                    Next
                    xString2 = Left(xString2, InStr(xString2, "ÿ", vbTextCompare) - 1) & ChrW(Seed)
                End If
                ' The leading marker and the trailing Seed character are dropped. Each character
                ' is then shifted down by the last digit of its position: the 13th character loses
                ' 3 and the 10th loses 0.
                xString2 = Mid(xString2, 2, Len(xString2) - 2)
                For i = 1 To xString2.Length() Step 1
                    xString2 = SetMid(xString2, i, 1, ChrW(Asc(Mid(xString2, i, 1)) - Right(i, 1)))
                Next
                ' Finally, each block of Seed characters is reversed in place; with Seed 3,
                ' "cbafed" becomes "abcdef".
                For i = 1 To xString2.Length() Step Seed
                    xString2 = SetMid(xString2, i, Seed, StrReverse(Mid(xString2, i, Seed)))
                Next
            End If
            Return xString2
        Catch ex As Exception
            Return xString
        End Try
    End Function

    ''' <summary>
    ''' Replaces vLen characters starting at the 1-based position vStart with vNewMid, which may be
    ''' longer or shorter: SetMid("abcdef", 2, 3, "XY") gives "aXYef".
    ''' </summary>
    Public Function SetMid(vX As String, vStart As Integer, vLen As Integer, vNewMid As String) As String
        Return Left(vX, vStart - 1) & vNewMid & Mid(vX, vStart + vLen)
    End Function

    ''' <summary>
    ''' Loads the settings that nearly every other member needs, so it must run before them. The ini
    ''' file is read whole, using the default path whenever the given one is empty or missing. It is
    ''' decoded through RENROZOEncrypt, where a plain file passes unchanged, and kept in iniLine;
    ''' the connection fields and Cnn are then filled from it. After that, the macro tables are
    ''' created if they are missing.
    ''' </summary>
    Public Sub CreateINIFromCentral(Optional filename As String = "c:\pos\renrozo.ini")
        ' Sets TLS 1.2 for secure connections made through ServicePointManager anywhere in this
        ' process.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        If filename = "" Then filename = "c:\pos\renrozo.ini"
        If Not File.Exists(filename) Then filename = "c:\pos\renrozo.ini"
        Dim sr As New System.IO.StreamReader(filename)
        iniLine = sr.ReadToEnd()
        sr.Close()
        iniLine = RENROZOEncrypt(1, iniLine)
        ODBCDataBase = GetFromINI("ODBCDatabase")
        ODBCPassword = GetFromINI("odbcPassword")
        ODBCUserID = GetFromINI("odbcUserID")
        StoreNo = GetFromINI("StoreNo")
        CashRegisterNo = GetFromINI("CashRegisterNo")
        Server = GetFromINI("server")
        ' A missing or non-numeric ConnectionTimeOut yields 0 from Val and is replaced by 500; the
        ' value is stored but not added to Cnn.
        iniConnectionTimeout = Val(GetFromINI("ConnectionTimeOut"))
        If iniConnectionTimeout = 0 Then iniConnectionTimeout = 500

        Dim xCnn As New System.Data.SqlClient.SqlConnection
        Cnn = "data source=" & Server & ";initial catalog=" & ODBCDataBase & ";user id='" & ODBCUserID & "';pwd='" & ODBCPassword & "';Application Name='Websuite';"
        Cnn &= "MultipleActiveResultSets=True;"
        xCnn.ConnectionString = Cnn

        RENROZOEmailPW = RENROZOEmailPW & "4"
        Try
            ' Only MacroHeader is checked, and both macro tables are created in one batch, so they
            ' are expected to exist together. A failed query makes Rows throw, and the Catch
            ' ignores it.
            If SQLWithResults("select * from sysobjects where name='MacroHeader'").Rows.Count = 0 Then
                SQLImmediate("CREATE TABLE [dbo].[MacroHeader](" & vbCrLf &
                  "[MacroID] integer identity(1,1)," & vbCrLf &
                    "MacroName varchar(max)," & vbCrLf &
                 "Pending int," & vbCrLf &
                 "[Program] [varchar](50) not null," & vbCrLf &
                 "[FormName] [varchar](50) not null," & vbCrLf &
                 "[RunButtonName] [varchar](50) Not NULL," & vbCrLf &
                 "[DGV] [varchar](20) NULL," & vbCrLf &
                 "[LastExecuted] [datetime] NULL," & vbCrLf &
                 "[Email] [varchar](max) NULL," & vbCrLf &
                 "[FileName] [varchar](max) NULL," & vbCrLf &
                  "LeaveOpen int not NULL," & vbCrLf &
                  "WeekDay int not NULL," & vbCrLf &
                  "MonthDay int not NULL," & vbCrLf &
                  "TimeOfDay DateTime" & vbCrLf &
              ") ON [PRIMARY]" & vbCrLf &
              "CREATE TABLE [dbo].[MacroDetails](" & vbCrLf &
                "[MacroID] int not NULL," & vbCrLf &
                "[ControlName] [varchar](50) NULL," & vbCrLf &
                "[ControlType] [varchar](50) NULL," & vbCrLf &
                "[ControlValue] [varchar](max) NULL," & vbCrLf &
                "[ComboIndexValue] [int] NULL," & vbCrLf &
                "[ControlDate] DateTime NULL," & vbCrLf &
                "[ControlDateAddDays] [int] NULL," & vbCrLf &
                "[isChecked] [int] NULL" & vbCrLf &
                ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]", True)
            End If
        Catch ex As Exception

        End Try
        If Not SkipTerminalServerChecking Then
            Try
                xCnn.Open()
            Catch ex As Exception

            End Try
            xCnn.Dispose()
            ' DateFormat and linkid are set only when the check is not skipped; with
            ' SkipTerminalServerChecking they keep their earlier values.
            DateFormat = GetGlobalSetup("DateFormat")
            linkid = StoreNo & "/" & CashRegisterNo
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates a setting at the level its flags select: ini holds global values,
    ''' inistore per-store values and iniregister per-register values, chosen by the row's
    ''' iniByStore and iniByRegister columns. A missing row at the selected level is created with
    ''' vINIValue. An existing value that differs is replaced only when vOverride is True. Some
    ''' failed SQLImmediate steps end the sub early, and exceptions are swallowed.
    ''' </summary>
    Public Sub SetINI(vININame As String, vINIValue As String, vOverride As Boolean, Optional vValuesList As String = "", Optional vDescription As String = "", Optional viniArea As String = "General", Optional vAlwaysByRegister As Integer = 0)
        Try
            Dim dt As DataTable = SQLWithResults("select * from ini with (nolock) where ininame='" & vININame & "'", True)
            If dt.Rows.Count = 0 Then
                ' A new setting is inserted with its name cut to 50 characters and a default
                ' description of "Setup Of " plus the name. Both level flags are 1 when
                ' vAlwaysByRegister is 1 and 0 otherwise, and the last column gets the fixed value
                ' AO.
                If SQLImmediate("insert into ini values('" & Trim(Left(vININame, 50)) & "','" & vINIValue & "','" & If(vDescription = "", "Setup Of " & vININame, vDescription.Replace("'", "`")) & "','" & viniArea & "'," & If(vAlwaysByRegister = 1, "1,1", "0,0") & ",'AO')", True) <> "" Then Exit Sub
                If vValuesList <> "" Then
                    ' vValuesList is a comma list of allowed values; each trimmed entry is added
                    ' to inivalues unless it is already there.
                    Dim xArr() As String = vValuesList.Split(",")
                    For i As Long = 0 To UBound(xArr, 1)
                        xArr(i) = Trim(xArr(i))
                        If SQLWithResults("select * from inivalues with (nolock) where ininame='" & vININame & "' and inivalue='" & xArr(i) & "'", True).Rows.Count = 0 Then
                            SQLImmediate("insert into inivalues values('" & Trim(Left(vININame, 50)) & "','" & xArr(i) & "')", True)
                        End If
                    Next
                End If
                ' With vAlwaysByRegister, the new value is also stored for this store and for this
                ' register.
                If vAlwaysByRegister = 1 Then
                    If SQLImmediate("insert into inistore values('" & StoreNo & "','" & Trim(Left(vININame, 50)) & "','" & vINIValue & "')", True) <> "" Then Exit Sub
                    If SQLImmediate("insert into iniRegister values('" & StoreNo & "','" & CashRegisterNo & "','" & Trim(Left(vININame, 50)) & "','" & vINIValue & "')", True) <> "" Then Exit Sub
                End If
            Else
                ' For an existing setting, vAlwaysByRegister first raises both flags and reloads
                ' the row. It then gives this store a row holding the current global value if the
                ' store has none.
                If vAlwaysByRegister = 1 Then
                    If dt.Rows(0)("iniByStore") <> 1 Or dt.Rows(0)("iniByRegister") <> 1 Then
                        If SQLImmediate("update ini set inibystore=1,inibyregister=1 where ininame='" & vININame & "'", True) <> "" Then Exit Sub
                        dt = SQLWithResults("select * from ini with (nolock) where ininame='" & vININame & "'", True)
                    End If
                    SQLImmediate("if not exists(select * from inistore with (nolock) where iniStore='" & StoreNo & "' and ininame='" & vININame & "') insert into inistore values('" & StoreNo & "','" & vININame & "','" & dt.Rows(0)("iniValue") & "')", True)
                End If
                ' The store flag is tested first, so a row with iniByStore 0 is handled globally
                ' even when iniByRegister is 1. Example: with vOverride False, a global value of 5
                ' and vINIValue 7, the value stays 5.
                If dt.Rows(0)("iniByStore") = 0 Then
                    If dt.Rows(0)("iniValue") <> vINIValue And vOverride Then
                        If SQLImmediate("update ini set inivalue='" & vINIValue & "' where ininame='" & vININame & "'", True) <> "" Then Exit Sub
                    End If

                ElseIf dt.Rows(0)("iniByRegister") = 0 Then
                    dt = SQLWithResults("select * from inistore with (nolock) where ininame='" & vININame & "' and inistore='" & StoreNo & "'", True)
                    If dt.Rows.Count = 0 Then
                        SQLImmediate("insert into inistore values('" & StoreNo & "','" & vININame & "','" & vINIValue & "')", True)
                    ElseIf dt.Rows(0)("iniValue") <> vINIValue And vOverride Then
                        SQLImmediate("update inistore set inivalue='" & vINIValue & "' where inistore='" & StoreNo & "' and ininame='" & vININame & "'", True)
                    End If
                Else
                    dt = SQLWithResults("select * from iniRegister with (nolock) where ininame='" & vININame & "' and inistore='" & StoreNo & "'  and iniregister='" & CashRegisterNo & "'", True)
                    If dt.Rows.Count = 0 Then
                        SQLImmediate("insert into iniregister values('" & StoreNo & "','" & CashRegisterNo & "','" & vININame & "','" & vINIValue & "')", True)
                    ElseIf dt.Rows(0)("iniValue") <> vINIValue And vOverride Then
                        SQLImmediate("update iniregister set inivalue='" & vINIValue & "' where ininame='" & vININame & "' and inistore='" & StoreNo & "'  and iniregister='" & CashRegisterNo & "'", True)
                    End If
                End If
            End If
            dt.Dispose()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the named table from tempdb and from vrptempdb, wherever it exists, and ignores
    ''' errors. The name is tested as given for tempdb, and without its vrptempdb.dbo. prefix for
    ''' vrptempdb, so vrptempdb.dbo.Sales_01_2 is looked up as Sales_01_2 in vrptempdb's sysobjects.
    ''' </summary>
    Public Sub DelTemp(vTB As String)
        Try
            Dim xq As String
            xq = "if OBJECT_ID('tempdb.dbo." & vTB & "','U') is not null drop table " & vTB
            xq &= vbCrLf & "if exists(select * from vrptempdb.dbo.sysobjects where name='" & vTB.Replace("vrptempdb.dbo.", "") & "') drop table " & vTB
            If SQLImmediate(xq, True) <> "" Then
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public PosTemp As String = ""
    Public RENROZOTempDB As String = "vrptempdb"

    Public Function GetTempTableName(vName As String) As String
        ' Builds a per-store, per-register table name in the RENROZOTempDB database: "Sales" with
        ' store 01 and register 2 becomes vrptempdb.dbo.Sales_01_2, so each register gets its own
        ' work table.
        Return RENROZOTempDB & ".dbo." & vName & "_" & StoreNo & "_" & CashRegisterNo
    End Function

    ''' <summary>
    ''' Recreates vTable with one nullable column per DataTable column and copies every row with a
    ''' parameterized insert on the shared connection, which is left open. .NET types map to int,
    ''' bigint, decimal(18,4), float, bit or datetime, and every other type maps to nvarchar(max).
    ''' If CREATE TABLE fails, nothing is copied. An exception while copying stops the copy and
    ''' leaves its message in SQLRes.
    ''' </summary>
    Public Sub DataTableToSQLTable(ByRef dt As DataTable, vTable As String)
        Try
            DelTemp(vTable)
            Dim xCols As String = ""
            Dim xNames As String = ""
            Dim xParams As String = ""
            For i As Integer = 0 To dt.Columns.Count - 1
                Dim xType As String
                Select Case Type.GetTypeCode(dt.Columns(i).DataType)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte : xType = "int"
                    Case TypeCode.Int64 : xType = "bigint"
                    Case TypeCode.Decimal : xType = "decimal(18,4)"
                    Case TypeCode.Double, TypeCode.Single : xType = "float"
                    Case TypeCode.Boolean : xType = "bit"
                    Case TypeCode.DateTime : xType = "datetime"
                    Case Else : xType = "nvarchar(max)"
                End Select
                ' A ] inside a column name is doubled so the bracketed name stays valid: a]b
                ' becomes [a]]b].
                Dim xName As String = "[" & dt.Columns(i).ColumnName.Replace("]", "]]") & "]"
                xCols &= If(i = 0, "", ",") & xName & " " & xType & " NULL"
                xNames &= If(i = 0, "", ",") & xName
                xParams &= If(i = 0, "", ",") & "@p" & i
            Next
            If SQLImmediate("CREATE TABLE " & vTable & " (" & xCols & ")", True) <> "" Then Exit Sub
            If mySQLConnection.State = ConnectionState.Closed Then mySQLConnection.ConnectionString = Cnn : mySQLConnection.Open()
            For Each R As DataRow In dt.Rows
                Using sqlCommand As New SqlCommand("INSERT INTO " & vTable & " (" & xNames & ") VALUES (" & xParams & ")", mySQLConnection)
                    For i As Integer = 0 To dt.Columns.Count - 1
                        Dim xValue As Object = R(i)
                        ' Values of Object-typed columns are sent as their ToString text to match
                        ' their nvarchar(max) column; DBNull passes through unchanged and stores
                        ' NULL.
                        If Not IsDBNull(xValue) AndAlso Type.GetTypeCode(dt.Columns(i).DataType) = TypeCode.Object Then xValue = xValue.ToString()
                        sqlCommand.Parameters.AddWithValue("@p" & i, xValue)
                    Next
                    sqlCommand.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SQLRes = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first VLen characters. A length of 0, or one longer than the text, returns the
    ''' whole string rather than an empty one. A negative length makes Mid throw, which returns "".
    ''' </summary>
    Public Function RENROZOLeft(vString As String, VLen As Integer) As String
        Try
            If VLen = 0 Then Return vString
            If VLen > Len(vString) Then Return vString
            Dim xResult As String = ""
            If vString = "" Then Return vString
            If Len(vString) <= VLen Then
                xResult = vString
            Else
                xResult = Mid(vString, 1, VLen)
            End If
            Return xResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the last VLen characters, or the whole string when it is no longer than VLen:
    ''' RENROZORight("abcdef", 2) gives "ef". A length of 0 gives "".
    ''' </summary>
    Public Function RENROZORight(vString As String, VLen As Integer) As String
        Try
            Dim xResult As String = ""
            If Len(vString) <= VLen Then
                xResult = vString
            Else
                xResult = Mid(vString, Len(vString) - VLen + 1)
            End If
            Return xResult
        Catch ex As Exception
            Return vString
        End Try
    End Function

    ''' <summary>
    ''' Reads one value from globalsetup. A missing row, a DBNull value or a failed query all give
    ''' "".
    ''' </summary>
    Public Function GetGlobalSetup(vSetupName As String) As String
        Try
            Dim dt As DataTable
            dt = SQLWithResults("select setupvalue from globalsetup with (nolock) where setupname='" & vSetupName & "'", True)
            If dt.Rows.Count = 0 Then Return ""
            Return dt.Rows(0)(0)
        Catch x As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Updates the named row if it exists and inserts it otherwise, in one batch; errors are
    ''' ignored.
    ''' </summary>
    Public Sub SetGlobalSetup(vSetupName As String, vSetupValue As String, vSetupArea As String)
        Try
            Dim xq As String
            xq = "if exists(select * from globalsetup with (nolock) where setupname='" & vSetupName & "') update globalsetup set setupvalue='" & vSetupValue & "',setuparea='" & vSetupArea & "' where setupname='" & vSetupName & "'"
            xq &= vbCrLf & "Else"
            xq &= vbCrLf & "insert into globalsetup values('" & vSetupName & "','" & vSetupValue & "','" & vSetupArea & "')"
            If SQLImmediate(xq, True) <> "" Then

            End If
        Catch ex As Exception

        End Try
    End Sub

    Public PicDir As String = ""
    ''' <summary>
    ''' Resolves the picture folder and stores it in PicDir. An empty picturedir setting is created
    ''' with the default folder. A path that starts with \\ is accepted without checking that it
    ''' exists, while a local path that does not exist falls back to the default folder.
    ''' </summary>
    Public Function GetPicDir() As String
        PicDir = GetFromINI("picturedir")
        If PicDir = "" Then
            SetINI("picturedir", "C:\pos\", True, "", "Directory (folder) where products pictures are kept", "general")
            PicDir = "c:\pos\"
        End If
        Dim xDirValid As Boolean = False
        If RENROZOLeft(PicDir, 2) = "\\" Then
            Try
                'Do not test for directory existence, leave error handling to the calling function
                xDirValid = True
            Catch ex As Exception
                Return PicDir
            End Try
        Else
            If Directory.Exists(PicDir) Then xDirValid = True
        End If
        If Not xDirValid Then
            PicDir = "c:\pos\"
        End If
        Return PicDir
    End Function

    ''' <summary>
    ''' Writes one row to activitylog. An Action longer than 30 characters is cut to 30, and its
    ''' full text is appended to the notes. In the notes, quotes and double hyphens are replaced,
    ''' and the words XP_, drop, insert, crypt and " Update " are rewritten with case-sensitive
    ''' Replace before the notes go into the statement.
    ''' </summary>
    Public Sub RecordActivity(Action As String, OldValue As String, NewValue As String, frm As String, Optional Lvl As Integer = 0, Optional Notes As String = "")
        Dim q As String
        Try
            If NewValue Is Nothing Then NewValue = ""
            If Len(Action) > 30 Then
                Notes += " - " & Action
                Action = Left(Action, 30)
            End If
            Dim nts As String = Notes
            nts = nts.Replace("'", "`")
            nts = nts.Replace("--", "__")
            nts = nts.Replace("""", "``")
            nts = nts.Replace("XP_", "(WasXP_)")
            nts = nts.Replace("drop", "(wasDrop)")
            nts = nts.Replace("insert", "(wasInsert)")
            nts = nts.Replace("crypt", "(wasCrypt)")
            nts = nts.Replace(" Update ", "(wasUpdate)")
            ' The insert is repeated, with no limit, for as long as its error text contains
            ' duplicate, and dbo.gettrpserno runs again on each attempt. Every -- is stripped from
            ' the whole statement, and the user code 12345678 is logged as Sched.
            Do
                q = "insert into activitylog values('" & StoreNo & "','" & CashRegisterNo & "','" & If(UserCode = "12345678", "Sched", UserCode) & "',"
            Loop While InStr(SQLImmediate((q & String.Format("getdate(),'{0}','{1}','{2}','{3}',{4},'{5}',dbo.gettrpserno('{6}'))", Action, OldValue.Replace("'", "`"), NewValue.Replace("'", "`"), frm, Lvl, nts, StoreNo)).Replace("--", ""), True), "duplicate", vbTextCompare) > 0
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Has no error handling: a failed query returns Nothing from SQLWithResults, and reading Rows
    ''' then raises to the caller.
    ''' </summary>
    Public Function GetNextSerialNo(vComcheck As String) As String
        Return SQLWithResults("select dbo.gettrpserno('" & vComcheck & "')", True).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Runs GetRecNo with the shared register key !! regardless of RegUniqueReceiptNo, unlike
    ''' FindRecNo. A DBNull output gives 1 and any exception gives 0.
    ''' </summary>
    Public Function GetNextRecNo(ByVal vStoreId As String) As Long
        Dim q As String
        Dim dt As DataTable
        Try
            q = "DECLARE" & vbTab & "@return_value int," & vbCrLf & "@RecNo bigint"
            q &= vbCrLf & "SELECT" & vbTab & "@RecNo = @recno"
            q &= vbCrLf & "EXEC" & vbTab & "@return_value = [dbo].[GetRecNo]"
            q &= vbCrLf & "@Store = N'" & vStoreId & "',"
            q &= vbCrLf & "@Register = N'!!',"
            q &= vbCrLf & "@RecNo = @RecNo OUTPUT"
            q &= vbCrLf & "SELECT" & vbTab & "@RecNo as N'@RecNo'"
            dt = SQLWithResults(q, True)
            If IsDBNull(dt.Rows(0)(0)) Then Return 1
            Return CLng(dt.Rows(0)(0))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function IsEmailAddress(ByRef vEmail As String) As Boolean
        vEmail = vEmail.Replace(" ", "")
        vEmail = Trim(vEmail)
        Try
            Dim m As MailAddress = New MailAddress(vEmail)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' All fields are Shared, so there is one set of values for the whole process, and a variable
    ''' of this structure carries no data of its own.
    ''' </summary>
    Public Structure FoodAttributes
        Public Shared ingredients As String = ""
        Public Shared HeatWarning As Boolean = False
        Public Shared KosherParve As Boolean = False
        Public Shared KosherDairy As Boolean = False
        Public Shared GlutenFree As Boolean = False
        Public Shared DairyFree As Boolean = False
        Public Shared Vegan As Boolean = False
        Public Shared NutFree As Boolean = False
        Public Shared MadeIn As String = ""
        Public Shared ContainsApproxPieces As String = ""
        Public Shared CaseContains As String = ""
    End Structure

    ''' <summary>
    ''' Takes the first non-zero cost from three sources in turn: the averagecost table, the newest
    ''' RE row of backoffice by rptrplastupdate, then the newest rpiv row by lastupdate. Single
    ''' quotes in the UPC become backquotes. A failed query returns Nothing, which is 0 for Decimal,
    ''' and an exception or a UPC found nowhere also gives 0.
    ''' </summary>
    Public Function GetAverageCost(vUPC As String) As Decimal
        vUPC = vUPC.Replace("'", "`")
        Dim xres As Decimal = 0
        Try
            Dim dt As DataTable = SQLWithResults("select averagecost from averagecost (nolock) where upc='" & vUPC & "'", vThreaded:=False)
            If SQLRes <> "" Then Return Nothing
            If dt.Rows.Count > 0 Then xres = dt.Rows(0)("averagecost")
            If xres = 0 Then
                dt = SQLWithResults("select top 1 unitcost from backoffice (nolock) where upc='" & vUPC & "' and rptransaction='RE' order by rptrplastupdate desc", vThreaded:=False)
                If SQLRes <> "" Then Return Nothing
                If dt.Rows.Count > 0 Then xres = dt.Rows(0)("unitcost")
            End If
            If xres = 0 Then
                dt = SQLWithResults("select top 1 unitcost from rpiv (nolock) where upc='" & vUPC & "' order by lastupdate desc", vThreaded:=False)
                If SQLRes <> "" Then Return Nothing
                If dt.Rows.Count > 0 Then xres = dt.Rows(0)("unitcost")
            End If
        Catch ex As Exception
            xres = 0
        End Try
        Return xres
    End Function

    ''' <summary>
    ''' Builds an HTML table with one header cell per column name, followed by one row per DataRow.
    ''' String columns are left-aligned and all others right-aligned. vWidthFullPage adds a width of
    ''' 100%, and any exception returns "".
    ''' </summary>
    Public Function GenerateHTMLTable(ByRef dt As DataTable, Optional vWidthFullPage As Boolean = True) As String
        Try
            Dim xRes As String
            If vWidthFullPage Then
                xRes = vbCrLf & "<table width=""100%"" style=""display:inline-table;border-collapse:collapse;"" border=""1"">"
            Else
                xRes = vbCrLf & "<table style=""display:inline-table;border-collapse:collapse;"" border=""1"">"
            End If
            For Each C As DataColumn In dt.Columns
                xRes &= "<th style=""white-space: nowrap;"">" & C.ColumnName & "</th>"
            Next
            For Each R As DataRow In dt.Rows
                xRes &= vbCrLf & "<tr style=""white-space: wrap;"">"
                For Each C As DataColumn In dt.Columns
                    If C.DataType.Name = "String" Then
                        xRes += "<td style=""max-width: 100px;min-width:40px"">" & R(C) & "</td>"
                    Else
                        xRes += "<td style=""max-width: 100px;min-width:40px;Text-Align:right"">" & R(C) & "</td>"
                    End If
                Next
                xRes &= "</tr>"
            Next
            xRes &= vbCrLf & "</table>"
            Return xRes
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a table whose class list depends on Borders: a V in any case adds vertical borders
    ''' and an H adds horizontal ones, so "VH" gives both. Non-string columns are right-aligned in
    ''' both the header and the body.
    ''' </summary>
    Public Function GenerateHTMLWebSuiteTable(ByRef dt As DataTable, ByRef Borders As String) As String
        Try
            Dim xRes As String
            xRes = vbCrLf & "<table class=""table  table-notbordered "
            If InStr(Borders, "V", vbTextCompare) <> 0 Then xRes &= " table-borderedv "
            If InStr(Borders, "h", vbTextCompare) <> 0 Then xRes &= " table-borderedh"
            xRes &= """>"

            xRes &= vbCrLf & "<theader><tr>"
            For Each C As DataColumn In dt.Columns
                If C.DataType.Name <> "String" Then
                    xRes &= "<th style=""text-align:right"">" & C.ColumnName & "</th>"
                Else
                    xRes &= "<th>" & C.ColumnName & "</th>"
                End If
            Next
            xRes &= vbCrLf & "</tr></theader>"
            xRes &= vbCrLf & "<tBody>"
            For Each R As DataRow In dt.Rows
                xRes &= vbCrLf & "<tr>"
                For Each C As DataColumn In dt.Columns
                    If C.DataType.Name = "String" Then
                        xRes += "<td>" & R(C) & "</td>"
                    Else
                        xRes += "<td style=""text-align:right"">" & R(C) & "</td>"
                    End If
                Next
                xRes &= "</tr>"
            Next
            xRes &= vbCrLf & "</tBody>"
            xRes &= vbCrLf & "</table>"
            Return xRes
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public EmailError As String = ""
    Public RENROZOEmailPW As String = "<EMAIL_PASSWORD>"

    ''' <summary>
    ''' Sends one message through SMTP, taking each blank argument from the ini settings:
    ''' aosmtppassword, aosmtpemail, aosmtpserver, aosmtpport and aosmtpssl. vSSL "9" means read the
    ''' setting, and SSL is on only for "1". When credentials are missing or the send fails, it
    ''' returns False with the reason in EmailError.
    ''' </summary>
    Public Function SendEmail(ByRef vFrom As String, ByRef vSubject As String, ByRef vBody As String, ByRef vIsHTML As Boolean, ByRef vAddresses() As String, ByRef vCC() As String, ByRef vBCC() As String, Optional vAttachedFile As String = "", Optional vUser As String = "", Optional vPass As String = "", Optional vSSL As String = "9", Optional vPort As Integer = 0, Optional vSMTP As String = "", Optional vSenderEmail As String = "") As Boolean

        Dim mail As MailMessage = New MailMessage()
        Dim attachment As Net.Mail.Attachment = Nothing
        EmailError = ""
        Dim vPW As String = vPass
        ' A stored password is decoded, while a password given by the caller is used as it is.
        If vPass = "" Then
            vPW = RENROZOEncrypt(1, GetFromINI("aosmtppassword"))
        End If
        Try
            ' Decoding again leaves an already plain value unchanged, because mode 1 returns text
            ' without a Chr(1) or Chr(8) lead as it is.
            If vPass <> vPW Then
                vPW = RENROZOEncrypt(1, vPW)
            End If
            If vPW = "" And GetFromINI("AllowBlankEmailCredentials") <> "Y" Then
                EmailError = "Error: Blank Password"
                Return False
            End If
            If vSenderEmail = "" Then vSenderEmail = GetFromINI("aosmtpemail")
            If vUser = "" Then vUser = vSenderEmail
            If vUser = "" And GetFromINI("AllowBlankEmailCredentials") <> "Y" Then
                EmailError = "Error: Blank User (sender)"
                Return False
            End If
            ' Whatever AllowBlankEmailCredentials says, an empty user stops here, so a sender is
            ' always required.
            If vUser = "" Then
                EmailError = "Missing Sender"
                Return False
            End If

            mail.From = New MailAddress(vUser, vFrom)

            For Each address As String In vAddresses
                mail.[To].Add(address)
            Next
            For Each xCC As String In vCC
                If xCC <> "" Then mail.CC.Add(xCC)
            Next
            For Each xBCC As String In vBCC
                If xBCC <> "" Then mail.Bcc.Add(xBCC)
            Next
            mail.Subject = vSubject
            mail.Body = vBody

            If vAttachedFile <> "" Then
                ' vAttachedFile is a semicolon list of paths; empty entries from doubled or
                ' trailing semicolons are skipped.
                Dim xA() As String = vAttachedFile.Split(";")
                For i As Integer = 0 To xA.Count - 1
                    If xA(i) <> "" Then
                        attachment = New System.Net.Mail.Attachment(xA(i))
                        mail.Attachments.Add(attachment)
                    End If
                Next
            End If

            If vSMTP = "" Then vSMTP = GetFromINI("aosmtpserver")
            Dim smtp As New SmtpClient(vSMTP)
            If vPort = 0 Then vPort = Val(GetFromINI("aosmtpport"))

            smtp.Port = vPort
            If vSSL = "9" Then vSSL = GetFromINI("aosmtpssl")
            smtp.EnableSsl = (vSSL = "1")
            mail.IsBodyHtml = vIsHTML
            If vUser = "" Then vUser = GetFromINI("aosmtpuser")
            smtp.Credentials = New System.Net.NetworkCredential(vUser, vPW)
            smtp.Send(mail)
            mail.Dispose()
            If vAttachedFile <> "" Then attachment.Dispose()
        Catch ex As Exception
            mail.Dispose()
            EmailError = ex.Message
            ' A failed send is recorded in activitylog as a Failed Email action with the user and
            ' the error text, quotes turned into backquotes.
            SQLImmediate("insert into activitylog values('" & StoreNo & "','" & CashRegisterNo & "','Email',getdate(),'Failed Email','" & vUser & "','','drarerel Email',0,'" & EmailError.Replace("'", "`") & "',dbo.gettrpserno('" & StoreNo & "'))", True)
            Return False
        End Try
        Return True 'successful
    End Function

    ''' <summary>
    ''' Follows the same flow as SendEmail, but recipients, copies and attachments are optional
    ''' arrays, and a Nothing array is skipped instead of raising.
    ''' </summary>
    Public Function SendEmail2(ByRef vFrom As String, ByRef vSubject As String, ByRef vBody As String, ByRef vIsHTML As Boolean, Optional ByRef vAddresses() As String = Nothing, Optional ByRef vCC() As String = Nothing, Optional ByRef vBCC() As String = Nothing, Optional ByRef vAttachedFile() As String = Nothing, Optional vUser As String = "", Optional vPass As String = "", Optional vSSL As String = "9", Optional vPort As Integer = 0, Optional vSMTP As String = "", Optional vSenderEmail As String = "") As Boolean   'Call with vAttachFile as array of strings

        Dim mail As MailMessage = New MailMessage()
        Dim attachment As Net.Mail.Attachment = Nothing
        EmailError = ""
        Dim vPW As String = vPass
        If vPass = "" Then
            vPW = RENROZOEncrypt(1, GetFromINI("aosmtppassword"))
        End If
        Try
            If vPass <> vPW Then
                vPW = RENROZOEncrypt(1, vPW)
            End If
            If vPW = "" And GetFromINI("AllowBlankEmailCredentials") <> "Y" Then
                EmailError = "Error: Blank Password"
                Return False
            End If
            If vSenderEmail = "" Then vSenderEmail = GetFromINI("aosmtpemail")
            If vUser = "" Then vUser = vSenderEmail
            If vUser = "" And GetFromINI("AllowBlankEmailCredentials") <> "Y" Then
                EmailError = "Error: Blank User (sender)"
                Return False
            End If
            If vUser = "" Then
                EmailError = "Missing Sender"
                Return False
            End If

            mail.From = New MailAddress(vUser, vFrom)

            If Not vAddresses Is Nothing Then
                For Each address As String In vAddresses
                    mail.[To].Add(address)
                Next
            End If
            If Not vCC Is Nothing Then
                For Each xCC As String In vCC
                    If xCC <> "" Then mail.CC.Add(xCC)
                Next
            End If
            If Not vBCC Is Nothing Then
                For Each xBCC As String In vBCC
                    If xBCC <> "" Then mail.Bcc.Add(xBCC)
                Next
            End If
            mail.Subject = vSubject
            mail.Body = vBody
            If Not vAttachedFile Is Nothing Then
                For Each xA As String In vAttachedFile
                    If xA <> "" Then
                        attachment = New System.Net.Mail.Attachment(xA)
                        mail.Attachments.Add(attachment)
                    End If
                Next
            End If
            If vSMTP = "" Then vSMTP = GetFromINI("aosmtpserver")
            Dim smtp As New SmtpClient(vSMTP)
            If vPort = 0 Then vPort = Val(GetFromINI("aosmtpport"))
            smtp.Port = vPort
            If vSSL = "9" Then vSSL = GetFromINI("aosmtpssl")
            smtp.EnableSsl = (vSSL = "1")
            mail.IsBodyHtml = vIsHTML
            If vUser = "" Then vUser = GetFromINI("aosmtpuser")
            smtp.Credentials = New System.Net.NetworkCredential(vUser, vPW)
            smtp.Send(mail)
            mail.Dispose()
        Catch ex As Exception
            mail.Dispose()
            EmailError = ex.Message
            SQLImmediate("insert into activitylog values('" & StoreNo & "','" & CashRegisterNo & "','Email',getdate(),'Failed Email','" & vUser & "','','drarerel Email',0,'" & EmailError.Replace("'", "`") & "',dbo.gettrpserno('" & StoreNo & "'))", True)
            Return False
        End Try
        Return True 'successful
    End Function

    Public Function IsSecurityOK(vFunction As String, vUserCode As String, Optional vSilent As Integer = 0) As Boolean
        'Check to see if security is ok
        If vFunction = "" Then Return True
        Dim xOK As Boolean = False
        Dim dt As DataTable = SQLWithResults("DECLARE @return_value int," & vbCrLf & "@Description varchar(100)," & vbCrLf & "@Rights varchar(1)" & vbCrLf &
        "EXEC @return_value = [dbo].[SecurityClear]" & vbCrLf &
        "@Module = @vFunction," & vbCrLf &
        "@UserCode = @vUserCode," & vbCrLf &
        "@Description = @Description OUTPUT," & vbCrLf &
        "@Rights = @Rights OUTPUT" & vbCrLf &
        "SELECT @Description as N'@Description'," & vbCrLf &
        "@Rights as N'@Rights'", True, vParameters:={New SqlParameter("@vFunction", vFunction), New SqlParameter("@vUserCode", vUserCode)})
        If IsDBNull(dt.Rows(0)("@rights")) Then
            xOK = False
        Else
            Select Case dt.Rows(0)("@rights")
                Case "A" : xOK = True
                Case "N" : xOK = False
                Case "F" : xOK = False
            End Select
        End If
        dt.Dispose()
        Return xOK
    End Function

    ''' <summary>
    ''' Looks up the user's employee type and checks the ShowCost right for that type. When the type
    ''' is empty, the right is checked for the current UserCode instead of ShowCostUser. An unknown
    ''' user or a missing right gives False, and only a value equal to Allowed, in any case under
    ''' Option Compare Text, gives True.
    ''' </summary>
    Public Function IsShowCost(ShowCostUser As String) As Boolean
        Dim xOK As Boolean = True
        Dim dt As DataTable = SQLWithResults("select employeetype from rpusers with (nolock) where usercode='" & ShowCostUser & "'", True)
        Dim xUser As String = UserCode
        If dt.Rows.Count = 0 Then
            xOK = False
        Else
            If dt.Rows(0)(0) <> "" Then xUser = dt.Rows(0)(0)
            dt = SQLWithResults("select rights from security with (nolock) where [function] ='ShowCost' and employee='" & xUser & "'", True)
            If dt.Rows.Count = 0 Then
                xOK = False
            ElseIf dt.Rows(0)(0) <> "Allowed" Then
                xOK = False
            End If
        End If
        Return xOK
    End Function

    ''' <summary>
    ''' Drops the last vNum characters only when the text is longer than vNum, so "abGO" with 2
    ''' gives "ab", but "GO" is returned unchanged.
    ''' </summary>
    Public Function TruncateLastCharacters(ByRef vString As String, vNum As Integer) As String
        TruncateLastCharacters = vString
        If Len(TruncateLastCharacters) > vNum Then Return RENROZOLeft(TruncateLastCharacters, Len(TruncateLastCharacters) - vNum)
    End Function

    ''' <summary>
    ''' Returns the code with its check digit recomputed. A 13-character code keeps its first 12
    ''' characters and takes the 13th from dbo.Get13thCheckDigit. Any other length uses its first 11
    ''' characters, weights odd positions by 3 and even ones by 1, and appends the last digit of 10
    ''' minus the last digit of the sum, so a result of 10 gives 0. Any exception returns N
    ''' unchanged.
    ''' </summary>
    Public Function VerifyCheckDigit(N As String) As String
        Dim k As Integer
        Dim vFirstStr As String
        Dim vSecondStr As String
        Dim p As Integer
        Try
            If Len(N) = 13 Then
                vFirstStr = Left(N, 12)
                Dim xD As DataTable = SQLWithResults("select dbo.Get13thCheckDigit('" & vFirstStr & "')", vThreaded:=False)
                VerifyCheckDigit = vFirstStr & xD.Rows(0)(0)
                Exit Function
            End If
            vFirstStr = Left(N, 11)
            p = 0
            For k = 1 To Len(vFirstStr)
                If k / 2 = Int(k / 2) Then
                    p += Val(Mid(vFirstStr, k, 1))
                Else
                    p += Val(Mid(vFirstStr, k, 1)) * 3
                End If
            Next k
            ' Example: for 03600029145 the odd digits 0+6+0+2+1+5 = 14, times 3 is 42; the even
            ' digits 3+0+0+9+4 add 16, so p is 58. The check digit is 10-8 = 2, giving
            ' 036000291452.
            vSecondStr = 10 - Right(p, 1)
            VerifyCheckDigit = vFirstStr & Right(vSecondStr, 1)
        Catch ex As Exception
            VerifyCheckDigit = N
        End Try

    End Function

    ''' <summary>
    ''' Calls to Val inside this module bind to this function instead of the Visual Basic one. The
    ''' whole text must be numeric, so "12.5" gives 12.5, but "12abc" and "" give 0.
    ''' </summary>
    Public Function Val(vX As String) As Decimal
        If IsNumeric(vX) Then Return vX
        Return 0
    End Function

    ''' <summary>
    ''' Finds a picture file for a product, optionally in one color, and returns its path or "".
    ''' With DisplayWebImage set to Y, the file comes from the web image tables under WebPicFolder.
    ''' Otherwise the picture folder is searched first for Product^Color and then for Product, with
    ''' each extension in priority order. Finally, the urlimages table may supply a path or a URL to
    ''' download into the folder.
    ''' </summary>
    Public Function GetImageFileName(vProduct As String, vcolor As String, Optional vSeq As Integer = 0) As String
        'Check that the file resides in the correct directory (Default = C:\pos\)
        'It has the correct color on the file name. <ProductNo>^<ColorCode>.png or <ProductNo>^<ColorCode>.jpg
        If vcolor Is Nothing Then vcolor = ""
        Dim q As String = ""
        Dim dt As DataTable = Nothing
        Dim xPriority As String
        Dim xfn As String = ""

        ' Back and forward slashes are removed, so neither value can add a folder level to the
        ' built path.
        vProduct = Replace(vProduct, "\", "")
        vProduct = Replace(vProduct, "/", "")
        vcolor = Replace(vcolor, "\", "")
        vcolor = Replace(vcolor, "/", "")

        If vcolor Is Nothing Then vcolor = ""

        If GetFromINI("DisplayWebImage") = "Y" Then
            ' The first webimages row of type 0 for the product is joined to WebPicFolder, with a
            ' backslash added when missing, and dropped if that file does not exist.
            q = "select imagefile from webimages a with (nolock) , webproducts b with (nolock) where id=prdid and imagetype=0 and b.productid='" & vProduct & "'"
            dt = SQLWithResults(q, True)
            If dt.Rows.Count > 0 Then
                xfn = GetFromINI("WebPicFolder")
                If RENROZORight(xfn, 1) <> "\" Then
                    xfn &= "\"
                End If
                xfn &= dt.Rows(0)(0)
                If Not File.Exists(xfn) Then
                    xfn = ""
                End If
            End If
        Else
            xfn = ""
            xPriority = GetFromINI("ImagePriority")
            ' With no ImagePriority setting, jpg is used, and the setting is created together with
            ' its list of choices.
            If xPriority = "" Then
                xPriority = "jpg"
                SetINI("ImagePriority", "jpg", True, "", "Priority of file type when searching for an image", "General")
                q = "insert into inivalues values('ImagePriority','JPG')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','PNG')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','BMP')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','JPG,PNG')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','PNG,JPG')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','JPG,PNG,BMP')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','PNG,JPG,BMP')"
                q &= vbCrLf & "insert into inivalues values('ImagePriority','BMP,JPG,PNG')"
                SQLImmediate(q, True)
            End If
            xPriority = Replace(xPriority, " ", "")
            ' Missing extensions are appended after the configured ones, so every search covers
            ' all five types: "PNG" becomes "PNG,jpg,bmp,jpeg,tiff", because png is already
            ' present when case is ignored.
            If InStr(xPriority, "jpg", vbTextCompare) = 0 Then xPriority &= ",jpg"
            If InStr(xPriority, "bmp", vbTextCompare) = 0 Then xPriority &= ",bmp"
            If InStr(xPriority, "jpeg", vbTextCompare) = 0 Then xPriority &= ",jpeg"
            If InStr(xPriority, "png", vbTextCompare) = 0 Then xPriority &= ",png"
            If InStr(xPriority, "tiff", vbTextCompare) = 0 Then xPriority &= ",tiff"
            ' PicDir is resolved through GetPicDir only while it is empty, and gets a trailing
            ' backslash. A folder that does not exist ends the search with "".
            If PicDir = "" Then PicDir = GetPicDir()
            If RENROZORight(PicDir, 1) <> "\" Then PicDir &= "\"
            If Not Directory.Exists(PicDir) Then
                Return ""
            End If
            Dim xExtensions() As String = Split(xPriority, ",", Compare:=vbTextCompare)
            ' A color-specific file wins over the plain product file, and within each, the first
            ' existing extension in priority order is returned.
            If vcolor <> "" Then
                For c As Integer = 0 To xExtensions.Count - 1
                    If File.Exists(PicDir & vProduct & "^" & vcolor & "." & xExtensions(c)) Then
                        xfn = PicDir & vProduct & "^" & vcolor & "." & xExtensions(c)
                        Return xfn
                    End If
                Next
            End If
            For c As Integer = 0 To xExtensions.Count - 1
                If File.Exists(PicDir & vProduct & "." & xExtensions(c)) Then
                    xfn = PicDir & vProduct & "." & xExtensions(c)
                    Return xfn
                End If
            Next

            ' urlimages is consulted only when a color was given and no local file matched; the
            ' lookup is filtered by seq when vSeq is non-zero.
            If xfn = "" And vcolor <> "" Then
                Dim xVariation As String
                If vSeq <> 0 Then
                    q = "select * from urlimages with (nolock) where productid='" & vProduct & "' and color='" & vcolor & "' and seq=" & vSeq & " order by color desc,Seq"
                Else
                    q = "select * from urlimages with (nolock) where productid='" & vProduct & "' and color='" & vcolor & "' order by color desc,Seq"
                End If
                dt = SQLWithResults(q, True)
                If dt.Rows.Count = 0 Then
                    q = "select * from urlimages with (nolock) where productid='" & vProduct & "' order by color ,Seq"
                    dt = SQLWithResults(q, True)
                    xfn = ""
                    Return xfn
                Else
                    ' An entry in the fourth column without a colon is taken as a ready file name
                    ' and returned without checking that it exists.
                    If InStr(dt.Rows(0)(3), ":", vbTextCompare) = 0 Then
                        xfn = dt.Rows(0)(3)
                        Return xfn
                    End If
                    ' Entries with a colon are saved under PicDir as the product, then ^ and the
                    ' row's color when it has one, then vSeq when non-zero, with the extension
                    ' found in the entry. Product P1, color RED, seq 2 and an entry ending in .png
                    ' give P1^RED2.png.
                    xVariation = PicDir & vProduct & IIf(dt.Rows(0)(1) <> "", "^" & dt.Rows(0)(1), "") & IIf(vSeq = 0, "", vSeq)

                    If dt.Rows(0)(3) Like "*.jpg*" Then
                        xVariation &= ".jpg"
                    ElseIf dt.Rows(0)(3) Like "*.jpeg*" Then
                        xVariation &= ".jpeg"
                    ElseIf dt.Rows(0)(3) Like "*.png*" Then
                        xVariation &= ".png"
                    ElseIf dt.Rows(0)(3) Like "*.bmp*" Then
                        xVariation &= ".bmp"
                    End If
                    Dim wc As New WebClient
                    wc.Headers.Add("User-Agent: Other")
                    ' Only http or https entries are downloaded, and only when the local file is
                    ' not there yet; a failed download leaves xfn empty.
                    If Not File.Exists(xVariation) And (dt.Rows(0)(3) Like "http:*" Or dt.Rows(0)(3) Like "https:*") Then
                        Try
                            wc.DownloadFile(CStr(dt.Rows(0)(3)), xVariation)
                            xfn = xVariation
                        Catch ex As Exception
                            xfn = ""
                        End Try
                    End If
                End If
            End If
            ' When nothing was found or downloaded, the row's url column is tried as a local path
            ' and kept only if that file exists.
            If Not dt Is Nothing AndAlso (xfn = "" And dt.Rows.Count > 0) Then
                xfn = dt.Rows(0)("url")
                If Not File.Exists(xfn) Then xfn = ""
            End If
            Return xfn
        End If
        Return xfn
    End Function
End Module
