Imports System.IO
Imports System.Threading

Public Class PoolTests
    Inherits StandInTest

    Public Sub New()
        ' Every test starts with four pool licences on the server. A test that needs a different
        ' number sets PoolLicences before its first Opened call, because the server only starts
        ' there.
        Server.PoolLicences = 4
    End Sub

    ''' <summary>A pool logged to SALES, its monitor waking every 100 ms, waits bounded at 5 s.</summary>
    Private Function Opened(ByVal minimum As Integer, ByVal maximum As Integer, Optional ByVal setUp As Action(Of PickPool) = Nothing) As PickPool
        ' The server starts lazily, so constructors and test bodies can still change its settings
        ' first. Server.Port stays 0 until Start runs.
        If Server.Port = 0 Then
            Start()
        End If
        Dim pool As New PickPool(100) With {.MaxWaitTime = 5000}
        ' Registering the pool in Pools lets StandInTest.Dispose close it even when a later
        ' assertion fails the test.
        Pools.Add(pool)
        ' setUp runs before OpenPool, so settings such as PoolLimitable or AutoGrowToMinimum
        ' already apply while the pool opens its first lines.
        If setUp IsNot Nothing Then
            setUp(pool)
        End If
        Assert.True(pool.OpenPool("127.0.0.1", Server.Port, "mvsp", "secret", "SALES", "salespw", False, minimum, maximum), pool.StatusMessage)
        Return pool
    End Function

    Private Shared Function Take(ByVal pool As PickPool) As Pick
        Dim pick As Pick = Nothing
        Dim code As Integer
        Dim message As String = ""
        ' Take and Give fail the test on a false return and show the pool's message as the reason.
        Assert.True(pool.GetConnection(pick, code, message), message)
        Return pick
    End Function

    Private Shared Sub Give(ByVal pool As PickPool, ByVal pick As Pick)
        Dim code As Integer
        Dim message As String = ""
        Assert.True(pool.ReleaseConnection(pick, code, message), message)
    End Sub

    ''' <summary>GetConnectInfo as "lines|states", values joined by commas.</summary>
    Private Shared Function Info(ByVal pool As PickPool) As String
        Return pool.GetConnectInfo().Replace(ChrW(254), "|").Replace(ChrW(253), ",")
    End Function

    Private Shared Function Stats(ByVal pool As PickPool) As Integer()
        ' s(7) gives eight elements, indexes 0 to 7, one for each ByRef counter of GetStats.
        Dim s(7) As Integer
        pool.GetStats(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7))
        Return s
    End Function

    Private Shared Function Account(ByVal pick As Pick) As String
        Assert.True(pick.Execute("WHO"))
        ' Takes the third space-separated word of the WHO output as the account name.
        Return pick.capturing.Split(" "c)(2)
    End Function

    <Fact>
    Public Sub OpenPoolOpensTheMinimumLoggedToTheAccount()
        ' With four licences, a minimum of 2 opens two idle lines at once, seen both in Info and
        ' in the server's connection count.
        Dim pool As PickPool = Opened(2, 4)
        Assert.True(pool.PoolOpen)
        Assert.True(pool.ConnectionPoolingSupported)
        Assert.Equal("1,2|0,0", Info(pool))
        Assert.Equal(2, Server.OpenConnections)
        Assert.Equal("SALES", Account(Take(pool)))

        ' A second pool opened through the ConnectProperties overload adds one more server
        ' connection, making 3 in all.
        Dim properties As New ConnectProperties With {.HostName = "127.0.0.1", .HostPort = Server.Port, .UserName = "mvsp", .UserPassword = "secret"}
        Dim other As New PickPool(100)
        Pools.Add(other)
        Assert.True(other.OpenPool(properties, "SALES", "salespw", 1, 2), other.StatusMessage)
        Assert.Equal("SALES", Account(Take(other)))
        Assert.Equal(3, Server.OpenConnections)

        ' Opening a pool that is already open fails with 1001. Invalid arguments below fail with
        ' 1000 instead.
        Assert.False(other.OpenPool(properties, "SALES", "salespw", 1, 2))
        Assert.Equal(1001, other.StatusCode)
        Dim invalid As New PickPool(100)
        ' Each case changes one argument: an empty host, port 0, an empty user, or a minimum of 3
        ' above a maximum of 2.
        For Each open As Func(Of Boolean) In {
                Function() invalid.OpenPool("", Server.Port, "mvsp", "secret", "SALES", "salespw", False, 1, 2),
                Function() invalid.OpenPool("127.0.0.1", 0, "mvsp", "secret", "SALES", "salespw", False, 1, 2),
                Function() invalid.OpenPool("127.0.0.1", Server.Port, "", "secret", "SALES", "salespw", False, 1, 2),
                Function() invalid.OpenPool("127.0.0.1", Server.Port, "mvsp", "secret", "SALES", "salespw", False, 3, 2)}
            Assert.False(open())
            Assert.Equal(1000, invalid.StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub PooledConnectionsAreTakenGrownAndResetOnRelease()
        Dim pool As PickPool = Opened(1, 2)
        Dim first As Pick = Take(pool)
        Dim second As Pick = Take(pool)
        Assert.Equal("1,2|1,1", Info(pool))
        Assert.True(first.isConnectionPooled)

        ' Switching to account OPEN and starting a select on MD changes session state. The release
        ' must undo both, as the checks after the next Take show.
        Assert.True(first.Logto("OPEN", ""))
        first.FileSelect("MD")
        Give(pool, first)
        Assert.Equal("1,2|0,1", Info(pool))
        Dim again As Pick = Take(pool)
        ' The pool hands back the same Pick object it was given, not a new one.
        Assert.Same(first, again)
        Assert.Equal("SALES", Account(again))
        ' eol is true at once, so the select list started before the release is gone.
        again.FileReadNext()
        Assert.True(again.eol)

        second.CloseConnection()
        Give(pool, second)
        Assert.Equal("1|1", Info(pool))
        Assert.Equal({3, 1, 2, 0, 0, 0, 0, 0}, Stats(pool))

        Dim code As Integer
        Dim message As String = ""
        ' A Pick that never came from this pool is refused with 1000.
        Assert.False(pool.ReleaseConnection(New Pick(), code, message))
        Assert.Equal(1000, pool.StatusCode)
    End Sub

    <Fact>
    Public Sub WithoutPoolingEachConnectionIsAUserConnection()
        ' With no licences the pool opens nothing. Each caller gets its own user connection, shown
        ' with state -1.
        Server.PoolLicences = 0
        Dim pool As PickPool = Opened(1, 2)
        Assert.False(pool.ConnectionPoolingSupported)
        Assert.Equal(0, Server.OpenConnections)
        Dim pick As Pick = Take(pool)
        Dim other As Pick = Take(pool)
        Assert.False(pick.isConnectionPooled)
        Assert.Equal("SALES", Account(pick))
        Assert.Equal("1,2|-1,-1", Info(pool))
        Give(pool, pick)
        Assert.False(pick.dbConnected)
        Assert.Equal("2|-1", Info(pool))
        Assert.True(Eventually(Function() Server.OpenConnections = 1))
    End Sub

    <Fact>
    Public Sub MaximumOfZeroHandsOutUserConnections()
        ' Even with pooling supported, a maximum of 0 hands out a user connection, and its line
        ' disappears on release.
        Dim pool As PickPool = Opened(0, 0)
        Assert.True(pool.ConnectionPoolingSupported)
        Dim pick As Pick = Take(pool)
        Assert.Equal("1|-1", Info(pool))
        Give(pool, pick)
        Assert.Equal("", Info(pool))
    End Sub

    ''' <summary>Holds a connection while another thread asks for one: that one waits until the
    ''' connection is released.</summary>
    Private Shared Sub AssertWaitsForRelease(ByVal pool As PickPool)
        ' The caller must leave the pool unable to give a second connection, or the waiter would
        ' not block.
        Dim held As Pick = Take(pool)
        Dim waiter As New Thread(Sub()
                                     Dim pick As Pick = Nothing
                                     Dim code As Integer
                                     Dim message As String = ""
                                     pool.GetConnection(pick, code, message)
                                 End Sub)
        ' A background thread cannot keep the test process alive if the waiter never returns.
        waiter.IsBackground = True
        waiter.Start()
        ' 300 ms lets the waiter reach its wait. IsAlive then shows it is blocked rather than
        ' failed, because Opened set MaxWaitTime to 5 s.
        Thread.Sleep(300)
        Assert.True(waiter.IsAlive)
        Give(pool, held)
        Assert.True(waiter.Join(5000))
    End Sub

    <Fact>
    Public Sub WaitsAtTheMaximumAndTheLimit()
        Dim pool As PickPool = Opened(1, 1)
        AssertWaitsForRelease(pool)
        Assert.Equal("1|1", Info(pool))

        pool.MaxWaitTime = 300
        Dim pick As Pick = Nothing
        Dim code As Integer
        Dim message As String = ""
        Assert.False(pool.GetConnection(pick, code, message))
        Assert.Equal(1006, code)
        Assert.Equal({3, 0, 1, 1, 0, 0, 1, 0}, Stats(pool))

        ' With LimitCapacity 1, the waiter blocks although the maximum of 3 would allow a third
        ' line.
        pool = Opened(2, 3, Sub(p)
                                p.PoolLimitable = True
                                p.LimitCapacity = 1
                            End Sub)
        AssertWaitsForRelease(pool)
        Assert.Equal({2, 0, 1, 0, 0, 1, 0, 0}, Stats(pool))
    End Sub

    <Fact>
    Public Sub WaitsForALicenceOrFailsWithoutOne()
        ' A single licence covers the first line, so the pool cannot grow and the waiter must wait
        ' for the release.
        Server.PoolLicences = 1
        Dim pool As PickPool = Opened(1, 3)
        AssertWaitsForRelease(pool)
        Assert.Equal({2, 0, 1, 0, 1, 0, 0, 0}, Stats(pool))
        ' Closing the pool gives its licence back before the next pool opens.
        pool.ClosePool()

        ' A minimum of 0 opens nothing, and blocker holds the only pool licence. GetConnection
        ' therefore fails at once with 2019 instead of waiting.
        pool = Opened(0, 2)
        Dim blocker As New Pick()
        Assert.True(blocker.Connect("127.0.0.1", Server.Port, "mvsp", "secret", False, Pick.eLicenseType.LicenseTypeConnectPool))
        Dim refused As Pick = Nothing
        Dim code As Integer
        Dim message As String = ""
        Assert.False(pool.GetConnection(refused, code, message))
        Assert.Equal(2019, code)
        blocker.CloseConnection()
        ' Take only succeeds once the server has dropped blocker and freed the licence.
        Assert.True(Eventually(Function() Server.OpenConnections = 0))
        Take(pool)
        Assert.Equal({2, 1, 0, 0, 0, 0, 0, 1}, Stats(pool))
    End Sub

    <Fact>
    Public Sub MonitorDrainsIdleConnectionsToTheMinimum()
        Dim pool As PickPool = Opened(1, 3)
        ' A MaxIdleTime of 1 lets the monitor, which wakes every 100 ms, close idle lines down to
        ' the minimum of one.
        pool.MaxIdleTime = 1
        Dim picks As Pick() = {Take(pool), Take(pool), Take(pool)}
        For Each pick As Pick In picks
            Give(pool, pick)
        Next
        Assert.Equal("1,2,3|0,0,0", Info(pool))
        Assert.True(Eventually(Function() Info(pool) = "3|0"))
        Assert.True(Eventually(Function() Server.OpenConnections = 1))

        ' Without AutoGrowToMinimum, a minimum of 2 still opens one line and a release does not
        ' add another. The server count of 2 includes the line the previous pool kept open.
        pool = Opened(2, 3, Sub(p) p.AutoGrowToMinimum = False)
        Assert.Equal("1|0", Info(pool))
        Give(pool, Take(pool))
        Assert.Equal("1|0", Info(pool))
        Assert.Equal(2, Server.OpenConnections)

        ' With ReducedToMinimum, a release above the minimum closes the connection at once.
        ' picks(0) is closed, and the remaining line is the one numbered by picks(1).connectedPib.
        pool = Opened(1, 3, Sub(p) p.ReducedToMinimum = True)
        picks = {Take(pool), Take(pool)}
        Give(pool, picks(0))
        Give(pool, picks(1))
        Assert.False(picks(0).dbConnected)
        Assert.Equal(picks(1).connectedPib & "|0", Info(pool))
    End Sub

    <Fact>
    Public Sub ConnectInfoListsLinesInOrderAndStatsClear()
        Dim pool As PickPool = Opened(1, 3)
        Dim first As Pick = Take(pool)
        Dim second As Pick = Take(pool)
        Dim third As Pick = Take(pool)
        Give(pool, first)
        Give(pool, third)
        ' Lines are listed in ascending order whatever the release order. The second is still
        ' taken, hence 0,1,0.
        Assert.Equal("1,2,3|0,1,0", Info(pool))

        Dim counted As New PoolStats()
        pool.GetStats(counted)
        ' The PoolStats overload fills named fields: one Take reused the opened line and two were
        ' new.
        Assert.Equal({3, 2, 1}, {counted.TotalConnects, counted.NewConnects, counted.UsedAvailConnects})
        pool.ClearStats()
        pool.GetStats(counted)
        Assert.Equal(0, counted.TotalConnects)
        ' ClearStats also zeroes all eight positional counters.
        Assert.Equal(New Integer(7) {}, Stats(pool))
    End Sub

    <Fact>
    Public Sub ClosePoolFailsWaitersClosesAllAndReopens()
        Dim pool As PickPool = Opened(1, 1)
        ' A 20 s wait cannot end within Join(5000) on its own, so the waiter can only finish
        ' because ClosePool fails it. code is written by the lambda and read after Join.
        pool.MaxWaitTime = 20000
        Dim held As Pick = Take(pool)
        Dim code As Integer
        Dim waiter As New Thread(Sub()
                                     Dim pick As Pick = Nothing
                                     pool.GetConnection(pick, code, "")
                                 End Sub)
        waiter.IsBackground = True
        waiter.Start()
        Thread.Sleep(300)
        Assert.True(pool.ClosePool())
        Assert.True(waiter.Join(5000))
        Assert.Equal(1006, code)
        Assert.False(pool.PoolOpen)
        ' ClosePool also disconnects the connection the test still holds.
        Assert.False(held.dbConnected)
        Assert.True(Eventually(Function() Server.OpenConnections = 0))

        ' The same PickPool object can be opened again after ClosePool.
        Assert.True(pool.OpenPool("127.0.0.1", Server.Port, "mvsp", "secret", "SALES", "salespw", False, 1, 1), pool.StatusMessage)
        Assert.Equal("SALES", Account(Take(pool)))
    End Sub

    <Fact>
    Public Sub PoolLogGoesWhereTheConfigFileSays()
        ' The logger reads its log folder from this file in the temp directory. The file holds
        ' only the folder path.
        Dim config As String = Path.Combine(Path.GetTempPath(), "MSVP_VBClientLogConfig.ini")
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Try
            File.Delete(config)
            Opened(1, 1).ClosePool()
            ' With no config file, nothing is written to the folder.
            Assert.Empty(Directory.GetFiles(folder))

            File.WriteAllText(config, folder)
            Opened(1, 1).ClosePool()
            Dim log As String = Path.Combine(folder, "MSVP_VBClient.log")
            Assert.Contains("OpenPool()_Start", File.ReadAllText(log))

            ' After a restart, a log over 200 MiB is rotated past the ".1" of the earlier run.
            File.WriteAllText(log & ".1", "earlier")
            ' SetLength makes the log over 200 MiB without writing any content.
            Using big As FileStream = File.OpenWrite(log)
                big.SetLength(201L * 1024 * 1024)
            End Using
            ' A new PoolLogger reads the config again as a restart would. Its first Log rotates,
            ' moving the old .1 to .2 and starting the log empty.
            Dim restarted As New PoolLogger()
            restarted.readAndSetLogPath()
            Assert.True(restarted.Log("after restart"))
            Assert.Equal("earlier", File.ReadAllText(log & ".2"))
            Assert.Equal("after restart" & vbCrLf, File.ReadAllText(log))
        Finally
            File.Delete(config)
            ' The shared logger re-reads the now-deleted config, so later tests do not log into
            ' the removed folder.
            PoolLogger.GetInstance.readAndSetLogPath()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub PooledConnectionReconnectsAfterForceClose()
        Dim pool As PickPool = Opened(1, 1)
        Dim pick As Pick = Take(pool)
        ' With a 1 s ForceCloseTimeout, the SLEEP rule called with "4" runs past the timeout and
        ' returns "" with 2031. The pooled connection is reconnected and still logged to SALES.
        pick.ForceCloseTimeout = 1
        pick.ruleModule = "SLEEP"
        Assert.Equal("", pick.MvCall("4"))
        Assert.Equal(2031, pick.statusCode)
        Assert.True(pick.dbConnected)
        Assert.Equal("SALES", Account(pick))
    End Sub
End Class
