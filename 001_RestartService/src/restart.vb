' On form load, this waits ten seconds and then stops and starts again the one Windows service
' named by msServiceName, logging each step through moLog before closing the form.
' GetActiveServices must run first, because it fills slot 0 of myServiceController, which
' RestartService then reads.
Imports System.ServiceProcess
Imports System.Threading

Public Class restart
    Public myServiceController(1) As ServiceController
    Public msServiceName As String = "CymeVio"
    Private moLog As Logger = New Logger
    Private moMail As Email = New Email
  
    Private Sub restart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Blocks the UI thread for ten seconds before anything is logged or the service is
        ' touched.
        System.Threading.Thread.Sleep(10000)
        'Set Log file name and path to "RestartService.log" in same folder as RestartService
        moLog.FilePath = Application.StartupPath + "\RestartService.log"
        moLog.Write("RestartService Started...", moMail, False, True)

        GetActiveServices()
        RestartService(0)

        moLog.Write("RestartService Terminated...", moMail, False, True)
        Me.Close()
    End Sub

    Private Sub GetActiveServices()
        Try
            ' Errors are only logged; if slot 0 stays Nothing, RestartService fails on its first
            ' Status read and logs that instead.
            myServiceController(0) = New ServiceController(Me.msServiceName)
        Catch ex As Exception
            moLog.Write(ex.ToString, moMail, False, True)
        End Try
    End Sub

    Private Sub RestartService(ByVal liIndex As Integer)
        Try

            If myServiceController(liIndex).Status <> ServiceControllerStatus.Stopped Then
                moLog.Write("Stopping FTS...", moMail, False, True)
                ' A service that cannot stop is left running, and the Stopped check below then
                ' skips the start.
                If CBool(myServiceController(liIndex).CanStop) Then
                    myServiceController(liIndex).Stop()
                    myServiceController(liIndex).WaitForStatus(ServiceControllerStatus.Stopped)
                    moLog.Write("FTS Stopped successfully...", moMail, False, True)
                End If
            End If


            ' This runs both for a service that was already stopped and after a successful stop.
            If myServiceController(liIndex).Status = ServiceControllerStatus.Stopped Then
                moLog.Write("Starting FTS...", moMail, False, True)
                myServiceController(liIndex).Start()
                ' With no timeout given, this blocks until the service reports Running.
                myServiceController(liIndex).WaitForStatus(ServiceControllerStatus.Running)
                moLog.Write("FTS Started Successfully...", moMail, False, True)
            End If

        Catch ex As Exception
            moLog.Write(ex.ToString, moMail, False, True)
        End Try

    End Sub


End Class
