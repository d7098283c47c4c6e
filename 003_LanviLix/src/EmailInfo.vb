' EmailInfo is a COM-visible container for one email's parts: its From, To, Date and Subject text,
' the raw header, one EmailItem for the message body, and arrays of EmailItem for alternate views
' and attachments. The setters do not keep the two count properties in step; each count is worked
' out from its array on every read. So replacing an array through its property is enough to update
' the matching count.
Option Strict Off
Option Explicit On

<ComClass(EmailInfo.ClassId, EmailInfo.InterfaceId, EmailInfo.EventsId)> Public Class EmailInfo

#Region "COM GUIDs"
	''' <summary>
	''' ComClass registers the class, its interface and its events under these fixed identifiers, so
	''' COM clients already bound to them stop working if they change.
	''' </summary>
	Public Const ClassId As String = "FB2AC3BC-7618-11E2-AD35-62876188709B"
	Public Const InterfaceId As String = "07FFBC46-7619-11E2-923A-72876188709B"
	Public Const EventsId As String = "13EF5A2A-7619-11E2-B5CA-7D876188709B"
#End Region

	'Holds email-specific information
	Private msFromData As String = Nothing
	Private msToData As String = Nothing
	Private msDateData As String = Nothing
	Private msSubjectData As String = Nothing
	Private msHeader As String = Nothing
	''' <summary>
	''' The body starts as an empty EmailItem, so MessageBody is not Nothing until a caller assigns
	''' Nothing to it.
	''' </summary>
	Private moMessageBody As New EmailItem
	Private msAlternateViews() As EmailItem
	Private msAttachments() As EmailItem
	'These are here in case the array functions are giving you a headache
	Private msAttachCount As Integer = 0
	Private msAltViewCount As Integer = 0
	Public ReadOnly Property AltViewCount() As Integer
		Get
			' The cached count is rewritten on each read: a three-element array gives 3, and an
			' array left as Nothing gives 0.
			If Not (AlternateViews Is Nothing) Then
                msAltViewCount = AlternateViews.Count()
			Else
                msAltViewCount = 0
			End If
			AltViewCount = msAltViewCount
		End Get
	End Property
	''' <summary>
	''' Follows the same rule as AltViewCount, using the Attachments array.
	''' </summary>
	Public ReadOnly Property AttachCount() As Integer
		Get
			If Not (Attachments Is Nothing) Then
                msAttachCount = Attachments.Count()
			Else
                msAttachCount = 0
			End If
			AttachCount = msAttachCount
		End Get
	End Property
	
	Public Property Attachments() As EmailItem()
		Get
			Attachments = msAttachments
		End Get
		Set(ByVal Value As EmailItem())
			msAttachments = Value
		End Set
	End Property
	
	Public Property AlternateViews() As EmailItem()
		Get
			AlternateViews = msAlternateViews
		End Get
		Set(ByVal Value As EmailItem())
			msAlternateViews = Value
		End Set
	End Property
	
	Public Property MessageBody() As EmailItem
		Get
			MessageBody = moMessageBody
		End Get
		Set(ByVal Value As EmailItem)
			moMessageBody = Value
		End Set
	End Property
	
	Public Property Header() As String
		Get
			Header = msHeader
		End Get
		Set(ByVal Value As String)
			msHeader = Value
		End Set
	End Property
	
	Public Property SubjectData() As String
		Get
			SubjectData = msSubjectData
		End Get
		Set(ByVal Value As String)
			msSubjectData = Value
		End Set
	End Property
	
	Public Property DateData() As String
		Get
			DateData = msDateData
		End Get
		Set(ByVal Value As String)
			msDateData = Value
		End Set
	End Property
	
	Public Property ToData() As String
		Get
			ToData = msToData
		End Get
		Set(ByVal Value As String)
			msToData = Value
		End Set
	End Property
	
	Public Property FromData() As String
		Get
			FromData = msFromData
		End Get
		Set(ByVal Value As String)
			msFromData = Value
		End Set
	End Property
End Class
