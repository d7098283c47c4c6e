Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.UnmanagedType

Imports Microsoft.Win32
Imports System.Text

''' <summary>
''' Creates an ODBC data source through the ODBC installer API, then writes its Encrypt value
''' directly into the registry.
''' </summary>
Public Class DSN

    ''' <summary>
    ''' Returns nonzero on success and zero on failure; SQLInstallerError gives the detail.
    ''' The attributes go as ANSI bytes: Mono cuts a marshaled string at its first null character.
    ''' </summary>
    Private Declare Function SQLConfigDataSource Lib "ODBCCP32.DLL" (ByVal hwndParent As Int32, ByVal fRequest As Int32, <MarshalAs(VBByRefStr)> ByRef lpszDriver As String, ByVal lpszAttributes() As Byte) As Int32

    Private Declare Function SQLInstallerError Lib "ODBCCP32.DLL" (ByVal iError As Int32, ByRef pfErrorCode As Int32, ByVal lpszErrorMsg As StringBuilder, ByVal cbErrorMsgMax As Int32, ByRef pcbErrorMsg As Int32) As Int32

    Private Const vbAPINull As Int32 = 0

    Private msDescription As String
    Private msDSN As String
    Private msDATABASE As String
    Private msSERVER As String
    Private msDriver As String
    Private moDSNType As DSN.DSN_TYPE = DSN_TYPE.ODBC_USER_DSN
    Private msEncryption As String

    Public Enum DSN_TYPE
        ODBC_USER_DSN = 1
        ODBC_SYS_DSN = 4
    End Enum

    Public Property Encryption() As String
        Get
            Return msEncryption
        End Get
        Set(ByVal Value As String)
            msEncryption = Value
        End Set
    End Property
    Public Property DSNType() As DSN.DSN_TYPE
        Get
            Return moDSNType
        End Get
        Set(ByVal Value As DSN.DSN_TYPE)
            moDSNType = Value
        End Set
    End Property

    Public Property Driver() As String
        Get
            Return msDriver
        End Get
        Set(ByVal Value As String)
            msDriver = Value
        End Set
    End Property

    Public Property SERVER() As String
        Get
            Return msSERVER
        End Get
        Set(ByVal Value As String)
            msSERVER = Value
        End Set
    End Property


    Public Property DATABASE() As String
        Get
            Return msDATABASE
        End Get
        Set(ByVal Value As String)
            msDATABASE = Value
        End Set
    End Property

    Public Property DSN() As String
        Get
            Return msDSN
        End Get
        Set(ByVal Value As String)
            msDSN = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Function CreateODBCDSN() As Boolean

        Dim iRetCode As Integer
        Dim sAttributes As String

        'Build attribute string
        Dim builder As StringBuilder

        ' The installer API reads the attributes as key=value pairs, each ended by a null char.
        builder = New StringBuilder()
        builder.Append("SERVER=")
        builder.Append(msSERVER)
        'Remember to put null between Attributes
        builder.Append(vbNullChar)

        builder.Append("DSN=")
        builder.Append(msDSN)
        builder.Append(vbNullChar)

        builder.Append("DESCRIPTION=")
        builder.Append(msDescription)
        builder.Append(vbNullChar)

        builder.Append("DATABASE=")
        builder.Append(msDATABASE)
        builder.Append(vbNullChar)

        builder.Append("TRUSTED_CONNECTION=NO")

        'Add a final null char
        builder.Append(vbNullChar)

        sAttributes = builder.ToString()
        Dim bAttributes() As Byte = Encoding.Default.GetBytes(sAttributes)

        'First remove the data source
        iRetCode = SQLConfigDataSource(vbAPINull, moDSNType + 2, msDriver, bAttributes) 'ODBC_REMOVE_DSN or ODBC_REMOVE_SYS_DSN

        'Add it back in with the new driver
        iRetCode = SQLConfigDataSource(vbAPINull, moDSNType, msDriver, bAttributes) 'ODBC_ADD_DSN or ODBC_ADD_SYS_DSN

        ' Only the second call's result decides the outcome; the first call's result is
        ' overwritten.
        If iRetCode <> vbAPINull Then
            'Use the registry to write the Encrypt value of the DSN
            Dim yRoot As RegistryKey = Registry.LocalMachine
            Dim yKey As RegistryKey = yRoot.OpenSubKey("SOFTWARE")
            Dim yKey2 As RegistryKey = yKey.OpenSubKey("ODBC")
            Dim yKey3 As RegistryKey = yKey2.OpenSubKey("ODBC.INI")

            'Opens it with WriteKey true allows for SetValue
            Dim yKey4 As RegistryKey = yKey3.OpenSubKey(msDSN, True)
            ' SetValue with a String stores the value as a registry string. Without an Encryption
            ' no Encrypt value is written.
            If yKey4 IsNot Nothing AndAlso msEncryption IsNot Nothing Then yKey4.SetValue("Encrypt", msEncryption)
            If yKey4 IsNot Nothing Then yKey4.Close()
            yKey3.Close()
            yKey2.Close()
            yKey.Close()


            'Use the registry to write the Encrypt value of the DSN
            yRoot = Registry.CurrentUser
            yKey = yRoot.OpenSubKey("SOFTWARE")
            yKey2 = yKey.OpenSubKey("ODBC")
            yKey3 = yKey2.OpenSubKey("ODBC.INI")

            yKey4 = yKey3.OpenSubKey(msDSN, True)
            If yKey4 IsNot Nothing AndAlso msEncryption IsNot Nothing Then yKey4.SetValue("Encrypt", msEncryption)
            If yKey4 IsNot Nothing Then yKey4.Close()
            yKey3.Close()
            yKey2.Close()
            yKey.Close()

            Return True
        Else
            Return False
        End If
    End Function

End Class
