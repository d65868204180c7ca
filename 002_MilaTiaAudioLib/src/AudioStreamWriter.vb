' Writes the values that AudioStreamReader reads: little- and big-endian integers and floats,
' 80-bit extended floats, MIDI variable-length numbers, Latin-1 strings, and samples in -1..1 as
' words of the byte length fixed at construction. BitConverter turns values into bytes, the
' big-endian forms reverse them, and only the needed slice goes to the stream. The sample methods
' clamp and scale to an unsigned word, then shift or fold it into the form that the matching
' integer writer emits.
Imports System.IO
Imports System.Text

Public Class AudioStreamWriter

  Private m_Stream As Stream
  Private m_WordLength As Byte

  Private m_MaxSample As Long
  Private m_HalfMaxSample As Long


  Public ReadOnly Property BaseStream() As Stream
    Get
      Return m_Stream
    End Get
  End Property


  Public Sub New(stream As Stream, wordLength As Byte)

    m_Stream = stream
    m_WordLength = wordLength

    m_MaxSample = 256 ^ m_WordLength
    m_HalfMaxSample = m_MaxSample \ 2
  End Sub


  Public Sub WriteInt32(value As Integer)

    Dim data() As Byte = BitConverter.GetBytes(value)
    m_Stream.Write(data, 0, 4)
  End Sub


  Public Sub WriteBigEndianInt32(value As Integer)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, 0, 4)
  End Sub


  Public Sub WriteInt16(value As Int16)

    Dim data() As Byte = BitConverter.GetBytes(value)
    m_Stream.Write(data, 0, 2)
  End Sub


  Public Sub WriteBigEndianInt16(value As Int16)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, 0, 2)
  End Sub


  Public Sub WriteString(value As String)

    Dim data() As Byte = Utilities.Latin1.GetBytes(value)
    m_Stream.Write(data, 0, data.Length)
  End Sub


  Public Sub WriteDouble(value As Double)

    Dim data() As Byte = BitConverter.GetBytes(value)
    m_Stream.Write(data, 0, 8)
  End Sub


  Public Sub WriteBigEndianDouble(value As Double)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, 0, 8)
  End Sub


  Public Sub WriteLongDouble(value As Double, isBigEndian As Boolean)

    Dim data() As Byte = DoubleToLongDoubleBytes(value)
    If isBigEndian Then Array.Reverse(data)

    m_Stream.Write(data, 0, 10)
  End Sub


  Public Sub WriteBigEndianLongDouble(value As Double)

    Dim data() As Byte = DoubleToLongDoubleBytes(value)
    Array.Reverse(data)

    m_Stream.Write(data, 0, 10)
  End Sub


  Public Sub WriteSingle(value As Single)

    Dim data() As Byte = BitConverter.GetBytes(value)
    m_Stream.Write(data, 0, 4)
  End Sub


  Public Sub WriteBigEndianSingle(value As Single)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, 0, 4)
  End Sub


  ''' <summary>
  ''' The lowest 7-bit group sits in the lowest byte without a continuation bit, and each higher
  ''' group is shifted in below it with its top bit set. Bytes are then emitted from the low end
  ''' until one lacks that bit. For 200, outValue goes from 48 to 4881 (hex) and is written as 81
  ''' 48.
  ''' </summary>
  Public Sub WriteVarLen(value As Integer)

    Dim outValue As Long = value And &H7F

    While ((value \ 128) > 0)
      value \= 128
      outValue *= 256
      outValue = outValue Or ((value And &H7F) Or &H80)
    End While

    Dim data() As Byte
    Dim i As Long = 0

    Do
      ReDim Preserve data(i)

      data(i) = outValue And &HFF

      If (outValue And &H80) = 0 Then Exit Do
      outValue = outValue \ 256
      i += 1
    Loop

    m_Stream.Write(data, 0, data.Length)
  End Sub


  Public Sub WriteUIntN(value As Long)

    Dim data() As Byte = BitConverter.GetBytes(value)
    m_Stream.Write(data, 0, m_WordLength)
  End Sub


  ''' <summary>
  ''' After the reversal, the last N of the 8 bytes hold the value's low-order bytes, most
  ''' significant first.
  ''' </summary>
  Public Sub WriteBigEndianUIntN(value As Long)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, data.Length - m_WordLength, m_WordLength)
  End Sub


  Public Sub WriteIntN(value As Integer)

    Dim data() As Byte = BitConverter.GetBytes(SignedIntToInt(value))
    m_Stream.Write(data, 0, m_WordLength)
  End Sub


  ''' <summary>
  ''' The low N bytes of the Integer's two's-complement form already are the N-byte signed word, so
  ''' no SignedIntToInt step is used. With 2 bytes, -1 is FF FF FF FF and FF FF is written.
  ''' </summary>
  Public Sub WriteBigEndianIntN(value As Integer)

    Dim data() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(data)
    m_Stream.Write(data, data.Length - m_WordLength, m_WordLength)
  End Sub


  Public Sub WriteUSample(value As Single)

    ' Maps -1..1 onto 0..max - 1. With 2 bytes, 0 gives 32768, and 1 the largest value, 65535.
    Dim unsignedValue As Long = Math.Min(CLng(m_MaxSample * ((value + 1) / 2)), m_MaxSample - 1)
    WriteUIntN(unsignedValue)
  End Sub


  Public Sub WriteBigEndianUSample(value As Single)

    Dim unsignedValue As Long = Math.Min(CLng(m_MaxSample * ((value + 1) / 2)), m_MaxSample - 1)

    ' Toggles the word's top bit, the same fold that AudioStreamReader.ReadBigEndianUSample
    ' applies.
    unsignedValue = IIf(unsignedValue < m_HalfMaxSample,
                        unsignedValue + m_HalfMaxSample,
                        unsignedValue - m_HalfMaxSample)

    WriteBigEndianUIntN(unsignedValue)
  End Sub


  Public Sub WriteSample(value As Single)

    WriteIntN(SampleToSignedInt(value))
  End Sub


  Public Sub WriteBigEndianSample(value As Single)

    WriteBigEndianIntN(SampleToSignedInt(value))
  End Sub


  ''' <summary>
  ''' The 52-bit fraction moves up 11 bits, bit 63 takes the explicit integer bit, and the exponent
  ''' is rebiased by 15360. For 1.0, exponent 1023 becomes 16383, which gives 3F FF in bytes 9 and 8
  ''' and 80 in byte 7.
  ''' </summary>
  Private Function DoubleToLongDoubleBytes(value As Double) As Byte()

    Dim data() As Byte = BitConverter.GetBytes(value)
    Dim sign As Byte = data(7) And &H80
    Dim exponent As Int16 = ((data(7) And &H7F) << 4) Or ((data(6) And &HF0) >> 4)
    Dim intr As Byte = &H80
    Dim frac As Long = data(6) And &HF

    For i As Long = 5 To 0 Step -1
      frac <<= 8
      frac = frac Or data(i)
    Next

    frac <<= 11

    ' Infinity and NaN keep their fraction under the all-ones extended exponent.
    If exponent = &H7FF Then

      exponent = &H7FFF

    ElseIf exponent = 0 And frac = 0 Then

      intr = 0

    Else

      ' A Double denormal is normalized by shifting the fraction left, lowering the exponent at
      ' each step, until its top bit is set. That bit is then cleared because intr supplies it.
      If exponent = 0 Then

        frac <<= 1

        While frac > 0
          exponent -= 1
          frac <<= 1
        End While

        frac = frac And &H7FFFFFFFFFFFFFFF
      End If

      exponent += 15360
    End If

    Dim bytes(9) As Byte

    BitConverter.GetBytes(frac).CopyTo(bytes, 0)

    bytes(9) = sign Or (exponent >> 8)
    bytes(8) = exponent And &HFF
    bytes(7) = intr Or bytes(7)

    Return bytes
  End Function


  Private Function SampleToSignedInt(value As Single) As Integer

    ' Example with 2 bytes: 0.5 gives 65536 × 0.75 - 32768 = 16384, and 1 the largest value, 32767.
    Return CInt(Math.Min(CLng(m_MaxSample * ((value + 1) / 2)), m_MaxSample - 1) - m_HalfMaxSample)
  End Function


  ''' <summary>
  ''' Negative values become max + value, the unsigned form of their two's complement. With 2 bytes,
  ''' -1 gives 65535.
  ''' </summary>
  Private Function SignedIntToInt(value As Integer) As Long

    Return IIf(value < 0, m_MaxSample + value, value)
  End Function

End Class
