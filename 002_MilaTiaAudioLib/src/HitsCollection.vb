' Finds drum hits in channel 0 of a sample array as peaks above a threshold and keeps them as a
' list ordered by start sample. The hits are then used to overwrite each hit with a replacement
' clip or to export a MIDI file. Detect writes a binary hit file named after the audio file with
' the .dfh extension, and the constructor reads that file back. Threshold and LevelMatchingAmount
' are settings that are not serialized, and they steer detection and replacement.
' ReplaceHitSamples ends each hit at the next one's start, so it depends on the order that Detect
' and AddHitAt keep.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary


<Serializable(), CLSCompliant(True)> _
Public NotInheritable Class HitsCollection
  Inherits List(Of Hit)

  <NonSerialized()>
  Private m_Threshold As Single = 50
  <NonSerialized()>
  Private m_HitFileName As String
  <NonSerialized()>
  Private m_LevelMatchingAmount As Single = 0


  Public Property Threshold() As Single
    Get
      Return m_Threshold
    End Get
    Set(value As Single)
      m_Threshold = value
    End Set
  End Property


  Public Property LevelMatchingAmount() As Single
    Get
      Return m_LevelMatchingAmount
    End Get
    Set(value As Single)
      m_LevelMatchingAmount = value
    End Set
  End Property


  Public Sub New(fileName As String)

    DeserializeFromFile(fileName)
  End Sub


  Public Sub Detect(sampleRate As Integer,
                    maxSample As Single,
                    samples(,) As Single,
                    fileName As String)

    Try
      Cursor.Current = Cursors.WaitCursor

      ' At 48 kHz, 1500 × 48000 / 44100 is about 1633 samples, the quiet span needed before
      ' another hit may start.
      Dim hitLength As Integer = 1500 * (sampleRate / 44100)

      ' Starting at hitLength lets the first loud sample open a hit at once.
      Dim quietSampleCount As Integer = hitLength
      Dim maxTransient As Single = maxSample * (m_Threshold / 100.0F)
      Dim hit As Hit = Nothing
      Dim sample As Single

      Clear()

      For s As Integer = 0 To samples.GetLength(1) - 1

        sample = Math.Abs(samples(0, s))

        ' A new hit starts only after hitLength samples below the threshold. Loud samples before
        ' that only raise the current hit's peak.
        If sample > maxTransient AndAlso quietSampleCount >= hitLength Then

          hit = New Hit
          ' The start moves back 500 samples at 44.1 kHz, scaled to the rate, so the hit begins
          ' about 11 ms before the crossing. It is clamped at 0.
          hit.FirstSampleIndex = Math.Max(s - 500 * (sampleRate / 44100), 0)
          Add(hit)
          quietSampleCount = 0

        ElseIf sample < maxTransient AndAlso Count > 0 Then

          quietSampleCount += 1
        End If

        ' Each hit's peak covers every sample up to the next hit's start, quiet samples included.
        If hit IsNot Nothing AndAlso sample > hit.MaxSample Then

          hit.MaxSample = sample
        End If
      Next

      SerializeToFile(fileName)

    Finally

      ' Restores the normal cursor.
      Cursor.Current = Cursors.Default
    End Try
  End Sub


  Public Sub AddHitAt(sampleIndex As Integer, maxSample As Single)

    Dim newHit As New Hit
    newHit.FirstSampleIndex = sampleIndex
    newHit.MaxSample = maxSample

    Dim index As Integer = 0

    ' Every hit that starts earlier moves the index past it, so a new hit goes before hits with an
    ' equal start. With starts 100 and 300, a hit at 200 is inserted at index 1.
    For i As Integer = 0 To Count - 1

      If newHit.FirstSampleIndex > Me(i).FirstSampleIndex Then

        index = i + 1
      End If
    Next

    Insert(index, newHit)
  End Sub


  Public Sub SerializeToFile(fileName As String)

    m_HitFileName = Path.ChangeExtension(fileName, ".dfh")

    Dim formatter As New BinaryFormatter
    Dim stream As New FileStream(m_HitFileName, FileMode.OpenOrCreate)

    formatter.Serialize(stream, Me)
    stream.Close()
  End Sub


  Public Sub DeserializeFromFile(fileName As String)

    ' Path.ChangeExtension adds the dot itself, so this names the same file that SerializeToFile
    ' writes.
    m_HitFileName = Path.ChangeExtension(fileName, "dfh")

    If File.Exists(m_HitFileName) Then

      Dim formatter As New BinaryFormatter
      formatter.Binder = New HitsBinder
      Dim stream As New FileStream(m_HitFileName, FileMode.Open, FileAccess.Read)
      Dim hits As HitsCollection

      Try
        hits = CType(formatter.Deserialize(stream), HitsCollection)
      Finally
        stream.Close()
      End Try

      ' The file's hits are copied in because deserialization returns a separate object. A missing
      ' file leaves the list unchanged.
      Clear()

      For Each hit As Hit In hits

        Add(hit)
      Next
    End If
  End Sub


  Public Sub DeleteHitFile()

    If File.Exists(m_HitFileName) Then

      File.Delete(m_HitFileName)
    End If
  End Sub


  Public Function ReplaceHits(samples(,) As Single,
                              sampleRate As Integer,
                              maxSample As Single,
                              velocityLayers As List(Of VelocityLayerControl)) As Boolean

    ' Each replacement file is resampled once, keyed by file name. Layers that share a file share
    ' its resamples and the peak of the audio file that was read for them.
    Dim resampleHash As New Hashtable
    Dim resampledFiles As New Hashtable

    For Each velocityLayer As VelocityLayerControl In velocityLayers

      If velocityLayer.AudioFile IsNot Nothing AndAlso Not resampleHash.ContainsKey(velocityLayer.AudioFile.FileName) Then

        resampleHash.Add(velocityLayer.AudioFile.FileName,
                         velocityLayer.AudioFile.GetResamples(sampleRate))
        resampledFiles.Add(velocityLayer.AudioFile.FileName, velocityLayer.AudioFile)
      End If
    Next

    Dim velocity As Integer
    Dim replacementSamples(,) As Single = Nothing

    For i As Integer = 0 To Count - 1

      ' Velocity is the hit peak as a percent of maxSample, so a peak of 0.4 of 0.8 gives 50. The
      ' first layer in list order whose range holds it is used, and hits with no matching layer
      ' stay unchanged.
      velocity = CInt(Me(i).MaxSample / maxSample * 100.0F)

      For Each velocityLayer As VelocityLayerControl In velocityLayers

        If velocityLayer.AudioFile IsNot Nothing AndAlso _
           velocity >= velocityLayer.MinVelocity AndAlso _
           velocity <= velocityLayer.MaxVelocity Then

          replacementSamples = CType(resampleHash(velocityLayer.AudioFile.FileName),
                                     Single(,))

          ReplaceHitSamples(i,
                            samples,
                            replacementSamples,
                            CType(resampledFiles(velocityLayer.AudioFile.FileName), AudioFileBase).MaxSample)

          Exit For
        End If
      Next
    Next

    Return True
  End Function


  Public Sub SaveAsMIDIFile(fileName As String,
                            sampleRate As Integer,
                            maxSample As Single)

    Dim velocity As Byte
    Dim totalTime As Integer = 0
    Dim deltaTime As Integer = 0
    Dim midiFile As New MIDIFile

    midiFile.SetTrackText("DrumFix")

    For i As Integer = 0 To Count - 1

      ' Velocity scales the peak to 0..127. Each delta is the hit's start in milliseconds less the
      ' running total, so rounding does not accumulate. Hits at samples 44100 and 66150 at 44.1
      ' kHz give deltas 1000 and 500.
      velocity = CByte(Me(i).MaxSample / maxSample * 127.0F)
      deltaTime = (Me(i).FirstSampleIndex / sampleRate * 1000) - totalTime

      midiFile.AddHit(deltaTime, velocity)
      totalTime += deltaTime
    Next

    midiFile.Save(fileName)
  End Sub


  <Serializable()>
  Public NotInheritable Class Hit

    Private m_FirstSampleIndex As Integer = -1
    Private m_MaxSample As Single


    Public Property FirstSampleIndex() As Integer
      Get
        Return m_FirstSampleIndex
      End Get
      Set(value As Integer)
        m_FirstSampleIndex = value
      End Set
    End Property


    Public Property MaxSample() As Single
      Get
        Return m_MaxSample
      End Get
      Set(value As Single)
        m_MaxSample = value
      End Set
    End Property

  End Class


  ''' <summary>
  ''' Overwrites channel 0 from the hit's start to the sample before the next hit, or, for the last
  ''' hit, to the end of the clip or of the samples, whichever comes first. Past the clip's end the
  ''' samples become silence, and a clip longer than the gap is cut.
  ''' </summary>
  Private Sub ReplaceHitSamples(index As Integer,
                                samples(,) As Single,
                                replacementSamples(,) As Single,
                                maxSample As Single)

    Dim hit As Hit = Me(index)
    Dim firstSampleIndex As Integer = hit.FirstSampleIndex
    Dim lastSampleIndex As Integer

    ' Gain is the hit's peak relative to the clip's peak, raised toward 1 by LevelMatchingAmount.
    ' Amplitude 0.4 at 50 gives 0.4 + 0.6 / 100 × 50 = 0.7.
    Dim amplitude As Single = hit.MaxSample / maxSample
    Dim maxClipAmplitude As Single = amplitude + ((1.0F - amplitude) / 100.0F * m_LevelMatchingAmount)
    Dim replacementIndex As Integer

    If index < Count - 1 Then

      Dim nextHit As Hit = Me(index + 1)
      lastSampleIndex = nextHit.FirstSampleIndex - 1

    Else

      If samples.GetLength(1) - 1 < hit.FirstSampleIndex + replacementSamples.GetLength(1) - 1 Then

        lastSampleIndex = samples.GetLength(1) - 1

      Else

        lastSampleIndex = hit.FirstSampleIndex + replacementSamples.GetLength(1) - 1
      End If
    End If

    For i As Integer = firstSampleIndex To lastSampleIndex

      If replacementIndex <= replacementSamples.GetLength(1) - 1 Then

        samples(0, i) = replacementSamples(0, replacementIndex) * maxClipAmplitude

      Else

        samples(0, i) = 0.0F
      End If

      replacementIndex += 1
    Next
  End Sub


  ' Only lets the hit file bring back the hit collection's own types.
  Private NotInheritable Class HitsBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type

      Dim hitsType As Type = GetType(HitsCollection)

      If typeName IsNot Nothing AndAlso typeName.StartsWith(hitsType.FullName, StringComparison.Ordinal) Then

        ' The assembly name from the stream is not used, and names are resolved in the
        ' collection's own assembly, where the nested Hit type shares the prefix. GetType with
        ' True throws if a name does not resolve.
        Return hitsType.Assembly.GetType(typeName, True)
      End If

      Throw New SerializationException("Unexpected type in hit file.")
    End Function

  End Class

End Class
