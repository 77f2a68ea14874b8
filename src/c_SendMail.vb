Imports System.Threading
Imports System.Net.Mail
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Office.Interop
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Runtime.InteropServices

''' <summary>
''' Holds the pieces used to send mail: a TLS certificate check that remembers hashes the user has
''' accepted, a POP-before-SMTP login over plain or SSL TCP, an Outlook 2000–2003 helper that picks
''' a sender account through the inspector's command bars, two header-formatting helpers, and
''' structures describing accounts, senders, messages and attachments. The certificate callback and
''' PopBeforeSmtp share mblnSslErr: PopBeforeSmtp clears it, the callback sets it during the TLS
''' handshake, and PopBeforeSmtp reads it right after. The POP session must run in a fixed order:
''' read the greeting, log in with APOP or USER/PASS, then STAT and QUIT.
''' </summary>
<ComVisible(False)> _
Public Class c_SendMail
    ''' <summary>
    ''' True when the last certificate check rejected the server. The callback writes it and
    ''' PopBeforeSmtp reads it after AuthenticateAsClient, so it holds a value only for the current
    ''' handshake.
    ''' </summary>
    Private mblnSslErr As Boolean = False

    <ComVisible(False)> _
    Public Enum e_CredentialsType : Non : PopBeforeSmtp : SmtpAuth : End Enum

    Public Event SendedSuccess(ByVal intTopIndex As Integer, ByVal intCount As Integer)
    Public Event SendFailure(ByVal intTopIndex As Integer, ByVal intCount As Integer, ByVal strErrLog As String)
    Public Event ChangeState(ByVal strValue As String)

    ''' <summary>
    ''' Runs during SslStream.AuthenticateAsClient and decides the handshake by the SslPolicyErrors
    ''' value. No errors accepts the certificate. Chain errors or a missing certificate show an
    ''' error box and reject it. A name mismatch is accepted when the certificate's hash is in the
    ''' stored list, or when the user confirms the dialog. In every branch, mblnSslErr is set to the
    ''' opposite of the return value.
    ''' </summary>
    Private Function OnRemoteCertificateValidationCallback( _
            sender As Object, certificate As X509Certificate, _
            chain As X509Chain, sslPolicyErrors As SslPolicyErrors) _
            As Boolean
        Select Case sslPolicyErrors
            Case sslPolicyErrors.None
                mblnSslErr = False
                Return True
            Case sslPolicyErrors.RemoteCertificateChainErrors
                MessageBox.Show("ChainStatus が、空でない配列を返しました。", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                mblnSslErr = True
                Return False
            Case sslPolicyErrors.RemoteCertificateNotAvailable
                MessageBox.Show("証明書が利用できません。", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                mblnSslErr = True
                Return False
            Case sslPolicyErrors.RemoteCertificateNameMismatch
                ' The stored setting is a "|"-joined list of certificate hash strings. Splitting
                ' an empty setting gives one empty entry, which matches no hash.
                Dim strCertificate As String = GetSetting(gstrId_History, "Account", "Certificate", "")
                Dim blnRet As Boolean = False
                ' The issuer is used only for display in the dialog, where each ", " is replaced
                ' by a line break so every issuer field gets its own line.
                Dim strIssure As String = certificate.Issuer.Replace("|", "")
                Dim strCertHash As String = certificate.GetCertHashString()
                Dim strArrCertificate As String() = strCertificate.Split("|")
                Dim intNum As Integer
                For intNum = 0 To strArrCertificate.Length - 1

                    ' Both sides are upper-cased, so a hash stored in either letter case still
                    ' matches.
                    If strArrCertificate(intNum).ToUpper = strCertHash.ToUpper Then
                        blnRet = True
                        Exit For
                    End If
                Next
                If blnRet Then
                    mblnSslErr = False
                    Return True
                Else
                    If MessageBox.Show("証明書が不一致です。" & vbCrLf & _
                            "この証明書を受け入れますか？" & vbCrLf & vbCrLf & _
                            strIssure.Replace(", ", vbCrLf), My.Application.Info.Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly) = System.Windows.Forms.DialogResult.OK Then
                        ' The "|" separator is added only when the list already has entries, so
                        ' "AB12" becomes "AB12|CD34" rather than starting with a separator.
                        SaveSetting(gstrId_History, "Account", "Certificate", IIf(strCertificate = "", "", strCertificate + "|") & strCertHash)
                        mblnSslErr = False
                        Return True
                    Else
                        mblnSslErr = True
                        Return False
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Opens the item's inspector, finds the command bar popup with control ID 31224 and runs the
    ''' first child control whose caption, after the first space, equals the account name exactly.
    ''' It returns True only after Execute has run. Any exception is swallowed and leaves the result
    ''' False.
    ''' </summary>
    Private Function SetSenderAccountForOl2000to2003(ByVal pstrAccountName As String, ByRef pobjMailItem As Object) As Boolean
        Dim objInspector As Object = Nothing
        Dim objCbs As Microsoft.Office.Core.CommandBars = Nothing
        Dim objCpo As Microsoft.Office.Core.CommandBarPopup = Nothing
        Dim objCbc As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim blnRet As Boolean = False
        Try
            objInspector = pobjMailItem.GetInspector
            If Not objInspector Is Nothing Then
                objCbs = objInspector.CommandBars
                objCpo = objCbs.FindControl(Type.Missing, 31224, Type.Missing, Type.Missing)
                If Not objCpo Is Nothing Then
                    For Each objCbc In objCpo.Controls
                        ' Captions carry a prefix before the first space, so "&2 Work" compares as
                        ' "Work". A caption with no space is compared whole.
                        Dim intYPosition As Integer = objCbc.Caption.IndexOf(" ")
                        Dim strControllAccountName As String = ""
                        If intYPosition <> -1 Then
                            strControllAccountName = objCbc.Caption.Substring(intYPosition + 1)
                        Else
                            strControllAccountName = objCbc.Caption
                        End If
                        If strControllAccountName = pstrAccountName Then
                            objCbc.Execute()
                            blnRet = True
                            Exit For
                        End If
                        objCbc = Nothing
                    Next
                End If
            End If
        Catch ex As Exception

        Finally
            ' These lines only clear the local references to the Outlook objects.
            If Not objCbc Is Nothing Then
                objCbc = Nothing
            End If
            If Not objCpo Is Nothing Then
                objCpo = Nothing
            End If
            If Not objCbs Is Nothing Then
                objCbs = Nothing
            End If
            If Not objInspector Is Nothing Then
                objInspector = Nothing
            End If
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' Builds a mail Date header value such as "Mon, 05 Jan 2009 14:03:07 +0900". The en-us culture
    ''' keeps the day and month names in English whatever the machine locale. The offset is taken
    ''' from the current moment, not from datValue.
    ''' </summary>
    Private Function GetMailHeadDateStringFromDateValue(ByVal datValue As Date) As String
        Dim spnNowGap As System.TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Now)
        Dim lngMinute As Long = spnNowGap.TotalMinutes
        Dim strNowGap As String
        strNowGap = IIf(Math.Sign(lngMinute) >= 0, " +", " -")
        ' For example, 540 minutes gives " +0900" and -330 gives " -0530". Zero counts as
        ' non-negative and gives " +0000".
        strNowGap &= (Math.Abs(lngMinute) \ 60).ToString("00")
        strNowGap &= (Math.Abs(lngMinute) Mod 60).ToString("00")
        Dim us As New System.Globalization.CultureInfo("en-us")
        Return datValue.ToString("ddd, dd MMM yyyy HH:mm:ss", us) & strNowGap
    End Function

    ''' <summary>
    ''' Returns a header value either unchanged or as a MIME encoded word.
    ''' </summary>
    Private Function GetBase64Encode(ByVal strString As String, ByVal enmEncodeing As System.Text.Encoding) As String
        If strString = "" Then _
            Return ""
        ' If the character count equals the UTF-8 byte count, every character is a single byte,
        ' i.e. plain ASCII, so the text needs no encoding.
        If strString.Length = System.Text.Encoding.UTF8.GetByteCount(strString) Then _
            Return strString
        Dim strSub As String = System.Convert.ToBase64String( _
                enmEncodeing.GetBytes(strString))
        ' Produces "=?charset?B?base64?=", with the charset label taken from the chosen encoding's
        ' BodyName.
        Return String.Format("=?{0}?B?{1}?=", enmEncodeing.BodyName, strSub)
    End Function

    ''' <summary>
    ''' Logs into a POP3 server so that a later SMTP send is allowed. Any failed step raises an
    ''' exception, and the connection is always closed afterwards.
    ''' </summary>
    Friend Sub PopBeforeSmtp(ByVal strPop3Address As String, _
            ByVal intPop3Port As Integer, _
            ByVal strPopUser As String, _
            ByVal strPopPass As String, _
            ByVal blnSsl As Boolean)
        Dim stm As System.Net.Sockets.NetworkStream = Nothing
        Dim sslStream As SslStream = Nothing
        Dim pop As TcpClient = Nothing
        Dim res As String
        Dim Key As String = ""
        Try
            pop = New TcpClient()
            pop.Connect(strPop3Address, intPop3Port)
            If blnSsl Then
                mblnSslErr = False
                ' The callback is bound to this instance so it can set mblnSslErr.
                Dim cb As New RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
                ' The True argument keeps the TCP stream open when the SslStream is disposed;
                ' pop.Close in the Finally block closes the socket.
                sslStream = New SslStream( _
                        pop.GetStream, _
                        True, _
                        cb)
                sslStream.AuthenticateAsClient(strPop3Address)
                If mblnSslErr Then Throw New Exception("認証エラー（証明書エラー）")
            Else
                stm = pop.GetStream()
            End If
            If blnSsl Then
                ' An empty request sends nothing and only reads the server greeting.
                res = SslWriteAndRead(sslStream, "")
            Else
                res = WriteAndRead(stm, "")
            End If
            ' Every reply must start with "+OK". Checking IndexOf for zero rejects both "-ERR" and
            ' "+OK" appearing later in the text.
            If res.IndexOf("+OK") <> 0 Then _
                Throw New Exception("POPサーバー接続エラー")

            ' The APOP timestamp is the text between the first "<" and the first ">" in the
            ' greeting. For example, "+OK ready <1896.697@host>" gives Key "1896.697@host".
            If Not res.IndexOf("<") = -1 And Not res.IndexOf(">") = -1 Then
                Key = res.Substring(res.IndexOf("<") + 1, res.IndexOf(">") - res.IndexOf("<") - 1)
            End If

            If Key <> "" Then
                ' The APOP digest is the MD5 of "<timestamp>" followed by the password, written as
                ' 32 lowercase hex characters without dashes.
                Dim byteKey As Byte() = System.Text.Encoding.ASCII.GetBytes("<" & Key & ">" & strPopPass)
                Dim hasher As System.Security.Cryptography.MD5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
                Dim hash As String = System.BitConverter.ToString(hasher.ComputeHash(byteKey)).Replace("-", "").ToLower()
                'その認証キーとＩＤを使ってタイムスタンプ認証をする
                If blnSsl Then
                    res = SslWriteAndRead(sslStream, "APOP " & strPopUser & " " & hash & vbNewLine)
                Else
                    res = WriteAndRead(stm, "APOP " & strPopUser & " " & hash & vbNewLine)
                End If

                If res.IndexOf("+OK") <> 0 Then _
                        Throw New Exception("POPサーバーAPOPキーまたはユーザIDまたはパスワードエラー")
            Else
                ' When the greeting has no timestamp, the login falls back to the plain USER and
                ' PASS commands.
                If blnSsl Then
                    res = SslWriteAndRead(sslStream, "USER " & _
                            strPopUser & vbNewLine)
                Else
                    res = WriteAndRead(stm, "USER " & strPopUser & vbNewLine)
                End If

                If res.IndexOf("+OK") <> 0 Then _
                        Throw New Exception("POPサーバーユーザIDエラー")

                If blnSsl Then
                    res = SslWriteAndRead(sslStream, "PASS " & strPopPass & vbNewLine)
                Else
                    res = WriteAndRead(stm, "PASS " & strPopPass & vbNewLine)
                End If

                If res.IndexOf("+OK") <> 0 Then _
                        Throw New Exception("POPサーバーパスワードエラー")
            End If

            ' STAT confirms the login gave access to the mailbox. The reply to QUIT is not
            ' checked.
            If blnSsl Then
                res = SslWriteAndRead(sslStream, "STAT" & vbNewLine)
            Else
                res = WriteAndRead(stm, "STAT" & vbNewLine)
            End If

            If res.IndexOf("+OK") <> 0 Then _
                    Throw New Exception("STATエラー")

            If blnSsl Then
                res = SslWriteAndRead(sslStream, "QUIT" & vbNewLine)
            Else
                res = WriteAndRead(stm, "QUIT" & vbNewLine)
            End If
        Catch ex As Exception
            ' The exception is rethrown so the caller sees the failure; Finally still releases the
            ' streams and the socket.
            Throw ex
        Finally
            ' On an SSL session stm stays Nothing, so only sslStream and the TCP client are
            ' closed.
            If Not stm Is Nothing Then
                stm.Close()
                stm.Dispose()
            End If
            If Not sslStream Is Nothing Then
                sslStream.Close()
                sslStream.Dispose()
            End If
            If Not pop Is Nothing Then
                pop.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends an ASCII request, then polls up to 300 times at 10 ms intervals (about 3 seconds) for
    ''' reply data. If none arrives it throws "timeout.". Otherwise it keeps reading while the
    ''' socket reports buffered data.
    ''' </summary>
    Private Function WriteAndRead(ByVal stm As System.Net.Sockets.NetworkStream, ByVal req As String) As String
        Dim res As String
        Dim resByte() As Byte
        If req <> "" Then
            Dim reqByte() As Byte = System.Text.Encoding.ASCII.GetBytes(req)
            stm.Write(reqByte, 0, reqByte.Length)
        End If
        For i As Integer = 1 To 300
            If stm.DataAvailable() = True Then Exit For
            System.Threading.Thread.Sleep(10)
        Next
        If stm.DataAvailable() = False Then _
                Throw New Exception("timeout.")
        res = ""
        ReDim resByte(1023)
        While stm.DataAvailable()
            Dim rsize As Integer = stm.Read(resByte, 0, resByte.Length)
            If rsize > 0 Then
                ' Trimming the array to the bytes read lets GetString decode only what arrived.
                ' The trimmed array also serves as the buffer for any following read.
                ReDim Preserve resByte(rsize - 1)
                res = res & System.Text.Encoding.ASCII.GetString(resByte)
            Else
                Throw New Exception("Read Error.")
            End If
        End While
        Return res
    End Function

    ''' <summary>
    ''' The SSL version writes and flushes the request, then makes one blocking Read of up to 1024
    ''' bytes. It has no polling timeout, and a zero-byte read, meaning the stream has ended, throws
    ''' "Read Error.".
    ''' </summary>
    Private Function SslWriteAndRead(ByVal stm As System.Net.Security.SslStream, ByVal req As String) As String
        Dim res As String
        Dim resByte() As Byte
        If req <> "" Then
            Dim reqByte() As Byte = System.Text.Encoding.ASCII.GetBytes(req)
            stm.Write(reqByte, 0, reqByte.Length)
            stm.Flush()
        End If
        res = ""
        ReDim resByte(1023)
        Dim rsize As Integer = stm.Read(resByte, 0, resByte.Length)
        If rsize > 0 Then
            ReDim Preserve resByte(rsize - 1)
            res = System.Text.Encoding.ASCII.GetString(resByte)
        Else
            Throw New Exception("Read Error.")
        End If

        Return res
    End Function

    <ComVisible(False)> _
    Public Structure t_MailSoft
        Public strName As String
        Public strID As String
    End Structure

    ''' <summary>
    ''' Three address and display-name pairs, one each for the From, Sender and Reply-To identities.
    ''' </summary>
    <ComVisible(False)> _
    Public Structure t_MailSender
        Public strFromAddress As String
        Public strFromName As String
        Public strSenderAddress As String
        Public strSenderName As String
        Public strReplyToAddress As String
        Public strReplyToName As String
    End Structure

    ''' <summary>
    ''' One sending account's settings. The POP3 fields correspond to the parameters of
    ''' PopBeforeSmtp, and enmCredentialsType records which login scheme applies.
    ''' </summary>
    <ComVisible(False)> _
    Public Structure t_MailAccount
        Public strSendAccountSetName As String
        Public enmCredentialsType As e_CredentialsType

        Public strSmtpAddress As String
        Public intSmtpPort As Integer
        Public strSmtpUserId As String
        Public strSmtpPass As String
        Public blnSmtpAuthTls As Boolean

        Public strPop3Address As String
        Public intPop3Port As Integer
        Public strPop3UserId As String
        Public strPop3Pass As String
        Public blnPop3Ssl As Boolean

        Public intBccCount As Integer
        Public blnBccChangeUndisclosedEnabled As Boolean
        Public strBccChangeUndisclosedName As String
        Public strBccChangeUndisclosedAddress As String

        Public intHukaMax As Integer
        Public intHukaStopSec As Integer
    End Structure

    ''' <summary>
    ''' Options shared by every message in a send, including encoding, HTML mode, priority,
    ''' notification requests, expiry and start time, and extra header text.
    ''' </summary>
    <ComVisible(False)> _
    Public Structure t_MailMessage_Public
        Public strMailEncode As String
        Public strMailLanguage As String
        Public lngAttachCount As Long
        Public blnHtml As Boolean
        Public blnPlaneBodyWithHtml As Boolean
        Public strPlaneBodyWithHtml As String
        Public enmPriority As MailPriority
        Public blnDispositionNotification As Boolean
        Public blnDeliveryNotification As Boolean
        Public blnDeliveryNotification_Success As Boolean
        Public blnDeliveryNotification_Failure As Boolean
        Public blnDeliveryNotification_Delay As Boolean
        Public blnExpiryDate As Boolean
        Public datExpiryDate As Date
        Public UserHeaders As String
        Public blnStartTime As Boolean
        Public datStartTime As Date
    End Structure

    ''' <summary>
    ''' One attachment entry; strHiddenId goes with blnHidden.
    ''' </summary>
    <ComVisible(False)> _
    Public Structure t_MailMessage_Attach
        Public strPath As String
        Public blnDynamicCreate As Boolean
        Public blnHidden As Boolean
        Public strHiddenId As String
    End Structure

    ''' <summary>
    ''' A single recipient's message. intDatNoInOpenFile ties it to a record number in the open
    ''' file, and typAttach lists its attachments.
    ''' </summary>
    <ComVisible(False)> _
    Public Structure t_MailMessage
        Public intDatNoInOpenFile As Integer
        Public strToAddress As String
        Public strToName As String
        Public strSubject As String
        Public typAttach As t_MailMessage_Attach()
        Public strBody As String
    End Structure
End Class
