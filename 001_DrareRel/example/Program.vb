' What a caller of DrareRel does: read the settings file, run a query, write its rows as CSV.
' Usage: DrareRelExample SETTINGS.INI "select ..." OUT.csv
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: DrareRelExample SETTINGS.INI ""select ..."" OUT.csv")
            Return 2
        End If
        CreateINIFromCentral(args(0))
        Dim dt = SQLWithResults(args(1))
        If dt Is Nothing OrElse SQLRes <> "" Then
            Console.WriteLine(SQLRes)
            Return 1
        End If
        DT2CSV(dt, args(2), True)
        Console.WriteLine(dt.Rows.Count & " rows written to " & args(2))
        Return 0
    End Function
End Module
