' Wraps System.Net.Mail for COM callers so they can compose and send one email at a time.
' Properties hold the server, port, SSL flag, credentials, addresses, subject and body. The Add
' methods fill a shared pending MailMessage with headers, attachments and alternate views, while
' AddAttachment only records file paths. SendEmailMessage copies the properties onto that message,
' attaches the recorded files, sends it, and then replaces the message, so every Add call for a
' message must come before its send. AltView, Attach and ContentType are descriptor objects that
' callers fill in and pass to those methods, and the Base64 helpers stand alone.
#Region "Imports"

Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net.Sockets


#End Region

''' <summary>
''' ComClass exposes this class to COM under the three identifier constants below. Changing any of
''' them changes the COM identity that registered clients bind to.
''' </summary>
<ComClass(SMTP.ClassId, SMTP.InterfaceId, SMTP.EventsId)> _
Public Class SMTP


    ''' <summary>
    ''' These are the class, interface and events identifiers handed to ComClass. They must stay
    ''' distinct from the nested classes' identifiers.
    ''' </summary>
    Public Const ClassId As String = "4cad7146-dd22-4d69-ace3-f4ea46f8f0a7"
    Public Const InterfaceId As String = "644b1171-2f53-4d13-9681-5458342df59e"
    Public Const EventsId As String = "cfe2b035-9b71-423d-a78d-08858e164b63"



#Region "Internal Interop _AltView"
    ''' <summary>
    ''' Describes one alternate view for AddAltView: body text, content type, transfer encoding and
    ''' content id. It holds data only, and AddAltView turns it into a
    ''' System.Net.Mail.AlternateView.
    ''' </summary>
    <ComClass(AltView.ClassId, AltView.InterfaceId, AltView.EventsId)> _
    Public Class AltView
        Public Const ClassId As String = "9cf293f1-e369-4c78-8371-b9018444df1c"
        Public Const InterfaceId As String = "e43aaa97-7c29-4991-bb19-b4803b384a08"
        Public Const EventsId As String = "49406378-8c92-4cc8-9e9d-1a9ae0c1872e"

        Private msBody As String = ""
        Private msTransferEncoding As TRANSFER_ENCODING
        Private msContentId As String = ""
        Private msMediaType As MEDIA_TYPE
        ''' <summary>
        ''' Stays Nothing until AddContentType succeeds. While it is Nothing, AddAltView keeps the
        ''' content type that AlternateView creates by default.
        ''' </summary>
        Private moContentype As System.Net.Mime.ContentType

        ''' <summary>
        ''' Friend hides this from COM clients, so outside callers can set a content type only
        ''' through AddContentType.
        ''' </summary>
        Friend Property Contentype() As System.Net.Mime.ContentType
            Get
                Return moContentype
            End Get
            Set(ByVal Value As System.Net.Mime.ContentType)
                moContentype = Value
            End Set
        End Property

        Public Property MediaType() As MEDIA_TYPE
            Get
                Return msMediaType
            End Get
            Set(ByVal Value As MEDIA_TYPE)
                msMediaType = Value
            End Set
        End Property

        Public Property TransferEncoding() As TRANSFER_ENCODING
            Get

                Return msTransferEncoding
            End Get
            Set(ByVal Value As TRANSFER_ENCODING)
                msTransferEncoding = Value
            End Set
        End Property

        Public Property ContentId() As String
            Get
                Return msContentId
            End Get
            Set(ByVal Value As String)
                msContentId = Value
            End Set
        End Property


        Public Property Body() As String
            Get

                Return msBody
            End Get
            Set(ByVal Value As String)
                msBody = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds moContentype in layers: the raw ContentType string first, then Boundary, Name and
        ''' CharSet, then the MediaType enum, each later layer overwriting the earlier ones.
        ''' Example: the string "text/plain; charset=us-ascii" with CharSet "utf-8" and Image_Gif
        ''' becomes image/gif with charset utf-8. A parse or assignment error is caught, vsError
        ''' gets the message, and the function returns its default False.
        ''' </summary>
        Public Function AddContentType(ByVal voContentType As ContentType, Optional ByRef vsError As String = "") As Boolean
            Try

                ' The string constructor parses a full header value such as "text/html;
                ' charset=utf-8" and throws on malformed text. The parameterless constructor
                ' starts from application/octet-stream.
                If Not String.IsNullOrEmpty(voContentType.ContentType) Then
                    moContentype = New System.Net.Mime.ContentType(voContentType.ContentType)
                Else
                    moContentype = New System.Net.Mime.ContentType()
                End If

                ' An empty descriptor field leaves whatever the parsed string supplied, so callers
                ' can mix the raw string with individual fields.
                If Not String.IsNullOrEmpty(voContentType.Boundary) Then moContentype.Boundary = voContentType.Boundary
                If Not String.IsNullOrEmpty(voContentType.Name) Then moContentype.Name = voContentType.Name
                If Not String.IsNullOrEmpty(voContentType.CharSet) Then moContentype.CharSet = voContentType.CharSet

                ' A MediaType left at 0 or outside the listed values matches no Case, so the media
                ' type from the string or the default stays in place.
                Select Case voContentType.MediaType
                    Case MEDIA_TYPE.Text_Plain
                        moContentype.MediaType = "text/plain"
                    Case MEDIA_TYPE.Text_RichText
                        moContentype.MediaType = "text/richtext"
                    Case MEDIA_TYPE.Text_Xml
                        moContentype.MediaType = "text/xml"
                    Case MEDIA_TYPE.Text_Html
                        moContentype.MediaType = "text/html"

                    Case MEDIA_TYPE.Application_iso_10161_ill_1
                        moContentype.MediaType = "application/iso-10161-ill-1"
                    Case MEDIA_TYPE.Application_Octet_stream
                        moContentype.MediaType = "application/octet-stream"
                    Case MEDIA_TYPE.Application_Pdf
                        moContentype.MediaType = "application/pdf"
                    Case MEDIA_TYPE.Application_Rtf
                        moContentype.MediaType = "application/rtf"
                    Case MEDIA_TYPE.Application_Soap_xml
                        moContentype.MediaType = "application/soap+xml"
                    Case MEDIA_TYPE.Application_Zip
                        moContentype.MediaType = "application/zip"

                    Case MEDIA_TYPE.Image_Gif
                        moContentype.MediaType = "image/gif"
                    Case MEDIA_TYPE.Image_Jpeg
                        moContentype.MediaType = "image/jpeg"
                    Case MEDIA_TYPE.Image_Tiff
                        moContentype.MediaType = "image/tiff"
                End Select


                ' Reached only if every step above succeeded. The Catch branch falls out of the
                ' function without a Return.
                Return True

            Catch ex As Exception
                vsError = ex.Message
            End Try

        End Function

    End Class
#End Region

#Region "Internal Interop _Attach"
    ''' <summary>
    ''' Describes one attachment for AddAttach. Its content comes from Body with Attachname, from
    ''' the ContentStream bytes, or from Filepath, and AddAttach tries them in that order.
    ''' </summary>
    <ComClass(Attach.ClassId, Attach.InterfaceId, Attach.EventsId)> _
    Public Class Attach
        Public Const ClassId As String = "2b17302a-720d-462d-9d8b-61256ccb0e2b"
        Public Const InterfaceId As String = "7b18f61a-0ad5-48cf-b1db-55ad5e648225"
        Public Const EventsId As String = "f820feff-3ce3-4d73-a960-e4c4b939985b"
        ''' <summary>
        ''' Attach's own TransferEncoding property and AddAttach's Select Case use this nested enum.
        ''' Its numbers match SMTP.TRANSFER_ENCODING.
        ''' </summary>
        Public Enum TRANSFER_ENCODING As Integer
            Unknown = -1
            QuotedPrintable = 0
            Base64 = 1
            SevenBit = 2
        End Enum
        Public Enum MEDIA_TYPE As Integer
            Text_Html = 1
            Text_Plain = 2
            Text_RichText = 3
            Text_Xml = 4
            Application_Octet_stream = 5
            Application_Pdf = 6
            Application_Rtf = 7
            Application_Soap_xml = 8
            Application_Zip = 9
            Application_iso_10161_ill_1 = 10
            Image_Gif = 11
            Image_Jpeg = 12
            Image_Tiff = 13

        End Enum
        Private msBody As String = ""
        ''' <summary>
        ''' An unset field is 0, which AddAttach maps to QuotedPrintable.
        ''' </summary>
        Private msTransferEncoding As TRANSFER_ENCODING
        Private msContentId As String = ""


        ''' <summary>
        ''' Raw bytes that AddAttach wraps in a MemoryStream. That path is used only when Body or
        ''' Attachname is empty.
        ''' </summary>
        Private mbContentStream() As Byte
        Private msAttachname As String = ""
        Private msFilepath As String = ""

        Private moContentype As System.Net.Mime.ContentType

        Friend Property Contentype() As System.Net.Mime.ContentType
            Get
                Return moContentype
            End Get
            Set(ByVal Value As System.Net.Mime.ContentType)
                moContentype = Value
            End Set
        End Property

        Public Property Filepath() As String
            Get
                Return msFilepath
            End Get
            Set(ByVal Value As String)
                msFilepath = Value

            End Set
        End Property

        Public Property Attachname() As String
            Get

                Return msAttachname
            End Get
            Set(ByVal Value As String)
                msAttachname = Value

            End Set
        End Property

        Public Property ContentStream() As Byte()
            Get

                Return mbContentStream
            End Get
            Set(ByVal Value As Byte())

                mbContentStream = Value

            End Set
        End Property
        Public Property TransferEncoding() As TRANSFER_ENCODING
            Get

                Return msTransferEncoding
            End Get
            Set(ByVal Value As TRANSFER_ENCODING)
                msTransferEncoding = Value
            End Set
        End Property

        Public Property ContentId() As String
            Get
                Return msContentId
            End Get
            Set(ByVal Value As String)
                msContentId = Value
            End Set
        End Property


        Public Property Body() As String
            Get

                Return msBody
            End Get
            Set(ByVal Value As String)
                msBody = Value

            End Set
        End Property

        ''' <summary>
        ''' Follows the same layering as AltView.AddContentType. AddAttach later copies the result
        ''' onto the Attachment, replacing the content type the Attachment constructor guessed.
        ''' </summary>
        Public Function AddContentType(ByVal voContentType As ContentType, Optional ByRef vsError As String = "") As Boolean
            Try
                If Not String.IsNullOrEmpty(voContentType.ContentType) Then
                    moContentype = New System.Net.Mime.ContentType(voContentType.ContentType)
                Else
                    moContentype = New System.Net.Mime.ContentType()
                End If

                If Not String.IsNullOrEmpty(voContentType.Boundary) Then moContentype.Boundary = voContentType.Boundary
                If Not String.IsNullOrEmpty(voContentType.Name) Then moContentype.Name = voContentType.Name
                If Not String.IsNullOrEmpty(voContentType.CharSet) Then moContentype.CharSet = voContentType.CharSet
                ' Qualified with SMTP because voContentType.MediaType is the outer enum, not
                ' Attach's nested MEDIA_TYPE.
                Select Case voContentType.MediaType
                    Case SMTP.MEDIA_TYPE.Text_Plain
                        moContentype.MediaType = "text/plain"
                    Case SMTP.MEDIA_TYPE.Text_RichText
                        moContentype.MediaType = "text/richtext"
                    Case SMTP.MEDIA_TYPE.Text_Xml
                        moContentype.MediaType = "text/xml"
                    Case SMTP.MEDIA_TYPE.Text_Html
                        moContentype.MediaType = "text/html"

                    Case SMTP.MEDIA_TYPE.Application_iso_10161_ill_1
                        moContentype.MediaType = "application/iso-10161-ill-1"
                    Case SMTP.MEDIA_TYPE.Application_Octet_stream
                        moContentype.MediaType = "application/octet-stream"
                    Case SMTP.MEDIA_TYPE.Application_Pdf
                        moContentype.MediaType = "application/pdf"
                    Case SMTP.MEDIA_TYPE.Application_Rtf
                        moContentype.MediaType = "application/rtf"
                    Case SMTP.MEDIA_TYPE.Application_Soap_xml
                        moContentype.MediaType = "application/soap+xml"
                    Case SMTP.MEDIA_TYPE.Application_Zip
                        moContentype.MediaType = "application/zip"

                    Case SMTP.MEDIA_TYPE.Image_Gif
                        moContentype.MediaType = "image/gif"
                    Case SMTP.MEDIA_TYPE.Image_Jpeg
                        moContentype.MediaType = "image/jpeg"
                    Case SMTP.MEDIA_TYPE.Image_Tiff
                        moContentype.MediaType = "image/tiff"
                End Select


                Return True
            Catch ex As Exception
                vsError = ex.Message
            End Try

        End Function

    End Class
#End Region

#Region "_ContentType"
    ''' <summary>
    ''' Numbering starts at 1, so a descriptor whose MediaType was never set holds 0 and selects no
    ''' media type in AddContentType.
    ''' </summary>
    Public Enum MEDIA_TYPE As Integer
        Text_Html = 1
        Text_Plain = 2
        Text_RichText = 3
        Text_Xml = 4
        Application_Octet_stream = 5
        Application_Pdf = 6
        Application_Rtf = 7
        Application_Soap_xml = 8
        Application_Zip = 9
        Application_iso_10161_ill_1 = 10
        Image_Gif = 11
        Image_Jpeg = 12
        Image_Tiff = 13

    End Enum
    ''' <summary>
    ''' Numbering starts at 1. An unset BodyEncoding of 0 matches no Case in SendEmailMessage, so
    ''' Encoding.Default stays.
    ''' </summary>
    Public Enum TEXT_ENCODING As Integer
        TEXT_BigEndianUnicode = 1
        TEXT_ASCII = 2
        TEXT_Default = 3
        TEXT_Unicode = 4
        TEXT_UTF32 = 5
        TEXT_UTF7 = 6
        TEXT_UTF8 = 7

    End Enum
    ''' <summary>
    ''' The numbers equal System.Net.Mime.TransferEncoding's (Unknown -1, QuotedPrintable 0, Base64
    ''' 1, SevenBit 2). SendEmailMessage relies on this when it converts the body encoding with
    ''' CType.
    ''' </summary>
    Public Enum TRANSFER_ENCODING As Integer
        Unknown = -1
        QuotedPrintable = 0
        Base64 = 1
        SevenBit = 2
    End Enum

    ''' <summary>
    ''' Plain settings holder for a MIME content type. It is read only by the two AddContentType
    ''' methods, which turn it into System.Net.Mime.ContentType.
    ''' </summary>
    <ComClass(ContentType.ClassId, ContentType.InterfaceId, ContentType.EventsId)> _
    Public Class ContentType
        Public Const ClassId As String = "c260bb16-7558-4c5f-bc8e-9dd764c3fc16"
        Public Const InterfaceId As String = "53cde512-f0ee-4f3e-a564-1a9515e07bc0"
        Public Const EventsId As String = "23dc2e56-f791-4a0f-9460-f814fdb24c51"

        Private msName As String = ""
        Private msMediaType As MEDIA_TYPE
        Private msCharSet As String = ""
        Private msBoundary As String = ""
        Private msContentType As String = ""


        ''' <summary>
        ''' The full header text, parsed first by AddContentType. The other properties then override
        ''' the parts they name.
        ''' </summary>
        Public Property ContentType() As String
            Get
                Return msContentType
            End Get
            Set(ByVal value As String)
                msContentType = value

            End Set
        End Property

        Public Property Boundary() As String
            Get
                Return msBoundary
            End Get
            Set(ByVal Value As String)
                msBoundary = Value
            End Set
        End Property

        Public Property CharSet() As String
            Get
                Return msCharSet
            End Get
            Set(ByVal Value As String)
                msCharSet = Value
            End Set
        End Property

        Public Property MediaType() As MEDIA_TYPE
            Get
                Return msMediaType
            End Get
            Set(ByVal Value As MEDIA_TYPE)
                msMediaType = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return msName
            End Get
            Set(ByVal Value As String)
                msName = Value
            End Set
        End Property

    End Class

#End Region

    Private msServer As String = ""
    ''' <summary>
    ''' 25 is the plain SMTP port. Callers using SSL usually also set Port, since this class never
    ''' changes it on its own.
    ''' </summary>
    Private miPort As Integer = 25
    Private msMailFrom As String = ""
    Private msMailTo As String = ""
    Private mbEnableSSL As Boolean = False
    Private msUserName As String = ""
    Private msUserPassword As String = ""
    Private msSubject As String = ""
    Private msBody As String = ""

    Private msReplyTo As String = ""
    ''' <summary>
    ''' The message that the Add methods fill in. SendEmailMessage sends and disposes it, then
    ''' replaces it in its Finally block, so Add calls made after a send go into the next message.
    ''' </summary>
    Private moMailMsg As New MailMessage
    Private mbIsBodyHtml As Boolean = False
    Private msCC As String = ""




    ''' <summary>
    ''' Left unset it is 0. Through the CType in SendEmailMessage that becomes QuotedPrintable for a
    ''' message without attachments.
    ''' </summary>
    Private msBodyTransferEncoding As TRANSFER_ENCODING
    Private msBodyEncoding As TEXT_ENCODING
    ''' <summary>
    ''' Holds file paths as strings, which are checked and opened only at send time.
    ''' SendEmailMessage does not clear this list, so paths added earlier are attached again on
    ''' every later send.
    ''' </summary>
    Private moAttachmentFiles As New ArrayList

#Region "Properties"
    Public Property BodyEncoding() As TEXT_ENCODING
        Get
            Return msBodyEncoding
        End Get
        Set(ByVal Value As TEXT_ENCODING)
            msBodyEncoding = Value

        End Set
    End Property

    Public Property BodyTransferEncoding() As TRANSFER_ENCODING
        Get
            Return msBodyTransferEncoding
        End Get
        Set(ByVal Value As TRANSFER_ENCODING)
            msBodyTransferEncoding = Value
        End Set
    End Property
    Public Property CC() As String
        Get
            Return msCC
        End Get
        Set(ByVal Value As String)
            msCC = Value
        End Set
    End Property

    Public Property IsBodyHtml() As Boolean
        Get
            Return mbIsBodyHtml
        End Get
        Set(ByVal Value As Boolean)
            mbIsBodyHtml = Value
        End Set
    End Property
    Public Property ReplyTo() As String
        Get
            Return msReplyTo
        End Get
        Set(ByVal Value As String)
            msReplyTo = Value
        End Set
    End Property
    Public Property EnableSSL() As Boolean
        Get
            Return mbEnableSSL
        End Get
        Set(ByVal Value As Boolean)
            mbEnableSSL = Value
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


    Public Property Body() As String
        Get
            Return msBody
        End Get
        Set(ByVal Value As String)
            msBody = Value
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
    Public Property UserPassword() As String
        Get
            Return msUserPassword
        End Get
        Set(ByVal Value As String)
            msUserPassword = Value
        End Set
    End Property


    Public Property Server() As String
        Get
            Return msServer
        End Get
        Set(ByVal Value As String)
            msServer = Value
        End Set
    End Property

    Public Property MailFrom() As String
        Get
            Return msMailFrom
        End Get
        Set(ByVal Value As String)
            msMailFrom = Value
        End Set
    End Property
    Public Property MailTo() As String
        Get
            Return msMailTo
        End Get
        Set(ByVal Value As String)
            msMailTo = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return msUserName
        End Get
        Set(ByVal Value As String)
            msUserName = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only opens and closes a TCP connection, with no SMTP exchange. Any failure, such as a name
    ''' that does not resolve or a refused port, is swallowed and returns False.
    ''' </summary>
    Public Function TestServerConnection(ByVal vsServerIP As String, Optional ByVal viServerPort As Integer = 25) As Boolean
        Try

            Dim tcpClientA As New System.Net.Sockets.TcpClient(vsServerIP, viServerPort)
            tcpClientA.Close()
            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Completes the message that AddHeader, AddAttach, AddAttachmentbyData and AddAltView filled
    ''' from the properties and sends it. Returns True only after Send completes. Any failure
    ''' returns False, the Boolean default, with the reason in vsError.
    ''' </summary>
    Public Function SendEmailMessage(ByRef vsError As String) As Boolean
        ' The client and message live outside the Try so that Finally can dispose them on every
        ' path.
        Dim oClient As New SmtpClient()
        Dim oMessage As MailMessage = moMailMsg

        Try
            ' From is always set. An empty or malformed MailFrom throws here, and the Catch
            ' reports it.
            oMessage.From = New MailAddress(msMailFrom)

            If Not String.IsNullOrEmpty(msMailTo) Then
                oMessage.To.Clear()
                ' MailAddressCollection.Add accepts a comma-separated list, so MailTo and CC may
                ' each name several recipients.
                oMessage.To.Add(msMailTo)
            End If
            If Not String.IsNullOrEmpty(msCC) Then
                oMessage.CC.Clear()
                oMessage.CC.Add(msCC)

            End If
            If Not String.IsNullOrEmpty(msReplyTo) Then
                oMessage.ReplyToList.Clear()
                oMessage.ReplyToList.Add(msReplyTo)
            End If

            ' This is the fallback that stays when BodyEncoding matches none of the cases below.
            oMessage.BodyEncoding = Encoding.Default

            oMessage.Subject = msSubject.Trim
            ' The body is trimmed at both ends and given one trailing line break. For example, "
            ' Hi  " is sent as "Hi" followed by CRLF.
            oMessage.Body = msBody.Trim & vbCrLf
            oMessage.Priority = MailPriority.Normal


            oMessage.IsBodyHtml = mbIsBodyHtml

            Select Case msBodyEncoding
                Case TEXT_ENCODING.TEXT_ASCII
                    oMessage.BodyEncoding = Encoding.ASCII
                Case TEXT_ENCODING.TEXT_BigEndianUnicode
                    oMessage.BodyEncoding = Encoding.BigEndianUnicode
                Case TEXT_ENCODING.TEXT_Default
                    oMessage.BodyEncoding = Encoding.Default
                Case TEXT_ENCODING.TEXT_Unicode
                    oMessage.BodyEncoding = Encoding.Unicode
                Case TEXT_ENCODING.TEXT_UTF32
                    oMessage.BodyEncoding = Encoding.UTF32
                Case TEXT_ENCODING.TEXT_UTF7
                    oMessage.BodyEncoding = Encoding.UTF7
                Case TEXT_ENCODING.TEXT_UTF8
                    oMessage.BodyEncoding = Encoding.UTF8
            End Select

            oClient.Host = msServer
            oClient.Port = miPort
            oClient.EnableSsl = mbEnableSSL

            ' Credentials are set even when UserName and UserPassword are empty, which sends an
            ' empty network credential rather than none.
            oClient.Credentials = New NetworkCredential(msUserName, msUserPassword)


            Dim attachmentFile As Attachment
            Dim vnAttachmentCount As Integer = 0
            If Not moAttachmentFiles Is Nothing Then

                ' With an empty list the upper bound is -1, so the loop body never runs.
                vnAttachmentCount = moAttachmentFiles.Count - 1
                For vnIndex As Integer = 0 To vnAttachmentCount
                    If (FileExists(CStr(moAttachmentFiles(vnIndex)))) Then
                        attachmentFile = New Attachment(CStr(moAttachmentFiles(vnIndex)))
                        oMessage.Attachments.Add(attachmentFile)

                    Else
                        ' The first missing path ends the send before anything goes out. Finally
                        ' still disposes the message along with any attachments already opened.
                        vsError = CStr(moAttachmentFiles(vnIndex) & " Does not exist.")
                        Return False
                    End If

                Next
            End If

            ' Without attachments the body goes out as the first view, which carries
            ' BodyTransferEncoding (Mono's MailMessage cannot set a body transfer encoding of its
            ' own). Beside an attachment it stays the Body: Mono's SmtpClient writes the views of a
            ' mixed message as a proper part only after a Body, and picks the body's encoding itself.
            If oMessage.Attachments.Count = 0 Then
                Dim oBodyView As AlternateView = AlternateView.CreateAlternateViewFromString(oMessage.Body, oMessage.BodyEncoding, If(mbIsBodyHtml, MediaTypeNames.Text.Html, MediaTypeNames.Text.Plain))
                ' The cast works only because TRANSFER_ENCODING's numbers equal the library
                ' enum's. Renumbering either enum would pick a different encoding.
                oBodyView.TransferEncoding = CType(msBodyTransferEncoding, System.Net.Mime.TransferEncoding)
                oMessage.AlternateViews.Insert(0, oBodyView)
                oMessage.Body = Nothing
            End If

            oClient.Send(oMessage)

            Return True
        Catch ex As Exception
            vsError = ex.Message

            ' The inner exception's full text is appended because SmtpClient failures often carry
            ' the socket or authentication cause there.
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.ToString) Then
                vsError = vsError & ". Inner Exception: " & ex.InnerException.ToString()
            End If
        Finally
            oMessage.Dispose()
            oMessage = Nothing
            oClient.Dispose()
            ' The next message starts clean.
            moMailMsg = New MailMessage


        End Try
    End Function

    ''' <summary>
    ''' A blank or whitespace-only path counts as missing. FileInfo.Exists is also False for a
    ''' directory path.
    ''' </summary>
    Private Function FileExists(ByVal vsFileFullPath As String) As Boolean
        If Trim(vsFileFullPath) = "" Then Return False

        Dim f As New FileInfo(vsFileFullPath)
        Return f.Exists
    End Function

    ''' <summary>
    ''' The header goes straight into the pending message, so it is sent with the next
    ''' SendEmailMessage and dropped afterwards. On an exception, Exit Function returns the default
    ''' False.
    ''' </summary>
    Public Function AddHeader(ByVal vsName As String, ByVal vsValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            moMailMsg.Headers.Add(vsName, vsValue)
            Return True
        Catch ex As Exception
            vsError = ex.Message
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Used by AddAttach. It returns False on failure without reporting why.
    ''' </summary>
    Private Function AddAttachment(ByVal vsAttachment As Attachment) As Boolean
        Try
            moMailMsg.Attachments.Add(vsAttachment)
            Return True
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Only records the path. A wrong path is found later, in SendEmailMessage. An empty string is
    ''' skipped but still returns True.
    ''' </summary>
    Public Function AddAttachment(ByVal vsFile As String) As Boolean


        Try

            If vsFile <> "" Then
                moAttachmentFiles.Add(vsFile)
            End If
            Return True
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Attaches text under vsAttachName with no file on disk. An empty string adds nothing and
    ''' returns True.
    ''' </summary>
    Public Function AddAttachmentbyData(ByVal vsAttachString As String, ByVal vsAttachName As String, Optional ByRef vsError As String = "") As Boolean
        Try
            If vsAttachString <> "" Then
                ' Encoding.ASCII turns each non-ASCII character into '?', so only 7-bit text
                ' survives unchanged.
                Dim bytes() As Byte = Encoding.ASCII.GetBytes(vsAttachString)
                ' The stream is not closed here. The Attachment reads it at send time and is
                ' disposed with the message.
                Dim ms As New MemoryStream(bytes)
                Dim attachmentData As New Attachment(ms, vsAttachName)
                moMailMsg.Attachments.Add(attachmentData)
            End If
            Return True
        Catch ex As Exception
            vsError = ex.Message
            Exit Function
        End Try
    End Function

    Public Function AddAttach(ByVal voAttach As Attach, Optional ByRef vsError As String = "") As Boolean
        Try
            ' At least one content source is required. The error is returned before any Attachment
            ' is created.
            If String.IsNullOrEmpty(voAttach.Body) And IsNothing(voAttach.ContentStream) And String.IsNullOrEmpty(voAttach.Filepath) Then
                vsError = "Enter a valid file attachement such as ContentStrteam or Filepath or Body text."
                Return False
            End If

            Dim attachmentFile As Attachment
            ' Both sides of And are evaluated, so Body and Attachname must not be Nothing here.
            ' Body text is used only when a name is also given. Otherwise the code falls through
            ' to ContentStream and then to Filepath, and an empty Filepath makes the constructor
            ' throw into the Catch.
            If voAttach.Body.Length > 0 And voAttach.Attachname.Length > 0 Then
                attachmentFile = Attachment.CreateAttachmentFromString(voAttach.Body, voAttach.Attachname)
            ElseIf Not IsNothing(voAttach.ContentStream) Then
                Dim ms As Stream = New MemoryStream(voAttach.ContentStream)
                attachmentFile = New Attachment(ms, voAttach.Attachname)
            Else
                attachmentFile = New Attachment(voAttach.Filepath)
            End If

            ' Replaces the type the constructor inferred from the name or path only when
            ' AddContentType was called on the descriptor.
            If Not IsNothing(voAttach.Contentype) Then attachmentFile.ContentType = voAttach.Contentype

            ' An untouched Attach holds 0 and so gets QuotedPrintable. Values outside the enum
            ' leave the Attachment's own default.
            Select Case voAttach.TransferEncoding
                Case Attach.TRANSFER_ENCODING.Base64
                    attachmentFile.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                Case Attach.TRANSFER_ENCODING.QuotedPrintable
                    attachmentFile.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
                Case Attach.TRANSFER_ENCODING.SevenBit
                    attachmentFile.TransferEncoding = System.Net.Mime.TransferEncoding.SevenBit
                Case Attach.TRANSFER_ENCODING.Unknown
                    attachmentFile.TransferEncoding = System.Net.Mime.TransferEncoding.Unknown
            End Select

            ' A content id lets an HTML view reference this part, for example an inline image,
            ' through a "cid:" link.
            If Not String.IsNullOrEmpty(voAttach.ContentId) Then attachmentFile.ContentId = voAttach.ContentId

            ' Errors from this call come back only as its return value, which is not checked, so
            ' True can be returned even when the add failed.
            AddAttachment(attachmentFile)
            Return True
        Catch ex As Exception
            vsError = ex.Message
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Friend keeps the raw AlternateView overload out of the COM interface. COM callers go through
    ''' AddAltView.
    ''' </summary>
    Friend Function AddAlternateView(ByVal vsAlternateView As AlternateView, Optional ByRef vsError As String = "") As Boolean
        Try
            moMailMsg.AlternateViews.Add(vsAlternateView)
            Return True
        Catch ex As Exception
            vsError = ex.Message
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Converts the descriptor into an AlternateView and appends it to the pending message. With no
    ''' attachments, SendEmailMessage later inserts the body view ahead of these.
    ''' </summary>
    Public Function AddAltView(ByVal voAltView As AltView, Optional ByRef vsError As String = "") As Boolean
        Try
            ' A Body left at Nothing makes this factory throw, and the message comes back through
            ' vsError.
            Dim oAlternateView As AlternateView = AlternateView.CreateAlternateViewFromString(voAltView.Body)

            If Not IsNothing(voAltView.Contentype) Then oAlternateView.ContentType = voAltView.Contentype

            ' A descriptor left unset holds 0, which selects QuotedPrintable here.
            Select Case voAltView.TransferEncoding
                Case TRANSFER_ENCODING.Base64
                    oAlternateView.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                Case TRANSFER_ENCODING.QuotedPrintable
                    oAlternateView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
                Case TRANSFER_ENCODING.SevenBit
                    oAlternateView.TransferEncoding = System.Net.Mime.TransferEncoding.SevenBit
                Case TRANSFER_ENCODING.Unknown
                    oAlternateView.TransferEncoding = System.Net.Mime.TransferEncoding.Unknown
            End Select

            If Not String.IsNullOrEmpty(voAltView.ContentId) Then oAlternateView.ContentId = voAltView.ContentId

            AddAlternateView(oAlternateView)
            Return True
        Catch ex As Exception
            vsError = ex.Message
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file and returns its Base64 text through vsReturnValue. On failure vsError
    ''' gets the full exception text, stack included, and the function returns False.
    ''' </summary>
    Public Function ConvertFileToBase64(ByVal vsFileName As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try
            If My.Computer.FileSystem.FileExists(vsFileName) Then
                Dim Content() As Byte
                ' FileStream with only a FileMode opens the file for reading and writing, so a
                ' read-only or locked file ends up in the Catch.
                Using fs As New FileStream(vsFileName, FileMode.Open)
                    Dim reader As New BinaryReader(fs)
                    ' CInt throws an overflow for files longer than Int32.MaxValue bytes, and that
                    ' too is reported through vsError.
                    Content = reader.ReadBytes(CInt(fs.Length))
                    vsReturnValue = Convert.ToBase64String(Content)
                    fs.Close()
                End Using
            Else
                Throw New Exception("File not found: " & vsFileName)
            End If

            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
    End Function
    Public Function ConvertStringToBase64(ByVal vsTextString As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try

            ' The text is encoded as UTF-8 before Base64. For example, "Hi" gives bytes 0x48 0x69,
            ' which becomes "SGk=".
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(vsTextString)
            vsReturnValue = Convert.ToBase64String(bytes)

            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
    End Function

    Public Function ConvertBase64ToString(ByVal vsBase64String As String, ByRef vsReturnValue As String, Optional ByRef vsError As String = "") As Boolean
        Try


            ' Malformed Base64 throws a FormatException into the Catch. Decoded bytes that are not
            ' valid UTF-8 become replacement characters instead of an error.
            Dim bytes() As Byte = Convert.FromBase64String(vsBase64String)
            vsReturnValue = System.Text.Encoding.UTF8.GetString(bytes)

            Return True
        Catch ex As Exception
            vsError = ex.ToString
        End Try
    End Function

End Class
