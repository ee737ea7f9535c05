' The library's example: a calling add-in's part. It takes a product, a licensing mode and the
' trial days, creates a BravaVio for them, does what the command word asks and prints each
' call's result, or the exception it throws.
'   mono Example.exe PRODUCT MODE TRIALDAYS [status | register SERIAL COUNT | unregister | renew KEY | lookup SERIAL | data]

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports FrameworkStore

''' <summary>
''' Main turns the first three arguments into one BravaVio instance, then runs the calls the command
''' word picks against it. Every call is passed to Show as a lambda, so argument reads and library
''' calls inside it fail into Show's catch, and one failing call does not stop the other status
''' lines. Calls that return a record go through ToXml first, so Show can print them as text.
''' </summary>
Module Example

    Sub Main(ByVal args As String())
        Dim product As String = args(0)
        ' Enum.Parse matches member names case-sensitively and also accepts a number such as 5; it
        ' runs outside any Show call, so a bad MODE ends the program.
        Dim mode As BravaVio.LicensingMode = CType([Enum].Parse(GetType(BravaVio.LicensingMode), args(1)), BravaVio.LicensingMode)
        Dim trialDays As Integer = CInt(args(2))
        ' The trial is allowed only when TRIALDAYS is above 0; with 0 the trial flag is False and
        ' the trial span is zero.
        Dim vio As New BravaVio(product, mode, TimeSpan.FromDays(365), trialDays > 0, TimeSpan.FromDays(trialDays))

        ' A word that matches no case prints nothing.
        Select Case If(args.Length > 3, args(3), "status")
            Case "status"
                Show("Version", Function() vio.Version)
                Show("GetLicensingMode", Function() vio.GetLicensingMode())
                Show("GetLicensedObjectType", Function() vio.GetLicensedObjectType())
                Show("GetLicensedObject", Function() vio.GetLicensedObject())
                Show("GetLicensedObjectName", Function() vio.GetLicensedObjectName())
                Show("IsLicensed", Function() vio.IsLicensed())
                Show("NeedsRefresh", Function() vio.NeedsRefresh())
                Show("ActivationRefreshExpirationDateTimeOffset", Function() vio.ActivationRefreshExpirationDateTimeOffset())
                Show("IsWithinTrialPeriod", Function() vio.IsWithinTrialPeriod())
                Show("TrialDaysLeft", Function() vio.TrialDaysLeft)
                Show("LicenseDaysLeft", Function() vio.LicenseDaysLeft)
                Show("LicenseExpirationOverride", Function() vio.LicenseExpirationOverride)
                Show("Serial", Function() vio.Serial)
                Show("LicensedObjectName", Function() vio.LicensedObjectName)
            Case "register"
                Show("RegisterSerial", Function()
                                           Dim data As New BravaVio.LicensingData()
                                           ' args(4) and args(5) are read inside the lambda, so a
                                           ' missing SERIAL or COUNT is reported by Show as an
                                           ' IndexOutOfRangeException.
                                           data.Serial = args(4)
                                           data.NumberOfLicenses = CInt(args(5))
                                           data.LicensingMode = mode
                                           data.LicensedProduct = product
                                           Dim id As String = vio.GetLicensedObject()
                                           data.LicensedObjects.Add(New BravaVio.LicensedObject(vio.GetLicensedObjectType(), id, id, "", Environment.MachineName, args(4), False, DateTimeOffset.Now))
                                           Return vio.RegisterSerial(data)
                                       End Function)
            Case "unregister"
                Show("Unregister", Function() vio.Unregister())
            Case "renew"
                Show("ApplyRenewalCode", Function() vio.ApplyRenewalCode(args(4)))
            Case "lookup"
                Show("GetLicensingDataForSerial", Function() ToXml(vio.GetLicensingDataForSerial(args(4))))
            Case "data"
                Show("GetLicensingData", Function() ToXml(vio.GetLicensingData()))
        End Select
    End Sub

    Private Sub Show(ByVal name As String, ByVal action As Func(Of Object))
        Try
            Console.WriteLine(name & ": " & Convert.ToString(action()))
        Catch ex As Exception
            ' Newlines are flattened so each call's result stays on a single output line.
            Console.WriteLine(name & ": " & ex.GetType().Name & ": " & ex.Message.Replace(Environment.NewLine, " "))
        End Try
    End Sub

    Private Function ToXml(ByVal data As BravaVio.LicensingData) As String
        Dim writer As New StringWriter()
        ' Disposing the XmlWriter flushes it into the StringWriter, which must happen before
        ' ToString reads it.
        Using xml As XmlWriter = XmlWriter.Create(writer)
            Call New XmlSerializer(GetType(BravaVio.LicensingData)).Serialize(xml, data)
        End Using
        Return writer.ToString()
    End Function

End Module
