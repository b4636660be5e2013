Imports System.Xml
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Security.Authentication
Imports System.Threading
Imports System.Threading.Monitor
Imports System.Math

''' <summary>
''' This is the code that implements the MVSP.Pick object. This Will Be Inherited in the Wrapper Modules
''' </summary>
Public Class Pick

    '''<Summary>Holds the Name of the Rule Module to be executed</Summary>
    Dim intrulemodule As String = ""
    Const intServerError As Integer = 2009
    Dim versionDate As String = "17754"
    Dim configDoc As XmlDocument = New XmlDocument
    Dim msgDoc As XmlDocument = New XmlDocument
    Dim conDoc As XmlDocument = New XmlDocument
    Dim xmlConfigFile As String = TIGRCommon.xmlFileDir & "config.xml"
    Dim xmlMsgFile As String = TIGRCommon.xmlFileDir & "messages.xml"
    Dim xmlConnectFile As String = TIGRCommon.xmlFileDir & "connect.xml"
    Dim confignd As XmlElement
    Dim messagend As XmlElement
    Dim connectnd As XmlElement
    Dim intRC As Integer
    Dim intEol As Boolean
    Dim intFileErr As String
    Dim resultset As Object
    Dim ConnectSearch(50) As String
    Dim ConnectTerminate(50) As String
    Dim ConnectError(50) As String
    Dim ReadDataBuffer As String = ""
    Dim SetConnectXMLPos As Integer = 0
    Dim intStatusMessage As String = ""
    Dim intStatusCode As Integer
    Dim intDBConnected As Boolean = False
    Dim intNegotiationExpired As Boolean = False
    Dim intPlatform As String = ""
    Dim turbomode As Boolean = False
    Dim intAQLoptions As String = ""
    Dim m_receiveTimeout As Integer = 10000

    Dim mvspfunctions As New Functions

    Dim intConnectedPib As Integer = 0
    Dim intServerVersion As String = ""
    Dim intCapturing As String = ""
    Dim intReturning As String = ""
    Dim intData As String = ""
    Dim intSoftwareSerialNo As String = ""
    Dim intEnv As String = ""
    Dim internalResultSet As New ArrayList
    Dim internalRSRow As Integer
    Dim internalRSCount As Integer
    Dim internalRSCurrentRow As Integer
    Dim internalRSColumnNames As String
    Dim internalNegotiationTimeout As Integer = 3
    Dim internalConnectionTimeout As Integer = 10

    'Control Feature variables which are set depending on the version number of the server
    Friend ai35122 As Boolean = False
    Friend ai35456 As Boolean = False
    Friend ai35867 As Boolean = False
    Friend mvsp832 As Boolean = False
    Friend PingCmdSupported As Boolean = False

    Dim internalErrorMsgBox As Boolean = True
    Dim bSsl As Boolean = False
    Dim connectLicenseType As eLicenseType = eLicenseType.LicenseTypeUser
    Dim bWcf As Boolean = False
    Dim wcflHelper As Object = Nothing
    Dim wcflType As Type = Nothing

    Private Const SslCertificate_Issuer As String = "SSLeay/rsa test"
    Private Const SslCertificate_Subject As String = "SSLeay demo server"

    Dim CheckPoolingSupportedListId As String = "MVSP-LIST"
    Dim CheckPoolingSupportedListItem As String = "va" & ChrW(254) & "aa" & ChrW(253) & "57" & ChrW(254) & "b"
    Dim CheckPoolingSupportedListStmt As String = "MVSP-LIST MD 'MD' A0 CONV " & Chr(34) & "F;C8;(U7C)" & Chr(34) & " (IHCN"
    Dim ValidConnectStmt As String = "TIME"
    Dim PingCmd As String = "PING"

    Private Const intCheckAliveSocket_Timeout As Integer = 2000
    Private Const intCheckAliveSocket_MinSleep As Integer = 5
    Private Const intCheckAliveSocket_MaxSleep As Integer = 50
    Private Const intCheckAliveSocket_AdjSleep As Integer = 2

    Friend WithEvents connectionTimer As New System.Timers.Timer
    Friend WithEvents negotiationTimer As New System.Timers.Timer
    Dim MVSPLogFlag As Boolean = False
    Dim clientversion As String = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString()

    Friend ns As NetworkStream
    Friend sslStream As SslStream = Nothing
    Friend tcpcli As TcpClient
    Dim m_mvBaseAutoConnect As Boolean = False
    Dim mdebug As Boolean = False
    Dim isBlockReadSupported As Boolean = False
    Dim minBlockReadSize As Integer = 1024
    Dim m_forceClose As Boolean = False
    Dim m_forceCloseTimeout As Integer = 0
    Dim m_forceCloseInterrupted As Boolean = False
    Dim m_PingCheckInterrupted As Boolean = False
    Dim m_inUse As Boolean = False
    Dim m_MVSPLock As Object = Nothing
    Dim m_mvspPickPool As PickPool = Nothing
    Dim m_PickPoolIdleTimeStamp As DateTime = DateTime.Now
    Public Delegate Function ValidateCertificateFunction(certificate As X509Certificate) As Boolean
    Dim m_ValidateCertFunction As ValidateCertificateFunction = Nothing
    Dim m_eValidateCertLevel As eValidateCertLevel = eValidateCertLevel.ValidateCertLevelIgnore
    Dim m_ValidateCertFile As String = ""
    Dim m_ValidateCertPassword As String = ""
    Dim m_ValidateCertCollection As X509Certificate2Collection = Nothing
    Dim m_nValidateCertCounter As Integer = -1
    Dim m_bValidateCertReceived As Boolean = False

    ''' <summary>
    ''' sets the rule module to be executed
    ''' </summary>
    ''' <value>the rule module to be executed</value>
    ''' <returns>rule module</returns>
    Public Property ruleModule() As String
        Get
            Return intrulemodule
        End Get
        Set(ByVal value As String)
            intrulemodule = value
        End Set
    End Property

    ''' <summary>
    ''' exectes the rulemodule defined in Sub with up to 9 parameters
    ''' </summary>
    ''' <value>12 fields in 1 variable parameters passed to the sub delimited by <fm></value>
    ''' <returns>url or Error code and Error message in the case of an error</returns>
    Public Function MvCall(ByVal arrayIn As String) As String
        ' Call the subroutine module and pass up to 9 parameters
        Dim strsend As String
        Dim strrec As String
        Dim resultls As String
        Dim errmsg As String
        Dim success As Boolean = False
        Dim UseBlockWrite As Boolean = False
        Dim BlockSize As Integer

        SetErrorCode(0)

        'Check connection is still online
        If Me.dbConnected = False Then
            SetErrorCode(2012)
            Return ""
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If SetInUse(True) = False Then
            SetErrorCode(2033)
            Return ""
        End If

        MvCall = ""


        'Ensure fields has been defined
        If intrulemodule = "" Then
            SetErrorCode(2024)
            SetInUse(False)
            Return ""
        End If

        Const ctrlFM As Char = ChrW(254)

        'Prepare the strings for sending to the server
        strsend = ""
        resultls = ""

        'Build the String
        strsend = "CALL "
        If Me.isBlockReadSupported = True And Me.minBlockReadSize >= 0 Then
            ' Check if arrayIn is large enough to require block write
            If arrayIn.Length > Me.minBlockReadSize Then
                UseBlockWrite = True
                strsend = "CALLB "
            End If
        End If
        strsend = strsend & intrulemodule & ctrlFM
        ' Only add arrayIn to strsend if it is not a block
        If Not UseBlockWrite Then
            strsend = strsend & arrayIn
        End If
        If SendData(strsend) Then 'Send the data

            'Read any returned Data
            If UseBlockWrite Then
                ' Send block read start command
                BlockSize = System.Text.Encoding.GetEncoding(0).GetBytes(arrayIn).Length
                SendData("1 " & BlockSize)

                ' Get response to block read start command
                strrec = ReadData(False)
                If m_forceCloseInterrupted Then
                    ' Got force close or timeout 
                Else
                    strrec = StripProtocol(strrec)

                    'Check if response is "RS n" where n is the size of the block being sent
                    If strrec = "RS " & BlockSize Then
                        ' Send the block
                        SendDataBlock(arrayIn)

                        ' Get the response to the block_write
                        strrec = ReadData(False)
                        If m_forceCloseInterrupted Then
                            ' Got force close or timeout 
                        Else
                            strrec = StripProtocol(strrec)

                            'Check if response is "RC n" where n is the size of the block being sent
                            If strrec = "RC " & BlockSize Then
                                'get the normal response
                                resultls = ReadData(False)
                                If intDBConnected And Not m_forceCloseInterrupted Then
                                    success = True
                                Else
                                    If Not m_forceCloseInterrupted Then
                                        SetErrorCode(2020)
                                    End If
                                End If
                            Else
                                'the response does not match so return error 2030
                                SetErrorCode(2030)
                                intStatusMessage = strrec
                            End If
                        End If
                    Else
                        'the response does not match so return error 2029
                        SetErrorCode(2029)
                        intStatusMessage = strrec
                    End If
                End If
            Else
                ' SendData worked so read normal response
                resultls = ReadData(False)
                If intDBConnected And Not m_forceCloseInterrupted Then
                    success = True
                Else
                    If Not m_forceCloseInterrupted Then
                        SetErrorCode(2020)
                    End If
                End If
            End If
        Else
            'Send Failed
            SetErrorCode(2020)
        End If

        If success = True Then
            resultls = StripProtocol(resultls)

            'Now process the events and refresh the picklist
            Dim netevents As String
            netevents = ""
            netevents = mvspfunctions.Extract(resultls, 1)
            errmsg = mvspfunctions.Extract(resultls, 2)

            resultls = mvspfunctions.Delete(resultls, 1)
            resultls = mvspfunctions.Delete(resultls, 1)

            If intStatusCode = intServerError Then
                resultls = "" 'Subroutine aborted so trash returned data
            Else
                'now process the changed data in netevents
                ProcessNetEvents(netevents)
            End If

            MvCall = resultls
            strsend = Nothing
            resultls = Nothing
            netevents = Nothing
        Else
            'Send Failed So abort data
            MvCall = ""
        End If
        SetInUse(False)
    End Function

    'Processes the NET EVENTS passed back to the application from D3 or Java
    'defined by MvCall, MvffCall, MvCallonDelete and MvCallonWrite
    Friend Function ProcessNetEvents(ByVal netevents As String) As Boolean
        'Split the different events
        ProcessNetEvents = True
        'character code x FD (253) >>>> character code x FE (254)
        netevents = netevents.Replace(ChrW(&HFD), ChrW(&HFE))
        'character code x FC (252) >>>> character code x FD (253)
        netevents = netevents.Replace(ChrW(&HFC), ChrW(&HFD))
        Try
            Dim i As Integer = 0
            Dim eventcmd As String = ""
            Dim eventlist As String = ""
            Dim events As String()
            events = netevents.Split(ChrW(254))
            For i = 0 To events.GetUpperBound(0)
                'run Calls to other Applications
                eventlist = mvspfunctions.Extract(events(i), 1, 1)
                eventcmd = mvspfunctions.Extract(events(i), 1, 2)
                If eventlist.Length > 0 And eventcmd.Length > 0 Then
                    If eventlist = "CALLWAPP" Then
                        Dim callprocess As New Process
                        Dim callinfo As New ProcessStartInfo(eventcmd, "")
                        callinfo.UseShellExecute = False
                        callinfo.RedirectStandardOutput = False
                        callprocess.StartInfo = callinfo
                        callprocess.Start()
                    End If
                End If
            Next
            events = Nothing
            i = Nothing
            eventcmd = Nothing
            eventlist = Nothing
        Catch ex As Exception
            ProcessNetEvents = False
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error launching application")
        End Try
    End Function

    '--------------------------------------------------------------------
    ' load() returns TRUE if success, else returns FALSE
    '--------------------------------------------------------------------
    Private Function Load() As Boolean

        ' Try to load config.xml, 
        ' if not found create config.xml, then load again
        '--------------------------------------------------------------------
        Dim loadResult As Boolean

        Try
            configDoc.Load(xmlConfigFile)
            loadResult = LoadData()
        Catch ex As Exception
            Try
                loadResult = CreateConfigXml()
            Catch ex2 As Exception
                Return False
            End Try

            Try
                configDoc.Load(xmlConfigFile)
                loadResult = LoadData()
            Catch ex2 As Exception
                Return False
            End Try
        End Try

        If Not loadResult Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function GetConfigXml(ByVal parameter As String) As String
        GetConfigXml = ""
        Try
            confignd = configDoc.DocumentElement.Item(parameter)
            If Not (confignd Is Nothing) Then
                GetConfigXml = confignd.InnerText
            Else
                GetConfigXml = "*Not Exist*"
            End If
        Catch ex As Exception
            GetConfigXml = "*Not Exist*"
        End Try
    End Function

    Private Function GetMessageXml(ByVal parameter As Integer) As String
        GetMessageXml = ""
        Try
            messagend = msgDoc.DocumentElement.Item("M" & parameter)
            If Not (messagend Is Nothing) Then
                GetMessageXml = messagend.InnerText
            Else
                GetMessageXml = "*Not Exist*"
            End If
        Catch ex As Exception
            GetMessageXml = "*Not Exist*"
        End Try
    End Function

    Private Function GetConnectXml(ByVal parameter As String) As String
        GetConnectXml = ""
        Try
            connectnd = conDoc.DocumentElement.Item(parameter)
            If Not (connectnd Is Nothing) Then
                GetConnectXml = connectnd.InnerText
            Else
                GetConnectXml = "*Not Exist*"
            End If
        Catch ex As Exception
            GetConnectXml = "*Not Exist*"
        End Try
    End Function

    '--------------------------------------------------------------------
    ' LoadData()   Check xml file version number and update files if not
    '              current.  Returns TRUE if success, else FALSE
    '
    '--------------------------------------------------------------------

    Private Function LoadData() As Boolean

        Dim strarray As String

        'Load information from Xml
        '--------------------------------------------------------------------
        ' Get Config Date to check if we need to update any files
        '--------------------------------------------------------------------
        If CInt(GetConfigXml("versiondate")) < CInt(versionDate) Then

            ' Update files. Returns FALSE if error
            '---------------------------------------------------------
            If Not UpdateAllFiles() Then Return False
            configDoc.Load(xmlConfigFile)
        End If

        'Get Config Data
        '--------------------------------------------------------------------
        ' Check if the messagefile node exists (it may not if an old 
        '   version of config.xml existed and did not get updated above), 
        '   and if not create it and update config.xml
        '--------------------------------------------------------------------
        If GetConfigXml("messagefile") = "*Not Exist*" Then

            ' Create message.xml.  Returns FALSE if can't open for write
            '---------------------------------------------------------
            If Not CreateMessageXml() Then Return False

            Try
                confignd = configDoc.CreateNode(XmlNodeType.Element, "", "messagefile", "")
                confignd.InnerText = xmlMsgFile
                configDoc.DocumentElement.AppendChild(confignd)
                configDoc.Save(xmlConfigFile)

            Catch ex As Exception
                'probably rights related but will use default messagefile
            End Try

        End If

        'Load Message Data
        '--------------------------------------------------------------------
        Try
            msgDoc.Load(xmlMsgFile)

        Catch ex As Exception
            CreateMessageXml()

            ' Try to load messages.xml. Return FALSE if error
            '---------------------------------------------------------
            Try
                msgDoc.Load(xmlMsgFile)
            Catch ex2 As Exception
                Return False
            End Try
        End Try

        'Load information from connect.xml
        'create and populate array
        '--------------------------------------------------------------------
        Try
            conDoc.Load(xmlConnectFile)
            Dim i As Integer
            strarray = ""
            For i = 0 To 49
                strarray = GetConnectXml("S" & i)
                If strarray = "*Not Exist*" Then
                    Exit For
                End If
                setConnectPos = i
                setConnectXML = "S" & strarray
                strarray = GetConnectXml("T" & i)
                If strarray = "*Not Exist*" Then
                    Exit For
                End If
                setConnectXML = "T" & strarray
                strarray = GetConnectXml("E" & i)
                If strarray = "*Not Exist*" Then
                    Exit For
                End If
                setConnectXML = "E" & strarray
            Next
        Catch ex As Exception
            CreateConnectXml()
            ' Try to load connect.xml. Return FALSE if error
            '---------------------------------------------------------
            Try
                conDoc.Load(xmlConnectFile)
                Dim i As Integer
                strarray = ""
                For i = 0 To 49
                    strarray = GetConnectXml("S" & i)
                    If strarray = "*Not Exist*" Then
                        Exit For
                    End If
                    setConnectPos = i
                    setConnectXML = "S" & strarray
                    strarray = GetConnectXml("T" & i)
                    If strarray = "*Not Exist*" Then
                        Return False
                    End If
                    setConnectPos = i
                    setConnectXML = "T" & strarray
                    strarray = GetConnectXml("E" & i)
                    If strarray = "*Not Exist*" Then
                        Exit For
                    End If
                    setConnectXML = "E" & strarray
                Next
            Catch ex2 As Exception
                Return False
            End Try
        End Try

        Return True

    End Function

    '--------------------------------------------------------------------
    Private Function CreateMessageXml() As Boolean
        '--------------------------------------------------------------------

        Dim writer As StreamWriter

        ' Create or recreate message.xml
        '---------------------------------------------------------

        Try
            writer = File.CreateText(xmlMsgFile)
            writer.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>")
            writer.WriteLine("<Configuration>")
            writer.WriteLine("<M2000>Invalid Hostname</M2000>")
            writer.WriteLine("<M2001>Invalid port number (2048-65535)</M2001>")
            writer.WriteLine("<M2002>Invalid username/password</M2002>")
            writer.WriteLine("<M2003>MVSP Database missing / MVSP user missing</M2003>")
            writer.WriteLine("<M2004>Cannot connect to D3 Socket Server Process</M2004>")
            writer.WriteLine("<M2005>D3 is not running</M2005>")
            writer.WriteLine("<M2006>No database lines / licenses available or database unavailable</M2006>")
            writer.WriteLine("<M2007>Cannot connect to a Pick Data Provider for .NET server process</M2007>")
            writer.WriteLine("<M2008>Error in interface to d3iphelper.dll or d3wcfhelper.dll for Enterprise licensing</M2008>")
            writer.WriteLine("<M2009>Server Side Error</M2009>")
            writer.WriteLine("<M2010>Rule Module name not set</M2010>")
            writer.WriteLine("<M2011>AQL Query String not set</M2011>")
            writer.WriteLine("<M2012>Not connected to Database</M2012>")
            writer.WriteLine("<M2013>Unable to locate returned data</M2013>")
            writer.WriteLine("<M2014></M2014>")
            writer.WriteLine("<M2015></M2015>")
            writer.WriteLine("<M2016></M2016>")
            writer.WriteLine("<M2017></M2017>")
            writer.WriteLine("<M2018></M2018>")
            writer.WriteLine("<M2019>No available database licenses</M2019>")
            writer.WriteLine("<M2020>Connection to server lost</M2020>")
            writer.WriteLine("<M2021>No valid connection</M2021>")
            writer.WriteLine("<M2022>Filename cannot be null</M2022>")
            writer.WriteLine("<M2023>Index cannot be null</M2023>")
            writer.WriteLine("<M2024>Rule module name cannot be null</M2024>")
            writer.WriteLine("<M2025>Number of parameters cannot be less than 0 or greater than 9</M2025>")
            writer.WriteLine("<M2026>Invalid parameter number specified</M2026>")
            writer.WriteLine("<M2027>End of Index reached</M2027>")
            writer.WriteLine("<M2028>Missing or invalid d3wcfhelper.dll file for Enterprise licensing</M2028>")
            writer.WriteLine("<M2029>Unexpected response from block read start</M2029>")
            writer.WriteLine("<M2030>Unexpected response from block read complete</M2030>")
            writer.WriteLine("<M2031>Got force close or timeout</M2031>")
            writer.WriteLine("<M2032>Got force close or timeout and attempt to reconnect failed</M2032>")
            writer.WriteLine("<M2033>MVSP.Pick object is currently being used</M2033>")
            writer.WriteLine("</Configuration>")
            writer.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    '--------------------------------------------------------------------
    Private Function CreateConnectXml() As Boolean
        '--------------------------------------------------------------------

        Dim writer As StreamWriter

        ' Create or recreate connect.xml
        '---------------------------------------------------------

        Try
            writer = File.CreateText(xmlConnectFile)
            writer.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>")
            writer.WriteLine("<Configuration>")
            writer.WriteLine("<S0>Welcome to the mvBase telnet server.</S0>")
            writer.WriteLine("<T0>You are connected to line </T0>")
            writer.WriteLine("<E0></E0>")
            writer.WriteLine("<S1>ERROR: Bad Account or Account Password</S1>")
            writer.WriteLine("<T1>ERROR: Bad Account or Account Password</T1>")
            writer.WriteLine("<E1>2003</E1>")
            writer.WriteLine("<S2>USER-ID?</S2>")
            writer.WriteLine("<T2>USER-ID?</T2>")
            writer.WriteLine("<E2>2003</E2>")
            writer.WriteLine("<S3>unavailable on Server</S3>")
            writer.WriteLine("<T3>unavailable on Server</T3>")
            writer.WriteLine("<E3>2006</E3>")
            writer.WriteLine("<S4>PickDP Server</S4>")
            writer.WriteLine("<T4>PickDP Server</T4>")
            writer.WriteLine("<E4>2007</E4>")
            writer.WriteLine("<S5>D3 Socket Server</S5>")
            writer.WriteLine("<T5>D3 Socket Server</T5>")
            writer.WriteLine("<E5>2004</E5>")
            writer.WriteLine("<S6>Enter user name:</S6>")
            writer.WriteLine("<T6>Enter user name:</T6>")
            writer.WriteLine("<E6>2004</E6>")
            writer.WriteLine("<S7>Enter password:</S7>")
            writer.WriteLine("<T7>Enter password:</T7>")
            writer.WriteLine("<E7>2004</E7>")
            writer.WriteLine("<S8>Account name or path:</S8>")
            writer.WriteLine("<T8>Account name or path:</T8>")
            writer.WriteLine("<E8>2004</E8>")
            writer.WriteLine("<S9>Too many users</S9>")
            writer.WriteLine("<T9>Too many users</T9>")
            writer.WriteLine("<E9>2019</E9>")
            writer.WriteLine("<S10>user licenses exceeded</S10>")
            writer.WriteLine("<T10>user licenses exceeded</T10>")
            writer.WriteLine("<E10>2019</E10>")
            writer.WriteLine("<S11> is not running</S11>")
            writer.WriteLine("<T11> is not running</T11>")
            writer.WriteLine("<E11>2005</E11>")
            writer.WriteLine("</Configuration>")
            writer.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    '--------------------------------------------------------------------
    Private Function CreateConfigXml() As Boolean
        '--------------------------------------------------------------------

        Dim writer As StreamWriter

        Try
            ' Create directories if missing
            '---------------------------------------------------------
            Try
                Directory.CreateDirectory(TIGRCommon.appDir & "\WelraVo")
                Directory.CreateDirectory(TIGRCommon.appDir & "\WelraVo\MVSP")
            Catch ex As Exception
            End Try

            ' Create or recreate config.xml
            '---------------------------------------------------------
            writer = File.CreateText(xmlConfigFile)
            writer.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>")
            writer.WriteLine("<Configuration>")
            writer.WriteLine("<messagefile>" & xmlMsgFile & "</messagefile>")
            writer.WriteLine("<connectfile>" & xmlConnectFile & "</connectfile>")
            writer.WriteLine("<versiondate>" & versionDate & "</versiondate>")
            writer.WriteLine("</Configuration>")
            writer.Close()

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    '--------------------------------------------------------------------
    Private Function UpdateAllFiles() As Boolean
        '--------------------------------------------------------------------
        ' Update config.xml, message.xml, and connect.xml
        ' \appdir\MVSP folder.
        ' First remove the older "backup" copies of files, then backup 
        ' current files, then create new ones. 
        '--------------------------------------------------------------------

        Try

            File.Delete(xmlConfigFile & ".backup")
            File.Delete(xmlMsgFile & ".backup")
            File.Delete(xmlConnectFile & ".backup")

            File.Move(xmlConfigFile, xmlConfigFile & ".backup")
            File.Move(xmlMsgFile, xmlMsgFile & ".backup")
            File.Move(xmlConnectFile, xmlConnectFile & ".backup")

            CreateConfigXml()
            CreateMessageXml()
            CreateConnectXml()


        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Defines when the eof is reached
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public ReadOnly Property eol() As Boolean
        Get
            Return intEol
        End Get
    End Property
#Region "File Commands"


    ''' <summary>
    ''' Read a record based on its item Id in its dynamic array form.
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to be read</param>
    ''' <param name="itemId">Item Id of the record to be read</param>
    ''' <returns>the item body in its dynamic array from</returns>
    Public Function FileRead(ByVal filePath As String, ByVal itemId As String) As String
        '------------------------------------------------
        Dim FileCmd As String
        FileCmd = "READ"
        FileRead = Corefile(FileCmd, filePath, itemId)
    End Function


    ''' <summary>
    ''' Read an attribute of a record based on its item Id in its dynamic array form.
    ''' </summary>
    ''' <param name="filePath">Filename containing the attribute of a record to be read</param>
    ''' <param name="itemId">Item Id of the attribute of the record to be read</param>
    ''' <param name="attribute">Attribute number of the record</param>
    ''' <returns>The attribute value of the record in its dynamic array from</returns>
    Public Function FileReadv(ByVal filePath As String, ByVal itemId As String, ByVal attribute As Integer) As String
        '---------------------------------------------------------------------------------

        versioncheck("ai35122")
        If attribute < 0 Then
            Throw New System.Exception("Invalid attribute number on FileReadv")
        End If

        Dim FileCmd As String
        FileCmd = "READV"
        FileReadv = Corefile(FileCmd, filePath, itemId, attribute)
    End Function

    ''' <summary>
    ''' Read a record based on its item Id in its dynamic array form, by passing the 
    ''' corresponding file handle.
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to be read</param>
    ''' <param name="itemId">Item Id of the record to be read</param>
    ''' <returns>The item body in its dynamic array from</returns>
    Public Function FileReadu(ByVal filePath As String, ByVal itemId As String) As String
        '-------------------------------------------------
        Dim FileCmd As String

        FileCmd = "READU"
        FileReadu = Corefile(FileCmd, filePath, itemId)
    End Function

    ''' <summary>
    ''' Read an attribute of a record based on its item Id in its dynamic array form, by passing the 
    ''' corresponding file handle.
    ''' </summary>
    ''' <param name="filePath">Filename containing the attribute of a record to be read</param>
    ''' <param name="itemId">Item Id of the attribute of the record to be read</param>
    ''' <param name="attribute">Attribute number of the record</param>
    ''' <returns>the attribute value of the record in its dynamic array from</returns>
    Public Function FileReadvu(ByVal filePath As String, ByVal itemId As String, ByVal attribute As Integer) As String
        '--------------------------------------------------------------------------------------

        versioncheck("ai35122")
        If attribute < 1 Then
            Throw New System.Exception("Invalid attribute number on FileReadvu")
        End If

        Dim FileCmd As String

        FileCmd = "READVU"
        FileReadvu = Corefile(FileCmd, filePath, itemId, attribute)
    End Function

    ''' <summary>
    ''' Delete a record
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to be deleted</param>
    ''' <param name="itemId">Item Id of the record to be deleted</param>
    ''' <returns>Boolean</returns>
    Public Function FileDelete(ByVal filePath As String, ByVal itemId As String) As Boolean
        '-------------------------------------------------
        Dim FileCmd As String

        FileCmd = "DELETE"
        Corefile(FileCmd, filePath, itemId)
        FileDelete = (intStatusCode = 0)
    End Function

    ''' <summary>
    ''' Release a record
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to be released</param>
    ''' <param name="itemId">Item Id of the record to be released</param>
    ''' <returns>Boolean</returns>
    Public Function FileRelease(ByVal filePath As String, ByVal itemId As String) As Boolean
        '-------------------------------------------------
        Dim FileCmd As String

        FileCmd = "RELEASE"
        Corefile(FileCmd, filePath, itemId)
        FileRelease = (intStatusCode = 0)
    End Function

    ''' <summary>
    ''' Write a record based on its item Id in its dynamic array form.
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to write to</param>
    ''' <param name="itemId">Item Id of the record to write to</param>
    ''' <param name="itemBody">Item body to be written. Should be a dynamic array</param>
    ''' <returns>Boolean</returns>
    Public Function FileWrite(ByVal filePath As String, ByVal itemId As String, ByVal itemBody As String) As Boolean
        '-------------------------------------------------
        Dim FileCmd As String

        FileCmd = "WRITE"
        Corefile(FileCmd, filePath, itemId & ChrW(254) & itemBody)
        FileWrite = (intStatusCode = 0)
    End Function

    ''' <summary>
    ''' Write an attribute of a record based on its item Id in a dynamic array form.
    ''' </summary>
    ''' <param name="filePath">Filename containing the attribute of the record to write to</param>
    ''' <param name="itemId">Item Id of the record attribute to write to</param>
    ''' <param name="attributeBody">Attribute value to be written.</param>
    ''' <param name="attribute">Attribute number of the record</param>
    ''' <returns>Boolean</returns>
    Public Function FileWritev(ByVal filePath As String, ByVal itemId As String, ByVal attributeBody As String, ByVal attribute As Integer) As Boolean
        '-------------------------------------------------------------------------------------------------
        versioncheck("ai35122")
        If attribute < -1 Or attribute = 0 Then
            Throw New System.Exception("Invalid attribute number on FileWritev")
        End If

        Dim FileCmd As String

        FileCmd = "WRITEV"
        Corefile(FileCmd, filePath, itemId & ChrW(254) & attributeBody, attribute)
        FileWritev = (intStatusCode = 0)

    End Function


    ''' <summary>
    ''' Write a record based on its item Id in a dynamic array form, by passing the 
    ''' corresponding file handle.
    ''' </summary>
    ''' <param name="filePath">Filename containing the record to write to</param>
    ''' <param name="itemId">Item Id containing the record to write to</param>
    ''' <param name="itemBody">Item body to be written. Should be a dynamic array</param>
    ''' <returns>Boolean</returns>
    Public Function FileWriteu(ByVal filePath As String, ByVal itemId As String, ByVal itemBody As String) As Boolean
        '--------------------------------------------------

        Dim FileCmd As String
        FileCmd = "WRITEU"
        Corefile(FileCmd, filePath, itemId & ChrW(254) & itemBody)
        FileWriteu = (intStatusCode = 0)

    End Function

    ''' <summary>
    ''' Write an attribute of a record based on it item Id in its dynamic array form, by passing the 
    ''' corresponding file handle.
    ''' </summary>
    ''' <param name="filePath">Filename containing the attribute of a record to write to</param>
    ''' <param name="itemId">Item Id containing the attribute of a record to write to</param>
    ''' <param name="attributeBody">Attribute value to be written</param>
    ''' <param name="attribute">Attribute number of the record</param>
    ''' <returns>Boolean</returns>
    Public Function FileWritevu(ByVal filePath As String, ByVal itemId As String, ByVal attributeBody As String, ByVal attribute As Integer) As Boolean
        '------------------------------------------------------------------------------------------------
        versioncheck("ai35122")

        If attribute < -1 Or attribute = 0 Then
            Throw New System.Exception("Invalid attribute number on FileWritevu")
        End If

        Dim FileCmd As String
        FileCmd = "WRITEVU"
        Corefile(FileCmd, filePath, itemId & ChrW(254) & attributeBody, attribute)
        FileWritevu = (intStatusCode = 0)

    End Function

    ''' <summary>
    ''' Select all the records in a file.
    ''' The itemids can then be read by using FileReadNext.
    ''' </summary>
    ''' <param name="filePath">Filename containing the records to be selected</param>
    ''' <returns>Boolean</returns>
    Public Function FileSelect(ByVal filePath As String) As Boolean
        '-------------------------------
        Dim FileCmd As String

        FileCmd = "SELECT"
        Corefile(FileCmd, filePath, "")
        FileSelect = (intStatusCode = 0)
        intEol = False

    End Function


    ''' <summary>
    ''' Reads next ItemId from a selected list.
    ''' </summary>
    ''' <returns>ItemId string. An empty string is returned when the end of the list is reached and eol will be true. </returns>
    ''' <remarks>This method is normally used following a FileSelect command.</remarks>
    Public Function FileReadNext() As String
        '----------------------------------------
        Dim FileCmd As String

        FileCmd = "READNEXT"
        FileReadNext = Corefile(FileCmd, "", "")
        If intRC = 1 Then
            intEol = True
        Else
            intEol = False
        End If
    End Function

    ''' <summary>
    ''' Closes the file, releasing file handle and flushing the file descriptor cache.
    ''' </summary>
    ''' <param name="filePath">Filename containing the files to close</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>When the file is closed, any records locked by the file are 
    ''' released, and the notification attaching the file is closed, 
    ''' cancelling it.  When a file attaches, it will use that environment's 
    ''' copy of the target file.  If the target file changes, for example 
    ''' through a call to fileSetPath, this command will affect other 
    ''' environments connected to this MVSP server.</remarks>
    Public Function FileCacheRelease(ByVal filePath As String) As Boolean
        '----------------------------------------------
        Dim FileCmd As String

        FileCmd = "CACHERELEASE"
        Corefile(FileCmd, filePath, "")
        FileCacheRelease = (intStatusCode = 0)
    End Function

    'used by the File Class
    Private Function Corefile(ByVal cmd As String, ByVal filePath As String, ByVal itemId As String, Optional ByVal attribute As Integer = -99) As String
        '------------------------------------------------------------------------------------

        Dim strsend As String
        Dim strrec As String
        Dim success As Boolean = False
        Dim UseBlockRead As Boolean = False
        Dim BlockSize As Integer

        'Check connection is still online
        If Me.dbConnected = False Then
            SetErrorCode(2012)
            Return ""
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If SetInUse(True) = False Then
            SetErrorCode(2033)
            Return ""
        End If

        'Prepare the strings for sending to the server
        strrec = ""
        strsend = ""

        'Now see if we want to use a command with an attribute
        If cmd = "READV" Or cmd = "READVU" Or cmd = "WRITEV" Or cmd = "WRITEVU" Then
            strsend = "FILE " & cmd & ChrW(254) & filePath & ChrW(254) & itemId & ChrW(254) & attribute
        Else
            strsend = "FILE " & cmd & ChrW(254) & filePath & ChrW(254) & itemId
        End If

        'Now see if we want to use block write
        If Me.isBlockReadSupported = True And Me.minBlockReadSize >= 0 And itemId.Length >= Me.minBlockReadSize Then
            UseBlockRead = True
            BlockSize = System.Text.Encoding.GetEncoding(0).GetBytes(strsend).Length - 5
            SendData("FILEB " & BlockSize)

            ' Get the response of the FILEB
            strrec = ReadData(False)
            If m_forceCloseInterrupted Then
                ' Got force close or timeout
            Else
                strrec = StripProtocol(strrec)

                'Check if response is "RS n" where n is the size of the block being sent
                If strrec = "RS " & BlockSize Then
                    ' Send the block
                    SendDataBlock(strsend.Substring(5))

                    ' Get the response to the block_write
                    strrec = ReadData(False)
                    If m_forceCloseInterrupted Then
                        ' Got force close or timeout
                    Else
                        strrec = StripProtocol(strrec)

                        'Check if response is "RC n" where n is the size of the block being sent
                        If strrec = "RC " & BlockSize Then
                            'get the normal response
                            strrec = ReadData(False)
                            If intDBConnected And Not m_forceCloseInterrupted Then
                                success = True
                            End If
                        Else
                            'the response does not match so return error 2030
                            SetErrorCode(2030)
                            intStatusMessage = strrec
                        End If
                    End If
                Else
                    'the response does not match so return error 2029
                    SetErrorCode(2029)
                    intStatusMessage = strrec
                End If
            End If
        Else
            If SendData(strsend) Then
                'Read any returned Data
                strrec = ReadData(False)
                If intDBConnected And Not m_forceCloseInterrupted Then
                    success = True
                End If
            End If
        End If

        If success Then
            strrec = StripProtocol(strrec)
            If intStatusCode = intServerError Then
                Corefile = "" 'Subroutine aborted so trash returned data
            Else
                SetFileErrorCode(Convert.ToInt32(mvspfunctions.Extract(strrec, 1)), mvspfunctions.Extract(strrec, 2))
                intRC = Convert.ToInt32(mvspfunctions.Extract(strrec, 1))
                Corefile = mvspfunctions.Delete(strrec, 1)
                If intRC > 0 Then
                    Corefile = ""
                End If
            End If
        Else
            'Send Failed So abort data
            Corefile = ""
            intRC = 0
        End If
        SetInUse(False)
    End Function

#End Region

#Region "Queries"


    ''' <summary>
    ''' Executes a Query statement submitted in a string. 
    ''' </summary>
    ''' <param name="queryCmd">Query Command to be executed (Query,Sort,List), Empty String</param>
    ''' <param name="queryFilepath">Name of the File to be used for the Query</param>
    ''' <param name="queryWith">With Criteria to be appended to the Query</param>
    ''' <param name="querySortby">Sort Criteria to be appended to the Query</param>
    ''' <param name="queryADIList">Query ADILIST</param>
    ''' <param name="queryItemids">Item-Ids to be processed (passed to Query staklist discription)</param>
    Public Sub ExecuteQuery(ByVal queryCmd As String, ByVal queryFilepath As String, ByVal queryWith As String, ByVal querySortby As String, ByVal queryADIList As String, ByVal queryItemids As String)
        '-------------------------------------------------------------------------------------------------------------------------------

        ExecuteQueryCore(queryCmd, queryFilepath, queryWith, querySortby, queryADIList, queryItemids, "")

    End Sub

    ''' <summary>
    ''' Executes a Query statement submitted in a string. 
    ''' </summary>
    ''' <param name="queryCmd">Query Command to be executed (Query,Sort,List), Empty String</param>
    ''' <param name="queryFilepath">Name of the File to be used for the Query</param>
    ''' <param name="queryWith">With Criteria to be appended to the Query</param>
    ''' <param name="querySortby">Sort Criteria to be appended to the Query</param>
    ''' <param name="queryADIList">Query ADILIST</param>
    ''' <param name="queryItemids">Item-Ids to be processed (passed to Query staklist discription)</param>
    ''' <param name="queryKeywords">Querry Key Words to be passed at the end of the query</param>
    Public Sub ExecuteQuery(ByVal queryCmd As String, ByVal queryFilepath As String, ByVal queryWith As String, ByVal querySortby As String, ByVal queryADIList As String, ByVal queryItemids As String, ByVal queryKeywords As String)
        '-------------------------------------------------------------------------------------------------------------------------------

        If ai35867 = False Then
            Throw New System.Exception("Requires server 1.5 or later")
        End If

        ExecuteQueryCore(queryCmd, queryFilepath, queryWith, querySortby, queryADIList, queryItemids, queryKeywords)
    End Sub

    Private Sub ExecuteQueryCore(ByVal queryCmd As String, ByVal queryFilepath As String, ByVal queryWith As String, ByVal querySortby As String, ByVal queryADIList As String, ByVal queryItemids As String, ByVal queryKeywords As String)
        '-----------------------------------------------------------------------------------------------------------------------------------------
        Dim Mv2comm As String


        'Check connection is still online
        If Me.dbConnected = False Then
            SetErrorCode(2012)
            Throw New System.Exception(Me.statusMessage)
        End If

        'Prepare the string to be sent
        Mv2comm = ""

        'Ensure CMD has a value
        If queryCmd = "" Then
            Throw New System.Exception("Query command cannot be null")
        End If

        'Ensure the file path has a value
        If queryFilepath = "" Then
            Throw New System.Exception("Query File Path cannot be null")
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not SetInUse(True) Then
            SetErrorCode(2033)
            Throw New System.Exception(Me.statusMessage)
        End If

        'Modify the Command to make sense and to make dealing with the return value
        'easier
        If queryCmd.ToUpper = "LIST" Then
            queryCmd = "QUERY"
        End If

        If queryCmd.ToUpper = "SORT" Then
            If querySortby = "" Then
                querySortby = "by *A0"
            End If
            queryCmd = "QUERY"
        End If

        If queryCmd.ToUpper = "QUERY" Then
            'run the query and get the resut set
            internalRSColumnNames = queryADIList
            'Look to see If we should convert the results to a list and drop them into a Resultlst field
            Mv2comm = "CALLC MVAPI.QUERY.STREAM" & ChrW(254) & queryCmd & ChrW(254) & queryFilepath & _
            ChrW(254) & queryWith & ChrW(254) & querySortby & ChrW(254) & queryADIList & ChrW(254) & queryItemids & _
            ChrW(254) & ChrW(254) & ChrW(254) & ChrW(254) & ChrW(254) & queryKeywords

            If SendData(Mv2comm) Then
                internalResultSet.Clear()
                internalResultSet = readstream()
                SetInUse(False)
            Else
                'Send Failed
                SetErrorCode(2020)
                internalResultSet.Clear()
                SetInUse(False)
                Throw New System.Exception(Me.statusMessage)
            End If
        Else
            'bail as only query sort and list work
            SetInUse(False)
            Throw New System.Exception("Invalid Query command")
        End If
    End Sub

    Private Function readstream() As ArrayList
        'this does the actual read of the data being returned from the call to the socket server
        'it is a "bare" method that looks for specific patterns in the returned data stream
        'this method requires worked with the server code in the VM (jar) and does it's job as quickly as possible
        intStatusCode = 0

        Dim strrec As String = ""
        Dim returnlist As New ArrayList
        Dim success As Boolean = False

        Try
            'set it to a binary reader. Really only need to do this for SSL 
            ' but the performance hit for using it in unsecured connections is minimal
            'and it allows the method to work for both SSL and unsecured connections
            Dim bread As BinaryReader

            If bSsl Then
                bread = New BinaryReader(sslStream)
            Else
                bread = New BinaryReader(ns)
            End If

            Dim endmsg As String = "[MVSP001]"
            Dim errormsg As String = "[MVSP000]"
            Dim returnbyte As Integer = 0

            'wait for the start of the response
            While Not strrec.Contains(errormsg)
                returnbyte = bread.ReadByte
                If returnbyte > 0 Then
                    strrec = strrec & ChrW(returnbyte)
                End If
            End While

            'read until we get either the stream start or the end message
            errormsg = "[MVAPI_STREAM_START]"

            strrec = ""
            While Not strrec.Contains(errormsg) And Not strrec.Contains(endmsg)
                returnbyte = bread.ReadByte
                If returnbyte > 0 Then
                    strrec = strrec & ChrW(returnbyte)
                End If
            End While

            ' strip the end of data marker and return what has been received and get out
            'now we have to deal with any error message otherwise we should have our data
            If strrec.Contains(endmsg) Then
                intStatusCode = 1
                intStatusMessage = strrec.Substring(0, strrec.Length - 10)
                returnlist.Clear()
                readstream = returnlist
                internalRSCount = 0
                internalRSCurrentRow = -1
                Exit Function
            End If

            'now read until the end tag
            strrec = ""
            While Not strrec.Contains(endmsg)
                returnbyte = bread.ReadByte
                If returnbyte > 0 Then
                    strrec = strrec & ChrW(returnbyte)
                End If
            End While

            errormsg = "0"
            strrec = ""

            internalRSCount = 0
            internalRSCurrentRow = -1

            Dim returncount As Integer = 0
            Dim returnstring As Integer = 0
            Dim returnenc As Encoding = System.Text.Encoding.GetEncoding(0)

            While Not strrec.Contains(errormsg)
                returnbyte = bread.ReadByte
                If returnbyte > 0 Then
                    strrec = strrec & ChrW(returnbyte)
                    returncount = Convert.ToInt32(strrec)
                    If returncount = 0 Then
                        Exit While
                    End If
                    strrec = New String(bread.ReadChars(returncount))
                    returnstring = Convert.ToInt32(strrec)
                    Dim bytes(returnstring) As Byte
                    bytes = bread.ReadBytes(returnstring)
                    strrec = returnenc.GetString(bytes)
                    returnlist.Add(strrec)
                    strrec = ""
                    internalRSCount = internalRSCount + 1
                End If
            End While

            'read to the end of the string so it does not interfere with other returns
            strrec = ""
            While Not strrec.Contains(endmsg)
                returnbyte = bread.ReadByte
                If returnbyte > 0 Then
                    strrec = strrec & ChrW(returnbyte)
                End If
            End While

            readstream = returnlist
        Catch ex As Exception
            'catch any failures here as they will imediately be intercepted by the results process and returned properly to the app
            If intStatusCode = intServerError Then
                returnlist.Clear()
                internalRSCount = 0
                internalRSCurrentRow = -1
            Else
                intStatusCode = 2020
                intStatusMessage = "Error Processing Query"
            End If
            readstream = returnlist
        End Try
    End Function

    ''' <summary>
    ''' Closes a list created by a query
    ''' </summary>
    Public Sub MVResultSetClose()
        '---------------------------------------
        internalResultSet.Clear()
        internalRSCount = 0
        internalRSCurrentRow = -1
    End Sub

    ''' <summary>
    ''' Moves the 'current' list pointer to the start and returns true if there 
    ''' are any items in the list
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function MVResultSetFirst() As Boolean
        '-------------------------------------
        internalRSCurrentRow = -1
        If internalRSCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Increases the 'current' list pointer and returns true if there is a next item
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function MVResultSetNext() As Boolean
        'use this to get the next row from the list-----------------------------------------
        If internalRSCurrentRow + 1 = internalRSCount Then
            Return False
        Else
            internalRSCurrentRow = internalRSCurrentRow + 1
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the current item pointer
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function MVResultSetGetRow() As Integer
        '----------------------------------------------
        MVResultSetGetRow = internalRSCurrentRow
    End Function

    ''' <summary>
    ''' Returns the number of items in the result list
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function MVResultSetGetRowCount() As Integer
        '------------------------------------------------
        MVResultSetGetRowCount = internalRSCount
    End Function
    ''' <summary>
    ''' Returns all the items from the current list
    ''' </summary>
    ''' <returns>ArrayList</returns>
    Public Function MVResultSetGetRows() As ArrayList
        '--------------------------------
        MVResultSetGetRows = internalResultSet
    End Function

    ''' <summary>
    ''' returns the value at the current item pointer
    ''' </summary>
    ''' <returns>String</returns>
    Public Function MVResultSetGetCurrentRow() As String
        '-----------------------------------
        Try
            Return CStr(internalResultSet.Item(internalRSCurrentRow))
        Catch ex As Exception
            Throw New System.Exception("Invalid CurrentRow count")
        End Try
    End Function

    ''' <summary>
    ''' Returns the column descriptors that were supplied to build the list
    ''' </summary>
    ''' <returns>String</returns>
    Public Function MVResultSetGetColumn() As String
        '---------------------------------
        Return internalRSColumnNames
    End Function
#End Region

#Region "Transactions"

    ''' <summary>
    ''' Transaction Start
    ''' </summary>
    ''' <returns>boolean, if success then false else true</returns>
    Public Function TransactionBegin() As Boolean
        '---------------------------------------------
        Dim strsend As String

        strsend = "TRANSACTION BEGIN"
        If TransactionCore(strsend) Then
            TransactionBegin = True
        Else
            TransactionBegin = False
            strsend = Nothing
            Throw New System.Exception(Me.statusMessage)
        End If

        TransactionBegin = True
        strsend = Nothing
    End Function

    ''' <summary>
    ''' Transaction Commit
    ''' </summary>
    ''' <returns>boolean, if success then false else true</returns>
    Public Function TransactionCommit() As Boolean
        '---------------------------------------------
        Dim strsend As String

        strsend = "TRANSACTION COMMIT"
        If TransactionCore(strsend) Then
            TransactionCommit = True
        Else
            TransactionCommit = False
            strsend = Nothing
            Throw New System.Exception(Me.statusMessage)
        End If

        TransactionCommit = True
        strsend = Nothing
    End Function

    ''' <summary>
    ''' Transaction Rollback
    ''' </summary>
    ''' <returns>boolean, if success then false else true</returns>
    Public Function TransactionRollback() As Boolean
        '--------------------------------------------------
        Dim strsend As String

        strsend = "TRANSACTION ROLLBACK"
        If TransactionCore(strsend) Then
            TransactionRollback = True
        Else
            TransactionRollback = False
            strsend = Nothing
            Throw New System.Exception(Me.statusMessage)
        End If

        TransactionRollback = True
        strsend = Nothing
    End Function

    ''' <summary>
    ''' Transaction Status
    ''' </summary>
    ''' <returns>
    ''' boolean, if true then In Transaction else false, in transaction
    ''' </returns>
    Public Function TransactionStatus() As Boolean
        '--------------------------------------------
        Dim strsend As String

        strsend = "TRANSACTION STATUS"
        If Not TransactionCore(strsend) Then
            TransactionStatus = False
            strsend = Nothing
        Else
            TransactionStatus = True
            strsend = Nothing
        End If
    End Function

    Private Function TransactionCore(ByVal cmd As String) As Boolean
        '------------------------------------------------------

        Dim mv2rec As String

        ' this command is only available as of MVSP Server 1.4
        If Me.ai35456 = False Then
            Throw New System.Exception("Requires MVSP Server 1.4 or later")
        End If

        'Check connection is still online
        If Me.dbConnected = False Then
            SetErrorCode(2012)
            Return False
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Me.SetInUse(True) = False Then
            SetErrorCode(2033)
            Return False
        End If


        'Prepare the strings for sending to the server
        mv2rec = ""

        If SendData(cmd) Then

            'Read any returned Data
            mv2rec = ReadData(False)

            If intDBConnected And Not m_forceCloseInterrupted Then
                ' strip prefixes and return ack
                mv2rec = StripProtocol(mv2rec)
                TransactionCore = (Not (intStatusCode = intServerError))
            Else
                TransactionCore = False
            End If
        Else
            'Send Failed So abort data
            TransactionCore = False
        End If

        mv2rec = Nothing
        SetInUse(False)

    End Function


#End Region

    ''' <summary>
    ''' Current Status Message.
    ''' </summary>
    ''' <value>Returned on successful operations</value>
    ''' <returns>Message indicating status of last operation</returns>
    Public ReadOnly Property statusMessage() As String
        Get
            Return intStatusMessage
        End Get
    End Property

    ''' <summary>
    ''' Current Status Code.
    ''' 0 = Success
    ''' </summary>
    ''' <value>returned on all operations</value>
    ''' <returns>Return code on last operation</returns>
    Public ReadOnly Property statusCode() As Integer
        Get
            Return intStatusCode
        End Get
    End Property

    ''' <summary>
    ''' Current connection status.
    ''' True = Connected
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public ReadOnly Property dbConnected() As Boolean
        Get
            Return intDBConnected
        End Get
    End Property

    ''' <summary>
    ''' set to true if connection is using seat licensing
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public ReadOnly Property isConnectionPooled() As Boolean
        Get
            Return connectLicenseType = eLicenseType.LicenseTypeConnectPool
        End Get
    End Property

    ''' <summary>
    ''' Current Pib of connected multi-valued user.
    ''' </summary>
    ''' <returns>Returns this on different MVSP objects</returns>
    Public ReadOnly Property connectedPib() As Integer
        Get
            Return intConnectedPib
        End Get
    End Property

    ''' <summary>
    ''' 'D3' or 'UV' or 'OTHER'
    ''' </summary>
    ''' <value>Returned after a successful connection has been made</value>
    ''' <returns>Platform string</returns>
    Public ReadOnly Property platform() As String
        Get
            Return intPlatform
        End Get
    End Property

    ''' <summary>
    ''' Version number of the MVSP server attached.
    ''' </summary>
    ''' <value>Returned after a successful connection has been made</value>
    ''' <returns>Version Number</returns>
    Public ReadOnly Property serverVersion() As String
        Get
            Return intServerVersion
        End Get
    End Property

    ''' <summary>
    ''' Software Control number for the Server license.
    ''' </summary>
    ''' <value>Returned usually at the end of a successful connection</value>
    ''' <returns>SCN</returns>
    Public ReadOnly Property softwareSerialNo() As String
        Get
            Return intSoftwareSerialNo
        End Get
    End Property

    ''' <summary>
    ''' MVSP server environment.
    ''' </summary>
    ''' <value>Returned on successful connection</value>
    ''' <returns>MVSP server operating environment</returns>
    Public ReadOnly Property serverEnvironment() As String
        Get
            Return intEnv
        End Get
    End Property

    ''' <summary>
    ''' Contains Error Response from Exec call
    ''' </summary>
    ''' <value>Returned on the Execute method</value>
    ''' <returns>Value in variable after a call to Execute</returns>
    Public ReadOnly Property capturing() As String
        Get
            Return intCapturing
        End Get
    End Property

    ''' <summary>
    ''' Contains Command Response from Exec call
    ''' </summary>
    ''' <value>As a result of a call to Execute</value>
    ''' <returns>string format of response from Execute call</returns>
    Public ReadOnly Property returning() As String
        Get
            Return intReturning
        End Get
    End Property

    ''' <summary>
    ''' Returns the Client version number.
    ''' </summary>
    ''' <value>Returns the MVSP client version number</value>
    ''' <returns>String format of the MVSPClient version number</returns>
    Public ReadOnly Property MVSPClientVersion() As String
        Get
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Contains Setting for the Execute Call data to be passed
    ''' </summary>
    ''' <value>Used when setting parameters in for a call to Execute</value>
    Public WriteOnly Property data() As String
        Set(ByVal value As String)
            intData = value
        End Set
    End Property

    ''' <summary>
    ''' Timeout value for connecting to the multi-valued database in seconds.
    ''' </summary>
    ''' <value>Used when setting the negotiation timeout for a connect call</value>
    Public WriteOnly Property NegotiationTimeout() As Integer
        Set(ByVal value As Integer)
            internalNegotiationTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Timeout value for connecting to the MVSP server (default value is 10 secs).
    ''' </summary>
    ''' <value>Used to set the Timeout value in seconds for the connection</value>
    Public WriteOnly Property ConnectionTimeout() As Integer
        Set(ByVal value As Integer)
            internalConnectionTimeout = value
        End Set
    End Property


    ''' <summary>
    ''' Sets the XML File to be populated and the Sequance number.
    ''' </summary>
    ''' <value>Private should not be used</value>
    Private WriteOnly Property setConnectPos() As Integer
        Set(ByVal value As Integer)
            SetConnectXMLPos = value
        End Set
    End Property

    ''' <summary>
    ''' Sets up array of initial login prompts.
    ''' </summary>
    ''' <value>Private should be used</value>
    Private WriteOnly Property setConnectXML() As String
        Set(ByVal value As String)
            Dim x As String

            x = value.Substring(0, 1)
            Select Case x
                Case "S"
                    ConnectSearch(SetConnectXMLPos) = value.Substring(1)
                Case "T"
                    ConnectTerminate(SetConnectXMLPos) = value.Substring(1)
                Case "E"
                    ConnectError(SetConnectXMLPos) = value.Substring(1)
            End Select
        End Set
    End Property

    Public Property errorMsgBox() As Boolean
        Get
            Return internalErrorMsgBox
        End Get
        Set(ByVal value As Boolean)
            internalErrorMsgBox = value
        End Set
    End Property

    ''' <summary>
    ''' Defines whether the connect function has connected to MVSP or MVBase
    ''' </summary>
    ''' <value>Defaults to False</value>
    Public WriteOnly Property mvBaseAutoConnect() As Boolean
        Set(ByVal value As Boolean)
            m_mvBaseAutoConnect = value
        End Set
    End Property

    ''' <summary>
    ''' Set ForceClose to reset the connection before the next MVSP command is processed. 
    ''' If the pool has a single connection pickpool then immdediate attempt
    ''' is made to reconnect.
    ''' </summary>
    ''' <value>Boolean</value>
    Public Property ForceClose() As Boolean
        Get
            Return m_forceClose
        End Get
        Set(ByVal value As Boolean)
            m_forceClose = value
        End Set
    End Property

    ''' <summary>
    ''' Set ForceCloseTimeout to reset the connection before the next MVSP command is processed
    ''' if no response has been received by the timeout value in seconds.
    ''' If the pool has a single connection pickpool then immdediate attempt
    ''' is made to reconnect.
    ''' </summary>
    ''' <value>Value in seconds</value>
    Public Property ForceCloseTimeout() As Integer
        Get
            Return m_forceCloseTimeout
        End Get
        Set(ByVal value As Integer)
            m_forceCloseTimeout = value
        End Set
    End Property

    Friend Property PickPoolIdleTimeStamp() As Date
        Get
            Return m_PickPoolIdleTimeStamp
        End Get
        Set(ByVal value As Date)
            m_PickPoolIdleTimeStamp = value
        End Set
    End Property

    Public Enum eValidateCertLevel
        ValidateCertLevelIgnore = 0
        ValidateCertLevelValidate = 1
        ValidateCertLevelRequired = 2
    End Enum

    Friend ReadOnly Property ValidateCertLevel() As eValidateCertLevel
        Get
            Return m_eValidateCertLevel
        End Get
    End Property

    ''' <summary>
    ''' Use SetCertificateResource to specific the file and password of the client certificate to be used when authenticating with the server.
    ''' This should be called before a call to Connect or the SetCertificateResource(X509Certificate2Collection)
    ''' function.
    ''' </summary>
    ''' <param name="CertificateFile">full path and file name of a cert file</param>
    ''' <param name="CertificatePassword">password of the cert file</param>
    Public Sub SetCertificateResource(ByVal CertificateFile As String, ByVal CertificatePassword As String)
        m_ValidateCertFile = CertificateFile
        m_ValidateCertPassword = CertificatePassword
    End Sub

    ''' <summary>
    ''' Use SetCertificateResource to specific a collection of client certificates to be used when authenticating with the server.
    ''' This should be called before a call to Connect or the SetCertificateResource(String, String)
    ''' function.
    ''' </summary>
    ''' <param name="CertificateCollection">collection of certificates</param>
    Public Sub SetCertificateResource(ByVal CertificateCollection As X509Certificate2Collection)
        m_ValidateCertCollection = CertificateCollection
    End Sub

    ''' <summary>
    ''' Needed by .NET
    ''' </summary>
    Public Sub NegotiationTimer_tick()
        ' identify that the negotiation time has expired
        negotiationTimer.Enabled = False
        intNegotiationExpired = True
    End Sub

    ''' <summary>
    ''' Needed by .NET
    ''' </summary>
    Public Sub ConnectionTimer_tick()
        connectionTimer.Enabled = False
        SetErrorCode(2019)
        If Not ns Is Nothing Then
            ns.Close()
        End If
        intDBConnected = False
    End Sub

    ''' <summary>
    ''' Sets and resets the flags in the connection object that detect the improper sharing  
    ''' of the connection object between threads.
    ''' </summary>
    ''' <param name="setFlag">True for set, False for reset</param>
    ''' <returns> 
    ''' True if appropriate state was set, otherwise False if the flag was
    ''' already set when a read attempt is made or reset when a reset occurs.
    ''' </returns>
    Private Function SetInUse(ByVal setFlag As Boolean) As Boolean
        Dim bInUse As Boolean = False

        SyncLock (m_MVSPLock)
            If setFlag = True Then
                If m_inUse Then
                    ' Found object already set
                Else
                    m_inUse = True
                    bInUse = True
                End If
            Else
                ' This is a reset attempt (or multiple reset attempts)
                If m_inUse = True Then
                    m_inUse = False
                    bInUse = True
                End If
            End If
        End SyncLock

        Return bInUse
    End Function

    ''' <summary>
    ''' Checks connection is still active.
    ''' </summary>
    ''' <returns>
    ''' True if response has been successfully received, otherwise False.
    ''' </returns>
    Friend Function Ping() As Boolean
        'check the connection is still alive
        Dim result As Boolean = False
        If intDBConnected Then
            Try
                tcpcli.SendTimeout = intValidConnectTimeout
                tcpcli.ReceiveTimeout = intValidConnectTimeout
                If PingCmdSupported Then
                    SendData(PingCmd)
                    If ReadData(False, True) <> "" Then
                        result = True
                    End If
                ElseIf (Execute(ValidConnectStmt, True)) Then
                    'verify that the pib has been returned
                    If capturing <> "" Then
                        'returned a PIB number so connection is OK
                        result = True
                    End If
                End If
            Catch
                'ignore
            End Try
            Try
                tcpcli.SendTimeout = 0
                tcpcli.ReceiveTimeout = 0
            Catch
                'ignore
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Check if MVSP file MD exists and is connected to the currently attached UniVerse acciount.
    ''' </summary>
    ''' <returns>True if connected to MVSP file in attached UniVerse account</returns>
    ''' <remarks>Internally an MVSP.Pick object is created, connected to the UniVerse account attached the the current MVSP connection. 
    ''' If successful, File MD is called for the ID CheckPoolingSupportedListId and dropped into its a0 attribute. 
    ''' ConnectionPollingSupported() then performs a conv call to convert a0 to the number of the session that was in use to read file MD 
    ''' CheckPoolingSupportedListId; this done to find the current license type (bdatin F , C8, U7 or U7C). 
    ''' If the license type is U7 or U7C (the values represent seat and auto licensing, respectively), 
    ''' ConnectionPoolingSupported() will return True, indicating MVSP.Pick has the choice to use either single-user or seat licensing.</remarks>
    Public Function ConnectionPoolingSupported() As Boolean
        'check if the connection can be pooled (D3 licence, 2.1.2f or greater)
        ConnectionPoolingSupported = False
        If intPlatform = "D3" Or intPlatform = "d3" Then
            Try
                FileWrite("MD", CheckPoolingSupportedListId, CheckPoolingSupportedListItem)
                If FileRead("MD", CheckPoolingSupportedListId) = CheckPoolingSupportedListItem Then
                    Execute(CheckPoolingSupportedListStmt)
                    ConnectionPoolingSupported = mvspfunctions.Extract(capturing, 2) = "1"
                End If
            Catch ex As Exception
                'ignore
            End Try
        End If
    End Function

    ''' <summary>
    ''' Set certificate validation. Ignore = no validation; 
    ''' Validate = the server certificate must be trusted, issued to 
    ''' the host and unexpired; Required = as Validate, and abort 
    ''' if no certificate was received. With a function, validation 
    ''' is true if function returns true. If a certificate is 
    ''' not specified, the default client certificate resource file will be 
    ''' encrypted by the predefined client pfx file . The default client certificate 
    ''' resource file is client.pfx and it is located in the folder:
    ''' MVSPClient/.net, along with the VB example, GUI.exe 
    ''' (compiled from Pickgui.vb in the examples folder). 
    ''' The type of certificate specify in SetCertificateResource
    ''' can be either a .pfx or .cer file, but the default 
    ''' certificate resource file type (.pfx) should be encrypted 
    ''' if using a PFX file.
    ''' </summary>
    ''' <param name="eValidateCertLevel">Enumeration</param>
    ''' <param name="ValidateCertFunction">Function name</param>
    Public Sub SetValidateCertLevel(ByVal eValidateCertLevel As eValidateCertLevel, Optional ByVal ValidateCertFunction As ValidateCertificateFunction = Nothing)
        m_eValidateCertLevel = eValidateCertLevel
        m_ValidateCertFunction = ValidateCertFunction
    End Sub

    Public Sub New(Optional ByRef pickpool As PickPool = Nothing)
        m_mvspPickPool = pickpool
        m_MVSPLock = New Object
        Load()

        ' Setting to failure state in case of App.Sub() Terminate
        intStatusCode = 9999
        intStatusMessage = "Critical Internal Failure"

        AddHandler connectionTimer.Elapsed, AddressOf ConnectionTimer_tick
        AddHandler negotiationTimer.Elapsed, AddressOf NegotiationTimer_tick
    End Sub

    ''' <summary>
    ''' Creates a subroutine object for the named rule module
    ''' </summary>
    ''' <param name="ruleModule">Name of the rule module to be called</param>
    ''' <param name="noParameters">Number of parameters passed to the rule module</param>
    ''' <returns>mvSubroutine object</returns>
    Public Function MvSub(ByVal ruleModule As String, ByVal noParameters As Integer) As mvSubroutine
        MvSub = New mvSubroutine(ruleModule, noParameters, Me)
    End Function

    ''' <summary>
    ''' Opens an index root on a file
    ''' </summary>
    ''' <param name="filename">Filename containing the index</param>
    ''' <param name="index">Name of the index</param>
    ''' <returns>mvIndex object</returns>
    Public Function FileRoot(ByVal filename As String, ByVal index As String) As Object
        FileRoot = New mvIndex(filename, index, Me)
    End Function

    ''' <summary>
    ''' Clears the active select list
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function clearselect() As Boolean
        Dim clearResult As Boolean = False

        If Not dbConnected Then
            SetErrorCode(2012)
            Return clearResult
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not SetInUse(True) Then
            SetErrorCode(2033)
            Return clearResult
        End If

        Try
            If SendData("CLEARSELECT") Then
                Dim mv2rec As String = ReadData(False)
                If intDBConnected AndAlso Not m_forceCloseInterrupted Then
                    mv2rec = StripProtocol(mv2rec)
                    clearResult = True
                End If
            End If
        Catch ex As Exception
        End Try

        SetInUse(False)
        Return clearResult
    End Function

    Friend Function clearselect(ByVal useTimeout As Boolean) As Boolean
        Dim clearResult As Boolean = False

        If Not dbConnected Then
            SetErrorCode(2012)
            Return clearResult
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not SetInUse(True) Then
            SetErrorCode(2033)
            Return clearResult
        End If

        Try
            If useTimeout Then
                tcpcli.SendTimeout = intValidConnectTimeout
                tcpcli.ReceiveTimeout = intValidConnectTimeout
            End If
            If SendData("CLEARSELECT") Then
                Dim mv2rec As String = ReadData(False, useTimeout)
                If intDBConnected AndAlso Not m_forceCloseInterrupted AndAlso Not m_PingCheckInterrupted Then
                    mv2rec = StripProtocol(mv2rec)
                    clearResult = True
                End If
            End If
        Catch ex As Exception
        End Try

        If useTimeout Then
            Try
                tcpcli.SendTimeout = 0
                tcpcli.ReceiveTimeout = 0
            Catch ex As Exception
            End Try
        End If

        SetInUse(False)
        Return clearResult
    End Function

    ''' <summary>
    ''' Sets and gets the receiveTimeout
    ''' </summary>
    ''' <value>if set it is the receive timeout in miliseconds default is 10 thousand miliseconds or 10 seconds</value>
    ''' <returns>the receive timeout value if used</returns>
    Public Property receiveTimeout() As Integer
        ' Set this on connection object to override default receive timeout
        Get
            Return m_receiveTimeout
        End Get

        Set(ByVal value As Integer)
            m_receiveTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Connection Method. The application must provide connection parameters in a Connect object.
    ''' </summary>
    ''' <param name="ConnectProperties">Connect object (Rule Module to be called)</param>
    ''' <returns>Return True if session connects successfully.</returns>
    Public Function Connect(ByRef ConnectProperties As ConnectProperties) As Boolean
        bWcf = False
        Connect = ConnectCore(ConnectProperties.HostName, ConnectProperties.HostPort, ConnectProperties.UserName, ConnectProperties.UserPassword, _
                          ConnectProperties.SslConnect, ConnectProperties.LicenseType)
    End Function

    ''' <summary>
    ''' Connection Method. The application must provide all connection parameters       
    ''' </summary>
    ''' <param name="hostName">Host name of the server</param>
    ''' <param name="hostPort">host port of the MVSP server</param>
    ''' <param name="userName">Pick User Name</param>
    ''' <param name="userPassword">Pick User Password</param>
    ''' <param name="sslConnect">True for SSLConnection, False for non-SSL</param>
    ''' <param name="licenseType">MVSP license type to connect with</param>
    ''' <returns>Return True if session connects successfully.</returns>
    Public Function Connect(ByVal hostName As String, ByVal hostPort As Integer, ByVal userName As String, ByVal userPassword As String,
                            ByVal sslConnect As Boolean, ByVal licenseType As eLicenseType) As Boolean
        bWcf = False
        Connect = ConnectCore(hostName, hostPort, userName, userPassword, sslConnect, licenseType)
    End Function

    ''' <summary>
    ''' Connection Method. 
    ''' </summary>
    ''' <param name="hostName">Host name of the server</param>
    ''' <param name="hostPort">host port of the MVSP server</param>
    ''' <param name="userName">Pick User Name</param>
    ''' <param name="userPassword">Pick User Password</param>
    ''' <param name="sslConnect">True for SSLConnection, False for non-SSL</param>
    ''' <param name="licEnterprise">True to use an enterprise license, False to use a user license.</param>
    ''' <returns>Return True if session connects successfully.</returns>
    ''' <remarks>This is an obsolete function maintained for backward compatibility. Licensing is defaulted to use "User" licenses (licEnterprise is False).  
    ''' To use enterprise licenses, use the connect method where licenseType is specified</remarks>
    Public Function Connect(ByVal hostName As String, ByVal hostPort As Integer, ByVal userName As String, ByVal userPassword As String,
                            ByVal sslConnect As Boolean, ByVal licEnterprise As Boolean) As Boolean
        bWcf = False
        Connect = ConnectCore(hostName, hostPort, userName, userPassword, sslConnect, If(licEnterprise, eLicenseType.LicenseTypeEnterprise, eLicenseType.LicenseTypeUser))
    End Function

    ''' <summary>
    ''' Connection Method. 
    ''' </summary>
    ''' <param name="hostName">Host name of the server</param>
    ''' <param name="hostPort">host port of the MVSP server</param>
    ''' <param name="userName">Pick User Name</param>
    ''' <param name="userPassword">Pick User Password</param>
    ''' <returns>Return True if session connects successfully.</returns>
    ''' <remarks>This is an obsolete function maintained for backward compatibility. Licensing is defaulted to use "User" licenses.  
    ''' To use enterprise licenses, use the connect method where licenseType is specified</remarks>
    Public Function Connect(ByVal hostName As String, ByVal hostPort As Integer, ByVal userName As String, ByVal userPassword As String) As Boolean
        bWcf = False
        Connect = ConnectCore(hostName, hostPort, userName, userPassword, False, eLicenseType.LicenseTypeUser)
    End Function

    Public Function ConnectWcf(ByVal hostName As String, ByVal hostPort As Integer, ByVal userName As String, ByVal userPassword As String, ByVal opContext As Object,
                            ByVal sslConnect As Boolean) As Boolean
        bWcf = True
        If LoadWcfHelper(opContext) >= 0 Then
            ConnectWcf = ConnectCore(hostName, hostPort, userName, userPassword, sslConnect, eLicenseType.LicenseTypeEnterprise)
        Else
            SetErrorCode(2028)   ' Missing or invalid d3wcfhelper.dll file  
            ConnectWcf = False
        End If
    End Function

    ''' <summary>
    ''' Re(Connect) Method using the connection parameters set from previous Connect or RConnect method call.
    ''' </summary>
    ''' <returns>Return True if session connects successfully.</returns>
    Private Function ReConnect() As Boolean
        ReConnect = False
        If Not m_mvspPickPool Is Nothing Then
            Try
                bWcf = False
                ReConnect = ConnectCore(m_mvspPickPool.ConnectProperties.HostName, m_mvspPickPool.ConnectProperties.HostPort, m_mvspPickPool.ConnectProperties.UserName,
                                m_mvspPickPool.ConnectProperties.UserPassword, m_mvspPickPool.ConnectProperties.SslConnect, m_mvspPickPool.ConnectProperties.LicenseType)
                If ReConnect = True Then
                    If m_mvspPickPool.AcctName <> "" Then
                        If m_mvspPickPool.AcctName.ToLower <> "mvsp" Then
                            ReConnect = Logto(m_mvspPickPool.AcctName, m_mvspPickPool.AcctPassword)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Ignore failure
            End Try
        End If
    End Function

    ''' <summary>
    ''' Connection Method. The application must provide all connection parameters    
    ''' </summary>
    ''' <param name="hostName">Host name of the server</param>
    ''' <param name="hostPort">host port of the MVSP server</param>
    ''' <param name="userName">Pick User Name</param>
    ''' <param name="userPassword">Pick User Password</param>
    ''' <param name="sslConnect">True for SSLConnection, False for non-SSL</param>
    ''' <param name="licenseType">MVSP license type to connect with</param>
    ''' <returns>Return True if session connects successfully.</returns>
    Private Function ConnectCore(ByVal hostName As String, ByVal hostPort As Integer, ByVal userName As String, ByVal userPassword As String,
                           ByVal sslConnect As Boolean, ByVal licenseType As eLicenseType) As Boolean

        intStatusCode = 0
        Dim responsedata As String
        responsedata = ""

        If hostName = "" Or hostName.Length < 1 Then
            SetErrorCode(2000)
            Exit Function
        End If

        If userName = "" Or userName.Length < 1 Then
            SetErrorCode(2002)
            Exit Function
        End If

        intStatusMessage = ""
        intStatusCode = 0

        ReadDataBuffer = ""

        bSsl = sslConnect
        connectLicenseType = licenseType

        'checking turborconnect setting in config.xml. If it has value of "No", then will go to slowmode
        If GetConfigXml("turboconnect").ToUpper = "NO" Then
            turbomode = False
        Else
            turbomode = True
        End If

        Try
            tcpcli = New TcpClient(hostName, hostPort)
            tcpcli.NoDelay = True
            tcpcli.ReceiveTimeout = Me.m_receiveTimeout
            ns = tcpcli.GetStream()
            Dim ret As Integer
            If bSsl Then
                Dim RemoteCertificateValidationHandler As New System.Net.Security.RemoteCertificateValidationCallback(AddressOf Me.OnCertificateValidation)
                Dim LocalCertificateSelectionHandler As New System.Net.Security.LocalCertificateSelectionCallback(AddressOf Me.OnLocalCertificateSelect)
                sslStream = New SslStream(ns, False, RemoteCertificateValidationHandler, LocalCertificateSelectionHandler)
                Dim ValidateCerts As X509Certificate2Collection = Nothing
                m_nValidateCertCounter = -1
                If Not m_ValidateCertCollection Is Nothing Then
                    ValidateCerts = m_ValidateCertCollection
                Else
                    Dim DefaultClientCertificate As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\client.pfx"
                    Dim DefaultClientCertificatePassword As String = ""

                    ' Check if SetCertificateResource was called to set a new client certificate; if so, use it.
                    If m_ValidateCertFile <> "" Then
                        DefaultClientCertificate = m_ValidateCertFile
                        DefaultClientCertificatePassword = m_ValidateCertPassword
                    End If

                    If File.Exists(DefaultClientCertificate) Then
                        Dim ValidateCert As X509Certificate2 = New X509Certificate2(DefaultClientCertificate, DefaultClientCertificatePassword)
                        ValidateCerts = New X509Certificate2Collection(ValidateCert)
                    Else
                        ValidateCerts = New X509Certificate2Collection()
                    End If
                End If

                m_bValidateCertReceived = False
                sslStream.AuthenticateAsClient(hostName, ValidateCerts, SslProtocols.Tls12, True)
                ' this may be unnecessary as the authentication probably throws an error if the authentication fails
                If sslStream.IsAuthenticated = False Then
                    Return False
                End If
                If m_eValidateCertLevel = eValidateCertLevel.ValidateCertLevelRequired Then
                    If m_bValidateCertReceived = False Then
                        SetErrorCode(2004)
                        ' close the connection if the authentication failed
                        If Not sslStream Is Nothing Then
                            sslStream.Close()
                        End If
                        Return False
                    End If
                End If
                ' look for the id block chars that must appear at the start of telnet negotiation
                ret = SendClientId()
                If ret <= 0 Then
                    ' this code needs to send something to the server to make it close down properly
                    ' otherwise the server gets board with the connecting client still blocking on a socket call
                    SendDataText("")
                    CloseConnection()
                    SetErrorCode(2008, ret)  ' error retrieving handle for current session
                    Return False
                End If
            Else
                If Not m_mvBaseAutoConnect Then
                    If CheckForTelnetEnviron() Then
                        ' look for the id block chars that must appear at the start of telnet negotiation
                        ret = SendClientId()
                        If ret <= 0 Then
                            ' this code needs to send something to the server to make it close down properly
                            ' otherwise the server gets board with the connecting client still blocking on a socket call
                            SendDataText("")
                            CloseConnection()
                            SetErrorCode(2008, ret)  ' error retrieving handle for current session
                            Return False
                        End If
                    End If
                End If
            End If

            ' set the connect timer
            'obviously not very efficient to send a timeout in ms, but it is more user friendly for the application programmer
            connectionTimer.Interval = internalConnectionTimeout * 1000
            'enable the time that will will shut down the connection if it times out
            connectionTimer.Enabled = True

            'Terminate the initial telnet negotiation
            SendDataText("")

            'Now check the results from the telnet login to the socket server----------------
            responsedata = ReadData(Not m_mvBaseAutoConnect)

            If turbomode = False Then
                'slow mode
                Dim id As Integer = 0
                For id = 0 To SetConnectXMLPos
                    If responsedata.Contains(ConnectSearch(id)) Then
                        If ConnectError(id) = "" Then
                            'valid connection based on the data received so send away
                            SendDataText("")
                            SendDataText("MVSP")
                            responsedata = ReadData(True)
                            SendDataText("MVSP.MAIN")
                            responsedata = ReadData(False)
                            Exit For
                        Else
                            'error so shutdown
                            CloseConnection()
                            SetErrorCode(CInt(ConnectError(id)))
                            Return False
                        End If
                    End If
                Next
            Else
                'turbo mode
                If responsedata.Contains("D3 Socket Server") Then
                    SendDataText("{MVSP,NULL,MVSP,NULL}")
                    responsedata = ReadData(True)
                End If
                If responsedata.Contains("Too many users") And connectLicenseType = eLicenseType.LicenseTypeConnectPool Then
                    '2.1.2f telneted into a D3 server with the logon screen being displayed. Needed as only got to that screen after providing an additional value
                    ' otherwise dropped the connection.
                    SendDataText("MVSP")
                    responsedata = ReadData(True)
                End If
                If responsedata.Contains("Welcome to the mvBase telnet server.") Then
                    'we have successfully connected to an MVP server using the E/V code
                    'now we need to check what to do next
                    If Not m_mvBaseAutoConnect Then
                        SendDataText("")
                        SendDataText("")
                        SendDataText("MVSP")
                        responsedata = ReadData(True)
                        SendDataText("MVSP.MAIN")
                        responsedata = ReadData(False)
                    End If
                    'the welcome message and the connected response may come in as separate responses
                    If Not responsedata.Contains("MVSP.MAIN") And responsedata.Contains("[MVSP001]") Then
                        responsedata = ReadData(Not m_mvBaseAutoConnect)
                    End If
                End If
                If responsedata.Contains("ERROR: Bad Account or Account Password") Or _
                        responsedata.Contains("USER-ID?") Then
                    CloseConnection()
                    SetErrorCode(2003)
                    Return False
                End If
                If responsedata.Contains("unavailable on Server") Then
                    CloseConnection()
                    SetErrorCode(2006)
                    Return False
                End If
                If responsedata.Contains("PickDP Server") Then
                    CloseConnection()
                    SetErrorCode(2007)
                    Return False
                End If
                If responsedata.Contains("Too many users") Or _
                        responsedata.Contains("user licenses exceeded") Then
                    SetErrorCode(2019)
                    Try
                        ns.Close()
                    Catch
                        'ignore
                    End Try
                    intDBConnected = False
                    Return False
                End If
                If responsedata.Contains("Welcome to the IBM UniVerse Telnet Server.") Then
                    'we can log into a UV telnet server but need to handle the returns and prompts
                    'first userid
                    SendDataText(userName)
                    responsedata = ReadData(True)
                    'then the passowrd
                    SendDataText(userPassword)
                    responsedata = ReadData(True)
                    SendDataText("MVSP")
                    responsedata = ReadData(True)
                    SendDataText("MVSP.MAIN")
                    responsedata = ReadData(False)
                End If
            End If

            ' now see if we really are connected!
            If intStatusCode = 0 Then
                intStatusMessage = "Connected"
                intStatusCode = 0
                intDBConnected = True
                responsedata = StripProtocol(responsedata)
                LoadConnectdata(responsedata)
                If Not LogonUser(userName, userPassword) Then
                    Me.CloseConnection()
                    SetErrorCode(2002)
                    Return False
                Else
                    ' Login successful so we can change this back to full blocking 
                    tcpcli.ReceiveTimeout = 0
                    Me.setversion()
                    Return True
                End If
            Else
                ' No we are not so close everything down and send back the call
                Try
                    CloseConnection()
                    intDBConnected = False
                    Return False
                Catch ex As Exception
                    intDBConnected = False
                    Return False
                End Try
            End If
        Catch ex As AuthenticationException
            intStatusMessage = ex.Message.ToString()
            intStatusCode = 2005
            If bSsl And (Not sslStream Is Nothing) Then
                sslStream.Close()
            Else
                If Not ns Is Nothing Then
                    ns.Close()
                End If
            End If
            intDBConnected = False
            Return False
        Catch ex As Exception
            intStatusMessage = ex.ToString()
            intStatusCode = 2004
            If bSsl And (Not sslStream Is Nothing) Then
                sslStream.Close()
            Else
                If Not ns Is Nothing Then
                    ns.Close()
                End If
            End If
            intDBConnected = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Terminates connection, no state is reset.
    ''' </summary>
    ''' <returns>None</returns>
    Public Function CloseConnection() As Boolean
        ' 'Terminates connection, no state is reset.

        'attempt to reset the server socket
        Try
            tcpcli.SendTimeout = intValidConnectTimeout
            Dim success As Boolean = SendData("EXIT")
            tcpcli.SendTimeout = 0
            'check the response to see if it completed succesully
            If success Then
                ' We successfully sent the EXIT so wait for the MVSP server to finish cleaning up.
                ' When this receiveTimeout expires, then we don't care whether the MVSP server is
                ' done cleaning up. We wanted to give the MVSP server a chance to clean up so that
                ' it is reported correctly in the segments, etc.
                tcpcli.ReceiveTimeout = intValidConnectTimeout
                ReadData(False, True)
                tcpcli.ReceiveTimeout = 0
            End If
        Catch
            'squash all errors
        End Try

        Try
            If bSsl And (Not sslStream Is Nothing) Then
                sslStream.Close()
            Else
                If Not ns Is Nothing Then
                    ns.Close()
                End If
            End If
        Catch
            'squash all errors
        End Try


        SetInUse(False)
        intDBConnected = False
        Return True

    End Function

    Public Function OnLocalCertificateSelect(ByVal sender As Object, ByVal targetHost As String, ByVal localCertificates As X509CertificateCollection, ByVal remoteCertificate As X509Certificate, ByVal acceptableIssuers As String()) As X509Certificate
        If localCertificates.Count > (m_nValidateCertCounter + 1) Then
            m_nValidateCertCounter += 1
            Return localCertificates.Item(m_nValidateCertCounter)
        ElseIf m_nValidateCertCounter >= 0 AndAlso localCertificates.Count > m_nValidateCertCounter Then
            Return localCertificates.Item(m_nValidateCertCounter)
        Else
            Return Nothing
        End If
    End Function

    Public Function OnCertificateValidation(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        m_bValidateCertReceived = True
        If m_eValidateCertLevel = eValidateCertLevel.ValidateCertLevelValidate OrElse m_eValidateCertLevel = eValidateCertLevel.ValidateCertLevelRequired Then
            If m_ValidateCertFunction Is Nothing Then
                Dim expirationDate As String = certificate.GetExpirationDateString()
                If DateTime.Parse(expirationDate) > Date.Now AndAlso sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
                    Return True
                Else
                    'certificate expired, not trusted or not issued to the host
                    Return False
                End If
            Else
                Return m_ValidateCertFunction.Invoke(certificate)
            End If
        End If
        Return True
    End Function

    Private Function CheckForTelnetEnviron() As Boolean
        intStatusCode = 0
        Dim ReadDelay As Integer = 200
        Try
            Dim bwrite As New BinaryWriter(ns)
            'batches
            'x 'ff' interpret as a command
            'x 'fb' "WILL", turn on IAC option indicated by the next byte
            'x '27' environment variables
            Dim ConnectCommand() As Byte = {&HFF, &HFB, &H27}
            bwrite.Write(ConnectCommand)
            bwrite.Flush()

            intNegotiationExpired = False
            negotiationTimer.Interval = internalNegotiationTimeout * 1000
            negotiationTimer.Enabled = True

            Dim EndTelnetNegotiationCommand() As Byte = New Byte() {&HFF, &HFA, &H27, &H1, &H3, &H44, &H33, &H5F, &H43, _
                                               &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &HFF, &HF0}
            Dim EndTelnetNegotiation As String
            EndTelnetNegotiation = Encoding.GetEncoding(0).GetString(EndTelnetNegotiationCommand, 0, EndTelnetNegotiationCommand.Length)
            Dim bytes(1024) As Byte
            Dim linedata As New StringBuilder
            Dim datasize As Integer = 0
            Dim dataindex As Integer = -1
            Dim datareceived As Boolean = False

            dataindex = ReadDataBuffer.IndexOf(EndTelnetNegotiation, 0, StringComparison.Ordinal)
            While dataindex < 0 And intNegotiationExpired = False

                datareceived = False
                While ns.DataAvailable()
                    datasize = ns.Read(bytes, 0, bytes.Length)
                    linedata.AppendFormat("{0}", Encoding.GetEncoding(0).GetString(bytes, 0, datasize))
                    datareceived = True
                End While
                If datareceived Then
                    ReadDataBuffer = ReadDataBuffer + linedata.ToString()
                    dataindex = ReadDataBuffer.IndexOf(EndTelnetNegotiation, 0, StringComparison.Ordinal)
                Else
                    Thread.Sleep(ReadDelay)
                End If
            End While

            CheckForTelnetEnviron = dataindex >= 0

            'remove negotiant response from buffer
            If dataindex >= 0 Then
                dataindex = dataindex + EndTelnetNegotiation.Length
                If dataindex < ReadDataBuffer.Length Then
                    ReadDataBuffer = ReadDataBuffer.Substring(dataindex)
                Else
                    ReadDataBuffer = ""
                End If
            End If
            'disable the timer
            negotiationTimer.Enabled = False
        Catch ex As Exception
            'ignore any and all errors
            CheckForTelnetEnviron = False
            negotiationTimer.Enabled = False
        End Try
    End Function

    'receive
    'use the ReadData command to read to the expected value---------------------------------------------------
    Private Function ReadData(ByVal connecting As Boolean, Optional ByVal pingCheck As Boolean = False) As String
        ' Read data until</response> string is encountered or a Socket Error occurs
        Dim ReplyText As String = ""
        Dim bread As BinaryReader

        Dim index As Integer = 0
        Dim indexmark As Integer = 0
        Dim interruptCheckIntervalCtl As Integer = 3
        Dim interruptCheckInterval As Integer = 0
        Dim delaywait As Integer = 0
        Dim localForceCloseTimeout As Integer = m_forceCloseTimeout
        Dim savedForceCloseTimeout As Integer = localForceCloseTimeout
        m_forceCloseInterrupted = False
        m_PingCheckInterrupted = False

        intStatusCode = 0
        ReadData = ""

        If Not tcpcli.Client.Connected Then
            ' We've already lost the connection so don't call tcpcli.Available on socket
            SetErrorCode(2019)
            Try
                If bSsl And (Not sslStream Is Nothing) Then
                    sslStream.Close()
                Else
                    If Not ns Is Nothing Then
                        ns.Close()
                    End If
                End If
            Catch
                'ignore
            End Try
            intDBConnected = False
        Else
            Try
                bread = New BinaryReader(ns)
                Dim delimiter As String = "[MVSP001]"
                Dim linedata As New StringBuilder
                Dim bytes(1024) As Byte
                Dim resultsize As Integer = 0
                Dim returnindex As Integer = -1
                Dim datareceived As Boolean = False
                Dim logData As String = ""

                'Wait until either</response>|</errormessage> returned or Timeout event ---------------------
                If bSsl Then
                    logData = ReadDataBuffer
                End If
                returnindex = ReadDataBuffer.IndexOf(delimiter, 0, StringComparison.Ordinal)
                Do
                    If returnindex < 0 Then
                        While ns.DataAvailable() OrElse datareceived
                            If Not connecting AndAlso Not pingCheck AndAlso (m_forceClose OrElse (localForceCloseTimeout > 0 AndAlso delaywait >= localForceCloseTimeout * 1000)) Then
                                Exit While
                            Else
                                If bSsl Then
                                    datareceived = False
                                    resultsize = sslStream.Read(bytes, 0, bytes.Length)
                                    linedata.AppendFormat("{0}", Encoding.GetEncoding(0).GetString(bytes, 0, resultsize))
                                    If (resultsize > 1024) Then
                                        logData = logData & linedata.ToString()
                                        If (logData.IndexOf(delimiter, 0, StringComparison.Ordinal) < 0) Then
                                            logData = linedata.ToString()
                                            datareceived = True
                                            ReadDataBuffer = ReadDataBuffer + linedata.ToString()
                                            linedata.Remove(0, linedata.Length)
                                        Else
                                            logData = ""
                                        End If
                                    End If
                                Else
                                    resultsize = ns.Read(bytes, 0, bytes.Length)
                                    linedata.AppendFormat("{0}", Encoding.GetEncoding(0).GetString(bytes, 0, resultsize))
                                End If

                                interruptCheckIntervalCtl = 3
                            End If
                        End While
                        If linedata.Length > 0 Then
                            ReadDataBuffer = ReadDataBuffer + linedata.ToString()
                            If bSsl Then
                                logData = logData & linedata.ToString()
                            End If
                            linedata.Remove(0, linedata.Length)

                        End If

                        ' We've received all of the data waiting on the buffer. See if we have
                        ' now received the response string indicating that the MVSP call is complete.
                        If connecting Then
                            'connecting criteria loaded from connect.xml
                            'stored in array with identifier
                            If turbomode = False Then
                                'slow connects
                                For index = 0 To SetConnectXMLPos
                                    If ReadDataBuffer.Contains(ConnectSearch(index)) Then
                                        delimiter = ConnectTerminate(index)
                                        Exit For
                                    End If
                                Next
                            Else
                                'turbo connects
                                If ReadDataBuffer.Contains("Welcome to the mvBase telnet server.") Then
                                    delimiter = "You are connected to line "
                                End If
                                If ReadDataBuffer.Contains("ERROR: Bad Account or Account Password") Then
                                    delimiter = "ERROR: Bad Account or Account Password"
                                End If
                                If ReadDataBuffer.Contains("USER-ID?") Then
                                    delimiter = "USER-ID?"
                                End If
                                If ReadDataBuffer.Contains("unavailable on Server") Then
                                    delimiter = "unavailable on Server"
                                End If
                                If ReadDataBuffer.Contains("PickDP Server") Then
                                    delimiter = "PickDP Server"
                                End If
                                If ReadDataBuffer.Contains("D3 Socket Server") Then
                                    delimiter = "D3 Socket Server"
                                End If
                                If ReadDataBuffer.Contains("Welcome to the IBM UniVerse Telnet Server.") Then
                                    delimiter = "Welcome to the IBM UniVerse Telnet Server."
                                End If

                                If ReadDataBuffer.Contains("Enter user name:") Then
                                    delimiter = "Enter user name:"
                                End If
                                If ReadDataBuffer.Contains("Enter password:") Then
                                    delimiter = "Enter password:"
                                End If
                                If ReadDataBuffer.Contains("Account name or path") Then
                                    delimiter = "Account name or path"
                                End If
                                If ReadDataBuffer.Contains("Too many users") Then
                                    delimiter = "Too many users"
                                End If
                                If ReadDataBuffer.Contains("user licenses exceeded") Then
                                    delimiter = "user licenses exceeded"
                                End If
                                If ReadDataBuffer.Contains(" is not running") Then
                                    delimiter = " is not running"
                                End If
                            End If
                        End If

                        returnindex = ReadDataBuffer.IndexOf(delimiter, 0, StringComparison.Ordinal)

                        indexmark = ReadDataBuffer.IndexOf("[MVSP100]", 0, StringComparison.Ordinal)

                        If indexmark >= 0 Then
                            If mdebug Then
                                mdebug = False
                            Else
                                mdebug = True
                            End If
                            ' Strip any [MVSP100] from buffer
                            ReadDataBuffer = ReadDataBuffer.Remove(indexmark, 9)
                        End If


                        If interruptCheckInterval >= intCheckAliveSocket_Timeout Then
                            If pingCheck Then
                                'just return empty as this will halt the ping check rather than an endless loop
                                ReadData = ""
                                connectionTimer.Enabled = False
                                m_PingCheckInterrupted = True
                                Exit Function
                            End If
                            ' No query being executed, but check if network connection is still
                            ' viable every ~2 seconds while we are sitting idle
                            If (mdebug = False) Then
                                SendData(Chr(0), False)
                            End If
                            interruptCheckInterval = 0
                        End If

                        ' In case the connection was lost, check for viable connection
                        If Not tcpcli.Client.Connected Then
                            ' We lost the connection!
                            SetErrorCode(2020)
                            Try
                                If bSsl And (Not sslStream Is Nothing) Then
                                    sslStream.Close()
                                Else
                                    If Not ns Is Nothing Then
                                        ns.Close()
                                    End If
                                End If
                            Catch
                                'ignore
                            End Try
                            intDBConnected = False
                            m_forceClose = False
                            m_forceCloseTimeout = 0
                            ReadData = ""
                            Exit Function
                        End If

                        If returnindex < 0 Then
                            ' Normal response not yet encountered

                            If Not connecting And Not pingCheck Then
                                If m_forceClose OrElse (localForceCloseTimeout > 0 AndAlso delaywait >= localForceCloseTimeout * 1000) Then
                                    Try
                                        m_forceClose = False
                                        CloseConnection()
                                        If Not m_mvspPickPool Is Nothing Then
                                            ReConnect()
                                        Else
                                            ' we unexpectedly lost the connection and don't expect to reconnect
                                            m_forceCloseTimeout = 0
                                        End If
                                    Catch
                                        'ignore errors
                                    End Try
                                    ReadData = ""
                                    m_forceCloseInterrupted = True
                                    If intDBConnected OrElse m_mvspPickPool Is Nothing Then
                                        SetErrorCode(2031)
                                    Else
                                        ' we've lost the connection and were unable to reconnect
                                        SetErrorCode(2032)
                                    End If
                                    Exit Function
                                End If
                            End If

                            ' No query result or error message received...
                            ' Check if socket error has occured, but allow thread to
                            ' continue processing before checking again

                            If interruptCheckIntervalCtl < intCheckAliveSocket_MaxSleep Then
                                interruptCheckIntervalCtl += intCheckAliveSocket_AdjSleep
                                If interruptCheckIntervalCtl > intCheckAliveSocket_MaxSleep Then
                                    interruptCheckIntervalCtl = intCheckAliveSocket_MaxSleep
                                End If
                            End If
                            Thread.Sleep(interruptCheckIntervalCtl)
                            interruptCheckInterval = interruptCheckInterval + interruptCheckIntervalCtl
                            If localForceCloseTimeout > 0 Then
                                delaywait = delaywait + interruptCheckIntervalCtl
                            End If
                        End If
                    End If

                    If returnindex >= 0 Then
                        returnindex = returnindex + delimiter.Length
                        'return what was in the buffer and handle the what is after the divider mark
                        ReplyText = ReadDataBuffer.Substring(0, returnindex)
                        If Not connecting Then
                            'code the handle the output from traces
                            Dim outmessage As String = ""
                            indexmark = ReplyText.IndexOf("[MVSP010]", 0, StringComparison.Ordinal)
                            Do While indexmark >= 0
                                'get the notification out of the buffer nd put it on the outmessage string for processing
                                outmessage = ReadDataBuffer.Substring(indexmark, returnindex - indexmark)
                                ReadDataBuffer = ReadDataBuffer.Remove(indexmark, returnindex - indexmark)
                                indexmark = -1
                                returnindex = ReadDataBuffer.IndexOf(delimiter, 0, StringComparison.Ordinal)
                                If returnindex >= 0 Then
                                    returnindex = returnindex + delimiter.Length
                                    ReplyText = ReadDataBuffer.Substring(0, returnindex)
                                    indexmark = ReplyText.IndexOf("[MVSP010]", 0, StringComparison.Ordinal)
                                Else
                                    ReplyText = ""
                                End If
                                outmessage = StripProtocol(outmessage)
                                Dim rtnstring As String = ""
                                Dim rtnfunction As String = mvspfunctions.Extract(outmessage, 1)
                                Dim retryRqd As Integer = 0
                                If rtnfunction <> "" Then
                                    If Integer.TryParse(rtnfunction, retryRqd) AndAlso CInt(rtnfunction) = 1 Then
                                        rtnstring = mvspfunctions.Extract(outmessage, 2, 1)
                                        If rtnstring = "1" Then
                                            rtnstring = mvspfunctions.Extract(outmessage, 2, 2)
                                            If rtnstring <> "" AndAlso Integer.TryParse(rtnstring, retryRqd) AndAlso CInt(rtnstring) > 0 Then
                                                localForceCloseTimeout = CInt(rtnstring)
                                            Else
                                                localForceCloseTimeout = savedForceCloseTimeout
                                            End If
                                            delaywait = 0
                                        ElseIf rtnstring = "0" Then
                                            localForceCloseTimeout = 0
                                            delaywait = 0
                                        End If
                                    End If
                                End If
                            Loop
                        End If
                    End If
                Loop While returnindex < 0

                If returnindex < ReadDataBuffer.Length Then
                    ReadDataBuffer = ReadDataBuffer.Substring(returnindex)
                Else
                    ReadDataBuffer = ""
                End If

                'disable the timer
                connectionTimer.Enabled = False

                Return ReplyText

            Catch ex As Exception
                ' Error indicating MVSP server has failed or is no longer reachable
                intStatusCode = 2020
                intStatusMessage = "Connection to server lost"
                ReadData = ReadDataBuffer
                ReadDataBuffer = ""
                connectionTimer.Enabled = False
                m_forceClose = False
                m_forceCloseTimeout = 0
            End Try
        End If
    End Function

    'Send the data provided to the server
    '---------------------------------------------------------
    Friend Function SendData(ByVal sendText As String, ByVal sendCR As Boolean) As Boolean
        SendData = SendDataCore(sendText, sendCR, False)
    End Function
    Friend Function SendData(ByVal sendText As String) As Boolean
        SendData = SendDataCore(sendText, True, False)
    End Function

    Private Function SendDataBlock(ByVal sendText As String) As Boolean
        ' sends data in a block and treats it as one "line"
        SendDataBlock = SendDataCore(sendText, True, True)
    End Function

    Friend Function SendDataCore(ByVal sendText As String, ByVal sendCR As Boolean, ByVal useBlockWrite As Boolean) As Boolean
        ' Send requested string to server
        'what follows was causing an intermittent runtime error on the c++ client so it has been tweaked
        ' both non-ssl and ssl requests - as ssl cannot pass the command and LN_TERM in the same command without a specific function with a different license - expensive
        Try
            Dim sendpos As Integer
            Dim sendlen As Integer = sendText.Length
            Dim i As Integer = 0
            Dim bwrite As BinaryWriter
            If bSsl Then
                ' allow functions to switch server functions on and off
                Dim ssltext As String = ""
                Dim sendchar As Char
                Dim prefixchar As Char = ChrW(16)
                'QUERY LIST
                If Not useBlockWrite Then
                    Dim cmdbytes() As Byte
                    For i = 1 To sendlen
                        sendchar = CChar(sendText.Substring(i - 1, 1))
                        sendpos = AscW(sendchar)
                        If sendpos = 13 Or sendpos = 10 Or sendpos = 16 Then
                            ssltext = ssltext & prefixchar
                        End If
                        ssltext = ssltext + sendchar
                    Next
                    If sendCR Then
                        ssltext = ssltext & ChrW(13)
                    End If

                    cmdbytes = Encoding.GetEncoding(0).GetBytes(ssltext)
                    ' send the rest of the command
                    sslStream.Write(cmdbytes, 0, cmdbytes.Length)
                    sslStream.Flush()
                Else
                    Dim cmdbytes() As Byte
                    cmdbytes = Encoding.GetEncoding(0).GetBytes(sendText)
                    ' send the rest of the command
                    sslStream.Write(cmdbytes, 0, cmdbytes.Length)
                    sslStream.Flush()
                End If
            Else
                'non- SSL connections
                bwrite = New BinaryWriter(ns)
                Dim ssltext As String = ""
                Dim sendchar As Char
                Dim prefixchar As Char = ChrW(16)
                If Not useBlockWrite Then
                    Dim cmdbytes() As Byte
                    'QUERY LIST
                    If sendText.IndexOf(ChrW(13)) > -1 Or sendText.IndexOf(ChrW(10)) > -1 Or sendText.IndexOf(ChrW(16)) > -1 Then
                        For i = 1 To sendlen
                            sendchar = CChar(sendText.Substring(i - 1, 1))
                            sendpos = AscW(sendchar)
                            If sendpos = 13 Or sendpos = 10 Or sendpos = 16 Then
                                ssltext = ssltext & prefixchar
                            End If
                            ssltext = ssltext + sendchar
                        Next
                    Else
                        ssltext = sendText
                    End If
                    cmdbytes = Encoding.GetEncoding(0).GetBytes(ssltext)
                    bwrite.Write(cmdbytes, 0, ssltext.Length)
                    If sendCR Then
                        bwrite.Write(13) 'End with a carriage return
                    End If
                    bwrite.Flush()
                Else
                    Dim cmdbytes() As Byte
                    'QUERY LIST
                    cmdbytes = Encoding.GetEncoding(0).GetBytes(sendText)
                    bwrite.Write(cmdbytes)
                    bwrite.Flush()
                End If
            End If
            SendDataCore = True
        Catch ex As Exception
            Try
                If bSsl And (Not sslStream Is Nothing) Then
                    sslStream.Close()
                Else
                    If Not ns Is Nothing Then
                        ns.Close()
                    End If
                End If
            Catch
                'squash all errors
            End Try
            intDBConnected = False
            SetErrorCode(2020)
            SendDataCore = False
        End Try

    End Function

    Private Function SendDataText(ByVal sendText As String) As Boolean
        ' Send requested string to pick server
        Try
            If bSsl Then
                'add the carriage return for comparibility
                sendText = sendText & ChrW(&HD)
                Dim senditems() As Byte
                senditems = Encoding.GetEncoding(0).GetBytes(sendText)
                ' send the command
                sslStream.Write(senditems, 0, senditems.Length)
                sslStream.Flush()
            Else
                Dim swrite As StreamWriter
                'enhancmnt id 13100 exchanging binary writer and stringwriter for standard stream
                swrite = New StreamWriter(ns, Encoding.GetEncoding(0))
                swrite.WriteLine(sendText)
                swrite.Flush()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function SendClientId() As Integer

        'need the non-ssl connection handle in the client_id to be able to push/pop the connection
        Dim sockethandle As IntPtr
        sockethandle = tcpcli.Client.Handle
        Dim cr As Byte = 13
        Try
            Select Case connectLicenseType
                'this code works with the support connection parameter to specify user licensing
                'as such specific user licensing is supported here
                Case eLicenseType.LicenseTypeUser
                    If bSsl Then
                        Dim cmdbytes() As Byte = {&HFF, &HFA, &H27, 0, &H3, &H44, &H33, &H5F, &H43, &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &HFF, &HF0, cr, cr}
                        sslStream.Write(cmdbytes, 0, cmdbytes.Length)
                        sslStream.Flush()
                    Else
                        Dim bwrite As BinaryWriter = New BinaryWriter(ns)
                        Dim ConnectCommand() As Byte = {&HFF, &HFA, &H27, 0, &H3, &H44, &H33, &H5F, &H43, &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &HFF, &HF0}
                        bwrite.Write(ConnectCommand)
                        bwrite.Flush()
                    End If
                    Return 1
                Case eLicenseType.LicenseTypeEnterprise
                    If bSsl Then
                        Dim buffer(256) As Byte
                        Dim datalen As Integer = -1
                        If bWcf AndAlso Not wcflHelper Is Nothing Then
                            datalen = DoBuildClientIdWcf(sockethandle, buffer, buffer.Length)
                        Else
                            datalen = D3IPHelper.DoBuildClientId(sockethandle, buffer, buffer.Length)
                        End If
                        If datalen > 0 Then
                            'non-enterprise SSL implementation to pass the command as a series of bytes
                            Dim senditems() As Byte = {&HFF, &HFA, &H27, 0, &H3, &H44, &H33, &H5F, &H43, &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &H1}
                            Dim sendlast() As Byte = {&HFF, &HF0, cr, cr}
                            'send the start part
                            sslStream.Write(senditems, 0, senditems.Length)
                            'send the uniq bytes
                            sslStream.Write(buffer, 0, datalen)
                            'send the final parts of the telnet login
                            sslStream.Write(sendlast, 0, sendlast.Length)
                            sslStream.Flush()
                            Return datalen
                        Else
                            Return datalen
                        End If
                    Else
                        If bWcf AndAlso Not wcflHelper Is Nothing Then
                            Return DoSendTelnetClientIdWcf(sockethandle)
                        Else
                            Return D3IPHelper.DoSendTelnetClientId(sockethandle)
                        End If
                    End If
                Case eLicenseType.LicenseTypeConnectPool
                    If bSsl Then
                        Dim cmdbytes() As Byte = {&HFF, &HFA, &H27, 0, &H3, &H44, &H33, &H5F, &H43, &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &H1, &H51, &H5A, &H5A, &H57, &H52, &H53, &H50, &H4F, &HFF, &HF0, cr, cr}
                        sslStream.Write(cmdbytes, 0, cmdbytes.Length)
                        sslStream.Flush()
                    Else
                        Dim bwrite As BinaryWriter = New BinaryWriter(ns)
                        Dim ConnectCommand() As Byte = {&HFF, &HFA, &H27, 0, &H3, &H44, &H33, &H5F, &H43, &H4C, &H49, &H45, &H4E, &H54, &H49, &H44, &H1, &H51, &H5A, &H5A, &H57, &H52, &H53, &H50, &H4F, &HFF, &HF0}
                        bwrite.Write(ConnectCommand)
                        bwrite.Flush()
                    End If
                    Return 1
                Case Else
                    Return -98
            End Select
        Catch ex As Exception
            Return -99
        End Try
    End Function

    Private Function LoadWcfHelper(ByRef opContext As Object) As Integer
        Dim status As Integer = -1 ' an unusual value that we should never see
        ' if this is being called for WCF step 1 or 2 before wcfhelper is first instantiated, status will be unchanged
        If bWcf = True Then
            If wcflHelper Is Nothing Then
                ' do pre-initial setup for WCF
                Dim wcfhelperPath As String = Reflection.Assembly.GetExecutingAssembly.Location & "\d3wcfhelper.dll"
                Try
                    Dim helperAssembly As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(wcfhelperPath)
                    Dim class_list() As Type = helperAssembly.GetExportedTypes()
                    Dim t As Type
                    For Each t In class_list
                        wcflType = t
                        If wcflType.IsClass Then
                            wcflHelper = Activator.CreateInstance(wcflType, opContext)
                            ' if seteoperation_context works then we are ready to go and we should never go thru here again
                            If Not wcflHelper Is Nothing Then
                                status = 0
                                Exit For
                            End If
                        End If
                    Next
                Catch ex As Exception
                    status = -3
                End Try
                ' this assumes that there are only two possible path, else you can loop thru an array here
                If wcflHelper Is Nothing Then
                    wcfhelperPath = Reflection.Assembly.GetExecutingAssembly.Location & "\d3wcfhelper64.dll"
                    Try
                        Dim helperAssembly As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(wcfhelperPath)
                        Dim class_list() As Type = helperAssembly.GetExportedTypes()
                        Dim t As Type
                        For Each t In class_list
                            wcflType = t
                            If wcflType.IsClass Then
                                wcflHelper = Activator.CreateInstance(wcflType, opContext)
                                ' if seteoperation_context works then we are ready to go and we should never go thru here again
                                If Not wcflHelper Is Nothing Then
                                    status = 0
                                    Exit For
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        status = -3
                    End Try
                End If
            Else
                ' not the first time to set the operation context so just call the function
                Try
                    Dim helperFunction As Reflection.MethodInfo = wcflType.GetMethod("SetOperationContext", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                    If Not helperFunction Is Nothing Then
                        helperFunction.Invoke(wcflHelper, New Object() {opContext})
                        ' if seteoperation_context works then we are ready to go and we should never go thru here again
                        status = 0
                    Else
                        status = -2
                    End If
                Catch ex As Exception
                    status = -3
                End Try
            End If
        End If
        Return status
    End Function

    Private Function DoBuildClientIdWcf(ByVal SocketHandle As IntPtr, ByRef Buffer As Byte(), ByVal BufSize As Integer) As Integer
        Dim intRet As Integer = -1
        If Not wcflHelper Is Nothing Then
            Try
                Dim helperFunction As Reflection.MethodInfo = wcflType.GetMethod("BuildClientId", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If Not helperFunction Is Nothing Then
                    Dim tmpHandle As UInteger = CType(SocketHandle.ToInt32(), UInteger)
                    intRet = CInt(helperFunction.Invoke(wcflHelper, New Object() {tmpHandle, Buffer, BufSize}))
                End If
            Catch ex As Exception
                intRet = -2
            End Try
        End If
        Return intRet
    End Function

    Private Function DoSendTelnetClientIdWcf(ByVal SocketHandle As IntPtr) As Integer
        Dim intRet As Integer = -1
        If Not wcflHelper Is Nothing Then
            Try
                Dim helperFunction As Reflection.MethodInfo = wcflType.GetMethod("SendTelnetClientId", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If Not helperFunction Is Nothing Then
                    Dim tmpCommand As Byte = Convert.ToByte(39)
                    Dim tmpBuffer(0) As Byte
                    Dim tmpHandle As UInteger = CType(SocketHandle.ToInt32(), UInteger)
                    Dim tmpBufSize As Integer = 0
                    intRet = CInt(helperFunction.Invoke(wcflHelper, New Object() {tmpHandle, tmpCommand, tmpBuffer, tmpBufSize}))
                End If
            Catch ex As Exception
                intRet = -2
            End Try
        End If
        Return intRet
    End Function

    Private Function StripProtocol(ByVal indata As String) As String
        'this removes the server communicatoin protocol prefixes from the returned data so that it is easier to work with
        'Usual format of the prefixes [MVSPNNN]
        'Current list- 000 successful return followed by | as a divider followed by the return value from the subroutine
        '              - 998 Return value 1 (event only)
        '              - 999 server back reports failure in the subroutine execution. modified to support error message information
        '              - 100 debug commands sent from server when encountered (not often)
        intStatusCode = 0
        Dim mark As Integer
        Dim markstr As String
        Dim modClientReadFlg As Boolean = False
        Try
            If indata.Substring(0, 5) = "[MVSP" Then
                markstr = indata.Substring(0, 9)
                If markstr = "[MVSP500]" Then
                    modClientReadFlg = True
                End If
                indata = indata.Substring(10)
            Else
                mark = indata.IndexOf("[MVSP", 0, StringComparison.Ordinal)
                markstr = indata.Substring(mark, 9)
                If markstr = "[MVSP500]" Then
                    modClientReadFlg = True
                End If
                indata = indata.Substring(mark)
                indata = indata.Substring(10)
            End If

            mark = indata.IndexOf("[MVSP001]", 0, StringComparison.Ordinal)
            indata = indata.Substring(0, mark - 1)

            If modClientReadFlg = True Then
                indata = indata.Replace("[MVSP@001]", "[MVSP001]")
            End If
            StripProtocol = indata

            If markstr = "[MVSP999]" Then
                'server side error so pass to statuscode and detect that state in the calling function
                SetErrorCode(intServerError)
                intStatusMessage = StripProtocol
            End If
        Catch ex As Exception
            ' This error should not occur
            SetErrorCode(2013)
            StripProtocol = ""
            If internalErrorMsgBox Then
                MsgBox(intStatusMessage, MsgBoxStyle.Critical, "Serious Internal Error")
            Else
                Throw New System.Exception("Serious Internal Error")
            End If
        End Try
    End Function

    'Process the initial data returned from a connect and saves the details to appropriate fields
    Private Sub LoadConnectdata(ByVal instr As String)
        '-----------------------------------------------------
        Dim rtn() As String
        Dim plat As String = ""
        Dim env As String = ""
        Dim pib() As String
        Dim envarr() As String

        intServerVersion = mvspfunctions.Extract(instr, 1)
        plat = mvspfunctions.Extract(instr, 2)
        env = mvspfunctions.Extract(instr, 3)
        intPlatform = plat
        intEnv = env

        rtn = intServerVersion.Split(CChar(" "))
        intServerVersion = mvspfunctions.Extract(rtn(2), 1, 1)
        intSoftwareSerialNo = mvspfunctions.Extract(rtn(2), 1, 2)
        pib = intPlatform.Split(CChar(" "))
        intPlatform = pib(5)

        envarr = plat.Split(CChar(" "))
        intConnectedPib = CInt(envarr(3))
        isBlockReadSupported = mvspfunctions.Extract(intEnv, 1, 2) = "1"
    End Sub


    'Logon a new user to the Attached database
    '---------------------------------------------------------------------------------------------------------------------------------------
    Private Function LogonUser(ByVal userName As String, ByVal password As String) As Boolean
        '-----------------------------------------------------------------------------------
        Dim mvspName As String
        mvspName = userName & ChrW(254) & password
        intStatusCode = 0

        'pass version information back to the server to store in the database for limited traceability
        mvspName = mvspName & ChrW(254) & TIGRCommon.localusername & ChrW(254) & TIGRCommon.localhostname & ChrW(254) & TIGRCommon.appname & ChrW(254) & ".NET" & ChrW(254) & clientversion
        SendData("LOGON" & " " & mvspName)

        If (ReadData(False)).Contains("LOGON OK") Then
            Return True
        Else
            Return False
        End If
    End Function

    Const intValidConnectTimeout As Integer = 3000

    ''' <summary>
    ''' Perform the pre-connect step Logto() did after UniObject() previously would do 
    '''   and sets the connection ready to process MVSP commands
    ''' </summary>
    ''' <param name="accountName">Account Name to target MVSP Commands in</param>
    ''' <param name="password">Password for the Account</param>
    ''' <returns>Returns true if swap is successful</returns>
    ''' <remarks>
    ''' This function must be called after the Connect() function is called and 
    ''' before any MVSP function is called
    ''' </remarks>
    Public Function Logto(ByVal accountName As String, ByVal password As String) As Boolean
        Dim Mv2comm As String
        Dim mv2rec As String
        Dim logtoResult As Boolean = False
        Dim ctrlFM As String = "þ"
        Dim logtoMode As String = "0"

        intStatusCode = 0

        If accountName = "" Then
            Return False
        End If

        If Not intDBConnected Then
            SetErrorCode(2012)
            Return logtoResult
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not SetInUse(True) Then
            SetErrorCode(2033)
            Return logtoResult
        End If

        If accountName.Contains(ctrlFM) Then
            logtoMode = mvspfunctions.Extract(accountName, 2)
            accountName = mvspfunctions.Extract(accountName, 1)
        End If


        'Prepare the strings for sending to the server
        Mv2comm = ""
        mv2rec = ""

        ' Always use LOGTODIFF for MVSP832 indirect, and LOGTO for anything else.
        If logtoMode = "1" AndAlso mvsp832 Then
            If password = "" Then
                Mv2comm = "LOGTODIFF " & accountName
            Else
                Mv2comm = "LOGTODIFF " & accountName & ChrW(254) & password
            End If
        Else
            If password = "" Then
                Mv2comm = "LOGTO " & accountName
            Else
                Mv2comm = "LOGTO " & accountName & ChrW(254) & password
            End If
        End If

        If SendData(Mv2comm) Then
            'Read any returned Data
            mv2rec = ReadData(False)
            If intDBConnected And Not m_forceCloseInterrupted Then
                mv2rec = StripProtocol(mv2rec)
                If mvspfunctions.Extract(mv2rec, 1) = accountName Then
                    logtoResult = True
                End If
            Else
                mv2rec = ""
            End If

        End If

        SetInUse(False)
        Return logtoResult

    End Function


    Friend Function Logto(ByVal accountName As String, ByVal password As String, ByVal useTimeout As Boolean) As Boolean
        Dim Mv2comm As String
        Dim mv2rec As String
        Dim logtoResult As Boolean = False
        Dim ctrlFM As String = "þ"
        Dim logtoMode As String = "0"

        intStatusCode = 0

        If accountName = "" Then
            Return False
        End If

        If Not intDBConnected Then
            SetErrorCode(2012)
            Return logtoResult
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not SetInUse(True) Then
            SetErrorCode(2033)
            Return logtoResult
        End If

        If accountName.Contains(ctrlFM) Then
            logtoMode = mvspfunctions.Extract(accountName, 2)
            accountName = mvspfunctions.Extract(accountName, 1)
        End If


        'Prepare the strings for sending to the server
        Mv2comm = ""
        mv2rec = ""

        ' Always use LOGTODIFF for MVSP832 indirect, and LOGTO for anything else.
        If logtoMode = "1" AndAlso mvsp832 Then
            If password = "" Then
                Mv2comm = "LOGTODIFF " & accountName
            Else
                Mv2comm = "LOGTODIFF " & accountName & ChrW(254) & password
            End If
        Else
            If password = "" Then
                Mv2comm = "LOGTO " & accountName
            Else
                Mv2comm = "LOGTO " & accountName & ChrW(254) & password
            End If
        End If

        Try
            If useTimeout Then
                tcpcli.SendTimeout = intValidConnectTimeout
                tcpcli.ReceiveTimeout = intValidConnectTimeout
            End If
        Catch ex As Exception
        End Try

        If SendData(Mv2comm) Then
            'Read any returned Data
            mv2rec = ReadData(False, useTimeout)
            If intDBConnected And Not m_forceCloseInterrupted And Not m_PingCheckInterrupted Then
                mv2rec = StripProtocol(mv2rec)
                If mvspfunctions.Extract(mv2rec, 1) = accountName Then
                    logtoResult = True
                End If
            Else
                mv2rec = ""
            End If

        End If

        If useTimeout Then
            Try
                tcpcli.SendTimeout = 0
                tcpcli.ReceiveTimeout = 0
            Catch ex As Exception
            End Try
        End If

        SetInUse(False)
        Return logtoResult

    End Function


    'code added to support the setting and clearing of errors
    Private Function SetErrorCode(ByVal statusCode As Integer) As Boolean
        intStatusCode = statusCode

        If statusCode <> 0 Then
            intStatusMessage = GetMessageXml(intStatusCode)
        Else
            ' If the status code passed in is 0, then set the status message
            ' to "OK".
            intStatusMessage = "OK"
        End If

        Return True
    End Function

    Private Function SetErrorCode(ByVal statusCode As Integer, ByVal statusSubCode As Integer) As Boolean
        intStatusCode = statusCode

        If statusCode <> 0 Then
            intStatusMessage = GetMessageXml(intStatusCode) & " (" & statusSubCode.ToString & ")"
        Else
            ' If the status code passed in is 0, then set the status message
            ' to "OK".
            intStatusMessage = "OK"
        End If

        Return True
    End Function

    Private Function SetFileErrorCode(ByVal statusCode As Integer, ByVal statusMessage As String) As Boolean
        intStatusCode = statusCode

        If statusCode <> 0 Then
            intStatusMessage = statusMessage
        Else
            ' If the status code passed in is 0, then set the status message
            ' to "OK".
            intStatusMessage = "OK"
        End If
        Return True
    End Function

    ''' <summary>
    ''' Makes syscall execute command and gets back results. Runs an INTERNAL call.
    ''' </summary>
    ''' <param name="command">This is the command to be run through EXECUTE</param>
    ''' <returns>Returns yes/no flag</returns>
    Public Function Execute(ByVal command As String) As Boolean
        Return Execute(command, False)
    End Function

    Friend Function Execute(ByVal command As String, ByVal pingCheck As Boolean) As Boolean
        Dim ExecResult As Boolean = False

        intStatusCode = 0

        If command = "" Then
            Return False
        End If

        If Not intDBConnected Then
            SetErrorCode(2012)
            Return ExecResult
        End If

        ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
        If Not pingCheck AndAlso Not SetInUse(True) Then
            SetErrorCode(2033)
            Return ExecResult
        End If

        'Prepare the strings for sending to the server
        Dim Mv127rec As String = ""
        If Me.SendData("EXECUTE " & command & ChrW(254) & intData) Then
            'Read any returned Data
            Mv127rec = ReadData(False, pingCheck)
            If intDBConnected And Not m_forceCloseInterrupted Then
                If Not pingCheck OrElse Not m_PingCheckInterrupted Then
                    Mv127rec = StripProtocol(Mv127rec)
                    intReturning = mvspfunctions.Extract(Mv127rec, 1)
                    intCapturing = mvspfunctions.Delete(Mv127rec, 1)
                    intData = ""
                    ExecResult = True
                End If
            End If
            Mv127rec = Nothing
        End If
        If ExecResult = False Then
            intReturning = ""
            intCapturing = ""
        End If

        If Not pingCheck Then
            SetInUse(False)
        End If

        Return ExecResult

    End Function

    'check the server version number and set control flags
    Private Sub setversion()
        Dim sv1 As Integer = 0
        Dim sv2 As Integer = 0
        Dim sv3 As Integer = 0
        Dim ary() As String
        ary = intServerVersion.Split(CChar("."))
        sv1 = CInt(ary(0))
        sv2 = CInt(ary(1))
        sv3 = CInt(ary(2))

        If (sv1 >= 1 And sv2 >= 2) Or sv1 >= 2 Then
            ai35122 = True
        End If

        If (sv1 >= 1 And sv2 >= 4) Or sv1 >= 2 Then
            ai35456 = True
        End If

        If (sv1 >= 1 And sv2 >= 5) Or sv1 >= 2 Then
            ai35867 = True
        End If

        If (sv1 >= 1 And sv2 >= 8 And sv3 >= 8) Or (sv1 >= 1 And sv2 >= 9) Or sv1 >= 2 Then
            mvsp832 = True
        End If

        If (sv1 >= 1 And sv2 >= 8 And sv3 >= 12) Or (sv1 >= 1 And sv2 >= 9) Or sv1 >= 2 Then
            PingCmdSupported = True
        End If

    End Sub

    'check server version number for version check
    Friend Sub versioncheck(ByVal ActionItem As String)
        'provide version level information for backwards compatibility
        If ActionItem = "ai35122" Then
            If ai35122 = False Then
                Throw New System.Exception("Not supported on the server. Needs MVSP 1.2 or later")
            End If
        End If

    End Sub


    'attempt to provide logging of sent anr received data for simplifying debug and supporting DEV
    'for complex system issues that cannot be reproduced in DEV
    Private Sub MVSPLog(ByVal text As String, ByVal location As String)
        If MVSPLogFlag = True Then
            Dim value As Integer
            Dim byteArray(text.Length) As Byte
            Dim ctr As Integer
            For ctr = 1 To text.Length
                byteArray(ctr - 1) = CByte(AscW(text.Substring(ctr, 1)))
            Next

            Dim logentry As String = ""
            logentry = "Application: " & TIGRCommon.appname & vbCrLf & _
                "Client version: " & clientversion & vbCrLf & _
                "Mode: " & location & vbCrLf
            logentry = logentry & _
                "SSL = " & bSsl & vbCrLf & _
                "License type: " & connectLicenseType & vbCrLf
            logentry = logentry & _
                "Server version: " & serverVersion & vbCrLf & vbCrLf & _
                text


            If location = "send" Then
                value = 0
            Else
                value = 1
            End If

            EventLog.WriteEntry("MVSPClient", logentry, EventLogEntryType.Information, value, CType(1, Int16), byteArray)

            logentry = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Subroutine object used to call a rule module with parameters
    ''' </summary>
    Public Class mvSubroutine
        Private mConnection As Pick
        Private mIndex As Integer
        Private mParams As New ArrayList
        Private mSubName As String
        Private mParamCount As Integer
        Private mMaxParamCount As Integer = 10
        Private mvspfunctions As New Functions
        Private SMChar As String = ChrW(255)

        ''' <summary>
        ''' Calls the rule module with the parameters set by SetArgs
        ''' </summary>
        ''' <returns>True if the call succeeded</returns>
        Public Function MvCall() As Boolean
            'Check connection is still online
            If Not mConnection.dbConnected Then
                mConnection.SetErrorCode(2012)
                Return False
            End If

            ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
            If Not mConnection.SetInUse(True) Then
                mConnection.SetErrorCode(2033)
                Return False
            End If

            Dim strsend As String = ""
            Dim strrec As String
            Dim i As Integer
            Dim j As Integer
            Dim useBlockWrite As Boolean = False
            Dim blockResponse As String
            Dim blockSize As Integer
            Dim success As Boolean = True
            Dim retry As Boolean = True
            Dim results As New ArrayList
            Dim parts() As String
            Dim partIndex As Integer = 0
            Dim delimiter() As String = {"[MVSP001]"}
            Dim errmsg As String

            'Check if any parameter is large enough to require block write
            If (mConnection.isBlockReadSupported And mConnection.minBlockReadSize >= 0) AndAlso mParamCount > 0 Then
                For j = 1 To mParamCount
                    If mParams(j - 1).Length >= mConnection.minBlockReadSize Then
                        useBlockWrite = True
                        Exit For
                    End If
                Next
            End If

            Do While retry
                retry = False
                If Not useBlockWrite Then
                    strsend = "CALL "
                Else
                    strsend = "CALLB "
                End If
                strsend = strsend & mSubName & Chr(253) & mParamCount
                If mConnection.SendData(strsend) Then
                    If mParamCount > 0 Then
                        j = 1
                        Do While j <= mParamCount AndAlso success
                            strsend = CStr(mParams(j - 1))
                            If useBlockWrite Then
                                ' Send block read start command
                                blockSize = System.Text.Encoding.GetEncoding(0).GetBytes(strsend).Length
                                mConnection.SendData(j & " " & blockSize)
                                If blockSize > 0 Then
                                    blockResponse = mConnection.ReadData(False)
                                    If Not mConnection.m_forceCloseInterrupted Then
                                        blockResponse = mConnection.StripProtocol(blockResponse)
                                        'Check if response is "RS n" where n is the size of the block being sent
                                        If blockResponse <> "RS " & blockSize Then
                                            mConnection.SetErrorCode(2029)
                                            mConnection.intStatusMessage = blockResponse
                                            success = False
                                        End If
                                    Else
                                        success = False
                                    End If
                                    If success Then
                                        ' Send the block
                                        mConnection.SendDataBlock(strsend)
                                        blockResponse = mConnection.ReadData(False)
                                        If Not mConnection.m_forceCloseInterrupted Then
                                            blockResponse = mConnection.StripProtocol(blockResponse)
                                            'Check if response is "RC n" where n is the size of the block being sent
                                            If blockResponse <> "RC " & blockSize Then
                                                mConnection.SetErrorCode(2030)
                                                mConnection.intStatusMessage = blockResponse
                                                success = False
                                            End If
                                        Else
                                            success = False
                                        End If
                                    End If
                                End If
                            ElseIf Not mConnection.SendData(strsend) Then
                                success = False
                            End If
                            j = j + 1
                        Loop
                    End If
                Else
                    success = False
                End If

                If success Then
                    strsend = mConnection.ReadData(False)
                    If Not strsend.Contains("[MVSP999]") Then
                        If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                            Dim received As String = strsend
                            parts = received.Split(delimiter, StringSplitOptions.None)
                            'keep reading until all the parameters have been returned
                            Do While parts.GetLength(0) <= mParamCount + 1 AndAlso success
                                strsend = mConnection.ReadData(False)
                                If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                                    received = received & strsend
                                    parts = received.Split(delimiter, StringSplitOptions.None)
                                Else
                                    If Not mConnection.m_forceCloseInterrupted Then
                                        mConnection.SetErrorCode(2020)
                                    End If
                                    success = False
                                End If
                            Loop
                            strsend = received
                        Else
                            If Not mConnection.m_forceCloseInterrupted Then
                                mConnection.SetErrorCode(2020)
                            End If
                            success = False
                        End If
                    Else
                        'server side error
                        mConnection.SetErrorCode(intServerError)
                        mConnection.intStatusMessage = mConnection.StripProtocol(strsend)
                        If mConnection.intStatusMessage.Contains("[MVSPRETRY]") Then
                            retry = True
                        Else
                            success = False
                        End If
                    End If
                End If
            Loop

            If success Then
                parts = strsend.Split(delimiter, StringSplitOptions.None)
                results.Add(parts(0) & "[MVSP001]")
                For i = 1 To mParamCount
                    Try
                        If parts(i) <> "" Then
                            results.Add(parts(i) & "[MVSP001]")
                        End If
                    Catch ex As Exception
                        Exit For
                    End Try
                Next

                Do While results.Count < mParamCount + 1 AndAlso success
                    strsend = mConnection.ReadData(False)
                    If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                        parts = strsend.Split(delimiter, StringSplitOptions.None)
                        partIndex = 0
                        For i = 1 To mParamCount
                            Try
                                If parts(partIndex) <> "" Then
                                    results.Add(parts(i - 1) & "[MVSP001]")
                                End If
                                partIndex = partIndex + 1
                            Catch ex As Exception
                            End Try
                        Next
                    Else
                        If Not mConnection.m_forceCloseInterrupted Then
                            mConnection.SetErrorCode(2020)
                        End If
                        success = False
                    End If
                Loop
            End If

            If success Then
                strrec = mConnection.StripProtocol(CStr(results(0)))
                'Now process the events
                Dim netevents As String = ""
                netevents = mvspfunctions.Extract(strrec, 1)
                errmsg = mvspfunctions.Extract(strrec, 2)
                mConnection.ProcessNetEvents(netevents)
                For i = 1 To mParamCount
                    strsend = mConnection.StripProtocol(CStr(results(i)))
                    mParams(i - 1) = strsend
                Next
            End If

            mConnection.SetInUse(False)
            Return success
        End Function

        Public Sub New(ByVal rulemodule As String, ByVal pcount As Integer, ByVal connection As Pick)
            mConnection = connection
            If rulemodule = "" Then
                connection.SetErrorCode(2024)
                Throw New System.Exception(connection.statusMessage)
            End If
            mSubName = rulemodule
            If pcount < 0 Or pcount > mMaxParamCount Then
                connection.SetErrorCode(2025)
                Throw New System.Exception(connection.statusMessage)
            End If
            mParamCount = pcount
            mParams.Clear()
            Dim i As Integer
            For i = 0 To mMaxParamCount - 1
                mParams.Add("")
            Next
        End Sub

        ''' <summary>
        ''' Sets a parameter to be passed to the rule module
        ''' </summary>
        ''' <param name="paramNumber">Parameter number (0 based)</param>
        ''' <param name="parameter">Parameter value</param>
        Public Sub SetArgs(ByVal paramNumber As Integer, ByVal parameter As String)
            If paramNumber < 0 Or paramNumber > mMaxParamCount - 1 Then
                mConnection.SetErrorCode(2026)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            mParams(paramNumber) = parameter.Replace(SMChar, "")
        End Sub

        ''' <summary>
        ''' Gets a parameter returned by the rule module
        ''' </summary>
        ''' <param name="paramNumber">Parameter number (0 based)</param>
        ''' <returns>Parameter value</returns>
        Public Function GetArgs(ByVal paramNumber As Integer) As String
            If paramNumber < 0 Or paramNumber > mMaxParamCount - 1 Then
                mConnection.SetErrorCode(2026)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            GetArgs = CStr(mParams(paramNumber))
        End Function

        Public ReadOnly Property GetName() As String
            Get
                Return mSubName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Index object used to walk an index of a file
    ''' </summary>
    Public Class mvIndex
        Private mConnection As Pick
        Private mIndex As Integer
        Private iFileName As String = ""
        Private iIndex As String = ""
        Private iIndexKey As String = ""
        Private iItemid As String = ""
        Private mvspfunctions As New Functions

        Public Property indexKey() As String
            Get
                Return iIndexKey
            End Get
            Set(ByVal value As String)
                iIndexKey = value
            End Set
        End Property

        Public Property itemId() As String
            Get
                Return iItemid
            End Get
            Set(ByVal value As String)
                iItemid = value
            End Set
        End Property

        Public Sub New_ORIG(ByVal fileName As String, ByVal index As String, ByVal connection As Pick)
            mConnection = connection
            If Not connection.dbConnected Then
                connection.SetErrorCode(2021)
                Throw New System.Exception(connection.statusMessage)
            End If
            Dim strsend As String = ""
            If fileName = "" Then
                connection.SetErrorCode(2022)
                Throw New System.Exception(connection.statusMessage)
            End If
            If index = "" Then
                connection.SetErrorCode(2023)
                Throw New System.Exception(connection.statusMessage)
            End If
            strsend = "ROOT " & fileName & ChrW(254) & index
            If Not mConnection.SendData(strsend) Then
                connection.SetErrorCode(2020)
                Throw New System.Exception(connection.statusMessage)
            End If
            Dim strrec As String = ""
            strrec = mConnection.ReadData(False)
            If Not mConnection.intDBConnected OrElse mConnection.m_forceCloseInterrupted Then
                Throw New System.Exception(connection.statusMessage)
            End If
            strrec = mConnection.StripProtocol(strrec)
            If mvspfunctions.Extract(strrec, 1) = "0" Then
                mIndex = CInt(mvspfunctions.Extract(strrec, 2))
                iFileName = fileName
                iIndex = index
            Else
                strrec = Nothing
                strsend = Nothing
                Throw New System.Exception(mvspfunctions.Extract(strrec, 2))
            End If
            strrec = Nothing
            strsend = Nothing
        End Sub

        Public Sub New(ByVal fileName As String, ByVal index As String, ByVal connection As Pick)
            mConnection = connection
            If Not connection.dbConnected Then
                connection.SetErrorCode(2021)
                Throw New System.Exception(connection.statusMessage)
            End If
            Dim strsend As String = ""
            If fileName = "" Then
                connection.SetErrorCode(2022)
                Throw New System.Exception(connection.statusMessage)
            End If
            If index = "" Then
                connection.SetErrorCode(2023)
                Throw New System.Exception(connection.statusMessage)
            End If
            ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
            If Not connection.SetInUse(True) Then
                connection.SetErrorCode(2033)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            Dim strrec As String = ""
            Dim success As Boolean = False
            Dim errmsg As String = ""
            strsend = "ROOT " & fileName & ChrW(254) & index
            If mConnection.SendData(strsend) Then
                strrec = mConnection.ReadData(False)
                If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                    strrec = mConnection.StripProtocol(strrec)
                    If mvspfunctions.Extract(strrec, 1) = "0" Then
                        mIndex = CInt(mvspfunctions.Extract(strrec, 2))
                        iFileName = fileName
                        iIndex = index
                        success = True
                    Else
                        errmsg = mvspfunctions.Extract(strrec, 2)
                    End If
                Else
                    errmsg = connection.statusMessage
                End If
            Else
                connection.SetErrorCode(2020)
                errmsg = connection.statusMessage
            End If
            connection.SetInUse(False)
            strrec = Nothing
            strsend = Nothing
            If Not success Then
                Throw New System.Exception(errmsg)
            End If
        End Sub

        ''' <summary>
        ''' Moves through the index using the operator supplied
        ''' </summary>
        ''' <param name="indexOperator">Index operator</param>
        Public Function FileKey(ByVal indexOperator As Char) As Object
            If Not mConnection.dbConnected Then
                mConnection.SetErrorCode(2021)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
            If Not mConnection.SetInUse(True) Then
                mConnection.SetErrorCode(2033)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            Dim strsend As String
            Dim strrec As String
            Dim success As Boolean = False
            strsend = "KEY " & mIndex & ChrW(254) & indexOperator & ChrW(254) & indexKey & ChrW(254) & itemId
            If mConnection.SendData(strsend) Then
                strrec = mConnection.ReadData(False)
                If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                    strrec = mConnection.StripProtocol(strrec)
                    If mvspfunctions.Extract(strrec, 1) = "0" Then
                        iIndexKey = mvspfunctions.Extract(strrec, 2)
                        strrec = mvspfunctions.Delete(strrec, 1)
                        strrec = mvspfunctions.Delete(strrec, 1)
                        iItemid = strrec
                        success = True
                    Else
                        mConnection.SetErrorCode(2027)
                    End If
                End If
            Else
                mConnection.SetErrorCode(2020)
            End If
            mConnection.SetInUse(False)
            strsend = Nothing
            strrec = Nothing
            FileKey = ""
            If Not success Then
                Throw New System.Exception(mConnection.statusMessage)
            End If
        End Function

        ''' <summary>
        ''' Closes the index root
        ''' </summary>
        ''' <returns>Boolean</returns>
        Public Function FileCloseRoot() As Boolean
            If Not mConnection.dbConnected Then
                mConnection.SetErrorCode(2021)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            ' Set in-use flag to detect attempts by multiple threads to use the same Pick object
            If Not mConnection.SetInUse(True) Then
                mConnection.SetErrorCode(2033)
                Throw New System.Exception(mConnection.statusMessage)
            End If
            Dim strsend As String
            Dim success As Boolean = False
            Try
                strsend = "CLOSEROOT " & mIndex
                If mConnection.SendData(strsend) Then
                    strsend = mConnection.ReadData(False)
                    If mConnection.intDBConnected AndAlso Not mConnection.m_forceCloseInterrupted Then
                        strsend = mConnection.StripProtocol(strsend)
                        success = True
                    End If
                Else
                    mConnection.SetErrorCode(2020)
                End If
            Catch ex As Exception
            End Try
            mConnection.SetInUse(False)
            mIndex = 0
            iFileName = ""
            iIndex = ""
            Return success
        End Function
    End Class

#Region "Enum"

    Public Enum eLicenseType
        LicenseTypeUser = 0
        LicenseTypeEnterprise = 1
        LicenseTypeConnectPool = 2
    End Enum

    Private Enum ePacketCommand
        PacketCommandTimeout = 1
    End Enum
#End Region

End Class
