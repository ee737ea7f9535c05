' Builds one encrypted licensing record for the current product by merging every license row
' stored in a product-specific database table. It first waits up to 30 seconds for ActUser to
' report ready, then opens a connection from GetConnectionString and, only in the timed DB, timed
' ACT user and perpetual ACT user modes, decrypts and deserializes each stored row into
' LicensingData. The merge keeps the earliest install date, the latest verification date and the
' earliest expiration override after 2000, and sums license counts per newly seen serial. Licensed
' objects are deduplicated by normalized ID and pruned to known databases before the combined
' record is serialized and encrypted again.
Option Compare Text

Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.Mail
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Partial Public Class BravaVio


    ''' <summary>
    ''' Returns the encrypted merged record, or an empty string when the licensing mode is not one
    ''' of the three handled modes or when any step throws, since every exception is swallowed.
    ''' </summary>
    Private Function GetDBLicenseData() As String
        Dim _EVLEVANLicensing As String = ""

        Try

            ' Polls every 100 ms until ActUser.Ready is true or 30 seconds pass; either way
            ' execution continues, and any exception here is ignored.
            If ActUser IsNot Nothing Then

                If UCase(Environment.MachineName) = "DEVMACHINE" Then
                    EventLog.WriteEntry("BravaVio", "Calling Home Ready = " & ActUser.Ready, EventLogEntryType.Information)
                End If

                Dim startTime As DateTime = Now

                While Not ActUser.Ready And TimeSpan.FromTicks(Now.Ticks - startTime.Ticks).TotalSeconds < 30
                    System.Threading.Thread.Sleep(100)
                End While


            End If

        Catch ex As Exception

        End Try

        Try

            ' A failure to build or open the connection goes to the outer handler, which only logs
            ' on the development machine and leaves the result empty.
            Dim cn As New SqlConnection(GetConnectionString(ActUser))
            cn.Open()

            ' In any other mode no table is read, so the function returns an empty string after
            ' closing the connection.
            Select Case _licensingMode

                Case LicensingMode.TimedDBLicense, LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense


                    ' The table name is built from GetRegistryName of the product name, so each
                    ' product reads its own table.
                    Dim tblName As String = "Licensing_" & GetRegistryName(_productName)
                    Try

                        Dim dtNew As New DataTable("tmp")


                        Dim DA As SqlDataAdapter

                        DA = New SqlDataAdapter("SELECT * FROM " & tblName, cn)
                        Dim cmdBuilder As New SqlCommandBuilder(DA)
                        DA.Fill(dtNew)

                        Dim al As List(Of String) = New List(Of String)
                        Dim ctr As Integer

                        If dtNew IsNot Nothing Then
                            For ctr = 0 To dtNew.Rows.Count - 1
                                ' Each row's LicFile column holds one encrypted license; a null
                                ' value makes CStr throw, which the inner handler catches, leaving
                                ' the result empty.
                                al.Add(CStr(dtNew.Rows(ctr).Item("LicFile")))
                            Next
                        End If

                        ' installDate starts at now and only moves earlier, while lastVerification
                        ' starts at 1900 and only moves later, so they end up as the minimum and
                        ' maximum across records.
                        Dim installDate As DateTimeOffset = DateTimeOffset.Now
                        Dim lastVerification As DateTimeOffset = DateTimeOffset.Parse("1900-01-01")

                        Dim sdl As List(Of String)

                        Dim li As LicensingData
                        Dim lo As List(Of LicensedObject) = New List(Of LicensedObject)
                        Dim d As Dictionary(Of String, LicensedObject) = New Dictionary(Of String, LicensedObject)
                        Dim objcnt As Integer = 0
                        Dim LicProds As List(Of String) = New List(Of String)

                        ' MaxValue means no expiration override has been seen yet; it is checked
                        ' again before the override is written.
                        Dim expDate As DateTimeOffset = DateTimeOffset.MaxValue

                        Dim _evlevanRes As String
                        Dim f As XmlSerializer = New XmlSerializer(GetType(LicensingData))
                        Dim lic As String = ""
                        Dim serialKeys As String = ""

                        Dim licd As LicensingData
                        Dim ctr2 As Integer
                        Dim ctr4 As Integer
                        Dim ctr5 As Integer

                        Dim ctr3 As Integer
                        'next, check current product features
                        For ctr3 = 0 To al.Count - 1

                            ' One entry that fails to decrypt or deserialize aborts the whole
                            ' merge, not just that entry.
                            _evlevanRes = FrameworkStore.CommonUtilities.Decrypt(al(ctr3), True)
                            licd = CType(f.Deserialize(XmlReader.Create(New StringReader(_evlevanRes))), LicensingData)

                            ' Only overrides with a year after 2000 count, and the earliest wins:
                            ' overrides of 2031 and 2027 leave expDate at 2027.
                            If Not IsDateEmpty(licd.LicenseExpirationOverride) Then
                                If licd.LicenseExpirationOverride.Year > 2000 Then
                                    If licd.LicenseExpirationOverride.Ticks < expDate.Ticks Then
                                        expDate = licd.LicenseExpirationOverride
                                    End If
                                End If
                            End If

                            sdl = New List(Of String)

                            ' Serial is split on ";" and blank pieces are removed below, so "A;;B"
                            ' becomes the two serials "A" and "B".
                            If licd.Serial.Contains(";") Then
                                sdl.AddRange(licd.Serial.Split(";"c))
                            ElseIf Len(Trim(licd.Serial)) > 0 Then
                                sdl.Add(licd.Serial)
                            End If

                            ' Walking backwards keeps indexes valid while RemoveAt shifts later
                            ' items down.
                            For ctr4 = sdl.Count - 1 To 0 Step -1
                                If Len(Trim(sdl(ctr4))) = 0 Then
                                    sdl.RemoveAt(ctr4)
                                End If
                            Next

                            If sdl.Count > 0 Then

                                For ctr5 = 0 To sdl.Count - 1

                                    If Len(Trim(sdl(ctr5))) > 0 Then

                                        ' Serials are compared uppercased, with "-", " " and "_"
                                        ' removed, so "ab-12", "AB 12" and "AB_12" count as one
                                        ' serial.
                                        If LicProds.IndexOf(UCase(sdl(ctr5).Replace("-", "").Replace(" ", "").Replace("_", ""))) < 0 Then

                                            LicProds.Add(UCase(sdl(ctr5).Replace("-", "").Replace(" ", "").Replace("_", "")))

                                            ' NumberOfLicenses is added only when a record's first
                                            ' serial is new. With record one "A;B" holding 5 and
                                            ' record two "B;C" holding 3, the total is 5, because
                                            ' B is already known and C is not at index 0.
                                            If ctr5 = 0 Then
                                                objcnt += licd.NumberOfLicenses
                                            End If

                                            ' Dates and objects are merged once for each new
                                            ' serial of a record; repeating this for a second new
                                            ' serial changes nothing, since min, max and the
                                            ' dictionary check are idempotent.
                                            If licd.InstallDate.Ticks < installDate.Ticks Then
                                                installDate = licd.InstallDate
                                            End If

                                            If licd.LastVerificationDate.Ticks > lastVerification.Ticks Then
                                                lastVerification = licd.LastVerificationDate
                                            End If

                                            For ctr2 = 0 To licd.LicensedObjects.Count - 1

                                                ' An object without its own serial inherits the
                                                ' record's full Serial string, which may contain
                                                ' several ";"-separated serials that are split again
                                                ' further down.
                                                If Len(Trim(licd.LicensedObjects(ctr2).SerialNumber)) = 0 Then
                                                    licd.LicensedObjects(ctr2).SerialNumber = licd.Serial
                                                End If

                                                ' Object IDs are compared uppercased with "-", " ",
                                                ' "_", "." and "/" removed, and the first object
                                                ' seen for a key is kept.
                                                If d.ContainsKey(UCase(licd.LicensedObjects(ctr2).ID.Replace("-", "").Replace(" ", "").Replace("_", "").Replace(".", "").Replace("/", ""))) = False Then

                                                    d.Add(UCase(licd.LicensedObjects(ctr2).ID.Replace("-", "").Replace(" ", "").Replace("_", "").Replace(".", "").Replace("/", "")), licd.LicensedObjects(ctr2))
                                                    lo.Add(licd.LicensedObjects(ctr2))

                                                End If

                                            Next

                                        End If

                                    End If

                                Next

                            Else

                                ' A record with no serials contributes only its dates, not its
                                ' license count or objects.
                                If licd.InstallDate.Ticks < installDate.Ticks Then
                                    installDate = licd.InstallDate
                                End If

                                If licd.LastVerificationDate.Ticks > lastVerification.Ticks Then
                                    lastVerification = licd.LastVerificationDate
                                End If

                            End If

                        Next


                        Dim ctr6 As Integer

                        ' Iterating in reverse allows RemoveAt inside the loop; only Database and
                        ' DatabaseObject entries are checked against IsKnownDatabase, and other
                        ' types always stay.
                        For ctr6 = lo.Count - 1 To 0 Step -1

                            Select Case lo(ctr6).Type

                                Case LicensedObjectType.Database, LicensedObjectType.DatabaseObject

                                    If Not IsKnownDatabase(lo(ctr6).DBName) Then
                                        lo.RemoveAt(ctr6)
                                    End If

                            End Select

                        Next


                        Dim objectSerials() As String
                        Dim ctr7 As Integer
                        Dim ctr8 As Integer

                        lic = ""
                        serialKeys = ""

                        ' serialKeys collects normalized serials for the duplicate test, while lic
                        ' collects the same serials in their stored spelling for the output
                        ' record.
                        For ctr7 = 0 To lo.Count - 1

                            objectSerials = Nothing

                            If lo(ctr7).SerialNumber.Contains(";") Then
                                objectSerials = lo(ctr7).SerialNumber.Split(";"c)
                            Else
                                objectSerials = New String() {lo(ctr7).SerialNumber}
                            End If


                            For ctr8 = 0 To objectSerials.Length - 1

                                ' The test is a substring search over the joined key string rather
                                ' than a match against each separate entry.
                                If Not serialKeys.Contains(UCase(objectSerials(ctr8).Replace("-", "").Replace(" ", "").Replace("_", ""))) Then

                                    If Len(serialKeys) > 0 Then
                                        serialKeys &= ";"
                                    End If

                                    serialKeys &= UCase(objectSerials(ctr8).Replace("-", "").Replace(" ", "").Replace("_", ""))

                                    If Len(lic) > 0 Then
                                        lic &= ";"
                                    End If

                                    lic &= objectSerials(ctr8)

                                End If

                            Next

                        Next


                        'last create license data object
                        li = New LicensingData
                        ' Product name, mode, duration, trial settings and fallback come from the
                        ' class's own state, not from the stored rows.
                        li.LicensedProduct = _productName
                        li.Serial = lic
                        li.NumberOfLicenses = objcnt
                        li.LicensingMode = _licensingMode
                        li.LicenseDuration = _licenseSpan
                        li.AllowTrial = AllowFallback
                        li.TrialDuration = TrialPeriod
                        li.InstallDate = installDate
                        li.LastVerificationDate = lastVerification
                        li.LicensedObjects = New LicensedObjectList
                        li.LicensedObjects.AddRange(lo.ToArray)

                        ' The override is written only when some record supplied one after 2000;
                        ' otherwise the field keeps its default.
                        If expDate.Ticks < DateTimeOffset.MaxValue.Ticks Then
                            If expDate.Year > 2000 Then
                                li.LicenseExpirationOverride = expDate
                            End If
                        End If

                        ' This is the only assignment that makes the result non-empty, so any
                        ' earlier exception in the block leaves "".
                        _EVLEVANLicensing = FrameworkStore.CommonUtilities.Encrypt(Me.SerializeObjectXML(li), True)

                    Catch exi As Exception

                    End Try

                    ' Diagnostic logging happens only when the machine name is DEVMACHINE,
                    ' compared case-insensitively through UCase.
                    If UCase(Environment.MachineName) = "DEVMACHINE" Then
                        EventLog.WriteEntry("BravaVio", "Licensing data for " & tblName & ": " & _EVLEVANLicensing, EventLogEntryType.Information)
                    End If


            End Select

            cn.Close()

        Catch ex As Exception

            If UCase(Environment.MachineName) = "DEVMACHINE" Then
                EventLog.WriteEntry("BravaVio", "Error submitting data to EVLEVANSoftwareManagement: " & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Information)
            End If

        End Try

        ' The value is either the encrypted XML built above or the initial empty string.
        Return _EVLEVANLicensing

    End Function




End Class
