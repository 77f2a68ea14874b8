Imports Xunit

''' <summary>
''' IClassFixture starts one DovecotFixture for all tests in this class and disposes it after the
''' last one.
''' </summary>
Public Class PopBeforeSmtpTests : Implements IClassFixture(Of DovecotFixture)

    Private ReadOnly mobjDovecot As DovecotFixture
    Private ReadOnly mobjSendMail As New c_SendMail

    Public Sub New(ByVal objDovecot As DovecotFixture)
        mobjDovecot = objDovecot
    End Sub

    <Fact>
    Public Sub SignsInByUserAndPass()
        mobjSendMail.PopBeforeSmtp("127.0.0.1", mobjDovecot.objUserPass.intPort, DovecotFixture.gstrUser, DovecotFixture.gstrPass, False)
        ' The userpass server does not offer APOP, so its log must show a PLAIN login from
        ' USER/PASS.
        Assert.True(mobjDovecot.objUserPass.WaitLog("Login: user=<user>, method=PLAIN"))
    End Sub

    <Fact>
    Public Sub SignsInByApopWhenGreetingCarriesTimestamp()
        mobjSendMail.PopBeforeSmtp("127.0.0.1", mobjDovecot.objApop.intPort, DovecotFixture.gstrUser, DovecotFixture.gstrPass, False)
        Assert.True(mobjDovecot.objApop.WaitLog("Login: user=<user>, method=APOP"))
    End Sub

    <Fact>
    Public Sub SignsInOverSslByCertificateName()
        ' Connects by the name localhost so it matches the certificate CN; the test passes if
        ' nothing is thrown.
        mobjSendMail.PopBeforeSmtp("localhost", mobjDovecot.objApop.intSslPort, DovecotFixture.gstrUser, DovecotFixture.gstrPass, True)
    End Sub

    <Fact>
    Public Sub SignsInOverSslByAddressWhenCertificateHashIsSaved()
        ' Saves the lower-cased hash in the Account/Certificate setting, where the test expects it
        ' to let an IP connection through, and Finally deletes it so other tests never see it.
        SaveSetting(gstrId_History, "Account", "Certificate", "0123|" & mobjDovecot.strCertHash.ToLower())
        Try
            mobjSendMail.PopBeforeSmtp("127.0.0.1", mobjDovecot.objUserPass.intSslPort, DovecotFixture.gstrUser, DovecotFixture.gstrPass, True)
        Finally
            DeleteSetting(gstrId_History, "Account", "Certificate")
        End Try
    End Sub

    <Fact>
    Public Sub FailuresThrow()
        ' A wrong password must raise a plain Exception with this message, and a port with no
        ' listener a SocketException.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() mobjSendMail.PopBeforeSmtp("127.0.0.1", mobjDovecot.objUserPass.intPort, DovecotFixture.gstrUser, "wrong", False))
        Assert.Equal("POPサーバーパスワードエラー", ex.Message)
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() mobjSendMail.PopBeforeSmtp("127.0.0.1", DovecotFixture.FreePort(), DovecotFixture.gstrUser, DovecotFixture.gstrPass, False))
    End Sub

End Class
