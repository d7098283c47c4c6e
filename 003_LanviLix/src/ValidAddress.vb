' Holds a pair of strings, Method and MethodAddr. Each property only stores and returns its own
' private field, with no checks.
Option Strict On
Option Explicit On

Public Class ValidAddress
  Private mvarMethod As String 'local copy
  Private mvarMethodAddr As String 'local copy
  Public Property Method() As String
    Get
      Method = mvarMethod
    End Get
    Set(value As String)
      mvarMethod = value
    End Set
  End Property

  Public Property MethodAddr() As String
    Get
      MethodAddr = mvarMethodAddr
    End Get
    Set(value As String)
      mvarMethodAddr = value
    End Set
  End Property

End Class
