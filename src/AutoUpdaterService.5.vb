Imports System.Runtime.InteropServices

Partial Public Class AutoUpdaterService
    Implements IAutoUpdaterService

    ''' <summary>
    ''' Mirrors the Restart Manager native RM_PROCESS_INFO. Field order, types and the fixed
    ''' string lengths must match it for marshaling to work.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
        Public strAppName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public strServiceShortName As String
        Public ApplicationType As RM_APP_TYPE
        Public AppStatus As UInteger
        Public TSSessionId As UInteger
        <MarshalAs(UnmanagedType.Bool)>
        Public bRestartable As Boolean
    End Structure

    ''' <summary>
    ''' VB structures default to sequential layout, so the field order must match the native
    ''' RM_UNIQUE_PROCESS.
    ''' </summary>
    Private Structure RM_UNIQUE_PROCESS
        Public dwProcessId As Integer
        Public ProcessStartTime As ComTypes.FILETIME
    End Structure

    ''' <summary>
    ''' Signature of StopService, which the Windows service handles by shutting itself down.
    ''' </summary>
    Public Delegate Sub StopServiceEventHandler()

    Private Structure handleInfo
        Public pid As Integer
        Public name As String
        Public path As String
    End Structure

End Class
