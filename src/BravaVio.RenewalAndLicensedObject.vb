' Identifies the thing a license is bound to (a machine, a Windows user, a database or an ActUser
' account), exchanges licensing data with a remote licensing web service, and checks an ID against
' a list of licensed objects. GetLicensedObject picks the identifier from _licensingMode unless
' _fallbackObjectId is set, and both service paths send that identifier. UpdateLicensingDataManual
' builds and posts the SOAP request by hand, while ApplyRenewalCode goes through the generated
' BravaVioWS proxy after calling RefreshToken. Both read the reply with an XmlSerializer into
' WebServiceResponse. The shared state is _licensingMode, _fallbackObjectId, _accessToken and
' ActUser. Option Compare Text makes = and <> on strings case-insensitive throughout this file.
Option Compare Text

Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class BravaVio

    ''' <summary>
    ''' Builds the request body from fixed GetLocalizedText fragments plus three XmlEncoded values,
    ''' posts it, and returns the deserialized reply. It throws when the reply lacks a SERVER
    ''' element, lacks the expected marker, or carries an error message.
    ''' </summary>
    Private Function UpdateLicensingDataManual(ByVal EncodedLicensingData As String, ByVal ResponseType As String) As WebServiceResponse

        Dim strAll As String
        Dim response As WebServiceResponse = Nothing

        'Step 1: Load the data to be transmitted
        strAll = ""
        strAll &= GetLocalizedText(1112)
        strAll &= GetLocalizedText(1196)
        strAll &= GetLocalizedText(1542)
        strAll &= GetLocalizedText(1574)
        strAll = strAll & "<EncodedDataStructure>" & XmlEncode(EncodedLicensingData) & "</EncodedDataStructure>"
        strAll = strAll & "<LicensedObject>" & XmlEncode(GetLicensedObject()) & "</LicensedObject>"
        strAll = strAll & "<ResponseData>" & XmlEncode(ResponseType) & "</ResponseData>"
        ' The current _accessToken is used as is, because this method never calls RefreshToken,
        ' unlike ApplyRenewalCode.
        strAll = strAll & GetLocalizedText(1980) & XmlEncode(_accessToken) & GetLocalizedText(2020)
        strAll &= GetLocalizedText(2060)
        strAll &= GetLocalizedText(2118)
        strAll &= GetLocalizedText(2152)

        'Step 2: Transmit to WebService
        Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create("https://licensing.example/LicensingWS/LicensingWS.asmx"), Net.HttpWebRequest)
        request.Method = "POST"
        request.Headers.Add("SOAPAction", """http://tempuri.org/UpdateLicensingDataManual""")
        request.ContentType = "text/xml;charset=utf-8"
        request.MediaType = GetLocalizedText(2530)
        request.ContentLength = strAll.Length
        ' Declared as Object, so Write and Close below are late-bound calls.
        Dim requestStream As Object = request.GetRequestStream()
        ' ASCII encoding yields one byte per character, so the byte count passed to Write equals
        ' strAll.Length.
        requestStream.Write(System.Text.Encoding.ASCII.GetBytes(strAll), 0, strAll.Length)
        requestStream.Close()
        ' Reads the whole response body into one string, and any failure from GetResponse
        ' propagates to the caller.
        Dim XMLResponse As String = (New StreamReader(CType(request.GetResponse, System.Net.HttpWebResponse).GetResponseStream())).ReadToEnd()

        ' Without RegexOptions.Singleline the dot does not match newlines, so the SERVER tags must
        ' sit on one line. The greedy .* runs from the first <SERVER> to the last </SERVER> on
        ' that line.
        Dim XMLResponseHelper As New Regex("<SERVER>.*</SERVER>")
        If Not XMLResponseHelper.IsMatch(XMLResponse) Then
            EventLog.WriteEntry("BravaVio", "Bad webservice response: " & XMLResponse, EventLogEntryType.Error)
            Throw New Exception("Bad webservice response: " & XMLResponse)
        End If
        ' The matched value still includes the SERVER tags, and it goes through HtmlDecodeValue
        ' before the marker check and deserialization.
        Dim XMLLicensingData As String = HtmlDecodeValue(XMLResponseHelper.Match(XMLResponse).Value)

        ' String.Contains is an ordinal, case-sensitive test, and Option Compare Text does not
        ' affect it.
        If Not XMLLicensingData.Contains(GetLocalizedText(2708)) Then
            EventLog.WriteEntry("BravaVio", GetLocalizedText(2942) & XMLLicensingData, EventLogEntryType.Error)
            Throw New Exception(GetLocalizedText(2942) & XMLLicensingData)
        End If

        'Step 3: Parse the response from the WebService
        response = CType(New XmlSerializer(GetType(WebServiceResponse)).Deserialize(New StringReader(XMLLicensingData)), WebServiceResponse)
        ' Len(Trim(Nothing)) is 0, so a missing or whitespace-only ErrorMessage counts as success.
        If Len(Trim(response.ErrorMessage)) > 0 Then
            Throw New Exception(GetLocalizedText(2748) & Serial & GetLocalizedText(2892) & response.ErrorMessage)
        End If
        Return response

    End Function


    ''' <summary>
    ''' Returns False only when the service reports Success false; errors from loading, the proxy
    ''' call or deserialization propagate as exceptions.
    ''' </summary>
    Public Function ApplyRenewalCode(ByVal RenewalKey As String) As Boolean

        'Step 1: Get local licensing data
        Dim localData As BravaVio.LicensingData = GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

        'Step 2: Add renewal key
        localData.RenewalKey = RenewalKey

        'Step 3: Send to the web service and look for server response
        Dim service As New BravaVioWS.BravaVioWS()
        ' Refreshes the token before the call, so the proxy receives a current _accessToken.
        RefreshToken()
        Dim responseXML As String = service.UpdateLicensingData(SerializeObjectXML(localData), GetLicensedObject(), GetLocalizedText(1102), _accessToken)
        Dim response As WebServiceResponse = CType(New XmlSerializer(GetType(WebServiceResponse)).Deserialize(New StringReader(responseXML)), WebServiceResponse)
        If Not response.Success Then Return False
        ' Local licensing data is refreshed only after a successful response.
        RefreshLicensingData(True)
        Return True

    End Function

    Public Function GetLicensingData() As LicensingData

        ' Uses the same Unknown-mode lookup as the first step of ApplyRenewalCode.
        Return GetLocalLicensingData(BravaVio.LicensingMode.Unknown)

    End Function


    Public Function GetLicensedObject() As String

        ' A whitespace-only fallback is ignored, and any other fallback overrides every mode.
        If Len(Trim(_fallbackObjectId)) <> 0 Then Return _fallbackObjectId

        Select Case _licensingMode
            Case BravaVio.LicensingMode.TimedMachineLicense
                ' Timed machine licenses use the upper-cased name and perpetual ones use it
                ' unchanged, so a machine named ws01 yields WS01 and ws01 respectively.
                Return Environment.MachineName.ToUpper
            Case BravaVio.LicensingMode.PerpetualMachineSerial
                Return Environment.MachineName
            Case BravaVio.LicensingMode.TimedDBLicense
                Return GetDatabaseID()
            Case BravaVio.LicensingMode.TimedWindowsUserLicense, BravaVio.LicensingMode.PerpetualWindowsUserSerial
                Return Environment.UserDomainName & "\" & Environment.UserName
            Case BravaVio.LicensingMode.TimedACTUserLicense, BravaVio.LicensingMode.PerpetualACTUserLicense
                ' Two chained late-bound property reads on ActUser, whose names come from
                ' GetLocalizedText. The result is upper-cased.
                Return CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3418), CallType.Get).ToString.ToUpper
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Mirrors GetLicensedObject, except that database mode reads an ActUser property instead of
    ''' GetDatabaseID, and ActUser mode reads a different inner property without upper-casing.
    ''' </summary>
    Public Function GetLicensedObjectName() As String

        If Len(Trim(_fallbackObjectId)) <> 0 Then Return _fallbackObjectId

        Select Case _licensingMode
            Case BravaVio.LicensingMode.TimedMachineLicense
                Return Environment.MachineName.ToUpper
            Case BravaVio.LicensingMode.PerpetualMachineSerial
                Return Environment.MachineName
            Case BravaVio.LicensingMode.TimedDBLicense
                Return CallByName(ActUser, GetLocalizedText(874), CallType.Get).ToString
            Case BravaVio.LicensingMode.TimedWindowsUserLicense, BravaVio.LicensingMode.PerpetualWindowsUserSerial
                Return Environment.UserDomainName & "\" & Environment.UserName
            Case BravaVio.LicensingMode.TimedACTUserLicense, BravaVio.LicensingMode.PerpetualACTUserLicense
                Return CallByName(CallByName(ActUser, GetLocalizedText(3392), CallType.Get), GetLocalizedText(3426), CallType.Get).ToString
            Case Else
                Return ""
        End Select
    End Function


    Private Function IsInLicensedObjects(ByVal ID As String, ByVal LicensedObjects As List(Of LicensedObject)) As Boolean

        Dim ExistingID As Boolean = False
        ' This Machine default applies to any mode the Select below does not list, such as
        ' Unknown.
        Dim LicensedObjectType As LicensedObjectType = BravaVio.LicensedObjectType.Machine

        Select Case _licensingMode
            Case BravaVio.LicensingMode.TimedMachineLicense, BravaVio.LicensingMode.PerpetualMachineSerial
                LicensedObjectType = BravaVio.LicensedObjectType.Machine
            Case BravaVio.LicensingMode.TimedWindowsUserLicense, BravaVio.LicensingMode.PerpetualWindowsUserSerial
                LicensedObjectType = BravaVio.LicensedObjectType.WindowsUser
            Case BravaVio.LicensingMode.TimedACTUserLicense, BravaVio.LicensingMode.PerpetualACTUserLicense
                LicensedObjectType = BravaVio.LicensedObjectType.ACTUser
            Case BravaVio.LicensingMode.TimedDBLicense
                LicensedObjectType = BravaVio.LicensedObjectType.Database
        End Select

        'Check standard database

        Try

            If Not ActUser Is Nothing Then
                Dim activeObjectName As String = CStr(CallByName(ActUser, GetLocalizedText(874), CallType.Get))
                Try
                    Dim SConn As New System.Data.SqlClient.SqlConnection(CommonUtilities.GetConnectionString(ActUser))
                    SConn.Open()
                    Try
                        CommonUtilities.GStr(New SqlCommand("select thisid from tbllicense", SConn).ExecuteScalar)
                    Catch icn As Exception
                    End Try
                    SConn.Close()
                Catch ie As Exception
                End Try
            End If
        Catch oe As Exception
        End Try

        ' An empty list never enters the loop, so the method returns False.
        For n As Integer = 0 To LicensedObjects.Count - 1

            ' Entries must match the ID ignoring case, match the mode's object type and not be
            ' ForceDisable. With And, all three tests are always evaluated.
            If LicensedObjects(n).ID.ToUpper = ID.ToUpper And LicensedObjects(n).Type = LicensedObjectType And LicensedObjects(n).ForceDisable = False Then

                ' ActUser entries also need a DBName that IsKnownDatabase accepts. A matching
                ' entry whose database is unknown does not end the loop, so later entries can
                ' still match.
                If LicensedObjectType = BravaVio.LicensedObjectType.ACTUser Then
                    If CommonUtilities.IsKnownDatabase(LicensedObjects(n).DBName) Then
                        ExistingID = True
                        Exit For
                    End If
                Else
                    ExistingID = True
                    Exit For
                End If

            End If
        Next
        Return ExistingID
    End Function

End Class
