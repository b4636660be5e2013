Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.Timers


Public Class PickPool

    Private sm As String = Chr(255)
    Private am As String = Chr(254)
    ''' <summary>
    ''' Separates values inside a field of the GetConnectInfo result.
    ''' </summary>
    Private vm As String = Chr(253)
    Private svm As String = Chr(252)

    ''' <summary>
    ''' Undefined capacity. OpenPool replaces it even when its argument is 0.
    ''' </summary>
    Private Const c_nUndefCapacity As Integer = -1
    'default connection pool capacity is 0 to 0, when only the values undefined (-1) override
    Private Const c_nDefaultMinCapacity As Integer = 0
    Private Const c_nDefaultMaxCapacity As Integer = 0
    ''' <summary>
    ''' A LimitCapacity equal to this value turns off the limit check.
    ''' </summary>
    Private Const c_nNoMaximumLimitCapacity As Integer = Integer.MaxValue

    Private Const c_nDefaultMaxWaitTime As Integer = c_nInfiniteMaxWaitTime 'force caller to set value
    Private Const c_nDefaultMaxWaitTimeUser As Integer = 0 'supports wait forever/infinite
    Private Const c_nInfiniteMaxWaitTime As Integer = -1 'wait foreever/infinite for available connection
    ''' <summary>
    ''' Stored when MaxWaitTime is set to a negative value.
    ''' </summary>
    Private Const c_nNoMaxWaitTime As Integer = 10 'do not wait for available connection to turn around

    Private Const c_nInfiniteMaxIdleTime As Integer = -1 'limit must be explicitly set to end connection
    Private Const c_nDefaultMaxIdleTime As Integer = 300

    'pool monitor sleep time predictable config
    Private Const c_nDefaultPoolMonitorSleepTime As Integer = 60000
    Private Const c_nInfinitePoolMonitorSleepTime As Integer = -1

    'time the close code will wait for the pool monitor to terminate
    Private Const c_nStopPoolMonitorMaxWaitCounter As Integer = 10 'max times wait
    ''' <summary>
    ''' StopPoolMonitorThread waits at most 11 steps of 500 ms.
    ''' </summary>
    Private Const c_nStopPoolMonitorWaitSleep As Integer = 500 'per wait time

    'time to wait while closing pools with connection requests waiting
    Private Const c_nReleaseRequestsMaxWaitTime As Integer = 1000
    ''' <summary>
    ''' ReleaseRequests polls at this interval against a deadline of 1000 ms per waiter.
    ''' </summary>
    Private Const c_nReleaseRequestsSleepTime As Integer = 200

    'connection pool error constants
    Private Const c_nError_InvalidParams As Integer = 1000 'invalid parameters
    Private Const c_nError_PoolOpen As Integer = 1001 'connection pool already opened
    Private Const c_nError_PoolNotEmpty As Integer = 1002 'not all connections returned/disposed
    Private Const c_nError_Exception As Integer = 1003 'some exception happened
    Private Const c_nError_ConnectNotFound As Integer = 1004 'pick connect not found
    Private Const c_nError_ResetFailed As Integer = 1005 'reset of connection failed
    Private Const c_nError_WaitTimeoutExpired As Integer = 1006 'wait timeout expired
    Private Const c_nError_InvalidState As Integer = 1007 'should not happen code bug
    ''' <summary>
    ''' Set when OpenPool wanted a minimum but created no connection and nothing else reported an
    ''' error.
    ''' </summary>
    Private Const c_nError_NoConnectsWithMinimum As Integer = 1008 ' pool with minimum connects started but no connects created

    Private Const c_sError_InvalidParams As String = "Invalid parameters"
    Private Const c_sError_PoolOpen As String = "Connection pool already opened"
    Private Const c_sError_PoolNotEmpty As String = "Connection pool not empty"
    Private Const c_sError_Exception As String = "Received exception"
    Private Const c_sError_ConnectNotFound As String = "Connection not found in pool"
    Private Const c_sError_ResetFailed As String = "Reseting content of connection failed"
    Private Const c_sError_WaitTimeoutExpired As String = "Wait for available connection timed out"
    Private Const c_sError_InvalidState As String = "Invalid connection pool state"
    Private Const c_sError_NoConnectsWithMinimum As String = "No connects with minimum property"

    Private m_nStatusCode As Integer = 0
    Private m_sStatusMessage As String = ""

    Private m_sAcctName As String
    Private m_sAcctPassword As String
    Private m_ConnectProperties As ConnectProperties

    'internal flags
    Private m_bPoolOpen As Boolean               'pool is open
    Private m_bPoolClosing As Boolean            'pool closing
    Private m_bConnectionPoolingSupported As Boolean 'whether licensing supports connection pooling

    Private m_nMaxWaitTime As Integer           'max time to wait, infinite and effective value mix
    Private m_nMaxWaitTimeUser As Integer       'max time to wait, user define infinite of 0
    Private m_nMaxIdleTime As Integer           'max idle time of connection
    Private m_nMinCapacity As Integer           'pool minimum capacity
    Private m_nMaxCapacity As Integer           'pool maximum capacity

    Private m_nLimitCapacity As Integer         'pool limit capacity
    Private m_bPoolLimitable As Boolean         'pool limitable boolean

    Private m_bAutoGrowToMinimum As Boolean     'grow up to minimum if during operation the pool is below minimum
    Private m_bReducedToMinimum As Boolean      ' to indicate that the pool reduced to minimum capacity  hence all the waiting threads can use the poolconnections from the minimum connections created membership if those connections are in use


    Private m_nNegotiationTimeout As Integer    'negotiation timeout if any to passed to connectmvsp

    ''' <summary>
    ''' All three lists are synchronized wrappers, but changes that span two lists still take
    ''' m_PoolLock. Index 0 of the idle list is the earliest added.
    ''' </summary>
    Private m_PicksCheckedIn As IList   'pool of available connections to user
    Private m_PicksCheckedOut As IList   'list of checked out connections
    Private m_PicksUserConnects As IList  'list of connections that user created on its own

    ''' <summary>
    ''' Waiters are dequeued when signaled and enqueue themselves again to keep waiting.
    ''' </summary>
    Private m_ConnectWaiters As Queue(Of PoolWaiter)  'pending list of connection waiters
    Private m_nConnectWaiters As Integer              'connection waiters count

    Private m_MvspFunctions As New Functions      'to have access to utility functions
    Private m_PoolLock As New Object             'pool level lock
    Private m_PoolStats As PoolStats             'collects and stores stats about pool usage

    Friend WithEvents m_WaitTimer As New System.Timers.Timer
    Private m_bWaitTimerExpired As Boolean         'flag to care the rare race condition scenarios during close

    ' monitor variables
    Private m_PoolMonitorThread As Thread                           'this is the pool monitor method, this is kind of zombie method cleanup
    Private m_PoolMonitorEvent As AutoResetEvent                    'to interupt the sleep of pool monitor to change config/wake and terminate
    Private m_nPoolMonitorSleepTime As Integer                      'sleep time to wake up and drain idle connections to reach minCapacity
    Private m_bPoolMonitorRunning As Boolean                        'pool monitor running status
    Private m_bPoolMonitorStopping As Boolean                       'pool monitor asked to stop

    Private m_Logger As PoolLogger
    Private Enum ePoolState
        PoolStateCheckoutStatic             'idle connections in pool and checkout them
        PoolStateCheckoutWithGrow           'no idle connections in pool but user is not at maximum allowed
        ''' <summary>
        ''' Set by CheckOut when growing failed while other connections are checked out, and counted
        ''' as WaitNoLic.
        ''' </summary>
        PoolStateWaitForCheckInWithGrow     'user is at maximum and waiting for checkin, guaranteed to time out
        PoolStateWaitForCheckIn             'user is at maximum and waiting for checkin, can time out
        PoolStateWaitForLimitCheckIn        'user is at pool limit capacity and waiting for checkin, can time out
        PoolStateUndefined                  'for formality
    End Enum

    'constructor
    'set the time interval of the pool monitor sleep, default 1 minute, can be set to infinite with negative number of time
    Public Sub New(Optional ByVal nPoolMonitorSleepTime As Integer = c_nDefaultPoolMonitorSleepTime)
        ' Set the new sleep timer
        Me.PoolMonitorSleepTime = nPoolMonitorSleepTime
        'ini members
        Init()
        ' Create the idle pool objects list object for use
        m_PicksCheckedIn = ArrayList.Synchronized(New List(Of Pick))
        ' Create the busy pool objects list object for use
        m_PicksCheckedOut = ArrayList.Synchronized(New List(Of Pick))
        'create user connects list object
        m_PicksUserConnects = ArrayList.Synchronized(New List(Of Pick))
        'create connection waiters sink
        m_ConnectWaiters = New Queue(Of PoolWaiter)
        'create connection properties object
        m_ConnectProperties = New ConnectProperties
        'by default stats collection is enabled
        m_PoolStats = New PoolStats
        ' Initialize monitor data
        m_PoolMonitorEvent = New AutoResetEvent(False)
        m_PoolMonitorThread = Nothing
        m_bPoolMonitorRunning = False
        m_bPoolMonitorStopping = False

        'initialize pool open to false
        m_bPoolOpen = False

        AddHandler m_WaitTimer.Elapsed, AddressOf WaitTimer_tick
    End Sub

    'props to check current status of pool
    Public Property StatusCode As Integer
        Get
            'return last status code
            Return m_nStatusCode
        End Get
        Private Set(ByVal Value As Integer)
            m_nStatusCode = Value

        End Set
    End Property

    Public Property StatusMessage As String
        Get
            'return last status message
            Return m_sStatusMessage
        End Get
        Private Set(ByVal Value As String)
            m_sStatusMessage = Value
        End Set
    End Property

    'connect properties object
    Friend ReadOnly Property ConnectProperties As ConnectProperties
        Get
            Return m_ConnectProperties
        End Get
    End Property

    'acct name
    Public ReadOnly Property AcctName As String
        Get
            Return m_sAcctName
        End Get
    End Property

    'acct password
    Public ReadOnly Property AcctPassword As String
        Get
            Return m_sAcctPassword
        End Get
    End Property

    'pool open status read only property
    Public ReadOnly Property PoolOpen As Boolean
        Get
            Return m_bPoolOpen
        End Get
    End Property

    'pool supports connection pooling status
    Public ReadOnly Property ConnectionPoolingSupported As Boolean
        Get
            ConnectionPoolingSupported = m_bConnectionPoolingSupported
        End Get
    End Property

    'max idle time of a connection in seconds
    Public Property MaxIdleTime As Integer
        Get
            MaxIdleTime = m_nMaxIdleTime
        End Get
        Set(ByVal Value As Integer)
            m_nMaxIdleTime = Value
        End Set
    End Property

    'whether to auto grow to minimum if pool rolled down above that value, default true
    Public Property AutoGrowToMinimum As Boolean
        Get
            AutoGrowToMinimum = m_bAutoGrowToMinimum
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoGrowToMinimum = Value
        End Set
    End Property

    'property to get or set max wait time
    'internally infinite time is -1 to handle race condition
    'infinite time is ideally 0 for user to pass to infinite/wait forever or thread blocking
    'if user provides 0 then internally it is set to -1 to avoid race condition due to internal novalue represented by 0
    Public Property MaxWaitTime As Integer
        Get
            ' The getter returns the value as set, not the internal one. Example: 0 stores -1
            ' (wait forever), -5 stores 10 (c_nNoMaxWaitTime) and 30 stores 30.
            MaxWaitTime = m_nMaxWaitTimeUser
        End Get
        Set(ByVal Value As Integer)
            'in case if value is +ve then end user wants to wait for that much wait time
            If (Value > 0) Then
                m_nMaxWaitTime = Value
            Else
                'in case value 0 then user wants to wait forever
                If Value = 0 Then
                    m_nMaxWaitTime = c_nInfiniteMaxWaitTime
                Else
                    'in case of negative values passed by API consumer then it means do not wait
                    'hence no wait time
                    m_nMaxWaitTime = c_nNoMaxWaitTime
                End If
            End If
            m_nMaxWaitTimeUser = Value
        End Set
    End Property

    'property to get or set pool minimum capacity
    Public Property MinCapacity As Integer
        Get
            MinCapacity = m_nMinCapacity
        End Get
        Set(ByVal Value As Integer)
            'lesser then 0 can not be defined anyway hence setting that to 0 only
            If Value < 0 Then
                m_nMinCapacity = c_nDefaultMinCapacity
                Exit Property
            End If

            'if value is more then existing max capacity then set both min and max capacity to set value
            'else be rest of conditions min capacity set given value
            If Value > m_nMaxCapacity And m_nMaxCapacity > 0 Then
                ' Raising min above a defined max raises max too. Example: max 5 and min set to 8
                ' give 8 and 8. With max 0 or undefined, only min changes.
                m_nMaxCapacity = Value
                m_nMinCapacity = Value
            Else
                m_nMinCapacity = Value
            End If
        End Set
    End Property

    'property to get or set pool maximum capacity
    Public Property MaxCapacity As Integer
        Get
            MaxCapacity = m_nMaxCapacity
        End Get
        Set(ByVal Value As Integer)

            'negative or equal to 0 takes you to maxcapacity of 0 i.e.not define, allowed values only from 1 and up
            If Value <= 0 Then
                ' 0 means no pool maximum, and GetConnection then opens a user connect for each
                ' call.
                m_nMaxCapacity = c_nDefaultMaxCapacity
                Exit Property
            End If

            'if value is higher then min capacity then set the value
            'else if value is lower then minimum then set both min and max to passed capacity value
            If Value >= m_nMinCapacity Then
                m_nMaxCapacity = Value
            Else
                ' Example: min 5 and max set to 3 give both 3.
                m_nMinCapacity = Value
                m_nMaxCapacity = Value
            End If

        End Set
    End Property

    'property to get or set pool limit capacity
    Public Property LimitCapacity As Integer
        Get
            LimitCapacity = m_nLimitCapacity
        End Get
        Set(ByVal Value As Integer)
            'if a higher limit is being set then wake up all
            If Value > m_nLimitCapacity Then
                ' Only raising the limit wakes waiters, so each one re-checks against the higher
                ' limit. A lower limit takes effect at the next check-out.
                SyncLock (m_PoolLock)
                    m_nLimitCapacity = Value
                    SignalAllWaiters()
                End SyncLock
            End If
            m_nLimitCapacity = Value
        End Set
    End Property

    'property to know whether pool is limitable
    Public Property PoolLimitable As Boolean
        Get
            PoolLimitable = m_bPoolLimitable
        End Get
        Set(ByVal Value As Boolean)
            m_bPoolLimitable = Value
        End Set
    End Property

    'property to indicate that during waits the threads are signaled to use the minimum
    'capacity connections
    Public Property ReducedToMinimum As Boolean
        Get
            ReducedToMinimum = m_bReducedToMinimum
        End Get
        Set(ByVal Value As Boolean)
            m_bReducedToMinimum = Value
        End Set
    End Property

    'property to get or set negotiation timeout
    Public Property NegotiationTimeout As Integer
        Get
            NegotiationTimeout = m_nNegotiationTimeout
        End Get
        Set(ByVal Value As Integer)
            m_nNegotiationTimeout = Value
        End Set
    End Property

    'property to get or set pool monitoring sleep time
    'the method will be monitoring the idle threads and draining thiem to reach minCapacity
    'if during monitor sleep thread you set m_nPoolMonitorSleepTime to positive or to infinitive we interrupt sleep and apply the new value
    Public Property PoolMonitorSleepTime As Integer
        Get
            PoolMonitorSleepTime = m_nPoolMonitorSleepTime
        End Get
        Set(ByVal Value As Integer)

            'the property only hadles positive number and negative that to infinite since we have defined any thing as negative as infinite
            If Value >= 0 Then
                ' Zero or more is kept as given. Any negative value becomes -1, which WaitOne
                ' treats as infinite.
                m_nPoolMonitorSleepTime = Value
            Else
                m_nPoolMonitorSleepTime = c_nInfinitePoolMonitorSleepTime
            End If

            'if pool monitor is running then interupt so monitoring can start with the new sleeptime value
            If Not m_PoolMonitorThread Is Nothing Then
                If m_bPoolMonitorRunning Then
                    Try
                        ' Wakes the monitor early so it runs one pass and then sleeps with the new
                        ' interval. The AutoResetEvent clears itself once the monitor has woken.
                        m_PoolMonitorEvent.Set()
                    Catch ex As Exception

                    End Try
                End If
            End If

        End Set
    End Property

    Public Sub ClearStats()
        m_PoolStats.Clear()
    End Sub

    Public Sub GetStats(ByRef Stats As PoolStats)
        ' Stats must be an existing PoolStats object; Nothing raises a NullReferenceException
        ' here.
        Stats.Copy(m_PoolStats)
    End Sub

    Public Sub GetStats(ByRef nTotalConnects As Integer, ByRef nNewConnects As Integer, _
                        ByRef nUsedAvailConnects As Integer, ByRef nWaitAtMaxConnects As Integer, _
                        ByRef nWaitNoLicConnects As Integer, ByRef nWaitLimitConnects As Integer, _
                        ByRef nWaitFailedConnects As Integer, ByRef nFailedConnects As Integer)
        m_PoolStats.GetStats(nTotalConnects, nNewConnects, nUsedAvailConnects, nWaitAtMaxConnects, _
                                nWaitNoLicConnects, nWaitLimitConnects, nWaitFailedConnects, nFailedConnects)
    End Sub

    'configures wait timer
    Private Sub WaitTimer_tick()
        ' Elapsed is raised on a thread-pool thread. Disabling the timer makes it fire once for
        ' ReleaseRequests, whose loop reads the flag.
        m_WaitTimer.Enabled = False
        m_bWaitTimerExpired = True
    End Sub

    'initializes members to defaults
    Private Sub Init()
        'initialize account name and password
        m_sAcctName = ""
        m_sAcctPassword = ""
        'initialize closing to false
        m_bPoolClosing = False
        'by default pool auto grows to minimum
        m_bAutoGrowToMinimum = True
        m_bReducedToMinimum = False
        'connection pooling supported to false
        m_bConnectionPoolingSupported = False
        'initialize minimum capacity to undefined
        m_nMinCapacity = c_nUndefCapacity
        'initialize maximum capacity to undefined
        m_nMaxCapacity = c_nUndefCapacity
        'initialize limit capacity to infinite
        m_nLimitCapacity = c_nNoMaximumLimitCapacity
        'limitable initial
        m_bPoolLimitable = False
        'initialize to infinite wait for connections as default
        m_nMaxWaitTime = c_nDefaultMaxWaitTime
        m_nMaxWaitTimeUser = c_nDefaultMaxWaitTimeUser
        'wait timer initialization stuff
        m_bWaitTimerExpired = False
        'default max idle time
        m_nMaxIdleTime = c_nDefaultMaxIdleTime
        'default negotiation timeout
        m_nNegotiationTimeout = 0
        'connect waiters to 0
        m_nConnectWaiters = 0

    End Sub


    Public Function GetConnectInfo() As String
        Dim sDynArr As String = ""
        Dim nValueCount As Integer = 0
        Dim j As Integer = 0
        Dim nPibNumber As Integer = 0
        Dim nDynArrPibNumber As Integer = 0

        'lock pool and start method processing for diag connections
        SyncLock (m_PoolLock)
            'get used connections
            For Each oPick As Pick In m_PicksCheckedOut
                ' Field 1 of the result holds pib numbers in ascending order. Field 2, at the same
                ' value position, holds the state: 1 checked out, 0 idle, -1 user connect. A
                ' non-empty field 1 counted as zero values is treated as holding one value.
                nPibNumber = oPick.connectedPib

                nValueCount = m_MvspFunctions.Dcount(m_MvspFunctions.Extract(sDynArr, 1), vm)
                If nValueCount = 0 AndAlso m_MvspFunctions.Extract(sDynArr, 1) <> "" Then
                    nValueCount = 1
                End If

                ' Finds the first position whose pib is larger. If none is larger, j ends at
                ' nValueCount + 1 and the pib is appended. Example: pibs 5 then 3 give field 1 as
                ' 3 then 5.
                For j = 1 To nValueCount
                    nDynArrPibNumber = CInt(m_MvspFunctions.Extract(sDynArr, 1, j))
                    If (nPibNumber < nDynArrPibNumber) Then
                        Exit For
                    End If
                Next

                sDynArr = m_MvspFunctions.Insert(sDynArr, 1, j, nPibNumber.ToString)
                sDynArr = m_MvspFunctions.Insert(sDynArr, 2, j, "1")
            Next

            'get available connections
            For Each oPick As Pick In m_PicksCheckedIn
                nPibNumber = oPick.connectedPib

                nValueCount = m_MvspFunctions.Dcount(m_MvspFunctions.Extract(sDynArr, 1), vm)
                If nValueCount = 0 AndAlso m_MvspFunctions.Extract(sDynArr, 1) <> "" Then
                    nValueCount = 1
                End If

                For j = 1 To nValueCount
                    nDynArrPibNumber = CInt(m_MvspFunctions.Extract(sDynArr, 1, j))
                    If (nPibNumber < nDynArrPibNumber) Then
                        Exit For
                    End If
                Next

                sDynArr = m_MvspFunctions.Insert(sDynArr, 1, j, nPibNumber.ToString)
                sDynArr = m_MvspFunctions.Insert(sDynArr, 2, j, "0")
            Next

            'get user connects
            For Each oPick As Pick In m_PicksUserConnects
                nPibNumber = oPick.connectedPib

                nValueCount = m_MvspFunctions.Dcount(m_MvspFunctions.Extract(sDynArr, 1), vm)
                If nValueCount = 0 AndAlso m_MvspFunctions.Extract(sDynArr, 1) <> "" Then
                    nValueCount = 1
                End If

                For j = 1 To nValueCount
                    nDynArrPibNumber = CInt(m_MvspFunctions.Extract(sDynArr, 1, j))
                    If (nPibNumber < nDynArrPibNumber) Then
                        Exit For
                    End If
                Next

                sDynArr = m_MvspFunctions.Insert(sDynArr, 1, j, nPibNumber.ToString)
                sDynArr = m_MvspFunctions.Insert(sDynArr, 2, j, "-1")
            Next

        End SyncLock

        GetConnectInfo = sDynArr
    End Function

    'open pool to given hostname and hostport
    'if proper minimum and maximum capacities are provided then
    'attempts to open connection specified by pickpool connect properties
    'log in to specified acct name, acct password if provided and if pool supports pooling (enough licenses to support connection pooling)
    'for connection pooling licenses it attempt to connect to maximum min capacity, if connect attempt fails then fails with corresponding code
    Public Function OpenPool(ByVal sHostName As String, ByVal nHostPort As Integer, _
                            ByVal sUserName As String, ByVal sUserPassword As String, _
                            ByVal sAcctName As String, ByVal sAcctPassword As String, _
                            Optional ByVal bSslConnect As Boolean = False, _
                            Optional ByVal nMinCapacity As Integer = c_nDefaultMinCapacity, _
                            Optional ByVal nMaxCapacity As Integer = c_nDefaultMaxCapacity, _
                            Optional ByVal nMaxIdleTime As Integer = c_nDefaultMaxIdleTime) As Boolean
        ' m_Logger is assigned only in OpenPool and every logging method uses it, so OpenPool must
        ' be called before any other method that logs.
        m_Logger = PoolLogger.GetInstance
        m_Logger.readAndSetLogPath()
        LogDebugMessage("OpenPool()_Start", False)
        Dim PickObject As Pick = Nothing

        OpenPool = False
        StatusCode = 0
        StatusMessage = ""

        'validate connect properties
        If sHostName <> "" AndAlso nHostPort > 0 AndAlso sUserName <> "" AndAlso nMinCapacity >= 0 Then
            ' Host, a positive port and a user name are required. MinCapacity must be 0 or more
            ' and not above MaxCapacity, unless MaxCapacity is 0, in which case connections are
            ' not pooled.
            If nMinCapacity <= nMaxCapacity OrElse nMaxCapacity = 0 Then
                SyncLock (m_PoolLock)
                    'check prerequisites for pool to be open
                    If m_bPoolOpen = False Then
                        If m_PicksCheckedIn.Count + m_PicksCheckedOut.Count = 0 Then
                            m_sAcctName = sAcctName
                            m_sAcctPassword = sAcctPassword
                            m_ConnectProperties.HostName = sHostName
                            m_ConnectProperties.HostPort = nHostPort
                            m_ConnectProperties.UserName = sUserName
                            m_ConnectProperties.UserPassword = sUserPassword
                            m_ConnectProperties.SslConnect = bSslConnect
                            m_ConnectProperties.LicenseType = Pick.eLicenseType.LicenseTypeConnectPool
                            ' Arguments of 0 keep capacities set earlier through the properties;
                            ' still-undefined (-1) values become 0. Example: properties 2 and 8
                            ' with arguments 0 and 0 keep 2 and 8. Min is set before max so the
                            ' MaxCapacity setter can pull min down.
                            If nMinCapacity > 0 OrElse m_nMinCapacity = c_nUndefCapacity Then
                                MinCapacity = CInt(IIf(nMinCapacity > 0, nMinCapacity, c_nDefaultMinCapacity))
                            End If
                            If nMaxCapacity > 0 OrElse m_nMaxCapacity = c_nUndefCapacity Then
                                MaxCapacity = CInt(IIf(nMaxCapacity > 0, nMaxCapacity, c_nDefaultMaxCapacity))
                            End If
                            MaxIdleTime = nMaxIdleTime
                            'make the connect and see if the license supports connection pooling or not
                            PickObject = SetConnectionPoolingSupported()

                            'connect if pooling is supported
                            If m_nMinCapacity > 0 AndAlso m_nMaxCapacity > 0 AndAlso m_bConnectionPoolingSupported Then
                                'default connection has been established as part of licensing test
                                'so add it to available connects if it exists
                                If Not PickObject Is Nothing Then
                                    'set timestamp of when added to the idle pool
                                    PickObject.PickPoolIdleTimeStamp = DateTime.Now
                                    'add to idle pool
                                    m_PicksCheckedIn.Add(PickObject)
                                End If
                                'resize the pool for min capacity
                                Grow(0, StatusCode, StatusMessage)
                                'now check for min connects if 1 or more then opening the pool is passed
                                'else fail with some called function error status code
                                If m_PicksCheckedIn.Count > 0 Then
                                    ' Opening succeeds with at least one idle connection, even if
                                    ' Grow fell short of MinCapacity. With AutoGrowToMinimum off,
                                    ' Grow(0) adds nothing and only the licensing-test connection
                                    ' is pooled.
                                    StatusCode = 0
                                    StatusMessage = ""
                                Else
                                    'no connects created and no error reported
                                    If StatusCode = 0 Then
                                        StatusCode = c_nError_NoConnectsWithMinimum
                                        StatusMessage = c_sError_NoConnectsWithMinimum

                                    End If
                                End If

                            Else
                                'pooling not supported, connection not needed here since it will be created at the checkout time
                                If Not PickObject Is Nothing Then
                                    PickObject.CloseConnection()
                                    PickObject = Nothing
                                End If
                            End If

                            'open connection successful, set pool open flag
                            If StatusCode = 0 Then
                                ' The open flag must be set before the monitor starts, since its
                                ' loop exits as soon as it sees the pool not open.
                                m_bPoolOpen = True
                                'set pool monitor thread
                                'conditions
                                '1. if pool monitor has not been started start it
                                '2. if previously monitor was started and closed using pool close then once all requests are returned start the thread
                                If m_bPoolMonitorRunning = False Then
                                    ' A monitor still running from an earlier open is kept instead
                                    ' of starting a second one.
                                    m_PoolMonitorThread = Nothing
                                    m_bPoolMonitorStopping = False
                                    m_PoolMonitorThread = New Thread(AddressOf StartPoolMonitorThread)
                                    m_PoolMonitorThread.Start()
                                End If
                                OpenPool = True
                            End If
                        Else
                            'pool can not be created
                            'if connect list has residuals
                            StatusCode = c_nError_PoolNotEmpty
                            StatusMessage = c_sError_PoolNotEmpty
                        End If
                    Else
                        'restrict re-opening of pooll
                        StatusCode = c_nError_PoolOpen
                        StatusMessage = c_sError_PoolOpen
                    End If
                End SyncLock
            Else
                'pool configuration not valid, min > max
                StatusCode = c_nError_InvalidParams
                StatusMessage = c_sError_InvalidParams
            End If

        Else
            'pool wrong configuration
            StatusCode = c_nError_InvalidParams
            StatusMessage = c_sError_InvalidParams
        End If
        LogDebugMessage("OpenPool()_End:" + CStr(OpenPool), False)
    End Function


    'open pool to given connect properties and user specified capacity
    'if proper minimum and maximum capacities are provided then
    'attempts to open connection specified by pickpool connect properties
    'log in to specified acct name, acct password if provided and if pool supports pooling (enough licenses to support connection pooling)
    'for connection pooling licenses it attempt to connect to maximum min capacity, if connect attempt fails then fails with corresponding code
    Public Function OpenPool(ByRef ConnectProperties As ConnectProperties, _
                                ByVal sAcctName As String, _
                                ByVal sAcctPassword As String, _
                                Optional ByVal nMinCapacity As Integer = c_nDefaultMinCapacity, _
                                Optional ByVal nMaxCapacity As Integer = c_nDefaultMaxCapacity, _
                                Optional ByVal nMaxIdleTime As Integer = c_nDefaultMaxIdleTime) As Boolean
        ' Same rules and steps as the overload that takes host and port.
        m_Logger = PoolLogger.GetInstance
        Dim loggingenabled As Boolean = m_Logger.readAndSetLogPath()
        Console.WriteLine("Logging is :" + CStr(loggingenabled))
        LogDebugMessage("OpenPool()_Start", False)
        Dim PickObject As Pick = Nothing

        OpenPool = False
        StatusCode = 0
        StatusMessage = ""

        'validate connect properties, host name, host port and user name can not be blank
        If ConnectProperties.HostName <> "" AndAlso ConnectProperties.HostPort > 0 AndAlso ConnectProperties.UserName <> "" AndAlso nMinCapacity >= 0 Then
            'validate min and max capacity
            If nMinCapacity <= nMaxCapacity OrElse nMaxCapacity = 0 Then
                SyncLock (m_PoolLock)
                    'check prerequisites for pool to be open
                    If m_bPoolOpen = False Then
                        'in this case there should not have any available or used connections
                        If m_PicksCheckedIn.Count + m_PicksCheckedOut.Count = 0 Then
                            'first set all required items
                            m_sAcctName = sAcctName
                            m_sAcctPassword = sAcctPassword
                            m_ConnectProperties = ConnectProperties
                            If nMinCapacity > 0 OrElse m_nMinCapacity = c_nUndefCapacity Then
                                MinCapacity = CInt(IIf(nMinCapacity > 0, nMinCapacity, c_nDefaultMinCapacity))
                            End If
                            If nMaxCapacity > 0 OrElse m_nMaxCapacity = c_nUndefCapacity Then
                                MaxCapacity = CInt(IIf(nMaxCapacity > 0, nMaxCapacity, c_nDefaultMaxCapacity))
                            End If
                            MaxIdleTime = nMaxIdleTime
                            'make the connect and see if the license supports connection pooling or not
                            PickObject = SetConnectionPoolingSupported()
                            'connect if pooling is supported
                            If m_nMinCapacity > 0 AndAlso m_nMaxCapacity > 0 AndAlso m_bConnectionPoolingSupported Then
                                'default connection has been established as part of licensing test
                                'so add it to available connects if it exists
                                If Not PickObject Is Nothing Then
                                    'set timestamp of when added to the idle pool
                                    PickObject.PickPoolIdleTimeStamp = DateTime.Now
                                    'add to idle pool
                                    m_PicksCheckedIn.Add(PickObject)
                                End If
                                'resize the pool for min capacity
                                Grow(0, StatusCode, StatusMessage)
                                'now check for min connects if 1 or more then opening the pool is passed
                                'else fail with some called function error status code
                                If m_PicksCheckedIn.Count > 0 Then
                                    StatusCode = 0
                                    StatusMessage = ""
                                Else
                                    'no connects created and no error reported
                                    If StatusCode = 0 Then
                                        StatusCode = c_nError_NoConnectsWithMinimum
                                        StatusMessage = c_sError_NoConnectsWithMinimum

                                    End If
                                End If

                            Else
                                'pooling not supported, connection not needed here since it will be created at the checkout time
                                If Not PickObject Is Nothing Then
                                    PickObject.CloseConnection()
                                    PickObject = Nothing
                                End If
                            End If

                            'open connection successful, set pool open flag
                            If StatusCode = 0 Then
                                m_bPoolOpen = True
                                'set pool monitor thread
                                'conditions
                                '1. if pool monitor has not been started start it
                                '2. if previously monitor was started and closed using pool close then once all requests are returned start the thread
                                If m_bPoolMonitorRunning = False Then
                                    m_PoolMonitorThread = Nothing
                                    m_bPoolMonitorStopping = False
                                    m_PoolMonitorThread = New Thread(AddressOf StartPoolMonitorThread)
                                    m_PoolMonitorThread.Start()
                                End If
                                OpenPool = True
                            End If
                        Else
                            'pool can not be created
                            'if connect list has residuals
                            StatusCode = c_nError_PoolNotEmpty
                            StatusMessage = c_sError_PoolNotEmpty
                        End If
                    Else
                        'restrict re-opening of pooll
                        StatusCode = c_nError_PoolOpen
                        StatusMessage = c_sError_PoolOpen
                    End If
                End SyncLock
            Else
                'pool configuration not valid, min > max
                StatusCode = c_nError_InvalidParams
                StatusMessage = c_sError_InvalidParams
            End If
        Else
            'pool wrong configuration
            StatusCode = c_nError_InvalidParams
            StatusMessage = c_sError_InvalidParams
        End If
        LogDebugMessage("OpenPool()_End", False)
    End Function

    'close pool
    'once closing flag is set
    'all threads waiting to connection will be timing out
    'all idle available connections and user connects is closed and removed
    'pool object may be reused to open the pool if all the available and user connections have been checked in
    Public Function ClosePool() As Boolean
        ' Returns True without doing anything when the pool is not open. Checked-out connections
        ' and user connects are closed as well.
        LogDebugMessage("ClosePool()", False)
        ClosePool = True
        StatusCode = 0
        StatusMessage = ""

        SyncLock (m_PoolLock)
            'if pool is open only then proceed
            If m_bPoolOpen Then
                'indicate current thread trying to close
                m_bPoolClosing = True
                'first wakeup all waiters
                ReleaseRequests()
                ' If ReleaseAll fails, Init and the monitor stop are skipped and the pool stays
                ' marked open.
                ClosePool = ReleaseAll()   'release all connects
                If ClosePool Then
                    'reset all defaults
                    Init()
                    'if pool thread is indeed running but we are explicitly closing the pool so stop the monitor
                    If m_bPoolMonitorRunning Then
                        'if monitor thread exists then stop
                        If Not m_PoolMonitorThread Is Nothing Then
                            ' Init has already cleared m_bPoolClosing and m_bPoolOpen is still
                            ' True, so only the stopping flag set here ends the monitor loop.
                            StopPoolMonitorThread()
                        Else
                            'un expected scenario
                            m_bPoolMonitorRunning = False
                        End If
                    Else
                        'if monitor thread was never started or it has terminated
                        'set thread object to null
                        m_PoolMonitorThread = Nothing
                    End If

                    'close completed
                    m_bPoolOpen = False
                End If
            End If
        End SyncLock
    End Function

    'try to obtain the connection from the pool
    Public Function GetConnection(ByRef MvspPick As Pick, ByRef nStatusCode As Integer, ByRef sStatusMessage As String) As Boolean
        ' Pooling applies only when MaxCapacity is above 0 and the license supports it. Otherwise
        ' every call opens a new connection tracked as a user connect. Only pooled requests count
        ' in the Total statistic.
        LogDebugMessage("GetConnection()", True)
        nStatusCode = 0
        sStatusMessage = ""

        'increment the total counter used to denote gross connections requested
        'for stats collection
        If m_nMaxCapacity > 0 AndAlso m_bConnectionPoolingSupported Then
            m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameTotal)
            MvspPick = CheckOut(nStatusCode, sStatusMessage)
        Else
            MvspPick = CreateContent(nStatusCode, sStatusMessage)
            If Not MvspPick Is Nothing Then
                m_PicksUserConnects.Add(MvspPick)
            End If
        End If
        Return (Not MvspPick Is Nothing)
    End Function

    ' release pick back to the pool
    Public Function ReleaseConnection(ByRef MvspPick As Pick, ByRef nStatusCode As Integer, ByRef sStatusMessage As String) As Boolean
        ' Pooled connections go back through CheckIn and user connects are closed. A Pick found in
        ' neither place sets c_nError_InvalidParams on the pool's StatusCode, while the out
        ' parameters stay 0.
        LogDebugMessage("ReleaseConnection()", True)
        ReleaseConnection = False
        nStatusCode = 0
        sStatusMessage = ""

        If MvspPick IsNot Nothing Then
            If MvspPick.isConnectionPooled = True Then
                ReleaseConnection = CheckIn(MvspPick, nStatusCode, sStatusMessage)  'put back in the checked in pool if provided pick is valid
            ElseIf m_PicksUserConnects.Contains(MvspPick) = True Then
                m_PicksUserConnects.Remove(MvspPick)
                LogDebugMessage("MVSP Pick invalid or beyond maximum, Closing connection", True)
                ReleaseConnection = MvspPick.CloseConnection() 'close the connection that was created additionally hence the license is released
            Else
                StatusCode = c_nError_InvalidParams
                StatusMessage = c_sError_InvalidParams
            End If
        Else
            StatusCode = c_nError_InvalidParams
            StatusMessage = c_sError_InvalidParams
        End If
    End Function

    'check in method used to put the object back in the available pool
    'lock is being used so that concurrent requests are synced together
    '1. no race condition should come where the object should be checked in twice
    '2. also object size should be handled properly as if there parallel checkins
    'the size should determine properly if we should queue it on available pool or destroy
    Private Function CheckIn(ByRef MvspPick As Pick, ByRef nStatusCode As Integer, ByRef sStatusMessage As String) As Boolean
        LogDebugMessage("CheckIn()_Enter", True)
        CheckIn = False
        Dim nAvailableConnectionCount As Integer = 0
        Dim bObjectExpired As Boolean = False

        Try
            ' Make sure that we pass an object or that the returned object is valid
            If MvspPick IsNot Nothing Then

                SyncLock (m_PoolLock)   'lock remove object from used list add to available list
                    LogDebugMessage("CheckIn()_InLock", True)
                    ' Make sure that we can find the returning object in our live used objects list
                    If m_PicksCheckedOut.Contains(MvspPick) Then

                        'remove from used list
                        m_PicksCheckedOut.Remove(MvspPick)
                        ' Removing it from the checked-out list first means a second return of the
                        ' same Pick finds nothing and fails with c_nError_ConnectNotFound. The
                        ' count taken next therefore leaves out the connection being returned.
                        CheckIn = True
                        'get available connection count
                        nAvailableConnectionCount = m_PicksCheckedIn.Count + m_PicksCheckedOut.Count

                        'if pool is closing or maximum threshhold is reached then make the object expired
                        If m_bPoolOpen = False OrElse IsValidContent(MvspPick) = False _
                                    OrElse (m_bReducedToMinimum = False AndAlso nAvailableConnectionCount >= m_nMaxCapacity) _
                                    OrElse ((m_bReducedToMinimum = True AndAlso nAvailableConnectionCount >= m_nMinCapacity) AndAlso m_ConnectWaiters.Count = 0) Then
                            ' The returned connection is closed instead of kept when the pool is
                            ' not open, its ping fails, the pool without it already holds
                            ' MaxCapacity, or in reduced-to-minimum mode the pool already holds
                            ' MinCapacity and nobody is queued. Example: MaxCapacity 4 with 3
                            ' others in the pool gives a count of 3, so it is kept; with 4 others
                            ' it is closed.
                            bObjectExpired = True
                        Else
                            'if resetting the components failed then close the pick object
                            If ResetContent(MvspPick, nStatusCode, sStatusMessage, True) Then
                                'set timestamp of when added to the idle pool
                                MvspPick.PickPoolIdleTimeStamp = DateTime.Now
                                'retur this connect to the idle pool
                                m_PicksCheckedIn.Add(MvspPick)

                                'let only one waiter know there is one available connection
                                If (m_ConnectWaiters.Count > 0) Then
                                    ' SignalWaiter drops timed-out waiters while looking for a
                                    ' live one. If none could be woken in reduced-to-minimum mode
                                    ' and the pool is already at MinCapacity, the connection just
                                    ' added is taken back out and closed.
                                    If (Not SignalWaiter()) Then ' no waiter could be signaled
                                        If (m_bReducedToMinimum AndAlso nAvailableConnectionCount >= m_nMinCapacity) Then
                                            m_PicksCheckedIn.Remove(MvspPick)
                                            bObjectExpired = True
                                        End If
                                    End If
                                End If
                            Else
                                'to close the pick from exit checkin lock after remove action
                                bObjectExpired = True
                            End If
                        End If
                    End If
                    LogDebugMessage("CheckIn()_OutLock", True)
                End SyncLock

                'close connection
                'outside lock as close pick may take time
                If CheckIn = True Then
                    If bObjectExpired Then
                        LogDebugMessage("CheckIn()_ObjectExpired, Closing connection", True)
                        MvspPick.CloseConnection()
                    Else
                        'increment the checked in connect count
                        nAvailableConnectionCount += 1
                    End If

                    'if the pool came down below minimum because reset content failed or pool closing flag set
                    If m_bPoolOpen AndAlso bObjectExpired AndAlso nAvailableConnectionCount < m_nMinCapacity Then
                        ' Only a closed connection triggers a regrow; a kept one leaves a pool
                        ' below MinCapacity (AutoGrowToMinimum off) as it is.
                        ' Example: MinCapacity 3, two others left and this one closed: Grow is
                        ' asked for 1.
                        Dim nGrowStatusCode As Integer = 0
                        Dim sGrowStatusMessage As String = ""
                        LogDebugMessage("Checkin(): PickObjectExpired, now going to grow", True)
                        ' Grow reports into local variables so the caller's result reflects only
                        ' the check-in.
                        Grow(m_nMinCapacity - nAvailableConnectionCount, nGrowStatusCode, sGrowStatusMessage)
                        ' A waiter gets the connection grown in place of the closed one.
                        SyncLock (m_PoolLock)
                            If m_PicksCheckedIn.Count > 0 Then
                                SignalWaiter()
                            End If
                        End SyncLock
                    End If
                Else
                    nStatusCode = c_nError_ConnectNotFound
                    sStatusMessage = c_sError_ConnectNotFound
                End If
            Else
                nStatusCode = c_nError_InvalidParams
                sStatusMessage = c_sError_InvalidParams
            End If

        Catch ex As Exception
            nStatusCode = c_nError_Exception
            sStatusMessage = ex.Message
            CheckIn = False
        End Try
    End Function


    'check out method is used to get a valid connection from all usable methods possibly applicable
    '1. get existing pick from idle pool or
    '2. create a new connection if size has not reached maximum threashhold
    '3. wait till a connection is available if maximum threashhold has reached
    '4. wait till an old connection frees up as limit has been reached
    '5. wait till new connection is created against freed up connection as limit was reached but not all connects have been used
    Private Function CheckOut(ByRef nStatusCode As Integer, ByRef sStatusMessage As String) As Pick
        ' Loops until a connection passes its ping, an error is set or the pool stops being open.
        ' If the pool is not open, the loop never runs and Nothing is returned with status 0.
        LogDebugMessage("CheckOut()", True)
        Dim MvspPickObject As Pick = Nothing
        Dim bContentValidated As Boolean = False
        Dim bStatusError As Boolean = False
        Dim poolState As ePoolState = ePoolState.PoolStateUndefined
        Dim bErrorTimeout As Boolean = False
        Dim nCheckOutGrowStatusCode As Integer = 0
        Dim sCheckOutGrowStatusMessage As String = ""

        Try
            While m_bPoolOpen AndAlso (bContentValidated = False) AndAlso (bStatusError = False)
                ' Only the grow step runs under the lock. The waits below run outside it because
                ' the threads that wake waiters, such as CheckIn, need the same lock.
                SyncLock (m_PoolLock)   'apply lock on atomic queries and queue objects
                    poolState = GetCurrentState()   'get current pool status

                    If poolState = ePoolState.PoolStateCheckoutWithGrow Then
                        'atomic operation once the state is identified
                        nCheckOutGrowStatusCode = 0
                        sCheckOutGrowStatusMessage = ""
                        MvspPickObject = CheckOutGrow(nCheckOutGrowStatusCode, sCheckOutGrowStatusMessage)
                    End If

                End SyncLock

                'had to pull this code out of sync lock to avoid deadlock condition
                If MvspPickObject Is Nothing = True Then
                    Select Case poolState
                        Case ePoolState.PoolStateCheckoutStatic ' only checkout only type
                            'checkout items logic from idle pool
                            MvspPickObject = CheckOutStatic(False)

                        Case ePoolState.PoolStateCheckoutWithGrow    'checkout or grow type
                            If (Not MvspPickObject Is Nothing) Then 'pick object found from checkout grow state
                                'break cycle after validation to procees further
                            Else 'grow failed
                                ' The grow can yield nothing because connecting failed or because
                                ' CheckOutStatic handed the new idle connection to a queued
                                ' waiter. The caller then waits if any connection is checked out,
                                ' and otherwise fails with the grow's status.
                                If IsWaitLimitState() Then 'check if wait the state is limit wait
                                    'set state to wait limit
                                    poolState = ePoolState.PoolStateWaitForLimitCheckIn
                                    MvspPickObject = WaitForLimitCheckIn()
                                Else
                                    'sometimes some other user connects can take away the resources
                                    If (m_PicksCheckedOut.Count > 0) Then
                                        'readjust the state to ePoolState.PoolStateWaitForCheckInWithGrow from ePoolState.PoolStateCheckoutWithGrow
                                        poolState = ePoolState.PoolStateWaitForCheckInWithGrow
                                        MvspPickObject = WaitForCheckIn()
                                    Else
                                        'bypass whole thing and return
                                        bStatusError = True
                                        nStatusCode = nCheckOutGrowStatusCode
                                        sStatusMessage = sCheckOutGrowStatusMessage
                                        m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameFailed)
                                    End If
                                End If

                            End If

                        Case ePoolState.PoolStateWaitForCheckIn
                            MvspPickObject = WaitForCheckIn()
                        Case ePoolState.PoolStateWaitForLimitCheckIn
                            MvspPickObject = WaitForLimitCheckIn()
                        Case Else
                            'error should not happen
                            bStatusError = True
                            nStatusCode = c_nError_InvalidState
                            sStatusMessage = c_sError_InvalidState
                    End Select
                End If

                ' Validate the object for some basic environment
                If Not MvspPickObject Is Nothing Then
                    bContentValidated = IsValidContent(MvspPickObject)
                    ' The statistic recorded follows the path that produced the connection,
                    ' including the state changes made above for waits.
                    If bContentValidated Then
                        'set corresponding status here
                        Select Case poolState
                            Case ePoolState.PoolStateCheckoutStatic
                                'checkout items logic from idle pool
                                m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameUsedAvail)
                            Case ePoolState.PoolStateCheckoutWithGrow    'checkout or grow type
                                m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameNew)
                            Case ePoolState.PoolStateWaitForCheckInWithGrow
                                m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameWaitNoLic)
                            Case ePoolState.PoolStateWaitForCheckIn
                                m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameWaitAtMax)
                            Case ePoolState.PoolStateWaitForLimitCheckIn
                                m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameWaitLimit)
                        End Select
                    Else
                        'close pick and try again
                        SyncLock (m_PoolLock)   'apply lock on atomic queries and queue objects
                            ' A connection that fails its ping is dropped from the pool and
                            ' closed, and the loop tries again.
                            If m_PicksCheckedOut.Contains(MvspPickObject) Then
                                m_PicksCheckedOut.Remove(MvspPickObject)
                            End If

                        End SyncLock
                        LogDebugMessage("Closing the connection in checkout", True)
                        MvspPickObject.CloseConnection()

                        MvspPickObject = Nothing
                    End If
                End If
            End While

        Catch PoolTimeOutExpired As PoolWaitTimoutException
            ' A timeout ends the check-out with c_nError_WaitTimeoutExpired and counts as
            ' WaitFailed, not Failed.
            nStatusCode = c_nError_WaitTimeoutExpired
            sStatusMessage = c_sError_WaitTimeoutExpired
            bErrorTimeout = True
            m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameWaitFailed)

        Catch ex As Exception
            nStatusCode = c_nError_Exception
            sStatusMessage = ex.Message
            m_PoolStats.Increment(PoolStats.ePoolStatName.PoolStatNameFailed)
        End Try

        'if no error happned and content validated then return that pick object or else return null
        If bContentValidated AndAlso bErrorTimeout = False Then
            CheckOut = MvspPickObject
        Else
            CheckOut = Nothing
        End If


    End Function

    'helper method checks out object from idle pick pool
    'this method also takes care of opportunistic waiting thread signaling situation through boolean flag
    'under lock if it finds a waiter and
    '1. able to signal it then no object is dequeued by it
    '2. unable to signal then it dequeues an object from idle pool
    Private Function CheckOutStatic(Optional bCheckWaiters As Boolean = False) As Pick
        ' With bCheckWaiters set, a queued waiter is woken to take the idle connection and the
        ' caller gets Nothing. This lets earlier waiters go before a thread that has just grown
        ' the pool.
        LogDebugMessage("CheckOutStatic()_Enter", True)
        Dim PickObject As Pick = Nothing

        SyncLock (m_PoolLock)   'lock pool
            If m_PicksCheckedIn.Count > 0 Then
                Dim bSignaledWaiter As Boolean = False

                If bCheckWaiters AndAlso m_ConnectWaiters.Count > 0 Then
                    bSignaledWaiter = SignalWaiter()
                End If

                If bSignaledWaiter = False Then
                    PickObject = CType(m_PicksCheckedIn(0), Pick)
                    m_PicksCheckedIn.RemoveAt(0)
                    m_PicksCheckedOut.Add(PickObject)
                End If
            End If
        End SyncLock

        LogDebugMessage("CheckOutStatic()_Exit", True)
        Return (PickObject) 'return object


    End Function

    'grow the pool by 1 and then do the static checkout
    'should only call when max threshhold not reached
    Private Function CheckOutGrow(ByRef nStatusCode As Integer, ByRef sStatusMessage As String) As Pick
        LogDebugMessage("CheckOutGrow()_Enter", True)
        ' Grow can add more than one connection when auto-grow to minimum applies. Only one is
        ' checked out here.
        Grow(1, nStatusCode, sStatusMessage)
        LogDebugMessage("CheckOutGrow()_Exit", True)
        Return (CheckOutStatic(True))
    End Function


    'resize the pool if required to drain the old available connections
    'drain only if there are objects which are beyond the idle life
    '1. short critical section, the connections are closed outside the lock
    '2. fair resize also taken care as the oldest idle object has front position in the queue
    Private Function Resize() As Integer
        ' Returns the number of connections closed. They are removed under the lock and closed
        ' after it is released.
        LogDebugMessage("Resize()", True)
        Dim nPicks As Integer = 0
        Dim nPoolSize As Integer = 0

        Dim expiredPicks As IList = Nothing 'temporary store to drain and close the pick objects outside the lock
        Dim dtCurrentTime As DateTime = DateTime.Now
        'drain the connects which have exceeded max idle time
        Try
            SyncLock (m_PoolLock)
                'first get the total size of the pool
                nPoolSize = m_PicksCheckedIn.Count + m_PicksCheckedOut.Count

                Dim oPickObject As Pick = Nothing
                Dim bOldestFound = False
                ' The idle list keeps insertion order. CheckIn, Grow and OpenPool append at the
                ' end and check-outs take index 0, so index 0 is the earliest added and the scan
                ' stops at the first connection still within its idle time. Draining never takes
                ' the total below MinCapacity.
                While (nPoolSize > m_nMinCapacity) AndAlso (m_PicksCheckedIn.Count > 0 AndAlso Not bOldestFound)
                    'get the top idle pick to check of it has exceeded its max idle time
                    oPickObject = CType(m_PicksCheckedIn(0), Pick)
                    ' MaxIdleTime is in seconds. With 300, a connection idle for 300000 ms or more
                    ' is drained.
                    If ((dtCurrentTime - oPickObject.PickPoolIdleTimeStamp).TotalMilliseconds >= m_nMaxIdleTime * 1000) Then
                        If expiredPicks Is Nothing Then
                            expiredPicks = ArrayList.Synchronized(New List(Of Pick))
                        End If
                        m_PicksCheckedIn.RemoveAt(0)
                        expiredPicks.Add(oPickObject)
                        nPoolSize -= 1
                    Else
                        bOldestFound = True
                    End If
                End While
            End SyncLock
        Catch monitorEx As Exception
        End Try

        ' A pooling pool left with no connections at all is refilled to MinCapacity. The status
        ' from this grow is discarded.
        If nPoolSize = 0 Then
            If m_nMinCapacity > 0 AndAlso m_bConnectionPoolingSupported Then
                Grow(m_nMinCapacity, 0, "")
            End If
        End If

        If Not expiredPicks Is Nothing Then
            'close the connects outside the lock so object can be made eligible for GC
            Try
                LogDebugMessage("Closing the connection in Resize", True)
                For Each oExpiredPick As Pick In expiredPicks
                    oExpiredPick.CloseConnection()
                    nPicks += 1
                Next
                expiredPicks.Clear()
            Catch resizeEx As Exception
            End Try
            expiredPicks = Nothing
        End If

        Return (nPicks)

    End Function

    'wait for checkin
    '1. added by this thread to the waiters queue
    '2. until it is signaled by some other thread or times out
    '3. the loop runs until timeout and checks out and returns pick if available
    Private Function WaitForCheckIn() As Pick
        LogDebugMessage("WaitForCheckIn()", True)
        Dim PickObject As Pick = Nothing
        Dim PoolWaiterObj As New PoolWaiter()

        Try
            'until pick object is returned or await time out loop around
            While PickObject Is Nothing AndAlso m_bPoolOpen AndAlso PoolWaiterObj.TimedOut = False
                'add an wait/signal event to wake
                ' The waiter enqueues itself again on every pass because SignalWaiter dequeues it
                ' when signaling. Each pass waits a full m_nMaxWaitTime, so when another thread
                ' takes the freed connection first, the total wait can exceed it. A connection
                ' checked in, or the pool closed, before the waiter was queued wakes the first
                ' waiter at once.
                SyncLock (m_PoolLock)
                    m_ConnectWaiters.Enqueue(PoolWaiterObj)
                    m_nConnectWaiters += 1
                    If m_PicksCheckedIn.Count > 0 OrElse Not m_bPoolOpen Then
                        SignalWaiter()
                    End If
                End SyncLock
                LogDebugMessage("WaitForCheckIn()_Added wait event to m_nConnectWaiters", True)

                'start wait
                If PoolWaiterObj.WaitForSignal(m_nMaxWaitTime) AndAlso Not m_bPoolClosing Then
                    'if there is a free connection, call check out
                    If m_PicksCheckedIn.Count > 0 Then
                        PickObject = CheckOutStatic(False)
                    End If
                Else
                    ' A wake during close counts as a timeout. TimedOut also makes SignalWaiter
                    ' skip this waiter if it is still queued.
                    PoolWaiterObj.TimedOut = True
                End If
            End While

        Catch ex As Exception
            Throw
        Finally
            'close wait event
            PoolWaiterObj.CloseEvent()
        End Try
        ' No connection without a timeout means the pool stopped being open during the wait.
        ' Nothing is returned and CheckOut's loop ends.
        If PickObject Is Nothing AndAlso PoolWaiterObj.TimedOut = True Then
            Throw (New PoolWaitTimoutException("WaitForCheckIn()"))
        Else
            Return (PickObject)
        End If

    End Function

    'wait for limit wait object to clear up insync with inuse usage
    Private Function WaitForLimitCheckIn() As Pick
        ' Waits until the checked-out count drops below LimitCapacity, then takes an idle
        ' connection if one exists. If none is idle and no timeout happened, Nothing is returned
        ' and CheckOut re-evaluates the state.
        LogDebugMessage("WaitForLimitCheckIn()", True)

        Dim PickObject As Pick = Nothing
        Dim PoolWaiterObj As New PoolWaiter()

        Try
            While m_PicksCheckedOut.Count >= m_nLimitCapacity AndAlso m_bPoolOpen AndAlso PoolWaiterObj.TimedOut = False
                'add an wait/signal event to wake
                ' A check-in before the waiter was queued wakes the first waiter at once.
                SyncLock (m_PoolLock)
                    m_ConnectWaiters.Enqueue(PoolWaiterObj)
                    m_nConnectWaiters += 1
                    If m_PicksCheckedOut.Count < m_nLimitCapacity Then
                        SignalWaiter()
                    End If
                End SyncLock

                'start wait
                If Not PoolWaiterObj.WaitForSignal(m_nMaxWaitTime) OrElse m_bPoolClosing Then
                    ' A wake while closing is treated as a timeout so the loop ends.
                    PoolWaiterObj.TimedOut = True
                End If
            End While
        Catch ex As Exception
            Throw
        Finally
            'close wait event
            PoolWaiterObj.CloseEvent()
        End Try

        'if there is a free connect then retrieve and return it
        If m_PicksCheckedIn.Count > 0 Then
            PickObject = CheckOutStatic(False)
        End If

        If PickObject Is Nothing AndAlso PoolWaiterObj.TimedOut = True Then
            Throw (New PoolWaitTimoutException("WaitForLimitCheckIn()"))
        Else
            Return (PickObject)
        End If
    End Function

    ' grow pool in the atomic block guarded by a lock
    ' this attempts to grow by the minimum object required, but in a max screnario by atleast the number required
    Private Sub Grow(ByVal nAtleastCount As Integer, ByRef nStatusCode As Integer, ByRef sStatusMessage As String)
        ' With nAtleastCount 0 and AutoGrowToMinimum off, nothing is added. Errors are reported
        ' through the out parameters and never thrown.
        LogDebugMessage("Grow()", True)
        Dim newPick As Pick = Nothing

        Try
            ' The count includes checked-out connections, so growth is measured against total pool
            ' size and not idle ones. User connects are not counted.
            Dim nAvailableConnectionCount As Integer = m_PicksCheckedIn.Count + m_PicksCheckedOut.Count
            'we should not grow if we are at or above maxCapacity
            If nAvailableConnectionCount < m_nMaxCapacity Then
                'determine the number of loops to perform
                '1. if the autogrow property is on then bring it back to min capacity, or atleast count if that is higher
                '2. if the autogrow property is off then grow by atleast count
                If (nAtleastCount > 0 OrElse (nAvailableConnectionCount < m_nMinCapacity AndAlso m_bAutoGrowToMinimum)) Then
                    ' Example: MinCapacity 5, 2 connections, MaxCapacity 10. nAtleastCount 1 gives
                    ' 3 and nAtleastCount 4 gives 4. With MaxCapacity 5, both are capped at 3.
                    Dim nRequiredCapacity As Integer = 0   'count of objects to maintain pool level

                    If m_bAutoGrowToMinimum Then

                        nRequiredCapacity = m_nMinCapacity - nAvailableConnectionCount

                        'in some cases if the calling method needs a bigcount as capacity

                        If nAtleastCount > 0 AndAlso nRequiredCapacity < nAtleastCount Then

                            nRequiredCapacity = nAtleastCount

                        End If

                    Else
                        'grow atleast count irrespective
                        nRequiredCapacity = nAtleastCount
                    End If

                    'but not more than max
                    nRequiredCapacity = Math.Min(nRequiredCapacity, m_nMaxCapacity - nAvailableConnectionCount)

                    'loop through new pool objects and add to the pool
                    For i As Integer = 1 To nRequiredCapacity
                        ' Only the list add below is locked, so connecting runs outside m_PoolLock
                        ' unless the caller already holds it. The first failed create stops the
                        ' loop, and its status stays in the out parameters.
                        newPick = CreateContent(nStatusCode, sStatusMessage) 'create the content locally

                        'if the object is being created then add it to the pool
                        'the list is FIFO checkout proceeds from 0th index
                        If Not newPick Is Nothing Then
                            'set timestamp of when added to the idle pool
                            newPick.PickPoolIdleTimeStamp = DateTime.Now
                            ' SyncLock is re-entrant for the same thread, so this also works when
                            ' CheckOut or OpenPool already hold m_PoolLock.
                            SyncLock (m_PoolLock)
                                LogDebugMessage("Grow()_Adding a new connection", True)
                                m_PicksCheckedIn.Add(newPick)

                            End SyncLock
                        Else
                            'do not generate new objects in case of error
                            Exit For
                        End If
                    Next i
                End If
            End If

        Catch ex As Exception
            'make status message available and carry on
            nStatusCode = c_nError_Exception
            sStatusMessage = ex.Message
        End Try


    End Sub

    'drain the pool and close all the connections, release all the connections
    Private Function ReleaseAll() As Boolean
        LogDebugMessage("ReleaseAll()", False)
        ReleaseAll = True

        Try
            LogDebugMessage("Closing the connections in ReleaseAll from Available List", False)
            For Each oPick As Pick In m_PicksCheckedIn
                oPick.CloseConnection()
            Next
            m_PicksCheckedIn.Clear()
            LogDebugMessage("Closing the connections in ReleaseAll from Used List", False)

            For Each oPick As Pick In m_PicksCheckedOut
                oPick.CloseConnection()
            Next
            m_PicksCheckedOut.Clear()
            LogDebugMessage("Closing the connection in ReleaseAll from UserConnect List", False)

            For Each oPick As Pick In m_PicksUserConnects
                oPick.CloseConnection()
            Next
            m_PicksUserConnects.Clear()

        Catch ex As Exception
            StatusCode = c_nError_Exception
            StatusMessage = ex.Message
            ReleaseAll = False
        End Try

    End Function

    'release all requests
    'all the waiting threads are signaled and given up to 1000 ms each to close their wait events
    Private Function ReleaseRequests() As Boolean
        ' Must run after m_bPoolClosing is set. Woken waiters see the flag, mark themselves timed
        ' out and close their events without needing m_PoolLock.
        LogDebugMessage("ReleaseRequests()", False)
        ReleaseRequests = True

        Dim nConnectWaitersCount As Integer = m_ConnectWaiters.Count
        If nConnectWaitersCount > 0 Then
            Try
                'signal all waiters
                For Each ConnectWaitObject As PoolWaiter In m_ConnectWaiters
                    ConnectWaitObject.SetSignal()
                Next ConnectWaitObject

                'wait for a while and start the timer to exit if timer expires
                m_bWaitTimerExpired = False
                ' The overall deadline is 1000 ms per waiter. Example: 3 waiters give 3000 ms.
                m_WaitTimer.Interval = c_nReleaseRequestsMaxWaitTime * nConnectWaitersCount
                m_WaitTimer.Enabled = True

                'wait till all those waiters are closed or the timer expires
                Dim nClosed As Integer
                Do
                    ' Polls every 200 ms until every queued waiter reports Closed or the timer
                    ' fires.
                    Thread.Sleep(c_nReleaseRequestsSleepTime)

                    nClosed = 0
                    For Each ConnectWaitObject As PoolWaiter In m_ConnectWaiters
                        If (ConnectWaitObject.Closed = True) Then
                            nClosed += 1
                        End If
                    Next ConnectWaitObject
                Loop While nClosed < m_ConnectWaiters.Count AndAlso m_bWaitTimerExpired = False

                'disable timer
                m_WaitTimer.Enabled = False

                'identify if the number of connect waiters is greater than what we have closed
                If nClosed < m_ConnectWaiters.Count Then
                    ' False when some waiter did not close its event in time. The queue is cleared
                    ' after this check either way.
                    ReleaseRequests = False
                End If

                'clear sink of waiters
                m_ConnectWaiters.Clear()

            Catch ex As Exception
                m_WaitTimer.Enabled = False
                ReleaseRequests = False
            End Try
        End If
    End Function

    'signal one waiter by looking for an unsignaled waiter
    Private Function SignalWaiter() As Boolean
        ' Callers hold m_PoolLock. Waiters are dequeued until one accepts the signal, and
        ' timed-out or refusing waiters are dropped from the queue. Returns False when the queue
        ' runs empty.
        LogDebugMessage("SignalWaiter()", True)
        Dim bSignaled As Boolean = False
        Dim ConnectWaitObject As PoolWaiter = Nothing

        'while no one was signaled and no end of queue reached
        Do
            If m_ConnectWaiters.Count = 0 Then
                Exit Do
            End If
            ConnectWaitObject = m_ConnectWaiters.Dequeue()
            If Not ConnectWaitObject.TimedOut Then
                bSignaled = ConnectWaitObject.SetSignal()
            End If
        Loop Until bSignaled

        Return (bSignaled)
    End Function

    'signal all waiters
    Private Function SignalAllWaiters() As Boolean
        ' Empties the queue. Woken waiters enqueue themselves again if they still have to wait.
        LogDebugMessage("SignalAllWaiters()", True)
        Dim bSignaled As Boolean = False
        Dim ConnectWaitObject As PoolWaiter = Nothing
        If (m_ConnectWaiters.Count > 0) Then

            'dequeue every waiter and signal those not timed out
            While m_ConnectWaiters.Count > 0
                ConnectWaitObject = m_ConnectWaiters.Dequeue()
                If (Not ConnectWaitObject.TimedOut) AndAlso ConnectWaitObject.SetSignal() Then
                    bSignaled = True
                End If
            End While

        End If

        Return bSignaled
    End Function

    'starts the pool monitoring thread
    'keeps checking deflation condition if active and does deflation
    'until interrupted by event handle set by close pool or change sleep time property
    Private Sub StartPoolMonitorThread()
        ' Runs until the pool is not open, is closing, or the monitor is asked to stop. A sleep
        ' time of -1 makes WaitOne wait until the event is set.
        LogDebugMessage("StartPoolMonitorThread()_Started", True)
        m_bPoolMonitorRunning = True

        Do
            Try
                'wait for interval specifically for two reasons
                '1. configured sleep interval
                '2. inturption to change sleep time or close pool
                m_PoolMonitorEvent.WaitOne(m_nPoolMonitorSleepTime)

                LogDebugMessage("PoolMonitor in action", True)

                'check if the log path is modified or the logging option is disabled or enabled
                checkAndEnableDisableLogging()

                'if pool is ready start deflating
                If (m_nMaxIdleTime <> c_nInfiniteMaxIdleTime) AndAlso m_bPoolOpen AndAlso (m_bPoolClosing = False) _
                    AndAlso (m_bPoolMonitorStopping = False) Then
                    ' A MaxIdleTime of -1 turns off draining. The logging settings are still
                    ' re-read on every pass.
                    Resize()
                End If

            Catch ex As Exception

            End Try
        Loop While (m_bPoolOpen) AndAlso (m_bPoolClosing = False) AndAlso (m_bPoolMonitorStopping = False)

        m_bPoolMonitorRunning = False
        LogDebugMessage("StartPoolMonitorThread()_Stopped", False)
    End Sub


    'stop pool monitor thread
    'first set monitor thread stopping flag
    'second set event to interrupt the sleep
    Private Function StopPoolMonitorThread() As Boolean
        ' Waits in 500 ms steps for up to 11 steps, about 5.5 seconds. Returns True only if the
        ' monitor reported that it stopped; otherwise the thread reference is kept.
        LogDebugMessage("StopPoolMonitorThread()", False)
        m_bPoolMonitorStopping = True
        m_PoolMonitorEvent.Set()
        Dim nStopMonitorCounts As Integer = 0
        Do
            Thread.Sleep(c_nStopPoolMonitorWaitSleep)
            nStopMonitorCounts += 1
        Loop While m_bPoolMonitorRunning AndAlso (nStopMonitorCounts <= c_nStopPoolMonitorMaxWaitCounter)
        'if thread is really stopped meaning close was successful
        If Not m_bPoolMonitorRunning Then
            m_PoolMonitorThread = Nothing
            m_bPoolMonitorStopping = False
        End If
        Return (Not m_bPoolMonitorRunning)
    End Function

    ' Determine if the acquired object is valid
    ' (IsValidContent tests if a pick object is valid by pinging the connection)
    Private Function IsValidContent(ByRef MvspPick As Pick) As Boolean

        ' Nothing counts as invalid; otherwise the result is the outcome of Ping.
        LogDebugMessage("IsValidContent()_Enter", True)
        Dim bValidContent As Boolean = False

        If MvspPick IsNot Nothing Then
            bValidContent = MvspPick.Ping()
        End If

        LogDebugMessage("IsValidContent()_Exit", True)
        Return (bValidContent)
    End Function

    'this function creates a new connection
    '1. call connect using connect properties
    '2. call logto with acctname and acct password if provided
    Private Function CreateContent(ByRef nStatusCode As Integer, ByRef sStatusMessage As String, Optional ByVal bUseConnectionPoolLicense As Boolean = False) As Pick
        ' Uses the pool license when pooling is active or bUseConnectionPoolLicense is set, and a
        ' user license otherwise. The choice is written into m_ConnectProperties before every
        ' connect.
        LogDebugMessage("CreateContent()_Enter", True)
        Dim MvspPick As Pick = Nothing
        Dim bConnectStatus As Boolean = False

        Try
            'set license type
            If ((m_nMaxCapacity > 0 And m_bConnectionPoolingSupported) Or bUseConnectionPoolLicense) Then
                m_ConnectProperties.LicenseType = Pick.eLicenseType.LicenseTypeConnectPool
            Else
                m_ConnectProperties.LicenseType = Pick.eLicenseType.LicenseTypeUser
            End If

            MvspPick = New Pick(Me)

            'set negotiation timeout
            If m_nNegotiationTimeout > 0 Then
                MvspPick.NegotiationTimeout = m_nNegotiationTimeout
            End If

            bConnectStatus = MvspPick.Connect(m_ConnectProperties)
            ' The mvsp comparison ignores case.
            If bConnectStatus AndAlso m_sAcctName <> "" AndAlso m_sAcctName.ToLower() <> "mvsp" Then     'no account or already logged in to mvsp, then skip login
                'logto acct and return after setting the error status
                bConnectStatus = MvspPick.Logto(m_sAcctName, m_sAcctPassword)
            End If

            If bConnectStatus = False Then
                'error connecting or opening, close the connection
                nStatusCode = MvspPick.statusCode()
                sStatusMessage = MvspPick.statusMessage()
                LogDebugMessage("Closing the connection in CreateContent as Connect or logto failed", False)
                MvspPick.CloseConnection()
                MvspPick = Nothing
            End If
        Catch ex As Exception
            nStatusCode = c_nError_Exception
            sStatusMessage = ex.Message
            If MvspPick IsNot Nothing Then
                MvspPick.CloseConnection()
                MvspPick = Nothing
            End If
        End Try
        LogDebugMessage("CreateContent()_Exit", True)
        Return (MvspPick)

    End Function

    ''' <summary>
    ''' Clears the select list and then returns the connection to the pool's account. Any failure or
    ''' exception returns False, and CheckIn then closes the connection.
    ''' </summary>
    Private Function ResetContent(ByRef MvspPick As Pick, ByRef nStatusCode As Integer, ByRef sStatusMessage As String, Optional ByVal useTimeout As Boolean = False) As Boolean
        LogDebugMessage("ResetContent()", True)
        ResetContent = True
        Dim sUserName As String = ""

        If MvspPick IsNot Nothing Then
            Try
                'clear the select list
                ResetContent = MvspPick.clearselect(useTimeout)

                ' Without an account name, only the select list is cleared.
                If (ResetContent) AndAlso (m_sAcctName <> "") Then
                    'log back in to the account
                    If (MvspPick.mvsp832) AndAlso (MvspPick.platform.ToLower() = "d3") Then
                        ' On D3, when mvsp832 returns True, the account name is followed by the
                        ' attribute mark and 1, and the WHO check is not used.
                        ResetContent = MvspPick.Logto(m_sAcctName & am & "1", m_sAcctPassword, useTimeout)

                        If ResetContent = False Then
                            nStatusCode = c_nError_ResetFailed
                            sStatusMessage = c_sError_ResetFailed
                        End If

                    Else

                        ' If WHO fails, the name stays empty and never matches the non-empty
                        ' account, so Logto always runs.
                        sUserName = ""
                        'get the logged in name from WHO
                        If MvspPick.Execute("WHO", useTimeout) Then
                            ' WHO output is split on single spaces. The user name is at index 1 on
                            ' mvbase and index 2 elsewhere; shorter output raises an exception,
                            ' which fails the reset.
                            Dim vWhoArray As String() = MvspPick.capturing.Split(New Char() {" "c})
                            'Get the index if username
                            If (MvspPick.platform.ToLower() = "mvbase") Then
                                sUserName = vWhoArray(1)
                            Else
                                sUserName = vWhoArray(2)
                            End If
                        End If

                        'now if the user is not equal to provided acct name then log back in to the acct
                        If (sUserName.ToLower() <> m_sAcctName.ToLower()) AndAlso _
                            MvspPick.Logto(m_sAcctName, m_sAcctPassword, useTimeout) = False Then
                            ResetContent = False
                            nStatusCode = c_nError_ResetFailed
                            sStatusMessage = c_sError_ResetFailed
                        End If
                    End If
                End If
            Catch ex As Exception
                nStatusCode = c_nError_Exception
                sStatusMessage = ex.Message
                ResetContent = False
            End Try
        End If

    End Function

    'get the current state of the pool, subject to caller to apply on it atomicly
    '1. if pool limit is reached then wait for limit checkin
    '2. if idle connections exist then checkout, growing first if below min capacity
    '3. if no idle connection and pool is below max then grow
    '4. otherwise wait for checkin
    Private Function GetCurrentState() As ePoolState

        ' Order matters. The limit check comes first, so a caller at LimitCapacity waits even
        ' while idle connections exist.
        LogDebugMessage("GetCurrentState()", True)

        If IsWaitLimitState() Then  'limit used has reached
            GetCurrentState = ePoolState.PoolStateWaitForLimitCheckIn

        ElseIf m_PicksCheckedIn.Count > 0 Then
            'some idle pick is available

            If (m_PicksCheckedIn.Count + m_PicksCheckedOut.Count) < m_nMinCapacity AndAlso m_bAutoGrowToMinimum Then
                ' Idle connections exist but the pool is below MinCapacity, so it grows first.
                ' CheckOutStatic then gives the idle slot to a queued waiter if there is one.
                GetCurrentState = ePoolState.PoolStateCheckoutWithGrow
            Else
                GetCurrentState = ePoolState.PoolStateCheckoutStatic
            End If

        ElseIf (m_PicksCheckedIn.Count + m_PicksCheckedOut.Count) < m_nMaxCapacity Then
            'no idle pick is available but pool is below maximum
            GetCurrentState = ePoolState.PoolStateCheckoutWithGrow
        Else
            'no idle pick is available and pool is at maximum
            GetCurrentState = ePoolState.PoolStateWaitForCheckIn
        End If
    End Function

    'util function to tell if moving to the wait limit state
    Private Function IsWaitLimitState() As Boolean

        LogDebugMessage("IsWaitLimitState()", True)
        ' The function value defaults to False. It becomes True only when the pool is limitable, a
        ' limit is set and the checked-out count has reached it. User connects do not count toward
        ' the limit.
        If m_bPoolLimitable AndAlso (m_nLimitCapacity <> c_nNoMaximumLimitCapacity) Then
            'limitable and pool limit defined
            If (m_PicksCheckedOut.Count >= m_nLimitCapacity) Then
                'limit is reached so wait for limit
                IsWaitLimitState = True
            End If
        End If

    End Function

    'this method makes the low level connect as well as the decision if this can support connect pooling or not
    'if supported the connect is returned for use in the pool
    'if not supported we close it
    Private Function SetConnectionPoolingSupported() As Pick
        'reset status code and message before issuing the connect and then set the pooling flag
        StatusCode = 0
        ' First tries a pool-licensed connection. If that fails, a user-licensed connection is
        ' opened only to ask whether pooling is supported, and it is always closed. An open
        ' connection is returned only when pooling is supported. Errors from the attempts go to
        ' StatusCode, which OpenPool checks.
        StatusMessage = ""
        m_bConnectionPoolingSupported = False
        SetConnectionPoolingSupported = CreateContent(StatusCode, StatusMessage, True)
        If SetConnectionPoolingSupported Is Nothing Then
            StatusCode = 0
            StatusMessage = ""
            SetConnectionPoolingSupported = CreateContent(StatusCode, StatusMessage)
            If Not SetConnectionPoolingSupported Is Nothing Then
                m_bConnectionPoolingSupported = SetConnectionPoolingSupported.ConnectionPoolingSupported()
                SetConnectionPoolingSupported.CloseConnection()
                SetConnectionPoolingSupported = Nothing
            End If
        Else
            m_bConnectionPoolingSupported = SetConnectionPoolingSupported.ConnectionPoolingSupported()
            If Not m_bConnectionPoolingSupported Then
                SetConnectionPoolingSupported.CloseConnection()
                SetConnectionPoolingSupported = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' The thread id logged is the hash code of the Thread object.
    ''' </summary>
    Private Function LogDebugMessage(ByVal Message As String, ByVal ThreadInfoNeededFlag As Boolean) As Boolean
        If ThreadInfoNeededFlag = True Then
            m_Logger.Log(DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss:fff") + " " + "ThreadID_" + CStr(Thread.CurrentThread.GetHashCode()) + ":" + Message + " Available:" + CStr(m_PicksCheckedIn.Count) + " InUse:" + CStr(m_PicksCheckedOut.Count) + " ConnectWaitersCount:" + CStr(m_ConnectWaiters.Count) + " UserConnects:" + CStr(m_PicksUserConnects.Count))
        Else
            m_Logger.Log(DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss:fff") + " " + Message + " Available:" + CStr(m_PicksCheckedIn.Count) + " InUse:" + CStr(m_PicksCheckedOut.Count) + " ConnectWaitersCount:" + CStr(m_ConnectWaiters.Count) + " UserConnects:" + CStr(m_PicksUserConnects.Count) + " LimitCapacity:" + CStr(m_nLimitCapacity) + " MinimumPoolSize:" + CStr(m_nMinCapacity) + " MaximumPoolSize:" + CStr(m_nMaxCapacity) + " MaxIdleTime:" + CStr(m_nMaxIdleTime) + " PoolMonitorSleepTime:" + CStr(m_nPoolMonitorSleepTime))
        End If

        Return True
    End Function

    Private Function checkAndEnableDisableLogging() As Boolean
        Return m_Logger.readAndSetLogPath()
    End Function


End Class
