' Defines a licensed-object record with XML shadow properties, a plain web-service response
' holder, a list that skips duplicates and may rewrite a user's database name before storing it,
' and an exception that carries its own message. XML reads and writes go through the ForXML
' properties: the serial number is HTML-encoded when written and decoded when read back, and the
' verification date travels as a short date string that is parsed back only when not blank. Option
' Compare Text makes plain string comparisons in this file case-insensitive.
Option Compare Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.HttpUtility
Imports System.Data.SqlClient

Partial Public Class BravaVio

    Partial Public Class LicensedObject

        <XmlElement("SerialNumber")>
        Property SerialNumberForXML As String
            Get
                ' The getter encodes and the setter decodes, so a serialize-then-deserialize round
                ' trip gives back the original serial number text.
                Return HtmlEncode(SerialNumber)
            End Get
            Set(value As String)
                SerialNumber = HtmlDecode(value)
            End Set
        End Property

        <XmlIgnore()>
        Property LastVerificationDate As DateTimeOffset
            Get
                Return _lastVerificationDate
            End Get
            Set(value As DateTimeOffset)
                _lastVerificationDate = value
            End Set
        End Property

        <XmlElement("LastVerificationDate")>
        Property LastVerificationDateForXML As String
            Get
                ' The "d" format is the current culture's short date pattern, so the time of day
                ' and the offset are lost in the XML.
                Return LastVerificationDate.ToString("d")
            End Get
            Set(value As String)
                ' A value that is blank after trimming leaves the current date in place, usually
                ' the constructor default, instead of reaching Parse.
                If CommonUtilities.GStr(value).Trim().Length > 0 Then
                    LastVerificationDate = DateTimeOffset.Parse(value)
                End If

            End Set
        End Property

        Sub New()
            ' This default is the date kept whenever the XML carries an empty
            ' LastVerificationDate.
            LastVerificationDate = DateTimeOffset.Parse("1969-12-31")

            ID = ""
            Name = ""
            Type = LicensedObjectType.Machine
            SerialNumber = ""
            DBName = ""
            MachineName = ""
            ForceDisable = False
        End Sub

        ''' <summary>
        ''' Every field is first reset to the parameterless defaults and then overwritten by the
        ''' matching argument, so the final state is exactly the arguments.
        ''' </summary>
        Sub New(Type As LicensedObjectType, Name As String, ID As String, DBName As String, MachineName As String, SerialNumber As String, ForceDisable As Boolean, LastVerificationDate As DateTimeOffset)
            Me.Name = ""
            Me.Type = LicensedObjectType.Machine
            Me.ID = ""
            Me.DBName = ""
            Me.MachineName = ""
            Me.ForceDisable = False
            Me.SerialNumber = ""
            Me.LastVerificationDate = DateTimeOffset.Parse("1969-12-31")
            Me.Type = Type
            Me.ID = ID
            Me.Name = Name
            Me.SerialNumber = SerialNumber
            Me.LastVerificationDate = LastVerificationDate
            Me.ForceDisable = ForceDisable
            Me.DBName = DBName
            Me.MachineName = MachineName
        End Sub
    End Class

    Public Class WebServiceResponse
        Sub New()
            Success = False
            Data = ""
            ErrorMessage = ""
        End Sub

        Public Property Success As Boolean
        Public Property Data As String
        Public Property ErrorMessage As String
    End Class

    Public Class LicensedObjectList
        Inherits System.Collections.Generic.List(Of LicensedObject)
        Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Adds the object unless one with equal ID, Name and DBName (case-insensitive) is already
        ''' present. A duplicate is dropped without notice. For ACTUser objects, when a database
        ''' server is connected, the current database name is queried and may replace DBName.
        ''' </summary>
        Overloads Sub Add(ByRef TheObject As LicensedObject)
            Dim found As Boolean
            Dim Index As Integer
            Dim UpperBound As Integer
            Dim ActualServerName As String
            Dim sc As SqlConnection

            found = False
            UpperBound = Me.Count - 1
            ' The scan does not stop at a match; found only records that at least one match
            ' exists.
            For Index = 0 To UpperBound
                If CommonUtilities.GStr(Me(Index).ID).ToUpper() = CommonUtilities.GStr(TheObject.ID).ToUpper() And
                   CommonUtilities.GStr(Me(Index).Name).ToUpper() = CommonUtilities.GStr(TheObject.Name).ToUpper() And
                   CommonUtilities.GStr(Me(Index).DBName).ToUpper() = CommonUtilities.GStr(TheObject.DBName).ToUpper() Then
                    found = True
                End If
            Next

            If found Then
                Return
            End If

            'Fix the data base name, if at all possible
            If TheObject.Type = LicensedObjectType.ACTUser Then
                If CommonUtilities.DatabaseServer IsNot Nothing AndAlso CBool(CommonUtilities.DatabaseServer.Connected) Then
                    Dim CurrentServerName As String = CStr(CommonUtilities.DatabaseServer.ServerName)
                    ActualServerName = ""
                    ' A failed connection or query leaves ActualServerName empty, and the test
                    ' below then keeps DBName unchanged.
                    Try
                        sc = New SqlConnection(CommonUtilities.GetConnectionString(CommonUtilities.DatabaseServer))
                        sc.Open()
                        Try
                            ActualServerName = CStr(New SqlCommand("SELECT DB_NAME()", sc).ExecuteScalar())
                        Catch ex As Exception
                            'Just ignore the error
                        End Try
                        sc.Close()
                    Catch ex As Exception
                        'Just ignore the error
                    End Try

                    ' Example: DBName "SalesOld" is a known database and the query returns
                    ' "SalesNew", so DBName becomes "SalesNew". If the query returned "salesold",
                    ' nothing changes because the comparison is case-insensitive.
                    If CommonUtilities.IsKnownDatabase(CommonUtilities.GStr(TheObject.DBName)) AndAlso CommonUtilities.GStr(TheObject.DBName).ToUpper() <> CommonUtilities.GStr(ActualServerName).ToUpper() And CommonUtilities.GStr(ActualServerName).Trim().Length > 0 Then
                        TheObject.DBName = ActualServerName
                    End If
                End If
            End If
            MyBase.Add(TheObject)
        End Sub
    End Class

    Partial Public Class SingleSerialException
        Inherits Exception

        Private _message As String = ""

        ''' <summary>
        ''' The base constructor gets no text, so the Message override below returns the stored
        ''' message instead.
        ''' </summary>
        Sub New(Message As String)
            MyBase.New()
            _message = Message
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

    End Class

End Class
