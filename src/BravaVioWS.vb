Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace BravaVioWS

    ''' <summary>
    ''' The client of the licensing web service, as a web reference gives it: each method is a
    ''' document/literal SOAP call in the http://tempuri.org/ namespace, sent to Url.
    ''' </summary>
    <WebServiceBinding(Name:="BravaVioWSSoap", [Namespace]:="http://tempuri.org/")>
    Public Class BravaVioWS
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint is fixed here, so each new client talks to the same service until Url is
        ''' changed on that instance. BravaVio creates a fresh client for every request, so any
        ''' change to Url would have to be made after construction each time.
        ''' </summary>
        Public Sub New()
            Me.Url = "https://licensing.example/LicensingWS/LicensingWS.asmx"
        End Sub

        ''' <summary>
        ''' Invoke finds the web method by the name passed in, so that string must match this
        ''' method's name. The object array is sent in the declared parameter order, and element 0
        ''' of the reply is the return value.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/Login")>
        Public Function Login(ByVal ClientSecret As String) As String
            Return CStr(Me.Invoke("Login", New Object() {ClientSecret})(0))
        End Function

        ''' <summary>
        ''' The reply's first element is converted with CBool, so a value the service returns that
        ''' cannot be read as a Boolean throws here rather than in the caller.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/RefreshToken")>
        Public Function RefreshToken(ByVal AccessToken As String) As Boolean
            Return CBool(Me.Invoke("RefreshToken", New Object() {AccessToken})(0))
        End Function

        ''' <summary>
        ''' GetServerLicensingData uses this call and may append a suffix to the access token. The
        ''' returned string is XML that the caller sorts by its content into a WebServiceResponse or
        ''' a LicensingData.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetLicense")>
        Public Function GetLicense(ByVal Serial As String, ByVal LicensedProduct As String, ByVal ResponseType As String, ByVal AccessToken As String) As String
            Return CStr(Me.Invoke("GetLicense", New Object() {Serial, LicensedProduct, ResponseType, AccessToken})(0))
        End Function

        ''' <summary>
        ''' Takes the same four values in the same order as GetLicense. Only the SOAP action and the
        ''' web method name differ.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetLicensingData")>
        Public Function GetLicensingData(ByVal Serial As String, ByVal LicensedProduct As String, ByVal ResponseType As String, ByVal AccessToken As String) As String
            Return CStr(Me.Invoke("GetLicensingData", New Object() {Serial, LicensedProduct, ResponseType, AccessToken})(0))
        End Function

        ''' <summary>
        ''' The four values are placed in the array in the order they are declared. Reordering the
        ''' parameters would change which SOAP element each value is sent as.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/UpdateLicensingData")>
        Public Function UpdateLicensingData(ByVal EncodedDataStructure As String, ByVal LicensedObject As String, ByVal ResponseData As String, ByVal AccessToken As String) As String
            Return CStr(Me.Invoke("UpdateLicensingData", New Object() {EncodedDataStructure, LicensedObject, ResponseData, AccessToken})(0))
        End Function

        ''' <summary>
        ''' GetServerLicensingDataForUser calls this only once both CPUID and DBName are non-blank,
        ''' and it upper-cases CPUID first.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetActiveLicenses")>
        Public Function GetActiveLicenses(ByVal CPUID As String, ByVal DBName As String, ByVal LicensedProduct As String, ByVal ResponseType As String, ByVal AccessToken As String) As String
            Return CStr(Me.Invoke("GetActiveLicenses", New Object() {CPUID, DBName, LicensedProduct, ResponseType, AccessToken})(0))
        End Function

        ''' <summary>
        ''' Has the same parameter list as GetActiveLicenses, in the same order, and only the web
        ''' method differs.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetLicensingDataForUser")>
        Public Function GetLicensingDataForUser(ByVal CPUID As String, ByVal DBName As String, ByVal LicensedProduct As String, ByVal ResponseType As String, ByVal AccessToken As String) As String
            Return CStr(Me.Invoke("GetLicensingDataForUser", New Object() {CPUID, DBName, LicensedProduct, ResponseType, AccessToken})(0))
        End Function

    End Class

End Namespace
