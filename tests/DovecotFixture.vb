Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''--------------------------------------------------------------------------------
''　　テスト用 POP3 サーバー（Debian の dovecot）
''　　一時フォルダに証明書・ユーザ・設定を書き、127.0.0.1 の空きポートで
''　　USER/PASS のみのものと APOP も受けるものを起動する
''--------------------------------------------------------------------------------
Public Class DovecotFixture : Implements IDisposable

    ''' <summary>
    ''' Written into the passwd-file and used by the tests to sign in.
    ''' </summary>
    Friend Const gstrUser As String = "user"
    Friend Const gstrPass As String = "password"

    ''' <summary>
    ''' One dovecot instance: its config and log paths plus a plain and an SSL port, each from
    ''' FreePort.
    ''' </summary>
    Friend Class Server
        Friend strConf As String
        Friend strLog As String
        Friend intPort As Integer
        Friend intSslPort As Integer

        ''' <summary>
        ''' Dovecot writes its log asynchronously, so this polls up to 50 times at 100 ms, about 5
        ''' seconds, and returns False if the text never appears.
        ''' </summary>
        Friend Function WaitLog(ByVal strText As String) As Boolean
            For i As Integer = 1 To 50
                If File.Exists(strLog) AndAlso File.ReadAllText(strLog).Contains(strText) Then Return True
                Threading.Thread.Sleep(100)
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A fresh folder per fixture holds keys, users, configs, logs and mail, and Dispose deletes
    ''' all of it.
    ''' </summary>
    Friend ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "solnera-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Hex SHA-1 thumbprint of the server certificate; tests lower-case it before saving it.
    ''' </summary>
    Friend ReadOnly strCertHash As String
    Friend ReadOnly objUserPass As Server
    Friend ReadOnly objApop As Server

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(strDir, "mail"))
        ' Mail is owned by the userdb's nobody user, so the folder must be writable by anyone.
        Run("chmod", "777 " & Path.Combine(strDir, "mail"))
        ' 実行ごとに別名の CA（鍵はフォルダごと消える）を Mono に信頼させ、CN=localhost の証明書に署名する
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=SolneRa-Test-CA-" & Guid.NewGuid().ToString("N") & " -keyout ca.key -out ca.pem")
        ' CN=localhost means a client that connects by the name localhost gets a matching
        ' certificate.
        Run("openssl", "req -newkey rsa:2048 -nodes -subj /CN=localhost -keyout server.key -out server.csr")
        Run("openssl", "x509 -req -days 1 -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -out server.pem")
        Run("cert-sync", "--user ca.pem")
        ' Read after signing, so it is the hash of the certificate dovecot will present.
        strCertHash = New System.Security.Cryptography.X509Certificates.X509Certificate2(Path.Combine(strDir, "server.pem")).GetCertHashString()
        File.WriteAllText(Path.Combine(strDir, "users"), gstrUser & ":{PLAIN}" & gstrPass & vbLf)
        ' Both servers reference the certificate, key and users file, so those must be written
        ' first.
        objUserPass = StartServer("userpass", "plain")
        objApop = StartServer("apop", "plain apop")
    End Sub

    ''' <summary>
    ''' Binding port 0 makes the OS choose a port, which is read back and released right away.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        FreePort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
    End Function

    Private Sub Run(ByVal strFile As String, ByVal strArgs As String)
        Dim objInfo As New ProcessStartInfo(strFile, strArgs) With {.WorkingDirectory = strDir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using objProcess As Process = Process.Start(objInfo)
            ' Standard output and error are combined so a non-zero exit carries all of the tool's
            ' output in the exception.
            Dim strOut As String = objProcess.StandardOutput.ReadToEnd() & objProcess.StandardError.ReadToEnd()
            objProcess.WaitForExit()
            If objProcess.ExitCode <> 0 Then Throw New Exception(strFile & " " & strArgs & ": " & strOut)
        End Using
    End Sub

    ''' <summary>
    ''' Paths for run, state and log all sit under the fixture folder; auth_failure_delay 0 keeps
    ''' the wrong-password test quick.
    ''' </summary>
    Private Function StartServer(ByVal strName As String, ByVal strMechanisms As String) As Server
        Dim strBase As String = Path.Combine(strDir, strName)
        Dim objServer As New Server With {.strConf = strBase & ".conf", .strLog = strBase & ".log", .intPort = FreePort(), .intSslPort = FreePort()}
        File.WriteAllText(objServer.strConf, String.Join(vbLf,
            "base_dir = " & strBase & "/run", "state_dir = " & strBase & "/state", "log_path = " & objServer.strLog,
            "protocols = pop3", "listen = 127.0.0.1", "ssl = yes",
            "ssl_cert = <" & strDir & "/server.pem", "ssl_key = <" & strDir & "/server.key",
            "disable_plaintext_auth = no", "auth_mechanisms = " & strMechanisms, "auth_failure_delay = 0",
            "passdb {", "  driver = passwd-file", "  args = " & strDir & "/users", "}",
            "userdb {", "  driver = static", "  args = uid=nobody gid=nogroup home=" & strDir & "/mail/%u", "}",
            "mail_location = maildir:~/Maildir",
            "service anvil {", "  unix_listener anvil-auth-penalty {", "    mode = 0", "  }", "}",
            "service pop3-login {",
            "  inet_listener pop3 {", "    port = " & objServer.intPort, "  }",
            "  inet_listener pop3s {", "    port = " & objServer.intSslPort, "    ssl = yes", "  }", "}", ""))
        ' -F keeps dovecot in the foreground, but the Process is not held; Dispose stops it
        ' through its own stop command.
        Process.Start(New ProcessStartInfo("dovecot", "-F -c " & objServer.strConf) With {.UseShellExecute = False})
        ' Readiness is judged by the SSL port accepting a TCP connection, polled up to 100 times
        ' at 100 ms; otherwise this throws.
        For i As Integer = 1 To 100
            Try
                Using objClient As New TcpClient("127.0.0.1", objServer.intSslPort)
                End Using
                Return objServer
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("dovecot did not start: " & objServer.strConf)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Servers still Nothing are skipped; both are stopped before the folder is deleted
        ' recursively.
        For Each objServer As Server In New Server() {objUserPass, objApop}
            If objServer IsNot Nothing Then Run("dovecot", "-c " & objServer.strConf & " stop")
        Next
        Directory.Delete(strDir, True)
    End Sub

End Class
