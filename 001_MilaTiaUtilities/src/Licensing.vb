'-------------------------------------------------------
'Contains code for licensing
'-------------------------------------------------------
Imports System.Management
Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Class for referencing a license
''' </summary>
''' <remarks></remarks>
Public Class License
    Inherits System.ComponentModel.License

    Private m_LicenseKey As String
    Private m_Type As System.Type
    Private m_IsFull As Boolean

    Public Sub New(ByVal type As System.Type, ByVal key As String)
        m_LicenseKey = key
        m_Type = type
    End Sub

    Public Sub New(ByVal type As System.Type, ByVal key As String, ByVal isFull As Boolean)
        m_LicenseKey = key
        m_Type = type
        m_IsFull = isFull
    End Sub

    Public Overrides Sub Dispose()
        'nothing to dispose
    End Sub

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return m_LicenseKey
        End Get
    End Property

    Public ReadOnly Property Type() As System.Type
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property IsFull() As Boolean
        Get
            Return m_IsFull
        End Get
    End Property

End Class

''' <summary>
''' License Provider
''' </summary>
''' <remarks></remarks>
Public Class LicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Shared m_LicenseCollector As New Collections.Specialized.HybridDictionary

    Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License

        ' Licenses are cached per type for the life of the process. Only granted licenses are
        ' stored, so a failed check runs again, and may show the dialog again, on the next
        ' call.
        Dim foundLicense As License = DirectCast(m_LicenseCollector.Item(type), License)

        If foundLicense Is Nothing Then

            'get the product key and root folder
            Dim registeredAppKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                ' The registry entry is named by the type's namespace, so every licensed type
                ' in one namespace shares one entry and one .lic file. If the entry cannot be
                ' opened, registeredAppKey stays Nothing.
                registeredAppKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\MilaTia\Products\" & type.Namespace)
            Catch ex As Exception
                'no reg key, so no license
            End Try

            ' A missing registry entry means no license at design time but a granted license
            ' at run time. DataFolder is joined to the file name with no separator, so it must
            ' end with a backslash.
            If context.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then
                'check key file for design time
                If registeredAppKey IsNot Nothing Then
                    'return a runtime license
                    If CheckAppRegistered(registeredAppKey.GetValue("InstallFolder"), registeredAppKey.GetValue("DataFolder") & type.Namespace & ".lic", registeredAppKey.GetValue("RegisterUrl")) Then
                        foundLicense = New License(type, type.Namespace)
                    End If
                End If
            Else
                'runtime
                'read app settings and set up runtime version
                If registeredAppKey Is Nothing Then
                    'return a runtime license
                    foundLicense = New License(type, type.Namespace)
                ElseIf CheckAppRegistered(registeredAppKey.GetValue("InstallFolder"), registeredAppKey.GetValue("DataFolder") & type.Namespace & ".lic", registeredAppKey.GetValue("RegisterUrl")) Then
                    'return a runtime license
                    foundLicense = New License(type, type.Namespace)
                End If
            End If

            ' Add throws on a key that already exists, so Contains keeps a second caller for
            ' the same type from failing.
            If foundLicense IsNot Nothing AndAlso Not (m_LicenseCollector.Contains(type)) Then m_LicenseCollector.Add(type, foundLicense)

        End If

        Return foundLicense

    End Function

End Class

''' <summary>
''' Class to handle licensing
''' </summary>
''' <remarks></remarks>
Public Class Licensing

    ''' <summary>
    ''' Return the encrypted key for the application's unique Machine ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function GetEncryptedMachineId(ByVal keyFileName As String, ByVal machineId As String) As Byte()

        Dim key As Byte() = Nothing
        Dim iv As Byte() = Nothing
        ' The key file supplies the 16-byte key followed by the 8-byte IV.
        GetKeyData(keyFileName, key, iv)

        ' The comparison in CheckRegCode is byte for byte, so the .lic file must have been
        ' produced from the same UTF-16 text.
        Dim inputBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(machineId)

        ' Create a RC2CryptoServiceProvider object
        ' and specify the key and IV.
        Dim rc2CSP As RC2CryptoServiceProvider = New RC2CryptoServiceProvider
        Dim enc As ICryptoTransform = rc2CSP.CreateEncryptor(key, iv)
        Dim msEncrypt As MemoryStream = New MemoryStream()
        Dim csEncrypt As CryptoStream = New CryptoStream(msEncrypt, enc, CryptoStreamMode.Write)
        csEncrypt.Write(inputBytes, 0, inputBytes.Length)
        ' This writes the final padded block; without it the last partial block is lost. For
        ' example, 16 characters give 32 bytes, which pad to 40, because a full extra block is
        ' added when the input is already a multiple of 8.
        csEncrypt.FlushFinalBlock()

        'Return the encrypted machineid key
        Return msEncrypt.ToArray

    End Function

    ''' <summary>
    ''' Show the registration request form
    ''' </summary>
    ''' <param name="regUrl">registration URL</param>
    ''' <remarks></remarks>
    Friend Shared Sub ShowRegistrationRequest(ByVal regUrl As String)

        ' The request code the user submits is the bare volume serial number; CheckRegCode
        ' appends the product name to it before encrypting.
        Dim machineId As String = GetUniqueMachineId()
        Dim reqForm As New RequestRegForm
        reqForm.lblURL.Text = regUrl
        reqForm.txtAuthRequestCode.Text = machineId
        reqForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' check that a registered license exists for this product
    ''' </summary>
    ''' <param name="applicationPath">application path</param>
    ''' <param name="licenseFilePath">application license folder path</param>
    ''' <param name="regUrl">url for registration</param>
    ''' <remarks></remarks>
    Friend Shared Function CheckAppRegistered(ByVal applicationPath As String, ByVal licenseFilePath As String, ByVal regUrl As String) As Boolean

        ' ShowRegistrationRequest is modal, so the caller blocks until the user closes the
        ' dialog.
        If Not System.IO.File.Exists(licenseFilePath) Then
            'show the request form again
            ShowRegistrationRequest(regUrl)
            Return False
        End If

        'read key number in built file
        Dim regCodeMatch As Boolean = CheckRegCode(licenseFilePath, applicationPath)
        Return regCodeMatch

    End Function

    Friend Shared Sub GetKeyData(ByVal keyFileName As String, ByRef key As Byte(), ByRef iv As Byte())

        key = New Byte(15) {}
        iv = New Byte(7) {}

        Using stream As New FileStream(keyFileName, FileMode.Open, FileAccess.Read)
            stream.Read(key, 0, 16)
            stream.Read(iv, 0, 8)
            stream.Close()
        End Using

    End Sub

    Friend Shared Function CheckRegCode(ByVal licenseFilePath As String, ByVal applicationPath As String) As Boolean

        ' The file content is expected to be exactly the encrypted machine ID, with no header.
        Dim licenseFileStream As New FileStream(licenseFilePath, FileMode.Open, FileAccess.Read)
        Dim licenseKey(licenseFileStream.Length - 1) As Byte
        licenseFileStream.Read(licenseKey, 0, licenseFileStream.Length)
        licenseFileStream.Close()

        'license key file is the same as app name
        Dim licenseFileName As String = Path.GetFileNameWithoutExtension(licenseFilePath)

        ' Adding the .lic file's base name ties a key to one product on one volume.
        ' applicationPath must end with a backslash, because the key file name is appended
        ' directly.
        Dim machineKey As Byte() = GetEncryptedMachineId(applicationPath & "milatia.dll", GetUniqueMachineId() & licenseFileName)

        'check that the machine key matches the license key
        If licenseKey.Length <> machineKey.Length Then Return False

        ' Keys of unequal length have already returned False, so indexing both arrays over
        ' machineKey's range stays in bounds.
        For i As Integer = 0 To machineKey.Length - 1

            If licenseKey(i) <> machineKey(i) Then
                Return False
            End If

        Next

        'machine is licensed by key and key settings, return true
        Return True

    End Function

    ''' <summary>
    ''' Return a unique machineId for this application's processor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetUniqueMachineId() As String

        ' Only the first character of the application folder is used. A UNC path gives a
        ' backslash instead of a drive letter.
        Dim driveLetter As String = My.Application.Info.DirectoryPath.Substring(0, 1)

        Dim myManagmentClass As New ManagementObject("Win32_LogicalDisk='" & driveLetter & ":'")
        myManagmentClass.Get()
        ' The volume serial is assigned when the volume is formatted, so reformatting the
        ' drive or moving the application to another drive stops an existing key from
        ' matching.
        Return CStr(myManagmentClass.Properties.Item("VolumeSerialNumber").Value)

    End Function

End Class
