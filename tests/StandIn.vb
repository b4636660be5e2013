
''' <summary>
''' Starts the stand-in server in-process on a free loopback port with the user mvsp/secret and the
''' accounts SALES (password salespw) and OPEN, and stops it at the end of the test.
''' </summary>
Public MustInherit Class StandInTest
    Implements IDisposable

    Protected ReadOnly Server As New MvspServer()
    ''' <summary>Pools the test opened; they are closed at its end.</summary>
    Protected ReadOnly Pools As New List(Of PickPool)

    Protected Sub New()
        Server.AddUser("mvsp:secret")
        Server.AddAccount("SALES:salespw")
        Server.AddAccount("OPEN")
    End Sub

    ''' <summary>Starts the server once the test has set its licences or certificate.</summary>
    Protected Sub Start()
        Server.Start()
    End Sub

    Protected Function Connected() As Pick
        If Server.Port = 0 Then
            Start()
        End If
        Dim pick As New Pick()
        Assert.True(pick.Connect("127.0.0.1", Server.Port, "mvsp", "secret"), pick.statusMessage)
        Return pick
    End Function

    ''' <summary>Waits up to 5 s for the condition.</summary>
    Protected Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        While Not condition() AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pool As PickPool In Pools
            pool.ClosePool()
        Next
        Server.Stop()
    End Sub
End Class
