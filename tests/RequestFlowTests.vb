Imports LanviLix

Public Class RequestFlowTests

    <Fact>
    Public Sub OpensFromTheIniAndRefusesWithoutAnActivationKey()
        OpenRequestFlow()
        Assert.Equal("ixletec", RF.SqlUserID)
        Assert.Equal(DB.DatabaseBrand.ORACLE, RF.DB.DBBrand)
        ' Events can be looked up by Integer position or by String key: position 1 holds event 0,
        ' and key "20" holds "Sent to Supplier".
        Assert.Equal(0, RF.Events(1).EventID)
        Assert.Equal("Sent to Supplier", RF.Events("20").EventDesc)
        ' Fields holds RF_Field items, so they are cast before their Field names are projected.
        Assert.Contains("SUPPLIER_DATE_SENT", RF.Fields.Cast(Of RF_Field).Select(Function(f) f.Field))

        ' Without an activation key IxletecActive is False, and ID_LoadAppSettings refuses with
        ' the activation key message.
        Assert.False(RF.IxletecActive)
        Assert.False(RF.ID_LoadAppSettings("Request Queue"))
        Assert.Contains("Invalid Activation Key.", RF.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub NoIxletecIniGivesError1000AndAMissingSetting1001()
        ' With RF cleared and IxletecRoot set to an empty folder, the next read of Statics.RF
        ' builds RF again and throws on the absent IXLETEC.INI.
        Statics.RF = Nothing
        Statics.IxletecRoot = TempFolder()
        Dim oError As Exception = Assert.ThrowsAny(Of Exception)(Function() Statics.RF)
        Assert.Contains("Error accessing the 'IXLETEC.INI' file", oError.Message)

        ' Replacing "CustomerID=1000" with nothing removes a mandatory setting; the message names
        ' both its section and its key.
        ChangeIni(OpenRequestFlow(), "CustomerID=1000", "")
        oError = Assert.ThrowsAny(Of Exception)(Function() Statics.RF)
        Assert.Contains("Mandatory Setting Missing. Contact Support.", oError.Message)
        Assert.Contains("[System Settings] : CustomerID", oError.Message)
    End Sub

    <Fact>
    Public Sub LoadAppSettingsReadsItsSectionWithinLimits()
        OpenRequestFlow("[Busy]" & vbLf & "WaitTime=99" & vbLf & "MaxResult=0" & vbLf & "WhereClause=REQUEST_TYPE = 'LOAN'" & vbLf & "DebugMode=Y" & vbLf &
                        "[Idle]" & vbLf & "WaitTime=-7" & vbLf & "MaxResult=20" & vbLf)
        RF.ID_LoadAppSettings("Busy")
        ' Out-of-range values are not kept: WaitTime 99 comes back as 60 and MaxResult 0 as 5000.
        Assert.Equal(60, RF.WaitTime)
        Assert.Equal(5000, RF.MaxResult)
        Assert.Equal("REQUEST_TYPE = 'LOAN'", RF.WhereClause)
        Assert.True(RF.DebugMode)

        RF.ID_LoadAppSettings("Idle")
        ' WaitTime -7 becomes -1 and MaxResult 20 is kept. DebugMode, absent from Idle, goes back
        ' to False instead of keeping Busy's Y.
        Assert.Equal(-1, RF.WaitTime)
        Assert.Equal(20, RF.MaxResult)
        Assert.False(RF.DebugMode)
    End Sub

    <Fact>
    Public Sub TerminateAppFollowsTheLoginStatus()
        OpenRequestFlow()
        ' Application 91 has login status OUT; application 92 has ONCEIN and Y in the last column.
        Sql("INSERT INTO ID_APPLICATION VALUES (91, 'Closed App', NULL, 'OUT', 'N'), (92, 'Once App', NULL, 'ONCEIN', 'Y')")
        Try
            RF.Application = "Closed App"
            ' With status OUT, ID_TerminateApp returns True.
            Assert.True(RF.ID_TerminateApp(5))

            RF.Application = "Once App"
            RF.AppLoginUserID = "nobody"
            ' For ONCEIN the application login is checked, and an unknown user throws with the
            ' invalid login message.
            Assert.Contains("Invalid Application UserID or Password.", Assert.ThrowsAny(Of Exception)(Function() RF.ID_TerminateApp(5)).Message)

            RF.AppLoginUserID = "SYSTEM"
            RF.AppLoginPassword = "SYSTEM"
            Assert.True(RF.ID_TerminateApp(5))
            ' After a valid login, ONCEIN is rewritten as IN in the table, and RF.SoloApp becomes
            ' True.
            Assert.Equal("IN", Sql("SELECT LOGIN_STATUS FROM ID_APPLICATION WHERE APPLICATION_ID = 92"))
            Assert.True(RF.SoloApp)
        Finally
            ' The Finally block removes rows 91 and 92 even when an assertion fails, so later
            ' tests see the table as before.
            Sql("DELETE FROM ID_APPLICATION WHERE APPLICATION_ID IN (91, 92)")
        End Try
    End Sub

    <Fact>
    Public Sub SearchQueueListsTheApplicationsRequests()
        OpenRequestFlow("[Loans]" & vbLf & "WhereClause=REQUEST_TYPE = 'LOAN'" & vbLf & "MaxResult=1" & vbLf)
        RF.ID_LoadAppSettings("Request Queue")
        Assert.False(RF.ID_TerminateApp(-1))
        ' ID_SearchQueue returns the count and fills QueueRecords in request-number order.
        ' RequestNumber and EventDesc then reflect the first record.
        Assert.Equal(3, RF.ID_SearchQueue())
        Assert.Equal({"R0001", "R0002", "R0003"}, RF.QueueRecords.Cast(Of QueueRecord).Select(Function(r) r.RequestNumber))
        Assert.Equal("R0001", RF.RequestNumber)
        Assert.Equal("New Request", RF.EventDesc)
        Assert.Equal(New Date?(New Date(2026, 11, 2, 10, 30, 0)), RF.QueueRecords.Cast(Of QueueRecord)().ElementAt(1).SupplierDateSent)

        RF.ID_LoadAppSettings("Loans")
        ' The Loans section's WhereClause and MaxResult=1 leave a single record.
        Assert.Equal(1, RF.ID_SearchQueue())

        ' With EVENT_TYPE 0 on event 0 the search throws "NOT Active"; the Finally block sets it
        ' back to 1 for later tests.
        Sql("UPDATE ID_EVENT SET EVENT_TYPE = 0 WHERE EVENT_ID = 0")
        Try
            Assert.Contains("NOT Active", Assert.ThrowsAny(Of Exception)(Function() RF.ID_SearchQueue()).Message)
        Finally
            Sql("UPDATE ID_EVENT SET EVENT_TYPE = 1 WHERE EVENT_ID = 0")
        End Try
    End Sub

    <Fact>
    Public Sub ValidateLoginChecksUserPasswordAndFormPermissions()
        OpenRequestFlow()
        Assert.True(RF.ID_ValidateLogin("SYSTEM", "SYSTEM", "frmRequest"))
        ' SYSTEM is in group ADMIN and gets every right on frmRequest, including delete and access
        ' to all requests.
        Assert.Equal("ADMIN", RF.AppLoginGroup)
        Assert.True(RF.AppLoginAccessAllRequests)
        Assert.True(RF.AppLoginCurrentFormDelete)

        ' librarian may add on frmRequest but not update, and does not have access to all
        ' requests.
        Assert.True(RF.ID_ValidateLogin("librarian", "books", "frmRequest"))
        Assert.True(RF.AppLoginCurrentFormAdd)
        Assert.False(RF.AppLoginCurrentFormUpdate)
        Assert.False(RF.AppLoginAccessAllRequests)

        Assert.False(RF.ID_ValidateLogin("librarian", "wrong", ""))
        Assert.Equal("This User ID/Password combination is not valid.", RF.LastErrorMessage)
        ' A user ID of only a space counts as not entered and is refused with its own message,
        ' although the password is right.
        Assert.False(RF.ID_ValidateLogin(" ", "books", ""))
        Assert.Equal("User ID must be entered.", RF.LastErrorMessage)
        ' User and password match here; only the missing rights on frmAdmin refuse the login. An
        ' empty form name passes once user and password match.
        Assert.False(RF.ID_ValidateLogin("librarian", "books", "frmAdmin"))
        Assert.Equal("You do not have Access to this Function.", RF.LastErrorMessage)

        ' A password stored AES-encrypted matches what the user types.
        Sql("INSERT INTO ID_ACCESS_USER VALUES ('cipher', ?, 'STAFF', NULL, NULL)", New AES().CheckAndEncryptPassword("hidden words", SerialNumber))
        Try
            Assert.True(RF.ID_ValidateLogin("cipher", "hidden words", ""))
            Assert.False(RF.ID_ValidateLogin("cipher", "hidden", ""))
        Finally
            Sql("DELETE FROM ID_ACCESS_USER WHERE ACCESS_USER = 'cipher'")
        End Try
    End Sub

    <Fact>
    Public Sub AddAuditRecordInsertsARow()
        OpenRequestFlow()
        ' Rows left from earlier runs are removed, so the row count below starts from this test
        ' alone.
        Sql("DELETE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0001'")
        Assert.True(RF.ID_AddAuditRecord("T0001", "B", "V", "SYSTEM", "EX1", "a note"))
        Assert.Equal("a note", Sql("SELECT NOTE FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0001' AND STAT_LOCATION = 'B' AND EXCEPTION_CODE = 'EX1'"))
        ' Only the date part of TIME_STAMP is compared, since the time of insert is not known
        ' exactly.
        Assert.Equal(Date.Today, CDate(Sql("SELECT TIME_STAMP FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0001'")).Date)

        ' The two-character location "BL" is refused without adding a row, so the count stays at
        ' 1.
        Assert.False(RF.ID_AddAuditRecord("T0001", "BL", "V", "SYSTEM"))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0001'")))

        ' An insert that the database refuses does not stop the next one.
        Assert.False(RF.ID_AddAuditRecord(New String("T"c, 21), "B", "V", "SYSTEM"))
        Assert.True(RF.ID_AddAuditRecord("T0001", "C", "V", "SYSTEM"))
        Assert.ThrowsAny(Of Exception)(Sub() RF.AddAuditRecord(New String("T"c, 21), "B", "V", "SYSTEM"))
        RF.AddAuditRecord("T0001", "D", "V", "SYSTEM")
        ' GROUP_CONCAT, sorted and with no separator, joins C and D into "CD", proving both
        ' inserts made after a failure were stored.
        Assert.Equal("CD", Sql("SELECT GROUP_CONCAT(STAT_LOCATION ORDER BY STAT_LOCATION SEPARATOR '') FROM ID_AUDIT WHERE REQUEST_NUMBER = 'T0001' AND STAT_LOCATION <> 'B'"))
    End Sub

    <Fact>
    Public Sub WriteLogEntryMovesALogPastItsSizeToOld()
        Dim sRoot As String = OpenRequestFlow()
        RF.ID_LoadAppSettings("Request Queue")
        Dim sLog As String = Path.Combine(sRoot, "Logs", "Request Queue.log")
        Directory.CreateDirectory(Path.GetDirectoryName(sLog))
        ' 100001 characters puts the log past its size limit before anything is written.
        File.WriteAllText(sLog, New String("x"c, 100001))

        ' The entry is written before the file is moved: afterwards no .log remains, and the .old
        ' file holds "closing".
        Assert.True(RF.ID_WriteLogEntry("closing", "", "C"))

        Assert.False(File.Exists(sLog))
        Assert.Contains("closing", File.ReadAllText(Path.ChangeExtension(sLog, ".old")))
    End Sub

End Class
