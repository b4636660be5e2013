''' <summary>
''' Where the library keeps its XML files, and who and what is connecting (sent with LOGON).
''' </summary>
Friend Module TIGRCommon
    Friend ReadOnly appDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Friend ReadOnly xmlFileDir As String = appDir & "\WelraVo\MVSP\"
    Friend ReadOnly localusername As String = Environment.UserName
    Friend ReadOnly localhostname As String = Environment.MachineName
    Friend ReadOnly appname As String = AppDomain.CurrentDomain.FriendlyName
End Module
