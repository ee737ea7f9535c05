Imports System.Net.Mail
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class BravaVio

    Partial Public Class SingleSerialException
        Inherits System.Exception
    End Class


    ''' <summary>
    ''' Unknown is 0, so an unset LicensingMode field reads as Unknown. Renewal is 999, which keeps
    ''' it apart from the licence modes 1 to 7.
    ''' </summary>
    Public Enum LicensingMode
        ''' <summary>
        ''' Unknown licensing mode
        ''' </summary>
        Unknown = 0
        ''' <summary>
        ''' Machine-based perpetual license
        ''' </summary>
        PerpetualMachineSerial = 1
        ''' <summary>
        ''' Windows User-based perpetual license
        ''' </summary>
        PerpetualWindowsUserSerial = 2
        ''' <summary>
        ''' Machine based limited-time license
        ''' </summary>
        TimedMachineLicense = 3
        ''' <summary>
        ''' Windows User-based limited-time license
        ''' </summary>
        TimedWindowsUserLicense = 4
        ''' <summary>
        ''' Database-based limited-time license
        ''' </summary>
        TimedDBLicense = 5
        ''' <summary>
        ''' ACT User-based limited-time license
        ''' </summary>
        TimedACTUserLicense = 6
        ''' <summary>
        ''' ACT User-based perpetual license
        ''' </summary>
        PerpetualACTUserLicense = 7
        ''' <summary>
        ''' Special mode for renewal query
        ''' </summary>
        Renewal = 999
    End Enum


    ''' <summary>
    ''' These members take implicit values from 0 (Machine = 0, ACTUser = 3), so reordering them
    ''' changes their numbers. They do not line up with the LicensingMode values.
    ''' </summary>
    Public Enum LicensedObjectType
        Machine
        WindowsUser
        Database
        ACTUser
        DatabaseObject
    End Enum

End Class
