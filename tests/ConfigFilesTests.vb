Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConfigFilesTests
    ''' <summary>
    ''' SlowConnectTests also edits config.xml in this folder, and parallel test runs are turned off
    ''' for the assembly, so these file edits do not overlap.
    ''' </summary>
    Friend Shared ReadOnly Dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelraVo", "MVSP")

    <Fact>
    Public Sub NewPickWritesMissingFilesAndTakesMessagesFromThem()
        ' Deleting all three files first shows that constructing a Pick writes each missing one.
        For Each name In {"config.xml", "messages.xml", "connect.xml"}
            File.Delete(Path.Combine(Dir, name))
        Next

        Dim pick As New Pick()
        For Each name In {"config.xml", "messages.xml", "connect.xml"}
            Assert.True(File.Exists(Path.Combine(Dir, name)), name)
        Next

        Dim messages As String = Path.Combine(Dir, "messages.xml")
        ' The edited text must be what FileRead reports with code 2012 on a Pick that never
        ' connected, so the message is taken from messages.xml when the Pick is built.
        File.WriteAllText(messages, File.ReadAllText(messages).Replace("Not connected to Database", "Not connected (edited)"))
        pick = New Pick()
        Assert.Equal("", pick.FileRead("MD", "X"))
        Assert.Equal(2012, pick.statusCode)
        Assert.Equal("Not connected (edited)", pick.statusMessage)
        ' Deleting the edited file lets the next Pick write it afresh.
        File.Delete(messages)
    End Sub
End Class

''' <summary>The slow connect, driven by config.xml and connect.xml, against the stand-in.</summary>
Public Class SlowConnectTests
    Inherits StandInTest

    <Fact>
    Public Sub SlowConnectReportsTheConnectXmlErrorOfTheBanner()
        Dim config As String = Path.Combine(ConfigFilesTests.Dir, "config.xml")
        Dim pick As New Pick()
        ' The first Pick makes sure config.xml exists before a turboconnect element set to No is
        ' added to it; the Finally deletes the file so that later tests get a newly written one.
        File.WriteAllText(config, File.ReadAllText(config).Replace("</Configuration>", "<turboconnect>No</turboconnect></Configuration>"))
        Start()
        Try
            ' The same 2004 error is expected whether connect.xml is present or, on the second
            ' pass, deleted.
            For Each connectXml In {False, True}
                If connectXml Then
                    File.Delete(Path.Combine(ConfigFilesTests.Dir, "connect.xml"))
                End If
                pick = New Pick()
                Assert.False(pick.Connect("127.0.0.1", Server.Port, "mvsp", "secret"))
                Assert.Equal(2004, pick.statusCode)
                Assert.Equal("Cannot connect to D3 Socket Server Process", pick.statusMessage)
            Next
        Finally
            File.Delete(config)
        End Try
    End Sub
End Class
