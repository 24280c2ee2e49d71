<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of Db)
End Class

''' <summary>Writes a plain settings file for the stand-in that SQLSERVER_STANDIN names and reads it as a program does.</summary>
Public Class Db
    Public Shared ReadOnly Dir As String = Directory.CreateTempSubdirectory("drarerel").FullName
    Public Shared ReadOnly T As String = Hex(Environment.TickCount And &HFFFF) ' keeps each run's rows apart
    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN"), "127.0.0.1,1433")
    Public Shared ReadOnly Ini As String = "[RENROZO]" & vbCrLf & "odbcdatabase=RENROZO" & vbCrLf & "odbcuserid=sa" & vbCrLf & "odbcpassword=sa" & vbCrLf &
        "server=" & Server & vbCrLf & "storeno=1" & vbCrLf & "cashregisterno=01" & vbCrLf & "ConnectionTimeOut=30" & vbCrLf

    Public Sub New()
        Load(Ini)
    End Sub

    Public Shared Sub Load(text As String)
        File.WriteAllText(Path.Combine(Dir, "renrozo.ini"), text)
        CreateINIFromCentral(Path.Combine(Dir, "renrozo.ini"))
    End Sub

    Public Shared Function One(q As String) As Object
        Return SQLWithResults(q).Rows(0)(0)
    End Function

    Public Shared Sub Exec(q As String)
        Assert.Equal("", SQLImmediate(q))
    End Sub

    ''' <summary>Sets picturedir to a new folder named the Windows way (on Linux the backslash is part of the name).</summary>
    Public Shared Function Pics() As String
        Pics = Path.Combine(Dir, "pics\")
        Directory.CreateDirectory(Pics)
        SetINI("picturedir", Pics, True)
        PicDir = ""
    End Function

    Public Shared Function Cols(dt As DataTable) As String
        Return String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : FreePort = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
    End Function
End Class

''' <summary>Debian's aiosmtpd on a free 127.0.0.1 port, keeping what arrives in a maildir.</summary>
Public Class Smtp
    Implements IDisposable
    Public ReadOnly Port As Integer = Db.FreePort()
    Private ReadOnly Box As String = Path.Combine(Db.Dir, "mail" & Port) ' aiosmtpd makes it
    Private ReadOnly P As Process = Process.Start("/usr/bin/python3", {"-m", "aiosmtpd", "-n", "-l", "127.0.0.1:" & Port, "-c", "aiosmtpd.handlers.Mailbox", Box})

    Public Sub New()
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function Mail() As String
        Return File.ReadAllText(Directory.GetFiles(Path.Combine(Box, "new")).Single())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Kill() : P.WaitForExit()
    End Sub
End Class
