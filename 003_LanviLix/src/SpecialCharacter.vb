Public Class SpecialCharacter
    Private mvarSpecialCharacter As String
    Public Property c As String
        Get
            Return mvarSpecialCharacter
        End Get
        Set(value As String)
            mvarSpecialCharacter = value
        End Set
    End Property
End Class

Public Class SpecialCharacters

    Implements IEnumerable
    Implements IEnumerator 'to be able to move through the collection in a "foreach"

    Private mCol As New Collection
    ' The one position that MoveNext, Current and Reset share.
    Private mEnum As IEnumerator
    Public Function Add(SpecialCharacter As String, Optional sKey As String = "") As SpecialCharacter
        ' create a new object
        Dim objNewMember As New SpecialCharacter

        ' set the properties passed into the method
        objNewMember.c = SpecialCharacter

        ' A null or empty key adds the item without a key. A key already in the collection makes
        ' Collection.Add throw, so keys must be unique.
        If String.IsNullOrEmpty(sKey) Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If


        ' return the object created
        Return objNewMember
    End Function

#Region " IEnumerator "
    ''' <summary>
    ''' For Each walks the underlying Collection's own enumerator, which yields items in the order
    ''' they were added.
    ''' </summary>
    Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function
    Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        If mEnum Is Nothing Then Reset()
        Return mEnum.MoveNext
    End Function
    Sub Reset() Implements IEnumerator.Reset
        mEnum = GetEnumerator()
    End Sub
    ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            Return mEnum.Current
        End Get
    End Property
#End Region

End Class
