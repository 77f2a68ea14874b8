''' <summary>
''' Runs a single POP-before-SMTP sign-in from the command line and turns the outcome into an exit
''' code: 2 for a wrong argument count, 1 for a user ID with double-byte characters or any failure
''' while signing in, and 0 on success. A c_SystemEvents instance is hooked for the duration of the
''' run so that power and session changes are printed. The Finally block disposes it on every return
''' path after it is created.
''' </summary>
Module m_Example

    Private WithEvents mobjSystemEvents As c_SystemEvents

    ''--------------------------------------------------------------------------------
    ''　　引数：POP3サーバー ポート ユーザID 暗号化したパスワード SSL(True/False)
    ''--------------------------------------------------------------------------------
    Function Main(ByVal strArgs As String()) As Integer
        If strArgs.Length <> 5 Then
            Console.WriteLine("usage: SolneRa.Example.exe host port userid cipheredpassword ssl")
            Return 2
        End If
        mobjSystemEvents = New c_SystemEvents
        Try
            If Check2byteContainsInString(strArgs(2)) Then
                Console.WriteLine("ユーザIDに全角文字が含まれています。")
                Return 1
            End If
            Dim objSendMail As New c_SendMail
            Try
                ' Port and SSL conversion and password decoding all run inside this Try, so a
                ' non-numeric port or non-Boolean SSL text also prints its message and returns 1.
                objSendMail.PopBeforeSmtp(strArgs(0), CInt(strArgs(1)), strArgs(2), Cipher_Hukugou(strArgs(3)), CBool(strArgs(4)))
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return 1
            End Try
            Console.WriteLine("POP before SMTP 認証に成功しました。")
            Return 0
        Finally
            mobjSystemEvents.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Only logs; the cancel flag is left as received, so a logoff or shutdown is never held back.
    ''' </summary>
    Private Sub mobjSystemEvents_ChangeStatus(ByVal enmChangeStatus As c_SystemEvents.e_PowerStatusChange, ByRef blnCancelByLogoffOrShutdown As Boolean) Handles mobjSystemEvents.ChangeStatus
        Console.WriteLine("ChangeStatus: " & enmChangeStatus.ToString())
    End Sub

End Module
