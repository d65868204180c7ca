' Builds and writes a single-track standard MIDI file from timed drum hits. The track's events
' stay in a memory stream until Save wraps them in the MThd header, the MTrk chunk and an
' end-of-track event. SetTrackText and AddHit append events in call order, so the text comes first
' only when SetTrackText is called first. Open reads the header fields and the track body of an
' existing single-track file back into the same buffer.
Imports System.IO
Imports System.Text


Public Class MIDIFile

  Private Const m_FileHeader As String = "MThd"
  Private Const m_HeaderLength As Integer = 6
  Private m_Format As Integer
  Private m_NumTracks As Integer
  Private m_Tempo As Integer
  Private m_Division As Integer

  Private Const m_TrackHeader As String = "MTrk"
  Private m_TrackData As New MemoryStream

  Private m_HitCount As Integer
  Private m_HitLength As Integer = 60


  Public Sub New()

    m_Format = 0
    m_NumTracks = 1
    m_Tempo = 120
    m_Division = 480
  End Sub


  Public Sub Open(fileName As String)

    Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
    Dim reader As New AudioStreamReader(fs, 1)
    Dim data() As Byte

    fs.Position = 8

    m_Format = reader.ReadBigEndianInt16()
    m_NumTracks = reader.ReadBigEndianInt16()
    m_Division = reader.ReadBigEndianInt16()

    ' Skips "MTrk". The 4 bytes subtracted below leave the track's last 4 bytes unread, and Save
    ' writes those as the end-of-track event.
    fs.Position += 4

    Dim trackLength As Integer = reader.ReadBigEndianInt32() - 4

    If trackLength < 0 OrElse trackLength > fs.Length - fs.Position Then

      fs.Close()
      Throw New InvalidDataException("Track length exceeds the file size.")
    End If

    ReDim data(trackLength - 1)

    fs.Read(data, 0, trackLength)

    m_TrackData.Write(data, 0, trackLength)

    fs.Close()
  End Sub


  Public Sub Save(fileName As String)

    If File.Exists(fileName) Then

      File.Delete(fileName)
    End If

    Dim fs As New FileStream(fileName, FileMode.Create)
    Dim writer As New AudioStreamWriter(fs, 1)
    Dim data() As Byte

    writer.WriteString(m_FileHeader)
    writer.WriteBigEndianInt32(m_HeaderLength)
    writer.WriteBigEndianInt16(m_Format)
    writer.WriteBigEndianInt16(m_NumTracks)
    writer.WriteBigEndianInt16(m_Division)

    data = New Byte(3) {0, &HFF, &H2F, 0}

    writer.WriteString(m_TrackHeader)
    ' The end-of-track event is written after the track data, and not kept in it, so the length
    ' counts its 4 bytes.
    writer.WriteBigEndianInt32(CInt(m_TrackData.Length + 4))

    fs.Write(m_TrackData.ToArray(), 0, CInt(m_TrackData.Length))
    fs.Write(data, 0, 4)
    fs.Close()
  End Sub


  Public Sub AddHit(deltaTime As Integer, velocity As Byte)

    m_HitCount += 1

    ' Converts milliseconds to ticks at 480 ticks per beat and 500 ms per beat at tempo 120, so
    ' 500 ms gives 480 ticks.
    Dim hitTime As Integer = IIf(deltaTime > 0,
                                 deltaTime / (60.0 / m_Tempo * 1000) * m_Division,
                                 0)

    If m_HitCount > 1 Then

      ' The previous hit's note-off already advanced the clock by the note length. A hit closer
      ' than that follows the note-off at once.
      hitTime = Math.Max(hitTime - m_HitLength, 0)
    End If

    Dim writer As New AudioStreamWriter(m_TrackData, 1)
    writer.WriteVarLen(hitTime)

    ' A note-on for note 24 is followed by its note-off 60 ticks later, with the 60 written as a
    ' one-byte delta.
    Dim data() As Byte = New Byte(6) {&H90, 24, velocity, m_HitLength, &H80, 24, &H40}
    m_TrackData.Write(data, 0, data.Length)
  End Sub


  Public Sub SetTrackText(text As String)

    ' Text meta event at delta 0, followed by its length as a variable-length quantity.
    Dim data() As Byte = New Byte(2) {0, &HFF, 3}
    m_TrackData.Write(data, 0, data.Length)

    Call New AudioStreamWriter(m_TrackData, 1).WriteVarLen(text.Length)
    ' text.Length equals the byte count because Latin-1 uses one byte per character.
    m_TrackData.Write(Utilities.Latin1.GetBytes(text), 0, text.Length)
  End Sub

End Class
