' Stand-in for WMI's System.Management (Windows only; Mono's ManagementObject.Get throws), compiled
' into MilaTia.Utilities when not building on Windows. Only what Licensing.GetUniqueMachineId calls:
' ManagementObject("Win32_LogicalDisk='X:'"), Get() and Properties.Item("VolumeSerialNumber").Value,
' the serial (id) of the file system holding the named drive, as `stat -f` reports it, in uppercase hex.
Namespace Global.System.Management

    Public Class ManagementObject
        Private ReadOnly m_Path As String
        Public ReadOnly Properties As New PropertyDataCollection

        Public Sub New(ByVal path As String)
            m_Path = path
        End Sub

        Public Sub [Get]()
            ' "Win32_LogicalDisk='/:'" names drive "/" (under Mono an application folder starts with "/").
            Dim drive As String = m_Path.Split("'"c)(1).TrimEnd(":"c)
            Dim info As New Diagnostics.ProcessStartInfo("stat", "-f -c %i """ & drive & """")
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            Using proc As Diagnostics.Process = Diagnostics.Process.Start(info)
                Dim serial As String = proc.StandardOutput.ReadToEnd().Trim()
                proc.WaitForExit()
                If proc.ExitCode <> 0 OrElse serial = "" Then Throw New InvalidOperationException("No file system for drive " & drive)
                Properties.Item("VolumeSerialNumber").Value = serial.ToUpperInvariant()
            End Using
        End Sub
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly m_Items As New Collections.Generic.Dictionary(Of String, PropertyData)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                If Not m_Items.ContainsKey(propertyName) Then m_Items(propertyName) = New PropertyData
                Return m_Items(propertyName)
            End Get
        End Property
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

End Namespace
