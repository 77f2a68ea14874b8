Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

Public Class PlainJobsTests

    ''' <summary>
    ''' Besides the known text, empty input and "x1" must both decode to an empty string.
    ''' </summary>
    <Fact>
    Public Sub Cipher_Hukugou_DecodesHandWrittenText()
        ' H=72, i=105, !=33
        Assert.Equal("Hi!", Cipher_Hukugou("2723105233"))
        Assert.Equal("", Cipher_Hukugou(""))
        Assert.Equal("", Cipher_Hukugou("x1"))
    End Sub

    <Fact>
    Public Sub Cipher_Hukugou_LowerCaseLetterMakesCodeNegative()
        ' Shift-JIS 0x82A0 = -32096
        Dim culSaved As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
        Try
            Assert.Equal("あ", Cipher_Hukugou("6a32096"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
    End Sub

    <Fact>
    Public Sub Check2byteContainsInString_FindsDoubleByteCharacters()
        ' Half-width katakana take one byte each in code page 932, so only the kanji in "abc漢字" (5
        ' characters, 7 bytes) trip the check.
        Assert.False(Check2byteContainsInString("ｱｲｳ"))
        Assert.True(Check2byteContainsInString("abc漢字"))
    End Sub

    <Fact>
    Public Sub GetBase64Encode_EncodesHalfWidthKatakana()
        ' Non-public instance method reached by reflection: ASCII comes back unchanged, other text
        ' as a MIME B-encoded word.
        Dim objMethod As MethodInfo = GetType(c_SendMail).GetMethod("GetBase64Encode", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal("abc", objMethod.Invoke(New c_SendMail, New Object() {"abc", Text.Encoding.UTF8}))
        ' ｱｲｳ = EF BD B1 EF BD B2 EF BD B3 in UTF-8
        Assert.Equal("=?utf-8?B?772x772y772z?=", objMethod.Invoke(New c_SendMail, New Object() {"ｱｲｳ", Text.Encoding.UTF8}))
    End Sub

    ''' <summary>
    ''' Assigning an instance hooks mobjEvents_ChangeStatus, which records each status and writes
    ''' mblnCancel back through the ByRef flag.
    ''' </summary>
    Private WithEvents mobjEvents As c_SystemEvents
    Private mlstStatus As New List(Of c_SystemEvents.e_PowerStatusChange)
    Private mblnCancel As Boolean

    Private Sub mobjEvents_ChangeStatus(ByVal enmChangeStatus As c_SystemEvents.e_PowerStatusChange, ByRef blnCancelByLogoffOrShutdown As Boolean) Handles mobjEvents.ChangeStatus
        mlstStatus.Add(enmChangeStatus)
        blnCancelByLogoffOrShutdown = mblnCancel
    End Sub

    Private Sub Raise(ByVal strHandler As String, ByVal e As EventArgs)
        ' Calls the private handler directly with a Nothing sender, so no real power or session
        ' change is needed.
        GetType(c_SystemEvents).GetMethod(strHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mobjEvents, New Object() {Nothing, e})
    End Sub

    <Fact>
    Public Sub c_SystemEvents_RaisesChangeStatus()
        ' Using disposes the instance, which removes its static SystemEvents handlers.
        Using objEvents As New c_SystemEvents
            mobjEvents = objEvents
            Raise("SystemEvents_PowerModeChanged", New PowerModeChangedEventArgs(PowerModes.Suspend))
            Raise("SystemEvents_PowerModeChanged", New PowerModeChangedEventArgs(PowerModes.Resume))
            Dim evtLogOff As New SessionEndingEventArgs(SessionEndReasons.Logoff)
            Raise("SystemEvents_SessionEnding", evtLogOff)
            ' Set only before the shutdown event, so LogOff keeps Cancel False and ShutDown gets
            ' True, as the last two assertions check.
            mblnCancel = True
            Dim evtShutDown As New SessionEndingEventArgs(SessionEndReasons.SystemShutdown)
            Raise("SystemEvents_SessionEnding", evtShutDown)

            Assert.Equal(New c_SystemEvents.e_PowerStatusChange() {c_SystemEvents.e_PowerStatusChange.Suspend, c_SystemEvents.e_PowerStatusChange.SuspendResume,
                          c_SystemEvents.e_PowerStatusChange.LogOff, c_SystemEvents.e_PowerStatusChange.ShutDown}, mlstStatus.ToArray())
            Assert.False(evtLogOff.Cancel)
            Assert.True(evtShutDown.Cancel)
        End Using
    End Sub

End Class
