Imports System.Text
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Represents the class which defines services for message box manipulation.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class Utils

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Shows a client message box.
    ''' </summary>
    ''' <param name="message">The message displayed on the client message box.</param>
    ''' <param name="page">The page on which to show the client message box.</param>
    ''' <remarks>
    ''' This method is ideally suited to issuing a confirmation when raising the delete event of a button
    ''' in a gridview to allow the user to confirm their response.
    ''' </remarks>
    Public Shared Sub ShowClientMessageBox(ByVal message As String, ByVal page As Page)
        Dim clientScript As New StringBuilder()
        clientScript.AppendLine("<script type=""text/javascript"">")
        ' JavaScriptStringEncode escapes quotes, backslashes and line breaks, so the message
        ' stays inside the double-quoted script literal.
        clientScript.AppendLine("window.alert(""" & HttpUtility.JavaScriptStringEncode(message) & """);")
        clientScript.AppendLine("</script>")
        ' Registered under a fixed key and the page type, so when this is called more than
        ' once for a page in one request, only the first message is kept.
        page.ClientScript.RegisterClientScriptBlock(page.GetType(), "ShowClientMessageBox", clientScript.ToString)
    End Sub

#End Region

#End Region

End Class
