Imports LanviLix

Public Class MailTests
    Implements IDisposable

    Private ReadOnly moReceiver As New SmtpReceiver

    Private Function NewSmtp() As SMTP
        Return New SMTP With {.Server = "127.0.0.1", .Port = moReceiver.Port, .MailFrom = "desk@library.test", .MailTo = "reader@library.test"}
    End Function

    <Fact>
    Public Sub SendEmailMessageCarriesEverythingAddedToIt()
        Dim sFile As String = Path.Combine(TempFolder(), "list.txt")
        File.WriteAllText(sFile, "file attachment")
        Dim oSmtp As SMTP = NewSmtp()
        oSmtp.CC = "copy@library.test"
        oSmtp.ReplyTo = "answers@library.test"
        oSmtp.Subject = "Your loan"
        oSmtp.Body = "Body text"
        oSmtp.BodyEncoding = SMTP.TEXT_ENCODING.TEXT_UTF8
        oSmtp.BodyTransferEncoding = SMTP.TRANSFER_ENCODING.SevenBit
        Assert.True(oSmtp.AddAttachment(sFile))
        Assert.True(oSmtp.AddAttachmentbyData("data attachment", "data.txt"))
        Assert.True(oSmtp.AddAttach(New SMTP.Attach With {.Body = "body attachment", .Attachname = "body.txt", .TransferEncoding = SMTP.Attach.TRANSFER_ENCODING.SevenBit}))
        Dim oStreamAttach As New SMTP.Attach With {.ContentStream = Text.Encoding.ASCII.GetBytes("%PDF stream"), .Attachname = "stream.pdf", .TransferEncoding = SMTP.Attach.TRANSFER_ENCODING.Base64}
        Assert.True(oStreamAttach.AddContentType(New SMTP.ContentType With {.MediaType = SMTP.MEDIA_TYPE.Application_Pdf, .Name = "stream.pdf"}))
        Assert.True(oSmtp.AddAttach(oStreamAttach))
        Assert.True(oSmtp.AddAltView(New SMTP.AltView With {.Body = "<b>html view</b>", .TransferEncoding = SMTP.TRANSFER_ENCODING.SevenBit}))
        Assert.True(oSmtp.AddHeader("X-Request", "R0001"))

        Dim sError As String = ""
        Assert.True(oSmtp.SendEmailMessage(sError), sError)

        Dim sMessage As String = moReceiver.WaitFor(1)
        Assert.Equal({"reader@library.test", "copy@library.test"}, moReceiver.Recipients(0))
        Assert.Contains("Reply-To: answers@library.test", sMessage)
        Assert.Contains("Subject: Your loan", sMessage)
        Assert.Contains("X-Request: R0001", sMessage)
        Assert.Contains("content-transfer-encoding: 7bit" & vbLf & vbLf & "body text", sMessage.ToLowerInvariant())
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("file attachment")), sMessage)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("data attachment")), sMessage)
        Assert.Contains("body attachment", sMessage)
        Assert.Contains("application/pdf", sMessage)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%PDF stream")), sMessage)
        Assert.Contains("<b>html view</b>", sMessage)

        ' The next message starts clean, but for the queued file.
        oSmtp.AddAttachment("")
        Assert.True(oSmtp.SendEmailMessage(sError), sError)
        Dim sSecond As String = moReceiver.WaitFor(2)
        Assert.DoesNotContain("X-Request", sSecond)
        Assert.DoesNotContain("html view", sSecond)
    End Sub

    <Fact>
    Public Sub SendEmailMessageRefusesAMissingFileOrABadSender()
        Dim oSmtp As SMTP = NewSmtp()
        Dim sMissing As String = Path.Combine(TempFolder(), "missing.txt")
        oSmtp.AddAttachment(sMissing)
        Dim sError As String = ""
        Assert.False(oSmtp.SendEmailMessage(sError))
        Assert.Equal(sMissing & " Does not exist.", sError)

        oSmtp = NewSmtp()
        oSmtp.MailFrom = "not an address"
        sError = ""
        Assert.False(oSmtp.SendEmailMessage(sError))
        Assert.NotEmpty(sError)
        Threading.Thread.Sleep(300)
        Assert.Empty(moReceiver.Messages)
    End Sub

    <Fact>
    Public Sub TestServerConnectionAndBase64Conversions()
        Dim oSmtp As New SMTP
        Assert.True(oSmtp.TestServerConnection("127.0.0.1", moReceiver.Port))
        Assert.False(oSmtp.TestServerConnection("127.0.0.1", FreePort()))

        Dim sBase64 As String = "", sText As String = "", sError As String = ""
        Assert.True(oSmtp.ConvertStringToBase64("Grüße", sBase64))
        Assert.True(oSmtp.ConvertBase64ToString(sBase64, sText))
        Assert.Equal("Grüße", sText)
        Assert.False(oSmtp.ConvertBase64ToString("not*base64", sText, sError))
        Assert.Contains("FormatException", sError)

        Dim sFile As String = Path.Combine(TempFolder(), "a.bin")
        File.WriteAllBytes(sFile, {1, 2, 3})
        Assert.True(oSmtp.ConvertFileToBase64(sFile, sBase64))
        Assert.Equal("AQID", sBase64)
        Assert.False(oSmtp.ConvertFileToBase64(sFile & ".none", sBase64, sError))
        Assert.Contains("File not found: " & sFile & ".none", sError)
    End Sub

    <Fact>
    Public Sub EmailSendsOnePlainMessage()
        Dim oEmail As New Email With {.Sender = "service@library.test", .Recipient = "admin@library.test", .Subject = "Alert", .Host = "127.0.0.1", .Port = moReceiver.Port}
        oEmail.SendEmail("Something happened")
        Dim sMessage As String = moReceiver.WaitFor(1)
        Assert.Equal({"admin@library.test"}, moReceiver.Recipients(0))
        Assert.Contains("Subject: Alert", sMessage)
        Assert.Contains("Something happened", sMessage)

        oEmail.Sender = ""
        Assert.ThrowsAny(Of Exception)(Sub() oEmail.SendEmail("again"))
    End Sub

    <Fact>
    Public Sub SendMailNotificationUsesTheIniSection()
        Dim sRoot As String = OpenRequestFlow("[SMTP Notification]" & vbLf & "NotifyEmailHostName=127.0.0.1" & vbLf & "NotifyEmailMailPort=" & moReceiver.Port & vbLf &
                                              "NotifyEmailSender=rf@library.test" & vbLf & "NotifyEmailRecipient=staff@library.test" & vbLf & "NotifyEmailCC=boss@library.test" & vbLf)
        RF.ID_LoadAppSettings("Request Queue")
        Dim sFile As String = Path.Combine(TempFolder(), "report.txt")
        File.WriteAllText(sFile, "report lines")

        Assert.True(RF.ID_SendMailNotification("Request R0001 is late", , , , , sFile), RF.LastErrorMessage)
        Dim sMessage As String = moReceiver.WaitFor(1)
        Assert.Equal({"staff@library.test", "boss@library.test"}, moReceiver.Recipients(0))
        Assert.Contains("Subject: Message from: Request Queue", sMessage)
        Assert.Contains("Request R0001 is late", sMessage)
        Assert.Contains("report.txt", sMessage)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("report lines")), sMessage)

        Assert.True(RF.ID_SendMailNotification("With data", , , "Data", , , "string lines", "lines.txt"), RF.LastErrorMessage)
        sMessage = moReceiver.WaitFor(2)
        Assert.Contains("Subject: Data", sMessage)
        Assert.Contains("lines.txt", sMessage)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("string lines")), sMessage)

        OpenRequestFlow()
        Assert.False(RF.ID_SendMailNotification("No host"))
        Assert.Equal("Notification Failed: Host Name not configured.", RF.LastErrorMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moReceiver.Dispose()
    End Sub

End Class
