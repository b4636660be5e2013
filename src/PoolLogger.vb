Imports System.IO
Public Class PoolLogger
    Private m_LogLock As Object = New Object()
    Private m_FilePath As String
    Private m_B_LogFlag As Boolean


    ''' <summary>
    ''' 200 * 1024 * 1024 = 209,715,200 bytes. Rotation starts once the file is larger than this.
    ''' </summary>
    Private Const c_nMaxFileSize As Long = 200 * 1024 * 1024
    ''' <summary>
    ''' Starts at 1 and is first moved past the rotated files already there, so a rotation moves
    ''' ".1" to ".2" (and so on, highest first) before it renames the log to ".1". It grows by one
    ''' per rotation.
    ''' </summary>
    Private m_nMaxNumOfFiles As Integer = 1
    Private Const c_sLogFileName As String = "MSVP_VBClient.log"

    Public Shared ReadOnly Property GetInstance As PoolLogger
        Get
            ' A Static local is created once on first access, and VB guards its initialization so
            ' threads share one instance. New stays Public, so separate instances are still
            ' possible.
            Static m As PoolLogger = New PoolLogger()
            Return m
        End Get
    End Property

    Public Sub New()
        m_FilePath = ""
        m_B_LogFlag = True

    End Sub


    ''' <summary>
    ''' log mechanism(write the log to the file) 
    ''' </summary>
    Public Function Log(ByVal LogMessage As String) As Boolean
        Try
            ' An empty path, which holds until readAndSetLogPath succeeds, returns False without
            ' writing. An I/O error is printed to the console and returns False.
            If m_FilePath <> "" Then

                SyncLock m_LogLock

                    If File.Exists(m_FilePath) AndAlso New FileInfo(m_FilePath).Length > c_nMaxFileSize Then
                        While File.Exists(m_FilePath + "." + m_nMaxNumOfFiles.ToString())
                            m_nMaxNumOfFiles += 1
                        End While
                        ' Counting down moves the highest number first, so no rename targets a
                        ' name still in use.
                        For count As Integer = m_nMaxNumOfFiles - 1 To 1 Step -1
                            If File.Exists(m_FilePath + "." + count.ToString()) Then
                                File.Move(m_FilePath + "." + count.ToString(), m_FilePath + "." + (count + 1).ToString())
                            End If
                        Next
                        File.Move(m_FilePath, m_FilePath + "." + "1")
                        m_nMaxNumOfFiles += 1
                    End If


                    ' The flag is True from New, so the path check above is what actually gates
                    ' writing.
                    If m_B_LogFlag Then
                        LogMessage = LogMessage + vbCrLf
                        File.AppendAllText(m_FilePath, LogMessage)
                    End If
                End SyncLock
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine("Exception caught while writting the log: {0}", ex.Message)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' This Method first reads the ClientLogConfig file in tmp directory
    ''' If the file exists, then it reads the path specified in the file and further checks if the path 
    ''' is valid and whether file can be created in the specific path
    ''' If the path is valid then the log file location is set. Thereby we start logging
    ''' In any other scenario no logging is done
    ''' </summary>
    Public Function readAndSetLogPath() As Boolean
        ' The config file name is fixed in the user's temp folder. Its whole trimmed text is taken
        ' as a folder path.
        Dim clientLogConfig As String = System.IO.Path.GetTempPath + "MSVP_VBClientLogConfig.ini"
        Dim LogPath As String = ""


        SyncLock m_LogLock


            If File.Exists(clientLogConfig) Then
                LogPath = File.ReadAllText(clientLogConfig)
            Else
                ' A missing config file turns logging off and clears the path.
                m_B_LogFlag = False
                m_FilePath = ""
                Console.WriteLine("Logging is :" & m_B_LogFlag)
                Return False
            End If

            LogPath = LogPath.Trim()

            If LogPath = "" Then
                m_B_LogFlag = False
                m_FilePath = ""
                Console.WriteLine("Logging is :" & m_B_LogFlag)
                Return m_B_LogFlag
            End If

            ' The path must name an existing folder. The log file itself is created by the first
            ' append.
            If System.IO.Directory.Exists(LogPath) Then
                LogPath = LogPath + "\" + c_sLogFileName
                m_FilePath = LogPath
                m_B_LogFlag = True
                Console.WriteLine("Logging is :" & m_B_LogFlag)
            Else
                ' On an invalid folder, the flag and path keep their previous values.
                Console.WriteLine("Logging is :" & m_B_LogFlag & " as logFilepath " & LogPath & " is invalid/not accessible")
                Return m_B_LogFlag
            End If
        End SyncLock

        Return m_B_LogFlag
    End Function

End Class
