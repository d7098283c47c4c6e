Imports Microsoft.Win32

''' <summary>
''' Each test writes the service's settings under HKEY_LOCAL_MACHINE\SOFTWARE\CymeVio and calls
''' Worker.myTimerCallback once, directly. It then checks the FTP server's folders, the source
''' folder, the log and any mail received. Worker.msRegName, Worker.myTimer and moMail are
''' module-wide and outlive a test, so a test that changes one of them puts it back.
''' </summary>
Public Class CymeVioTests

    ''' <summary>
    ''' Lets a test call the protected OnStart as the service host does.
    ''' </summary>
    Private Class StartableService
        Inherits CymeVio.CymeVio
        ''' <summary>
        ''' Passes an empty argument array. The test then checks only what OnStart leaves in Worker
        ''' and in the log.
        ''' </summary>
        Public Sub Start()
            OnStart(New String() {})
        End Sub
    End Class

    Private ReadOnly moService As New StartableService

    ''' <summary>
    ''' Starts from an empty CymeVio key so that values from an earlier test can't reach
    ''' LoadSettings, and returns the new source folder. Each "folder:password" entry becomes one
    ''' Delivery subkey. It points at the local FTP server in passive mode with user "cyme", and its
    ''' folder is created under the server root so the upload has somewhere to land.
    ''' </summary>
    Private Function SetUp(ByVal voFtp As FtpServer, ByVal ParamArray vaDestinations() As String) As String
        Dim sSource As String = TempFolder()
        ' The False argument makes a missing key no error, so the first run on a clean machine
        ' passes too.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CymeVio", False)
        Dim oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CymeVio")
        oKey.SetValue("SourceFolder", sSource)
        oKey.SetValue("DebugMode", "Y")
        For Each sDestination As String In vaDestinations
            ' Each destination is "folder:password".
            Dim aParts() As String = sDestination.Split(":"c)
            ' The subkey name drops a leading slash, but RemoteFolder keeps the text as given, so
            ' "in" and "/archive" both reach Deliver's DirectoryAdjust.
            Dim oDelivery As RegistryKey = oKey.CreateSubKey("Delivery\" & aParts(0).TrimStart("/"c))
            oDelivery.SetValue("DeliveryMethod", "FTP")
            oDelivery.SetValue("Hostname", "127.0.0.1:" & voFtp.Port)
            oDelivery.SetValue("Passive", "Y")
            oDelivery.SetValue("RemoteFolder", aParts(0))
            oDelivery.SetValue("UserName", "cyme")
            oDelivery.SetValue("Password", aParts(1))
            Directory.CreateDirectory(Path.Combine(voFtp.Root, aParts(0).TrimStart("/"c)))
        Next
        ' LoadSettings reads "SOFTWARE\" & msRegName, so it must name the key written above even
        ' after the OnStart test has changed it.
        CymeVio.Worker.msRegName = "CymeVio"
        Return sSource
    End Function

    <Fact>
    Public Sub TimerRunDeliversEveryFileToBothDestinationsAndEmptiesSourceFolder()
        Using oFtp As New FtpServer("cyme", "secret")
            ' Both destinations carry the server's password, so every file reaches both. Worker
            ' only deletes a file that reached each destination.
            Dim sSource As String = SetUp(oFtp, "in:secret", "/archive:secret")
            ' A '#' or a %-escape in the name stays part of the name on the server.
            Dim aFiles() As String = {"a.txt", "inv#1.txt", "inv#2.txt", "a%20b.txt"}
            For Each sFile As String In aFiles
                File.WriteAllText(Path.Combine(sSource, sFile), "content of " & sFile)
            Next

            ' myTimer is Nothing here, so the callback's Finally step arms no timer and the test
            ' sees exactly one run.
            CymeVio.Worker.myTimerCallback(Nothing)

            For Each sFolder As String In {"in", "archive"}
                ' The names are sorted on both sides so the server's listing order doesn't matter.
                ' A name must arrive literally: "a%20b.txt" stays that and does not become "a
                ' b.txt".
                Assert.Equal(aFiles.OrderBy(Function(f) f), Directory.GetFiles(Path.Combine(oFtp.Root, sFolder)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
                For Each sFile As String In aFiles
                    Assert.Equal("content of " & sFile, File.ReadAllText(Path.Combine(oFtp.Root, sFolder, sFile)))
                Next
            Next
            Assert.Empty(Directory.GetFiles(sSource))
        End Using
    End Sub

    <Fact>
    Public Sub FailedDestinationKeepsTheFileAndLogsAndMailsTheError()
        Using oFtp As New FtpServer("cyme", "secret"), oReceiver As New SmtpReceiver
            ' "out:wrong" gives the second destination a password the server rejects. Only that
            ' delivery fails; "in" still gets the file.
            Dim sSource As String = SetUp(oFtp, "in:secret", "out:wrong")
            Dim oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\CymeVio", True)
            ' These fill moMail in LoadSettings. Port goes through Val there, so it is stored as
            ' text.
            For Each aValue As String() In {({"SendMail", "Y"}), ({"Sender", "cymevio@library.test"}), ({"Recipient", "admin@library.test"}),
                                            ({"Subject", "CymeVio error"}), ({"Host", "127.0.0.1"}), ({"Port", CStr(oReceiver.Port)})}
                oKey.SetValue(aValue(0), aValue(1))
            Next
            File.WriteAllText(Path.Combine(sSource, "c.txt"), "kept")

            CymeVio.Worker.myTimerCallback(Nothing)

            ' One failed destination sets bDelivered to False, so c.txt stays in the source folder
            ' even though "in" received a copy.
            Assert.True(File.Exists(Path.Combine(sSource, "c.txt")))
            Assert.True(File.Exists(Path.Combine(oFtp.Root, "in", "c.txt")))
            ' SetLogPath puts the log beside the Worker assembly, named msRegName & ".log".
            Dim sLog As String = File.ReadAllText(Path.Combine(OutputFolder(), "CymeVio.log"))
            Dim sError As String = "Delivery of " & Path.Combine(sSource, "c.txt") & " to 127.0.0.1:" & oFtp.Port & "/out failed"
            Assert.Contains(sError, sLog)
            ' Deliver logs the failure with its error flag set, and with SendMail "Y" the same
            ' text is expected to arrive as mail.
            Dim sMail As String = oReceiver.WaitFor(1)
            Assert.Contains("Subject: CymeVio error", sMail)
            Assert.Contains(sError, sMail)
        End Using
    End Sub

    <Fact>
    Public Sub OnStartPicksTheTestKeyAndArmsTheTimer()
        ' moMail may still hold the failure test's settings. Turning SendMail off keeps OnStart's
        ' log lines from being mailed.
        CymeVio.modServiceGlobals.moMail.SendMail = False
        moService.ServiceName = "CymeVio Test"
        ' OnStart is expected to take msRegName from ServiceName. So the log here is "CymeVio
        ' Test.log", not CymeVio.log.
        moService.Start()
        Try
            Assert.Equal("CymeVio Test", CymeVio.Worker.msRegName)
            Assert.NotNull(CymeVio.Worker.myTimer)
            Assert.Contains("Starting service... Version: ", File.ReadAllText(Path.Combine(OutputFolder(), "CymeVio Test.log")))
        Finally
            ' Disposing the timer keeps its callback from firing during later tests. msRegName
            ' goes back to the value SetUp expects.
            CymeVio.Worker.myTimer.Dispose()
            CymeVio.Worker.myTimer = Nothing
            CymeVio.Worker.msRegName = "CymeVio"
        End Try
    End Sub

    <Fact>
    Public Sub LoggerMovesALogOverTenMillionBytesToBak()
        Dim sFolder As String = TempFolder()
        Dim sLog As String = Path.Combine(sFolder, "CymeVio.log")
        ' 10,000,001 bytes is one byte over the limit that moves a log to .bak.
        File.WriteAllText(sLog, New String("x"c, 10000001))
        File.WriteAllText(Path.Combine(sFolder, "CymeVio.bak"), "older backup")

        Dim oLog As New CymeVio.Logger With {.FilePath = sLog}
        oLog.Write("one more line", New LanviLix.Email, False, True)

        ' The log is gone and the .bak is longer than 10,000,001 bytes. So the new line was added
        ' before the move, and the old "older backup" text was replaced, not kept.
        Assert.False(File.Exists(sLog))
        Dim oBak As New FileInfo(Path.Combine(sFolder, "CymeVio.bak"))
        Assert.True(oBak.Length > 10000001)
    End Sub

End Class
