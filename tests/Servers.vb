Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Registry, globals and servers are shared by the whole run, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts Debian's pyftpdlib on 127.0.0.1 with one user whose home is Root.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own new temp folder as the FTP home, and a port that was free when it
    ''' was picked.
    ''' </summary>
    Public ReadOnly Root As String = TempFolder()
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly moProcess As Process

    Public Sub New(ByVal vsUser As String, ByVal vsPassword As String)
        ' pyftpdlib's -w allows writes, -d sets the home folder, and -u and -P set the one user.
        moProcess = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u {2} -P {3}", Port, Root, vsUser, vsPassword)) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Standard error is redirected and drained asynchronously, so the child never stalls on a
        ' full pipe.
        moProcess.BeginErrorReadLine()
        ' The constructor returns only once the server accepts connections, or throws after about
        ' ten seconds.
        WaitForPort(Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is called only while the process runs, because Kill on an exited process throws.
        If Not moProcess.HasExited Then moProcess.Kill()
    End Sub
End Class

Public Module Helpers

    Public Function TempFolder() As String
        Dim sPath As String = Path.Combine(Path.GetTempPath(), "tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    Public Function FreePort() As Integer
        ' Port 0 lets the operating system choose a free port. It is released at Stop, so another
        ' process could take it before the caller binds it.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Public Sub WaitForPort(ByVal viPort As Integer)
        ' Up to 100 tries 100 ms apart, about ten seconds. A refused connection raises
        ' SocketException and is retried; any other exception propagates.
        For i As Integer = 1 To 100
            Try
                Using oClient As New TcpClient("127.0.0.1", viPort)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("Nothing listens on port " & viPort)
    End Sub

    Public Function OutputFolder() As String
        ' This is the folder of the test assembly, where RestartService.exe and its log are
        ' expected.
        Return Path.GetDirectoryName(GetType(Helpers).Assembly.Location)
    End Function

End Module

''' <summary>
''' A small SMTP receiver on 127.0.0.1 that takes every message and keeps its envelope recipients
''' and its text as sent.
''' </summary>
Public Class SmtpReceiver
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Recipients As New List(Of List(Of String))
    Private ReadOnly moListener As TcpListener

    ''' <summary>
    ''' The port stays below 32768: RequestFlow keeps the SMTP port in a Short.
    ''' </summary>
    Public Sub New()
        Dim oRandom As New Random
        Do
            ' Random.Next excludes the upper bound, so ports fall in 20000 to 31999; a port
            ' already in use fails at Start and another is drawn.
            Port = oRandom.Next(20000, 32000)
            moListener = New TcpListener(IPAddress.Loopback, Port)
            Try
                moListener.Start()
                Exit Do
            Catch ex As SocketException
            End Try
        Loop
        ' A background thread does not keep the test process alive after the run ends.
        Dim oThread As New Thread(AddressOf Serve) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                ' Clients are served one at a time, and each connection collects its own recipient
                ' list.
                Using oClient As TcpClient = moListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream(),
                      oReader As New StreamReader(oStream), oWriter As New StreamWriter(oStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim aRecipients As New List(Of String)
                    oWriter.WriteLine("220 localhost")
                    Do
                        Dim sLine As String = oReader.ReadLine()
                        If sLine Is Nothing OrElse sLine.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                            oWriter.WriteLine("221 bye")
                            Exit Do
                        ElseIf sLine.StartsWith("RCPT", StringComparison.OrdinalIgnoreCase) Then
                            ' The text from the first "<" is taken and the angle brackets trimmed,
                            ' so "RCPT TO:<someone>" gives "someone".
                            aRecipients.Add(sLine.Substring(sLine.IndexOf("<"c)).Trim("<"c, ">"c))
                            oWriter.WriteLine("250 ok")
                        ElseIf sLine.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                            oWriter.WriteLine("354 go on")
                            Dim oText As New Text.StringBuilder
                            Do
                                sLine = oReader.ReadLine()
                                ' A lone "." ends the message; every other line is kept as sent,
                                ' including dot-stuffed ones.
                                If sLine = "." Then Exit Do
                                oText.AppendLine(sLine)
                            Loop
                            ' WaitFor takes the same lock, and Messages and Recipients grow
                            ' together, so entry n of each belongs to the same message.
                            SyncLock Messages
                                Messages.Add(oText.ToString())
                                Recipients.Add(aRecipients)
                            End SyncLock
                            oWriter.WriteLine("250 ok")
                        Else
                            ' Every other command, such as HELO or MAIL, simply gets 250.
                            oWriter.WriteLine("250 ok")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the given count of messages and returns the last one.
    ''' </summary>
    Public Function WaitFor(ByVal viCount As Integer) As String
        ' Polls for about ten seconds and returns Messages(viCount - 1), the viCount-th message,
        ' even if more have arrived since.
        For i As Integer = 1 To 100
            SyncLock Messages
                If Messages.Count >= viCount Then Return Messages(viCount - 1)
            End SyncLock
            Thread.Sleep(100)
        Next
        Throw New Exception("No message " & viCount & " arrived")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the blocked AcceptTcpClient throw, which ends the Serve
        ' thread.
        moListener.Stop()
    End Sub
End Class
