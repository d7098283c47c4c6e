Imports System.Data.Odbc

''' <summary>
''' Direct SQL on the MariaDB stand-in (DSN lanvilix, started by test.sh), and the Ixletec.INI that
''' opens RequestFlow on it.
''' </summary>
Public Module Database

    Public Const SerialNumber As String = "RI1R8E-2L34A-51IS"

    Public Function Sql(ByVal vsStatement As String, ByVal ParamArray vaValues() As Object) As Object
        Using oConnection As New OdbcConnection("DSN=lanvilix;UID=ixletec;PWD=ixletec")
            oConnection.Open()
            Using oCommand As New OdbcCommand(vsStatement, oConnection)
                For Each oValue As Object In vaValues
                    oCommand.Parameters.AddWithValue("?", oValue)
                Next
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes Ixletec.INI into a new folder, builds a fresh Statics.RF from it and returns the folder.
    ''' </summary>
    Public Function OpenRequestFlow(Optional ByVal vsSections As String = "") As String
        Dim sRoot As String = TempFolder()
        File.WriteAllText(Path.Combine(sRoot, "Ixletec.INI"),
            "[System Settings]" & vbLf &
            "IxletecRoot=" & sRoot & vbLf &
            "ODBCDataSource=lanvilix" & vbLf & "DatabaseServer=lanvilix" & vbLf & "DatabaseBrand=2" & vbLf &
            "SqlDatabaseID=lanvilix" & vbLf & "SqlUserID=ixletec" & vbLf & "SqlUserPassword=ixletec" & vbLf &
            "SqlDuplicateErrorNo=1062" & vbLf & "CustomerID=1000" & vbLf &
            "SerialNumber=" & SerialNumber & vbLf & vbLf &
            "[Request Queue]" & vbLf & "AppLoginUserID=SYSTEM" & vbLf & "AppLoginPassword=SYSTEM" & vbLf & "WaitTime=5" & vbLf &
            vsSections)
        LanviLix.Statics.RF = Nothing
        LanviLix.Statics.IxletecRoot = sRoot
        Assert.NotNull(LanviLix.Statics.RF)
        Return sRoot
    End Function

    ''' <summary>
    ''' Replaces a text of the Ixletec.INI in vsRoot; the next read of Statics.RF builds it anew from that file.
    ''' </summary>
    Public Sub ChangeIni(ByVal vsRoot As String, ByVal vsOld As String, ByVal vsNew As String)
        Dim sIni As String = Path.Combine(vsRoot, "Ixletec.INI")
        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace(vsOld, vsNew))
        LanviLix.Statics.RF = Nothing
        LanviLix.Statics.IxletecRoot = vsRoot
    End Sub

End Module
