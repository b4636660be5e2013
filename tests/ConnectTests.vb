Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Class ConnectTests
    Inherits StandInTest

    ''' <summary>
    ''' Checks the state that every successful logon in these tests must leave: connected, status 0,
    ''' and the server details reported at logon.
    ''' </summary>
    Private Shared Sub AssertConnected(ByVal pick As Pick)
        Assert.True(pick.dbConnected)
        Assert.Equal(0, pick.statusCode)
        Assert.Equal("Connected", pick.statusMessage)
        Assert.Equal("1.9.8", pick.serverVersion)
        Assert.Equal("D3", pick.platform)
        Assert.Equal("100001", pick.softwareSerialNo)
        Assert.StartsWith("MVSP stand-in", pick.serverEnvironment)
    End Sub

    <Fact>
    Public Sub EachConnectOverloadLogsOn()
        Start()
        Dim properties As New ConnectProperties With {.HostName = "127.0.0.1", .HostPort = Server.Port, .UserName = "mvsp", .UserPassword = "secret"}
        Dim picks As New List(Of Pick)
        ' Each overload runs on a new Pick, including the one that sets mvBaseAutoConnect first,
        ' so one logon cannot affect the next.
        For Each overload As Func(Of Pick, Boolean) In {
                Function(p) p.Connect(properties),
                Function(p) p.Connect("127.0.0.1", Server.Port, "mvsp", "secret"),
                Function(p) p.Connect("127.0.0.1", Server.Port, "mvsp", "secret", False, Pick.eLicenseType.LicenseTypeUser),
                Function(p) p.Connect("127.0.0.1", Server.Port, "mvsp", "secret", False, False),
                Function(p)
                    p.mvBaseAutoConnect = True
                    Return p.Connect("127.0.0.1", Server.Port, "mvsp", "secret")
                End Function}
            Dim pick As New Pick()
            Assert.True(overload(pick), pick.statusMessage)
            AssertConnected(pick)
            picks.Add(pick)
        Next
        ' Five sessions open at the same time get connectedPib values 1 to 5, in the order they
        ' logged on.
        Assert.Equal({1, 2, 3, 4, 5}, picks.ConvertAll(Function(p) p.connectedPib))
    End Sub

    <Fact>
    Public Sub ConnectErrorPaths()
        ' A single user licence means that once the holder session below is connected, the next
        ' logon fails with 2019.
        Server.UserLicences = 1
        Start()
        Dim pick As New Pick()
        ' An empty host gives 2000, and an empty user gives 2002, the same code as a wrong
        ' password.
        Assert.False(pick.Connect("", Server.Port, "mvsp", "secret"))
        Assert.Equal(2000, pick.statusCode)
        Assert.False(pick.Connect("127.0.0.1", Server.Port, "", "secret"))
        Assert.Equal(2002, pick.statusCode)

        Assert.False(pick.Connect("127.0.0.1", Server.Port, "mvsp", "wrong"))
        Assert.Equal(2002, pick.statusCode)
        Assert.False(pick.dbConnected)
        ' The failed logon must not leave a connection open on the server; Eventually waits until
        ' the close is seen.
        Assert.True(Eventually(Function() Server.OpenConnections = 0))

        Dim holder As Pick = Connected()
        Assert.False(pick.Connect("127.0.0.1", Server.Port, "mvsp", "secret"))
        Assert.Equal(2019, pick.statusCode)

        ' Binding port 0 lets the system choose a free port; the listener is then stopped, so
        ' nothing listens there and the connect fails with 2004.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim freePort As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Assert.False(pick.Connect("127.0.0.1", freePort, "mvsp", "secret"))
        Assert.Equal(2004, pick.statusCode)
    End Sub

    <Fact>
    Public Sub CloseConnectionFreesTheLineAndTheLicence()
        Server.UserLicences = 1
        Dim first As Pick = Connected()
        Dim second As New Pick()
        Assert.False(second.Connect("127.0.0.1", Server.Port, "mvsp", "secret"))
        Assert.Equal(2019, second.statusCode)

        ' Closing the first session must free both the connection and the only licence, so the
        ' second logon then succeeds and receives the same connectedPib.
        Assert.True(first.CloseConnection())
        Assert.False(first.dbConnected)
        Assert.True(Eventually(Function() Server.OpenConnections = 0))
        Assert.True(second.Connect("127.0.0.1", Server.Port, "mvsp", "secret"), second.statusMessage)
        Assert.Equal(first.connectedPib, second.connectedPib)
    End Sub

    <Fact>
    Public Sub EnterpriseLicenceEndsWithoutTheHelperDlls()
        Start()
        Dim pick As New Pick()
        ' The enterprise licence type and ConnectWcf both fail without connecting, with codes 2008
        ' and 2028.
        Assert.False(pick.Connect("127.0.0.1", Server.Port, "mvsp", "secret", False, Pick.eLicenseType.LicenseTypeEnterprise))
        Assert.Equal(2008, pick.statusCode)
        Assert.False(pick.ConnectWcf("127.0.0.1", Server.Port, "mvsp", "secret", Nothing, False))
        Assert.Equal(2028, pick.statusCode)
        Assert.False(pick.dbConnected)
    End Sub

    <Fact>
    Public Sub ConnectionPoolingSupportedFollowsTheServersPoolLicences()
        ' Without pool licences, pooling is reported as unsupported; once the server has two, a
        ' new session reports it as supported.
        Assert.False(Connected().ConnectionPoolingSupported())
        Server.PoolLicences = 2
        Assert.True(Connected().ConnectionPoolingSupported())
    End Sub

    <Fact>
    Public Sub LogtoAndExecute()
        Dim pick As Pick = Connected()
        ' After Logto, WHO reports the pib, the user and the new account; an empty password is
        ' accepted for OPEN, while a wrong password or an unknown account fails.
        Assert.True(pick.Logto("SALES", "salespw"))
        Assert.True(pick.Execute("WHO"))
        Assert.Equal(pick.connectedPib & " mvsp SALES", pick.capturing)
        Assert.True(pick.Logto("OPEN", ""))
        Assert.False(pick.Logto("SALES", "wrong"))
        Assert.False(pick.Logto("NOSUCH", ""))

        ' TIME leaves returning empty and puts a time and date line in capturing, which is matched
        ' by pattern because its value changes.
        Assert.True(pick.Execute("TIME"))
        Assert.Equal("", pick.returning)
        Assert.Matches("^\d\d:\d\d:\d\d \d\d \w{3} \d{4}$", pick.capturing)
        Assert.True(pick.Execute("CREATE-FILE ORDERS"))
        pick.FileWrite("ORDERS", "1", "a")
        pick.FileWrite("ORDERS", "2", "b")
        ' COUNT sees the two items written after CREATE-FILE.
        Assert.True(pick.Execute("COUNT ORDERS"))
        Assert.Equal("2", pick.capturing)
        ' An unknown verb still counts as executed, with its number in returning and its message
        ' in capturing, while an empty command returns False.
        Assert.True(pick.Execute("NOSUCH.VERB"))
        Assert.Equal("3", pick.returning)
        Assert.Equal("[3] Verb?", pick.capturing)
        Assert.False(pick.Execute(""))
    End Sub
End Class
