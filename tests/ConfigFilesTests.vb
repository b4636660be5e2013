Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConfigFilesTests
    <Fact>
    Public Sub NewPickWritesMissingFilesAndTakesMessagesFromThem()
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelraVo", "MVSP")
        For Each name In {"config.xml", "messages.xml", "connect.xml"}
            File.Delete(Path.Combine(dir, name))
        Next

        Dim pick As New Pick()
        For Each name In {"config.xml", "messages.xml", "connect.xml"}
            Assert.True(File.Exists(Path.Combine(dir, name)), name)
        Next

        Dim messages As String = Path.Combine(dir, "messages.xml")
        File.WriteAllText(messages, File.ReadAllText(messages).Replace("Not connected to Database", "Not connected (edited)"))
        pick = New Pick()
        Assert.Equal("", pick.FileRead("MD", "X"))
        Assert.Equal(2012, pick.statusCode)
        Assert.Equal("Not connected (edited)", pick.statusMessage)
        File.Delete(messages)
    End Sub

    <Fact>
    Public Sub SlowConnectReportsTheConnectXmlErrorOfTheBanner()
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelraVo", "MVSP")
        Dim config As String = Path.Combine(dir, "config.xml")
        Dim pick As New Pick()
        File.WriteAllText(config, File.ReadAllText(config).Replace("</Configuration>", "<turboconnect>No</turboconnect></Configuration>"))
        Dim server As New MvspServer()
        server.AddUser("mvsp:secret")
        server.Start()
        Try
            For Each connectXml In {False, True}
                If connectXml Then
                    File.Delete(Path.Combine(dir, "connect.xml"))
                End If
                pick = New Pick()
                Assert.False(pick.Connect("127.0.0.1", server.Port, "mvsp", "secret"))
                Assert.Equal(2004, pick.statusCode)
                Assert.Equal("Cannot connect to D3 Socket Server Process", pick.statusMessage)
            Next
        Finally
            server.Stop()
            File.Delete(config)
        End Try
    End Sub
End Class
