Imports System.Net
Imports System.Collections
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Diagnostics
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Public Class WebTools

    ''' <summary>
    ''' Searches depth first and returns the first ScriptManager in control-tree order, or
    ''' Nothing if the page has none.
    ''' </summary>
    Shared Function GetScriptManager(ByVal controls As ControlCollection) As ScriptManager

        Dim sm As ScriptManager = Nothing

        For Each c As System.Web.UI.Control In controls
            If TypeOf c Is ScriptManager Then
                sm = CType(c, ScriptManager)
                Exit For
            Else
                sm = GetScriptManager(c.Controls)
                If sm IsNot Nothing Then Exit For
            End If
        Next

        Return sm

    End Function

    ''' <summary>
    ''' Verify that an email address exists
    ''' </summary>
    ''' <param name="emailAddress">string to test</param>
    ''' <returns></returns>
    ''' <remarks>This does not actually send a confirmation mail but performs an nslookup type check on the domain name</remarks>
    Shared Function ValidateEmailAddress(ByVal emailAddress As String) As Boolean

        ' if an email is found
        If Regex.IsMatch(emailAddress, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*") Then
            ' remove part of address without the domain name
            Dim VerifyDomain As String
            ' The pattern match guarantees at least one @, so index 1 exists. Any text after a
            ' second @ is dropped.
            VerifyDomain = emailAddress.Split("@"c)(1)
            ' only a plain domain name is passed to the lookup
            If Not Regex.IsMatch(VerifyDomain.Trim, "^\w[\w.-]*$") Then Return False
            Dim MailServerList As New ArrayList
            ' create a new process and set it up to run the "nslookup" command
            Dim nslookup As New ProcessStartInfo
            nslookup.UseShellExecute = False
            nslookup.RedirectStandardInput = True
            nslookup.RedirectStandardOutput = True
            nslookup.FileName = "nslookup"
            ' Only MX records are requested, so the domain is accepted only if it has a mail
            ' server.
            nslookup.Arguments = "-type=MX " & VerifyDomain.ToUpper.Trim
            nslookup.WindowStyle = ProcessWindowStyle.Hidden

            ' start process
            Dim proc As Process = Process.Start(nslookup)
            Dim validResults As StreamReader = proc.StandardOutput

            ' create Expression to find out if the email address is part of the process
            Dim expr As New Regex("mail exchanger = (?<server>[^\\\s]+)")

            Dim strResults As String = ""
            ' Reads nslookup's output to its end. EndOfStream waits for more output, where Peek
            ' gives -1 as soon as the pipe holds nothing yet.
            While Not validResults.EndOfStream
                ' each mail server that nslookup names is added to the list
                strResults = validResults.ReadLine
                ' The server name ends at whitespace or a backslash.
                Dim m As Match = expr.Match(strResults)
                If m.Success Then
                    MailServerList.Add(m.Groups("server").Value)
                End If
            End While
            proc.WaitForExit()
            proc.Close()
            ' Finding a mail exchanger is not enough: the domain name itself must also resolve
            ' in DNS. A SocketException from that lookup returns False.
            If MailServerList.Count > 0 Then
                Try
                    Dns.GetHostEntry(VerifyDomain)
                    'if true then the emailadress is valid
                    Return True
                Catch ex As Sockets.SocketException
                    Return False
                End Try
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

End Class
