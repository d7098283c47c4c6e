' EmailItem is a COM-visible record for one part of an email, such as the body, an alternate view
' or an attachment. It holds the content type, the data that goes with that type, a flag saying
' whether that data is a file name, the content encoding and the body text. Apart from
' ContentBody, each property stores and returns its field unchanged.
Option Strict Off
Option Explicit On

<ComClass(EmailItem.ClassId, EmailItem.InterfaceId, EmailItem.EventsId)> Public Class EmailItem

#Region "COM GUIDs"
	Public Const ClassId As String = "d646448f-211c-445e-86b9-a07c6e71c21d"
	Public Const InterfaceId As String = "a7790750-c237-4ee1-be13-9b4605a8d2d5"
	Public Const EventsId As String = "3e30ec8a-139f-4b9d-b901-13d00cb744bd"
#End Region

	'Holds information about attachments and alternate views
	Private msContentType As String = Nothing
	Private msContentTypeData As String = Nothing
	Private mbContentTypeDataIsFilename As Boolean = False
	Private msContentEncoding As String = Nothing
	Private msContentBody As String = Nothing
	
	Public Property ContentEncoding() As String
		Get
			ContentEncoding = msContentEncoding
		End Get
		Set(ByVal Value As String)
			msContentEncoding = Value
		End Set
	End Property
	
	Public Property ContentBody() As String
		Get
            ' A body never set, or set to Nothing, is replaced by an empty string on read and kept
            ' that way, so callers can use the text without a Nothing check.
            If msContentBody Is Nothing Then
                msContentBody = ""
            End If
			ContentBody = msContentBody
		End Get
		Set(ByVal Value As String)
			msContentBody = Value
		End Set
	End Property
	
	Public Property ContentTypeDataIsFilename() As Boolean
		Get
			ContentTypeDataIsFilename = mbContentTypeDataIsFilename
		End Get
		Set(ByVal Value As Boolean)
			mbContentTypeDataIsFilename = Value
		End Set
	End Property
	
	Public Property ContentType() As String
		Get
			ContentType = msContentType
		End Get
		Set(ByVal Value As String)
			msContentType = Value
		End Set
	End Property
	
	Public Property ContentTypeData() As String
		Get
			ContentTypeData = msContentTypeData
		End Get
		Set(ByVal Value As String)
			msContentTypeData = Value
		End Set
	End Property
End Class
