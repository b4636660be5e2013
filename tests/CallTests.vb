Imports System.IO
Imports System.Threading

Public Class CallTests
    Inherits StandInTest

    ''' <summary>
    ''' Characters 254 and 253 are built into the strings sent to UPCASE, and the asserts expect
    ''' both back in the same places while only the letters are upper-cased.
    ''' </summary>
    Private Shared ReadOnly AM As Char = ChrW(254)
    Private Shared ReadOnly VM As Char = ChrW(253)

    <Fact>
    Public Sub MvCallWithADynamicArray()
        Dim pick As Pick = Connected()
        pick.ruleModule = "UPCASE"
        Assert.Equal("AB" & AM & "CD" & VM & "EF", pick.MvCall("ab" & AM & "cd" & VM & "ef"))
        ' A 1100-character part followed by one more part checks that a long argument comes back
        ' whole, with the 254 separator still between the parts.
        Assert.Equal(New String("A"c, 1100) & AM & "Z", pick.MvCall(New String("a"c, 1100) & AM & "z"))

        ' With ABORT the call returns an empty string, and the text passed in comes back as the
        ' status message beside code 2009.
        pick.ruleModule = "ABORT"
        Assert.Equal("", pick.MvCall("stopped here"))
        Assert.Equal(2009, pick.statusCode)
        Assert.Equal("stopped here", pick.statusMessage)
    End Sub

    <Fact>
    Public Sub MvSubWithParameters()
        Dim pick As Pick = Connected()
        Dim subroutine As Pick.mvSubroutine = pick.MvSub("UPCASE", 3)
        Assert.Equal("UPCASE", subroutine.GetName)
        ' Three slots were asked for, so indexes 0 to 2 are filled; the CR/LF pair and bare LF in
        ' slot 1 must come back intact, while the character 255 in slot 2 is expected to be gone
        ' afterwards.
        subroutine.SetArgs(0, "abc")
        subroutine.SetArgs(1, "line1" & vbCrLf & "line2" & vbLf)
        subroutine.SetArgs(2, "x" & ChrW(255) & "y")
        Assert.True(subroutine.MvCall())
        Assert.Equal("ABC", subroutine.GetArgs(0))
        Assert.Equal("LINE1" & vbCrLf & "LINE2" & vbLf, subroutine.GetArgs(1))
        Assert.Equal("XY", subroutine.GetArgs(2))

        subroutine = pick.MvSub("UPCASE", 2)
        subroutine.SetArgs(0, New String("b"c, 1100))
        Assert.True(subroutine.MvCall())
        Assert.Equal(New String("B"c, 1100), subroutine.GetArgs(0))
        ' Slot 1 was never set, so it reads back as an empty string after the call.
        Assert.Equal("", subroutine.GetArgs(1))

        subroutine = pick.MvSub("ABORT", 1)
        subroutine.SetArgs(0, "bad input")
        Assert.False(subroutine.MvCall())
        Assert.Equal(2009, pick.statusCode)
        Assert.Equal("bad input", pick.statusMessage)

        ' Asking for 11 arguments, or for an empty name, throws before any call is made, and the
        ' status code tells the two cases apart.
        Assert.ThrowsAny(Of Exception)(Function() pick.MvSub("UPCASE", 11))
        Assert.Equal(2025, pick.statusCode)
        Assert.ThrowsAny(Of Exception)(Function() pick.MvSub("", 1))
        Assert.Equal(2024, pick.statusCode)
    End Sub

    <Fact>
    Public Sub NetEventStartsTheNamedProgram()
        ' A fresh empty folder becomes TMPDIR, so exactly one file appearing in it shows that the
        ' program named by the argument was started; the Finally restores TMPDIR and removes the
        ' folder even when an assert fails.
        Dim traces As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(traces)
        Dim tmpdir As String = Environment.GetEnvironmentVariable("TMPDIR")
        Environment.SetEnvironmentVariable("TMPDIR", traces)
        Try
            Dim pick As Pick = Connected()
            pick.ruleModule = "CALLWAPP"
            Assert.Equal("/usr/bin/mktemp", pick.MvCall("/usr/bin/mktemp"))
            ' Eventually polls because the started program runs apart from the call, which has
            ' already returned its argument.
            Assert.True(Eventually(Function() Directory.GetFiles(traces).Length = 1))
        Finally
            Environment.SetEnvironmentVariable("TMPDIR", tmpdir)
            Directory.Delete(traces, True)
        End Try
    End Sub

    <Fact>
    Public Sub ForceCloseEndsALongCall()
        Dim pick As Pick = Connected()
        ' With a ForceCloseTimeout of 1, a SLEEP of 4 is cut short: the call returns empty, code
        ' 2031 is set and the session is no longer connected.
        pick.ForceCloseTimeout = 1
        pick.ruleModule = "SLEEP"
        Assert.Equal("", pick.MvCall("4"))
        Assert.Equal(2031, pick.statusCode)
        Assert.False(pick.dbConnected)

        pick = Connected()
        ' Here ForceClose is set from another thread half a second into the call; the thread is a
        ' background one, so it cannot keep the test process alive.
        Dim closer As New Thread(Sub()
                                     Thread.Sleep(500)
                                     pick.ForceClose = True
                                 End Sub)
        closer.IsBackground = True
        closer.Start()
        Dim subroutine As Pick.mvSubroutine = pick.MvSub("SLEEP", 1)
        subroutine.SetArgs(0, "4")
        Assert.False(subroutine.MvCall())
        Assert.Equal(2031, pick.statusCode)
        Assert.False(pick.dbConnected)
    End Sub
End Class
