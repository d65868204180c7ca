'-------------------------------------------------------
'Contains code for licensing
'-------------------------------------------------------
''' <summary>
''' Runtime License Provider
''' </summary>
''' <remarks></remarks>
Public Class RuntimeLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Shared m_LicenseCollector As New Collections.Specialized.HybridDictionary

    Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License

        Dim foundLicense As License = DirectCast(m_LicenseCollector.Item(type), License)

        If foundLicense Is Nothing Then

            'get the product key and root folder
            Dim registeredAppKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                registeredAppKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\MilaTia\Products\" & type.Namespace)
            Catch ex As Exception
                'no reg key, so no license
            End Try

            'read app settings and set up runtime version
            If registeredAppKey IsNot Nothing Then
                'return a runtime license
                If CheckAppRegistered(registeredAppKey.GetValue("InstallFolder"), registeredAppKey.GetValue("DataFolder") & type.Namespace & ".lic", registeredAppKey.GetValue("RegisterUrl")) Then
                    ' Unlike LicenseProvider, a failed check still returns a license, with
                    ' IsFull set to False. Callers must test IsFull rather than check for
                    ' Nothing.
                    foundLicense = New License(type, type.Namespace, True)
                Else
                    foundLicense = New License(type, type.Namespace, False)
                End If
            End If

            ' No Contains check here, so Add throws if the type was cached first by another
            ' call. Because failed checks are cached too, the check runs once per type per
            ' process.
            If foundLicense IsNot Nothing Then m_LicenseCollector.Add(type, foundLicense)

        End If

        Return foundLicense

    End Function

End Class
