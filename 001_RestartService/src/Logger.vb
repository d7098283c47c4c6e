' Appends timestamped lines to a text file, rotates that file past a size limit, and can also
' write to a Windows event log and send mail through an Email object. FilePath, EventLog and
' EventSource must be set before Write is called. The EventLog and EventSource setters copy their
' values into the shared EventLog instance. The mbStopEventLog flag is shared between calls: a
' full event log sets it, and a later successful event log write clears it.
Imports System.IO
Imports System.ComponentModel
Friend Class Logger

    Private moEventLog As EventLog = New EventLog
    Private msFilePath As String
    Private msEventLog As String
    Private msEventSource As String
    ''' <summary>
    ''' While True, every Write goes to the file, even when vbDebug and vbEventViewer are both
    ''' False.
    ''' </summary>
    Private mbStopEventLog As Boolean = False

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

    ''' <summary>
    ''' vbDebug defaults to True, so by default each call appends to the file.
    ''' </summary>
    Public Sub Write(ByVal vsMessage As String, ByRef voMail As Email, Optional ByVal vbEventViewer As Boolean = False, Optional ByVal vbDebug As Boolean = True)

        Try
            If vbDebug Or mbStopEventLog Or vbEventViewer Then
                Using oW As StreamWriter = File.AppendText(msFilePath)
                    Log(vsMessage, oW)
                    oW.Close()
                End Using
                ' Update the log file
                Dim backupFile As String = Me.FilePath.Substring(0, Me.FilePath.Length - 3) + "bak"
                ' backupFile replaces the last three characters of the path with "bak", so
                ' "service.log" becomes "service.bak".
                Dim oFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(Me.FilePath)
                ' Past 1,000,000 bytes, any old backup is deleted and the current file moved over
                ' it, with two-second pauses around the move. The next AppendText then starts a
                ' fresh file.
                If oFileInfo.Length > 1000000 Then
                    If My.Computer.FileSystem.FileExists(backupFile) Then My.Computer.FileSystem.DeleteFile(backupFile)
                    System.Threading.Thread.Sleep(2000)
                    oFileInfo.MoveTo(backupFile)
                    System.Threading.Thread.Sleep(2000)
                End If
            End If

            If vbEventViewer Then
                ' If this throws, the flag reset below is skipped, so the fallback stays on until
                ' an entry succeeds.
                moEventLog.WriteEntry(vsMessage)
                'Re-start the event logger
                mbStopEventLog = False
                ' Each event log message is also mailed, prefixed with a fixed notice.
                If voMail.SendMail Then
                    Dim lsMessage As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine
                    lsMessage &= vbNewLine
                    lsMessage &= vsMessage
                    voMail.SendEmail(lsMessage)
                End If
            End If

        Catch ex As Win32Exception
            ' Check for the exception caused by a full Event Viewer log
            If ex.NativeErrorCode = 1502 Then
                ' If full event log, write logs in the .debug file instead of the Application log (EventLog).
                If Not (mbStopEventLog) Then
                    ' Stop the event logger
                    mbStopEventLog = True
                    ' The flag is set before mailing, so only the first full-log failure sends
                    ' mail. Repeats stay silent until a successful write clears the flag.
                    If voMail.SendMail Then
                        Dim lsMessage As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine
                        lsMessage &= vbNewLine
                        lsMessage &= "The Event Viewer log (Application) is full. Please clear it in order to continue logging. All logs will be re-directed to the file logging."
                        voMail.SendEmail(lsMessage)
                    End If
                End If
            Else
                ' Other Win32 errors mail the message and native code.
                If voMail.SendMail Then
                    Dim lsMessage As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine
                    lsMessage &= vbNewLine
                    lsMessage &= "Eroor Message: " + ex.Message + ". Error Number: " & ex.NativeErrorCode
                    voMail.SendEmail(lsMessage)
                End If
            End If

        Catch ex As Exception
            ' File errors, including those wrapped by Log, arrive here. An exception thrown by
            ' SendEmail inside any Catch block is not caught and reaches the caller.
            If voMail.SendMail Then
                Dim lsMessage As String = "An error has occured. Please see the log file or/and contact support for more details: " & vbNewLine
                lsMessage &= vbNewLine
                lsMessage &= ex.ToString
                voMail.SendEmail(lsMessage)
            End If
        End Try

    End Sub


    '  Write a message to a text writer
    Private Sub Log(ByVal vsMessage As String, ByVal voTextWriter As TextWriter)

        Try
            'Write a line of text
            voTextWriter.WriteLine("{0} {1}{2}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss tt"), "*", vsMessage)
            voTextWriter.Flush()
        Catch ex As Exception
            ' Rewrapped so Write's general handler mails the full text.
            Throw New Exception(ex.ToString)
        End Try

    End Sub

End Class
