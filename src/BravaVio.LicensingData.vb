Imports System.IO
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Web.Services

Partial Public Class BravaVio

    ''' <summary>
    ''' Each argument is cast to its exact type. A service or argument of another type throws
    ''' InvalidCastException.
    ''' </summary>
    Friend Shared Function CallGetLicensingData(ByVal service As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object) As Object
        ' The web-service proxy and all four arguments are cast with DirectCast. Nothing passes
        ' through a cast to String unchanged. The proxy's result is handed back typed as Object,
        ' so the caller has to cast it to the type it expects.
        Return DirectCast(service, BravaVioWS.BravaVioWS).GetLicensingData(DirectCast(arg1, String), DirectCast(arg2, String), DirectCast(arg3, String), DirectCast(arg4, String))
    End Function

    Friend Shared Function ReadMasterMachineName() As Object
        ' The machine name is returned typed as Object, so any comparison against it needs a cast
        ' or late binding at the call site.
        Return FrameworkStore.CommonUtilities.GetMasterMachineName()
    End Function

    Friend Shared Function CallGetLicensingDataForUser(ByVal service As Object, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object) As Object
        ' This follows the same cast rule as CallGetLicensingData but takes five String arguments
        ' for the per-user lookup. An argument of any other runtime type throws
        ' InvalidCastException before the service is reached.
        Return DirectCast(service, BravaVioWS.BravaVioWS).GetLicensingDataForUser(DirectCast(arg1, String), DirectCast(arg2, String), DirectCast(arg3, String), DirectCast(arg4, String), DirectCast(arg5, String))
    End Function

    ''' <summary>
    ''' The connection must be a SqlConnection, otherwise the cast throws.
    ''' </summary>
    Friend Shared Function GetConnectionState(ByVal connection As Object) As System.Data.ConnectionState
        ' The state is only read here, never changed. For example, a closed SqlConnection reports
        ' ConnectionState.Closed, and calling this does not open it.
        Return DirectCast(connection, SqlConnection).State
    End Function

    Friend Shared Function GetConnectionDatabase(ByVal connection As Object) As Object
        ' This returns the name of the database the SqlConnection currently points at, typed as
        ' Object.
        Return DirectCast(connection, SqlConnection).Database
    End Function

    ''' <summary>
    ''' This throws ArgumentOutOfRangeException when startIndex plus length runs past the end of the
    ''' text.
    ''' </summary>
    Friend Shared Function SubstringOf(ByVal text As Object, ByVal startIndex As Integer, ByVal length As Integer) As Object
        ' The start index is zero-based. For example, SubstringOf("ABCDEF", 2, 3) returns "CDE",
        ' and a negative startIndex or length also throws.
        Return DirectCast(text, String).Substring(startIndex, length)
    End Function

    ''' <summary>
    ''' This throws IndexOutOfRangeException when index is outside the text.
    ''' </summary>
    Friend Shared Function CharAt(ByVal text As Object, ByVal index As Integer) As Char
        ' The index is zero-based. For example, CharAt("ABC", 0) returns "A"c and CharAt("ABC", 3)
        ' throws.
        Return DirectCast(text, String).Chars(index)
    End Function

    Friend Shared Function CharToString(ByVal value As Char) As Object
        ' CStr turns the Char into a one-character String, so "A"c becomes "A".
        Return CStr(value)
    End Function

    Friend Shared Sub SerializeToStream(ByVal serializer As Object, ByVal stream As Object, ByVal value As Object)
        ' The XmlSerializer must have been built for the runtime type of value, otherwise
        ' Serialize throws InvalidOperationException. The stream is written to but not closed
        ' here.
        DirectCast(serializer, XmlSerializer).Serialize(DirectCast(stream, Stream), value)
    End Sub

    Friend Shared Function ComputeMd5Hash(ByVal text As Object) As Object
        ' The hash comes from the common utilities and is returned typed as Object, so callers
        ' cast it before using it as text.
        Return FrameworkStore.CommonUtilities.MD5(DirectCast(text, String))
    End Function

    Friend Shared Function CallLogin(ByVal service As Object, ByVal arg1 As Object) As Object
        ' The single argument must be a String. The login result is returned untyped.
        Return DirectCast(service, BravaVioWS.BravaVioWS).Login(DirectCast(arg1, String))
    End Function

    Friend Shared Function CallRefreshToken(ByVal service As Object, ByVal arg1 As Object) As Boolean
        ' This is the one service wrapper here that returns Boolean directly instead of Object.
        Return DirectCast(service, BravaVioWS.BravaVioWS).RefreshToken(DirectCast(arg1, String))
    End Function

    ''' <summary>
    ''' The data must be a BravaVio.LicensingData, otherwise the cast throws.
    ''' </summary>
    Friend Shared Function GetLicensingAllowTrial(ByVal data As Object) As Boolean
        ' A newly constructed LicensingData has AllowTrial set to False until something assigns
        ' it.
        Return DirectCast(data, BravaVio.LicensingData).AllowTrial
    End Function

    Friend Shared Function GetLicensedObjects(ByVal data As Object) As BravaVio.LicensedObjectList
        ' RefreshLicensingData calls this inside its merge loops and edits the returned list with
        ' RemoveAt, Remove, Add and Clear. It then saves the record, so those edits have to land
        ' on the list held by the record.
        Return DirectCast(data, BravaVio.LicensingData).LicensedObjects
    End Function

    Friend Shared Function GetInstallDate(ByVal data As Object) As DateTimeOffset
        ' InstallDate is the starting point for two limits. IsLicensed adds LicenseDuration to it,
        ' and IsWithinTrialPeriod adds TrialDuration to it.
        Return DirectCast(data, BravaVio.LicensingData).InstallDate
    End Function

    Friend Shared Sub SetInstallDate(ByVal data As Object, ByVal value As DateTimeOffset)
        DirectCast(data, BravaVio.LicensingData).InstallDate = value
    End Sub

    Friend Shared Function GetLicenseDuration(ByVal data As Object) As TimeSpan
        ' The duration can be negative once the expiration override has passed, because the
        ' override setter recomputes it. Install date plus a negative duration then falls before
        ' the install date, so that duration test fails.
        Return DirectCast(data, BravaVio.LicensingData).LicenseDuration
    End Function

    Friend Shared Sub SetLicenseDuration(ByVal data As Object, ByVal value As TimeSpan)
        ' This assigns the term directly and leaves the override untouched. In
        ' RefreshLicensingData it is followed by SetLicenseExpirationOverride, which replaces this
        ' term when the override year is above 2000. For example, a server term of 365 days with
        ' an override 30 days ahead ends up as about 30 days.
        DirectCast(data, BravaVio.LicensingData).LicenseDuration = value
    End Sub

    Friend Shared Function GetTrialDuration(ByVal data As Object) As TimeSpan
        ' IsWithinTrialPeriod adds this to the install date. A new record defaults to one calendar
        ' month.
        Return DirectCast(data, BravaVio.LicensingData).TrialDuration
    End Function

    Friend Shared Sub SetTrialDuration(ByVal data As Object, ByVal value As TimeSpan)
        DirectCast(data, BravaVio.LicensingData).TrialDuration = value
    End Sub

    Friend Shared Function GetNumberOfLicenses(ByVal data As Object) As Integer
        ' RefreshLicensingData treats zero here as the cue to fetch the user's data from the
        ' server. It also resets the count to zero when no licensed objects remain.
        Return DirectCast(data, BravaVio.LicensingData).NumberOfLicenses
    End Function

    Friend Shared Sub SetNumberOfLicenses(ByVal data As Object, ByVal value As Integer)
        DirectCast(data, BravaVio.LicensingData).NumberOfLicenses = value
    End Sub

    Friend Shared Function GetSerial(ByVal data As Object) As String
        ' RefreshLicensingData rebuilds Serial as a comma list of the objects' serial numbers and
        ' sends it to the server. The same string feeds the trimmed-length comparison that decides
        ' whether to re-read the licence count.
        Return DirectCast(data, BravaVio.LicensingData).Serial
    End Function

    Friend Shared Sub SetSerial(ByVal data As Object, ByVal value As String)
        DirectCast(data, BravaVio.LicensingData).Serial = value
    End Sub

    Friend Shared Function GetLicensedProduct(ByVal data As Object) As String
        ' The product read here goes to GetServerLicensingData together with the serial during a
        ' refresh.
        Return DirectCast(data, BravaVio.LicensingData).LicensedProduct
    End Function

    Friend Shared Sub SetLicensedProduct(ByVal data As Object, ByVal value As String)
        DirectCast(data, BravaVio.LicensingData).LicensedProduct = value
    End Sub

    Friend Shared Sub SetAllowTrial(ByVal data As Object, ByVal value As Boolean)
        DirectCast(data, BravaVio.LicensingData).AllowTrial = value
    End Sub

    Friend Shared Function GetLastVerificationDate2(ByVal data As Object) As DateTimeOffset
        ' This reads the record-level verification date that is combined with the grace period.
        ' GetLastVerificationDate(item) is a different method and reads a single licensed object's
        ' own date.
        Return DirectCast(data, BravaVio.LicensingData).LastVerificationDate
    End Function

    Friend Shared Sub SetLastVerificationDate(ByVal data As Object, ByVal value As DateTimeOffset)
        ' RefreshLicensingData sets this to now only when the server refresh returned data, which
        ' starts the grace period again.
        DirectCast(data, BravaVio.LicensingData).LastVerificationDate = value
    End Sub

    Friend Shared Function GetLicenseExpiration(ByVal data As Object) As DateTimeOffset
        ' This reads LicenseExpirationOverride. IsLicensed treats a year above 1900 as set and a
        ' year of 1900 or earlier as unset.
        Return DirectCast(data, BravaVio.LicensingData).LicenseExpirationOverride
    End Function

    Friend Shared Sub SetLicenseExpirationOverride(ByVal data As Object, ByVal value As DateTimeOffset)
        ' The assignment goes through the property setter, so a year above 2000 recomputes
        ' LicenseDuration. A year from 1901 to 2000 counts as set for IsLicensed but leaves the
        ' duration unchanged.
        DirectCast(data, BravaVio.LicensingData).LicenseExpirationOverride = value
    End Sub

    Friend Shared Function GetLicensingMode(ByVal data As Object) As BravaVio.LicensingMode
        ' RefreshLicensingData reads the mode of the server's data here to decide whether the
        ' DBName rule for the two ACT user modes applies.
        Return DirectCast(data, BravaVio.LicensingData).LicensingMode
    End Function

    Friend Shared Sub SetLicensingMode(ByVal data As Object, ByVal value As BravaVio.LicensingMode)
        DirectCast(data, BravaVio.LicensingData).LicensingMode = value
    End Sub

    Friend Shared Function GetLicensedObjectId(ByVal item As Object) As String
        ' The merge loops compare IDs after UCase, and the add loop also trims them. As a result,
        ' "abc" and " ABC " count as the same object when adding.
        Return DirectCast(item, BravaVio.LicensedObject).ID
    End Function

    Friend Shared Function GetForceDisable(ByVal item As Object) As Boolean
        ' A force-disabled server object removes its local match and is never added as a new local
        ' object.
        Return DirectCast(item, BravaVio.LicensedObject).ForceDisable
    End Function

    Friend Shared Function GetDBName(ByVal item As Object) As String
        ' Under the ACT user modes, RefreshLicensingData compares DBName values trimmed and
        ' upper-cased, using substring Contains checks in both directions.
        Return DirectCast(item, BravaVio.LicensedObject).DBName
    End Function

    Friend Shared Function GetName(ByVal item As Object) As String
        Return DirectCast(item, BravaVio.LicensedObject).Name
    End Function

    Friend Shared Function GetMachineName(ByVal item As Object) As String
        ' This overload reads a licensed object's machine name. The parameterless overload below
        ' returns the local machine name, and the argument count decides which one is called.
        Return DirectCast(item, BravaVio.LicensedObject).MachineName
    End Function

    Friend Shared Function GetSerialNumber(ByVal item As Object) As String
        ' Each object's serial number feeds the comma-separated Serial list that
        ' RefreshLicensingData builds.
        Return DirectCast(item, BravaVio.LicensedObject).SerialNumber
    End Function

    Friend Shared Sub SetSerialNumber(ByVal item As Object, ByVal value As String)
        DirectCast(item, BravaVio.LicensedObject).SerialNumber = value
    End Sub

    Friend Shared Function GetLicensedObjectType(ByVal item As Object) As BravaVio.LicensedObjectType
        Return DirectCast(item, BravaVio.LicensedObject).Type
    End Function

    Friend Shared Function GetLastVerificationDate(ByVal item As Object) As DateTimeOffset
        ' The object's own verification date is copied unchanged into each new local object
        ' created from server data.
        Return DirectCast(item, BravaVio.LicensedObject).LastVerificationDate
    End Function

    Friend Shared Function GetCurrentOffsetTime() As DateTimeOffset
        ' DateTimeOffset.Now carries the local offset. Comparisons in this class go through Ticks,
        ' which counts clock time and ignores the offset.
        Return DateTimeOffset.Now
    End Function

    Friend Shared Function GetCurrentTime() As DateTime
        ' DateTime.Now is local clock time. Its Ticks are compared with the Ticks of install date
        ' plus a duration.
        Return DateTime.Now
    End Function

    Friend Shared Function GetMachineName() As String
        ' RefreshLicensingData upper-cases this value and compares it with localized text 268 to
        ' decide whether to write diagnostic log entries.
        Return Environment.MachineName
    End Function

    Friend Shared Sub WriteEventLog(ByVal AppName As String, ByVal Message As String, ByVal Type As EventLogEntryType)
        ' Every log write in the licensing code goes through this method, with "BravaVio" passed
        ' as the application name.
        FrameworkStore.CommonUtilities.CreateEventLog(AppName, Message, Type)
    End Sub

    Friend Shared Function ReadRegistryString(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String) As String
        ' This reads one string value from the given registry hive and key through the common
        ' utilities.
        Return FrameworkStore.CommonUtilities.ReadRegStr(Hive, Key, ValueName)
    End Function

    Friend Shared Function IsDateEmpty(ByVal value As DateTimeOffset) As Boolean
        ' This delegates to the common utilities to decide whether a date counts as empty.
        Return FrameworkStore.CommonUtilities.DateIsNothing(value)
    End Function

    Friend Shared Function IsInString(ByVal Haystack As String, ByVal Needle As String) As Boolean
        ' The haystack is passed first and the needle second, in the same order as the common
        ' utility.
        Return FrameworkStore.CommonUtilities.IsInStr(Haystack, Needle)
    End Function

    Friend Shared Function HtmlDecodeValue(ByVal text As Object) As String
        ' HtmlDecode turns entities back into characters. For example, "A&amp;B" becomes "A&B",
        ' which undoes HtmlEncodeValue.
        Return HttpUtility.HtmlDecode(DirectCast(text, String))
    End Function

    Friend Shared Function HtmlEncodeValue(ByVal text As Object) As String
        ' HtmlEncode escapes characters such as &, < and >. For example, "A&B" becomes "A&amp;B".
        Return HttpUtility.HtmlEncode(DirectCast(text, String))
    End Function

    Friend Shared Function GetErrorMessage(ByVal response As Object) As String
        ' The response must be a WebServiceResponse, otherwise the cast throws
        ' InvalidCastException.
        Return DirectCast(response, BravaVio.WebServiceResponse).ErrorMessage
    End Function

    ''' <summary>
    ''' This is the licence record exchanged as XML. Dates and durations are carried as text through
    ''' the ForXML properties.
    ''' </summary>
    Public Class LicensingData
        ''' <summary>
        ''' _licenseTerm and _expirationOverride are linked. Setting the override through either of
        ''' its properties with a year above 2000 rewrites the term.
        ''' </summary>
        Dim _licenseTerm As System.TimeSpan
        Dim _expirationOverride As System.DateTimeOffset
        Dim _serialValue As String
        Dim _licenseCount As Integer
        Dim _productName As String
        Dim _licensingMode As LicensingMode
        ''' <summary>
        ''' The renewal key is stored and serialized as it is. A new record sets it to an empty
        ''' string.
        ''' </summary>
        Dim _renewalKeyValue As String
        Dim _installedOn As System.DateTimeOffset
        Dim _lastVerifiedOn As System.DateTimeOffset
        Dim _trialAllowed As Boolean
        Dim _trialSpan As TimeSpan
        Dim _licensedObjectList As BravaVio.LicensedObjectList
        Public Property Serial() As String
            Get
                Return Me._serialValue
            End Get
            Set(ByVal value As String)
                Me._serialValue = value
            End Set
        End Property
        Public Property NumberOfLicenses() As Integer
            Get
                Return Me._licenseCount
            End Get
            Set(ByVal value As Integer)
                Me._licenseCount = value
            End Set
        End Property
        Public Property LicensedProduct() As String
            Get
                Return Me._productName
            End Get
            Set(ByVal value As String)
                Me._productName = value
            End Set
        End Property
        Public Property LicensingMode() As LicensingMode
            Get
                Return Me._licensingMode
            End Get
            Set(ByVal value As LicensingMode)
                Me._licensingMode = value
            End Set
        End Property
        Public Property RenewalKey() As String
            Get
                Return Me._renewalKeyValue
            End Get
            Set(ByVal value As String)
                Me._renewalKeyValue = value
            End Set
        End Property
        ''' <summary>
        ''' InstallDate is left out of the XML directly. InstallDateForXML carries it as formatted
        ''' text.
        ''' </summary>
        <XmlIgnore()> Public Property InstallDate() As System.DateTimeOffset
            Get
                Return Me._installedOn
            End Get
            Set(ByVal value As System.DateTimeOffset)
                Me._installedOn = value
            End Set
        End Property
        ''' <summary>
        ''' XmlSerializer writes this text form under the element name InstallDate. The
        ''' DateTimeOffset property itself is ignored.
        ''' </summary>
        <XmlElement("InstallDate")> Public Property InstallDateForXML() As String
            Get
                ' The text form uses the shared DateFormat. Reading it back relies on
                ' DateTimeOffset.Parse accepting that format.
                Return Me.InstallDate.ToString(FrameworkStore.CommonUtilities.DateFormat)
            End Get
            Set(ByVal value As String)
                ' Null or blank text leaves the current date unchanged. Non-blank text that
                ' DateTimeOffset.Parse cannot read throws.
                If FrameworkStore.CommonUtilities.GStr(value).Trim.Length > 0 Then
                    ' Text that carries no offset is parsed with the local offset.
                    Me.InstallDate = System.DateTimeOffset.Parse(value)
                End If
            End Set
        End Property
        <XmlIgnore()> Public Property LastVerificationDate() As System.DateTimeOffset
            Get
                Return Me._lastVerifiedOn
            End Get
            Set(ByVal value As System.DateTimeOffset)
                Me._lastVerifiedOn = value
            End Set
        End Property
        ''' <summary>
        ''' This follows the same rules as InstallDateForXML: blank text keeps the current date, and
        ''' text Parse cannot read throws.
        ''' </summary>
        <XmlElement("LastVerificationDate")> Public Property LastVerificationDateForXML() As String
            Get
                Return Me.LastVerificationDate.ToString(FrameworkStore.CommonUtilities.DateFormat)
            End Get
            Set(ByVal value As String)
                If FrameworkStore.CommonUtilities.GStr(value).Trim.Length > 0 Then
                    Me.LastVerificationDate = System.DateTimeOffset.Parse(value)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Assigning this property changes only the term. The expiration override keeps its value.
        ''' </summary>
        <XmlIgnore()> Public Property LicenseDuration() As System.TimeSpan
            Get
                Return Me._licenseTerm
            End Get
            Set(ByVal value As System.TimeSpan)
                Me._licenseTerm = value
            End Set
        End Property
        <XmlElement("LicenseDuration")> Public Property LicenseDurationForXML() As String
            Get
                ' TimeSpan.ToString gives the constant form, such as "365.00:00:00", which
                ' TimeSpan.Parse in the setter reads back.
                Return Me.LicenseDuration.ToString
            End Get
            Set(ByVal value As String)
                ' Null or blank text keeps the current duration. Text that TimeSpan.Parse rejects
                ' throws.
                If FrameworkStore.CommonUtilities.GStr(value).Trim.Length > 0 Then
                    Me.LicenseDuration = TimeSpan.Parse(value)
                End If
            End Set
        End Property
        <XmlIgnore()> Public Property LicenseExpirationOverride() As System.DateTimeOffset
            Get
                Return Me._expirationOverride
            End Get
            Set(ByVal value As System.DateTimeOffset)
                Me._expirationOverride = value
                ' A year of 2000 or earlier, such as DateTimeOffset.MinValue, stores the override
                ' but leaves LicenseDuration as it was.
                If Me._expirationOverride.Year > 2000 Then
                    ' The term becomes the time left from this moment until the override. For
                    ' example, an override 30 days ahead gives a term of about 30.00:00:00, and an
                    ' override in the past gives a negative term.
                    Me._licenseTerm = System.TimeSpan.FromTicks(Me._expirationOverride.Ticks - System.DateTimeOffset.Now.Ticks)
                End If
            End Set
        End Property
        ''' <summary>
        ''' The term is recomputed at the moment the XML is read. For example, the same override
        ''' loaded one day later gives a term one day shorter.
        ''' </summary>
        <XmlElement("LicenseExpirationOverride")> Public Property LicenseExpirationOverrideForXML() As String
            Get
                ' This reads the field and formats it like the other dates.
                Return Me._expirationOverride.ToString(FrameworkStore.CommonUtilities.DateFormat)
            End Get
            Set(ByVal value As String)
                If FrameworkStore.CommonUtilities.GStr(value).Trim.Length > 0 Then
                    ' This assigns the field directly, so the recompute below has to be written
                    ' out here instead of coming from the property setter.
                    Me._expirationOverride = System.DateTimeOffset.Parse(value)
                    If Me._expirationOverride.Year > 2000 Then
                        ' This repeats the recompute from LicenseExpirationOverride because this
                        ' setter writes the field directly. Both setters must keep the same rule.
                        Me._licenseTerm = System.TimeSpan.FromTicks(Me._expirationOverride.Ticks - System.DateTimeOffset.Now.Ticks)
                    End If
                End If
            End Set
        End Property
        Public Property AllowTrial() As Boolean
            Get
                Return Me._trialAllowed
            End Get
            Set(ByVal value As Boolean)
                Me._trialAllowed = value
            End Set
        End Property
        <XmlIgnore()> Public Property TrialDuration() As System.TimeSpan
            Get
                Return Me._trialSpan
            End Get
            Set(ByVal value As System.TimeSpan)
                Me._trialSpan = value
            End Set
        End Property
        ''' <summary>
        ''' The text uses the constant TimeSpan form, for example "30.00:00:00" for thirty days, and
        ''' is read back with TimeSpan.Parse.
        ''' </summary>
        <XmlElement("TrialDuration")> Public Property TrialDurationForXML() As String
            Get
                Return Me.TrialDuration.ToString
            End Get
            Set(ByVal value As String)
                If FrameworkStore.CommonUtilities.GStr(value).Trim.Length > 0 Then
                    Me.TrialDuration = TimeSpan.Parse(value)
                End If
            End Set
        End Property
        ''' <summary>
        ''' A new record starts with an empty list. RefreshLicensingData edits this list in place
        ''' and then saves the whole record.
        ''' </summary>
        Public Property LicensedObjects() As BravaVio.LicensedObjectList
            Get
                Return Me._licensedObjectList
            End Get
            Set(ByVal value As BravaVio.LicensedObjectList)
                Me._licensedObjectList = value
            End Set
        End Property
        ''' <summary>
        ''' The defaults are a perpetual machine-serial licence, no licences, no trial allowed, a
        ''' one-year term and a one-month trial length.
        ''' </summary>
        Public Sub New()
            Me.LicensedProduct = ""
            Me.Serial = ""
            ' The install and verification dates start at the current local time, with the local
            ' offset.
            Me.LastVerificationDate = System.DateTimeOffset.Parse(Now)
            Me.LicensedObjects = New BravaVio.LicensedObjectList
            Me.LicensingMode = BravaVio.LicensingMode.PerpetualMachineSerial
            ' Now passes through its text form before it is parsed, so any fraction of a second is
            ' dropped. The verification date is set the same way.
            Me.InstallDate = System.DateTimeOffset.Parse(Now)
            Me.NumberOfLicenses = 0
            ' This writes the field rather than the property, so the setter does not recompute the
            ' term. The next line sets the term on its own.
            Me._expirationOverride = System.DateTimeOffset.Parse(Now)
            ' One calendar year from now is 365 or 366 days, depending on leap years. Each Now is
            ' read separately, so the result can fall a few ticks short.
            Me._licenseTerm = TimeSpan.FromTicks(Now.AddYears(1).Ticks - Now.Ticks)
            ' One calendar month from now is between 28 and 31 days.
            Me.TrialDuration = TimeSpan.FromTicks(Now.AddMonths(1).Ticks - Now.Ticks)
            ' A new record allows no trial until AllowTrial is assigned.
            Me.AllowTrial = False
            Me.RenewalKey = ""
        End Sub
    End Class

    Partial Public Class LicensedObject
        ''' <summary>
        ''' ID, Name, DBName and MachineName are stored plainly in memory and HTML-encoded only in
        ''' their XML form.
        ''' </summary>
        Dim _nameValue As String
        Dim _objectType As BravaVio.LicensedObjectType
        Dim _idValue As String
        Dim _dbNameValue As String
        Dim _machineNameValue As String
        Dim _forceDisableValue As Boolean
        Dim _serialNumberValue As String
        Dim _lastVerificationDate As System.DateTimeOffset
        <XmlIgnore()> Public Property Name() As String
            Get
                Return Me._nameValue
            End Get
            Set(ByVal value As String)
                Me._nameValue = value
            End Set
        End Property
        ''' <summary>
        ''' The XML holds the value after HtmlEncodeValue. Reading it back runs HtmlDecodeValue, so
        ''' Name holds the decoded form.
        ''' </summary>
        <XmlElement("Name")> Public Property NameForXML() As String
            Get
                ' The getter returns an encoded copy and the Name field is left as it is. For
                ' example, "R&D" serializes as "R&amp;D".
                Return HtmlEncodeValue(Me.Name)
            End Get
            Set(ByVal value As String)
                ' Decoding on read means that a Name set from XML holds plain characters again.
                Me.Name = HtmlDecodeValue(value)
            End Set
        End Property
        ''' <summary>
        ''' Type has no XmlIgnore, so the enum value is serialized under the name Type.
        ''' </summary>
        Public Property Type() As BravaVio.LicensedObjectType
            Get
                Return Me._objectType
            End Get
            Set(ByVal value As BravaVio.LicensedObjectType)
                Me._objectType = value
            End Set
        End Property
        <XmlIgnore()> Public Property ID() As String
            Get
                Return Me._idValue
            End Get
            Set(ByVal value As String)
                Me._idValue = value
            End Set
        End Property
        ''' <summary>
        ''' The ID is encoded the same way as Name. For example, "a&lt;b" is written as "a&amp;lt;b"
        ''' and read back as "a&lt;b".
        ''' </summary>
        <XmlElement("ID")> Public Property IDForXML() As String
            Get
                Return HtmlEncodeValue(Me.ID)
            End Get
            Set(ByVal value As String)
                Me.ID = HtmlDecodeValue(value)
            End Set
        End Property
        <XmlIgnore()> Public Property DBName() As String
            Get
                Return Me._dbNameValue
            End Get
            Set(ByVal value As String)
                Me._dbNameValue = value
            End Set
        End Property
        <XmlElement("DBName")> Public Property DBNameForXML() As String
            Get
                Return HtmlEncodeValue(Me.DBName)
            End Get
            Set(ByVal value As String)
                Me.DBName = HtmlDecodeValue(value)
            End Set
        End Property
        <XmlIgnore()> Public Property MachineName() As String
            Get
                Return Me._machineNameValue
            End Get
            Set(ByVal value As String)
                Me._machineNameValue = value
            End Set
        End Property
        <XmlElement("MachineName")> Public Property MachineNameForXML() As String
            Get
                Return HtmlEncodeValue(Me.MachineName)
            End Get
            Set(ByVal value As String)
                Me.MachineName = HtmlDecodeValue(value)
            End Set
        End Property
        ''' <summary>
        ''' ForceDisable has no XmlIgnore, so it is serialized under its own name.
        ''' </summary>
        Public Property ForceDisable() As Boolean
            Get
                ' When set on a server object, RefreshLicensingData removes the matching local
                ' object and does not add the server copy.
                Return Me._forceDisableValue
            End Get
            Set(ByVal value As Boolean)
                Me._forceDisableValue = value
            End Set
        End Property
        ''' <summary>
        ''' SerialNumber is ignored and has no XML counterpart, so XmlSerializer never writes or
        ''' reads it.
        ''' </summary>
        <XmlIgnore()> Public Property SerialNumber() As String
            Get
                ' New local copies made from server objects take this serial number, and matched
                ' local objects have their serial number overwritten from the server.
                Return Me._serialNumberValue
            End Get
            Set(ByVal value As String)
                Me._serialNumberValue = value
            End Set
        End Property
    End Class
End Class
