' Fields is an ordered collection of RF_Field objects on a Visual Basic Collection, with the same
' enumeration design as Events. GetEnumerator returns a fresh enumerator for each For Each, while
' MoveNext, Current and Reset share mEnum, created on the first MoveNext or Reset. Add wraps one
' field string in a new RF_Field.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Public Class Fields
	Implements System.Collections.IEnumerable, System.Collections.IEnumerator
	
	Dim mCol As Collection
	' The one position that MoveNext, Current and Reset share.
	Dim mEnum As System.Collections.IEnumerator
	
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		GetEnumerator = mCol.GetEnumerator
	End Function
	
	Public Overloads ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
		Get
			Current = mEnum.Current
		End Get
	End Property
	
	Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
		If mEnum Is Nothing Then Reset()
		MoveNext = mEnum.MoveNext
	End Function
	
	Public Sub Reset() Implements System.Collections.IEnumerator.Reset
		mEnum = GetEnumerator()
	End Sub
	
	Public Sub New()
		mCol = New Collection
	End Sub
	
	
	Public Function Add(ByVal Field As String, Optional ByVal sKey As String = "") As RF_Field
		'create a new object
		Dim objNewMember As RF_Field
		objNewMember = New RF_Field
		
		
		'set the properties passed into the method
		objNewMember.Field = Field
		
		
		' An empty or Nothing key adds the item without a key; a key already present makes
		' Collection.Add throw.
		If String.IsNullOrEmpty(sKey) Then
			mCol.Add(objNewMember)
		Else
			mCol.Add(objNewMember, sKey)
		End If
		
		'return the object created
		Add = objNewMember
		
	End Function
	
End Class
