' Registers and unregisters this installation's licensed object with the licensing web service,
' then rewrites the local license file from the server's copy. Both public flows call RefreshToken
' before any service call, because every request carries _accessToken. After a successful update,
' each flow fetches fresh data by serial and copies AllowTrial and TrialDuration from this
' instance. It fills in a missing install date and pushes that back, then calls
' SetLocalLicensingData. With Option Compare Text, string comparisons made with = ignore case.
Option Compare Text

Imports System.Xml.Serialization

Partial Public Class BravaVio

    ''' <summary>
    ''' Gets the type of object (database, machine, Windows user or ACT user) the license is tied to, based on the licensing mode
    ''' </summary>
    Public Function GetLicensedObjectType() As LicensedObjectType
        ' Modes not listed here, such as Unknown, fall through the Select, so the function returns
        ' the enum's default zero value.
        Select Case _licensingMode
            Case BravaVio.LicensingMode.TimedDBLicense
                Return BravaVio.LicensedObjectType.Database
            Case BravaVio.LicensingMode.TimedMachineLicense, BravaVio.LicensingMode.PerpetualMachineSerial
                Return BravaVio.LicensedObjectType.Machine
            Case BravaVio.LicensingMode.TimedWindowsUserLicense, BravaVio.LicensingMode.PerpetualWindowsUserSerial
                Return BravaVio.LicensedObjectType.WindowsUser
            Case BravaVio.LicensingMode.TimedACTUserLicense, BravaVio.LicensingMode.PerpetualACTUserLicense
                Return BravaVio.LicensedObjectType.ACTUser
        End Select
    End Function

    ''' <summary>
    ''' Registers the licensing data with the licensing web service and stores the result locally.
    ''' </summary>
    Public Function RegisterSerial(LicenseData As BravaVio.LicensingData) As Boolean
        Dim ActString() As String
        Dim ActStrings As List(Of String)
        Dim UniqueStrings As List(Of String)

        ' A serial containing this marker is treated as a semicolon-separated list that must
        ' reduce to one distinct value, or SingleSerialException is thrown. For example, "ab;AB;"
        ' drops the empty tail, uppercases both parts to "AB", and leaves a single entry.
        If LicenseData.Serial.Contains(GetLocalizedText(634)) Then
            ActString = LicenseData.Serial.Split(";"c)
            ActStrings = New List(Of String)
            ActStrings.AddRange(ActString)
            UniqueStrings = New List(Of String)
            'remove the empty entries
            For z As Integer = ActStrings.Count - 1 To 0 Step -1
                If ActStrings(z).Trim.ToUpper = "" Then
                    ActStrings.RemoveAt(z)
                End If
            Next
            For ab As Integer = 0 To ActStrings.Count - 1
                ' IndexOf compares exactly, so the entries are uppercased and stripped of the
                ' localized tokens first, which lets parts differing only in case or those tokens
                ' merge.
                If UniqueStrings.IndexOf(ActStrings(ab).ToUpper.Replace(GetLocalizedText(616), "").Replace(GetLocalizedText(622), "").Replace(GetLocalizedText(628), "").Replace(GetLocalizedText(750), "").Replace(GetLocalizedText(260), "").Replace(GetLocalizedText(756), "").Replace(GetLocalizedText(762), "")) < 0 Then
                    UniqueStrings.Add(ActStrings(ab).ToUpper.Replace(GetLocalizedText(616), "").Replace(GetLocalizedText(622), "").Replace(GetLocalizedText(628), "").Replace(GetLocalizedText(750), "").Replace(GetLocalizedText(260), "").Replace(GetLocalizedText(756), "").Replace(GetLocalizedText(762), ""))
                End If
            Next
            ActStrings = UniqueStrings
            If ActStrings.Count > 1 Then
                Throw New BravaVio.SingleSerialException(GetLocalizedText(768))
            End If
            ' The serial kept is the uppercased, stripped form, not the text that was entered.
            LicenseData.Serial = ActStrings(0)
        End If

        'remove the licensed objects without id and name
        For af As Integer = LicenseData.LicensedObjects.Count - 1 To 0 Step -1
            If LicenseData.LicensedObjects(af).ID.Trim.Length = 0 And LicenseData.LicensedObjects(af).Name.Trim.Length = 0 Then
                LicenseData.LicensedObjects.RemoveAt(af)
            End If
        Next

        ' The capacity check runs after the cleanup. For example, three remaining objects with
        ' NumberOfLicenses = 2 returns False without contacting the service.
        If LicenseData.LicensedObjects.Count > LicenseData.NumberOfLicenses Then
            Return False
        End If

        Dim service As New BravaVioWS.BravaVioWS
        RefreshToken()

        Try
            ' For ACT-user and database modes, any DBName matching the server object's reported
            ' name is replaced by the name the live connection returns. Any failure is swallowed
            ' and the names stay as they were.
            If (LicenseData.LicensingMode = BravaVio.LicensingMode.TimedACTUserLicense Or LicenseData.LicensingMode = BravaVio.LicensingMode.PerpetualACTUserLicense Or LicenseData.LicensingMode = BravaVio.LicensingMode.TimedDBLicense) AndAlso FrameworkStore.CommonUtilities.DatabaseServer IsNot Nothing Then
                Dim dbName As String = CStr(CallByName(FrameworkStore.CommonUtilities.DatabaseServer, GetLocalizedText(874), CallType.Get))
                Dim actualDBName As String = ""
                Try
                    Dim cn As New SqlClient.SqlConnection(GetConnectionString(FrameworkStore.CommonUtilities.DatabaseServer))
                    cn.Open()
                    Try
                        actualDBName = CStr(New SqlClient.SqlCommand(GetLocalizedText(908), cn).ExecuteScalar)
                    Catch ex As Exception
                    End Try
                    cn.Close()
                Catch ex As Exception
                End Try
                ' An empty actualDBName means the connection or query failed, so no object is
                ' renamed.
                If actualDBName.Trim.Length > 0 Then
                    For gm As Integer = 0 To LicenseData.LicensedObjects.Count - 1
                        If LicenseData.LicensedObjects(gm).DBName.ToUpper = dbName.ToUpper Then
                            LicenseData.LicensedObjects(gm).DBName = actualDBName
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Objects without their own serial inherit the serial, after any normalization above.
            For x As Integer = 0 To LicenseData.LicensedObjects.Count - 1
                If LicenseData.LicensedObjects(x).SerialNumber.Trim.Length = 0 Then
                    LicenseData.LicensedObjects(x).SerialNumber = LicenseData.Serial
                End If
            Next
        Catch ex As Exception
        End Try

        ' This call is outside any Try, so an exception from the service propagates to the caller.
        ' Only an unparseable reply triggers the manual fallback below.
        Dim responseXml As String = service.UpdateLicensingData(SerializeObjectXML(LicenseData), GetLicensedObject(), GetLocalizedText(1102), _accessToken)

        Dim response As BravaVio.WebServiceResponse = Nothing
        Try
            response = CType(New XmlSerializer(GetType(BravaVio.WebServiceResponse)).Deserialize(StringToStream(responseXml)), BravaVio.WebServiceResponse)
        Catch ex As Exception
            response = UpdateLicensingDataManual(SerializeObjectXML(LicenseData), GetLocalizedText(1102))
        End Try

        ' On failure nothing is written locally.
        If Not response.Success Then
            Return False
        End If

        ' The local file is rebuilt from the server's current record, not from LicenseData, while
        ' the trial settings come from this instance.
        Dim newData = GetLicensingDataForSerial(LicenseData.Serial)
        newData.AllowTrial = AllowTrial
        newData.TrialDuration = TrialDuration
        ' The install date comes from the server if set, else from the local file, else the
        ' current offset time. It is sent back only when the server lacked it.
        If IsDateEmpty(newData.InstallDate) Then
            Dim localData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)
            If IsDateEmpty(localData.InstallDate) Then
                newData.InstallDate = GetCurrentOffsetTime()
            Else
                newData.InstallDate = localData.InstallDate
            End If
            Try
                service.UpdateLicensingData(SerializeObjectXML(newData), GetLicensedObject(), GetLocalizedText(1102), _accessToken)
            Catch ex As Exception
                UpdateLicensingDataManual(SerializeObjectXML(newData), GetLocalizedText(1102))
            End Try
        End If
        'write the data to local file
        SetLocalLicensingData(newData, BravaVio.LicensingMode.Unknown)

        Return True
    End Function

#Region "unregister"
    Public Function Unregister() As Boolean
        Dim i As Integer

        ' When offline, the function reports success without changing anything.
        If Not IsOnline() Then
            Return True
        End If

        Try
            Dim serverData = GetServerLicensingData(Serial, _productName, False)
            'remove the local entry
            Dim objectsToRemove As New List(Of BravaVio.LicensedObject)
            For i = 0 To serverData.LicensedObjects.Count - 1
                ' Under Option Compare Text this ID match ignores case. Every matching entry is
                ' collected first, so removing them does not disturb the loop.
                If serverData.LicensedObjects(i).ID = Me.GetLicensedObject Then
                    objectsToRemove.Add(serverData.LicensedObjects(i))
                End If
            Next
            ' If no entry belongs to this object, nothing is sent and the function falls through
            ' to return True.
            If objectsToRemove.Count > 0 Then
                For i = 0 To objectsToRemove.Count - 1
                    serverData.LicensedObjects.Remove(objectsToRemove(i))
                Next
                Dim service As New BravaVioWS.BravaVioWS
                RefreshToken()
                Dim responseXml As String = service.UpdateLicensingData(SerializeObjectXML(serverData), Me.GetLicensedObject, GetLocalizedText(1102), _accessToken)
                Dim response As BravaVio.WebServiceResponse = Nothing
                Try
                    ' An unparseable reply resends serverData through the manual path, mirroring
                    ' RegisterSerial.
                    response = CType(New XmlSerializer(GetType(BravaVio.WebServiceResponse)).Deserialize(StringToStream(responseXml)), BravaVio.WebServiceResponse)
                Catch ex As Exception
                    response = UpdateLicensingDataManual(SerializeObjectXML(serverData), GetLocalizedText(1102))
                End Try
                ' On success the local file is refreshed exactly as in RegisterSerial, including
                ' the install-date precedence.
                If response.Success Then
                    Dim NewData = GetLicensingDataForSerial(serverData.Serial)
                    NewData.AllowTrial = Me.AllowTrial
                    NewData.TrialDuration = Me.TrialDuration
                    If IsDateEmpty(NewData.InstallDate) Then
                        Dim localData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)
                        If IsDateEmpty(localData.InstallDate) Then
                            NewData.InstallDate = GetCurrentOffsetTime()
                        Else
                            NewData.InstallDate = localData.InstallDate
                        End If
                        Try
                            service.UpdateLicensingData(SerializeObjectXML(NewData), Me.GetLicensedObject, GetLocalizedText(1102), _accessToken)
                        Catch ex As Exception
                            UpdateLicensingDataManual(SerializeObjectXML(NewData), GetLocalizedText(1102))
                        End Try
                    End If
                    SetLocalLicensingData(NewData, BravaVio.LicensingMode.Unknown)
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
        End Try

        ' Reached when nothing matched or when any exception was swallowed, such as a failed
        ' server fetch, so both cases report True.
        Return True
    End Function
#End Region

End Class
