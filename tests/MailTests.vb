Imports LanviLix

''' <summary>
''' Each test gets its own SMTP receiver, which Dispose releases.
''' </summary>
Public Class MailTests
    Implements IDisposable

    Private ReadOnly moReceiver As New SmtpReceiver

    ''' <summary>
    ''' Every SMTP here targets the local receiver, with fixed sender and recipient.
    ''' </summary>
    Private Function NewSmtp() As SMTP
        Return New SMTP With {.Server = "127.0.0.1", .Port = moReceiver.Port, .MailFrom = "desk@library.test", .MailTo = "reader@library.test"}
    End Function

    <Fact>
    Public Sub SendEmailMessageCarriesEverythingAddedToIt()
        Dim oSmtp As SMTP = NewSmtp()
        oSmtp.CC = "copy@library.test"
        oSmtp.ReplyTo = "answers@library.test"
        oSmtp.Subject = "Your loan"
        oSmtp.Body = "Body text"
        ' A UTF-8 body with 7bit transfer encoding. The check below expects the body to follow
        ' that header after one blank line.
        oSmtp.BodyEncoding = SMTP.TEXT_ENCODING.TEXT_UTF8
        oSmtp.BodyTransferEncoding = SMTP.TRANSFER_ENCODING.SevenBit
        Assert.True(oSmtp.AddAltView(New SMTP.AltView With {.Body = "<b>html view</b>", .TransferEncoding = SMTP.TRANSFER_ENCODING.SevenBit}))
        Assert.True(oSmtp.AddHeader("X-Request", "R0001"))

        Dim sError As String = ""
        Assert.True(oSmtp.SendEmailMessage(sError), sError)

        Dim sMessage As String = moReceiver.WaitFor(1)
        ' The envelope recipients of the first message: the To address, then the CC address.
        Assert.Equal({"reader@library.test", "copy@library.test"}, moReceiver.Recipients(0))
        Assert.Contains("Reply-To: answers@library.test", sMessage)
        Assert.Contains("Subject: Your loan", sMessage)
        Assert.Contains("X-Request: R0001", sMessage)
        ' Lower-cased so header spelling doesn't matter. Lower-casing also turns "Body text" into
        ' "body text".
        Assert.Contains("content-transfer-encoding: 7bit" & vbLf & vbLf & "body text", sMessage.ToLowerInvariant())
        Assert.Contains("<b>html view</b>", sMessage)

        ' The next message starts clean; beside attachments the body is still a text part of its own.
        Dim sFile As String = Path.Combine(TempFolder(), "list.txt")
        File.WriteAllText(sFile, "file attachment")
        Assert.True(oSmtp.AddAttachment(sFile))
        Assert.True(oSmtp.AddAttachmentbyData("data attachment", "data.txt"))
        Assert.True(oSmtp.AddAttach(New SMTP.Attach With {.Body = "body attachment", .Attachname = "body.txt", .TransferEncoding = SMTP.Attach.TRANSFER_ENCODING.SevenBit}))
        Dim oStreamAttach As New SMTP.Attach With {.ContentStream = Text.Encoding.ASCII.GetBytes("%PDF stream"), .Attachname = "stream.pdf", .TransferEncoding = SMTP.Attach.TRANSFER_ENCODING.Base64}
        Assert.True(oStreamAttach.AddContentType(New SMTP.ContentType With {.MediaType = SMTP.MEDIA_TYPE.Application_Pdf, .Name = "stream.pdf"}))
        Assert.True(oSmtp.AddAttach(oStreamAttach))
        Assert.True(oSmtp.AddAltView(New SMTP.AltView With {.Body = "second view"}))
        Assert.True(oSmtp.SendEmailMessage(sError), sError)

        Dim oMime As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(moReceiver.WaitFor(2))))
        ' The header added for the first message is absent from the second.
        Assert.Null(oMime.Headers("X-Request"))
        Assert.Equal("Body text", oMime.TextBody.Trim())
        ' The body comes before the alternate view, and neither counts as an attachment.
        Assert.Equal({"Body text", "second view"}, oMime.BodyParts.OfType(Of MimeKit.MimePart).Where(Function(p) Not p.IsAttachment).Select(Function(p) New StreamReader(p.Content.Open()).ReadToEnd().Trim()))
        ' The file added first with AddAttachment comes last. The data, Attach-body and stream
        ' attachments keep their order ahead of it.
        Assert.Equal({"data.txt=data attachment", "body.txt=body attachment", "stream.pdf=%PDF stream", "list.txt=file attachment"},
                     oMime.Attachments.OfType(Of MimeKit.MimePart).Select(Function(p) p.FileName & "=" & New StreamReader(p.Content.Open()).ReadToEnd().Trim()))
        ' Index 2 is stream.pdf, whose type came from AddContentType, not from its name.
        Assert.Equal("application/pdf", oMime.Attachments.ElementAt(2).ContentType.MimeType)
    End Sub

    <Fact>
    Public Sub SendEmailMessageRefusesAMissingFileOrABadSender()
        Dim oSmtp As SMTP = NewSmtp()
        Dim sMissing As String = Path.Combine(TempFolder(), "missing.txt")
        ' The missing file is only reported when sending: False, with the path followed by " Does
        ' not exist.".
        oSmtp.AddAttachment(sMissing)
        Dim sError As String = ""
        Assert.False(oSmtp.SendEmailMessage(sError))
        Assert.Equal(sMissing & " Does not exist.", sError)

        oSmtp = NewSmtp()
        oSmtp.MailFrom = "not an address"
        sError = ""
        Assert.False(oSmtp.SendEmailMessage(sError))
        Assert.NotEmpty(sError)
        ' Gives a stray message time to arrive before checking that none did.
        Threading.Thread.Sleep(300)
        Assert.Empty(moReceiver.Messages)
    End Sub

    <Fact>
    Public Sub TestServerConnectionAndBase64Conversions()
        Dim oSmtp As New SMTP
        Assert.True(oSmtp.TestServerConnection("127.0.0.1", moReceiver.Port))
        ' A port with no listener gives False, not an exception.
        Assert.False(oSmtp.TestServerConnection("127.0.0.1", FreePort()))

        Dim sBase64 As String = "", sText As String = "", sError As String = ""
        ' The non-ASCII text must survive the round trip unchanged.
        Assert.True(oSmtp.ConvertStringToBase64("Grüße", sBase64))
        Assert.True(oSmtp.ConvertBase64ToString(sBase64, sText))
        Assert.Equal("Grüße", sText)
        ' A failed conversion returns False and puts the exception's type name in the error text.
        Assert.False(oSmtp.ConvertBase64ToString("not*base64", sText, sError))
        Assert.Contains("FormatException", sError)

        Dim sFile As String = Path.Combine(TempFolder(), "a.bin")
        File.WriteAllBytes(sFile, {1, 2, 3})
        Assert.True(oSmtp.ConvertFileToBase64(sFile, sBase64))
        ' The three bytes 1, 2, 3 make one 24-bit group, so they encode to four characters with no
        ' padding.
        Assert.Equal("AQID", sBase64)
        Assert.False(oSmtp.ConvertFileToBase64(sFile & ".none", sBase64, sError))
        Assert.Contains("File not found: " & sFile & ".none", sError)
    End Sub

    <Fact>
    Public Sub EmailSendsOnePlainMessage()
        ' SendEmail sends straight away; SendMail is not set here.
        Dim oEmail As New Email With {.Sender = "service@library.test", .Recipient = "admin@library.test", .Subject = "Alert", .Host = "127.0.0.1", .Port = moReceiver.Port}
        oEmail.SendEmail("Something happened")
        Dim sMessage As String = moReceiver.WaitFor(1)
        Assert.Equal({"admin@library.test"}, moReceiver.Recipients(0))
        Assert.Contains("Subject: Alert", sMessage)
        Assert.Contains("Something happened", sMessage)

        oEmail.Sender = ""
        ' An empty sender throws, where SMTP.SendEmailMessage would return False.
        Assert.ThrowsAny(Of Exception)(Sub() oEmail.SendEmail("again"))
    End Sub

    <Fact>
    Public Sub SendMailNotificationUsesTheIniSection()
        Dim sRoot As String = OpenRequestFlow("[SMTP Notification]" & vbLf & "NotifyEmailHostName=127.0.0.1" & vbLf & "NotifyEmailMailPort=" & moReceiver.Port & vbLf &
                                              "NotifyEmailSender=rf@library.test" & vbLf & "NotifyEmailRecipient=staff@library.test" & vbLf & "NotifyEmailCC=boss@library.test" & vbLf)
        ' Loads the "Request Queue" section, whose name becomes the default subject "Message from:
        ' Request Queue".
        RF.ID_LoadAppSettings("Request Queue")
        Dim sFile As String = Path.Combine(TempFolder(), "report.txt")
        File.WriteAllText(sFile, "report lines")

        ' The sixth argument is a file path. In the second call the fourth is the subject, and the
        ' seventh and eighth are text data and its attachment name.
        Assert.True(RF.ID_SendMailNotification("Request R0001 is late", , , , , sFile), RF.LastErrorMessage)
        Assert.True(RF.ID_SendMailNotification("With data", , , "Data", , , "string lines", "lines.txt"), RF.LastErrorMessage)
        ' The INI's recipient comes first, then its CC.
        Assert.Equal({"staff@library.test", "boss@library.test"}, moReceiver.Recipients(0))
        ' Each arrives with its body as a text part and its attachment intact.
        For Each aExpected As String() In {({"1", "Message from: Request Queue", "Request R0001 is late", "report.txt=report lines"}),
                                           ({"2", "Data", "With data", "lines.txt=string lines"})}
            Dim oMime As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(moReceiver.WaitFor(CInt(aExpected(0))))))
            Assert.Equal(aExpected(1), oMime.Subject)
            ' Beside an attachment Mono writes the body with the BOM of Encoding.Default (UTF-8 here).
            Assert.Equal(aExpected(2), oMime.TextBody.Trim().TrimStart(ChrW(&HFEFF)))
            Assert.Equal({aExpected(3)}, oMime.Attachments.OfType(Of MimeKit.MimePart).Select(Function(p) p.FileName & "=" & New StreamReader(p.Content.Open()).ReadToEnd().Trim()))
        Next

        ' A fresh INI without the SMTP section: the call returns False and sets LastErrorMessage
        ' instead of throwing.
        OpenRequestFlow()
        Assert.False(RF.ID_SendMailNotification("No host"))
        Assert.Equal("Notification Failed: Host Name not configured.", RF.LastErrorMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moReceiver.Dispose()
    End Sub

End Class
