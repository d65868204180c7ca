Class Utilities

  ''' <summary>
  ''' Latin-1 turns chunk bytes into a string and back as they are: each byte from 0 to 255 is one character.
  ''' </summary>
  Friend Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

  Private Sub New()
  End Sub


  ''' <summary>
  ''' Whole minutes, then the remaining seconds in the given format. For example, 75 with "0"
  ''' gives "1:15".
  ''' </summary>
  Public Shared Function SecondsToTime(seconds As Single,
                                       secondFormat As String) As String

    Dim minutes As Single = Math.Floor(seconds / 60)
    Dim second As Single = seconds - minutes * 60

    SecondsToTime = Format(minutes, "0") & ":" & Format(second, secondFormat)
  End Function

End Class
