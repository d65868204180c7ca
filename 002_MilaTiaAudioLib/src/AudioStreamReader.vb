' Reads little- and big-endian integers, floats, 80-bit extended floats, MIDI-style
' variable-length numbers and Latin-1 strings from a stream, and turns words of a fixed byte
' length into samples between -1 and 1. Every fixed-width read goes through GetBytes, which reads
' into a zero-filled buffer that may be wider than the bytes read. The big-endian variants reverse
' that buffer before BitConverter decodes it. The word length given to the constructor fixes the
' range that the N-byte and sample methods use, so one reader serves one word size.
Imports System.IO
Imports System.Text

Public Class AudioStreamReader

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

    ' Full sample range for the word length. For example, 2 bytes give 65536, with a half of
    ' 32768. Held as Long so that 4-byte words, at 4294967296, still fit.
    m_MaxSample = 256 ^ m_WordLength
    m_HalfMaxSample = m_MaxSample \ 2
  End Sub


  Public Function ReadInt32() As Integer

    Dim data() As Byte = GetBytes(4, 4)
    Return BitConverter.ToInt32(data, 0)
  End Function


  Public Function ReadBigEndianInt32() As Integer

    Dim data() As Byte = GetReverseBytes(4, 4)
    Return BitConverter.ToInt32(data, 0)
  End Function


  Public Function ReadInt16() As Int16

    Dim data() As Byte = GetBytes(2, 2)
    Return BitConverter.ToInt16(data, 0)
  End Function


  Public Function ReadBigEndianInt16() As Int16

    Dim data() As Byte = GetReverseBytes(2, 2)
    Return BitConverter.ToInt16(data, 0)
  End Function


  Public Function ReadString(count As Integer) As String

    Dim data() As Byte = GetBytes(count, count)
    Return Utilities.Latin1.GetString(data)
  End Function


  Public Function ReadDouble() As Double

    Dim data() As Byte = GetBytes(8, 8)
    Return BitConverter.ToDouble(data, 0)
  End Function


  Public Function ReadBigEndianDouble() As Double

    Dim data() As Byte = GetReverseBytes(8, 8)
    Return BitConverter.ToDouble(data, 0)
  End Function


  Public Function ReadLongDouble() As Double

    Dim data() As Byte = GetBytes(10, 10)
    Return LongDoubleBytesToDouble(data)
  End Function


  Public Function ReadBigEndianLongDouble() As Double

    Dim data() As Byte = GetReverseBytes(10, 10)
    Return LongDoubleBytesToDouble(data)
  End Function


  Public Function ReadSingle() As Single

    Dim data() As Byte = GetBytes(4, 4)
    Return BitConverter.ToSingle(data, 0)
  End Function


  Public Function ReadBigEndianSingle() As Single

    Dim data() As Byte = GetReverseBytes(4, 4)
    Return BitConverter.ToSingle(data, 0)
  End Function


  ''' <summary>
  ''' Each byte adds 7 bits below the bits already read, and a set top bit means another byte
  ''' follows. For example, 81 48 (hex) gives 1, then 1 × 128 + 72 = 200.
  ''' </summary>
  Public Function ReadVarLen() As Integer

    Dim value As Integer
    Dim data As Byte

    Do
      data = CByte(m_Stream.ReadByte())
      value *= 128
      value = value Or CInt(data And &H7F)
    Loop While ((data And &H80) = &H80)

    Return value
  End Function


  Public Function ReadUIntN() As Long

    ' The word-length bytes land in the low end of a zeroed 8-byte buffer, so the upper bytes
    ' read as zero.
    Dim data() As Byte = GetBytes(m_WordLength, 8)
    Return BitConverter.ToInt64(data, 0)
  End Function


  ''' <summary>
  ''' Only the word's own bytes are reversed, and the result is then widened to 8 with zeros on the
  ''' high end. For 3 bytes 01 02 03 this gives 03 02 01 00 00 00 00 00, the value 66051.
  ''' </summary>
  Public Function ReadBigEndianUIntN() As Long

    Dim data() As Byte = GetReverseBytes(m_WordLength, m_WordLength)
    Array.Resize(data, 8)
    Return BitConverter.ToInt64(data, 0)
  End Function


  Public Function ReadUSample() As Single

    Dim sample As Long = ReadUIntN()

    Return (sample / m_MaxSample) * 2 - 1
  End Function


  ''' <summary>
  ''' Values from half up move down by half and the others move up, which toggles the word's top
  ''' bit. With 1 byte, 0 becomes 128 and 128 becomes 0, and the result is then scaled as in
  ''' ReadUSample.
  ''' </summary>
  Public Function ReadBigEndianUSample() As Single

    Dim sample As Long = ReadBigEndianUIntN()

    sample = IIf(sample >= m_HalfMaxSample,
                 sample - m_HalfMaxSample,
                 sample + m_HalfMaxSample)

    Return (sample / m_MaxSample) * 2 - 1
  End Function


  Public Function ReadSample() As Single

    Dim signedSample As Integer = ReadIntN()
    Return SignedIntToSample(signedSample)
  End Function


  Public Function ReadBigEndianSample() As Single

    Dim signedSample As Integer = ReadBigEndianIntN()
    Return SignedIntToSample(signedSample)
  End Function


  Public Function ReadIntN() As Integer

    Dim data() As Byte = GetBytes(m_WordLength, 4)
    Dim value = BitConverter.ToInt32(data, 0)

    Return IntToSignedInt(value)
  End Function


  Public Function ReadBigEndianIntN() As Integer

    Dim data() As Byte = GetReverseBytes(m_WordLength, m_WordLength)
    Array.Resize(data, 4)
    Dim value = BitConverter.ToInt32(data, 0)

    Return IntToSignedInt(value)
  End Function


  Private Function GetBytes(count As Integer, size As Integer) As Byte()

    Dim data(size - 1) As Byte
    m_Stream.Read(data, 0, count)
    Return data
  End Function


  Private Function GetReverseBytes(count As Integer, size As Integer) As Byte()

    Dim data() As Byte = GetBytes(count, size)
    Array.Reverse(data)
    Return data
  End Function


  Private Function SignedIntToSample(value As Integer) As Single

    Dim unsignedValue As Long = value + m_HalfMaxSample
    Return (unsignedValue / m_MaxSample) * 2 - 1
  End Function


  Private Function IntToSignedInt(value As Integer) As Integer

    ' Values from half up are negative in two's complement. With 2 bytes, 65535 becomes -1 and
    ' 32768 becomes -32768.
    Return IIf(value >= m_HalfMaxSample, value - m_MaxSample, value)
  End Function


  ''' <summary>
  ''' Takes the 80-bit extended layout, a 64-bit mantissa with an explicit integer bit in bit 63
  ''' followed by a 15-bit exponent and the sign in bytes 8 and 9, and rebuilds it as Double bytes.
  ''' For 1.0, exponent 16383 becomes 1023 and the high bytes become 3F F0.
  ''' </summary>
  Private Function LongDoubleBytesToDouble(data() As Byte) As Double

    Dim sign As Byte = data(9) And &H80
    Dim exponent As Int16 = ((data(9) And &H7F) << 8) Or data(8)
    Dim intr As Byte = data(7) And &H80
    Dim frac As Long = data(7) And &H7F

    For i As Integer = 6 To 0 Step -1
      frac <<= 8
      frac = frac Or data(i)
    Next

    If exponent = 0 Then

      Return 0

    ElseIf intr = 0 Then

      Throw New NotSupportedException

    ElseIf exponent = &H7FFF Then '= 15 ones

      If frac <> 0 Then

        Return Double.NaN

      ElseIf sign = 0 Then

        Return Double.PositiveInfinity

      Else

        Return Double.NegativeInfinity
      End If
    End If

    frac >>= 11
    ' Dropping 11 of the 63 fraction bits above leaves the 52 that a Double holds, truncated and
    ' not rounded. 15360 is the extended bias 16383 less the Double bias 1023.
    exponent -= 15360

    If exponent >= &H7FF Then

      Throw New OverflowException

    ElseIf exponent < -51 Then

      Return 0
    End If

    ' A negative exponent yields a Double denormal, so the hidden leading bit is made explicit and
    ' the fraction is shifted right until the stored exponent can be 0. Below -51, every bit would
    ' be shifted out, which is why 0 is returned above.
    If exponent < 0 Then

      frac = frac Or &H10000000000000L
      frac >>= (1 - exponent)
      exponent = 0
    End If

    Dim bytes() As Byte = BitConverter.GetBytes(frac)

    ' Byte 7 holds the sign and the top 7 exponent bits, and byte 6 holds the low 4 exponent bits
    ' above the top 4 fraction bits.
    bytes(7) = sign Or (exponent >> 4)
    bytes(6) = ((exponent And &HF) << 4) Or bytes(6)

    Return BitConverter.ToDouble(bytes, 0)
  End Function

End Class
