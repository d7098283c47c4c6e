' Holds one POP3 mail's number, size, fetch state and text for COM callers, plus an error type for
' POP3 failures.
Option Strict Off
Option Explicit On

'    Simple (MS Outlook) structure for the
'    available fields when referencing emails
'
<Microsoft.VisualBasic.ComClass("A16429D7-2391-438e-A6EC-861F740419C4", "7190A44F-2982-4edb-A1BC-EEA79066C3D6", "164B0BA6-FEB9-48fa-86CE-CF82924C6748")> Public Class POP3Message
    Public MailID As Integer = 0 'MailID
    Public ByteCount As Integer = 0 'ByteCount
    Public Retrieved As Boolean = False
    Public Message As String = Nothing

    ''' <summary>
    ''' These match the GUIDs passed to the ComClass attribute above, giving COM the class,
    ''' interface and events identities.
    ''' </summary>
    Public Const ClassId As String = "A16429D7-2391-438e-A6EC-861F740419C4"
    Public Const InterfaceId As String = "7190A44F-2982-4edb-A1BC-EEA79066C3D6"
    Public Const EventsId As String = "164B0BA6-FEB9-48fa-86CE-CF82924C6748"

    ''' <summary>
    ''' Returns Nothing until Message is assigned.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Message
    End Function
End Class

''' <summary>
''' Being Friend, only this assembly can name it.
''' </summary>
Friend Class POP3Exception
    Inherits System.ApplicationException
    Public Sub New(ByVal str As String)
        MyBase.New(str)
    End Sub
End Class
