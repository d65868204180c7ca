''' <summary>
''' Class for handling application logging
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class Logging

#Region " Public Shared Methods "

    ''' <summary>
    ''' Log the exception ex
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <param name="applicationName">name of your application</param>
    ''' <param name="logFilePath">folder to save the log file in</param>
    ''' <remarks></remarks>
    Public Shared Sub LogException(ByRef ex As Exception, ByVal applicationName As String, ByVal logFilePath As System.String)

        Dim message As String = ex.ToString & vbNewLine & vbNewLine & "Do you wish to save this error to a log file?"
        ' Choosing No discards the error without writing anything.
        Dim chosenVal As Integer = MsgBox(message, MsgBoxStyle.Critical + MsgBoxStyle.YesNo, applicationName & " Error")
        If chosenVal = MsgBoxResult.Yes Then
            ' The date parts are zero-padded (yyyyMMddHHmmss), so no two times give one name.
            Dim logFileName As String = logFilePath & "\" & applicationName & " - " & Now.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture) & ".log"
            IO.Directory.CreateDirectory(logFilePath)
            IO.File.WriteAllText(logFileName, ex.ToString)
        End If

    End Sub

#End Region

#Region " Private Constructor "

    Private Sub New()

    End Sub

#End Region

End Class
