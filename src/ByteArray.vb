Imports System.IO


''' <summary>
''' Wraps a MemoryStream and reads or writes values at its current Position, so every read and
''' write moves the same cursor. A reader must call the Read methods in the same order and with
''' the same types the writer used, because the bytes carry no type markers.
''' </summary>
Public Class ByteArray
    Implements IDisposable
    ''' <summary>
    ''' Every method uses this stream. Replacing it sends all later reads and writes to the new
    ''' stream, and Dispose disposes whatever stream it holds at that moment.
    ''' </summary>
    Public Property ms As MemoryStream

    ''' <summary>
    ''' Wraps the given array at position 0, so the buffer cannot grow and a write past its end
    ''' throws NotSupportedException.
    ''' </summary>
    Public Sub New(ByVal b As Byte())
        ms = New MemoryStream(b)
    End Sub

    ''' <summary>
    ''' Copies len bytes starting at index into a growable stream and leaves Position at the
    ''' end, so callers must set Position to 0 before reading the copied data.
    ''' </summary>
    Public Sub New(ByVal b As Byte(), index As Integer, len As Integer)
        ms = New MemoryStream
        ms.Write(b, index, len)
    End Sub

    Public Sub New()
        ms = New MemoryStream()
    End Sub

    ''' <summary>
    ''' Uses the caller's stream as it is and keeps its current position; Dispose will also
    ''' dispose this stream.
    ''' </summary>
    Public Sub New(ByVal m As MemoryStream)
        ms = m
    End Sub

    Public Property Position As Long
        Get
            Return ms.Position
        End Get
        Set(value As Long)
            ms.Position = value
        End Set
    End Property

    ''' <summary>
    ''' Checks a length prefix and rejects negative values or values larger than the bytes left
    ''' after Position. For example, with Length 10 and Position 8, a prefix of 3 throws;
    ''' otherwise the value is returned unchanged.
    ''' </summary>
    Private Function CheckLength(ByVal len As Integer) As Integer
        If len < 0 OrElse len > ms.Length - ms.Position Then
            Throw New InvalidDataException("Length prefix exceeds the remaining data.")
        End If
        Return len
    End Function

    ''' <summary>
    ''' Reads a VarInt byte count and then that many UTF-8 bytes. A zero prefix, which
    ''' WriteString writes for both Nothing and an empty string, yields String.Empty, so the two
    ''' cannot be told apart after a round trip.
    ''' </summary>
    Public Function ReadString() As String
        Dim len As Integer = Me.ReadVarInt()
        If len > 0 Then
            CheckLength(len)
            Dim bytes As Byte() = New Byte(len - 1) {}
            ms.Read(bytes, 0, bytes.Length)
            Return Text.Encoding.UTF8.GetString(bytes)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Uses the same prefix layout as ReadString; a zero prefix yields an empty array because
    ''' New Byte(-1) has no elements.
    ''' </summary>
    Public Function ReadBytes() As Byte()
        Dim bytes As Byte()
        Dim len As Integer = CheckLength(Me.ReadVarInt())
        bytes = New Byte(len - 1) {}
        ms.Read(bytes, 0, bytes.Length)
        Return bytes
    End Function

    ''' <summary>
    ''' The fixed-width reads take raw bytes in BitConverter's machine byte order, which matches
    ''' the Write methods that use BitConverter.GetBytes.
    ''' </summary>
    Public Function ReadDouble() As Double
        Dim bytes As Byte() = New Byte(7) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToDouble(bytes, 0)
    End Function

    Public Function ReadSingle() As Single
        Dim bytes As Byte() = New Byte(3) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToSingle(bytes, 0)
    End Function

    Public Function ReadInt64() As Long
        Dim bytes As Byte() = New Byte(7) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToInt64(bytes, 0)
    End Function

    Public Function ReadUInt64() As ULong
        Dim bytes As Byte() = New Byte(7) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToUInt64(bytes, 0)
    End Function

    ''' <summary>
    ''' Reads four bytes as a Single and widens it to Decimal, pairing with WriteDecimal, which
    ''' stores the value as a Single.
    ''' </summary>
    Public Function ReadDecimal() As Decimal
        Dim bytes As Byte() = New Byte(3) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToSingle(bytes, 0)
    End Function


    Public Sub WriteInt64(ByVal i As Long)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub
    Public Sub WriteUInt(ByVal i As UInteger)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub
    Public Sub WriteInt16(ByVal i As Int16)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub WriteUInt16(ByVal i As UInt16)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub WriteUInt64(ByVal i As ULong)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub WriteUInt32(ByVal i As UInt32)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        ms.Write(bytes, 0, bytes.Length)
    End Sub
    Public Function ReadUInt32() As UInt32
        Dim bytes As Byte() = New Byte(3) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToUInt32(bytes, 0)
    End Function

    Public Function ReadInt() As Integer
        Dim bytes As Byte() = New Byte(3) {}
        ms.Read(bytes, 0, bytes.Length)
        Return BitConverter.ToInt32(bytes, 0)
    End Function

    ''' <summary>
    ''' The prefix is the UTF-8 byte count, not the character count. For example, a
    ''' two-character string whose characters take two bytes each gets the prefix 4.
    ''' </summary>
    Public Sub WriteString(ByVal str As String)
        If Not String.IsNullOrEmpty(str) Then
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(str)
            Me.WriteVarInt(bytes.Length)
            ms.Write(bytes, 0, bytes.Length)
        Else
            ' A single zero byte is the VarInt encoding of length 0.
            ms.WriteByte(0)
        End If
    End Sub

    ''' <summary>
    ''' Any nonzero byte reads as True; WriteBool only ever writes 1 or 0.
    ''' </summary>
    Public Function readBool() As Boolean
        Return (Not ms.ReadByte() = 0)
    End Function

    Public Sub WriteBool(ByVal b As Boolean)
        If b Then
            ms.WriteByte(1)
        Else
            ms.WriteByte(0)
        End If
    End Sub

    ''' <summary>
    ''' Copies the whole content, whatever the current Position, into a new fixed-size buffer
    ''' positioned at 0, so reading the copy does not move this instance's cursor.
    ''' </summary>
    Public Function clone() As ByteArray
        Dim b As New ByteArray(Me.ms.ToArray())
        b.Position = 0
        Return b
    End Function


    ''' <summary>
    ''' Decodes a little-endian base-128 integer. Each byte adds its low 7 bits at the next
    ''' 7-bit offset, and a byte above 127 means another byte follows. For example, bytes 172
    ''' and 2 give 44 + (2 &lt;&lt; 7) = 300.
    ''' </summary>
    Public Function ReadVarInt() As Integer
        Dim num As Integer = 0, offset As Integer = 0, b As Integer

        Do
            b = ms.ReadByte()
            If b > 127 Then
                b = (b And 127)
                num = num Or (b << offset)
                offset += 7
            Else
                num = num Or (b << offset)
                Exit Do
            End If
        Loop
        Return num


    End Function


    ''' <summary>
    ''' Reinterprets the Integer's bits as UInt32 so negative values shift right without sign
    ''' extension and the loop ends. For example, -1 becomes five bytes, four of 255 and a final
    ''' 15, which ReadVarInt ORs back into -1.
    ''' </summary>
    Public Sub WriteVarInt(ByVal x As Integer)
        Dim data As Byte() = System.BitConverter.GetBytes(x)
        Dim value As UInt32 = System.BitConverter.ToUInt32(data, 0)
        Dim res As UInt32
        Do
            ' Holds the bits left above the low seven. When none remain, this byte is written
            ' without the continuation bit 128 and the loop stops.
            res = CUInt(value >> 7)
            If res > 0 Then
                ms.WriteByte(CByte(((value And 127) Or 128)))
                value = res
            Else
                ms.WriteByte(CByte(((value And 127))))
                Exit Do
            End If
        Loop
    End Sub

    Public Sub WriteInt(ByVal i As Integer)
        Dim b As Byte() = BitConverter.GetBytes(i)
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub WriteDouble(ByVal v As Double)
        Dim data() As Byte = BitConverter.GetBytes(v)
        ms.Write(data, 0, data.Length)
    End Sub

    Public Sub WriteSingle(ByVal v As Single)
        Dim data() As Byte = BitConverter.GetBytes(v)
        ms.Write(data, 0, data.Length)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Only the first call with disposing True disposes the stream; later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ms.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public ReadOnly Property Length As Long
        Get
            Return ms.Length
        End Get
    End Property

    Public Sub Write(buf As Byte(), offset As Integer, ByVal length As Integer)
        ms.Write(buf, offset, length)
    End Sub

    ''' <summary>
    ''' At the end of the stream the underlying ReadByte returns -1, and CByte rejects that with
    ''' an OverflowException.
    ''' </summary>
    Public Function ReadByte() As Byte
        Return CByte(ms.ReadByte())
    End Function

    Public Sub WriteByte(b As Byte)
        ms.WriteByte(b)
    End Sub

    ''' <summary>
    ''' Narrows the value to Single first, so large or very precise Decimal values lose digits;
    ''' the four bytes written match what ReadDecimal reads.
    ''' </summary>
    Public Sub WriteDecimal(ByVal i As Decimal)
        Dim b As Byte() = BitConverter.GetBytes(Convert.ToSingle(i))
        ms.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' Appends the serializer's bytes at the current Position. The ReadObj overloads pass the
    ''' underlying stream, at its current Position, to the serializer.
    ''' </summary>
    Public Sub WriteObj(Of tt)(ByVal x As tt)

        Dim b As Byte() = Bino.Serializer.SerializeObject(x)
        ms.Write(b, 0, b.Length)

    End Sub

    Public Function ReadObj(Of tt)() As tt

        Return Bino.Serializer.DeserializeObject(Of tt)(ms)

    End Function

    Public Function ReadObj(T As Type) As Object

        Return Bino.Serializer.DeserializeObject(ms, T)

    End Function

End Class
