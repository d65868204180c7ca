Public NotInheritable Class RequestRegForm

    'The auth request code is based on the machine id is a unique value on the local file system

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub

    Private Sub lblURL_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblURL.LinkClicked

        ' Opens the label's URL text with the shell's default handler.
        ' Mono's shell execute never reaches xdg-open, so on Linux the link goes to xdg-open itself.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", Me.lblURL.Text) Else Process.Start(Me.lblURL.Text)

    End Sub

End Class
