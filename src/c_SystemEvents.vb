Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' Folds SessionEnding and PowerModeChanged into one ChangeStatus event. The static SystemEvents
''' handlers are attached in the constructor and removed only by Dispose.
''' </summary>
<ComVisible(False)> _
Public Class c_SystemEvents : Implements IDisposable
    ''' <summary>
    ''' ByRef flag lets a handler ask to cancel; only the session-ending path copies it back to the
    ''' OS event.
    ''' </summary>
    Public Event ChangeStatus(ByVal enmChangeStatus As e_PowerStatusChange, ByRef blnCancelByLogoffOrShutdown As Boolean)
    <ComVisible(False)> _
    Public Enum e_PowerStatusChange : Suspend : SuspendResume : LogOff : ShutDown : End Enum

    Private mblnDisposedValue As Boolean = False

    Friend Sub New()
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SystemEvents_SessionEnding
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
    End Sub

    Private Sub SystemEvents_PowerModeChanged(ByVal sender As System.Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        ' Local flag: whatever a handler sets is discarded, and modes other than Resume and
        ' Suspend raise nothing.
        Dim blnCancel As Boolean = False
        Select Case e.Mode
            Case Microsoft.Win32.PowerModes.Resume
                RaiseEvent ChangeStatus(e_PowerStatusChange.SuspendResume, blnCancel)
            Case Microsoft.Win32.PowerModes.Suspend
                RaiseEvent ChangeStatus(e_PowerStatusChange.Suspend, blnCancel)
        End Select
    End Sub

    Private Sub SystemEvents_SessionEnding(ByVal sender As System.Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        ' Starts from the incoming Cancel value, so a handler that leaves the flag alone changes
        ' nothing; other reasons raise nothing but still write back the same value.
        Dim blnCancel As Boolean = e.Cancel
        Select Case e.Reason
            Case Microsoft.Win32.SessionEndReasons.Logoff
                RaiseEvent ChangeStatus(e_PowerStatusChange.LogOff, blnCancel)
            Case Microsoft.Win32.SessionEndReasons.SystemShutdown
                RaiseEvent ChangeStatus(e_PowerStatusChange.ShutDown, blnCancel)
        End Select
        e.Cancel = blnCancel
    End Sub

    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mblnDisposedValue Then
            ' Set before the handlers are removed, so a second Dispose does nothing.
            Me.mblnDisposedValue = True
            If disposing Then
                RemoveHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SystemEvents_SessionEnding
                RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' Using blocks reach this through IDisposable_Dispose.
    ''' </summary>
    Friend Sub Dispose()
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Me.Dispose()
    End Sub
End Class
