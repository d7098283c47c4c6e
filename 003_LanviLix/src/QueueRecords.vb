' QueueRecords is an ordered collection of QueueRecord objects on a Visual Basic Collection, using
' the same two ways of enumerating as Events. GetEnumerator gives each For Each its own
' enumerator, while MoveNext, Current and Reset share mEnum, created on the first MoveNext or
' Reset. Add builds and stores a record from its arguments, and Count reports how many records
' have been added.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Public Class QueueRecords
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
			Current = mEnum.Current
		End Get
	End Property
	
	Public ReadOnly Property Count() As Integer
		Get
			Count = mCol.Count
		End Get
	End Property
	
	Public Sub New()
		mCol = New Collection
	End Sub
	
	
	Public Function Add(ByRef EventID As Short, ByRef QueueType As String, ByRef RequestStatus As String, ByRef RequestNumber As String, ByRef RequestType As String, ByRef ExceptionCode As String, ByRef SupplierDateSent As Date?, Optional ByRef sKey As String = "") As QueueRecord
		'create a new object
		Dim objNewMember As QueueRecord
		objNewMember = New QueueRecord
		
		
		'set the properties passed into the method
		objNewMember.EventID = EventID
		objNewMember.QueueType = QueueType
		objNewMember.RequestStatus = RequestStatus
		objNewMember.RequestNumber = RequestNumber
		objNewMember.RequestType = RequestType
		objNewMember.ExceptionCode = ExceptionCode
		objNewMember.SupplierDateSent = SupplierDateSent
		
		
		' Without a key, the record can be reached only by enumeration; a duplicate key makes
		' Collection.Add throw, and the record is not stored.
		If String.IsNullOrEmpty(sKey) Then
			mCol.Add(objNewMember)
		Else
			mCol.Add(objNewMember, sKey)
		End If
		
		'return the object created
		Add = objNewMember
		
	End Function
	
End Class
