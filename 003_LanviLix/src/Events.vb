' Events is an ordered collection of RF_Event objects built on a Visual Basic Collection. Add
' copies its arguments into a new RF_Event and appends it, and the two Item overloads fetch an
' event by position or by EventID text. GetEnumerator hands out a fresh enumerator each time, so
' each For Each loop runs on its own. MoveNext, Current and Reset instead share the single mEnum,
' which MoveNext creates on first use.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Public Class Events
	Implements System.Collections.IEnumerable, System.Collections.IEnumerator
	
	Dim mCol As Collection
	' The one position that MoveNext, Current and Reset share.
	Dim mEnum As System.Collections.IEnumerator
	
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		GetEnumerator = mCol.GetEnumerator
	End Function
	
	Public Sub Reset() Implements System.Collections.IEnumerator.Reset
		mEnum = GetEnumerator()
	End Sub
	
	Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
		If mEnum Is Nothing Then Reset()
		MoveNext = mEnum.MoveNext
	End Function
	
	Public Overloads ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
		Get
			' Current must be read only after MoveNext or Reset has created mEnum.
			Current = mEnum.Current
		End Get
	End Property
	
	Public Sub New()
		mCol = New Collection
	End Sub
	
	
	Public Function Add(ByRef EventID As Short, ByRef ApplicationID As Short, ByRef ProcessID As Short, ByRef EventSeq As Short, ByRef EventDesc As String, ByRef EventType As Short, ByRef IconFile As String, ByRef NextEventID As Short, ByRef AltEventID As Short, ByRef EventRule As String, ByRef Update1 As String, ByRef Update2 As String, ByRef Update3 As String, Optional ByRef sKey As String = "") As RF_Event
		'create a new object
		Dim objNewMember As RF_Event
		objNewMember = New RF_Event
		
		
		'set the properties passed into the method
		objNewMember.EventID = EventID
		objNewMember.ApplicationID = ApplicationID
		objNewMember.ProcessID = ProcessID
		objNewMember.EventSeq = EventSeq
		objNewMember.EventDesc = EventDesc
		objNewMember.EventType = EventType
		objNewMember.IconFile = IconFile
		objNewMember.NextEventID = NextEventID
		objNewMember.AltEventID = AltEventID
		objNewMember.EventRule = EventRule
		objNewMember.Update1 = Update1
		objNewMember.Update2 = Update2
		objNewMember.Update3 = Update3
		
		
		' A non-empty key is stored as the Collection key; adding a second item under a key
		' already in use makes Collection.Add throw, and the new object is not stored.
		If String.IsNullOrEmpty(sKey) Then
			mCol.Add(objNewMember)
		Else
			mCol.Add(objNewMember, sKey)
		End If
		
		'return the object created
		Add = objNewMember
		
	End Function
	
	
	Default Public ReadOnly Property Item(ByVal index As Integer) As RF_Event
		Get
			' Positions follow Collection numbering, which starts at 1.
			Item = mCol.Item(index)
		End Get
	End Property
	
	
	''' <summary>
	''' This overload ignores the Collection keys and searches every item in order for the first
	''' whose EventID text equals key exactly: EventID 12 matches "12" but not "012", and no match
	''' gives Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal key As String) As RF_Event
		Get
			'used when referencing an element in the collection by its EventID
            For Each obj As RF_Event In mCol
                If obj.EventID.ToString() = key Then
                    Return obj
                End If
            Next
            Return Nothing
		End Get
	End Property
	
End Class
