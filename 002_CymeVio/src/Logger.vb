' Writes service messages to a text file and, when asked, to the Windows event log, sending a copy
' by e-mail through the passed Email object whenever its SendMail flag is set. A message goes to
' the file when debug is on, when event viewer output is requested, or while a full event log has
' switched file fallback on. After each file write the log is moved to a .bak file once it passes
' about 10 MB. Every failure inside Write is caught and turned into an e-mail, so callers never
' see an exception.
Imports System.IO
Imports LanviLix


Class Logger

    ''' <summary>
    ''' Its Log and Source come from the EventLog and EventSource properties, which must be set
    ''' before any event viewer write.
    ''' </summary>
    Private moEventLog As New Diagnostics.EventLog
    Private msFilePath As String
    Private msEventLog As String
    Private msEventSource As String
    ''' <summary>
    ''' Set when the event log reports it is full (code 1502), so later calls write to the file even
    ''' without debug or event viewer flags.
    ''' </summary>
    Private mbStopEventLog As Boolean = False

#Region "Properties"
    Public Property FilePath() As String
        Get
            Return msFilePath
        End Get
        Set(ByVal Value As String)
            msFilePath = Value
        End Set
    End Property

    Public Property EventLog() As String
        Get
            Return msEventLog
        End Get
        Set(ByVal Value As String)
            msEventLog = Value
            moEventLog.Log = Value
        End Set
    End Property

    Public Property EventSource() As String
        Get
            Return msEventSource
        End Get
        Set(ByVal Value As String)
            msEventSource = Value
            moEventLog.Source = Value
        End Set
    End Property
#End Region

    Public Sub Write(ByVal vsMessage As String, ByRef voMail As Email, Optional ByVal vbEventViewer As Boolean = False, Optional ByVal vbDebug As Boolean = True)

        'Debug mode might cause the functions to use a lot of processing, so we will favor
        'writing to the file log and ignoring the event viewer log.

        Try


            If vbDebug = True Or mbStopEventLog = True Or vbEventViewer = True Then
                Using fileWriter As StreamWriter = System.IO.File.AppendText(msFilePath)
                    'Write to the file
                    Call Log(vsMessage, fileWriter)
                    fileWriter.Close()

                End Using

                Dim loFileInfo As FileInfo
                Dim lsBackupFilePath As String


                ' Replaces the last three characters with "bak", for example "C:\logs\CymeVio.log"
                ' becomes "C:\logs\CymeVio.bak".
                lsBackupFilePath = msFilePath.Substring(0, msFilePath.Length - 3) & "bak"
                loFileInfo = My.Computer.FileSystem.GetFileInfo(msFilePath)
                ' Rotation happens only after the current line is written, so the line that
                ' crosses 10,000,000 bytes ends up in the .bak file.
                If loFileInfo.Length > 10000000 Then ' 10000000 is about 10 mb
                    If My.Computer.FileSystem.FileExists(lsBackupFilePath) Then
                        My.Computer.FileSystem.DeleteFile(lsBackupFilePath)
                    End If
                    System.Threading.Thread.Sleep(2000)
                    loFileInfo.MoveTo(lsBackupFilePath)
                    System.Threading.Thread.Sleep(2000)
                End If
            End If


            'Now for the event log
            If vbEventViewer = True Then
                moEventLog.WriteEntry(vsMessage)
                ' A successful entry clears the fallback flag, so file writes again depend only on
                ' the caller's flags.
                mbStopEventLog = False

                If voMail.SendMail = True Then
                    Dim sBody As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine & vbNewLine
                    sBody = sBody & vsMessage
                    voMail.SendEmail(sBody)
                End If
            End If


        Catch exc As System.ComponentModel.Win32Exception
            If exc.NativeErrorCode = 1502 Then
                'This is the app event viewer too large error, we will just stop logging to it, after sending
                'a final email.
                If Not mbStopEventLog Then
                    mbStopEventLog = True
                    If voMail.SendMail Then
                        Dim sBody As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine & vbNewLine
                        sBody = sBody & "The Event Viewer log (Application) is full. Please clear it in order to continue logging. All logs will be re-directed to the file logging."
                        voMail.SendEmail(sBody)
                    End If
                End If
            Else

                If voMail.SendMail Then
                    Dim sBody As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine & vbNewLine
                    sBody = sBody & "Eroor Message: " & exc.Message() & ". Error Number: " & exc.NativeErrorCode
                    voMail.SendEmail(sBody)
                End If
            End If
        Catch exc As Exception
            If voMail.SendMail Then
                Dim sBody As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine & vbNewLine
                sBody = sBody & exc.ToString()
                voMail.SendEmail(sBody)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Each line reads as a "yyyy-MM-dd HH:mm:ss tt" timestamp, then "*", then the message.
    ''' </summary>
    Private Sub Log(ByVal vsMessage As String, ByVal voTextWriter As TextWriter)

        'write a line of text to the file
        Try
            voTextWriter.WriteLine("{0} {1} {2}", System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss tt"), "*", vsMessage)
            voTextWriter.Flush()
        Catch eX As Exception
            ' Rethrown so that Write's general handler catches it and mails the error; the file
            ' rotation check for that call is skipped.
            Throw New System.Exception(eX.ToString())
        End Try


    End Sub

End Class
