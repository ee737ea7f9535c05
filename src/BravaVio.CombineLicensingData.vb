' Merges an array of licensing records into one record, then keeps the merged serials and licensed
' objects only if this machine's licensed object is among them. CombineLicensingData walks the
' records once, folding serials, counts, dates, durations and licensed objects into a new record.
' It then checks the result against _licensingMode through GetLicensedObject and
' IsInLicensedObjects. GetLocalizedText supplies the separator text and the fragments stripped
' from serials before they are compared.
Partial Public Class BravaVio

    ''' <summary>
    ''' The merged record takes the earliest install date, the latest verification date and
    ''' expiration override, the longest durations, and AllowTrial if any record allows it.
    ''' LicensedProduct and LicensingMode come from the last record.
    ''' </summary>
    Friend Function CombineLicensingData(ByVal LicensingData() As LicensingData) As LicensingData
        Dim combined As New LicensingData()
        ' Durations start at zero so the maximum comparisons below take the largest value from any
        ' record.
        combined.TrialDuration = TimeSpan.FromTicks(0L)
        combined.LicenseDuration = TimeSpan.FromTicks(0L)

        For index As Integer = 0 To LicensingData.Length - 1
            Dim current As LicensingData = LicensingData(index)
            Dim serials As New List(Of String)

            ' A serial containing the separator text is split into its parts, and any other serial
            ' is kept as a single entry.
            If current.Serial.Contains(CStr(GetLocalizedText(634))) Then
                serials.AddRange(current.Serial.Split(New Char() {";"c}))
                For trimIndex As Integer = 0 To serials.Count - 1
                    serials(trimIndex) = serials(trimIndex).Trim()
                Next

                Dim seen As New List(Of String)
                ' Walking backward keeps the last occurrence of each normalized serial and drops
                ' the earlier ones, and removing by index does not skip entries.
                For serialIndex As Integer = serials.Count - 1 To 0 Step -1
                    ' Serials are normalized by removing the three table texts and uppercasing, so
                    ' serials that differ only in those fragments or in case count as equal.
                    If seen.IndexOf(serials(serialIndex).Replace(CStr(GetLocalizedText(616)), "").Replace(CStr(GetLocalizedText(622)), "").Replace(CStr(GetLocalizedText(628)), "").ToUpper()) >= 0 Then
                        serials.RemoveAt(serialIndex)
                    Else
                        seen.Add(serials(serialIndex).Replace(CStr(GetLocalizedText(616)), "").Replace(CStr(GetLocalizedText(622)), "").Replace(CStr(GetLocalizedText(628)), "").ToUpper())
                    End If
                Next
            Else
                serials.Add(current.Serial)
            End If

            For serialIndex As Integer = 0 To serials.Count - 1
                ' Presence is a substring test on the normalized joined string, so a serial found
                ' inside one already added is treated as present.
                If Not combined.Serial.Replace(CStr(GetLocalizedText(616)), "").Replace(CStr(GetLocalizedText(622)), "").Replace(CStr(GetLocalizedText(628)), "").ToUpper().Contains(serials(serialIndex).Replace(CStr(GetLocalizedText(616)), "").Replace(CStr(GetLocalizedText(622)), "").Replace(CStr(GetLocalizedText(628)), "").ToUpper()) Then
                    If combined.Serial.Trim().Length > 0 Then
                        combined.Serial = combined.Serial & CStr(GetLocalizedText(634))
                    End If
                    combined.Serial = combined.Serial & serials(serialIndex)
                    ' A record's count is added once, only when its first serial is new. For
                    ' example, counts 2 and 3 with distinct serials give 5, but if the second
                    ' record's first serial was already present, its 3 is not added.
                    If serialIndex = 0 Then
                        combined.NumberOfLicenses = combined.NumberOfLicenses + current.NumberOfLicenses
                    End If
                End If
            Next

            ' Year 1900 marks an unset date, which any record's date replaces.
            If combined.InstallDate.Year = 1900 Or combined.InstallDate.Ticks > current.InstallDate.Ticks Then
                combined.InstallDate = current.InstallDate
            End If

            If Not combined.AllowTrial Then
                combined.AllowTrial = current.AllowTrial
            End If

            If combined.LastVerificationDate.Year = 1900 Or combined.LastVerificationDate.Ticks < current.LastVerificationDate.Ticks Then
                combined.LastVerificationDate = current.LastVerificationDate
            End If

            If combined.TrialDuration < current.TrialDuration Then
                combined.TrialDuration = current.TrialDuration
            End If

            If combined.LicenseDuration < current.LicenseDuration Then
                combined.LicenseDuration = current.LicenseDuration
            End If

            combined.LicensedProduct = current.LicensedProduct

            ' An unset override takes the first set one, and after that the later value wins:
            ' overrides of 100 and 200 ticks yield 200.
            If (combined.LicenseExpirationOverride.Year = 1900) And Not (current.LicenseExpirationOverride.Year = 1900) Then
                combined.LicenseExpirationOverride = current.LicenseExpirationOverride
            ElseIf combined.LicenseExpirationOverride.Ticks < current.LicenseExpirationOverride.Ticks Then
                combined.LicenseExpirationOverride = current.LicenseExpirationOverride
            End If

            combined.LicensingMode = current.LicensingMode

            For objectIndex As Integer = 0 To current.LicensedObjects.Count - 1
                Dim found As Boolean = False
                For combinedIndex As Integer = 0 To combined.LicensedObjects.Count - 1
                    ' IDs are compared without regard to case, so an object whose ID came from an
                    ' earlier record is skipped.
                    If String.Compare(current.LicensedObjects(objectIndex).ID.ToUpper(), combined.LicensedObjects(combinedIndex).ID.ToUpper(), True) = 0 Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    ' The added object is stamped with its source record's full serial, which
                    ' changes the input object itself.
                    current.LicensedObjects(objectIndex).SerialNumber = current.Serial
                    combined.LicensedObjects.Add(current.LicensedObjects(objectIndex))
                End If
            Next
        Next

        If combined.LicensedObjects Is Nothing Then
            combined.Serial = ""
            combined.NumberOfLicenses = 0
        Else
            Dim isLicensed As Boolean = False
            ' Each listed mode runs the same membership test. Any mode not listed leaves
            ' isLicensed False, so the merged record is cleared.
            Select Case _licensingMode
                Case LicensingMode.PerpetualMachineSerial
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
                Case LicensingMode.PerpetualWindowsUserSerial
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
                Case LicensingMode.TimedMachineLicense
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
                Case LicensingMode.TimedDBLicense
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
                Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
                Case LicensingMode.TimedWindowsUserLicense
                    If IsInLicensedObjects(GetLicensedObject(), combined.LicensedObjects) Then
                        isLicensed = True
                    End If
            End Select

            ' Only the serial, objects and count are cleared; dates, durations and trial settings
            ' remain.
            If Not isLicensed Then
                combined.Serial = ""
                combined.LicensedObjects.Clear()
                combined.NumberOfLicenses = 0
            End If
        End If

        Return combined
    End Function

    ''' <summary>
    ''' Looks up entry e in the resource string table, and callers convert the result with CStr.
    ''' </summary>
    Friend Shared Function GetLocalizedText(ByVal e As Integer) As Object
        Return Resources.StringTable.GetString(e)
    End Function

End Class
