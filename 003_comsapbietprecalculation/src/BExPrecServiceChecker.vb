' Shuts down the precalculation components running on the machine. CheckAndStopServices asks the
' multi-instance Windows service to stop if it is running, without waiting for it to finish. It
' then kills every process named for the console dispatcher, the worker and the console wrapper,
' in that order.
Imports System.ServiceProcess

Public Class BExPrecServiceChecker

    Private Shared pWindowsServiceMulti As String = "SAP BW Precalculation Service Multi Instance"
    Private Shared pWindowsService As String = "SAP BW Precalculation Service"
    Private Shared pConsoleServiceMulti As String = "BExPrecConsoleDispatcher"
    Private Shared pConsoleService As String = "BExPrecConsoleWrapper"
    Private Shared pWorker As String = "BExPrecalcWorker"

    Public Shared Sub CheckAndStopServices()
        Using lSvc As New ServiceController(pWindowsServiceMulti)
            Try
                If lSvc.Status = ServiceControllerStatus.Running Then
                    lSvc.Stop()
                End If
            Catch ex As InvalidOperationException
                'the service is not installed
            End Try
        End Using
        KillProcess(pConsoleServiceMulti)
        KillProcess(pWorker)
        KillProcess(pConsoleService)
    End Sub

    ''' <summary>
    ''' Returns True only for the Stopped state; any other state leaves the Function's default of
    ''' False.
    ''' </summary>
    Private Shared Function CheckServiceStopped(ByVal iServiceName As String) As Boolean
        If New ServiceController(iServiceName).Status = ServiceControllerStatus.Stopped Then
            Return True
        End If
    End Function

    Private Shared Sub KillProcess(ByVal iProcessName As String)
        For Each lProc As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(iProcessName)
            Try
                ' The calling process is skipped, so this code can run inside a process that
                ' carries one of these names.
                If lProc.Id <> System.Diagnostics.Process.GetCurrentProcess.Id Then lProc.Kill()
            Catch ex As Exception
                'maybe process is not running anymore
            End Try
        Next
    End Sub

End Class
