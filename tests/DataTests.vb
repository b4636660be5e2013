Imports System.Threading

Public Class DataTests
    Inherits StandInTest

    Private Shared ReadOnly AM As Char = ChrW(254)
    Private Shared ReadOnly VM As Char = ChrW(253)

    ''' <summary>
    ''' Connects and creates the named file by command, failing the test if the create is refused,
    ''' so that each test starts with a file it can write to.
    ''' </summary>
    Private Function WithFile(ByVal fileName As String) As Pick
        Dim pick As Pick = Connected()
        Assert.True(pick.Execute("CREATE-FILE " & fileName))
        Return pick
    End Function

    <Fact>
    Public Sub ItemsAreWrittenReadAndDeleted()
        Dim pick As Pick = WithFile("ORDERS")
        Dim body As String = "Smith" & AM & "12" & VM & "13" & AM & "open"
        Assert.True(pick.FileWrite("ORDERS", "1", body))
        Assert.Equal(body, pick.FileRead("ORDERS", "1"))
        ' FileReadv with attribute 2 returns that attribute whole, including its 253 separator;
        ' attribute 0 returns the item id.
        Assert.Equal("12" & VM & "13", pick.FileReadv("ORDERS", "1", 2))
        Assert.Equal("1", pick.FileReadv("ORDERS", "1", 0))

        ' Writing attribute 3 replaces open with closed, and attribute -1 appends a new attribute
        ' after the last one.
        pick.FileWritev("ORDERS", "1", "closed", 3)
        pick.FileWritev("ORDERS", "1", "note", -1)
        Assert.Equal("Smith" & AM & "12" & VM & "13" & AM & "closed" & AM & "note", pick.FileRead("ORDERS", "1"))

        ' An item of over 1500 characters must be written with status 0 and read back unchanged.
        Dim large As String = New String("x"c, 1500) & AM & "end"
        pick.FileWrite("ORDERS", "large", large)
        Assert.Equal(0, pick.statusCode)
        Assert.Equal(large, pick.FileRead("ORDERS", "large"))

        ' Reading a deleted item gives an empty string, a non-zero code and a message containing
        ' not on file; reading from a missing file gives a message that names the file.
        pick.FileDelete("ORDERS", "1")
        Assert.Equal("", pick.FileRead("ORDERS", "1"))
        Assert.NotEqual(0, pick.statusCode)
        Assert.Contains("not on file", pick.statusMessage)
        Assert.Equal("", pick.FileRead("NOSUCH", "1"))
        Assert.Contains("NOSUCH", pick.statusMessage)

        ' A 2.0 server has the features of every 1.x version.
        Server.Version = "2.0.1"
        ' The large item is read through a new connection opened after the version change, and
        ' attribute 2 of it is end.
        Assert.Equal("end", Connected().FileReadv("ORDERS", "large", 2))
    End Sub

    <Fact>
    Public Sub LocksOfOneSessionStopAnother()
        Dim first As Pick = WithFile("ORDERS")
        Dim second As Pick = Connected()
        first.FileWrite("ORDERS", "1", "a")
        ' Tries a locking read from the second session and reports whether it was refused as
        ' locked; when the read succeeds, the lock is released at once so the next probe starts
        ' from the same state.
        Dim lockedForSecond As Func(Of Boolean) = Function()
                                                      second.FileReadu("ORDERS", "1")
                                                      Dim locked As Boolean = second.statusMessage.Contains("locked")
                                                      If Not locked Then
                                                          second.FileRelease("ORDERS", "1")
                                                      End If
                                                      Return locked
                                                  End Function

        Assert.Equal("a", first.FileReadu("ORDERS", "1"))
        Assert.True(lockedForSecond())
        Assert.Contains("locked", second.statusMessage)
        ' A plain write from the second session is refused as well while first holds the lock, and
        ' the item keeps its old value.
        second.FileWrite("ORDERS", "1", "b")
        Assert.NotEqual(0, second.statusCode)
        Assert.Equal("a", second.FileRead("ORDERS", "1"))

        ' After FileWriteu, FileWritevu and FileReadvu the item is still locked for second, and it
        ' stays locked until first calls FileRelease.
        first.FileWriteu("ORDERS", "1", "c")
        first.FileWritevu("ORDERS", "1", "d", 2)
        first.FileReadvu("ORDERS", "1", 1)
        Assert.True(lockedForSecond())
        first.FileRelease("ORDERS", "1")
        Assert.False(lockedForSecond())

        ' A plain FileWrite, and below a FileDelete, by the lock holder also frees the lock.
        first.FileReadu("ORDERS", "1")
        first.FileWrite("ORDERS", "1", "e")
        Assert.False(lockedForSecond())

        first.FileReadu("ORDERS", "1")
        first.FileDelete("ORDERS", "1")
        Assert.False(lockedForSecond())

        ' Closing the connection drops its locks; Eventually allows time for the server to see the
        ' close.
        first.FileReadu("ORDERS", "1")
        first.CloseConnection()
        Assert.True(Eventually(Function() Not lockedForSecond()))
    End Sub

    <Fact>
    Public Sub SelectListIsReadToItsEnd()
        Dim pick As Pick = WithFile("ORDERS")
        ' Items are written in the order 3, 1, 2, so the assert below shows that the select list
        ' returns them as 1, 2, 3.
        For Each written In {"3", "1", "2"}
            pick.FileWrite("ORDERS", written, "x")
        Next
        Assert.True(pick.FileSelect("ORDERS"))
        Dim ids As New List(Of String)
        ' One read is done before the loop because eol is checked after each read, so the empty
        ' result of the read that sets eol is never added.
        Dim id As String = pick.FileReadNext()
        While Not pick.eol
            ids.Add(id)
            id = pick.FileReadNext()
        End While
        Assert.Equal({"1", "2", "3"}, ids)

        pick.FileSelect("ORDERS")
        ' After clearselect the list is empty: the next read returns an empty string and sets eol.
        Assert.True(pick.clearselect())
        Assert.Equal("", pick.FileReadNext())
        Assert.True(pick.eol)
        Assert.True(pick.FileCacheRelease("ORDERS"))
        Assert.Equal(0, pick.statusCode)
    End Sub

    <Fact>
    Public Sub TransactionsCommitOrRollBack()
        Dim pick As Pick = WithFile("ORDERS")
        Dim other As Pick = Connected()
        pick.FileWrite("ORDERS", "1", "before")
        ' Writes inside the transaction are seen by this session but not by other; rollback
        ' restores before and removes item 2.
        Assert.False(pick.TransactionStatus())

        Assert.True(pick.TransactionBegin())
        Assert.True(pick.TransactionStatus())
        pick.FileWrite("ORDERS", "1", "during")
        pick.FileWrite("ORDERS", "2", "new")
        Assert.Equal("during", pick.FileRead("ORDERS", "1"))
        Assert.Equal("before", other.FileRead("ORDERS", "1"))
        Assert.True(pick.TransactionRollback())
        Assert.False(pick.TransactionStatus())
        Assert.Equal("before", pick.FileRead("ORDERS", "1"))
        Assert.Equal("", pick.FileRead("ORDERS", "2"))

        pick.TransactionBegin()
        pick.FileWrite("ORDERS", "2", "new")
        pick.FileDelete("ORDERS", "1")
        ' Commit makes both the new item and the delete visible to the other session.
        Assert.True(pick.TransactionCommit())
        Assert.Equal("new", other.FileRead("ORDERS", "2"))
        Assert.Equal("", other.FileRead("ORDERS", "1"))

        ' A second commit with no transaction open throws with exactly this message.
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() pick.TransactionCommit())
        Assert.Equal("No transaction is open", failure.Message)
    End Sub

    <Fact>
    Public Sub IndexIsWalkedInAttributeOrder()
        Dim pick As Pick = WithFile("ORDERS")
        pick.FileWrite("ORDERS", "1", "beta")
        pick.FileWrite("ORDERS", "2", "alpha")
        pick.FileWrite("ORDERS", "3", "beta")
        ' Traced through the asserts: with indexKey b, FileKey c lands on beta with item 1; n
        ' moves to item 3 under beta; two p calls reach alpha with item 2; and x with indexKey
        ' beta gives beta with item 1 again.
        Dim index As Pick.mvIndex = CType(pick.FileRoot("ORDERS", "a1"), Pick.mvIndex)

        index.indexKey = "b"
        index.FileKey("c"c)
        Assert.Equal({"beta", "1"}, {index.indexKey, index.itemId})
        index.FileKey("n"c)
        Assert.Equal({"beta", "3"}, {index.indexKey, index.itemId})
        index.FileKey("p"c)
        index.FileKey("p"c)
        Assert.Equal({"alpha", "2"}, {index.indexKey, index.itemId})
        index.indexKey = "beta"
        index.FileKey("x"c)
        Assert.Equal({"beta", "1"}, {index.indexKey, index.itemId})

        ' A key with no entry makes FileKey throw with code 2027, and the root can still be closed
        ' afterwards.
        index.indexKey = "gamma"
        Assert.ThrowsAny(Of Exception)(Sub() index.FileKey("c"c))
        Assert.Equal(2027, pick.statusCode)
        Assert.True(index.FileCloseRoot())

        ' FileRoot on a missing file throws with the file name in the message.
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() pick.FileRoot("NOSUCH", "a1"))
        Assert.Contains("NOSUCH", failure.Message)
    End Sub

    <Fact>
    Public Sub SecondCallWhileOneRunsGets2033()
        Dim pick As Pick = Connected()
        ' A SLEEP of 2 runs on its own thread, and half a second later the main thread sends
        ' another request on the same Pick while that call is still running.
        Dim sleeper As New Thread(Sub()
                                      Dim subroutine As Pick.mvSubroutine = pick.MvSub("SLEEP", 1)
                                      subroutine.SetArgs(0, "2")
                                      subroutine.MvCall()
                                  End Sub)
        sleeper.IsBackground = True
        sleeper.Start()
        Thread.Sleep(500)
        ' While the call runs, ExecuteQuery throws with the status message as its text, and
        ' FileRead returns empty; both set 2033.
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() pick.ExecuteQuery("LIST", "MD", "", "", "", ""))
        Assert.Equal(2033, pick.statusCode)
        Assert.Equal(pick.statusMessage, failure.Message)
        Assert.Equal("", pick.FileRead("MD", "X"))
        Assert.Equal(2033, pick.statusCode)
        ' Joining the sleeper makes sure the running call has finished before the test ends.
        Assert.True(sleeper.Join(10000))
    End Sub
End Class
