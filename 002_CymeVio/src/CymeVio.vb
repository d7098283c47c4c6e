Imports System.Timers
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CymeVio
    Inherits System.ServiceProcess.ServiceBase


    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim loModuleAutoResetEvent = New AutoResetEvent(False)
        Try

            ' IndexOf > 0 skips a name that starts with "Test". Only a later occurrence changes
            ' Worker.msRegName.
            If ServiceName.IndexOf("Test") > 0 Then
                Worker.msRegName = "CymeVio Test"
            End If
            ' The file the Worker writes to, set before the first line goes into it.
            Worker.SetLogPath()
            ' Goes to the event log and, because vbEventViewer is True, to the file as well.
            moLog.Write("Starting service... Version: " & My.Application.Info.Version.ToString(), moMail, True, False)
            ' One-shot timer: the first callback fires after 10,000 ms and never repeats on its
            ' own. Keeping it in Worker.myTimer holds a reference so it is not collected.
            Worker.myTimer = New Threading.Timer(New TimerCallback(AddressOf Worker.myTimerCallback), loModuleAutoResetEvent, 10000, Timeout.Infinite)
        Catch ex As Exception
            moLog.Write(ex.ToString, moMail, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Only logs.
    ''' </summary>
    Protected Overrides Sub OnStop()
        moLog.Write("Stopping service...", moMail, True, False)
    End Sub

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim appLogName As String = "Application" 'Name of the Application Event Logger
        Dim appSource As String = "CymeVio" 'Name of the Source used with AppLogName
        'Make sure the Event Source is associated with the Event Logger
        If Not EventLog.SourceExists(appSource) Then
            EventLog.CreateEventSource(appSource, appLogName)
        End If
        moLog.EventLog = appLogName
        moLog.EventSource = appSource

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If

        MyBase.Dispose(disposing)

    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CymeVio}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        '
        'Timer1
        '
        Me.Timer1.Interval = 6000
        '
        'CymeVio
        '
        Me.ServiceName = "CymeVio"

    End Sub
End Class
