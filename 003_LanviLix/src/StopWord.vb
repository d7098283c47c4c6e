' Keeps a list of StopWord objects, each holding one string, in an internal Visual Basic
' Collection. Add wraps the string in a new StopWord and stores it, with or without a key. For
' Each loops use GetEnumerator, which returns a new enumerator over that collection on every call.
' The class's own MoveNext, Current and Reset instead share one stored position in mEnum.
Option Explicit On

Public Class StopWords

  Implements IEnumerable
  Implements IEnumerator

  Dim mCol As New Collection
  ' The one position that MoveNext, Current and Reset share.
  Dim mEnum As IEnumerator

  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return mCol.GetEnumerator
  End Function
  Public ReadOnly Property Current As Object Implements IEnumerator.Current
    Get
      ' mEnum stays Nothing until MoveNext or Reset has run, so Current must not be read before
      ' MoveNext.
      Return mEnum.Current()
    End Get
  End Property

  Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
    If mEnum Is Nothing Then Reset()
    Return mEnum.MoveNext()
  End Function

  Public Sub Reset() Implements IEnumerator.Reset
    mEnum = GetEnumerator()
  End Sub

  Public Function Add(ByRef StopWord As String, Optional ByRef sKey As String = "") As StopWord
    'create a new object
    Dim objNewMember As StopWord
    objNewMember = New StopWord

    'set the properties passed into the method
    objNewMember.StopWord = StopWord

    ' With an empty key the item is stored without a key and can be reached only by index or
    ' enumeration; a key already in the collection makes Collection.Add throw.
    If sKey = "" Then
      mCol.Add(objNewMember)
    Else
      mCol.Add(objNewMember, sKey)
    End If

    'return the object created
    Add = objNewMember
    objNewMember = Nothing

  End Function

End Class

Public Class StopWord
  Private mvarStopWord As String ' local copy

  Public Property StopWord() As String
    Get
      StopWord = mvarStopWord
    End Get
    Set(value As String)
      mvarStopWord = value
    End Set
  End Property

End Class
