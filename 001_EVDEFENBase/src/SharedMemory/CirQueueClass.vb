Namespace SharedMemory

    ''' <summary>
    ''' A circular queue of length-prefixed messages kept in shared memory.
    ''' The header holds the head and tail offsets of the queue.
    ''' </summary>
    Public Class CirQueueClass
        Inherits MemClass

        ''' <summary>
        ''' Head and tail are byte offsets into the data area, which starts after the 8-byte header;
        ''' every data access adds HEADER_SIZE.
        ''' </summary>
        Private Const HEAD_OFFSET As Integer = 0
        Private Const TAIL_OFFSET As Integer = 4
        Private Const HEADER_SIZE As Integer = 8

        Protected Sub New(ByVal name As String)
            ' Size 0 with Connect attaches to an already created queue; the header found there is
            ' used as is.
            MyBase.New(0, name, MemClass.ConnectType.Connect)
        End Sub

        Protected Sub New(ByVal size As Integer, ByVal name As String)
            ' The header is added to the requested size, so the data area holds exactly size
            ' bytes.
            MyBase.New(size + HEADER_SIZE, name, MemClass.ConnectType.Create)
            If ExpectedError = MemClass.ExpectedErrorTypes.None Then
                ' Head and tail both 0 mark an empty queue; both are written before Unlock is
                ' called.
                WriteHeaderInt(0, HEAD_OFFSET)
                If Disposed Then
                    Throw New TGException("New(): We shouldn't be disposed as the result of a Write")
                End If
                WriteHeaderInt(0, TAIL_OFFSET)
                If Disposed Then
                    Throw New TGException("New(): We shouldn't be disposed as the result of a Write")
                End If
                Unlock()
            End If
        End Sub

        Protected Sub GetQueueMetrics(ByRef head As Integer, ByRef tail As Integer, ByRef freeSpace As Integer, ByRef usedSpace As Integer)
            If Disposed Then
                Return
            End If
            If Not IsLocked() Then
                Throw New TGException("NuCirQueueClass.vb: GetQueueMetrics(): shared mem is not locked")
            End If
            head = ReadHeaderInt(HEAD_OFFSET)
            tail = ReadHeaderInt(TAIL_OFFSET)
            ' When the tail has wrapped below the head, used space counts around the end: with 100
            ' bytes, head 90 and tail 10 give 100 - 80 = 20.
            If tail >= head Then
                usedSpace = tail - head
            Else
                usedSpace = AvailableSize() - (head - tail)
            End If
            ' One byte is always left free so that head equal to tail can only mean empty, never
            ' full; an empty 100-byte queue reports 99 free.
            freeSpace = AvailableSize() - usedSpace - 1
        End Sub

        Protected Function GetUsedSpace() As Integer
            If Disposed Then
                Return 0
            End If
            Dim freeSpace, head, tail, usedSpace As Integer
            GetQueueMetrics(head, tail, freeSpace, usedSpace)
            Return usedSpace
        End Function

        Protected Shadows Function AvailableSize() As Integer
            If Disposed Then
                Return 0
            End If
            ' Shadows the base size so callers see only the data capacity, without the header.
            Return MyBase.AvailableSize - HEADER_SIZE
        End Function

        Protected Sub WriteInt(ByVal value As Integer, ByRef offset As Integer)
            If Disposed Then
                Return
            End If
            If Not IsLocked() Then
                Throw New TGException("NuCirQueueClass.vb: WriteInt(): shared mem is not locked")
            End If
            Dim bytes(3) As Byte
            ' Big-endian: the most significant byte goes first, so 258 is stored as 0, 0, 1, 2.
            bytes(0) = CByte((value >> 24) And 255L)
            bytes(1) = CByte((value >> 16) And 255L)
            bytes(2) = CByte((value >> 8) And 255L)
            bytes(3) = CByte((value >> 0) And 255L)
            Dim bytesWritten As Integer
            Write(bytes, 4, bytesWritten, offset + HEADER_SIZE, 0)
            If Disposed Then
                Return
            End If
            offset += bytesWritten
            ' A short write means the end of the data area was reached; the remaining bytes go to
            ' its start, and offset becomes the count written there.
            If bytesWritten < 4 Then
                Dim bytesLeft As Integer = 4 - bytesWritten
                Write(bytes, bytesLeft, bytesWritten, HEADER_SIZE, bytesWritten)
                If Disposed Then
                    Return
                End If
                offset = bytesWritten
                If bytesWritten <> bytesLeft Then
                    Throw New TGException("NuCirQueueClass.vb: WriteInt(): There's not enough room to store a single Int")
                End If
            ElseIf bytesWritten > 4 Then
                Throw New TGException("NuCirQueueClass.vb: WriteInt(): bytesWritten > 4")
            End If
        End Sub

        Protected Function ReadInt(ByRef offset As Integer) As Integer
            If Disposed Then
                Return 0
            End If
            If Not IsLocked() Then
                Throw New TGException("NuCirQueueClass.vb: ReadInt(): shared mem is not locked")
            End If
            Dim bytes(3) As Byte
            Dim bytesRead As Integer
            Read(bytes, 4, bytesRead, offset + HEADER_SIZE, 0)
            offset += bytesRead
            Dim value As Integer
            ' Mirrors the wrap in WriteInt: the missing bytes are read from the start of the data
            ' area into the rest of the array.
            If bytesRead < 4 Then
                Dim bytesLeft As Integer = 4 - bytesRead
                Read(bytes, bytesLeft, bytesRead, HEADER_SIZE, bytesRead)
                offset = bytesRead
                If bytesRead <> bytesLeft Then
                    Throw New TGException("NuCirQueueClass.vb: ReadInt(): Could not read the right number of bytes")
                End If
            ElseIf bytesRead > 4 Then
                Throw New TGException("NuMemClass.vb: ReadInt(): bytesRead > 4")
            End If
            ' Rebuilds the big-endian value by shifting in one byte at a time, so it reverses
            ' WriteInt exactly.
            value = 0
            value = CInt(bytes(0) And 255L)
            value <<= 8
            value += CInt(bytes(1) And 255L)
            value <<= 8
            value += CInt(bytes(2) And 255L)
            value <<= 8
            value += CInt(bytes(3) And 255L)
            Return value
        End Function

        Protected Overloads Function Write(ByRef buffer() As Byte, ByVal bytesToWrite As Integer) As Boolean
            If Disposed Then
                Return False
            End If
            If Not IsLocked() Then
                Throw New TGException("NuCirQueueClass.vb: Write(): shared mem is not locked")
            End If
            If buffer.Length < bytesToWrite Then
                Throw New TGException("NuCirQueueClass.vb: Write(): we're trying to write more bytes than we have in our buffer")
            End If
            Dim bytesWritten, freeSpace, head, tail, usedSpace As Integer
            GetQueueMetrics(head, tail, freeSpace, usedSpace)
            ' The 4-byte length prefix needs room too; if it does not fit, ExpectedError is set
            ' and nothing in the queue changes.
            If bytesToWrite + 4 > freeSpace Then
                ExpectedError = MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation
                Return False
            End If
            ' Advances the local tail past the prefix, wrapping if needed, so the payload starts
            ' right after it.
            WriteInt(bytesToWrite, tail)
            If Disposed Then
                Return False
            End If
            Write(buffer, bytesToWrite, bytesWritten, tail + HEADER_SIZE, 0)
            If Disposed Then
                Return False
            End If
            tail += bytesWritten
            ' Example with 100 bytes, head 50, tail 90 and a 12-byte message: the prefix fills 90
            ' to 93, six bytes go to 94 to 99, the other six to 0 to 5, and tail ends at 6.
            If bytesWritten < bytesToWrite Then
                bytesToWrite -= bytesWritten
                Write(buffer, bytesToWrite, bytesWritten, HEADER_SIZE, bytesWritten)
                If Disposed Then
                    Return False
                End If
                tail = bytesWritten
                If bytesWritten <> bytesToWrite Then
                    Throw New TGException("NuCirQueueClass.vb: Write(): There's not enough room to store a this data")
                End If
            ElseIf bytesWritten > bytesToWrite Then
                Throw New TGException("NuCirQueueClass.vb: Write(): bytesWritten > BytesToWrite")
            End If
            ' The new tail is stored only after prefix and payload are in place, so the header
            ' does not point past data that is still missing.
            WriteHeaderInt(tail, TAIL_OFFSET)
            If Disposed Then
                Return False
            End If
            Return True
        End Function

        Protected Overloads Function Read(ByRef buffer() As Byte, ByVal removeFromQueue As Boolean) As Boolean
            If Disposed Then
                Return False
            End If
            If Not IsLocked() Then
                Throw New TGException("NuCirQueueClass.vb: Read(): shared mem is not locked")
            End If
            Dim bytesRead, bytesToRead, freeSpace, head, tail, usedSpace As Integer
            GetQueueMetrics(head, tail, freeSpace, usedSpace)
            If usedSpace < 4 Then
                ExpectedError = MemClass.ExpectedErrorTypes.InsufficientUsedMemoryForOperation
                Return False
            End If
            bytesToRead = ReadInt(head)
            ' A length that is negative or longer than the bytes after the prefix means the stored
            ' data does not form a message, so it throws.
            If bytesToRead < 0 OrElse bytesToRead > usedSpace - 4 Then
                Throw New TGException("NuCirQueueClass.vb: Read(): message length does not fit the data in the queue")
            End If
            ' The caller's array is replaced by a new one of exactly the message length; a 0-byte
            ' message gives an empty array.
            buffer = New Byte(bytesToRead - 1) {}
            Read(buffer, bytesToRead, bytesRead, head + HEADER_SIZE, 0)
            head += bytesRead
            If bytesRead < bytesToRead Then
                bytesToRead -= bytesRead
                Read(buffer, bytesToRead, bytesRead, HEADER_SIZE, bytesRead)
                head = bytesRead
                If bytesRead <> bytesToRead Then
                    Throw New TGException("NuCirQueueClass.vb: Read(): Could not read the right number of bytes")
                End If
            ElseIf bytesRead > bytesToRead Then
                Throw New TGException("NuCirQueueClass.vb: Read(): bytesRead > bytesToRead")
            End If
            ' Without removal the head is left as it was, so the same message can be read again;
            ' this makes the call a peek.
            If removeFromQueue Then
                WriteHeaderInt(head, HEAD_OFFSET)
            End If
            Return True
        End Function

    End Class

End Namespace
