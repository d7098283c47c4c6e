Imports LanviLix

Public Class RequestFlowHelperTests

    <Fact>
    Public Sub EncodeAndDecodeRoundTripForBothLengths()
        OpenRequestFlow()
        ' One text is 18 characters long and the other shorter, so both length cases of the
        ' encoder are round-tripped.
        For Each sText As String In {"Eighteen chars ok!", "short text"}
            Dim sEncoded As String = RF.ID_EncodeString(sText)
            Assert.NotEqual(sText, sEncoded)
            Assert.Equal(sText, RF.ID_DecodeString(sEncoded))
        Next
    End Sub

    <Fact>
    Public Sub PrivateProfileReadsThroughTheKernel32StandIn()
        ' The text passed in adds a [Numbers] section, which is then read back through
        ' CompleteIxletecIniPath.
        Dim sRoot As String = OpenRequestFlow("[Numbers]" & vbLf & "Good=42" & vbLf & "Bad=4x2" & vbLf & "  Spaced  =  padded value  " & vbLf)
        Dim sIni As String = RF.CompleteIxletecIniPath
        ' Section and key match without regard to case, and the spaces around both key and value
        ' are trimmed off.
        Assert.Equal("padded value", RF.ID_PrivateProfileGetString("numbers", "SPACED", sIni))
        ' A size of 4 yields only the two characters "pa".
        Assert.Equal("pa", RF.ID_PrivateProfileGetString("Numbers", "Spaced", sIni, 4))
        ' A missing key gives an empty string, not Nothing.
        Assert.Equal("", RF.ID_PrivateProfileGetString("Numbers", "Missing", sIni))

        Assert.Equal(42, RF.ID_PrivateProfileGetInt("Numbers", "Good", sIni, 7))
        ' "4x2" does not parse, so the default 7 comes back and the failure is logged to
        ' Testing.log in the Logs folder under the root.
        Assert.Equal(7, RF.ID_PrivateProfileGetInt("Numbers", "Bad", sIni, 7))
        Assert.Contains("Bad=4x2 could not be parsed to an Integer", File.ReadAllText(Path.Combine(sRoot, "Logs", "Testing.log")))

        Dim oSection As Specialized.NameValueCollection = RF.ID_PrivateProfileGetSection(sIni, "Numbers")
        ' AllKeys keeps the order of the file and the trimmed key name.
        Assert.Equal({"Good", "Bad", "Spaced"}, oSection.AllKeys)
        Assert.Equal("padded value", oSection("Spaced"))
    End Sub

    <Fact>
    Public Sub DateToInsUpdFormatForEachBrand()
        Dim sRoot As String = OpenRequestFlow()
        Dim dDate As New Date(2026, 12, 15, 20, 22, 31)
        ' SQL Server takes the value in single quotes, Oracle wraps it in to_date with a matching
        ' mask, and Access uses # delimiters. All three use 12-hour time with AM/PM.
        Assert.Equal("'12/15/2026 08:22:31 PM'", RF.ID_DateToInsUpdFormat(dDate, DB.DatabaseBrand.SQLSERVER))
        Assert.Equal("to_date('12/15/2026 08:22:31 PM','MM-DD-YYYY HH:MI:SS PM')", RF.ID_DateToInsUpdFormat(dDate, DB.DatabaseBrand.ORACLE))
        Assert.Equal("#12/15/2026 08:22:31 PM#", RF.ID_DateToInsUpdFormat(dDate, DB.DatabaseBrand.ACCESS))

        ' The bias alone turns the local time into UTC, in a zone other than UTC too.
        Environment.SetEnvironmentVariable("TZ", "America/Los_Angeles")
        ' ClearCachedData makes TimeZoneInfo read TZ again; otherwise the local zone cached
        ' earlier would stay in force.
        TimeZoneInfo.ClearCachedData()
        Try
            ' SystemTimeZoneBias=480 is inserted after CustomerID and turns AdjustByTimeZone on.
            ' The expected text is the input plus 480 minutes, so 20:22:31 becomes 04:22:31 on the
            ' next day, whatever TZ says.
            ChangeIni(sRoot, "CustomerID=1000", "CustomerID=1000" & vbLf & "SystemTimeZoneBias=480")
            Assert.True(RF.AdjustByTimeZone)
            Assert.Equal(dDate.AddMinutes(RF.SystemTimeZoneBias).ToString("\'MM/dd/yyyy hh:mm:ss tt\'"), RF.ID_DateToInsUpdFormat(dDate, DB.DatabaseBrand.SQLSERVER))
        Finally
            ' TZ is unset and the cache cleared again, so later tests see the usual zone even if
            ' an assertion failed.
            Environment.SetEnvironmentVariable("TZ", Nothing)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub RemoveProblemCharactersDoublesOrRemovesQuotes()
        OpenRequestFlow()
        Dim sText As String = "  O'Brien   said ""hi""  "
        ' By default the text is trimmed, runs of spaces shrink to one, and each single or double
        ' quote becomes two single quotes.
        Assert.Equal("O''Brien said ''hi''", RF.ID_RemoveProblemCharacters(sText))
        ' With True as the second argument the quotes are removed instead; True as the third also
        ' removes every space.
        Assert.Equal("OBrien said hi", RF.ID_RemoveProblemCharacters(sText, True))
        Assert.Equal("OBriensaidhi", RF.ID_RemoveProblemCharacters(sText, True, True))
    End Sub

    <Fact>
    Public Sub IxletecErrorMessageAddsTheExtraText()
        OpenRequestFlow()
        Assert.Equal("Invalid Application UserID or Password.  User ID: x", RF.ID_IxletecErrorMessage(1012, "User ID: x"))
        ' Code 4242 has no message of its own, and with no extra text nothing is appended to
        ' "Unknown Error".
        Assert.Equal("Unknown Error", RF.ID_IxletecErrorMessage(4242))
    End Sub

    <Fact>
    Public Sub SerialNumbersAndActivationKeysAreChecked()
        OpenRequestFlow()
        Dim sSerial As String = RF.ID_GenerateSerialNumber("13579", "8")
        Assert.True(RF.ID_ValidateSerialNumber(sSerial))
        ' Changing the eighth character (index 7) of a generated serial number must make it fail
        ' validation.
        Assert.False(RF.ID_ValidateSerialNumber(sSerial.Substring(0, 7) & "9" & sSerial.Substring(8)))

        Dim sParsed As String = ""
        Assert.False(RF.ID_ParseActivationKey("ABC", sParsed))
        Assert.Equal("Invalid Activation Key.", RF.LastErrorMessage)
        ' Eighteen characters gets past the check that rejects "ABC", but then fails on the serial
        ' number portion with a different message.
        Assert.False(RF.ID_ParseActivationKey(New String("1"c, 18), sParsed))
        Assert.StartsWith("The Activation Key is invalid.  Invalid Serial Number portion", RF.LastErrorMessage)

        ' An invalid serial number and a past Active To Date each give an empty key and set their
        ' own LastErrorMessage.
        Assert.Equal("", RF.ID_GenerateActivationKey("RI1R8E-2L34A-59IS", Date.Today.AddYears(1)))
        Assert.Equal("Invalid Serial Number", RF.LastErrorMessage)
        Assert.Equal("", RF.ID_GenerateActivationKey(sSerial, Date.Today.AddDays(-1)))
        Assert.Equal("The Active To Date is in the past.", RF.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub VB6RRFForwardsToRF()
        OpenRequestFlow()
        Dim oFacade As New VB6RRF
        Assert.Equal("through COM", oFacade.ID_DecodeString(oFacade.ID_EncodeString("through COM")))
        ' The facade must give exactly RF's encoding, not merely text that decodes back.
        Assert.Equal(RF.ID_EncodeString("through COM"), oFacade.ID_EncodeString("through COM"))
        Assert.Equal(RF.IxletecActiveToDate, oFacade.IxletecActiveToDate)
    End Sub

End Class
