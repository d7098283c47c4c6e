''' <summary>
''' Runs RestartService.exe under xvfb-run with mono, waits up to 90 seconds for it to exit by
''' itself, then checks its log: the first line marks the start, a line records the
''' NotImplementedException from service control, and the last line marks termination. A second test
''' gives Logger a log over 1,000,000 bytes and expects it moved to RestartService.bak, which then
''' starts with that content, no longer with the older backup, and also holds the new line.
''' </summary>
Public Class RestartServiceTests

    <Fact>
    Public Sub RunsUnderXvfbLogsEachStepAndCloses()
        Dim sExe As String = Path.Combine(OutputFolder(), "RestartService.exe")
        Dim sLog As String = Path.Combine(OutputFolder(), "RestartService.log")
        File.Delete(sLog)

        Using oProcess As Process = Process.Start(New ProcessStartInfo("xvfb-run", "-a mono """ & sExe & """") With {.UseShellExecute = False})
            Assert.True(oProcess.WaitForExit(90000), "RestartService did not close by itself")
        End Using

        Dim aLines() As String = File.ReadAllLines(sLog)
        Assert.EndsWith("*RestartService Started...", aLines.First())
        ' No Service Control Manager here: ServiceController's exception is caught and logged.
        Assert.Contains(aLines, Function(l) l.Contains("NotImplementedException"))
        Assert.EndsWith("*RestartService Terminated...", aLines.Last())
    End Sub

    <Fact>
    Public Sub LoggerMovesALogOverOneMillionBytesToBak()
        Dim sFolder As String = TempFolder()
        Dim sLog As String = Path.Combine(sFolder, "RestartService.log")
        File.WriteAllText(sLog, New String("x"c, 1000001))
        File.WriteAllText(Path.Combine(sFolder, "RestartService.bak"), "older backup")

        Dim oLog As New RestartService.Logger With {.FilePath = sLog}
        oLog.Write("one more line", New RestartService.Email, False, True)

        Assert.False(File.Exists(sLog))
        Dim sBak As String = File.ReadAllText(Path.Combine(sFolder, "RestartService.bak"))
        Assert.StartsWith(New String("x"c, 1000001), sBak)
        Assert.Contains("one more line", sBak)
    End Sub

End Class
