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

    Public ReadOnly Root As String = TempFolder()
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly moProcess As Process

    Public Sub New(ByVal vsUser As String, ByVal vsPassword As String)
        moProcess = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u {2} -P {3}", Port, Root, vsUser, vsPassword)) With {.UseShellExecute = False, .RedirectStandardError = True})
        moProcess.BeginErrorReadLine()
        WaitForPort(Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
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
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Public Sub WaitForPort(ByVal viPort As Integer)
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
        Return Path.GetDirectoryName(GetType(Helpers).Assembly.Location)
    End Function

End Module
