' Shared state for the service. It holds the one Logger and Email pair that every logging call
' uses, a debug flag, and a list of delivery settings together with a current entry.
Imports LanviLix

Module modServiceGlobals


    Public moLog As New Logger
    Public moMail As New Email()
    Public mbDebugMode As Boolean

    Public maDelivery As New ArrayList
    Public moDelivery As Delivery

    Public Enum DatabaseBrand
        DB_SQL_SERVER = 1
        DB_ORACLE = 2
        DB_SQLBASE = 3
        DB_ACCESS = 4
        DB_ORACLEB = 5
    End Enum

    Public Structure Delivery
        Public DeliveryMethod As String
        Public Hostname As String
        Public Passive As Boolean
        Public Password As String
        Public RemoteFolder As String
        Public UserName As String
    End Structure


    Public Function DirectoryAdjust(vsPath As String) As String
        ' "reports" becomes "/reports"; "/reports" stays as it is.
        Return IIf(vsPath.StartsWith("/"), "", "/") & vsPath
    End Function


End Module
