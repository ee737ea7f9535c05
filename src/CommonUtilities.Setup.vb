Option Compare Text

Imports System.Security.Cryptography
Imports System.Text

Partial Module CommonUtilities

    ''' <summary>
    ''' The info level that WNetGetUniversalName takes: 1 asks for the universal name, 2 for the
    ''' remote name with its three strings.
    ''' </summary>
    Private Enum UniversalNameInfoLevel
        UniversalName = 1
        RemoteName = 2
    End Enum

    ''' <summary>
    ''' The settings table that holds the KeyName / KeyValue rows read by GetMasterDBName and
    ''' GetMasterMachineName.
    ''' </summary>
    Private Const EVLEVANCommon_System_Table As String = "EVLEVANCommon_System"

    ''' <summary>
    ''' The round-trip format keeps the date, the time and the offset, so DateTimeOffset.Parse
    ''' reads the same instant back.
    ''' </summary>
    Friend Const DateFormat As String = "o"

    ''' <summary>
    ''' Sets up the cipher that Encrypt and Decrypt use before either is first called. The key
    ''' only protects the stored licensing record.
    ''' </summary>
    Sub New()
        Cipher = Aes.Create()
        CipherKey = SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes("FrameworkStore.CommonUtilities"))
        CipherIV = Security.Cryptography.MD5.Create().ComputeHash(Encoding.ASCII.GetBytes("FrameworkStore.CommonUtilities"))
    End Sub

End Module
