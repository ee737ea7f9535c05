Imports System.IO
Imports System.Xml.Serialization
Imports FrameworkStore
Imports Xunit

Public Class BravaVioTests

    <Fact>
    Public Sub UnlicensedMachineReportsNoLicenceAndNoTrial()
        ' This mode writes under LocalMachine (see SetLocalLicensingData), so these assertions
        ' expect that no licensing data is stored for the product on the test machine. Zero trial
        ' days are expected even though a 30-day span is passed.
        Dim vio As New BravaVio("TestProduct", BravaVio.LicensingMode.PerpetualMachineSerial, TimeSpan.FromDays(365), False, TimeSpan.FromDays(30))

        Assert.False(vio.IsLicensed())
        Assert.Equal(0, vio.LicenseDaysLeft)
        Assert.Equal("", vio.Serial)
        Assert.Equal("", vio.LicensedObjectName)
        Assert.False(vio.NeedsRefresh())
        Assert.False(vio.IsWithinTrialPeriod())
        Assert.Equal(0, vio.TrialDaysLeft)
    End Sub

    <Fact>
    Public Sub LicensedObjectFollowsTheMode()
        Dim user As String = Environment.UserDomainName & "\" & Environment.UserName
        ' Assert.Equal compares case-sensitively, so a machine name in mixed case tells the two
        ' machine modes apart. The timed mode must return the upper-cased name and the perpetual
        ' mode the name as it is.
        Dim expected As New Dictionary(Of BravaVio.LicensingMode, String) From {
            {BravaVio.LicensingMode.TimedMachineLicense, Environment.MachineName.ToUpper()},
            {BravaVio.LicensingMode.PerpetualMachineSerial, Environment.MachineName},
            {BravaVio.LicensingMode.TimedWindowsUserLicense, user},
            {BravaVio.LicensingMode.PerpetualWindowsUserSerial, user}}
        ' Only the four machine and Windows user modes are checked here. For each one the object
        ' and its name must be the same string.
        For Each pair In expected
            Dim vio As New BravaVio("TestProduct", pair.Key, TimeSpan.FromDays(365), False, TimeSpan.Zero)
            Assert.Equal(pair.Value, vio.GetLicensedObject())
            Assert.Equal(pair.Value, vio.GetLicensedObjectName())
        Next

        ' Each of the seven modes maps to a type, and the timed and perpetual variants share one.
        Dim types As New Dictionary(Of BravaVio.LicensingMode, BravaVio.LicensedObjectType) From {
            {BravaVio.LicensingMode.TimedMachineLicense, BravaVio.LicensedObjectType.Machine},
            {BravaVio.LicensingMode.PerpetualMachineSerial, BravaVio.LicensedObjectType.Machine},
            {BravaVio.LicensingMode.TimedWindowsUserLicense, BravaVio.LicensedObjectType.WindowsUser},
            {BravaVio.LicensingMode.PerpetualWindowsUserSerial, BravaVio.LicensedObjectType.WindowsUser},
            {BravaVio.LicensingMode.TimedDBLicense, BravaVio.LicensedObjectType.Database},
            {BravaVio.LicensingMode.TimedACTUserLicense, BravaVio.LicensedObjectType.ACTUser},
            {BravaVio.LicensingMode.PerpetualACTUserLicense, BravaVio.LicensedObjectType.ACTUser}}
        For Each pair In types
            Assert.Equal(pair.Value, New BravaVio("TestProduct", pair.Key, TimeSpan.FromDays(365), False, TimeSpan.Zero).GetLicensedObjectType())
        Next
    End Sub

    <Fact>
    Public Sub LicensingDataSurvivesXmlAndTheCipher()
        Dim data As New BravaVio.LicensingData()
        ' The offsets are +5:30, -7 and +1, one date is a leap day and there are 123 milliseconds.
        ' A round trip that lost the offset, the fraction or the date would therefore fail.
        data.InstallDate = New DateTimeOffset(2024, 2, 29, 13, 45, 10, 123, TimeSpan.FromHours(5.5))
        data.LastVerificationDate = New DateTimeOffset(2025, 7, 1, 8, 0, 0, TimeSpan.FromHours(-7))
        data.LicenseExpirationOverride = New DateTimeOffset(1999, 12, 31, 23, 0, 0, TimeSpan.FromHours(1))
        data.LicenseDuration = TimeSpan.FromDays(400)
        data.TrialDuration = TimeSpan.FromDays(14)
        data.Serial = "AB-12;CD-34"
        data.NumberOfLicenses = 3
        data.LicensingMode = BravaVio.LicensingMode.TimedWindowsUserLicense
        ' The name and the ID contain <, >, & and quotes, which the XML writer has to escape and
        ' read back unchanged.
        data.LicensedObjects.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.WindowsUser, "a<b>&""c""", "DOM\<x>&'y'", "", "HOST", "AB-12", False, New DateTimeOffset(2026, 3, 4, 15, 30, 0, TimeSpan.FromHours(2))))

        Dim writer As New StringWriter()
        Dim serializer As New XmlSerializer(GetType(BravaVio.LicensingData))
        serializer.Serialize(writer, data)
        ' Both sides pass True, so the flag must match between Encrypt and Decrypt for the text to
        ' come back.
        Dim stored As String = CommonUtilities.Encrypt(writer.ToString(), True)
        Dim back = CType(serializer.Deserialize(New StringReader(CommonUtilities.Decrypt(stored, True))), BravaVio.LicensingData)

        ' DateTimeOffset equality compares only the instant. The offset is therefore checked
        ' separately, alongside UtcTicks.
        For Each pair In {({data.InstallDate, back.InstallDate}), ({data.LastVerificationDate, back.LastVerificationDate}), ({data.LicenseExpirationOverride, back.LicenseExpirationOverride})}
            Assert.Equal(pair(0).UtcTicks, pair(1).UtcTicks)
            Assert.Equal(pair(0).Offset, pair(1).Offset)
        Next
        Assert.Equal(TimeSpan.FromDays(400), back.LicenseDuration)
        Assert.Equal(TimeSpan.FromDays(14), back.TrialDuration)
        Assert.Equal("AB-12;CD-34", back.Serial)
        Assert.Equal(3, back.NumberOfLicenses)
        Assert.Equal(BravaVio.LicensingMode.TimedWindowsUserLicense, back.LicensingMode)
        Dim item = Assert.Single(back.LicensedObjects)
        Assert.Equal("a<b>&""c""", item.Name)
        Assert.Equal("DOM\<x>&'y'", item.ID)
        Assert.Equal("AB-12", item.SerialNumber)
        ' The expected value is midnight although 15:30 was passed in. The time of day must be
        ' dropped somewhere between construction and the round trip.
        Assert.Equal(New DateTime(2026, 3, 4), item.LastVerificationDate.DateTime)
    End Sub

    <Fact>
    Public Sub DatabaseNameFromPadFollowsDBPath()
        Dim pad As String = Path.GetTempFileName()
        File.WriteAllText(pad, "DBSvr=SRV01" & vbCrLf & "DBPath=\\SRV01\Data\Demo.pad" & vbCrLf)
        ' The DBSvr line is ignored. DBPath "\\SRV01\Data\Demo.pad" must come back without its two
        ' leading backslashes.
        Assert.Equal("SRV01\Data\Demo.pad", CommonUtilities.GetDatabaseNameFromPad(pad))
        File.Delete(pad)
    End Sub

    <Fact>
    Public Sub ExpirationOverrideAfter2000SetsTheDuration()
        Dim data As New BravaVio.LicensingData()
        ' The range allows for the time that passes between the two DateTimeOffset.Now readings. A
        ' span of 0.01 day is about 14 minutes.
        data.LicenseExpirationOverride = DateTimeOffset.Now.AddDays(10)
        Assert.InRange(data.LicenseDuration.TotalDays, 9.99, 10.0)

        data.LicenseDuration = TimeSpan.FromDays(50)
        ' MinValue leaves the duration set just before unchanged at 50 days.
        data.LicenseExpirationOverride = DateTimeOffset.MinValue
        Assert.Equal(TimeSpan.FromDays(50), data.LicenseDuration)
    End Sub

    <Fact>
    Public Sub LicensedObjectListSkipsDuplicates()
        Dim list As New BravaVio.LicensedObjectList()
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Machine, "Host", "ID-1", "Db", "", "", False, DateTimeOffset.Now))
        ' Differences in case in the second, third and fourth arguments still count as a
        ' duplicate. Timestamps from separate Now calls do not make two entries different.
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Machine, "HOST", "id-1", "DB", "", "", False, DateTimeOffset.Now))
        Assert.Equal(1, list.Count)
        ' A different fourth argument makes the entry new, so the count rises to 2.
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Machine, "Host", "ID-1", "Other", "", "", False, DateTimeOffset.Now))
        Assert.Equal(2, list.Count)
    End Sub

End Class
