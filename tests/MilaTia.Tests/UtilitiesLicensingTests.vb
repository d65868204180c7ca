Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports MilaTia.Utilities

' The products here are this test assembly's own types, so their registry entry is
' SOFTWARE\MilaTia\Products\MilaTia.Tests. No key file or .lic made here can pass: the key file is
' random and the .lic is not its encryption of the machine id.
Public Class UtilitiesLicensingTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor and Dispose both delete this key, with False so that a missing key does not
    ''' throw. Each test therefore starts and ends unregistered.
    ''' </summary>
    Private Const KeyName As String = "SOFTWARE\MilaTia\Products\MilaTia.Tests"

    Public Class RunTimeProduct : End Class
    Public Class DesignTimeProduct : End Class
    Public Class RegisteredProduct : End Class
    Public Class DemoProduct : End Class

    ''' <summary>
    ''' This forces design-time usage mode, so GetLicense handles the request as one from a
    ''' designer.
    ''' </summary>
    Private Class DesignTimeContext
        Inherits LicenseContext
        Public Overrides ReadOnly Property UsageMode As LicenseUsageMode
            Get
                Return LicenseUsageMode.Designtime
            End Get
        End Property
    End Class

    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(KeyName, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(KeyName, False)
    End Sub

    ''' <summary>Registers the product with a random key file and a .lic that does not match it.</summary>
    Private Shared Sub RegisterWithWrongLicence()
        Dim installFolder = NewTempFolder(), dataFolder = NewTempFolder()
        Dim random As New Random()
        ' The 24 key bytes hold a 16-byte key and an 8-byte IV, as split in the RC2 test. The
        ' 40-byte licence is the same length as an encrypted machine id.
        Dim keyData(23) As Byte, licence(39) As Byte
        random.NextBytes(keyData) : random.NextBytes(licence)
        File.WriteAllBytes(Path.Combine(installFolder, "milatia.dll"), keyData)
        File.WriteAllBytes(Path.Combine(dataFolder, "MilaTia.Tests.lic"), licence)
        Using key = Registry.CurrentUser.CreateSubKey(KeyName)
            key.SetValue("InstallFolder", installFolder & "\")
            key.SetValue("DataFolder", dataFolder & "\")
            key.SetValue("RegisterUrl", "http://register.example/")
        End Using
    End Sub

    <Fact>
    Public Sub AnUnregisteredProductGetsARunTimeLicenceButNoDesignTimeLicence()
        Dim provider As New MilaTia.Utilities.LicenseProvider()
        Dim runTime = provider.GetLicense(LicenseManager.CurrentContext, GetType(RunTimeProduct), Nothing, False)
        ' An unregistered product still gets a run-time licence, keyed by the assembly name.
        Assert.Equal("MilaTia.Tests", runTime.LicenseKey)
        Assert.Null(provider.GetLicense(New DesignTimeContext(), GetType(DesignTimeProduct), Nothing, False))
    End Sub

    <Fact>
    Public Sub ARegisteredProductWithoutAMatchingLicenceIsRefusedOrDemo()
        RegisterWithWrongLicence()
        Assert.Null(New MilaTia.Utilities.LicenseProvider().GetLicense(LicenseManager.CurrentContext, GetType(RegisteredProduct), Nothing, False))
        ' Where LicenseProvider refuses, RuntimeLicenseProvider gives a licence that is not full.
        Dim demo = DirectCast(New RuntimeLicenseProvider().GetLicense(LicenseManager.CurrentContext, GetType(DemoProduct), Nothing, False), MilaTia.Utilities.License)
        Assert.False(demo.IsFull)
    End Sub

    <Fact>
    Public Sub TheEncryptedMachineIdIsRC2UnderTheKeyFilesKeyAndIV()
        Dim keyFile = Path.Combine(NewTempFolder(), "key.bin")
        Dim keyData(23) As Byte
        Call New Random().NextBytes(keyData)
        File.WriteAllBytes(keyFile, keyData)

        ' 16 characters in UTF-16 make 32 bytes, and PKCS7 padding on RC2's 8-byte block adds a
        ' full block, giving the 40 checked next.
        Dim encrypted = Licensing.GetEncryptedMachineId(keyFile, "0123456789ABCDEF")

        Assert.Equal(40, encrypted.Length)
        ' The first 16 bytes of the key file are the RC2 key and the last 8 are the IV, one RC2
        ' block.
        Dim decryptor = New RC2CryptoServiceProvider().CreateDecryptor(keyData.Take(16).ToArray(), keyData.Skip(16).ToArray())
        Dim plain = decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length)
        Assert.Equal("0123456789ABCDEF", Text.Encoding.Unicode.GetString(plain))
    End Sub

End Class
