' QueueRecord holds one queue entry: an event ID, the queue type, the request status, number and
' type, an exception code and an optional supplier send date. Each property stores and returns its
' field unchanged, with no checks. QueueRecords.Add fills every one of them when it creates a
' record.
Option Strict Off
Option Explicit On

Public Class QueueRecord
	'local variable(s) to hold property value(s)
	Private mvarEventID As Integer 'local copy
	Private mvarQueueType As String 'local copy
	Private mvarRequestStatus As String 'local copy
	Private mvarRequestNumber As String 'local copy
	Private mvarRequestType As String 'local copy
	Private mvarExceptionCode As String 'local copy
	''' <summary>
	''' Nullable so a record can carry no supplier date at all; Nothing here means no date, and
	''' HasValue tells that case apart from any real date.
	''' </summary>
	Private mvarSupplierDateSent As Date? 'local copy
    
    Public Property EventID() As Integer
        Get
            EventID = mvarEventID
        End Get
        Set(ByVal Value As Integer)
            mvarEventID = Value
        End Set
    End Property


    Public Property QueueType() As String
        Get
            QueueType = mvarQueueType
        End Get
        Set(ByVal Value As String)
            mvarQueueType = Value
        End Set
    End Property


    Public Property RequestStatus() As String
        Get
            RequestStatus = mvarRequestStatus
        End Get
        Set(ByVal Value As String)
            mvarRequestStatus = Value
        End Set
    End Property


    Public Property RequestNumber() As String
        Get
            RequestNumber = mvarRequestNumber
        End Get
        Set(ByVal Value As String)
            mvarRequestNumber = Value
        End Set
    End Property


    Public Property RequestType() As String
        Get
            RequestType = mvarRequestType
        End Get
        Set(ByVal Value As String)
            mvarRequestType = Value
        End Set
    End Property


    Public Property ExceptionCode() As String
        Get
            ExceptionCode = mvarExceptionCode
        End Get
        Set(ByVal Value As String)
            mvarExceptionCode = Value
        End Set
    End Property


    Public Property SupplierDateSent() As Date?
        Get
            SupplierDateSent = mvarSupplierDateSent
        End Get
        Set(ByVal Value As Date?)
            mvarSupplierDateSent = Value
        End Set
    End Property
	
End Class
