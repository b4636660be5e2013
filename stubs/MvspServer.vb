' The stand-in MVSP server: a small working replacement for the MultiValue database's MVSP socket
' server, which can't be had here. It speaks what ../shared/mvsp-server.md describes, listens on
' the loopback address only and keeps its data in memory. Start it with the options of Main, or
' through this class (tests start it in-process on a free port).
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Public Class MvspServer
    Friend Const AM As Char = ChrW(254)
    Friend Shared ReadOnly Enc As Text.Encoding = Text.Encoding.GetEncoding(1252)

    ''' <summary>The port to listen on; 0 takes any free one, and Start sets the port taken.</summary>
    Public Property Port As Integer
    Public Property UserLicences As Integer = 10
    ''' <summary>Connection-pool licences: 0, the default, leaves pooling unsupported.</summary>
    Public Property PoolLicences As Integer
    ''' <summary>A PKCS#12 certificate: when set, the server speaks TLS instead of plain TCP.</summary>
    Public Property CertificateFile As String = ""
    Public Property CertificatePassword As String = ""
    ''' <summary>The server version the connect data reports.</summary>
    Public Property Version As String = "1.9.8"
    ''' <summary>The certificate the last TLS client presented, or Nothing.</summary>
    Public Property ClientCertificate As X509Certificate

    Friend ReadOnly Users As New Dictionary(Of String, String)
    Friend ReadOnly Accounts As New Dictionary(Of String, Account)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Item locks of all sessions: account, file and item id joined by AM.</summary>
    Friend ReadOnly Locks As New Dictionary(Of String, Session)
    ''' <summary>Guards Accounts, their files and Locks.</summary>
    Friend ReadOnly DataLock As New Object
    Friend Certificate As X509Certificate2
    Private ReadOnly m_Sessions As New List(Of Session)
    Private m_Listener As TcpListener

    Public Sub New()
        AddAccount("MVSP")
    End Sub

    ''' <summary>Adds a user, given as name:password.</summary>
    Public Sub AddUser(ByVal spec As String)
        Dim parts() As String = spec.Split(New Char() {":"c}, 2)
        Users(parts(0)) = If(parts.Length > 1, parts(1), "")
    End Sub

    ''' <summary>Adds an account with its MD file, given as name or name:password.</summary>
    Public Sub AddAccount(ByVal spec As String)
        Dim parts() As String = spec.Split(New Char() {":"c}, 2)
        Dim account As New Account With {.Name = parts(0), .Password = If(parts.Length > 1, parts(1), "")}
        account.Files("MD") = New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        SyncLock DataLock
            Accounts(account.Name) = account
        End SyncLock
    End Sub

    ''' <summary>The number of connections the server holds open.</summary>
    Public ReadOnly Property OpenConnections As Integer
        Get
            SyncLock m_Sessions
                Return m_Sessions.Count
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        If CertificateFile <> "" Then
            Certificate = New X509Certificate2(CertificateFile, CertificatePassword)
        End If
        m_Listener = New TcpListener(IPAddress.Loopback, Port)
        m_Listener.Start()
        Port = CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        Dim acceptThread As New Thread(AddressOf AcceptConnections) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Stop()
        SyncLock m_Sessions
            For Each session As Session In m_Sessions
                session.Abort()
            Next
        End SyncLock
    End Sub

    ' A thread per connection; each gets the lowest free line number.
    Private Sub AcceptConnections()
        Try
            Do
                Dim client As TcpClient = m_Listener.AcceptTcpClient()
                Dim line As Integer = 1
                Dim session As Session
                SyncLock m_Sessions
                    While m_Sessions.Exists(Function(s) s.Line = line)
                        line += 1
                    End While
                    session = New Session(Me, client, line)
                    m_Sessions.Add(session)
                End SyncLock
                Dim sessionThread As New Thread(AddressOf session.Run) With {.IsBackground = True}
                sessionThread.Start()
            Loop
        Catch ex As SocketException
            ' the listener was stopped
        End Try
    End Sub

    ''' <summary>Counts the open connections by licence type; True when one more is granted.</summary>
    Friend Function GrantLicence(ByVal session As Session, ByVal licenceType As String) As Boolean
        SyncLock m_Sessions
            Dim limit As Integer = If(licenceType = "pool", PoolLicences, UserLicences)
            If licenceType <> "enterprise" AndAlso m_Sessions.FindAll(Function(s) s.LicenceType = licenceType).Count >= limit Then
                Return False
            End If
            session.LicenceType = licenceType
            Return True
        End SyncLock
    End Function

    ''' <summary>A closed connection frees its line, its licence and its locks.</summary>
    Friend Sub Closed(ByVal session As Session)
        SyncLock DataLock
            For Each key As String In New List(Of String)(Locks.Keys)
                If Locks(key) Is session Then
                    Locks.Remove(key)
                End If
            Next
        End SyncLock
        SyncLock m_Sessions
            m_Sessions.Remove(session)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Options: --port n, --user name:password (repeatable), --account name[:password]
    ''' (repeatable), --user-licences n, --pool-licences n, --cert file.pfx, --cert-password pw.
    ''' </summary>
    Public Shared Sub Main(ByVal args() As String)
        Dim server As New MvspServer()
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : server.Port = CInt(args(i + 1))
                Case "--user" : server.AddUser(args(i + 1))
                Case "--account" : server.AddAccount(args(i + 1))
                Case "--user-licences" : server.UserLicences = CInt(args(i + 1))
                Case "--pool-licences" : server.PoolLicences = CInt(args(i + 1))
                Case "--cert" : server.CertificateFile = args(i + 1)
                Case "--cert-password" : server.CertificatePassword = args(i + 1)
                Case Else : Throw New ArgumentException("Unknown option " & args(i))
            End Select
        Next
        server.Start()
        Console.WriteLine("MVSP stand-in listening on 127.0.0.1:" & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class

''' <summary>An account: its password and its files, each file its items by id.</summary>
Friend Class Account
    Friend Name As String
    Friend Password As String
    Friend ReadOnly Files As New Dictionary(Of String, SortedDictionary(Of String, String))
End Class
