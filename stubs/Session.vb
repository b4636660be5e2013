' One connection of the stand-in MVSP server (see MvspServer.vb): the login phase, then one
' command per line, each answered from the server's data.
Imports System.Globalization
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Friend Class Session
    Private Const AM As Char = ChrW(254)
    Private Const VM As Char = ChrW(253)
    Private Const SVM As Char = ChrW(252)
    Private Const DLE As Integer = 16

    Private ReadOnly m_Server As MvspServer
    Private ReadOnly m_Client As TcpClient
    Private m_Stream As Stream
    Private ReadOnly m_Buffer(8191) As Byte
    Private m_Count As Integer
    Private m_Pos As Integer
    Private m_LastCR As Boolean

    Friend ReadOnly Line As Integer
    Friend LicenceType As String = ""
    Private m_User As String = ""
    Private m_Account As String = "MVSP"
    Private m_SelectList As New Queue(Of String)
    ''' <summary>The open transaction: its writes by lock key, as file, id and body (Nothing deletes).</summary>
    Private m_Pending As Dictionary(Of String, Tuple(Of SortedDictionary(Of String, String), String, String))
    ''' <summary>Open index roots: file name and attribute number.</summary>
    Private ReadOnly m_Roots As New Dictionary(Of Integer, String())
    Private m_LastRoot As Integer

    Friend Sub New(ByVal server As MvspServer, ByVal client As TcpClient, ByVal line As Integer)
        m_Server = server
        m_Client = client
        Me.Line = line
    End Sub

    Friend Sub Run()
        Try
            m_Stream = m_Client.GetStream()
            If Login() Then
                Dim command As String
                Do
                    command = ReadLine(False)
                Loop While command IsNot Nothing AndAlso Dispatch(command)
            End If
            ' Let the client read the last answer before the connection goes.
            m_Client.Client.Shutdown(SocketShutdown.Send)
            m_Client.Client.ReceiveTimeout = 2000
            Do While ReadByte() >= 0
            Loop
        Catch ex As Exception
            ' the client went away
        Finally
            m_Client.Close()
            m_Server.Closed(Me)
        End Try
    End Sub

    Friend Sub Abort()
        m_Client.Close()
    End Sub

#Region "Login"
    Private Function Login() As Boolean
        Dim licence As String = "user"
        Dim autoConnect As Boolean = False
        If m_Server.Certificate IsNot Nothing Then
            Dim ssl As New SslStream(m_Stream, False, Function(sender, certificate, chain, errors) True)
            ssl.AuthenticateAsServer(m_Server.Certificate, True, SslProtocols.Tls12, False)
            m_Server.ClientCertificate = ssl.RemoteCertificate
            m_Stream = ssl
            licence = ReadClientId()
        ElseIf ReadByte() = &HFF Then
            ' IAC WILL NEW-ENVIRON: ask for the client id
            ReadByte()
            ReadByte()
            Write(MvspServer.Enc.GetBytes(ChrW(&HFF) & ChrW(&HFA) & ChrW(&H27) & ChrW(1) & ChrW(3) & "D3_CLIENTID" & ChrW(&HFF) & ChrW(&HF0)))
            licence = ReadClientId()
        Else
            autoConnect = True
        End If

        If Not m_Server.GrantLicence(Me, licence) Then
            If licence = "pool" Then
                WriteText("Too many users" & vbCrLf)
                ReadLine(False)
                WriteText("Too many users" & vbCrLf)
            Else
                WriteText("user licenses exceeded" & vbCrLf)
            End If
            Return False
        End If
        If Not autoConnect Then
            WriteText("D3 Socket Server" & vbCrLf)
            If ReadLine(False) <> "{MVSP,NULL,MVSP,NULL}" Then
                WriteText("ERROR: Bad Account or Account Password" & vbCrLf)
                Return False
            End If
        End If
        Send(0, "MVSP Server " & m_Server.Version & VM & "100001" & AM & "Connected to line " & Line & " on D3" & AM & "MVSP stand-in" & VM & "1")
        Return True
    End Function

    ''' <summary>
    ''' Reads the block FF FA 27 00 03 "D3_CLIENTID" [01 value] FF F0: no value is a user licence,
    ''' QZZWRSPO a connection-pool licence and any other value an enterprise licence.
    ''' </summary>
    Private Function ReadClientId() As String
        Dim block As New List(Of Byte)
        Do
            Dim b As Integer = ReadByte()
            If b < 0 Then
                Throw New EndOfStreamException()
            End If
            block.Add(CByte(b))
        Loop Until block.Count >= 2 AndAlso block(block.Count - 2) = &HFF AndAlso block(block.Count - 1) = &HF0
        Dim text As String = MvspServer.Enc.GetString(block.ToArray())
        Dim valueAt As Integer = text.IndexOf("D3_CLIENTID" & ChrW(1), StringComparison.Ordinal)
        If valueAt < 0 Then
            Return "user"
        End If
        Return If(text.Substring(valueAt + 12, text.Length - valueAt - 14) = "QZZWRSPO", "pool", "enterprise")
    End Function
#End Region

#Region "Reading and writing"
    Private Function ReadByte() As Integer
        If m_Pos = m_Count Then
            m_Pos = 0
            m_Count = Math.Max(m_Stream.Read(m_Buffer, 0, m_Buffer.Length), 0)
            If m_Count = 0 Then
                Return -1
            End If
        End If
        m_Pos += 1
        Return m_Buffer(m_Pos - 1)
    End Function

    ''' <summary>
    ''' One line: NUL is ignored, DLE takes the next byte literally, CR or LF ends the line and an
    ''' LF right after a CR belongs to that line end. Empty lines are skipped unless keepEmpty.
    ''' Nothing when the connection is gone.
    ''' </summary>
    Private Function ReadLine(ByVal keepEmpty As Boolean) As String
        Do
            Dim bytes As New List(Of Byte)
            Do
                Dim b As Integer = ReadByte()
                If b < 0 Then
                    Return Nothing
                ElseIf b = 0 Then
                    Continue Do
                ElseIf b = 10 AndAlso m_LastCR AndAlso bytes.Count = 0 Then
                    m_LastCR = False
                    Continue Do
                End If
                m_LastCR = (b = 13)
                If b = 13 OrElse b = 10 Then
                    Exit Do
                ElseIf b = DLE Then
                    b = ReadByte()
                    If b < 0 Then
                        Return Nothing
                    End If
                End If
                bytes.Add(CByte(b))
            Loop
            If bytes.Count > 0 OrElse keepEmpty Then
                Return MvspServer.Enc.GetString(bytes.ToArray())
            End If
        Loop
    End Function

    ''' <summary>Answers "RS n", reads n raw bytes and answers "RC n".</summary>
    Private Function ReadBlock(ByVal sizeText As String) As String
        Dim size As Integer = CInt(sizeText)
        Send(0, "RS " & size)
        Dim bytes(size - 1) As Byte
        Dim b As Integer
        For i As Integer = 0 To size - 1
            Do
                b = ReadByte()
                If b < 0 Then
                    Throw New EndOfStreamException()
                End If
            Loop While b = 0 AndAlso i = 0  ' NULs left over from the line end before the block
            bytes(i) = CByte(b)
        Next
        m_LastCR = False
        Send(0, "RC " & size)
        Return MvspServer.Enc.GetString(bytes)
    End Function

    Private Sub Write(ByVal bytes() As Byte)
        m_Stream.Write(bytes, 0, bytes.Length)
        m_Stream.Flush()
    End Sub

    Private Sub WriteText(ByVal text As String)
        Write(MvspServer.Enc.GetBytes(text))
    End Sub

    ''' <summary>A message: 000 success, 999 server-side error; a success whose payload holds
    ''' [MVSP001] goes as 500 with [MVSP@001].</summary>
    Private Sub Send(ByVal code As Integer, ByVal payload As String)
        If code = 0 AndAlso payload.Contains("[MVSP001]") Then
            code = 500
            payload = payload.Replace("[MVSP001]", "[MVSP@001]")
        End If
        WriteText("[MVSP" & code.ToString("000") & "]|" & payload & "|[MVSP001]")
    End Sub

    Private Shared Function Field(ByVal parts As IList(Of String), ByVal index As Integer) As String
        Return If(index < parts.Count, parts(index), "")
    End Function
#End Region

#Region "Commands"
    ''' <summary>Runs one command; False when the connection is to close.</summary>
    Private Function Dispatch(ByVal command As String) As Boolean
        Dim space As Integer = command.IndexOf(" "c)
        Dim verb As String = If(space < 0, command, command.Substring(0, space))
        Dim rest As String = If(space < 0, "", command.Substring(space + 1))
        Select Case verb
            Case "EXIT"
                m_Server.Closed(Me)
                Send(0, "")
                Return False
            Case "PING"
                Send(0, "PING")
            Case "LOGON"
                Dim fields() As String = rest.Split(AM)
                Dim password As String = Nothing
                If m_Server.Users.TryGetValue(fields(0), password) AndAlso password = Field(fields, 1) Then
                    m_User = fields(0)
                    Send(0, "LOGON OK")
                Else
                    Send(999, "Invalid user name or password")
                End If
            Case "LOGTO", "LOGTODIFF"
                Dim f() As String = rest.Split(AM)
                If Logto(f(0), Field(f, 1)) Then
                    Send(0, f(0))
                Else
                    Send(999, "[" & f(0) & "] Account not found or wrong password")
                End If
            Case "CLEARSELECT"
                m_SelectList.Clear()
                Send(0, "")
            Case "EXECUTE"
                Send(0, Execute(rest.Split(AM)(0)))
            Case "FILE"
                Send(0, FileCommand(rest))
            Case "FILEB"
                Send(0, FileCommand(ReadBlock(rest)))
            Case "CALL", "CALLB"
                CallModule(rest, verb = "CALLB")
            Case "CALLC"
                Query(rest.Split(AM))
            Case "TRANSACTION"
                Transaction(rest)
            Case "ROOT"
                Send(0, Root(rest.Split(AM)))
            Case "KEY"
                Send(0, Key(rest.Split(AM)))
            Case "CLOSEROOT"
                m_Roots.Remove(CInt(Val(rest)))
                Send(0, "")
            Case Else
                Send(999, "[" & verb & "] Unknown command")
        End Select
        Return True
    End Function

    Private Function FindFile(ByVal fileName As String) As SortedDictionary(Of String, String)
        Dim file As SortedDictionary(Of String, String) = Nothing
        m_Server.Accounts(m_Account).Files.TryGetValue(fileName, file)
        Return file
    End Function

    Private Function NoFile(ByVal fileName As String) As String
        Return "201" & AM & "[201] '" & fileName & "' is not a file name."
    End Function

    Private Function Logto(ByVal accountName As String, ByVal password As String) As Boolean
        Dim account As Account = Nothing
        SyncLock m_Server.DataLock
            If Not m_Server.Accounts.TryGetValue(accountName, account) OrElse account.Password <> password Then
                Return False
            End If
        End SyncLock
        m_Account = account.Name
        Return True
    End Function

    ''' <summary>TCL: returning (error numbers), then the captured output lines.</summary>
    Private Function Execute(ByVal command As String) As String
        Dim words() As String = command.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim verb As String = Field(words, 0)
        Dim fileName As String = Field(words, 1)
        SyncLock m_Server.DataLock
            Dim files As Dictionary(Of String, SortedDictionary(Of String, String)) = m_Server.Accounts(m_Account).Files
            ' Only TIME, WHO, CREATE-FILE and COUNT run here, plus the (U7C) answer for a verb
            ' found in MD. Every other command answers error 3, whereas the database's TCL runs
            ' any verb that the account's MD defines.
            Select Case verb.ToUpperInvariant()
                Case "TIME"
                    Return AM & DateTime.Now.ToString("HH:mm:ss dd MMM yyyy", CultureInfo.InvariantCulture)
                Case "WHO"
                    Return AM & Line & " " & m_User & " " & m_Account
                Case "CREATE-FILE"
                    If fileName = "" OrElse files.ContainsKey(fileName) Then
                        Return "413" & AM & "[413] File '" & fileName & "' exists or is not named."
                    End If
                    files(fileName) = New SortedDictionary(Of String, String)(StringComparer.Ordinal)
                    files("DICT " & fileName) = New SortedDictionary(Of String, String)(StringComparer.Ordinal)
                    Return AM & "[417] File '" & fileName & "' created."
                Case "COUNT"
                    Dim file As SortedDictionary(Of String, String) = FindFile(fileName)
                    Return If(file Is Nothing, NoFile(fileName), AM & file.Count)
            End Select
            If verb <> "" AndAlso files("MD").ContainsKey(verb) AndAlso command.Contains("(U7C)") Then
                Return AM & AM & If(m_Server.PoolLicences > 0, "1", "0")
            End If
        End SyncLock
        Return "3" & AM & "[3] Verb?"
    End Function

    ''' <summary>FILE cmd þ file þ id [þ ...]: rc þ data or message, rc 0 when done.</summary>
    Private Function FileCommand(ByVal text As String) As String
        Dim f() As String = text.Split(AM)
        Dim cmd As String = f(0)
        Dim fileName As String = Field(f, 1)
        Dim id As String = Field(f, 2)
        SyncLock m_Server.DataLock
            If cmd = "READNEXT" Then
                If m_SelectList.Count = 0 Then
                    Return "1" & AM & "End of select list"
                End If
                Return "0" & AM & m_SelectList.Dequeue()
            End If
            Dim file As SortedDictionary(Of String, String) = FindFile(fileName)
            If file Is Nothing Then
                Return NoFile(fileName)
            End If
            Dim lockKey As String = m_Account & AM & fileName & AM & id
            Dim owner As Session = Nothing
            Dim lockedByOther As Boolean = m_Server.Locks.TryGetValue(lockKey, owner) AndAlso owner IsNot Me
            Select Case cmd
                Case "SELECT"
                    m_SelectList = New Queue(Of String)(file.Keys)
                    Return "0"
                Case "CACHERELEASE"
                    Return "0"
                Case "RELEASE"
                    If Not lockedByOther Then
                        m_Server.Locks.Remove(lockKey)
                    End If
                    Return "0"
                Case "READ", "READV", "READU", "READVU", "WRITE", "WRITEV", "WRITEU", "WRITEVU", "DELETE"
                Case Else
                    Return "1" & AM & "[" & cmd & "] Unknown FILE command"
            End Select
            If lockedByOther AndAlso cmd <> "READ" AndAlso cmd <> "READV" Then
                Return "235" & AM & "[235] Item '" & id & "' is locked by line " & owner.Line
            End If

            Dim body As String = Nothing
            If m_Pending IsNot Nothing AndAlso m_Pending.ContainsKey(lockKey) Then
                body = m_Pending(lockKey).Item3
            Else
                file.TryGetValue(id, body)
            End If
            If cmd.StartsWith("READ") Then
                If cmd.EndsWith("U") Then
                    m_Server.Locks(lockKey) = Me
                End If
                If body Is Nothing Then
                    Return "202" & AM & "[202] '" & id & "' not on file."
                End If
                If cmd.StartsWith("READV") Then
                    Dim attribute As Integer = CInt(Field(f, 3))
                    body = If(attribute = 0, id, Field(body.Split(AM), attribute - 1))
                End If
                Return "0" & AM & body
            End If

            If cmd = "DELETE" Then
                If body Is Nothing Then
                    Return "202" & AM & "[202] '" & id & "' not on file."
                End If
                body = Nothing
            ElseIf cmd.StartsWith("WRITEV") Then
                ' id þ value þ attribute; attribute -1 appends
                Dim attribute As Integer = CInt(f(f.Length - 1))
                Dim attributes As New List(Of String)
                If body <> "" Then
                    attributes.AddRange(body.Split(AM))
                End If
                If attribute = -1 Then
                    attribute = attributes.Count + 1
                End If
                While attributes.Count < attribute
                    attributes.Add("")
                End While
                attributes(attribute - 1) = String.Join(AM, f, 3, f.Length - 4)
                body = String.Join(AM, attributes)
            Else
                body = String.Join(AM, f, 3, Math.Max(f.Length - 3, 0))
            End If
            If m_Pending IsNot Nothing Then
                m_Pending(lockKey) = Tuple.Create(file, id, body)
            ElseIf body Is Nothing Then
                file.Remove(id)
            Else
                file(id) = body
            End If
            If cmd.EndsWith("U") Then
                m_Server.Locks(lockKey) = Me
            Else
                m_Server.Locks.Remove(lockKey)
            End If
            Return "0"
        End SyncLock
    End Function

    Private Sub Transaction(ByVal action As String)
        Dim open As Boolean = m_Pending IsNot Nothing
        If action = "BEGIN" AndAlso Not open Then
            m_Pending = New Dictionary(Of String, Tuple(Of SortedDictionary(Of String, String), String, String))
        ElseIf action = "COMMIT" AndAlso open Then
            SyncLock m_Server.DataLock
                For Each change In m_Pending.Values
                    If change.Item3 Is Nothing Then
                        change.Item1.Remove(change.Item2)
                    Else
                        change.Item1(change.Item2) = change.Item3
                    End If
                Next
            End SyncLock
            m_Pending = Nothing
        ElseIf action = "ROLLBACK" AndAlso open Then
            m_Pending = Nothing
        ElseIf Not (action = "STATUS" AndAlso open) Then
            Send(999, If(open, "A transaction is already open", "No transaction is open"))
            Return
        End If
        Send(0, "")
    End Sub

    ''' <summary>ROOT file þ a&lt;n&gt;: an index of the file's items by attribute n, then id.</summary>
    Private Function Root(ByVal f() As String) As String
        Dim index As Match = Regex.Match(Field(f, 1), "^a(\d+)$", RegexOptions.IgnoreCase)
        SyncLock m_Server.DataLock
            If FindFile(f(0)) Is Nothing Then
                Return NoFile(f(0))
            End If
        End SyncLock
        If Not index.Success Then
            Return "1" & AM & "[" & Field(f, 1) & "] Index not found"
        End If
        m_LastRoot += 1
        m_Roots(m_LastRoot) = {f(0), index.Groups(1).Value}
        Return "0" & AM & m_LastRoot
    End Function

    ''' <summary>KEY handle þ op þ key þ itemid: the entry found as key þ itemid.</summary>
    Private Function Key(ByVal f() As String) As String
        Dim root() As String = Nothing
        Dim entries As New List(Of String())
        If m_Roots.TryGetValue(CInt(Val(f(0))), root) Then
            Dim attribute As Integer = CInt(root(1))
            SyncLock m_Server.DataLock
                For Each item In If(FindFile(root(0)), New SortedDictionary(Of String, String))
                    entries.Add({If(attribute = 0, item.Key, Field(item.Value.Split(AM), attribute - 1)), item.Key})
                Next
            End SyncLock
        End If
        Dim order As Comparison(Of String()) = Function(a, b) If(a(0) <> b(0), String.CompareOrdinal(a(0), b(0)), String.CompareOrdinal(a(1), b(1)))
        entries.Sort(order)
        Dim given() As String = {Field(f, 2), Field(f, 3)}
        Dim found() As String = Nothing
        Select Case Field(f, 1).ToLowerInvariant()
            Case "c"
                found = entries.Find(Function(e) String.CompareOrdinal(e(0), given(0)) >= 0)
            Case "x"
                found = entries.Find(Function(e) e(0) = given(0))
            Case "n"
                found = entries.Find(Function(e) order(e, given) > 0)
            Case "p"
                found = entries.FindLast(Function(e) order(e, given) < 0)
        End Select
        If found Is Nothing Then
            Return "1" & AM & "End of index"
        End If
        Return "0" & AM & found(0) & AM & found(1)
    End Function
#End Region

#Region "Rule modules"
    ''' <summary>
    ''' CALL name þ array (the array's fields are the parameters), or CALL name ý count followed
    ''' by one parameter a line; CALLB sends the array or each parameter as a block.
    ''' </summary>
    Private Sub CallModule(ByVal rest As String, ByVal block As Boolean)
        Dim params As New List(Of String)
        Dim arrayForm As Boolean = rest.Contains(AM)
        Dim name As String
        If arrayForm Then
            name = rest.Substring(0, rest.IndexOf(AM))
            Dim array As String = rest.Substring(rest.IndexOf(AM) + 1)
            If block Then
                array = ReadBlock(Field(ReadLine(False).Split(" "c), 1))
            End If
            params.AddRange(array.Split(AM))
        Else
            name = rest.Split(VM)(0)
            For j As Integer = 1 To CInt(Field(rest.Split(VM), 1))
                If block Then
                    Dim size As String = Field(ReadLine(False).Split(" "c), 1)
                    params.Add(If(CInt(size) > 0, ReadBlock(size), ""))
                Else
                    params.Add(ReadLine(True))
                End If
            Next
        End If

        Dim events As String = ""
        Dim errmsg As String = ""
        If Not RunModule(name, params, events, errmsg) Then
            Send(999, errmsg)
        ElseIf arrayForm Then
            Send(0, events & AM & errmsg & AM & String.Join(AM, params))
        Else
            Send(0, events & AM & errmsg)
            For Each param As String In params
                Send(0, param)
            Next
        End If
    End Sub

    ''' <summary>The catalogue: UPCASE, SLEEP, ABORT, CALLWAPP. False on a server-side error.</summary>
    Private Function RunModule(ByVal name As String, ByVal params As List(Of String), ByRef events As String, ByRef errmsg As String) As Boolean
        ' This stub knows only these four names, and each one is built in here. A real server
        ' instead runs whatever rule module is catalogued under the requested name.
        Select Case name
            Case "UPCASE"
                For i As Integer = 0 To params.Count - 1
                    Dim chars() As Char = params(i).ToCharArray()
                    For c As Integer = 0 To chars.Length - 1
                        If chars(c) < SVM Then
                            chars(c) = Char.ToUpperInvariant(chars(c))
                        End If
                    Next
                    params(i) = New String(chars)
                Next
            Case "SLEEP"
                Thread.Sleep(CInt(Val(Field(params, 0)) * 1000))
            Case "ABORT"
                errmsg = Field(params, 0)
                Return False
            Case "CALLWAPP"
                events = "CALLWAPP" & SVM & Field(params, 0)
            Case Else
                errmsg = "[" & name & "] Rule module not found"
                Return False
        End Select
        Return True
    End Function
#End Region

End Class
