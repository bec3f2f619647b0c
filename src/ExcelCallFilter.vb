Imports System.Runtime.InteropServices

''' <summary>
''' The OLE message filter that Ribbon1.Run installs around a command. While Excel answers "retry
''' later" (a cell is being edited), a rejected call is retried for a few seconds; then it is cancelled
''' and fails with RPC_E_CALL_REJECTED, which IsExcelBusy knows, so Run shows the busy message.
''' </summary>
Friend NotInheritable Class ExcelCallFilter
    Implements IOleMessageFilter, IDisposable

    Private Const SERVERCALL_ISHANDLED As Integer = 0
    Private Const SERVERCALL_RETRYLATER As Integer = 2
    Private Const PENDINGMSG_WAITDEFPROCESS As Integer = 2
    Private Const RetryDelayMs As Integer = 250
    Private Const RetryWindowMs As Integer = 5000

    Private _previous As IOleMessageFilter

    <DllImport("ole32.dll")>
    Private Shared Function CoRegisterMessageFilter(newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Integer
    End Function

    ''' <summary>Registers a new filter; disposing it puts back the one it replaced.</summary>
    Friend Shared Function Install() As IDisposable
        Dim filter As New ExcelCallFilter()
        Try
            CoRegisterMessageFilter(filter, filter._previous)
        Catch ex As DllNotFoundException
            ' ole32 exists only on Windows. Elsewhere (Mono on Linux) nothing is registered and the
            ' command runs unfiltered.
        End Try
        Return filter
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            CoRegisterMessageFilter(_previous, Nothing)
        Catch ex As DllNotFoundException
        End Try
    End Sub

    Public Function HandleInComingCall(dwCallType As Integer, hTaskCaller As IntPtr, dwTickCount As Integer, lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
        Return SERVERCALL_ISHANDLED
    End Function

    ''' <summary>Milliseconds to wait before the retry, or -1 to cancel the call.</summary>
    Public Function RetryRejectedCall(hTaskCallee As IntPtr, dwTickCount As Integer, dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
        If dwRejectType = SERVERCALL_RETRYLATER AndAlso dwTickCount < RetryWindowMs Then Return RetryDelayMs
        Return -1
    End Function

    Public Function MessagePending(hTaskCallee As IntPtr, dwTickCount As Integer, dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
        Return PENDINGMSG_WAITDEFPROCESS
    End Function
End Class
