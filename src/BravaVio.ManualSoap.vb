' Talks to a remote licensing SOAP service by hand-building XML envelopes from GetLocalizedText
' fragments, posting them with HttpWebRequest, and pulling the payload out of the reply with a
' regular expression. RefreshToken and RefreshTokenManual obtain or renew _accessToken, which
' GetServerLicensingDataManual then embeds in its request, so a token should be in place before
' licensing data is requested. Replies are told apart by their content: an error object is
' deserialized and thrown, licensing data is deserialized and returned, and anything else is
' logged to the event log and thrown. Option Compare Text makes the = and <> string comparisons
' here case-insensitive.
Option Compare Text

Partial Public Class BravaVio

    ''' <summary>
    ''' Returns the deserialized LicensingData, or Nothing when offline or when an error reply
    ''' carries an empty message; every other unexpected reply raises an exception.
    ''' </summary>
    Private Function GetServerLicensingDataManual(ByVal Serial As String, ByVal LicensedProduct As String, Optional ByVal ReturnAllLicensedObjects As Boolean = True) As LicensingData
        Dim returnValue As LicensingData
        Dim tokenSuffix As String
        Dim soapRequest As String
        Dim response As String
        Dim responsePattern As Text.RegularExpressions.Regex
        Dim responseText As String
        Dim serviceResponse As WebServiceResponse

        returnValue = Nothing
        If IsOnline() Then
            tokenSuffix = ""
            Try
                If ActUser IsNot Nothing Then
                    ' Reads a property of ActUser by name at run time; any failure here, such as a
                    ' missing member, is swallowed and leaves the suffix empty.
                    If CBool(CallByName(ActUser, CStr(GetLocalizedText(3544)), CallType.Get)) Then
                        tokenSuffix = CStr(GetLocalizedText(3874) & GetMasterDBName() & GetLocalizedText(3880))
                    End If
                End If
            Catch ex As Exception
            End Try
            ' The suffix only survives when ReturnAllLicensedObjects is False; with the default
            ' True, only _accessToken itself is sent.
            If ReturnAllLicensedObjects Then
                tokenSuffix = ""
            End If

            ' The envelope is plain string concatenation, so fragment order matters; each
            ' caller-supplied value goes through XmlEncode so it cannot break the XML.
            soapRequest = ""
            soapRequest &= GetLocalizedText(1112)
            soapRequest &= GetLocalizedText(1196)
            soapRequest &= GetLocalizedText(1542)
            soapRequest &= GetLocalizedText(6802)
            soapRequest = CStr(soapRequest & GetLocalizedText(6952) & XmlEncode(Serial) & GetLocalizedText(6978))
            soapRequest = CStr(soapRequest & GetLocalizedText(7004) & XmlEncode(LicensedProduct) & GetLocalizedText(7032))
            soapRequest = CStr(soapRequest & GetLocalizedText(1904) & XmlEncode(GetLocalizedText(1102)) & GetLocalizedText(1942))
            soapRequest = CStr(soapRequest & GetLocalizedText(1980) & XmlEncode(_accessToken & tokenSuffix) & GetLocalizedText(2020))
            soapRequest &= GetLocalizedText(7060)
            soapRequest &= GetLocalizedText(2118)
            soapRequest &= GetLocalizedText(2152)

            Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(CStr(GetLocalizedText(2188))), Net.HttpWebRequest)
            request.Method = CStr(GetLocalizedText(2312))
            request.Headers.Add(CStr(GetLocalizedText(2324)), CStr(GetLocalizedText(7110)))
            request.ContentType = CStr(GetLocalizedText(2480))
            request.MediaType = CStr(GetLocalizedText(2530))
            ' ContentLength is the character count of the envelope, and Write below sends that
            ' same number of bytes from the converted array.
            request.ContentLength = Len(soapRequest)
            Dim requestStream As IO.Stream = request.GetRequestStream()
            requestStream.Write(StringToByteArray(soapRequest), 0, Len(soapRequest))
            requestStream.Close()
            ' The whole reply body is read into a string before any parsing; network or HTTP
            ' errors from GetResponse propagate to the caller.
            response = StreamToString(CType(request.GetResponse(), Net.HttpWebResponse).GetResponseStream())

            ' Only the first regex match is used; a reply with no match at all goes to the final
            ' Else branch, which logs and throws.
            responsePattern = New Text.RegularExpressions.Regex(CStr(GetLocalizedText(7234)))
            If responsePattern.IsMatch(response) Then
                responseText = Trim(HtmlDecodeValue(responsePattern.Match(response).Value))
                ' An error-object reply is checked first, so it takes priority even if it also
                ' contains the licensing marker.
                If IsInString(responseText, GetLocalizedText(2708)) Then
                    Dim serializer As New Xml.Serialization.XmlSerializer(GetType(WebServiceResponse))
                    serviceResponse = CType(serializer.Deserialize(StringToStream(responseText)), WebServiceResponse)
                    ' An error object with a blank message raises nothing, so control falls
                    ' through to return Nothing.
                    If Len(Trim(GetErrorMessage(serviceResponse))) > 0 Then
                        Throw New Exception("Error Occurred In BravaVio Web Service Serial - " & Serial & " : " & GetErrorMessage(serviceResponse))
                    End If
                ElseIf responseText.Contains(CStr(GetLocalizedText(6026))) Then
                    Try
                        ' Strips leading characters until the expected first character is reached;
                        ' if it never appears, Chars(0) on the emptied string throws and the Catch
                        ' below logs and rethrows.
                        Do While CStr(responseText.Chars(0)) <> CStr(GetLocalizedText(7376))
                            responseText = responseText.Substring(1, Len(responseText) - 1)
                        Loop
                        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(LicensingData))
                        returnValue = CType(serializer.Deserialize(StringToStream(responseText)), LicensingData)
                    Catch ex As Exception
                        ' The full response text goes into the event log and the exception message
                        ' to aid diagnosis.
                        EventLog.WriteEntry("BravaVio", "Error Occurred Deserializing Licensing Data Object - " & responseText, EventLogEntryType.Error)
                        Throw New Exception("Error Occurred Deserializing Licensing Data Object - " & responseText)
                    End Try
                Else
                    ' Reached when the reply matched the pattern but held neither an error object
                    ' nor licensing data.
                    EventLog.WriteEntry("BravaVio", CStr(GetLocalizedText(7618) & responseText), EventLogEntryType.Error)
                    Throw New Exception(CStr(GetLocalizedText(7618) & responseText))
                End If
            Else
                EventLog.WriteEntry("BravaVio", CStr(GetLocalizedText(7834) & response), EventLogEntryType.Error)
                Throw New Exception(CStr(GetLocalizedText(7834) & response))
            End If
        End If
        ' returnValue is still Nothing unless the licensing-data branch succeeded.
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns an empty string when the connection cannot be opened, because the outer Try swallows
    ''' the failure.
    ''' </summary>
    Private Function GetDatabaseID() As String
        Dim dbID As String = ""

        Try
            Dim sqlCnn As SqlClient.SqlConnection
            sqlCnn = New SqlClient.SqlConnection(GetConnectionString(ActUser))
            sqlCnn.Open()
            Try
                ' The query text is built from localized fragments around a property of ActUser
                ' read by name; a failing query is swallowed and leaves dbID empty.
                dbID = CStr(New SqlClient.SqlCommand(CStr(GetLocalizedText(8092) & CallByName(ActUser, CStr(GetLocalizedText(874)), CallType.Get) & GetLocalizedText(8200)), sqlCnn).ExecuteScalar())
            Catch ex As Exception
            End Try
            ' Sits after the inner Try, so the connection is still closed when the query fails.
            sqlCnn.Close()
        Catch ex As Exception
        End Try
        Return dbID
    End Function

    ''' <summary>
    ''' Serializes any object with an XmlSerializer built for its run-time type; a Nothing input
    ''' fails at GetType.
    ''' </summary>
    Friend Function SerializeObjectXML(ByVal Input As Object) As String
        Dim serializer As New Xml.Serialization.XmlSerializer(Input.GetType)
        Dim objStream As New IO.MemoryStream

        serializer.Serialize(objStream, Input)
        Return StreamToString(objStream)
    End Function

    ''' <summary>
    ''' Renews the token at most once per 20 minutes, comparing against _lastTokenRefreshTime.
    ''' </summary>
    Private Sub RefreshToken()
        Dim currentDate As DateTimeOffset
        Dim elapsedTime As TimeSpan
        Dim serviceInstance As BravaVioWS.BravaVioWS

        If IsOnline() Then
            currentDate = GetCurrentOffsetTime()
            ' Until _lastTokenRefreshTime is set it holds the default value with zero ticks, so
            ' the elapsed time is the whole current tick count and the refresh always runs.
            elapsedTime = TimeSpan.FromTicks(currentDate.Ticks - _lastTokenRefreshTime.Ticks)
            ' For example, a last refresh at 10:00 skips the work at 10:19 and runs it at 10:20.
            If elapsedTime.TotalMinutes >= 20 Then
                serviceInstance = New BravaVioWS.BravaVioWS()
                ' Logs in first only when no token is held; a token obtained here still goes
                ' through the refresh call below.
                If Len(Trim(_accessToken)) = 0 Then
                    Try
                        ' The credential is the MD5 hash of _productName followed by
                        ' _clientSecret, so swapping the order gives a different hash.
                        _accessToken = CStr(CallLogin(serviceInstance, ComputeMd5Hash(_productName & _clientSecret)))
                    Catch ex As Exception
                        ' If the generated service proxy fails, the hand-built SOAP login sets
                        ' _accessToken directly.
                        Call RefreshTokenManual()
                    End Try
                End If
                ' A False result from the refresh call means the token was not accepted, so a
                ' fresh login replaces it.
                If Not CallRefreshToken(serviceInstance, _accessToken) Then
                    Try
                        _accessToken = CStr(CallLogin(serviceInstance, ComputeMd5Hash(_productName & _clientSecret)))
                    Catch ex As Exception
                        Call RefreshTokenManual()
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs the login by hand-built SOAP, storing the token on success and throwing, after
    ''' logging, on an unrecognized reply.
    ''' </summary>
    Private Sub RefreshTokenManual()
        Dim soapRequest As String
        Dim response As String
        Dim tokenPattern As Text.RegularExpressions.Regex
        Dim responseText As String
        Dim serviceResponse As WebServiceResponse

        If IsOnline() Then
            soapRequest = ""
            soapRequest &= GetLocalizedText(1112)
            soapRequest &= GetLocalizedText(1196)
            soapRequest &= GetLocalizedText(1542)
            soapRequest &= GetLocalizedText(8518)
            ' Sends the same MD5 credential as CallLogin in RefreshToken, so both login paths use
            ' one secret format.
            soapRequest = CStr(soapRequest & GetLocalizedText(8646) & ComputeMd5Hash(_productName & _clientSecret) & GetLocalizedText(8684))
            soapRequest &= GetLocalizedText(8722)
            soapRequest &= GetLocalizedText(2118)
            soapRequest &= GetLocalizedText(2152)

            Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(CStr(GetLocalizedText(2188))), Net.HttpWebRequest)
            request.Method = CStr(GetLocalizedText(2312))
            request.Headers.Add(CStr(GetLocalizedText(2324)), CStr(GetLocalizedText(8750)))
            request.ContentType = CStr(GetLocalizedText(2480))
            request.MediaType = CStr(GetLocalizedText(2530))
            request.ContentLength = Len(soapRequest)
            Dim requestStream As IO.Stream = request.GetRequestStream()
            requestStream.Write(StringToByteArray(soapRequest), 0, Len(soapRequest))
            requestStream.Close()
            response = StreamToString(CType(request.GetResponse(), Net.HttpWebResponse).GetResponseStream())

            tokenPattern = New Text.RegularExpressions.Regex(CStr(GetLocalizedText(8852)))
            ' A reply with no pattern match is logged in full and thrown, without changing
            ' _accessToken.
            If tokenPattern.IsMatch(response) Then
                responseText = HtmlDecodeValue(tokenPattern.Match(response).Value)
                ' A match counts as the token when its trimmed length is exactly 32; the stored
                ' value is the untrimmed match.
                If Len(Trim(responseText)) = 32 Then
                    _accessToken = responseText
                ElseIf IsInString(responseText, GetLocalizedText(2708)) Then
                    ' As in GetServerLicensingDataManual, an error object with a blank message
                    ' throws nothing and the token stays as it was.
                    Dim serializer As New Xml.Serialization.XmlSerializer(GetType(WebServiceResponse))
                    serviceResponse = CType(serializer.Deserialize(StringToStream(responseText)), WebServiceResponse)
                    If Len(Trim(GetErrorMessage(serviceResponse))) > 0 Then
                        Throw New Exception(CStr(GetLocalizedText(8950) & GetErrorMessage(serviceResponse)))
                    End If
                Else
                    EventLog.WriteEntry("BravaVio", CStr(GetLocalizedText(2942) & responseText), EventLogEntryType.Error)
                    Throw New Exception(CStr(GetLocalizedText(2942) & responseText))
                End If
            Else
                ' Includes the raw response, not the extracted text, since no match was found to
                ' extract.
                EventLog.WriteEntry("BravaVio", CStr(GetLocalizedText(9136) & response), EventLogEntryType.Error)
                Throw New Exception(CStr(GetLocalizedText(9136) & response))
            End If
        End If
    End Sub
End Class
