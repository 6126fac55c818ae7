' Asks Windows to keep the system from sleeping by calling kernel32's SetThreadExecutionState, and
' turns a failed call into a Win32Exception.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Module Standby
    Private Const ES_SYSTEM_REQUIRED = &H1
    Private Const ES_DISPLAY_REQUIRED = &H2
    Private Const ES_USER_PRESENT = &H4
    Private Const ES_AWAYMODE_REQUIRED = &H40
    ''' <summary>
    ''' Combined with ES_CONTINUOUS, the requested state stays in effect until the next call instead
    ''' of only resetting the idle timer once.
    ''' </summary>
    Private Const ES_CONTINUOUS = &H80000000

    Friend Declare Function SetThreadExecutionState Lib "kernel32.dll" Alias "SetThreadExecutionState" ( _
        ByVal esFlags As Integer) As Integer

    Public Sub SuppressStandby()
        Dim res As Integer

        ' keep the system from sleeping
        res = SetThreadExecutionState(ES_CONTINUOUS Or ES_SYSTEM_REQUIRED)
        ' A zero result means the call failed, but an exception is raised only when a nonzero last
        ' Win32 error code was recorded.
        If res = 0 Then
            Dim win32Error As Integer = Marshal.GetLastWin32Error()
            If win32Error <> 0 Then Throw New Win32Exception(win32Error)
        End If
    End Sub

End Module
