' Holds a product's licensing settings (name, mode, license length, trial switch and trial length)
' and reports the serial, licensed object name and remaining license and trial days. Each
' constructor first changes process-wide networking (default proxy credentials, Expect100Continue,
' certificate revocation checking and the server certificate callback), then stores its arguments
' and calls RefreshLicensingData(True). The framework object is shared through
' FrameworkStore.CommonUtilities.DatabaseServer, which the constructors and FrameworkReference
' write. The day counts read GetLocalLicensingData(LicensingMode.Unknown) and add a stored
' duration to InstallDate.
#Region " Imports "

Imports System
Imports System.Net
Imports System.Xml.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

#End Region

#Region " EVLEVAN Serial "


Partial Public Class BravaVio


    Private _productName As String = ""

    Private _licensingMode As LicensingMode = LicensingMode.PerpetualMachineSerial

    ''' <summary>
    ''' The default of one calendar year is taken from ticks when the instance is built, so it is
    ''' 365 or 366 days, less the ticks between the two reads of DateTime.Now.
    ''' </summary>
    Private _licenseSpan As TimeSpan = New TimeSpan(DateTime.Now.AddYears(1).Ticks - DateTime.Now.Ticks)

    ''' <summary>
    ''' Holds the framework object from the Framework-taking constructors and is copied into the
    ''' shared FrameworkStore slot; it stays Nothing with the duration-only constructor.
    ''' </summary>
    Private ActUser As Object = Nothing

    ''' <summary>
    ''' When False, TrialDaysLeft skips the lookup and returns 0.
    ''' </summary>
    Private AllowFallback As Boolean = False

    ''' <summary>
    ''' The default is one calendar month from now, between 28 and 31 days.
    ''' </summary>
    Private TrialPeriod As TimeSpan = New TimeSpan(DateTime.Now.AddMonths(1).Ticks - DateTime.Now.Ticks)

    Private _accessToken As String = ""

    Private _lastTokenRefreshTime As DateTimeOffset = DateTimeOffset.MinValue

    Private _lastRefreshTime As DateTimeOffset = DateTimeOffset.MinValue

    Private _clientSecret As String = ""

    ''' <summary>
    ''' About seven days, less the few ticks between the two reads of DateTime.Now.
    ''' </summary>
    Private _gracePeriod As TimeSpan = New TimeSpan(DateTime.Now.AddDays(7).Ticks - DateTime.Now.Ticks)

    Private _licenseKey As String = ""

    Private _fallbackObjectId As String = ""


    ''' <summary>
    ''' Accepts a server certificate only when the platform reports no SSL policy error, so a name
    ''' mismatch, chain error or missing certificate fails the connection.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal errors As SslPolicyErrors) As Boolean

        Return errors = SslPolicyErrors.None

    End Function


    Public ReadOnly Property Version As String
        Get
            Return "4.0.0"
        End Get
    End Property


    ''' <summary>
    ''' Takes no license duration, so _licenseSpan keeps its one-year default.
    ''' </summary>
    Public Sub New(
            ByVal ProductName As String,
            ByVal Mode As LicensingMode,
            ByRef Framework As Object,
            ByVal AllowTrial As Boolean,
            ByVal TrialDuration As TimeSpan)

        Try

            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            ' Reaches the non-public "Proxy" property of the default proxy wrapper to turn on
            ' UseDefaultCredentials for the inner WebProxy; if that property is absent,
            ' GetProperty returns Nothing, the call throws, and the empty Catch lets construction
            ' go on.
            CType(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True

        Catch ex As Exception

        End Try

        Try

            ' A process-wide setting: later requests send their body at once instead of waiting
            ' for a 100-Continue reply.
            ServicePointManager.Expect100Continue = False

        Catch ex As Exception

        End Try

        Try

            ServicePointManager.CheckCertificateRevocationList = False
            ' Replaces any earlier callback for the whole process, so every HTTPS request made
            ' afterwards, not just this class's, uses ValidateServerCertificate.
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        Catch ex As Exception

        End Try

        ' Every field is set before RefreshLicensingData(True) so that the refresh sees this
        ' instance's configuration; moving that call up would make it run against the defaults.
        Me._productName = ProductName
        Me._licensingMode = Mode
        Me.ActUser = Framework
        FrameworkStore.CommonUtilities.DatabaseServer = Me.ActUser
        Me.AllowFallback = AllowTrial
        Me.TrialPeriod = TrialDuration
        Me.RefreshLicensingData(True)

    End Sub
    ''' <summary>
    ''' Does not set ActUser or the shared FrameworkStore slot, so whatever object that slot already
    ''' holds stays in place.
    ''' </summary>
    Public Sub New(
            ByVal ProductName As [String],
            ByVal Mode As LicensingMode,
            ByVal LicenseDuration As TimeSpan,
            ByVal AllowTrial As Boolean,
            ByVal TrialDuration As TimeSpan)

        Try

            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            CType(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True

        Catch ex As Exception

        End Try

        Try

            ServicePointManager.Expect100Continue = False

        Catch ex As Exception

        End Try

        Try

            ServicePointManager.CheckCertificateRevocationList = False
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        Catch ex As Exception

        End Try

        Me._productName = ProductName
        Me._licensingMode = Mode
        Me._licenseSpan = LicenseDuration
        Me.AllowFallback = AllowTrial
        Me.TrialPeriod = TrialDuration
        Me.RefreshLicensingData(True)

    End Sub
    ''' <summary>
    ''' Sets both the license duration and the framework object, and so combines the two other
    ''' constructors.
    ''' </summary>
    Public Sub New(
            ByVal ProductName As [String],
            ByVal Mode As LicensingMode,
            ByVal LicenseDuration As TimeSpan,
            ByRef Framework As Object,
            ByVal AllowTrial As Boolean,
            ByVal TrialDuration As TimeSpan)

        Try

            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            CType(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True

        Catch ex As Exception

        End Try

        Try

            ServicePointManager.Expect100Continue = False

        Catch ex As Exception

        End Try

        Try

            ServicePointManager.CheckCertificateRevocationList = False
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        Catch ex As Exception

        End Try

        Me._productName = ProductName
        Me._licensingMode = Mode
        Me._licenseSpan = LicenseDuration
        Me.ActUser = Framework
        FrameworkStore.CommonUtilities.DatabaseServer = Me.ActUser
        Me.AllowFallback = AllowTrial
        Me.TrialPeriod = TrialDuration
        Me.RefreshLicensingData(True)

    End Sub


    ''' <summary>
    ''' Reads and writes the shared FrameworkStore slot directly; setting it does not change
    ''' ActUser.
    ''' </summary>
    Public Property FrameworkReference As Object
        Get
            Return FrameworkStore.CommonUtilities.DatabaseServer
        End Get
        Set(value As Object)
            FrameworkStore.CommonUtilities.DatabaseServer = value
        End Set
    End Property


    Public Property ProductName As String
        Get
            Return _productName
        End Get
        Set(value As String)
            _productName = value
        End Set
    End Property

    Public Property Mode As LicensingMode
        Get
            Return _licensingMode
        End Get
        Set(value As LicensingMode)
            _licensingMode = value
        End Set
    End Property

    Public Property LicenseDuration As TimeSpan
        Get
            Return _licenseSpan
        End Get
        Set(value As TimeSpan)
            _licenseSpan = value
        End Set
    End Property

    Public Property AllowTrial As Boolean
        Get
            Return AllowFallback
        End Get
        Set(value As Boolean)
            AllowFallback = value
        End Set
    End Property

    Public Property TrialDuration As TimeSpan
        Get
            Return TrialPeriod
        End Get
        Set(value As TimeSpan)
            TrialPeriod = value
        End Set
    End Property


    Public Function GetLicensingMode() As LicensingMode

        Return Me.Mode

    End Function

    ''' <summary>
    ''' Floors the time left until InstallDate plus the stored TrialDuration and clamps it at 0. For
    ''' example, an install 10.5 days ago with a 30-day trial leaves 19.5 days, which gives 19.
    ''' Unlike the license properties, it does not refresh the data first.
    ''' </summary>
    Public ReadOnly Property TrialDaysLeft As Integer

        Get

            Dim trialdays As Integer = 0

            If (AllowFallback) Then

                Dim ld = Me.GetLocalLicensingData(LicensingMode.Unknown)
                Dim lts = ld.InstallDate
                lts = lts.Add(ld.TrialDuration)

                Dim ts = New TimeSpan(lts.Ticks - DateTime.Now.Ticks)

                trialdays = CInt(Math.Floor(ts.TotalDays))

                If (trialdays < 0) Then

                    trialdays = 0

                End If

            End If

            Return trialdays

        End Get

    End Property

    ''' <summary>
    ''' Returns DateTimeOffset.MinValue when IsLicensed is false; otherwise it refreshes without the
    ''' True flag and returns the stored override.
    ''' </summary>
    Public ReadOnly Property LicenseExpirationOverride As DateTimeOffset

        Get

            If (Not Me.IsLicensed()) Then

                Return DateTimeOffset.MinValue

            End If

            Me.RefreshLicensingData(False)

            Return Me.GetLocalLicensingData(LicensingMode.Unknown).LicenseExpirationOverride

        End Get

    End Property

    ''' <summary>
    ''' The end date is InstallDate plus LicenseDuration unless IsDateEmpty says the stored
    ''' LicenseExpirationOverride is set, in which case the override alone decides. For example, an
    ''' override 5.7 days away gives 5, and a past date is clamped to 0.
    ''' </summary>
    Public ReadOnly Property LicenseDaysLeft As Integer

        Get

            Dim days_left As Integer = 0

            If (Me.IsLicensed = True) Then

                Me.RefreshLicensingData(False)

                Dim ld = Me.GetLocalLicensingData(LicensingMode.Unknown)
                Dim _end_ts = ld.InstallDate
                _end_ts = _end_ts.Add(ld.LicenseDuration)

                Dim ts = New TimeSpan(_end_ts.Ticks - DateTime.Now.Ticks)

                If (Not IsDateEmpty(ld.LicenseExpirationOverride)) Then

                    _end_ts = ld.LicenseExpirationOverride
                    ts = New TimeSpan(_end_ts.Ticks - DateTime.Now.Ticks)

                End If

                days_left = CInt(Math.Floor(ts.TotalDays))

                If (days_left < 0) Then

                    days_left = 0

                End If

            End If

            Return days_left

        End Get

    End Property


    Public ReadOnly Property Serial As [String]

        Get

            ' Any failure gives an empty string: if the lookup throws, the inner Catch leaves ld
            ' as Nothing, ld.Serial then throws, and the outer Catch keeps "".
            Dim str = ""

            Try

                Dim ld As BravaVio.LicensingData = Nothing

                Try
                    ld = Me.GetLocalLicensingData(LicensingMode.Unknown)
                Catch ex As Exception
                End Try

                str = ld.Serial

            Catch ex As Exception
            End Try

            Return str

        End Get

    End Property

    ''' <summary>
    ''' Calls GetLicensedObject only after IsLicensed succeeds; otherwise it returns an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property LicensedObjectName As [String]

        Get

            If (Me.IsLicensed()) Then

                Return Me.GetLicensedObject()

            Else

                Return ""

            End If

        End Get

    End Property

End Class

#End Region
