' RF_Event holds one event record: its own EventID, application and process IDs, a sequence
' number, a description, an event type, an icon file, next and alternate event IDs, a rule string
' and three update strings. Every numeric field is a Short, and each property stores and returns
' its field with no checks. Events.Add fills all thirteen properties when it creates an event.
Option Strict Off
Option Explicit On

Public Class RF_Event
	'local variable(s) to hold property value(s)
	Private mvarEventID As Short 'local copy
	Private mvarApplicationID As Short 'local copy
	Private mvarProcessID As Short 'local copy
	''' <summary>
	''' As a Short, this and the other numeric fields hold only -32768 to 32767; under Option Strict
	''' Off a wider value assigned to them is narrowed at run time and fails if it is out of that
	''' range.
	''' </summary>
	Private mvarEventSeq As Short 'local copy
	Private mvarEventDesc As String 'local copy
	Private mvarEventType As Short 'local copy
	Private mvarIconFile As String 'local copy
	Private mvarNextEventID As Short 'local copy
	Private mvarAltEventID As Short 'local copy
	Private mvarEventRule As String 'local copy
	Private mvarUpdate1 As String 'local copy
	Private mvarUpdate2 As String 'local copy
	Private mvarUpdate3 As String 'local copy
	
	
	Public Property EventID() As Short
		Get
			EventID = mvarEventID
		End Get
		Set(ByVal Value As Short)
			mvarEventID = Value
		End Set
	End Property
	
	
	Public Property ApplicationID() As Short
		Get
			ApplicationID = mvarApplicationID
		End Get
		Set(ByVal Value As Short)
			mvarApplicationID = Value
		End Set
	End Property
	
	
	Public Property ProcessID() As Short
		Get
			ProcessID = mvarProcessID
		End Get
		Set(ByVal Value As Short)
			mvarProcessID = Value
		End Set
	End Property
	
	
	Public Property EventSeq() As Short
		Get
			EventSeq = mvarEventSeq
		End Get
		Set(ByVal Value As Short)
			mvarEventSeq = Value
		End Set
	End Property
	
	
	Public Property EventDesc() As String
		Get
			EventDesc = mvarEventDesc
		End Get
		Set(ByVal Value As String)
			mvarEventDesc = Value
		End Set
	End Property
	
	
	Public Property EventType() As Short
		Get
			EventType = mvarEventType
		End Get
		Set(ByVal Value As Short)
			mvarEventType = Value
		End Set
	End Property
	
	
	Public Property IconFile() As String
		Get
			IconFile = mvarIconFile
		End Get
		Set(ByVal Value As String)
			mvarIconFile = Value
		End Set
	End Property
	
	
	Public Property NextEventID() As Short
		Get
			NextEventID = mvarNextEventID
		End Get
		Set(ByVal Value As Short)
			mvarNextEventID = Value
		End Set
	End Property
	
	
	Public Property AltEventID() As Short
		Get
			AltEventID = mvarAltEventID
		End Get
		Set(ByVal Value As Short)
			mvarAltEventID = Value
		End Set
	End Property
	
	
	Public Property EventRule() As String
		Get
			EventRule = mvarEventRule
		End Get
		Set(ByVal Value As String)
			mvarEventRule = Value
		End Set
	End Property
	
	
	Public Property Update1() As String
		Get
			Update1 = mvarUpdate1
		End Get
		Set(ByVal Value As String)
			mvarUpdate1 = Value
		End Set
	End Property
	
	
	Public Property Update2() As String
		Get
			Update2 = mvarUpdate2
		End Get
		Set(ByVal Value As String)
			mvarUpdate2 = Value
		End Set
	End Property
	
	
	Public Property Update3() As String
		Get
			Update3 = mvarUpdate3
		End Get
		Set(ByVal Value As String)
			mvarUpdate3 = Value
		End Set
	End Property
	
End Class
