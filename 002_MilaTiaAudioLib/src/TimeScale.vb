' Draws a time ruler for a waveform view, where scale is pixels per sample and firstSample is the
' sample at the left edge. Redraw stores these values and repaints at once. Paint picks a tick
' spacing from the zoom and draws a short tick at each step and a long, labelled one at every
' tenth. Any error during painting is logged rather than raised.
Imports System.Drawing.Drawing2D


Public Class TimeScale

  Private m_Scale As Double
  Private m_SampleRate As Integer
  Private m_FirstSample As Integer


  Public Sub Redraw(firstSample As Integer,
                    scale As Single,
                    sampleRate As Integer)

    m_FirstSample = firstSample
    m_Scale = scale
    m_SampleRate = sampleRate

    Invalidate()
    Refresh()
  End Sub


  Private Sub TimeScale_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

    Try
      If Not DesignMode AndAlso m_Scale > 0 AndAlso m_SampleRate > 0 Then

        e.Graphics.Clear(BackColor)

        Dim second As Single
        Dim secondSum As Single
        Dim firstSecond As Single
        Dim visibleSeconds As Single
        Dim lineX As Integer
        Dim group As Integer
        Dim lineLength As Integer

        second = 0.1F

        ' Ticks spread wider as the view zooms out. At 44.1 kHz and scale 0.001, the 0.5 s steps
        ' fall about 22 pixels apart.
        Select Case m_Scale

          Case Is < 0.0001
            second = 5
          Case Is < 0.00025
            second = 2
          Case Is < 0.0005
            second = 1
          Case Is < 0.002
            second = 0.5
        End Select

        firstSecond = m_FirstSample / m_SampleRate

        group = CInt(Math.Ceiling(firstSecond / second))
        secondSum = group * second

        visibleSeconds = CSng(Width / m_Scale / m_SampleRate)

        Dim pen As New Pen(ForeColor)
        Dim brush As New SolidBrush(ForeColor)
        Dim s As Single

        ' group starts as the first tick's index counted from 0 s, so labels fall on multiples of
        ' ten steps whatever the scroll position.
        group = group Mod 10

        For s = secondSum To secondSum + visibleSeconds Step second

          ' Rounding to one decimal keeps repeated float additions from shifting ticks and labels.
          s = CSng(Format(s, "0.0"))
          lineX = CInt((s - firstSecond) * m_SampleRate * m_Scale)

          If group Mod 10 = 0 Then

            lineLength = 11
            e.Graphics.DrawString(Utilities.SecondsToTime(s, "00"),
                                  Font,
                                  brush,
                                  lineX,
                                  12)

            group = 0
          Else

            lineLength = 5
          End If

          group += 1
          e.Graphics.DrawLine(pen, lineX, 0, lineX, lineLength)
        Next

        pen.Dispose()
        brush.Dispose()
      End If

    Catch ex As Exception

      MilaTia.Utilities.Logging.LogException(ex,
                                               My.Application.Info.Title,
                                               My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix")

    End Try
  End Sub

End Class
