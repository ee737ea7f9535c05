Option Compare Text

Imports System.Xml.Serialization
Imports System.IO
Imports System.Security.Permissions
Imports System.Text
Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Public Class BravaVio

    ''' <summary>
    ''' Writes the licensing data to the licensing tables in the DB
    ''' </summary>
    ''' <param name="EncryptedData"></param>
    ''' <remarks></remarks>
    Friend Function SetDBLicenseData(ByVal EncryptedData As String) As String
        ' ErrValue ends up holding, as text, the row count returned by the last write command that
        ' succeeded. It stays empty when nothing was written, because every exception in this
        ' method is swallowed and leaves it unchanged.
        Dim ErrValue As String
        ErrValue = ""

        Try
            Dim oDBConnection As SqlConnection

            ' The connection string is built from ActUser.
            oDBConnection = New SqlConnection(GetConnectionString(ActUser))

            oDBConnection.Open()

            ' Only the two ACT user modes and the timed DB mode write anything. In any other mode
            ' the connection is opened and closed and an empty string is returned.
            Select Case _licensingMode
                Case LicensingMode.PerpetualACTUserLicense, LicensingMode.TimedACTUserLicense, LicensingMode.TimedDBLicense
                    ' TblName is the base name: a localized prefix joined to the product's
                    ' registry name. Per-object names are built from it by appending a separator
                    ' text and an upper-cased id.
                    Dim TblName As String = GetLocalizedText(3568) & GetRegistryName(_productName)
                    Dim MachineNames As New List(Of String)
                    Dim QueryMachineName As String = TblName

                    ' For ACT user modes with ActUser set, the first name gets ActUser's nested
                    ' property appended in upper case, read late-bound through two CallByName
                    ' calls. In timed DB mode the first name stays equal to TblName.
                    If (_licensingMode = LicensingMode.TimedACTUserLicense Or _licensingMode = LicensingMode.PerpetualACTUserLicense) AndAlso (ActUser IsNot Nothing) Then
                        QueryMachineName = QueryMachineName & GetLocalizedText(622) &
                            CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3418), CallType.Get).ToString().ToUpper()
                    End If
                    MachineNames.Add(QueryMachineName)

                    If _licensingMode = LicensingMode.TimedACTUserLicense Or _licensingMode = LicensingMode.PerpetualACTUserLicense Then
                        ' ACT user modes also decrypt the incoming data and deserialize it as
                        ' LicensingData to learn which licensed objects it covers.
                        Dim srxc As New XmlSerializer(GetType(LicensingData))
                        Dim RetStrng As String = FrameworkStore.CommonUtilities.Decrypt(EncryptedData, True)
                        Dim ld As LicensingData = CType(srxc.Deserialize(New StringReader(RetStrng)), LicensingData)

                        ' Each licensed object adds one name built the same way from its id, and
                        ' the Contains check keeps duplicates out. For example, two objects whose
                        ' ids match once upper-cased give one entry, and an id equal to the user
                        ' part added above is not listed twice.
                        For i = 0 To ld.LicensedObjects.Count - 1
                            If Not MachineNames.Contains(TblName & GetLocalizedText(622) & GetLicensedObjectId(ld.LicensedObjects(i)).ToUpper()) Then
                                MachineNames.Add(TblName & GetLocalizedText(622) & GetLicensedObjectId(ld.LicensedObjects(i)).ToUpper())
                            End If
                        Next
                    End If

                    Try
                        ' This command, built around TblName, runs before the per-name loop, and
                        ' any error from it is ignored, so the method goes on whether it succeeded
                        ' or not.
                        Dim MyCommand = New SqlCommand(GetLocalizedText(4066) & TblName & GetLocalizedText(3772), oDBConnection)
                        MyCommand.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try

                    Dim TblExists As Boolean = False
                    For i = 0 To MachineNames.Count - 1
                        QueryMachineName = MachineNames.Item(i)
                        TblExists = False
                        Try
                            ' Each name is probed with a scalar query converted by CBool. If the
                            ' probe throws, TblExists stays False and the first statement form is
                            ' taken.
                            TblExists = CBool(New SqlCommand(GetLocalizedText(4152) & QueryMachineName & GetLocalizedText(4280), oDBConnection).ExecuteScalar())
                        Catch ex As Exception
                        End Try

                        ' A false probe selects the statement that places the name before the data
                        ' and the ActUser value; a true probe selects the one that places the name
                        ' last. Errors in either are swallowed, so one failing name does not stop
                        ' the remaining names.
                        If TblExists = False Then
                            Try
                                ' The same Replace substitution is applied to EncryptedData in
                                ' both branches before it is embedded in the command text.
                                ErrValue = CStr(New SqlCommand(GetLocalizedText(4288) & QueryMachineName & GetLocalizedText(4496) &
                                    EncryptedData.Replace(GetLocalizedText(4510), GetLocalizedText(4516)) & GetLocalizedText(4524) &
                                    CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3418), CallType.Get).ToString() &
                                    GetLocalizedText(4536), oDBConnection).ExecuteNonQuery())
                            Catch ex As Exception
                            End Try
                        Else
                            Try
                                ErrValue = CStr(New SqlCommand(GetLocalizedText(4572) &
                                    EncryptedData.Replace(GetLocalizedText(4510), GetLocalizedText(4516)) & GetLocalizedText(4668) &
                                    CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3418), CallType.Get).ToString() &
                                    GetLocalizedText(4706) & QueryMachineName & GetLocalizedText(4510), oDBConnection).ExecuteNonQuery())
                            Catch ex As Exception
                            End Try
                        End If

                    Next

                    ' After the loop QueryMachineName holds the last list entry. It differs from
                    ' TblName whenever the list had more than one name or the first name was
                    ' user-specific. Only then is the base name probed and, if present, a further
                    ' statement built on TblName is run. In timed DB mode the list holds only
                    ' TblName, so this step is skipped.
                    If TblName <> QueryMachineName Then
                        TblExists = False
                        Try
                            TblExists = CBool(New SqlCommand(GetLocalizedText(4152) & TblName & GetLocalizedText(4280), oDBConnection).ExecuteScalar())
                        Catch ex As Exception
                        End Try

                        If TblExists Then
                            Try
                                ErrValue = CStr(New SqlCommand(GetLocalizedText(4792) & TblName & GetLocalizedText(4510), oDBConnection).ExecuteNonQuery())
                            Catch ex As Exception
                            End Try
                        End If
                    End If
            End Select

            oDBConnection.Close()
        Catch ex As Exception
            'No values in DB possibly and an error
        End Try

        Return ErrValue

    End Function

    ''' <summary>
    ''' Returns the licensing record for the current mode, or for ModeOverride when that is not
    ''' Unknown. It reads encrypted text from the registry or the database, then decrypts and
    ''' deserializes it. When nothing is stored it builds a new trial record from the class settings
    ''' and normally saves it. Unexpected errors inside the Try are logged and give Nothing.
    ''' </summary>
    Friend Function GetLocalLicensingData(Optional ByVal ModeOverride As LicensingMode = LicensingMode.Unknown) As LicensingData
        Dim RegKeyName As String

        ' Legacy registry data is migrated first so the reads below find it under the new encoded
        ' key name. This call sits outside the Try, so a migration failure reaches the caller
        ' instead of being logged.
        MoveLegacyLicensingData()

        ' The key name is a localized prefix plus the encoded product name, so it matches the key
        ' MoveLegacyLicensingData writes to.
        RegKeyName = GetLocalizedText(4872) & GetEncodedRegistryName()

        Try
            Dim EncryptedData As String = ""
            Dim ld As LicensingData = Nothing
            Dim currentMode As LicensingMode = _licensingMode

            'Modefy mode if the override was set
            If ModeOverride <> LicensingMode.Unknown Then
                currentMode = ModeOverride
            End If

            Try
                ' Machine modes read from LocalMachine, Windows user modes from CurrentUser, and
                ' DB and ACT user modes from GetDBLicenseData. The registry cases all use the same
                ' value name. A read error is logged and leaves EncryptedData empty, as does an
                ' Unknown mode.
                Select Case currentMode
                    Case LicensingMode.PerpetualMachineSerial
                        EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                    Case LicensingMode.TimedWindowsUserLicense
                        EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                    Case LicensingMode.PerpetualWindowsUserSerial
                        EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                    Case LicensingMode.TimedMachineLicense
                        EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                    Case LicensingMode.TimedDBLicense
                        EncryptedData = GetDBLicenseData()
                    Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                        'Only fetching data from DB
                        EncryptedData = GetDBLicenseData()
                End Select
            Catch ex As Exception
                EventLog.WriteEntry("BravaVio", GetLocalizedText(4962) & ex.Message & GetLocalizedText(260) & ex.StackTrace, EventLogEntryType.Error)
            End Try

            'If the data waas not retrieved then look in registry maybe we are lucky and we are running as a user
            'that has the rights to read/write in the current hive
            If EncryptedData.Trim().Length = 0 And AllowFallback Then
                ' The fallback runs only when nothing was read and AllowFallback is set. TryMode
                ' is the timed Windows-user mode, so the lookup goes to the CurrentUser hive under
                ' the same key name.
                Dim TryMode As LicensingMode = LicensingMode.TimedWindowsUserLicense
                Try
                    Select Case TryMode
                        Case LicensingMode.TimedMachineLicense
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.PerpetualMachineSerial
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.PerpetualWindowsUserSerial
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.TimedDBLicense
                            EncryptedData = GetDBLicenseData()
                        Case LicensingMode.TimedWindowsUserLicense
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                            'Only fetching data from DB
                            EncryptedData = GetDBLicenseData()
                    End Select
                Catch ex As Exception
                    EventLog.WriteEntry("BravaVio", GetLocalizedText(5108) & ex.Message & GetLocalizedText(260) & ex.StackTrace, EventLogEntryType.Error)
                End Try

                ' If the fallback also finds nothing, a fresh record is built with TryMode as its
                ' mode. A first run therefore produces a Windows-user trial record dated with the
                ' current offset time and lasting TrialPeriod.
                If EncryptedData.Trim().Length = 0 Then
                    'Nothing found in registry for keyed value then create new licensing data.
                    ld = New LicensingData
                    SetLicensingMode(ld, TryMode)
                    SetAllowTrial(ld, AllowFallback)
                    SetInstallDate(ld, GetCurrentOffsetTime())
                    SetTrialDuration(ld, TrialPeriod)
                    SetLicensedProduct(ld, _productName)

                    ' StackFrame(1) is the calling method. When its upper-cased name equals the
                    ' localized text, saving is skipped; otherwise the new record is stored
                    ' through SetLocalLicensingData. Option Compare Text also makes this
                    ' comparison case-insensitive.
                    If New StackFrame(1).GetMethod().Name.ToUpper() <> GetLocalizedText(5254) Then
                        SetLocalLicensingData(ld, GetLicensingMode(ld))
                    End If

                    ' The saved data is read back according to the record's mode, so the normal
                    ' decrypt path below handles it. If the save was skipped or wrote nothing
                    ' readable, EncryptedData stays empty and the Else branch builds another
                    ' record.
                    Select Case GetLicensingMode(ld)
                        Case LicensingMode.PerpetualMachineSerial
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.PerpetualWindowsUserSerial
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.TimedMachineLicense
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.TimedWindowsUserLicense
                            EncryptedData = ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, RegKeyName, GetLocalizedText(4950))
                        Case LicensingMode.TimedDBLicense
                            EncryptedData = GetDBLicenseData()
                        Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                            'Only fetching data from DB
                            EncryptedData = GetDBLicenseData()
                    End Select
                End If
            End If

            If EncryptedData.Trim().Length > 0 Then
                ' Non-empty text is decrypted with the same Decrypt call and flag used by
                ' SetDBLicenseData. Decryption or XML errors fall to the outer Catch and yield
                ' Nothing.
                Dim RetStrng As String = FrameworkStore.CommonUtilities.Decrypt(EncryptedData, True)

                Dim srxc As XmlSerializer = New XmlSerializer(GetType(LicensingData))

                Dim sw As StringReader = New StringReader(RetStrng)
                ld = CType(srxc.Deserialize(sw), LicensingData)
            Else
                ' This record takes currentMode rather than TryMode. Unless the same caller-name
                ' check applies, it is saved with mode Unknown.
                ld = New LicensingData
                SetAllowTrial(ld, AllowFallback)
                SetInstallDate(ld, GetCurrentOffsetTime())
                SetTrialDuration(ld, TrialPeriod)
                SetLicensedProduct(ld, _productName)
                SetLicensingMode(ld, currentMode)

                If New StackFrame(1).GetMethod().Name.ToUpper() <> GetLocalizedText(5254) Then SetLocalLicensingData(ld, LicensingMode.Unknown)
            End If

            ' The check is made against Me.Mode, not currentMode, so ModeOverride does not decide
            ' whether this step runs.
            If Me.Mode = LicensingMode.PerpetualACTUserLicense Or Me.Mode = LicensingMode.TimedACTUserLicense Then
                ld = CombineLicensingData({ld, ld})
            End If

            Return ld
        Catch ex As Exception
            EventLog.WriteEntry("BravaVio", GetLocalizedText(5300) & ex.Message & GetLocalizedText(260) & ex.StackTrace, EventLogEntryType.Error)

            Return Nothing
        End Try
    End Function

    Private Function GetEncodedRegistryName() As String
        ' The key name is Base64 of the UTF-8 bytes of the registry name, with one localized text
        ' removed. The same product name always gives the same result. As a worked size, a 5-byte
        ' name gives 4 × ceil(5/3) = 8 Base64 characters before the removal.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(GetRegistryName(_productName))).Replace(GetLocalizedText(5408), "")
    End Function


    ''' <summary>
    ''' Copies the value from the old plain-named key to the new encoded-name key in the hive for
    ''' the current mode, then deletes the old key. Any failure is rethrown as a new exception with
    ''' a localized message, and the original exception is not attached.
    ''' </summary>
    Private Sub MoveLegacyLicensingData()
        Dim RegKeyNameOld As String
        Dim RegKeyNameNew As String
        Dim regRoot As RegistryKey
        Dim regHive As RegistryHive
        Dim data As String

        Try
            RegKeyNameOld = ""
            RegKeyNameNew = ""
            regRoot = Nothing
            ' Modes other than machine and Windows user modes keep this CurrentUser default, so DB
            ' and ACT modes migrate within the current user's hive.
            regHive = RegistryHive.CurrentUser

            'Define old and new key names
            RegKeyNameOld = GetLocalizedText(5414) & GetRegistryName(_productName)
            RegKeyNameNew = GetLocalizedText(4872) & GetEncodedRegistryName()

            Select Case _licensingMode
                Case LicensingMode.TimedMachineLicense, LicensingMode.PerpetualMachineSerial
                    regHive = RegistryHive.LocalMachine
                Case LicensingMode.TimedWindowsUserLicense, LicensingMode.PerpetualWindowsUserSerial
                    regHive = RegistryHive.CurrentUser
            End Select

            'Determine the current key root we are working with
            Select Case regHive
                Case RegistryHive.ClassesRoot
                    regRoot = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    regRoot = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    regRoot = Registry.LocalMachine
                Case RegistryHive.Users
                    regRoot = Registry.Users
                Case RegistryHive.PerformanceData
                    regRoot = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    regRoot = Registry.CurrentConfig
                Case RegistryHive.DynData
                    regRoot = Registry.PerformanceData
            End Select

            'Find old key root value
            'Only migrate if the old key exists.
            If (OldRegKeyExists(regRoot)) Then

                ' The old value is read under its own value name and written below under the value
                ' name GetLocalLicensingData reads. A missing value moves as an empty string.
                data = GetOldKeyValue(regRoot)

                'Check if new Key with new encoded value exists.
                If Not NewRegKeyExists(regRoot) Then
                    ' The created key is closed at once; it is reopened writable on the next step
                    ' to set the value.
                    regRoot.CreateSubKey(RegKeyNameNew).Close()
                End If

                'Create data in new key so we can safely remove the old key.
                regRoot.OpenSubKey(RegKeyNameNew, True).SetValue(GetLocalizedText(4950), data, RegistryValueKind.String)

                ' The value is written before the delete, so a failed delete leaves both keys in
                ' place and the migration repeats on the next call. RegistryKey.DeleteSubKey
                ' throws when the key has subkeys, which the Catch turns into the generic
                ' exception.
                regRoot.DeleteSubKey(RegKeyNameOld)
            End If

        Catch ex As Exception
            Throw New Exception(GetLocalizedText(5456))
        End Try

    End Sub

    ''' <summary>
    ''' Opens the old key read-only and returns its value as a string. A missing key or a missing
    ''' value both come back as an empty string, never Nothing.
    ''' </summary>
    Private Function GetOldKeyValue(Key As RegistryKey) As String
        Dim HKey As RegistryKey
        Dim data As String
        Dim RegKeyNameOld As String

        HKey = Nothing
        data = ""

        RegKeyNameOld = GetLocalizedText(5414) & GetRegistryName(_productName)
        HKey = Key.OpenSubKey((RegKeyNameOld))

        If HKey IsNot Nothing Then
            data = CStr(HKey.GetValue(GetLocalizedText(5506)))
        End If

        If data Is Nothing Then
            data = ""
        End If

        Return data
    End Function

    Private Function NewRegKeyExists(Key As RegistryKey) As Boolean
        Dim HKey As RegistryKey

        ' Existence is tested by trying to open the encoded-name key; a Nothing result means it is
        ' absent.
        HKey = Key.OpenSubKey(GetLocalizedText(4872) & GetEncodedRegistryName())

        'Check if they key does not exist
        If HKey Is Nothing Then
            NewRegKeyExists = False
        Else
            NewRegKeyExists = True
        End If
    End Function

    Private Function OldRegKeyExists(Key As RegistryKey) As Boolean
        Dim HKey As RegistryKey

        ' Same open-and-test check as NewRegKeyExists, applied to the old plain-named key that
        ' MoveLegacyLicensingData migrates from.
        HKey = Key.OpenSubKey(GetLocalizedText(5414) & GetRegistryName(_productName))

        'Check if they key does not exist
        If HKey Is Nothing Then
            OldRegKeyExists = False
        Else
            OldRegKeyExists = True
        End If
    End Function

End Class
