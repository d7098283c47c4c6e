Imports System.IO
Imports System.Net
Imports System.Threading
Imports LanviLix

''' <summary>
''' The service's work. Each run of the one-shot timer reads the settings under
''' HKEY_LOCAL_MACHINE\SOFTWARE\msRegName, delivers every file of SourceFolder to each destination
''' listed under its Delivery subkey, and arms the timer again.
''' </summary>
Module Worker

    Public msRegName As String = "CymeVio"
    Public myTimer As Threading.Timer

    Public Sub myTimerCallback(ByVal state As Object)
        Try
            SetLogPath()
            Dim sSourceFolder As String = LoadSettings()
            moLog.Write("Delivering the files of " & sSourceFolder & " to " & maDelivery.Count & " destination(s)...", moMail, False, mbDebugMode)

            For Each sFile As String In Directory.GetFiles(sSourceFolder)
                ' A file stays in SourceFolder until it has reached every destination.
                Dim bDelivered As Boolean = maDelivery.Count > 0
                For Each moDelivery In maDelivery
                    If Not Deliver(sFile) Then bDelivered = False
                Next
                If bDelivered Then
                    File.Delete(sFile)
                    moLog.Write(Path.GetFileName(sFile) & " delivered and removed from " & sSourceFolder, moMail, False, mbDebugMode)
                End If
            Next
        Catch ex As Exception
            moLog.Write(ex.ToString, moMail, True, True)
        Finally
            If myTimer IsNot Nothing Then myTimer.Change(10000, Timeout.Infinite)
        End Try
    End Sub

    ''' <summary>
    ''' Points the log at msRegName.log beside the exe.
    ''' </summary>
    Public Sub SetLogPath()
        moLog.FilePath = Path.Combine(Path.GetDirectoryName(GetType(Worker).Assembly.Location), msRegName & ".log")
    End Sub

    ''' <summary>
    ''' Reads the settings into the globals and returns SourceFolder.
    ''' </summary>
    Private Function LoadSettings() As String
        Dim oReg As New Reg
        Dim sKey As String = "SOFTWARE\" & msRegName

        mbDebugMode = (ReadSetting(oReg, sKey, "DebugMode") = "Y")
        moMail.SendMail = (ReadSetting(oReg, sKey, "SendMail") = "Y")
        moMail.Sender = ReadSetting(oReg, sKey, "Sender")
        moMail.Recipient = ReadSetting(oReg, sKey, "Recipient")
        moMail.Subject = ReadSetting(oReg, sKey, "Subject")
        moMail.Host = ReadSetting(oReg, sKey, "Host")
        moMail.Port = CInt(Val(ReadSetting(oReg, sKey, "Port")))

        maDelivery.Clear()
        Dim aSubKeys() As String = Nothing
        If oReg.GetAllSubKeys(oReg.HKeyLocalMachine, sKey & "\Delivery", aSubKeys) Then
            For Each sSubKey As String In aSubKeys
                Dim sDeliveryKey As String = sKey & "\Delivery\" & sSubKey
                moDelivery = New Delivery
                moDelivery.DeliveryMethod = ReadSetting(oReg, sDeliveryKey, "DeliveryMethod")
                moDelivery.Hostname = ReadSetting(oReg, sDeliveryKey, "Hostname")
                moDelivery.Passive = (ReadSetting(oReg, sDeliveryKey, "Passive") = "Y")
                moDelivery.Password = ReadSetting(oReg, sDeliveryKey, "Password")
                moDelivery.RemoteFolder = ReadSetting(oReg, sDeliveryKey, "RemoteFolder")
                moDelivery.UserName = ReadSetting(oReg, sDeliveryKey, "UserName")
                maDelivery.Add(moDelivery)
            Next
        End If

        Return ReadSetting(oReg, sKey, "SourceFolder")
    End Function

    Private Function ReadSetting(ByVal voReg As Reg, ByVal vsKey As String, ByVal vsName As String) As String
        Dim oValue As Object = Nothing
        voReg.ReadValue(voReg.HKeyLocalMachine, vsKey, vsName, oValue)
        If oValue Is Nothing Then Return ""
        Return CStr(oValue)
    End Function

    ''' <summary>
    ''' Sends one file to the current moDelivery; a failure is logged as an error and gives False.
    ''' </summary>
    Private Function Deliver(ByVal vsFile As String) As Boolean
        Dim sDestination As String = moDelivery.Hostname & DirectoryAdjust(moDelivery.RemoteFolder)
        Try
            If moDelivery.DeliveryMethod <> "FTP" Then
                Throw New Exception("Unknown DeliveryMethod '" & moDelivery.DeliveryMethod & "'")
            End If
            ' Escaped, so that a '#' or '%' in the name reaches the server as part of the name.
            Dim sUri As String = "ftp://" & sDestination & "/" & Uri.EscapeDataString(Path.GetFileName(vsFile))
            Dim oRequest As FtpWebRequest = CType(WebRequest.Create(sUri), FtpWebRequest)
            oRequest.Method = WebRequestMethods.Ftp.UploadFile
            oRequest.UsePassive = moDelivery.Passive
            oRequest.Credentials = New NetworkCredential(moDelivery.UserName, moDelivery.Password)

            Dim bData() As Byte = File.ReadAllBytes(vsFile)
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(bData, 0, bData.Length)
            End Using
            Using oResponse As FtpWebResponse = CType(oRequest.GetResponse(), FtpWebResponse)
                moLog.Write("Sent " & sUri & ": " & oResponse.StatusDescription.Trim(), moMail, False, mbDebugMode)
            End Using
            Return True
        Catch ex As Exception
            moLog.Write("Delivery of " & vsFile & " to " & sDestination & " failed: " & ex.Message, moMail, True, True)
            Return False
        End Try
    End Function

End Module
