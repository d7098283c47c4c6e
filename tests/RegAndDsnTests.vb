Imports LanviLix
Imports Microsoft.Win32

Public Class RegAndDsnTests

    <Fact>
    Public Sub RegWritesReadsListsAndDeletes()
        Dim oReg As New Reg
        ' A fresh GUID in the key name, formatted "N" as 32 hex digits without dashes, keeps each
        ' run apart from keys that an earlier run left behind.
        Dim sKey As String = "SOFTWARE\RegTest" & Guid.NewGuid.ToString("N")
        Dim oValue As Object = Nothing
        ' Nothing creates the key or its Child subkey beforehand, so WriteValue has to create the
        ' whole missing path itself.
        Assert.True(oReg.WriteValue(oReg.HKeyLocalMachine, sKey & "\Child", "Name", "value"))
        Assert.True(oReg.ReadValue(oReg.HKeyLocalMachine, sKey & "\Child", "Name", oValue))
        Assert.Equal("value", oValue)
        ' A read from a key that does not exist reports False rather than throwing.
        Assert.False(oReg.ReadValue(oReg.HKeyLocalMachine, sKey & "\Missing", "Name", oValue))

        Dim aSubKeys() As String = Nothing
        Assert.True(oReg.GetAllSubKeys(oReg.HKeyLocalMachine, sKey, aSubKeys))
        ' Subkey names are lowered before comparing, so the check does not depend on the case the
        ' registry hands back.
        Assert.Equal({"child"}, aSubKeys.Select(Function(k) k.ToLowerInvariant()))

        ' Deleting a value that was never written reports False; the Child key stays in place for
        ' DeleteSubKey.
        Assert.False(oReg.DeleteValue(oReg.HKeyLocalMachine, sKey & "\Child", "Absent"))
        Assert.True(oReg.DeleteSubKey(oReg.HKeyLocalMachine, sKey & "\Child"))
        Assert.False(oReg.ReadValue(oReg.HKeyLocalMachine, sKey & "\Child", "Name", oValue))
    End Sub

    ''' <summary>
    ''' The lines of one DSN's section in an odbc.ini.
    ''' </summary>
    Private Function Section(ByVal vsIniFile As String, ByVal vsDsn As String) As String()
        ' Skips to the line after the "[dsn]" header and stops at the next header. Whitespace
        ' around "=" is collapsed, so "SERVER = x" compares as "SERVER=x". A DSN with no section
        ' gives an empty array.
        Return File.ReadAllLines(vsIniFile).SkipWhile(Function(l) l <> "[" & vsDsn & "]").Skip(1).TakeWhile(Function(l) Not l.StartsWith("[")).Select(Function(l) Text.RegularExpressions.Regex.Replace(l, "\s*=\s*", "=")).ToArray()
    End Function

    <Fact>
    Public Sub CreateODBCDSNWritesADsnThatDBConnectsThrough()
        ' As on Windows, where ODBC keeps its DSNs under these keys.
        For Each oRoot As RegistryKey In {Registry.LocalMachine, Registry.CurrentUser}
            oRoot.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\dsn_user")
        Next
        Dim oDSN As New DSN With {.DSN = "dsn_user", .Driver = "MariaDB Unicode", .SERVER = "127.0.0.1", .DATABASE = "lanvilix", .Description = "made by DSN", .Encryption = "N"}
        Assert.True(oDSN.CreateODBCDSN())
        oDSN.Description = "made again"
        oDSN.Encryption = Nothing
        ' The second call, with the same DSN name, must rewrite the section rather than add
        ' another, because exactly one "[dsn_user]" header is expected below.
        Assert.True(oDSN.CreateODBCDSN())

        Dim sUserIni As String = Environment.GetEnvironmentVariable("ODBCINI")
        Assert.Equal(1, File.ReadAllLines(sUserIni).Count(Function(l) l = "[dsn_user]"))
        Dim aLines() As String = Section(sUserIni, "dsn_user")
        For Each sLine As String In {"Driver=MariaDB Unicode", "SERVER=127.0.0.1", "DATABASE=lanvilix", "DESCRIPTION=made again"}
            Assert.Contains(sLine, aLines)
        Next
        ' Encryption set to Nothing on the second call still leaves "N" as the Encrypt value under
        ' both roots.
        Assert.Equal("N", Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\dsn_user").GetValue("Encrypt"))
        Assert.Equal("N", Registry.CurrentUser.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\dsn_user").GetValue("Encrypt"))

        OpenRequestFlow()
        Dim oDB As New DB With {.DBServer = "dsn_user"}
        Assert.True(oDB.TestConnection())

        oDSN.DSN = "dsn_system"
        oDSN.DSNType = DSN.DSN_TYPE.ODBC_SYS_DSN
        Assert.True(oDSN.CreateODBCDSN())
        Assert.Contains("DATABASE=lanvilix", Section(Path.Combine(Environment.GetEnvironmentVariable("ODBCSYSINI"), "odbc.ini"), "dsn_system"))
        ' A system DSN is written to the odbc.ini under ODBCSYSINI and does not appear in the user
        ' file.
        Assert.Empty(Section(sUserIni, "dsn_system"))

        oDSN.Driver = "No Such Driver"
        ' An unknown driver makes CreateODBCDSN report False instead of throwing.
        Assert.False(oDSN.CreateODBCDSN())
    End Sub

End Class
