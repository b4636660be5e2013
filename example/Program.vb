' The library's short example: through Pick, connect, log to an account, create a file, write and
' read items, walk a select list, call a rule module and run a query; then through PickPool, open
' a small pool, get and release a connection and show its information.
Imports welravo.MVSP

Module Program
    ''' <summary>
    ''' The attribute mark (character 254) that separates the attributes of an item; the item bodies
    ''' written below are built with it.
    ''' </summary>
    Private ReadOnly AM As Char = ChrW(254)

    ''' <summary>Shows the marks as ^ (attribute) and ] (value).</summary>
    Private Function Show(ByVal text As String) As String
        ' Character 253 is the value mark; every other character, other marks included, passes
        ' through unchanged.
        Return text.Replace(AM, "^").Replace(ChrW(253), "]")
    End Function

    Private Sub Status(ByVal what As String, ByVal pick As Pick)
        ' Prints only when statusCode is non-zero, so a step that succeeded stays silent; it never
        ' stops the run, and later steps go on after a failure.
        If pick.statusCode <> 0 Then
            Console.WriteLine(what & " failed: " & pick.statusCode & " " & pick.statusMessage)
        End If
    End Sub

    Function Main(ByVal args() As String) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: Example host port user password account accountPassword")
            ' Exit code 2 means bad usage, 1 means that connecting or opening the pool failed, and
            ' 0 means the run finished.
            Return 2
        End If
        Dim host As String = args(0)
        ' CInt throws on a port that is not a number, which ends the program before any connection
        ' is made.
        Dim port As Integer = CInt(args(1))

        Dim pick As New Pick()
        If Not pick.Connect(host, port, args(2), args(3)) Then
            Console.WriteLine("Connect failed: " & pick.statusCode & " " & pick.statusMessage)
            Return 1
        End If
        Console.WriteLine("Connected to line " & pick.connectedPib & " on " & pick.platform & ", server " & pick.serverVersion)
        Console.WriteLine("Logto " & args(4) & ": " & pick.Logto(args(4), args(5)))
        Status("Logto", pick)

        pick.Execute("CREATE-FILE ORDERS")
        Console.WriteLine("CREATE-FILE ORDERS: " & Show(pick.capturing))
        ' Each item holds two attributes, a name and a number; item 1 is "Smith", an attribute
        ' mark, then "30".
        pick.FileWrite("ORDERS", "1", "Smith" & AM & "30")
        Status("FileWrite 1", pick)
        pick.FileWrite("ORDERS", "2", "Jones" & AM & "5")
        Status("FileWrite 2", pick)
        pick.FileWrite("ORDERS", "3", "Adams" & AM & "12")
        Status("FileWrite 3", pick)
        Console.WriteLine("FileRead ORDERS 1: " & Show(pick.FileRead("ORDERS", "1")))
        Status("FileRead", pick)

        pick.FileSelect("ORDERS")
        ' The first id is read before the loop, so the read that sets eol is never printed as an
        ' id.
        Dim id As String = pick.FileReadNext()
        While Not pick.eol
            Console.WriteLine("Selected: " & id)
            id = pick.FileReadNext()
        End While

        Dim upcase As Pick.mvSubroutine = pick.MvSub("UPCASE", 2)
        upcase.SetArgs(0, "hello")
        upcase.SetArgs(1, "world")
        If upcase.MvCall() Then
            Console.WriteLine("UPCASE: " & upcase.GetArgs(0) & " " & upcase.GetArgs(1))
        End If
        Status("UPCASE", pick)

        pick.ExecuteQuery("SORT", "ORDERS", "WITH *A2 > ""10""", "BY *A1", "*A1 *A2", "")
        Status("Query", pick)
        For Each row As String In pick.MVResultSetGetRows()
            Console.WriteLine("Query row: " & Show(row))
        Next
        pick.CloseConnection()

        Dim pool As New PickPool()
        If Not pool.OpenPool(host, port, args(2), args(3), args(4), args(5), False, 1, 2) Then
            Console.WriteLine("OpenPool failed: " & pool.StatusCode & " " & pool.StatusMessage)
            Return 1
        End If
        Console.WriteLine("Pool open, connection pooling supported: " & pool.ConnectionPoolingSupported)
        Dim pooled As Pick = Nothing
        Dim code As Integer
        Dim message As String = ""
        If pool.GetConnection(pooled, code, message) Then
            Console.WriteLine("Pooled connection on line " & pooled.connectedPib)
            Console.WriteLine("GetConnectInfo: " & Show(pool.GetConnectInfo()))
            pool.ReleaseConnection(pooled, code, message)
        End If
        ' Both pool calls write to code and message, so this reports the GetConnection error when
        ' that call failed, and otherwise the ReleaseConnection result.
        If code <> 0 Then
            Console.WriteLine("Pool connection failed: " & code & " " & message)
        End If
        Dim stats As New PoolStats()
        ' GetStats fills in the PoolStats object that it is passed.
        pool.GetStats(stats)
        Console.WriteLine("Stats: total " & stats.TotalConnects & ", new " & stats.NewConnects & ", used available " & stats.UsedAvailConnects & ", failed " & stats.FailedConnects)
        pool.ClosePool()
        Console.WriteLine("Pool closed")
        Return 0
    End Function
End Module
