' Holds SMTP settings and sends a single plain-text notification built from them. Callers set the
' properties first, then call SendEmail with the body text. The SendMail flag is only stored here
' and is never checked by SendEmail, so callers such as Logger test it before calling. Any failure
' is rethrown as a plain Exception carrying the original exception's full text.
Imports System.Net.Mail
Public Class Email

    Private msSender As String
    Private msRecipient As String
    Private msSubject As String
    Private msHost As String
    Private miPort As Integer
    ''' <summary>
    ''' Switch that callers read to decide whether to send mail at all.
    ''' </summary>
    Private mbSendMail As Boolean

    Public Property SendMail() As Boolean
        Get
            Return mbSendMail
        End Get
        Set(ByVal Value As Boolean)
            mbSendMail = Value
        End Set
    End Property

    Public Property Sender() As String
        Get
            Return msSender
        End Get
        Set(ByVal Value As String)
            msSender = Value
        End Set
    End Property

    Public Property Recipient() As String
        Get
            Return msRecipient
        End Get
        Set(ByVal Value As String)
            msRecipient = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return msSubject
        End Get
        Set(ByVal Value As String)
            msSubject = Value
        End Set
    End Property

    Public Property Host() As String
        Get
            Return msHost
        End Get
        Set(ByVal Value As String)
            msHost = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return miPort
        End Get
        Set(ByVal Value As Integer)
            miPort = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Builds a message from Sender to the single Recipient with the stored Subject and the given
    ''' body, then sends it through Host and Port.
    ''' </summary>
    Public Sub SendEmail(ByVal vsMessage As String)
        Dim oMessage As New MailMessage

        Try
            ' MailAddress throws on an empty or malformed address, so bad settings surface here
            ' and go to the Catch below.
            oMessage.From = New MailAddress(msSender)
            oMessage.To.Add(New MailAddress(msRecipient))
            oMessage.Subject = msSubject
            oMessage.Body = vsMessage
            oMessage.IsBodyHtml = False
            oMessage.Priority = MailPriority.Normal

            ' The Using block disposes the SMTP client even when Send throws.
            Using oSmtpClient As New SmtpClient(msHost, miPort)
                oSmtpClient.Send(oMessage)
            End Using

        Catch ex As Exception
            ' The original exception type is lost. Only its ToString text, including the stack
            ' trace, survives as the new message.
            Throw New Exception(ex.ToString)
        End Try

    End Sub

End Class
