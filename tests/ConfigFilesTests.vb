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
End Class
