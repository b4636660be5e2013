Imports System.Threading

''' <summary>
''' Wraps an AutoResetEvent: one Set releases one WaitOne and then resets. A Set with no waiter
''' stays signalled until the next wait.
''' </summary>
Friend Class PoolWaiter
    Private Const c_nSetSignalRetryCounter = 3
    Private Const c_nSetSignalSleepTime = 100
    Private m_bTimedOut As Boolean
    Private m_bClosed As Boolean
    Private m_ConnectRequestEvent As New AutoResetEvent(False)

    Public Sub New()
        m_bTimedOut = False
        m_bClosed = False
    End Sub

    Public Property TimedOut As Boolean
        Get
            TimedOut = m_bTimedOut
        End Get

        Set(value As Boolean)
            m_bTimedOut = value
        End Set
    End Property

    Public ReadOnly Property Closed As Boolean
        Get
            Closed = m_bClosed
        End Get
    End Property

    ''' <summary>
    ''' Set the signal and unblock the waiting thread.  Check if the set event was
    ''' successful and likewise make sure the waiter hasn't timedout.
    ''' </summary>
    Public Function SetSignal() As Boolean
        Dim bSuccessfulSet = False
        Try
            ' Up to 3 tries with a 100 ms sleep after each failure, so a failing Set can delay the
            ' caller about 300 ms.
            For nRetryCnt = 1 To c_nSetSignalRetryCounter
                bSuccessfulSet = m_ConnectRequestEvent.Set()
                If bSuccessfulSet Then
                    Exit For
                End If
                ' sleep for a particular interval to give some other thread an opportunity, then try again
                System.Threading.Thread.Sleep(c_nSetSignalSleepTime)
            Next

            ' Check if the set(Signal) operation was successful and likewise check if the 
            ' waiter hasn't timedout.
            If False <> bSuccessfulSet AndAlso False <> TimedOut Then
                bSuccessfulSet = False
            End If
        Catch ex As Exception
            bSuccessfulSet = False
        End Try
        Return bSuccessfulSet
    End Function

    Public Function WaitForSignal(ByVal nMaxWaitTime As Integer) As Boolean
        Try
            ' nMaxWaitTime is in milliseconds, and -1 waits forever. Any exception, such as
            ' waiting after CloseEvent, returns False.
            WaitForSignal = m_ConnectRequestEvent.WaitOne(nMaxWaitTime)
        Catch ex As Exception
            WaitForSignal = False
        End Try
    End Function

    Public Sub CloseEvent()
        Try
            m_ConnectRequestEvent.Close()
            ' Closed becomes True only if Close did not throw. Errors are swallowed.
            m_bClosed = True
        Catch ex As Exception

        End Try
    End Sub

End Class
