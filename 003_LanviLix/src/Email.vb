' Email keeps the sender, recipient, subject, SMTP host and port in private fields set through its
' properties. SendEmail reads those fields directly to build one plain-text, normal-priority
' message whose body is the string passed in. It then sends that message through an SmtpClient on
' that host and port, so the properties must be set before SendEmail is called.
Option Strict Off
Option Explicit On
Imports System.Net.Mail

Public Class Email
    Private msSender As String
    Private msRecipient As String
    Private msSubject As String
    Private msHost As String
    Private miPort As Integer
    Private mbSendMail As Boolean

    Public Property SendMail() As Boolean
        Get
            SendMail = mbSendMail
        End Get
        Set(ByVal Value As Boolean)
            mbSendMail = Value
        End Set
    End Property

    Public Property Sender() As String
        Get
            Sender = msSender
        End Get
        Set(ByVal Value As String)
            msSender = Value
        End Set
    End Property

    Public Property Recipient() As String
        Get
            Recipient = msRecipient
        End Get
        Set(ByVal Value As String)
            msRecipient = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Subject = msSubject
        End Get
        Set(ByVal Value As String)
            msSubject = Value
        End Set
    End Property

    Public Property Host() As String
        Get
            Host = msHost
        End Get
        Set(ByVal Value As String)
            msHost = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Port = miPort
        End Get
        Set(ByVal Value As Integer)
            miPort = Value
        End Set
    End Property

    Public Sub SendEmail(ByVal vsMessage As String)
        Dim oEmail As New MailMessage
        Try

            oEmail.From = New MailAddress(msSender)
            oEmail.To.Add(New MailAddress(msRecipient))
            oEmail.Subject = msSubject
            oEmail.Body = vsMessage
            oEmail.IsBodyHtml = False
            oEmail.Priority = MailPriority.Normal
            ' The Using block disposes the SmtpClient once Send returns or throws, so no client
            ' object outlives the call.
            Using oSMTP As New SmtpClient(msHost, miPort)
                oSMTP.Send(oEmail)
            End Using
        Catch oErr As Exception
            ' Any failure reaches the caller as a plain Exception whose message is the full text
            ' of the original exception, with its type and stack trace. Examples are a malformed
            ' address rejected by MailAddress or a refused connection.
            Throw New Exception(oErr.ToString())
        End Try
    End Sub
End Class
