Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Partial Module CommonUtilities

#Region "Global Variables"
    Private CipherIV As Byte()
    Private CipherKey As Byte()
    Private Cipher As SymmetricAlgorithm
    Private CachedConnectionSource As Object
    Private CachedConnectionString As String
    ''' <summary>
    ''' Must be assigned before GetMasterDBName, GetMasterMachineName or GetConnectionString use
    ''' it. IsKnownDatabase treats Nothing as unknown.
    ''' </summary>
    Friend DatabaseServer As Object
    Private InitializationState As Integer
    Private Decryptor As ICryptoTransform

#End Region
#Region "RunOnlyOne Members"
    Private Declare Auto Function WNetGetUniversalName Lib "mpr.dll" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, ByVal dwInfoLevel As UniversalNameInfoLevel, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Boolean
    Private Const NO_ERROR As Integer = 0
    Private Const ERROR_MORE_DATA As Integer = 234
#End Region
#Region "Functions"
#Region "DateIsNothing"
    ''' <summary>
    ''' Determines if a date is Nothing or not
    ''' </summary>
    ''' <param name="Input">The date to test</param>
    ''' <returns>Whether or not the date is Nothing. DateTime values that are all zeros are considered to be Nothing</returns>
    ''' <remarks></remarks>
    Friend Function DateIsNothing(ByVal Input As DateTime) As Boolean
        ' Any date in year 1 or year 1900 counts as empty, not only the exact default value. A
        ' mid-year moment in 1900 also returns True.
        If Input = Nothing Then Return True
        If Input.Year = 1 Then Return True
        If Input.Year = 1900 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Determines if a date is Nothing or not
    ''' </summary>
    ''' <param name="Input">The date to test</param>
    ''' <returns>Whether or not the date is Nothing. DateTimeOffset values that are all zeros are considered to be Nothing</returns>
    ''' <remarks></remarks>
    Friend Function DateIsNothing(ByVal Input As DateTimeOffset) As Boolean
        ' Same rule for DateTimeOffset, with the year read in the value's own offset.
        If Input = Nothing Then Return True
        If Input.Year = 1 Then Return True
        If Input.Year = 1900 Then Return True
        Return False
    End Function
#End Region
#Region "Encryption"
    ''' <summary>
    ''' Encrypts a string using the configured symmetric cipher
    ''' </summary>
    ''' <param name="Input">The string to encrypt</param>
    ''' <returns>An encrypted string</returns>
    ''' <remarks></remarks>
    Friend Function Encrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        ' Cipher, CipherKey and CipherIV must already be assigned. Ciphertext bytes become a
        ' string through Latin-1, one character per byte, so any byte survives the round trip.
        Dim bIn() As Byte = StringToByteArray(Input)
        Cipher.IV = CipherIV
        Cipher.Key = CipherKey
        Dim Output As String = System.Text.Encoding.GetEncoding(28591).GetString(Cipher.CreateEncryptor().TransformFinalBlock(bIn, 0, bIn.Length))
        ' With ASCIISafe each ciphertext character becomes two hex digits, e.g. code 10
        ' becomes "0A", which doubles the length.
        If ASCIISafe = False Then Return Output
        Return EncodeHex(Output)
    End Function
    ''' <summary>
    ''' Decryptes a string using the configured symmetric cipher
    ''' </summary>
    ''' <param name="Input">The string to decrypt</param>
    ''' <returns>A decrypted string</returns>
    ''' <remarks></remarks>
    Friend Function Decrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        ' Hex decoding runs before decryption, the reverse of the order in Encrypt.
        If ASCIISafe = True Then Input = DecodeHex(Input)
        Dim tInRet As String = Input
        Dim bIn() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(Input)
        ' The decryptor is built once from CipherKey and CipherIV and then reused. Later
        ' changes to the key or IV do not affect Decrypt until Decryptor is set back to
        ' Nothing. Encrypt, by contrast, rebuilds its encryptor on every call.
        If Decryptor Is Nothing Then
            Cipher.IV = CipherIV
            Cipher.Key = CipherKey
            Decryptor = Cipher.CreateDecryptor()
        End If
        ' Any decryption failure, such as a wrong key or input that is not ciphertext, returns
        ' the input unchanged. With ASCIISafe that is the hex-decoded text, not the caller's
        ' original string.
        Try
            tInRet = ByteArrayToString(Decryptor.TransformFinalBlock(bIn, 0, bIn.Length))
        Catch ex As Exception
        End Try
        Return tInRet
    End Function
    ''' <summary>
    ''' Reverses a string... That's all... What? You expected something special?
    ''' </summary>
    ''' <param name="Input">The string to reverse</param>
    ''' <returns>The reversed string</returns>
    ''' <remarks></remarks>
    Private Function StrRev(ByVal Input As String) As String
        ' Example: "ab\cd" becomes "dc\ba". Nothing or an empty string gives an empty string.
        Dim Output As String = ""
        Dim Ln As Integer = Len(Input)
        While Ln >= 1
            Output = Output & Mid(Input, Ln, 1)
            Ln -= 1
        End While
        Return Output
    End Function
    ''' <summary>
    ''' Encodes a string into hexidecimal characters (two hexadecimal digits per character)
    ''' </summary>
    ''' <param name="Input">The string to encode</param>
    ''' <returns>A hexidecimally-encoded string</returns>
    ''' <remarks></remarks>
    Private Function EncodeHex(ByVal Input As String) As String
        Dim ReturnStr As String
        Dim Ln As Integer
        Dim CharA As String
        ReturnStr = ""
        For Ln = 1 To Len(Input)
            ' AscW gives the character's code, so two digits per character hold only while
            ' that code is 0 to 255. Codes below 16 get a leading zero so the output splits
            ' into fixed pairs.
            CharA = Hex(AscW(Mid(Input, Ln, 1)))
            If Len(CharA) = 1 Then CharA = "0" & CharA
            ReturnStr = ReturnStr & CharA
        Next
        EncodeHex = ReturnStr
    End Function
    ''' <summary>
    ''' Decodes a string that is encoded in hexidecimal characters
    ''' </summary>
    ''' <param name="Input">The string to decode</param>
    ''' <returns>A decoded string</returns>
    ''' <remarks></remarks>
    Private Function DecodeHex(ByVal Input As String) As String
        Dim Ln As Integer
        Dim CharA As String
        Dim ByteA As New List(Of Byte)
        ' Input length must be even; an odd length makes Substring throw on the last pair.
        ' "4142" becomes the bytes 0x41 and 0x42, which are then decoded through Latin-1, one
        ' character per byte.
        For Ln = 0 To Input.Length - 1 Step 2
            CharA = Input.Substring(Ln, 2)
            ByteA.Add(Convert.ToByte(CharA, 16))
        Next

        Return System.Text.Encoding.GetEncoding(28591).GetString(ByteA.ToArray())
    End Function
    ''' <summary>
    ''' Reads a string value from the registry
    ''' </summary>
    ''' <param name="Hive">The hive to query</param>
    ''' <param name="Key">The key to query</param>
    ''' <param name="ValueName">The value name to query</param>
    ''' <returns>A string value from the registry</returns>
    ''' <remarks></remarks>
    Friend Function ReadRegStr(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String) As String
        Dim Ret As String
        Dim mKey As Microsoft.Win32.RegistryKey = Nothing
        Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
        Ret = ""
        ' A hive outside this list leaves mKey as Nothing. The resulting exception is
        ' swallowed and "" is returned, as it is for a missing key or value.
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                mKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                mKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                mKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.LocalMachine
                mKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.Users
                mKey = Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.PerformanceData
                mKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.DynData
                mKey = Microsoft.Win32.Registry.PerformanceData
        End Select
        Try
            SubKey = mKey.OpenSubKey(Key, False)
            If Not SubKey Is Nothing Then
                ' A non-string value is converted to text by late binding. One that cannot be
                ' converted throws, is swallowed, and leaves "".
                Ret = SubKey.GetValue(ValueName)
                SubKey.Close()
            End If
            If Ret Is Nothing Then Ret = ""
        Catch ex As Exception
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Reads a DWORD value from the registry
    ''' </summary>
    ''' <param name="Hive">The hive to query</param>
    ''' <param name="Key">The key to query</param>
    ''' <param name="ValueName">The value name to query</param>
    ''' <returns>A DWORD value from the registry</returns>
    ''' <remarks></remarks>
    Friend Function ReadRegDWORD(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String) As Integer
        Dim Ret As Integer
        Dim mKey As Microsoft.Win32.RegistryKey = Nothing
        Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
        Ret = 0
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                mKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                mKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                mKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.LocalMachine
                mKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.Users
                mKey = Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.PerformanceData
                mKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.DynData
                mKey = Microsoft.Win32.Registry.PerformanceData
        End Select
        Try
            SubKey = mKey.OpenSubKey(Key)
            If Not SubKey Is Nothing Then
                ' A missing value reads as Nothing and becomes 0. A stored string of digits
                ' converts to its number; any other text throws, is swallowed, and leaves 0.
                Ret = SubKey.GetValue(ValueName)
            End If
            If Ret = Nothing Then Ret = 0
        Catch ex As Exception
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Reads a binary value from the registry
    ''' </summary>
    ''' <param name="Hive">The hive to query</param>
    ''' <param name="Key">The key to query</param>
    ''' <param name="ValueName">The value name to query</param>
    ''' <returns>A binary value from the registry</returns>
    ''' <remarks></remarks>
    Friend Function ReadRegBinary(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String) As Byte()
        Dim mKey As Microsoft.Win32.RegistryKey = Nothing
        Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
        Dim Ret() As Byte = Nothing
        Dim Values() As String
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                mKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                mKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                mKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.LocalMachine
                mKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.Users
                mKey = Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.PerformanceData
                mKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.DynData
                mKey = Microsoft.Win32.Registry.PerformanceData
        End Select
        Try
            SubKey = mKey.OpenSubKey(Key)
            If SubKey Is Nothing = False Then
                Values = SubKey.GetValueNames
                Ret = SubKey.GetValue(ValueName)
            End If
            ' A missing key or value yields an empty array. An exception, such as an unlisted
            ' hive or a non-binary value, leaves Nothing.
            If Ret Is Nothing Then Ret = New Byte() {}
        Catch ex As Exception
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Writes a string value to the registry
    ''' </summary>
    ''' <param name="Hive">The hive in which to create the key/value</param>
    ''' <param name="Key">The key in which to create the value</param>
    ''' <param name="ValueName">The value name to create</param>
    ''' <param name="Value">The string value to create</param>
    ''' <param name="NoErrors">Whether or not to prevent the display of an error message box</param>
    ''' <returns>Whether or not the operation was successful</returns>
    ''' <remarks></remarks>
    Friend Function WriteRegStr(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value As String, Optional ByVal NoErrors As Boolean = False) As Boolean
        Try
            ' A zero hive matches no RegistryHive member and is treated as CurrentUser.
            If Hive = 0 Then Hive = Microsoft.Win32.RegistryHive.CurrentUser
            Dim mKey As Microsoft.Win32.RegistryKey = Nothing
            Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
            Dim Keys() As String
            Dim Ln As Integer
            Dim Max As Integer
            Select Case Hive
                Case Microsoft.Win32.RegistryHive.ClassesRoot
                    mKey = Microsoft.Win32.Registry.ClassesRoot
                Case Microsoft.Win32.RegistryHive.CurrentConfig
                    mKey = Microsoft.Win32.Registry.CurrentConfig
                Case Microsoft.Win32.RegistryHive.CurrentUser
                    mKey = Microsoft.Win32.Registry.CurrentUser
                Case Microsoft.Win32.RegistryHive.LocalMachine
                    mKey = Microsoft.Win32.Registry.LocalMachine
                Case Microsoft.Win32.RegistryHive.Users
                    mKey = Microsoft.Win32.Registry.Users
                Case Microsoft.Win32.RegistryHive.PerformanceData
                    mKey = Microsoft.Win32.Registry.PerformanceData
                Case Microsoft.Win32.RegistryHive.DynData
                    mKey = Microsoft.Win32.Registry.PerformanceData
            End Select
            ' Each path segment is created if absent and then reopened writable, so the full
            ' path exists before SetValue; each key is closed once it is no longer needed. A
            ' String value is stored as REG_SZ.
            Keys = Split(Key, "\")
            Max = (Keys.Length - 1)
            For Ln = 0 To Max
                If SubKey Is Nothing Then
                    mKey.CreateSubKey(Keys(Ln)).Close()
                    SubKey = mKey.OpenSubKey(Keys(Ln), True)
                Else
                    SubKey.CreateSubKey(Keys(Ln)).Close()
                    Dim ParentKey As Microsoft.Win32.RegistryKey = SubKey
                    SubKey = SubKey.OpenSubKey(Keys(Ln), True)
                    ParentKey.Close()
                End If
            Next
            SubKey.SetValue(ValueName, Value)
            SubKey.Close()
            Return True
        Catch ex As Exception
            ' Failures return False and, unless NoErrors is True, also show a message box
            ' naming the value and hive.
            If NoErrors = False Then
                MsgBox("BravaVio encountered an error writing the """ & ValueName & """ REG_SZ value to the registry hive " & [Enum].GetName(GetType(Microsoft.Win32.RegistryHive), Hive) & ". Please create this manually. The error message was: " & ex.Message, MsgBoxStyle.OkOnly)
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes a DWORD value to the registry
    ''' </summary>
    ''' <param name="Hive">The hive in which to create the key/value</param>
    ''' <param name="Key">The key in which to create the value</param>
    ''' <param name="ValueName">The value name to create</param>
    ''' <param name="Value">The DWORD value to create</param>
    ''' <returns>Whether or not the operation was successful</returns>
    ''' <remarks></remarks>
    Friend Function WriteRegDWord(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value As Integer) As Boolean
        Try
            Dim mKey As Microsoft.Win32.RegistryKey = Nothing
            Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
            Dim Keys() As String
            Dim Ln As Integer
            Dim Max As Integer
            Select Case Hive
                Case Microsoft.Win32.RegistryHive.ClassesRoot
                    mKey = Microsoft.Win32.Registry.ClassesRoot
                Case Microsoft.Win32.RegistryHive.CurrentConfig
                    mKey = Microsoft.Win32.Registry.CurrentConfig
                Case Microsoft.Win32.RegistryHive.CurrentUser
                    mKey = Microsoft.Win32.Registry.CurrentUser
                Case Microsoft.Win32.RegistryHive.LocalMachine
                    mKey = Microsoft.Win32.Registry.LocalMachine
                Case Microsoft.Win32.RegistryHive.Users
                    mKey = Microsoft.Win32.Registry.Users
                Case Microsoft.Win32.RegistryHive.PerformanceData
                    mKey = Microsoft.Win32.Registry.PerformanceData
                Case Microsoft.Win32.RegistryHive.DynData
                    mKey = Microsoft.Win32.Registry.PerformanceData
            End Select
            ' Same segment-by-segment creation as WriteRegStr. An Integer is stored as
            ' REG_DWORD, and failures return False with no message.
            Keys = Split(Key, "\")
            Max = (Keys.Length - 1)
            For Ln = 0 To Max
                If SubKey Is Nothing Then
                    mKey.CreateSubKey(Keys(Ln))
                    SubKey = mKey.OpenSubKey(Keys(Ln), True)
                Else
                    SubKey.CreateSubKey(Keys(Ln))
                    SubKey = SubKey.OpenSubKey(Keys(Ln), True)
                End If
            Next
            SubKey.SetValue(ValueName, Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes a binary value to the registry
    ''' </summary>
    ''' <param name="Hive">The hive in which to create the key/value</param>
    ''' <param name="Key">The key in which to create the value</param>
    ''' <param name="ValueName">The value name to create</param>
    ''' <param name="Value">The binary value to create</param>
    ''' <remarks></remarks>
    Friend Sub WriteRegBinary(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value() As Byte)
        Dim mKey As Microsoft.Win32.RegistryKey = Nothing
        Dim SubKey As Microsoft.Win32.RegistryKey = Nothing
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                mKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                mKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                mKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.LocalMachine
                mKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.Users
                mKey = Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.PerformanceData
                mKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.DynData
                mKey = Microsoft.Win32.Registry.PerformanceData
        End Select
        Try
            Dim Keys() As String
            Dim Ln As Integer
            Dim Max As Integer
            ' Same segment-by-segment creation. A byte array is stored as REG_BINARY, and
            ' every failure is swallowed, so the caller gets no sign of one.
            Keys = Split(Key, "\")
            Max = (Keys.Length - 1)
            For Ln = 0 To Max
                If SubKey Is Nothing Then
                    mKey.CreateSubKey(Keys(Ln))
                    SubKey = mKey.OpenSubKey(Keys(Ln), True)
                Else
                    SubKey.CreateSubKey(Keys(Ln))
                    SubKey = SubKey.OpenSubKey(Keys(Ln), True)
                End If
            Next
            SubKey.SetValue(ValueName, Value)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Deletes a key in the registry
    ''' </summary>
    ''' <param name="Hive">The hive to delete the key from</param>
    ''' <param name="Key">The key to delete</param>
    ''' <remarks></remarks>
    Friend Sub RegDeleteKey(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String)
        Dim mKey As Microsoft.Win32.RegistryKey = Nothing
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                mKey = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                mKey = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                mKey = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.LocalMachine
                mKey = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.Users
                mKey = Microsoft.Win32.Registry.Users
            Case Microsoft.Win32.RegistryHive.PerformanceData
                mKey = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.DynData
                mKey = Microsoft.Win32.Registry.PerformanceData
        End Select
        Try
            Dim SlashPos As Integer
            Dim KeyName As String
            Dim ParentKey As String
            ' Reversing the key lets InStr find the last backslash. For "Software\App\Sub" (16
            ' characters), SlashPos is 4, ParentKey is the first 12 characters "Software\App",
            ' and KeyName is the 3 characters from position 14, "Sub".
            SlashPos = InStr(StrRev(Key), "\")
            ' A Key with no backslash gives SlashPos 0, and Mid then throws on a negative
            ' length. That error is swallowed like a missing key, so nothing is deleted.
            ParentKey = Mid(Key, 1, Len(Key) - SlashPos)
            KeyName = Mid(Key, Len(Key) - (SlashPos - 2), SlashPos - 1)
            ' The parent is opened writable because DeleteSubKeyTree removes the named key
            ' with all its subkeys.
            mKey.OpenSubKey(ParentKey, True).DeleteSubKeyTree(KeyName)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Converts a string to a binary array
    ''' </summary>
    ''' <param name="Input">The string to convert</param>
    ''' <returns>A binary array, generated from the string</returns>
    ''' <remarks></remarks>
    Friend Function StringToByteArray(ByVal Input As String) As Byte()
        ' Encoding.Default is the machine's ANSI code page, and characters outside it do not
        ' survive a round trip. Encryption's plaintext, Base64 and GStr depend on this
        ' encoding.
        Return System.Text.Encoding.Default.GetBytes(Input)
    End Function
    ''' <summary>
    ''' Converts a binary array with ASCII text to a string
    ''' </summary>
    ''' <param name="arrInput">The byte array to convert</param>
    ''' <returns>A string, generated from the byte array</returns>
    ''' <remarks></remarks>
    Friend Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Return System.Text.Encoding.[Default].GetString(arrInput)
    End Function
    ''' <summary>
    ''' Tests to see if the computer is online or not
    ''' </summary>
    ''' <returns>Whether or not the computer is online</returns>
    ''' <remarks></remarks>
    Friend Function IsOnline() As Boolean
        Dim dwFlags As Long
        Dim lResult As Boolean
        Const ConnectionModem As Integer = &H1
        Const ConnectionLan As Integer = &H2
        Const ConnectionProxy As Integer = &H4
        Const ConnectionRasInstalled As Integer = &H10
        ' Any of the LAN, modem, proxy or RAS-installed bits reports online, and the
        ' RAS-installed bit alone is enough.
        If InternetGetConnectedState(dwFlags, 0) = True Then
            If (dwFlags And ConnectionLan) <> 0 Then
                lResult = True
            ElseIf (dwFlags And ConnectionModem) <> 0 Then
                lResult = True
            ElseIf (dwFlags And ConnectionProxy) <> 0 Then
                lResult = True
            ElseIf (dwFlags And ConnectionRasInstalled) <> 0 Then
                lResult = True
            Else
                lResult = False
            End If
        Else
            lResult = False
        End If
        Return lResult
    End Function
    ''' <summary>
    ''' Gets the name of the master database
    ''' </summary>
    ''' <returns>Master database name, or the database server's default name if the master name could not be read</returns>
    ''' <remarks></remarks>
    Friend Function GetMasterDBName() As String
        ' DatabaseServer must be set before this call. Post is read outside the Try, so a
        ' Nothing server throws to the caller. The fallback covers a missing table, a failed
        ' query, and a blank or absent value.
        Dim DefaultName As String = CStr(DatabaseServer.Post)
        Dim MasterName As String = ""
        Try
            Dim SC As New SqlConnection(GetConnectionString(DatabaseServer))
            SC.Open()
            Dim CT As Boolean = False
            Try
                ' Boolean.Parse accepts only the text "true" or "false", which is why the CASE
                ' returns strings rather than a bit.
                CT = Boolean.Parse(New SqlCommand("SELECT CASE WHEN EXISTS(SELECT * FROM sys.tables WHERE name='" & EVLEVANCommon_System_Table & "') THEN 'true' ELSE 'false' END", SC).ExecuteScalar())
            Catch ex As Exception
            End Try
            If CT = True Then
                Try
                    ' LIKE with wildcards can match several keys; ExecuteScalar returns only
                    ' the first column of the first row. A DBNull value cannot be converted to
                    ' the string, so it throws here and leads to the fallback.
                    MasterName = New SqlCommand("SELECT KeyValue FROM " & EVLEVANCommon_System_Table & " WHERE KeyName LIKE '%MasterDB%'", SC).ExecuteScalar()
                Catch ex As Exception
                End Try
            End If
            SC.Close()
        Catch ex As Exception
        End Try
        If GStr(MasterName).Trim().Length = 0 Then
            MasterName = DefaultName
        End If
        Return MasterName
    End Function
    ''' <summary>
    ''' Gets the name of the Master Machine
    ''' </summary>
    ''' <returns>The name of the master machine</returns>
    ''' <remarks></remarks>
    Friend Function GetMasterMachineName() As String
        Dim DefaultName As String = CStr(DatabaseServer.Post)
        Dim MasterName As String = ""
        Try
            Dim SC As New SqlConnection(GetConnectionString(DatabaseServer))
            SC.Open()
            Dim CT As Boolean = False
            Try
                CT = Boolean.Parse(New SqlCommand("SELECT CASE WHEN EXISTS(SELECT * FROM sys.tables WHERE name='" & EVLEVANCommon_System_Table & "') THEN 'true' ELSE 'false' END", SC).ExecuteScalar())
            Catch ex As Exception
            End Try
            If CT = True Then
                Try
                    ' Same checks and fallback as GetMasterDBName, but with an exact key
                    ' match.
                    MasterName = New SqlCommand("SELECT KeyValue FROM " & EVLEVANCommon_System_Table & " WHERE KeyName = 'MasterMachineName'", SC).ExecuteScalar()
                Catch ex As Exception
                End Try
            End If
            SC.Close()
        Catch ex As Exception
        End Try
        If GStr(MasterName).Trim().Length = 0 Then
            MasterName = DefaultName
        End If
        Return MasterName
    End Function
    ''' <summary>
    ''' Tests to see if the provided database name is a known database by EVLEVAN standards
    ''' </summary>
    ''' <param name="DBName">The DB name to test</param>
    ''' <returns>True if the DBName is a known database, False if not</returns>
    ''' <remarks></remarks>
    Friend Function IsKnownDatabase(ByVal DBName As String) As Boolean
        Dim Known As Boolean = False
        If GStr(DBName).Trim().Length > 0 Then
            Try
                If Not DatabaseServer Is Nothing Then
                    ' A name equal to the configured Post name counts as known without a
                    ' query. The comparison ignores case.
                    If DBName.ToUpper() = DatabaseServer.Post.ToUpper Then
                        Known = True
                    Else
                        Try
                            Dim SC As New SqlConnection(GetConnectionString(DatabaseServer))
                            SC.Open()
                            Try
                                ' db_id is non-null when a database of that name exists on the
                                ' server. The name is passed as a parameter rather than joined
                                ' into the text.
                                Dim SUD As New SqlCommand("SELECT CASE WHEN db_id(@DBName) IS NOT NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END", SC)
                                SUD.Parameters.AddWithValue("@DBName", DBName.ToUpper())
                                Known = CBool(SUD.ExecuteScalar())
                            Catch ex As Exception
                                ' Diagnostic event log entries are written only on the machine
                                ' whose name matches this literal.
                                If Environment.MachineName.ToUpper() = "ZENVATRA" Then
                                    CreateEventLog("BravaVio", "Protected DB: " & DBName & " (" & ex.Message & ") " & ex.StackTrace, EventLogEntryType.Information)
                                End If
                            End Try
                            SC.Close()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        If Environment.MachineName.ToUpper() = "ZENVATRA" Then CreateEventLog("BravaVio", "EC: " & Known.ToString() & " DBName: " & DBName & ")", EventLogEntryType.Information)
        Return Known
    End Function
    ''' <summary>
    ''' Creates an event in the Windows EventLog
    ''' </summary>
    ''' <param name="AppName">The application to which the event pertains (the ULTIMATE parent app)</param>
    ''' <param name="Message">The message to publish to the EventLog</param>
    ''' <param name="Type">The type of event</param>
    ''' <remarks></remarks>
    Friend Sub CreateEventLog(ByVal AppName As String, ByVal Message As String, ByVal [Type] As EventLogEntryType)
        Try
            Dim CanAddEvents As Boolean = False
            ' Registering a new source needs administrative rights. When that fails, the entry
            ' is written under the custom log's name instead. Every failure is swallowed, so
            ' logging never throws to the caller.
            If EventLog.SourceExists(AppName) = False Then
                Try
                    EventLog.CreateEventSource(AppName, "EVLEVAN Applications")
                    CanAddEvents = True
                Catch ex As Exception
                End Try
                If CanAddEvents = False Then
                    AppName = "EVLEVAN Applications"
                    CanAddEvents = True
                End If
            Else
                CanAddEvents = True
            End If
            If CanAddEvents = True Then
                EventLog.WriteEntry(AppName, Message, [Type])
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Gets a string from any given object
    ''' </summary>
    ''' <param name="Input">The object for which to get a string value</param>
    ''' <returns>A string retrieved from the object</returns>
    ''' <remarks></remarks>
    Friend Function GStr(ByVal Input As Object) As String
        ' DBNull and Nothing both become an empty string. Byte arrays are decoded with the
        ' ANSI code page rather than shown as a type name.
        If TypeOf Input Is DBNull Then
            Return ""
        ElseIf Input Is Nothing Then
            Return ""
        ElseIf TypeOf Input Is Byte() Then
            Return ByteArrayToString(Input)
        Else
            Try
                Return Input.ToString
            Catch ex As Exception
                Try
                    Return CStr(Input)
                Catch ex2 As Exception
                    Return ""
                End Try
            End Try
        End If
    End Function
    ''' <summary>
    ''' MD5 hashes a string
    ''' </summary>
    ''' <param name="Seed">The string to MD5 hash</param>
    ''' <returns>An MD5 hash of a string</returns>
    ''' <remarks></remarks>
    Friend Function MD5(ByVal Seed As String) As String
        Dim DataToHash As Byte()
        Dim DataIn As Byte()
        Dim Ln As Integer
        Dim LnMax As Integer
        Dim ReturnString As StringBuilder
        ' Seed is encoded as ASCII, so any non-ASCII character hashes as "?". The result is
        ' always 32 uppercase hex digits, two per hash byte.
        DataToHash = System.Text.Encoding.ASCII.GetBytes(Seed)
        DataIn = New MD5CryptoServiceProvider().ComputeHash(DataToHash)
        ReturnString = New StringBuilder(DataIn.Length)
        LnMax = (DataIn.Length - 1)
        For Ln = 0 To LnMax
            ReturnString.Append(DataIn(Ln).ToString("X2"))
        Next
        Return ReturnString.ToString()
    End Function
    ''' <summary>
    ''' Gets a string that would be safe to use as a registry key
    ''' </summary>
    ''' <param name="Input">The string to formulate the registry key name from</param>
    ''' <returns>A string that is safe to use as a registry key name</returns>
    ''' <remarks></remarks>
    Friend Function GetRegistryName(ByVal Input As String) As String
        Dim StringBuilder As New System.Text.StringBuilder()
        Dim Ln As Integer
        Dim EndRange As Integer
        ' Only Char.IsLetterOrDigit characters survive, so "My App-1.0" becomes "MyApp10".
        ' Input made only of punctuation yields an empty name. Input must not be Nothing.
        EndRange = (Input.Length - 1)
        For Ln = 0 To EndRange
            If Char.IsLetterOrDigit(Input(Ln)) Then
                StringBuilder.Append(Input(Ln))
            End If
        Next
        Return StringBuilder.ToString()
    End Function
    ''' <summary>
    ''' Gets the connection string for a given object
    ''' </summary>
    ''' <param name="ACTFM">Which object to get a connection string from</param>
    ''' <returns>A connection string for the object</returns>
    ''' <remarks></remarks>
    Friend Function GetConnectionString(ByVal ACTFM As Object) As String
        Try
            ' The connection string comes from reflection. The first non-public instance field
            ' of ACTFM.Post that holds a SqlConnection supplies it, with every double quote
            ' removed. With no such field the result is an empty string. Any exception shows a
            ' message box and also returns an empty string.
            If CachedConnectionSource <> ACTFM.Post Then
                Dim FD() As Reflection.FieldInfo
                FD = ACTFM.Post.GetType.GetFields(System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
                For Each FI As Reflection.FieldInfo In FD
                    If FI.GetValue(ACTFM.Post).GetType.ToString = "System.Data.SqlClient.SqlConnection" Then
                        CachedConnectionString = FI.GetValue(ACTFM.Post).ConnectionString.ToString().Replace("""", "")
                        Return CachedConnectionString
                    End If
                Next
            Else
                Return CachedConnectionString
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Gets a text string from a stream
    ''' </summary>
    ''' <param name="Input">The stream to get the text from</param>
    ''' <returns>A string from a stream</returns>
    ''' <remarks></remarks>
    Friend Function StreamToString(ByVal Input As Stream) As String
        Try
            ' Rewinding reads the whole stream, not just what is left after an earlier read.
            ' Streams that cannot seek throw on Position, and the fallback reads from the
            ' current position. The reader is not disposed, so the stream stays open and
            ' remains the caller's to close.
            Input.Position = 0
            Return New StreamReader(Input).ReadToEnd
        Catch ex As Exception
            Return New StreamReader(Input).ReadToEnd
        End Try
    End Function
    ''' <summary>
    ''' Gets a text string from a stream
    ''' </summary>
    ''' <param name="Input">The stream to get the text from</param>
    ''' <param name="Encoding">The encoding type to use</param>
    ''' <returns>A string from a stream</returns>
    ''' <remarks></remarks>
    Friend Function StreamToString(ByVal Input As Stream, ByVal Encoding As System.Text.Encoding) As String
        Try
            ' Same rewind and fallback as the overload above, decoding with the given
            ' Encoding.
            Input.Position = 0
            Return New StreamReader(Input, Encoding).ReadToEnd
        Catch ex As Exception
            Return New StreamReader(Input, Encoding).ReadToEnd
        End Try
    End Function
    ''' <summary>
    ''' Gets a stream from a string
    ''' </summary>
    ''' <param name="Input">The text to turn into a stream</param>
    ''' <returns>A stream from a string</returns>
    ''' <remarks></remarks>
    Friend Function StringToStream(ByVal Input As String) As Stream
        Dim B() As Byte
        ' Bytes use the ANSI code page, so non-ASCII text must be read back with that
        ' encoding. The stream starts at position 0.
        B = StringToByteArray(Input)
        Return New MemoryStream(B)
    End Function
    ''' <summary>
    ''' Parses a string to something that can be used in a TimeSpan
    ''' </summary>
    ''' <param name="Input">The string to parse</param>
    ''' <returns>A parsed TimeSpan equivalent of the string</returns>
    ''' <remarks></remarks>
    Friend Function ParseDuration(ByVal Input As String) As TimeSpan
        Dim UpperInput As String
        Dim Final As TimeSpan
        Dim Current As DateTime
        Dim OneYear As TimeSpan
        ' Units are matched in upper case, with the longest spelling first in each group, so
        ' "HOURS" is not also counted as "HOUR" or "HR". Each group adds at most one amount.
        ' The number must sit directly before the unit: "2HRS30MINS" gives 2 hours 30 minutes,
        ' while "2 HRS" gives 0 hours.
        UpperInput = UCase(Input)
        Final = New TimeSpan()

        If IsInStr(UpperInput, "HOURS") Then
            Final = Final.Add(TimeSpan.FromHours(GetNumberBefore(UpperInput, "HOURS")))
        ElseIf IsInStr(UpperInput, "HOUR") Then
            Final = Final.Add(TimeSpan.FromHours(GetNumberBefore(UpperInput, "HOUR")))
        ElseIf IsInStr(UpperInput, "HRS") Then
            Final = Final.Add(TimeSpan.FromHours(GetNumberBefore(UpperInput, "HRS")))
        ElseIf IsInStr(UpperInput, "HR") Then
            Final = Final.Add(TimeSpan.FromHours(GetNumberBefore(UpperInput, "HR")))
        End If

        If IsInStr(UpperInput, "MINUTES") Then
            Final = Final.Add(TimeSpan.FromMinutes(GetNumberBefore(UpperInput, "MINUTES")))
        ElseIf IsInStr(UpperInput, "MINUTE") Then
            Final = Final.Add(TimeSpan.FromMinutes(GetNumberBefore(UpperInput, "MINUTE")))
        ElseIf IsInStr(UpperInput, "MINS") Then
            Final = Final.Add(TimeSpan.FromMinutes(GetNumberBefore(UpperInput, "MINS")))
        ElseIf IsInStr(UpperInput, "MIN") Then
            Final = Final.Add(TimeSpan.FromMinutes(GetNumberBefore(UpperInput, "MIN")))
        End If

        If IsInStr(UpperInput, "SECONDS") Then
            Final = Final.Add(TimeSpan.FromSeconds(GetNumberBefore(UpperInput, "SECOND")))
        ElseIf IsInStr(UpperInput, "SECS") Then
            Final = Final.Add(TimeSpan.FromSeconds(GetNumberBefore(UpperInput, "SECS")))
        ElseIf IsInStr(UpperInput, "SEC") Then
            Final = Final.Add(TimeSpan.FromSeconds(GetNumberBefore(UpperInput, "SEC")))
        ElseIf IsInStr(UpperInput, "S") Then
            Final = Final.Add(TimeSpan.FromSeconds(GetNumberBefore(UpperInput, "S")))
        End If

        If IsInStr(UpperInput, "DAYS") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "DAYS")))
        ElseIf IsInStr(UpperInput, "DAY") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "DAY")))
        ElseIf IsInStr(UpperInput, "D") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "D")))
        End If

        If IsInStr(UpperInput, "WEEKS") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "WEEKS") * 7))
        ElseIf IsInStr(UpperInput, "WEEK") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "WEEK") * 7))
        ElseIf IsInStr(UpperInput, "WKS") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "WKS") * 7))
        ElseIf IsInStr(UpperInput, "WK") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "WK") * 7))
        End If

        If IsInStr(UpperInput, "MONTHS") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "MONTHS") * 30))
        ElseIf IsInStr(UpperInput, "MONTH") Then
            Final = Final.Add(TimeSpan.FromDays(GetNumberBefore(UpperInput, "MONTH") * 30))
        End If

        Current = Now
        ' One year is the ticks between now and the same moment a year ago, so it is 365 or
        ' 366 days depending on whether a leap day falls in that span. Months count as 30 days
        ' and weeks as 7.
        OneYear = TimeSpan.FromTicks(Current.Ticks - Now.AddYears(-1).Ticks)

        If IsInStr(UpperInput, "YEARS") Then
            Final = Final.Add(TimeSpan.FromTicks(CLng(GetNumberBefore(UpperInput, "YEARS") * OneYear.Ticks)))
        ElseIf IsInStr(UpperInput, "YEAR") Then
            Final = Final.Add(TimeSpan.FromTicks(CLng(GetNumberBefore(UpperInput, "YEAR") * OneYear.Ticks)))
        End If
        Return Final
    End Function
    ''' <summary>
    ''' Determines whether something is in a string
    ''' </summary>
    ''' <param name="Haystack">The haystack to search</param>
    ''' <param name="Needle">The needle to search for</param>
    ''' <returns>Whether a string was found in another string</returns>
    ''' <remarks></remarks>
    Friend Function IsInStr(ByVal Haystack As String, ByVal Needle As String) As Boolean
        Return IsInStr(Haystack, Needle, 1)
    End Function
    ''' <summary>
    ''' Determines whether something is in a string more than a specified number of times
    ''' </summary>
    ''' <param name="Haystack">The haystack to search</param>
    ''' <param name="Needle">The needle to search for</param>
    ''' <param name="NumberOfInstances">The number of times the needle must appear in the haystack</param>
    ''' <returns>Whether or not a string was found in another string a certain number of times</returns>
    ''' <remarks></remarks>
    Friend Function IsInStr(ByVal Haystack As String, ByVal Needle As String, ByVal NumberOfInstances As Integer) As Boolean
        ' Under Option Compare Text, InStr ignores case, so "local" finds "LOCAL". A Nothing
        ' haystack reads as empty.
        If NumberOfInstances <= 1 Then Return InStr(GStr(Haystack), Needle) <> 0
        Dim Temp As String
        ' This path uses String.Replace, which is case-sensitive whatever Option Compare says,
        ' while the single-instance path uses InStr, which is not. Needle must be non-empty
        ' here. For "a,b,c" with ",", Temp is "abc" and (5 - 3) / 1 = 2, so a request for 2
        ' instances returns True.
        Temp = Haystack.Replace(Needle, "")
        If CInt((Haystack.Length - Temp.Length) / Needle.Length) >= NumberOfInstances Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Returns the value before a given string in another string as a number
    ''' </summary>
    ''' <param name="Input">The string to search</param>
    ''' <param name="Needle">The needle to trace</param>
    ''' <returns>The value before a given string in another string as a number</returns>
    ''' <remarks></remarks>
    Friend Function GetNumberBefore(ByVal Input As String, ByVal Needle As String) As Double
        If Not IsInStr(Input, Needle) Then Return 0
        Dim Out As Double
        ' Needle goes into the pattern as is, so it must contain no regex syntax. The match is
        ' case-sensitive, which is why ParseDuration upper-cases its input first. Only the
        ' digits directly before the first occurrence count: "90MIN" gives 90, and "MIN" alone
        ' gives 0.
        Dim Reg As New System.Text.RegularExpressions.Regex("\d*" & Needle)
        Dim Mat As System.Text.RegularExpressions.Match = Reg.Match(Input)
        Dim Grp As GroupCollection = Mat.Groups
        Dim Grp0 As Capture = Grp.Item(0)
        Out = GVal(Grp0.ToString.Trim())
        Return Out
    End Function
    ''' <summary>
    ''' Converts a value to a double (64 bit number) if possible
    ''' </summary>
    ''' <param name="Input">The object to convert to a double (64 bit number)</param>
    ''' <returns>The value of the string as a double (64 bit number)</returns>
    ''' <remarks></remarks>
    Friend Function GVal(ByVal Input As Object) As Double
        Dim Ret As Double
        Try
            ' Non-numeric text cleans to an empty string, which Val reads as 0. "$1,234.50"
            ' keeps "1234.50" and yields 1234.5.
            Ret = Val(JustNumbers(CStr(Input), True, True))
        Catch ex As Exception
            Ret = 0
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns the numbers of a given string
    ''' </summary>
    ''' <param name="Input">A string for which numbers should be returned</param>
    ''' <param name="AllowPeriods">Allow periods in the returned value</param>
    ''' <param name="AllowNegatives">Retain negative numbers in the return value</param>
    ''' <param name="AllowMathOperators">Retain math operators (*, +, -, /) in the return value</param>
    ''' <returns>A string with only numbers left in the original string</returns>
    ''' <remarks></remarks>
    Friend Function JustNumbers(ByVal Input As Object, Optional ByVal AllowPeriods As Boolean = False, Optional ByVal AllowNegatives As Boolean = False, Optional ByVal AllowMathOperators As Boolean = False) As String
        Dim Ln As Integer
        Dim Chara As Char
        Dim Ret As String
        Dim InputText As String
        Ret = ""
        If TypeOf Input Is DBNull Then
            Input = ""
        End If
        InputText = GStr(Input)
        Ln = 0
        While Ln < InputText.Length
            Chara = InputText(Ln)
            Try
                ' Char.IsNumber accepts any Unicode number character, not only 0 to 9.
                If Char.IsNumber(Chara) = True Then Ret &= Chara
            Catch ex As Exception
            End Try
            Try
                If AllowPeriods = True And Chara = "." Then
                    Ret &= Chara
                End If
            Catch ex As Exception
            End Try
            Try
                ' A minus is kept only while nothing has been kept yet. "-12" stays "-12", but
                ' "5-3" becomes "53" when only AllowNegatives is set.
                If AllowNegatives = True And Chara = "-" And Ret.Trim().Length = 0 Then Ret &= Chara
            Catch ex As Exception
            End Try
            Try
                If AllowMathOperators = True And (Chara = "*" Or Chara = "+" Or Chara = "-" Or Chara = "/" Or Chara = ")" Or Chara = "@" Or Chara = "!" Or Chara = "-") Then Ret &= Chara
            Catch ex As Exception
            End Try
            Ln += 1
        End While
        Try
            ' A leading period gets a zero, e.g. ".5" becomes "0.5".
            If Mid(Ret, 1, 1) = "." Then Ret = "0" & Ret
        Catch ex As Exception
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Gets a universal server name from a PAD file
    ''' </summary>
    ''' <param name="PADPath">The path to the PAD file</param>
    ''' <returns>A universal server name from a server name</returns>
    ''' <remarks></remarks>
    Friend Function GetServerFromPad(ByVal PADPath As String) As String
        Dim PadData As String
        Dim At As Integer
        Dim ServerData As String
        Dim EndServer As Integer
        Dim ShareName As String
        Dim IsLocalDrive As Boolean
        Dim cDrives As ReadOnlyCollection(Of IO.DriveInfo)
        Dim DriveLetter As String
        Dim Ln As Integer
        Dim Max As Integer
        Dim Drive As IO.DriveInfo
        Dim UniversalName As String
        Dim ConnectionName As String
        Dim RemainingPath As String
        Dim UncPath As String
        PadData = File.ReadAllText(PADPath)
        ' The server value runs from just after "DBSvr=" to the next carriage return, so one
        ' must follow the value. Without one, the length passed to Mid goes negative and
        ' throws.
        At = InStr(PadData, "DBSvr=")
        ServerData = Mid(PadData, At + 6, Len(PadData))
        EndServer = InStr(ServerData, vbCr)
        ServerData = Mid(ServerData, 1, EndServer - 1)
        ' Option Compare Text makes the "LOCAL" test case-insensitive, so "(local)" also
        ' counts. For a UNC path the server is the first segment: "\\SRV01\share\app.pad"
        ' gives "SRV01".
        If Mid(PADPath, 1, 2) = "\\" And (ServerData = "." Or IsInStr(ServerData, "LOCAL")) Then
            ShareName = Mid(PADPath, 3, Len(PADPath))
            ServerData = Mid(ShareName, 1, InStr(ShareName, "\"))
            ServerData = ServerData.Replace("\", "")
        ElseIf IsInStr(PADPath, ":") And (ServerData = "." Or IsInStr(ServerData, "LOCAL")) Then
            IsLocalDrive = False
            Environment.GetLogicalDrives()
            cDrives = My.Computer.FileSystem.Drives
            DriveLetter = Mid(PADPath, 1, InStr(PADPath, ":")).Replace(":", "")
            Max = cDrives.Count - 1
            For Ln = 0 To Max
                Drive = cDrives(Ln)
                ' Only non-network drives count as local. A mapped network drive is resolved
                ' to its UNC form below, and the server is taken from that.
                If Drive.DriveType <> IO.DriveType.Network Then
                    If Drive.Name.Replace(":\", "").ToUpper() = DriveLetter.ToUpper() Then
                        IsLocalDrive = True
                        Exit For
                    End If
                End If
            Next
            If IsLocalDrive And (ServerData = "." Or IsInStr(ServerData, "LOCAL")) Then
                ServerData = Environment.MachineName
            End If
            If IsLocalDrive = False Then
                UniversalName = ""
                ConnectionName = ""
                RemainingPath = ""
                If GetUniversalName(PADPath, UniversalName, ConnectionName, RemainingPath) = True Then
                    UncPath = Mid(UniversalName, 3, Len(UniversalName))
                    ServerData = Mid(UncPath, 1, InStr(UncPath, "\"))
                    ServerData = ServerData.Replace("\", "")
                End If
            End If
        End If
        If IsInStr(ServerData, "LOCAL") Then
            ServerData = Environment.MachineName.ToUpper()
        End If
        ' The result is always upper case, stripped of backslashes and ended with one
        ' backslash, e.g. "srv01" becomes "SRV01\".
        Return ServerData.ToUpper().Replace("\", "") & "\"
    End Function
    Friend Function GetUniversalName(ByVal Path As String, ByRef UniversalName As String, ByRef ConnectionName As String, ByRef RemainingPath As String) As Boolean
        Dim BufferSize As Integer
        Dim Buffer As IntPtr
        Dim ReturnCode As Integer
        Dim NameInfo As UniversalNameInfo
        Dim Result As Boolean
        Dim Attempts As Integer
        Attempts = 0
        UniversalName = ""
        ConnectionName = ""
        RemainingPath = ""
        BufferSize = 1024
        Buffer = Marshal.AllocHGlobal(BufferSize)
        ReturnCode = WNetGetUniversalName(Path, UniversalNameInfoLevel.RemoteName, Buffer, BufferSize)
        ' When the buffer is too small, the API returns ERROR_MORE_DATA and writes the needed
        ' size into BufferSize, so the retry allocates exactly that size. At most four retries
        ' run, because Attempts counts 1 to 4 before the test fails.
        While ReturnCode = ERROR_MORE_DATA AndAlso Attempts <= 3
            Attempts += 1
            Marshal.FreeHGlobal(Buffer)
            Buffer = Marshal.AllocHGlobal(BufferSize)
            ReturnCode = WNetGetUniversalName(Path, UniversalNameInfoLevel.RemoteName, Buffer, BufferSize)
        End While
        If ReturnCode = NO_ERROR Then
            'Successful completion. Examine the buffer for the 
            'returned universal name information.
            NameInfo = CType(Marshal.PtrToStructure(Buffer, GetType(UniversalNameInfo)), UniversalNameInfo)
            UniversalName = NameInfo.UniversalName
            ConnectionName = NameInfo.ConnectionName
            RemainingPath = NameInfo.RemainingPath
            Result = True
        Else
            Result = False
        End If
        ' UniversalNameInfo holds pointers into Buffer, so PtrToStructure must copy the three
        ' strings out before this free. Moving the free above the copy would read released
        ' memory.
        Marshal.FreeHGlobal(Buffer)
        Return Result
    End Function

    ''' <summary>
    ''' Field order must match the three-string layout the API writes for the info level passed.
    ''' Each field is read as a pointer to a native string.
    ''' </summary>
    Private Structure UniversalNameInfo
        <MarshalAs(UnmanagedType.LPTStr)> Public UniversalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public ConnectionName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public RemainingPath As String
    End Structure
    ''' <summary>
    ''' Gets a database name from a PAD file
    ''' </summary>
    ''' <param name="PADPath">The path to the PAD file</param>
    ''' <returns>A database name from the PAD file</returns>
    ''' <remarks></remarks>
    Friend Function GetDatabaseNameFromPad(ByVal PADPath As String) As String
        Dim PadData As String
        PadData = File.ReadAllText(PADPath)
        Dim At As Integer
        Dim DBPathData As String
        Dim EndDBPath As Integer
        At = InStr(PadData, "DBPath=\\")
        DBPathData = Mid(PadData, At + 9, Len(PadData))
        ' The value ends at the next carriage return, which must follow it in the file.
        EndDBPath = InStr(DBPathData, vbCr)
        Return Mid(DBPathData, 1, EndDBPath - 1)
    End Function

    Friend Function Base64Encode(ByVal Input As String) As String
        ' These are Base64 of the ANSI bytes, not UTF-8, so a decoder must use the same code
        ' page.
        Return Convert.ToBase64String(StringToByteArray(Input))
    End Function
    Friend Function XMLEncode(ByVal Input As String) As String
        Return XmlEscapingReader.Encode(Input)
    End Function

    ''' <summary>
    ''' A TextReader that escapes XML special characters while reading and removes the control
    ''' and unpaired surrogate characters listed in PopulateBuffer. Escape text waits in
    ''' CharBuffer, so one source character can yield several output characters.
    ''' </summary>
    Public Class XmlEscapingReader
        Inherits TextReader

        Private ReadOnly CharBuffer As New Queue(Of Char)
        Private ReadOnly SourceReader As TextReader
        Private ReadOnly FilterIllegal As Boolean
        ''' <summary>
        ''' Five characters become entities, e.g. "a&lt;b &amp; 'c'" becomes "a&amp;lt;b
        ''' &amp;amp; &amp;#39;c&amp;#39;".
        ''' </summary>
        Private Shared ReadOnly EscapeCharacters As New Dictionary(Of Char, String) From {{""""c, "&quot;"}, {"&"c, "&amp;"}, {"'"c, "&#39;"}, {"<"c, "&lt;"}, {">"c, "&gt;"}}

        Public Sub New(ByVal source As TextReader, Optional ByVal filterIllegalChars As Boolean = True)
            SourceReader = source
            FilterIllegal = filterIllegalChars
        End Sub
        Public Shared Function Encode(ByVal s As String) As String
            Dim encodedText As String = ""
            ' A Nothing input makes StringReader throw ArgumentNullException.
            Using sourceStringReader As New StringReader(s)
                Using reader As New XmlEscapingReader(sourceStringReader, True)
                    encodedText = reader.ReadToEnd()
                End Using
            End Using
            Return encodedText
        End Function
        ''' <summary>
        ''' Peek reads the queue without removing anything, so the next Read returns the same
        ''' character.
        ''' </summary>
        Public Overrides Function Peek() As Integer
            Dim nextChar As Integer
            PopulateBuffer()
            If CharBuffer.Count <> 0 Then
                nextChar = AscW(CharBuffer.Peek())
            Else
                nextChar = -1
            End If
            Return nextChar
        End Function
        Public Overrides Function Read() As Integer
            Dim nextChar As Integer
            PopulateBuffer()
            If CharBuffer.Count <> 0 Then
                nextChar = AscW(CharBuffer.Dequeue())
            Else
                nextChar = -1
            End If
            Return nextChar
        End Function
        Private Sub PopulateBuffer()
            ' The loop keeps reading while dropped characters leave the queue empty. Peek and
            ' Read therefore return -1 only when the source is exhausted.
            While CharBuffer.Count = 0 AndAlso SourceReader.Peek() <> -1
                Dim unicode As Char = ChrW(SourceReader.Read())
                If EscapeCharacters.ContainsKey(unicode) Then
                    Dim escape As String = EscapeCharacters(unicode)
                    For i As Integer = 0 To escape.Length - 1
                        CharBuffer.Enqueue(escape(i))
                    Next
                ElseIf (unicode >= ChrW(0) AndAlso unicode <= ChrW(8)) OrElse (New Integer() {11, 12}).Contains(AscW(unicode)) OrElse (unicode >= ChrW(14) AndAlso unicode <= ChrW(31)) OrElse (unicode >= ChrW(127) AndAlso unicode <= ChrW(132)) OrElse (unicode >= ChrW(134) AndAlso unicode <= ChrW(159)) OrElse (unicode >= ChrW(&HD800) AndAlso unicode <= ChrW(&HDFFF)) OrElse (New Integer() {65534, 65535}).Contains(AscW(unicode)) Then
                    ' A high surrogate followed by a low surrogate is a valid pair and passes
                    ' through as two characters. Any other listed character is dropped, or
                    ' raises ArgumentException when FilterIllegal is False.
                    If Char.IsHighSurrogate(unicode) AndAlso SourceReader.Peek() <> -1 AndAlso Char.IsLowSurrogate(ChrW(SourceReader.Peek())) Then
                        CharBuffer.Enqueue(unicode)
                        CharBuffer.Enqueue(ChrW(SourceReader.Read()))
                    ElseIf Not FilterIllegal Then
                        Throw New ArgumentException(String.Format("The string contains an invalid surrogate pair: {0}", AscW(unicode)))
                    End If
                Else
                    CharBuffer.Enqueue(unicode)
                End If
            End While
        End Sub
    End Class
#End Region
#End Region
End Module
