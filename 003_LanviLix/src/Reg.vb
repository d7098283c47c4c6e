' Reg wraps the Microsoft.Win32 registry API: its read-only properties return the root keys, and
' each method takes a parent key plus a subkey path. The parent can be one of those roots or any
' open RegistryKey. Every method turns exceptions, such as denied access, into a False result
' instead of letting them reach the caller. Each subkey a method opens is closed in a Finally
' block or straight after use, so no handle stays open however the call ends.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32

Public Class Reg
    Public ReadOnly Property HKeyLocalMachine() As RegistryKey
        Get
            HKeyLocalMachine = Registry.LocalMachine
        End Get
    End Property

    Public ReadOnly Property HkeyClassesRoot() As RegistryKey
        Get
            HkeyClassesRoot = Registry.ClassesRoot
        End Get
    End Property

    Public ReadOnly Property HKeyCurrentUser() As RegistryKey
        Get
            HKeyCurrentUser = Registry.CurrentUser
        End Get
    End Property

    Public ReadOnly Property HKeyUsers() As RegistryKey
        Get
            HKeyUsers = Registry.Users
        End Get
    End Property

    Public ReadOnly Property HKeyCurrentConfig() As RegistryKey
        Get
            HKeyCurrentConfig = Registry.CurrentConfig
        End Get
    End Property

    Public ReadOnly Property HKeyDynData() As RegistryKey
        Get
            ' Returns the performance-data root, Registry.PerformanceData.
            HKeyDynData = Registry.PerformanceData
        End Get
    End Property

    Public Function WriteValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, _
                               ByVal ValueName As String, ByVal Value As Object) As Boolean
        Dim theSubKey As RegistryKey = Nothing
        Try
            ' The key is opened writable, and a missing key is created with CreateSubKey, which
            ' also returns it writable. SetValue then picks the stored kind from the value's type,
            ' so an Integer is written as a DWORD and a String as a string value.
            theSubKey = ParentKey.OpenSubKey(SubKey, True)
            If theSubKey Is Nothing Then theSubKey = ParentKey.CreateSubKey(SubKey)
            theSubKey.SetValue(ValueName, Value)
            WriteValue = True
        Catch Ex As Exception
            WriteValue = False
        Finally
            If theSubKey IsNot Nothing Then theSubKey.Close()
        End Try
    End Function

    Public Function ReadValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, _
                              ByVal ValueName As String, ByRef Value As Object) As Boolean
        Dim theSubKey As RegistryKey = Nothing
        Try
            ' Opened for reading only, so a key that is readable but not writable is read too.
            theSubKey = ParentKey.OpenSubKey(SubKey)
            If theSubKey Is Nothing Then Throw New Exception("The registry key does not exist")
            ' A missing value name gives Nothing and the method still returns True, so True means
            ' only that the subkey exists; on False, Value keeps what the caller passed in.
            Value = theSubKey.GetValue(ValueName)
            ReadValue = True
        Catch Ex As Exception
            ReadValue = False

        Finally
            If theSubKey IsNot Nothing Then theSubKey.Close()
        End Try
    End Function

    Public Function DeleteValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, _
                                ByVal ValueName As String) As Boolean
        Dim theSubKey As RegistryKey = Nothing
        Try
            theSubKey = ParentKey.OpenSubKey(SubKey, True)
            If Not theSubKey Is Nothing Then
                ' A value name that is not present makes DeleteValue throw, and the Catch turns
                ' that into False.
                theSubKey.DeleteValue(ValueName)
                DeleteValue = True
            Else
                DeleteValue = False
            End If
        Catch Ex As Exception
            DeleteValue = False
        Finally
            If theSubKey IsNot Nothing Then theSubKey.Close()
        End Try
    End Function

    Public Function DeleteSubKey(ByVal ParentKey As RegistryKey, ByVal SubKey As String) As Boolean
        Try
            ' With the second argument False, a subkey that does not exist counts as deleted and
            ' returns True; a subkey that still has child subkeys throws, which gives False.
            ParentKey.DeleteSubKey(SubKey, False)
            DeleteSubKey = True
        Catch Ex As Exception
            DeleteSubKey = False
        End Try
    End Function

    Public Function CreateSubKey(ByVal ParentKey As RegistryKey, ByVal SubKey As String) As Boolean
        Try
            ' The key is opened or created and its handle closed at once, so an existing subkey
            ' also returns True.
            ParentKey.CreateSubKey(SubKey).Close()
            CreateSubKey = True
        Catch Ex As Exception
            CreateSubKey = False
        End Try
    End Function

    Public Function GetAllSubKeys(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByRef strSubKeys As String()) As Boolean
        Dim TheKey As RegistryKey = Nothing
        Try
            TheKey = ParentKey.OpenSubKey(SubKey)
            If Not TheKey Is Nothing Then
                ' Only the names of the immediate children are returned; strSubKeys is left
                ' untouched when the result is False.
                strSubKeys = TheKey.GetSubKeyNames
                GetAllSubKeys = True
            Else
                GetAllSubKeys = False
            End If
        Catch Ex As Exception
            GetAllSubKeys = False
        Finally
            If TheKey IsNot Nothing Then TheKey.Close()
        End Try
    End Function


End Class
