' Reads and writes the locally stored licence, and fetches licence data from the licensing web
' service. SetLocalLicensingData may merge incoming data with what is already stored, then
' serialises and encrypts it. The licensing mode decides whether it goes to the registry or
' through SetDBLicenseData. GetServerLicensingData fetches a licence for a serial and falls back
' to GetServerLicensingDataManual when the call fails. GetServerLicensingDataForUser requests
' active licences for a CPU identifier and a master database name read through ActUser. It relies
' on IsDemoDB to skip demo databases.
Option Compare Text

Imports System.Data.SqlClient

Partial Public Class BravaVio

#Region "Registry Functions..."

    ''' <summary>
    ''' NoInlining keeps this method in its own stack frame, so StackFrame(1) below names the method
    ''' that called it directly.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Sub SetLocalLicensingData(ByVal LicenseData As LicensingData, Optional ByVal ModeOverride As LicensingMode = LicensingMode.Unknown)

        Dim strRegPath As String
        Dim callerName As String

        ' The same key path serves both the CurrentUser and LocalMachine hives below; only the
        ' hive changes with the mode.
        strRegPath = GetLocalizedText(4872) & GetEncodedRegistryName()

        callerName = ""

        Try

            ' Frame 1 is the immediate caller; if the lookup throws, callerName stays empty and
            ' the merge check below still runs.
            callerName = New Diagnostics.StackFrame(1).GetMethod().Name

        Catch ex As Exception
        End Try

        ' Under Option Compare Text this = comparison ignores case anyway; the incoming data is
        ' logged as XML only on the machine whose name matches the looked-up text.
        If UCase(Environment.MachineName) = GetLocalizedText(268) Then
            WriteEventLog("BravaVio", GetLocalizedText(5532) & SerializeObjectXML(LicenseData), EventLogEntryType.Information)
        End If

        Dim storedData As LicensingData
        Dim incomingData As LicensingData

        ' Read before anything is written, so storedData holds the previously stored data.
        ' incomingData keeps the incoming data as it was before any merge, for the warning log.
        storedData = GetLocalLicensingData(LicensingMode.Unknown)
        incomingData = LicenseData

        ' Merging happens only when the caller's name differs from the looked-up text and Mode is
        ' one of the two ACT user modes; the incoming data is passed first and the stored data
        ' second.
        If UCase(callerName) <> GetLocalizedText(5602) Then
            If Mode = LicensingMode.PerpetualACTUserLicense Or Mode = LicensingMode.TimedACTUserLicense Then
                LicenseData = CombineLicensingData(New LicensingData() {LicenseData, storedData})
            End If
        End If

        ' A serial that was stored but is missing from the data about to be written raises a
        ' warning that records the stored, incoming and merged data. For example, a stored Serial
        ' "X1" with an incoming blank Serial in a non-ACT mode is logged. The write still goes
        ' ahead.
        If Len(Trim(storedData.Serial)) > 0 And Len(Trim(LicenseData.Serial)) = 0 Then
            Try
                ' A logging failure is swallowed so the write below still happens.
                WriteEventLog("BravaVio", GetLocalizedText(5646) & storedData.Serial & GetLocalizedText(5710) & SerializeObjectXML(storedData) & GetLocalizedText(5888) & SerializeObjectXML(incomingData) & GetLocalizedText(5916) & SerializeObjectXML(LicenseData), EventLogEntryType.Warning)
            Catch ex As Exception
            End Try
        End If

        Dim eMode As LicensingMode

        ' The target normally comes from _licensingMode, but any ModeOverride other than Unknown
        ' wins. For example, TimedMachineLicense overridden by TimedWindowsUserLicense writes to
        ' CurrentUser instead of LocalMachine.
        eMode = _licensingMode

        If ModeOverride <> LicensingMode.Unknown Then
            eMode = ModeOverride
        End If

        If UCase(Environment.MachineName) = GetLocalizedText(268) Then
            WriteEventLog("BravaVio", GetLocalizedText(5954) & SerializeObjectXML(LicenseData), EventLogEntryType.Information)
        End If

        Dim strEncryptedLicenseData As String

        ' Serialised and encrypted once; every branch below stores this same string.
        strEncryptedLicenseData = FrameworkStore.CommonUtilities.Encrypt(SerializeObjectXML(LicenseData), True)

        ' User modes go to CurrentUser, machine modes to LocalMachine, and DB and ACT modes to
        ' SetDBLicenseData. With no Case Else, any other mode, Unknown included, writes nothing.
        Select Case eMode

            Case LicensingMode.TimedWindowsUserLicense
                FrameworkStore.CommonUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegPath, GetLocalizedText(4950), strEncryptedLicenseData, False)

            Case LicensingMode.PerpetualWindowsUserSerial
                FrameworkStore.CommonUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegPath, GetLocalizedText(4950), strEncryptedLicenseData, False)

            Case LicensingMode.TimedMachineLicense
                FrameworkStore.CommonUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.LocalMachine, strRegPath, GetLocalizedText(4950), strEncryptedLicenseData, False)

            Case LicensingMode.PerpetualMachineSerial
                FrameworkStore.CommonUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.LocalMachine, strRegPath, GetLocalizedText(4950), strEncryptedLicenseData, False)

            Case LicensingMode.TimedDBLicense
                SetDBLicenseData(strEncryptedLicenseData)

            Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                SetDBLicenseData(strEncryptedLicenseData)

        End Select

    End Sub


    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function GetServerLicensingData(ByVal Serial As String, ByVal LicensedProduct As String, Optional ByVal ReturnAllLicensedObjects As Boolean = True) As LicensingData

        Dim strLic As String

        Dim objWS As BravaVioWS.BravaVioWS
        Dim tokenSuffix As String
        Dim serviceResponse As WebServiceResponse

        ' Stays Nothing when offline, when the answer contains neither expected marker, or when it
        ' is a service response with no error message.
        Dim res As LicensingData = Nothing

        Try

            If IsOnline() Then

                ' A blank serial skips the service and returns defaults built from this object's
                ' own settings, with the product name placed in Serial.
                If Len(Trim(Serial)) = 0 Then

                    res = New LicensingData
                    res.Serial = LicensedProduct
                    res.TrialDuration = TrialPeriod
                    res.LicenseDuration = _licenseSpan
                    res.AllowTrial = AllowFallback
                    res.LicensingMode = _licensingMode

                Else
                    objWS = New BravaVioWS.BravaVioWS()

                    RefreshToken()

                    tokenSuffix = ""

                    Try

                        ' The suffix, built around the master database name, is added only when
                        ' ActUser's late-bound flag is true; any failure reading it leaves the
                        ' plain token.
                        If Not ActUser Is Nothing Then
                            If CBool(CallByName(ActUser, GetLocalizedText(3544), CallType.Get)) Then
                                tokenSuffix = GetLocalizedText(3874) & GetMasterDBName() & GetLocalizedText(3880)
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' With ReturnAllLicensedObjects, which is the default, the suffix is dropped
                    ' and the plain token is sent.
                    If ReturnAllLicensedObjects Then tokenSuffix = ""
                    Try

                        strLic = objWS.GetLicense(Serial, LicensedProduct, GetLocalizedText(1102), _accessToken & tokenSuffix)

                        ' The response text is classified by the marker it contains: one means a
                        ' WebServiceResponse wrapper, the other serialised LicensingData.
                        If strLic.Contains(GetLocalizedText(2708)) Then

                            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(WebServiceResponse))
                            serviceResponse = serializer.Deserialize(StringToStream(strLic))

                            If Len(Trim(serviceResponse.ErrorMessage)) > 0 Then
                                ' This throw is caught by the inner Catch below, so a
                                ' service-reported error also leads to the manual fallback.
                                Throw New Exception(GetLocalizedText(2748) & Serial & GetLocalizedText(2892) & serviceResponse.ErrorMessage)
                            End If

                        ElseIf strLic.Contains(GetLocalizedText(6026)) Then

                            If UCase(Environment.MachineName) = GetLocalizedText(268) Then
                                WriteEventLog("BravaVio", GetLocalizedText(6056) & strLic, EventLogEntryType.Information)
                            End If

                            Dim sNew As New System.Xml.Serialization.XmlSerializer(GetType(LicensingData))

                            res = sNew.Deserialize(StringToStream(strLic))

                        End If

                    Catch ex As Exception

                        ' Any failure of the call, the parsing or a reported error falls back to
                        ' GetServerLicensingDataManual with the same arguments.
                        res = GetServerLicensingDataManual(Serial, LicensedProduct, ReturnAllLicensedObjects)
                    End Try

                End If

            End If
        Catch ex As Exception

            ' Failures outside the inner block, such as from IsOnline, RefreshToken or the
            ' fallback itself, are rethrown as a new exception carrying only the message.
            Throw New Exception(GetLocalizedText(6104) & ex.Message & GetLocalizedText(6234))

        End Try


        Return res
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function GetServerLicensingDataForUser() As LicensingData

        Dim objWS As BravaVioWS.BravaVioWS
        Dim res As LicensingData = Nothing
        ' Every failure is swallowed here, so callers get Nothing rather than an exception.
        Try

            If IsOnline() Then

                objWS = New BravaVioWS.BravaVioWS()

                RefreshToken()

                Dim strCPUID As String
                Dim strDBName As String

                strCPUID = ""
                strDBName = ""


                Try

                    If Not ActUser Is Nothing Then
                        ' Both values stay empty unless the ActUser flag is true and IsDemoDB
                        ' returns False, so a demo database never reaches the service.
                        If CBool(CallByName(ActUser, GetLocalizedText(3544), CallType.Get)) Then

                            If Not IsDemoDB() Then
                                strDBName = GetMasterDBName()
                                ReadMasterMachineName()
                                strCPUID = UCase(CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3418), CallType.Get).ToString())
                            End If

                        End If
                    End If
                Catch ex As Exception
                End Try

                ' The service is asked only when both the CPU identifier and the database name are
                ' non-blank.
                If Len(Trim(strCPUID)) > 0 And Len(Trim(strDBName)) > 0 Then
                    Dim strLic As String

                    Try

                        strLic = objWS.GetActiveLicenses(strCPUID, strDBName, _productName, GetLocalizedText(1102), _accessToken)

                        If strLic.Contains(GetLocalizedText(6026)) Then

                            If UCase(Environment.MachineName) = GetLocalizedText(268) Then
                                WriteEventLog("BravaVio", GetLocalizedText(6056) & strLic, EventLogEntryType.Information)
                            End If

                            Dim sNew As New System.Xml.Serialization.XmlSerializer(GetType(LicensingData))
                            res = sNew.Deserialize(StringToStream(strLic))
                        End If


                    Catch ex As Exception
                        ' Service or parsing failures are logged as errors and leave res as
                        ' Nothing.
                        WriteEventLog("BravaVio", GetLocalizedText(6566) & ex.Message & GetLocalizedText(260) & ex.StackTrace, EventLogEntryType.Error)
                    End Try

                End If



            End If

        Catch ex As Exception
        End Try

        Return res
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function IsDemoDB() As Boolean

        ' Any failure, such as a connection that cannot be opened, leaves the result False.
        Dim res As Boolean = False

        Try
            If Not ActUser Is Nothing Then
                If CBool(CallByName(ActUser, GetLocalizedText(3544), CallType.Get)) Then
                    Dim CON As New SqlConnection(GetConnectionString(ActUser))

                    If CON.State <> ConnectionState.Open Then
                        CON.Open()
                    End If
                    Dim SQL As String

                    Dim CMD As SqlCommand
                    Dim strDemoDBIndicator As String

                    strDemoDBIndicator = ""

                    SQL = GetLocalizedText(6658)

                    Try
                        CMD = New SqlCommand(SQL, CON)
                        ' A failed query leaves the indicator empty instead of ending the check.
                        strDemoDBIndicator = CStr(CMD.ExecuteScalar())
                    Catch ex As Exception
                    End Try
                    If strDemoDBIndicator = GetLocalizedText(6774) Then
                        ' Both conditions must hold: the scalar result must match, and the
                        ' database name must contain both looked-up texts at once.
                        If CON.Database.Contains(GetLocalizedText(6780)) And CON.Database.Contains(GetLocalizedText(6790)) Then
                            res = True
                        End If

                    End If
                End If

            End If
        Catch ex As Exception
        End Try
        Return res
    End Function

#End Region

End Class
