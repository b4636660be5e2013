''' <summary>
''' Counters for how pooled connection requests were served. They are plain Integer fields with no
''' locking, so updates from several threads are not synchronized here.
''' </summary>
Public Class PoolStats

    ''' <summary>
    ''' Each member selects exactly one counter in Update. A new member needs a matching Case there,
    ''' or Increment and Decrement on it change nothing.
    ''' </summary>
    Friend Enum ePoolStatName As Integer
        PoolStatNameTotal
        PoolStatNameNew
        PoolStatNameUsedAvail
        PoolStatNameWaitAtMax
        PoolStatNameWaitNoLic
        PoolStatNameWaitLimit
        PoolStatNameWaitFailed
        PoolStatNameFailed
    End Enum

    Private m_nTotalConnects As Integer
    Private m_nNewConnects As Integer
    Private m_nUsedAvailConnects As Integer
    Private m_nWaitAtMaxConnects As Integer
    Private m_nWaitNoLicConnects As Integer
    Private m_nWaitLimitConnects As Integer
    Private m_nWaitFailedConnects As Integer
    Private m_nFailedConnects As Integer

    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' The total number of connection attempts made
    ''' </summary>
    Public ReadOnly Property TotalConnects() As Integer
        Get
            TotalConnects = m_nTotalConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of new connects (connections created and added to the pool) - includes failures
    ''' </summary>
    Public ReadOnly Property NewConnects() As Integer
        Get
            NewConnects = m_nNewConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of successful connection requests satisfied by using an available connection in the pool
    ''' </summary>
    Public ReadOnly Property UsedAvailConnects() As Integer
        Get
            UsedAvailConnects = m_nUsedAvailConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of connection requests which had to wait because MaxConnections was reached
    ''' </summary>
    Public ReadOnly Property WaitAtMaxConnects() As Integer
        Get
            WaitAtMaxConnects = m_nWaitAtMaxConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of connection requests which had to wait because the concurrent user license limit was reached
    ''' </summary>
    Public ReadOnly Property WaitNoLicConnects() As Integer
        Get
            WaitNoLicConnects = m_nWaitNoLicConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of connection requests which had to wait because a server imposed concurrent user limit was reached
    ''' </summary>
    Public ReadOnly Property WaitLimitConnects() As Integer
        Get
            WaitLimitConnects = m_nWaitLimitConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of successful connection requests that first waited for a connection
    ''' </summary>
    Public ReadOnly Property WaitFailedConnects() As Integer
        Get
            WaitFailedConnects = m_nWaitFailedConnects
        End Get
    End Property

    ''' <summary>
    ''' The total number of connection requests which failed for various reasons
    ''' </summary>
    Public ReadOnly Property FailedConnects() As Integer
        Get
            FailedConnects = m_nFailedConnects
        End Get
    End Property

    ''' <summary>
    ''' Clear all statistics
    ''' </summary>
    Public Sub Clear()
        m_nTotalConnects = 0
        m_nNewConnects = 0
        m_nUsedAvailConnects = 0
        m_nWaitAtMaxConnects = 0
        m_nWaitNoLicConnects = 0
        m_nWaitLimitConnects = 0
        m_nWaitFailedConnects = 0
        m_nFailedConnects = 0
    End Sub

    ''' <summary>
    ''' Copy the stats from one class to another
    ''' </summary>
    ''' <param name="Stats">The PoolStats class to copy from</param>
    Public Sub Copy(ByVal Stats As PoolStats)
        ' A Nothing source leaves the current values as they are rather than zeroing them.
        If Not Stats Is Nothing Then
            ' Reading another instance's Private fields is allowed because both are PoolStats.
            m_nTotalConnects = Stats.m_nTotalConnects
            m_nNewConnects = Stats.m_nNewConnects
            m_nUsedAvailConnects = Stats.m_nUsedAvailConnects
            m_nWaitAtMaxConnects = Stats.m_nWaitAtMaxConnects
            m_nWaitNoLicConnects = Stats.m_nWaitNoLicConnects
            m_nWaitLimitConnects = Stats.m_nWaitLimitConnects
            m_nWaitFailedConnects = Stats.m_nWaitFailedConnects
            m_nFailedConnects = Stats.m_nFailedConnects
        End If
    End Sub

    ''' <summary>
    ''' Output all requested stats to the caller
    ''' </summary>
    Public Sub GetStats(ByRef nTotalConnects As Integer,
                        ByRef nNewConnects As Integer,
                        ByRef nUsedAvailConnects As Integer,
                        ByRef nWaitAtMaxConnects As Integer,
                        ByRef nWaitNoLicConnects As Integer,
                        ByRef nWaitLimitConnects As Integer,
                        ByRef nWaitFailedConnects As Integer,
                        ByRef nFailedConnects As Integer)

        ' Each value is read separately without a lock, so an update running at the same time can
        ' make the returned set inconsistent.
        nTotalConnects = m_nTotalConnects
        nNewConnects = m_nNewConnects
        nUsedAvailConnects = m_nUsedAvailConnects
        nWaitAtMaxConnects = m_nWaitAtMaxConnects
        nWaitNoLicConnects = m_nWaitNoLicConnects
        nWaitLimitConnects = m_nWaitLimitConnects
        nWaitFailedConnects = m_nWaitFailedConnects
        nFailedConnects = m_nFailedConnects
    End Sub

#Region "Private"
    Friend Sub Increment(ByVal eStatName As ePoolStatName)
        Update(eStatName, 1)
    End Sub

    ''' <summary>
    ''' There is no floor at zero: decrementing a counter that holds 0 gives -1.
    ''' </summary>
    Friend Sub Decrement(ByVal eStatName As ePoolStatName)
        Update(eStatName, -1)
    End Sub

    ''' <summary>
    ''' A value outside the enum matches no Case and changes nothing. Passing Integer.MaxValue plus
    ''' 1 throws OverflowException unless integer overflow checks are turned off for the project.
    ''' </summary>
    Private Sub Update(ByVal eStatName As ePoolStatName, ByVal nAdjValue As Integer)
        Select Case eStatName
            Case ePoolStatName.PoolStatNameTotal
                m_nTotalConnects += nAdjValue
            Case ePoolStatName.PoolStatNameNew
                m_nNewConnects += nAdjValue
            Case ePoolStatName.PoolStatNameUsedAvail
                m_nUsedAvailConnects += nAdjValue
            Case ePoolStatName.PoolStatNameWaitAtMax
                m_nWaitAtMaxConnects += nAdjValue
            Case ePoolStatName.PoolStatNameWaitNoLic
                m_nWaitNoLicConnects += nAdjValue
            Case ePoolStatName.PoolStatNameWaitLimit
                m_nWaitLimitConnects += nAdjValue
            Case ePoolStatName.PoolStatNameWaitFailed
                m_nWaitFailedConnects += nAdjValue
            Case ePoolStatName.PoolStatNameFailed
                m_nFailedConnects += nAdjValue
        End Select
    End Sub
#End Region

End Class
