Option Strict Off
Option Explicit On

''' <summary>
''' Wraps one field name string so it can be held in Fields.
''' </summary>
Public Class RF_Field
	'local variable(s) to hold property value(s)
	Private mvarField As String 'local copy
    Public Property Field() As String
        Get
            Field = mvarField
        End Get
        Set(ByVal Value As String)
            mvarField = Value
        End Set
    End Property

End Class
