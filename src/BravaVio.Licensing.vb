Option Compare Text

Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices
Imports System.Diagnostics


Partial Public Class BravaVio

    ' ##################################################################################
    '   Public Methods
    ' ##################################################################################

    ''' <summary>
    ''' returns true if the local licensing data contains a valid license for this object.
    ''' the licensing data is refreshed from the server first.
    ''' Will return true for perpetual and timed licenses
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function IsLicensed() As Boolean
        Dim licensed As Boolean = False
        Dim licensingData As BravaVio.LicensingData = Nothing

        ' RefreshLicensingData is forced first so that the check runs against freshly merged data.
        ' Any exception leaves the result False and is logged.
        Try
            RefreshLicensingData(True)

            Try
                licensingData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

            Catch passthruEx As Exception
            End Try

            ' Licensed requires local data and a last verification no older than the grace period.
            ' For example, verified on day 0 with a 7-day grace period stays eligible through day
            ' 7.
            If (Not licensingData Is Nothing) Then

                ' the last verification plus the grace period has to be later than now
                If (GetLastVerificationDate2(licensingData).Add(_gracePeriod).Ticks >= GetCurrentOffsetTime().Ticks) Then
                    ' now check any time validity and serial validity with the local serial
                    Select Case _licensingMode
                        ' Unknown matches no rule, so the result stays False.
                        Case BravaVio.LicensingMode.Unknown
                            ' unknown - should not get this type here

                        Case BravaVio.LicensingMode.PerpetualMachineSerial
                            ' perpetual validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                licensed = True
                            End If

                        Case BravaVio.LicensingMode.PerpetualWindowsUserSerial
                            ' perpetual validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                licensed = True
                            End If

                        Case BravaVio.LicensingMode.PerpetualACTUserLicense, BravaVio.LicensingMode.TimedACTUserLicense
                            ' validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                ' An expiration with a year above 1900 counts as set. If it is set
                                ' and already passed, the result is not licensed. If it is set and
                                ' in the future, the result is licensed without checking the
                                ' duration.
                                If (Not (GetLicenseExpiration(licensingData) = Nothing)) Then
                                    If (GetLicenseExpiration(licensingData).Year > 1900) Then
                                        If (GetLicenseExpiration(licensingData).Ticks < GetCurrentOffsetTime().Ticks) Then
                                            Exit Select
                                        End If
                                        licensed = True
                                        Exit Select
                                    End If
                                End If
                                ' now check the install date plus the license duration
                                If (GetInstallDate(licensingData).Add(GetLicenseDuration(licensingData)).Ticks >= GetCurrentTime().Ticks) Then
                                    licensed = True
                                End If
                            End If

                        Case BravaVio.LicensingMode.TimedMachineLicense
                            ' validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                If (Not (GetLicenseExpiration(licensingData) = Nothing)) Then
                                    If (GetLicenseExpiration(licensingData).Year > 1900) Then
                                        If (GetLicenseExpiration(licensingData).Ticks < GetCurrentOffsetTime().Ticks) Then
                                            Exit Select
                                        End If
                                        licensed = True
                                        Exit Select
                                    End If
                                End If
                                ' now check the install date plus the license duration
                                If (GetInstallDate(licensingData).Add(GetLicenseDuration(licensingData)).Ticks >= GetCurrentTime().Ticks) Then
                                    licensed = True
                                End If
                            End If

                        Case BravaVio.LicensingMode.TimedWindowsUserLicense
                            ' validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                If (Not (GetLicenseExpiration(licensingData) = Nothing)) Then
                                    If (GetLicenseExpiration(licensingData).Year > 1900) Then
                                        If (GetLicenseExpiration(licensingData).Ticks < GetCurrentOffsetTime().Ticks) Then
                                            Exit Select
                                        End If
                                        licensed = True
                                        Exit Select
                                    End If
                                End If
                                ' now check the install date plus the license duration
                                If (GetInstallDate(licensingData).Add(GetLicenseDuration(licensingData)).Ticks >= GetCurrentTime().Ticks) Then
                                    licensed = True
                                End If
                            End If

                        Case BravaVio.LicensingMode.TimedDBLicense
                            ' validity
                            If (IsInLicensedObjects(GetLicensedObject(), GetLicensedObjects(licensingData))) Then
                                If (Not (GetLicenseExpiration(licensingData) = Nothing)) Then
                                    If (GetLicenseExpiration(licensingData).Year > 1900) Then
                                        If (GetLicenseExpiration(licensingData).Ticks < GetCurrentOffsetTime().Ticks) Then
                                            Exit Select
                                        End If
                                        licensed = True
                                        Exit Select
                                    End If
                                End If
                                ' now check the install date plus the license duration
                                If (GetInstallDate(licensingData).Add(GetLicenseDuration(licensingData)).Ticks >= GetCurrentTime().Ticks) Then
                                    licensed = True
                                End If
                            End If

                    End Select
                End If
            End If

            ' finally check that a licensed result has not passed the expiration date
            If (licensed) Then
                ' The expiration is checked again for every mode, perpetual ones included, so a
                ' set and passed expiration always gives False. licensingData is non-null here
                ' because licensed can only be True when it was loaded.
                If (GetLicenseExpiration(licensingData).Year > 1900) Then
                    If (GetCurrentOffsetTime().Ticks > GetLicenseExpiration(licensingData).Ticks) Then
                        licensed = False
                    End If
                End If
            End If

        Catch ex As Exception
            WriteEventLog("BravaVio", "IsLicensed failed " & ex.Message & "." & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return licensed
    End Function

    ''' <summary>
    ''' returns true if a refresh is needed
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function NeedsRefresh() As Boolean
        Dim result As Boolean
        Dim licensingData As BravaVio.LicensingData
        Dim lastRefreshDateTimeOffSet As DateTimeOffset

        result = False
        licensingData = Nothing

        Try
            licensingData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

        Catch passthruEx As Exception
        End Try

        ' Missing or unreadable local data reports no refresh needed. Only an expired grace period
        ' returns True.
        If (Not licensingData Is Nothing) Then

            lastRefreshDateTimeOffSet = GetLastVerificationDate2(licensingData)
            lastRefreshDateTimeOffSet = lastRefreshDateTimeOffSet.Add(_gracePeriod)
            If (lastRefreshDateTimeOffSet.Ticks < GetCurrentOffsetTime().Ticks) Then
                result = True
            End If
        End If

        Return result
    End Function


    ''' <summary>
    ''' returns true if the trial is allowed and the trial period is not yet expired
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function IsWithinTrialPeriod() As Boolean
        Dim result As Boolean
        Dim licensingData As BravaVio.LicensingData
        Dim firstRunDateTimeOffSet As DateTimeOffset

        result = False

        ' Without AllowFallback the result is always False. Exceptions from loading local data are
        ' not caught here and reach the caller.
        If (AllowFallback) Then
            licensingData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

            firstRunDateTimeOffSet = GetInstallDate(licensingData)
            ' The trial ends at the install date plus the trial duration. For example, installed
            ' on day 0 with a 14-day trial is within the trial through day 14.
            firstRunDateTimeOffSet = firstRunDateTimeOffSet.Add(GetTrialDuration(licensingData))
            If (firstRunDateTimeOffSet.Ticks >= GetCurrentTime().Ticks) Then
                result = True
            End If
        End If

        Return result
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ActivationRefreshExpirationDateTimeOffset() As DateTimeOffset
        Dim result As DateTimeOffset
        Dim licensingData As BravaVio.LicensingData
        Dim activationDateTimeOffSet As DateTimeOffset

        licensingData = Nothing

        Try
            licensingData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

        Catch passthruEx As Exception
        End Try

        ' With no local data the current time is returned, so the refresh is already due.
        If (licensingData Is Nothing) Then
            ' licensing data is absent - so return the current time
            result = GetCurrentOffsetTime()
        Else
            activationDateTimeOffSet = GetLastVerificationDate2(licensingData)
            ' The result is the last verification plus the grace period, the same limit that
            ' IsLicensed and NeedsRefresh test.
            result = activationDateTimeOffSet.Add(_gracePeriod)
        End If

        Return result
    End Function

    ''' <summary>
    ''' assigns values to local licensing data (verification date, license duration, expiration, number of licenses, licensed objects)
    ''' from the licensing data returned from the server.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub RefreshLicensingData(ByVal Force As Boolean)
        Dim timeSinceLastAttempt As TimeSpan

        ' Option Compare Text makes this = comparison case-insensitive. Diagnostic entries are
        ' written only when the machine name matches localized text 268.
        If (UCase(GetMachineName()) = GetLocalizedText(268)) Then
            WriteEventLog("BravaVio", "RefreshLicensingData called again inadvertently (Force is " & Force & ")", EventLogEntryType.Information)
        End If

        ' test whether force is true but we already tried to call in the last 5 seconds - if so just leave
        Try
            If (Force) Then
                ' Forced calls within 5 seconds of the last completed refresh return without doing
                ' anything. For example, a refresh at 10:00:00 followed by a forced call at
                ' 10:00:03 gives 3 s, which is under 5, so the sub exits. Before the first refresh
                ' _lastRefreshTime is the default value, so the gap is huge and the call goes
                ' ahead.
                timeSinceLastAttempt = TimeSpan.FromTicks(GetCurrentTime().Ticks - _lastRefreshTime.Ticks)
                If (timeSinceLastAttempt.TotalSeconds < 5) Then
                    Exit Sub
                End If
            End If

        Catch ex As Exception
        End Try

        ' then get the licensingData from the local data, or from the server if it has no licenses

        Try
            Dim value As BravaVio.LicensingData = Nothing
            Dim licensingDataServerActivationRefresh As BravaVio.LicensingData = Nothing

            Try
                value = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)
            Catch ex As Exception
            End Try

            ' The server is asked for this user's data only when there is no local data or it
            ' holds zero licences. Its answer replaces the local data only if it has at least one
            ' licence.
            If (value Is Nothing OrElse GetNumberOfLicenses(value) = 0) Then
                Try
                    Dim licensingDataOnServer As BravaVio.LicensingData = GetServerLicensingDataForUser()
                    If (GetNumberOfLicenses(licensingDataOnServer) > 0) Then
                        value = licensingDataOnServer
                    End If

                Catch ex As Exception
                End Try
            End If

            ' A non-forced refresh is skipped while the last verification plus the grace period is
            ' still at or after now.
            If (Force = False) Then
                ' see if activation has already been refreshed within the grace period
                ' if it is not refreshed then call it - otherwise skip the refresh
                If (GetLastVerificationDate2(value).Add(_gracePeriod).Ticks >= GetCurrentOffsetTime().Ticks) Then
                    GoTo Skip
                End If
            End If

            If (UCase(GetMachineName()) = GetLocalizedText(268)) Then
                WriteEventLog("BravaVio", "Serial:" & SerializeObjectXML(value), EventLogEntryType.Information)
            End If
            If (Not (value Is Nothing)) Then
                Dim serialKeys As String
                Dim serials As String
                Try
                    ' Server errors are swallowed here. The refresh data then stays Nothing, the
                    ' merge is skipped and the local data is still saved unchanged.
                    licensingDataServerActivationRefresh = GetServerLicensingData(GetSerial(value), GetLicensedProduct(value), False)
                    If (UCase(GetMachineName()) = GetLocalizedText(268)) Then
                        WriteEventLog("BravaVio", "S.RefreshedFromServer:" & SerializeObjectXML(licensingDataServerActivationRefresh), EventLogEntryType.Information)
                    End If

                Catch ex As Exception
                    If (UCase(GetMachineName()) = GetLocalizedText(268)) Then
                        WriteEventLog("BravaVio", "S Exception:" & ex.Message & "." & ex.StackTrace, EventLogEntryType.Error)
                    End If
                End Try

                ' Verification date, duration, expiration and licence count are overwritten before
                ' the object lists are merged.
                If (Not (licensingDataServerActivationRefresh Is Nothing)) Then

                    ' then update the licensing data - verification date, license duration, expiration and number of licenses from server
                    SetLastVerificationDate(value, GetCurrentOffsetTime())
                    SetLicenseDuration(value, GetLicenseDuration(licensingDataServerActivationRefresh))
                    SetLicenseExpirationOverride(value, GetLicenseExpiration(licensingDataServerActivationRefresh))
                    SetNumberOfLicenses(value, GetNumberOfLicenses(licensingDataServerActivationRefresh))

                    ' now update the licensed objects from the server if any
                    ' Walk backwards so that RemoveAt(i) does not shift the indexes of local
                    ' objects that have not been visited yet.
                    For i As Integer = GetLicensedObjects(value).Count - 1 To 0 Step -1
                        Dim item As BravaVio.LicensedObject = GetLicensedObjects(value).Item(i)
                        For j As Integer = 0 To GetLicensedObjects(licensingDataServerActivationRefresh).Count - 1
                            Dim lo2 As BravaVio.LicensedObject = GetLicensedObjects(licensingDataServerActivationRefresh).Item(j)
                            If (UCase(GetLicensedObjectId(item)) = UCase(GetLicensedObjectId(lo2))) Then
                                If (GetForceDisable(lo2)) Then
                                    GetLicensedObjects(value).RemoveAt(i)
                                ElseIf ((GetLicensingMode(licensingDataServerActivationRefresh) = BravaVio.LicensingMode.TimedACTUserLicense Or GetLicensingMode(licensingDataServerActivationRefresh) = BravaVio.LicensingMode.PerpetualACTUserLicense) AndAlso
                                (Not UCase(Trim(GetDBName(item))).Contains(UCase(Trim(GetDBName(lo2)))) And UCase(Trim(GetDBName(lo2))).Contains(UCase(Trim(GetDBName(item)))))) Then
                                    GetLicensedObjects(value).RemoveAt(i)
                                Else
                                    ' On an Id match that is neither disabled nor dropped, only
                                    ' the serial number is taken from the server. The other local
                                    ' fields stay as they are.
                                    SetSerialNumber(GetLicensedObjects(value).Item(i), GetSerialNumber(lo2))
                                End If
                            End If
                        Next
                    Next


                    ' FINALLY - IF ANY LICENSED OBJECTS EXIST IN THE LOCAL LICENSING DATA THAT DO NOT ALSO
                    ' EXIST IN THE LICENSINGDATA RECEIVED FROM THE SERVER THEN REMOVE THEM
                    Dim objectsNotOnServer As New List(Of BravaVio.LicensedObject)
                    ' Local objects whose Id (case-insensitive) is absent from the server list are
                    ' collected first and removed by reference afterwards.
                    For m As Integer = GetLicensedObjects(value).Count - 1 To 0 Step -1
                        Dim item As BravaVio.LicensedObject = GetLicensedObjects(value).Item(m)
                        Dim match As Boolean = False
                        For n As Integer = 0 To GetLicensedObjects(licensingDataServerActivationRefresh).Count - 1
                            Dim lo As BravaVio.LicensedObject = GetLicensedObjects(licensingDataServerActivationRefresh).Item(n)
                            If (UCase(GetLicensedObjectId(item)) = UCase(GetLicensedObjectId(lo))) Then
                                match = True
                            End If
                        Next
                        If (Not match) Then
                            objectsNotOnServer.Add(item)
                        End If
                    Next

                    ' removing contents of objectsNotOnServer from the local licensed objects
                    For m As Integer = 0 To objectsNotOnServer.Count - 1
                        If (UCase(GetMachineName()) = GetLocalizedText(268)) Then
                            WriteEventLog("BravaVio", "S. Removed:" & GetLicensedObjectId(objectsNotOnServer.Item(m)) & GetLocalizedText(570), EventLogEntryType.Information)
                        End If
                        GetLicensedObjects(value).Remove(objectsNotOnServer.Item(m))
                    Next


                    ' now add the licensed objects from the server that are not yet in the local licensing data
                    For j As Integer = 0 To GetLicensedObjects(licensingDataServerActivationRefresh).Count - 1
                        Dim item As BravaVio.LicensedObject = GetLicensedObjects(licensingDataServerActivationRefresh).Item(j)
                        Dim match As Boolean = False
                        For k As Integer = 0 To GetLicensedObjects(value).Count - 1
                            ' This match ignores case and surrounding spaces. Force-disabled
                            ' server objects are never added, and every new copy starts with
                            ' ForceDisable False.
                            If (UCase(Trim(GetLicensedObjectId(GetLicensedObjects(value).Item(k)))) = UCase(Trim(GetLicensedObjectId(item)))) Then
                                match = True
                            End If
                        Next
                        If (Not match) Then
                            If Not (GetForceDisable(item)) Then
                                ' the object is not already in the target object data
                                ' and it is not disabled
                                ' so add it
                                GetLicensedObjects(value).Add(New BravaVio.LicensedObject(GetLicensedObjectType(item), GetName(item), GetLicensedObjectId(item), GetDBName(item), GetMachineName(item), GetSerialNumber(item), False, GetLastVerificationDate(item)))
                            End If
                        End If
                    Next
                End If

                ' if there are no licensed objects left then clear the serial and the number of licenses
                If (GetLicensedObjects(value).Count = 0) Then
                    SetSerial(value, "")
                    SetNumberOfLicenses(value, 0)
                    GetLicensedObjects(value).Clear()
                End If

                serialKeys = ""
                serials = ""
                For i As Integer = 0 To GetLicensedObjects(value).Count - 1
                    ' Builds a comma list of distinct serials. The key is the upper-cased serial
                    ' with localized fragments 616, 622 and 628 removed, and serials keeps
                    ' the raw serial of the first occurrence. Contains is a substring test, so a
                    ' key already inside the list is skipped.
                    If Not (serialKeys.Contains(UCase(GetSerialNumber(GetLicensedObjects(value).Item(i)).Replace(GetLocalizedText(616), "").Replace(GetLocalizedText(622), "").Replace(GetLocalizedText(628), "")))) Then
                        If (Trim(serialKeys).Length > 0) Then
                            serialKeys &= ","
                        End If
                        serialKeys &= UCase(GetSerialNumber(GetLicensedObjects(value).Item(i)).Replace(GetLocalizedText(616), "").Replace(GetLocalizedText(622), "").Replace(GetLocalizedText(628), ""))

                        If (Trim(serials).Length > 0) Then
                            serials &= ","
                        End If
                        serials &= GetSerialNumber(GetLicensedObjects(value).Item(i))
                    End If
                Next
                ' Only a change in trimmed length counts as a different serial list. When it
                ' changes, the number of licences is read again from the server for the new list.
                If (Trim(serials).Length <> Trim(GetSerial(value)).Length) Then
                    SetSerial(value, serials)
                    ' ONLY NEED TO READ THIS FROM THE SERVER WHEN THE SERIALS ARE DIFFERENT - E.G. MODIFIED WITHIN THE SERVER
                    licensingDataServerActivationRefresh = GetServerLicensingData(GetSerial(value), GetLicensedProduct(value), False)
                    SetNumberOfLicenses(value, GetNumberOfLicenses(licensingDataServerActivationRefresh))
                End If

                ' then save the licensing data locally
                SetLocalLicensingData(value, BravaVio.LicensingMode.Unknown)

                ' Set only after the local save succeeds. A failed refresh leaves the time
                ' unchanged, so the 5-second guard does not block a retry.
                _lastRefreshTime = GetCurrentOffsetTime() ' sets the time of latest refresh

            End If

Skip:

        Catch ex As Exception
            WriteEventLog("BravaVio", "RefreshLicensingData failed " & ex.Message & "." & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetLicensingDataForSerial(ByVal Serial As String) As BravaVio.LicensingData
        ' Uses _productName rather than a product read from local data, and passes True where the
        ' refresh path passes False.
        Return GetServerLicensingData(Serial, _productName, True)
    End Function

End Class
