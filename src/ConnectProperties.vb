''' <summary>
''' Holds the settings for one server connection: host name, port, user name, password, an SSL flag
''' and a license type. The constructor calls Clear to set the defaults. Copy overwrites every field
''' from another instance. The properties store and return values as given, with no validation.
''' </summary>
Public Class ConnectProperties
    ''' <summary>
    ''' Just create an empty class
    ''' </summary>
    Public Sub New()
        ' Clear gives each field a defined starting value (empty strings, port 0, SSL off, user
        ' license type), so a new instance never returns Nothing for its string properties.
        Clear()
    End Sub

    Public Property HostName() As String
        Get
            HostName = m_sHostName
        End Get

        Set(ByVal Value As String)
            m_sHostName = Value
        End Set
    End Property


    Public Property HostPort() As Integer
        Get
            HostPort = m_nHostPort
        End Get

        Set(ByVal Value As Integer)
            ' The value is stored unchecked, so zero or negative ports are kept as given.
            m_nHostPort = Value
        End Set
    End Property


    Public Property UserName() As String
        Get
            UserName = m_sUserName
        End Get

        Set(ByVal Value As String)
            m_sUserName = Value
        End Set
    End Property


    Public Property UserPassword() As String
        Get
            UserPassword = m_sUserPassword
        End Get

        Set(ByVal Value As String)
            m_sUserPassword = Value
        End Set
    End Property


    Public Property SslConnect() As Boolean
        Get
            SslConnect = m_bSslConnect
        End Get

        Set(ByVal Value As Boolean)
            m_bSslConnect = Value
        End Set
    End Property


    Public Property LicenseType() As Pick.eLicenseType
        Get
            LicenseType = m_eLicenseType
        End Get

        Set(ByVal Value As Pick.eLicenseType)
            m_eLicenseType = Value
        End Set
    End Property


    Private m_sHostName As String
    Private m_nHostPort As Integer
    Private m_sUserName As String
    Private m_sUserPassword As String
    Private m_bSslConnect As Boolean
    Private m_eLicenseType As Pick.eLicenseType

    ''' <summary>
    ''' Clear the current connection information requirements
    ''' </summary>
    Friend Sub Clear()
        m_sHostName = ""
        m_nHostPort = 0
        m_sUserName = ""
        m_sUserPassword = ""
        m_bSslConnect = False
        ' LicenseTypeUser is the default license type whenever the settings are reset.
        m_eLicenseType = Pick.eLicenseType.LicenseTypeUser
    End Sub


    ''' <summary>
    ''' Copy one set of members to another
    ''' </summary>
    ''' <param name="ConnProps">What we are copying from</param>
    Friend Sub Copy(ByVal ConnProps As ConnectProperties)
        ' A Nothing source leaves this instance as it was rather than clearing it.
        If Not ConnProps Is Nothing Then
            ' Reads the other instance's private fields directly, which Visual Basic allows within
            ' the same class, so the property getters are bypassed.
            m_sHostName = ConnProps.m_sHostName
            m_nHostPort = ConnProps.m_nHostPort
            m_sUserName = ConnProps.m_sUserName
            m_sUserPassword = ConnProps.m_sUserPassword
            m_bSslConnect = ConnProps.m_bSslConnect
            m_eLicenseType = ConnProps.m_eLicenseType
        End If
    End Sub

End Class
