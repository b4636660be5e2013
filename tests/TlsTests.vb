Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Public Class TlsTests
    Inherits StandInTest

    ''' <summary>
    ''' test.pfx is read from the folder the tests run from.
    ''' </summary>
    Private Shared ReadOnly Certificate As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test.pfx")

    ''' <summary>
    ''' The certificate must be set before Start, which this constructor calls, so every test here
    ''' runs against a TLS server.
    ''' </summary>
    Public Sub New()
        Server.CertificateFile = Certificate
        Server.CertificatePassword = "standin"
        Start()
    End Sub

    Private Function TlsConnect(ByVal pick As Pick) As Boolean
        ' True turns TLS on, and the licence type is user.
        Return pick.Connect("127.0.0.1", Server.Port, "mvsp", "secret", True, Pick.eLicenseType.LicenseTypeUser)
    End Function

    <Fact>
    Public Sub ConnectsOverTlsAtEachValidationLevel()
        ' The Ignore level connects at once. Validate and Required first refuse the certificate,
        ' then accept it through a callback.
        For Each level In {Pick.eValidateCertLevel.ValidateCertLevelIgnore, Pick.eValidateCertLevel.ValidateCertLevelValidate, Pick.eValidateCertLevel.ValidateCertLevelRequired}
            Dim pick As New Pick()
            pick.SetValidateCertLevel(level)
            If level <> Pick.eValidateCertLevel.ValidateCertLevelIgnore Then
                ' The stand-in's self-signed certificate is neither trusted nor issued to 127.0.0.1:
                ' only the caller's own validation function may accept it.
                Assert.False(TlsConnect(pick))
                ' A callback that returns True accepts a certificate the built-in checks reject.
                pick.SetValidateCertLevel(level, Function(certificate) True)
            End If
            Assert.True(TlsConnect(pick), pick.statusMessage)
            Assert.True(pick.Logto("SALES", "salespw"))
            Assert.True(pick.Execute("WHO"))
            ' WHO output ends with the current account name.
            Assert.EndsWith(" SALES", pick.capturing)
            ' Each level uses a new Pick, so closing here only ends this level's session.
            pick.CloseConnection()
        Next
    End Sub

    <Fact>
    Public Sub ValidationFunctionThatRefusesFailsTheConnect()
        Dim seen As String = ""
        Dim pick As New Pick()
        ' The callback receives the server certificate. Returning False fails the connect and
        ' leaves the Pick disconnected.
        pick.SetValidateCertLevel(Pick.eValidateCertLevel.ValidateCertLevelValidate, Function(certificate)
                                                                                          seen = certificate.Subject
                                                                                          Return False
                                                                                      End Function)
        Assert.False(TlsConnect(pick))
        Assert.False(pick.dbConnected)
        Assert.Equal("CN=localhost", seen)
    End Sub

    <Fact>
    Public Sub PresentsTheClientCertificateOfSetCertificateResource()
        Dim pick As New Pick()
        Assert.True(TlsConnect(pick), pick.statusMessage)
        ' With no client certificate set up, the server receives none.
        Assert.Null(Server.ClientCertificate)
        pick.CloseConnection()

        ' Without SetCertificateResource, client.pfx (no password) beside the library is presented.
        Dim beside As String = Path.Combine(Path.GetDirectoryName(GetType(Pick).Assembly.Location), "client.pfx")
        ' The test certificate is exported without a password as client.pfx in the library's
        ' folder. The Finally block deletes it so later connects do not pick it up.
        File.WriteAllBytes(beside, New X509Certificate2(Certificate, "standin", X509KeyStorageFlags.Exportable).Export(X509ContentType.Pkcs12, ""))
        Try
            Assert.True(TlsConnect(pick), pick.statusMessage)
            Assert.Equal("CN=localhost", Server.ClientCertificate.Subject)
            pick.CloseConnection()
        Finally
            File.Delete(beside)
        End Try

        ' Clearing the server's record means the next check can only pass if
        ' SetCertificateResource presented the certificate.
        Server.ClientCertificate = Nothing

        pick.SetCertificateResource(Certificate, "standin")
        Assert.True(TlsConnect(pick), pick.statusMessage)
        Assert.Equal("CN=localhost", Server.ClientCertificate.Subject)
    End Sub
End Class
