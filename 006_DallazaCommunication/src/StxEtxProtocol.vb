' Frames a byte message for sending as STX, payload, 16-bit CRC and ETX, and decodes such frames
' back into the payload. Any payload or CRC byte found in the mask list (STX, ETX, DLE and any
' extras given by the caller) is sent as DLE followed by the byte with bit 7 set. DecodeMessage
' strips those escapes, recomputes the CRC over the payload with the same polynomial and seed and,
' on a match, copies the payload and keeps its first byte as RxPacketId. Both directions use the
' values fixed at construction, so the two ends must be built alike.
Option Strict On
Option Explicit On
<CLSCompliant(False)>
Public Class StxEtxProtocol
    Private Const STX As Byte = 2  ' Start of text
    Private Const ETX As Byte = 3  ' End of text
    Private Const DLE As Byte = &H10
    Private _Polynomial As UInt16
    Private _Seed As UInt16
    ''' <summary>
    ''' Bytes that must never appear raw between STX and ETX; the constructor may add more entries.
    ''' </summary>
    Private _ToMask() As Byte = {STX, ETX, DLE}
    Private _RxPacketid As Byte
    ''' <summary>
    ''' Extras are appended after the three fixed bytes, and Nothing adds none; because decoding
    ''' restores an escaped byte by clearing bit 7, extras must be below &amp;H80 to come back
    ''' unchanged.
    ''' </summary>
    Public Sub New(ByVal poly As UInt16, ByVal seed As UInt16, ByVal others_to_mask() As Byte)
        _Polynomial = poly
        _Seed = seed
        If others_to_mask IsNot Nothing Then
            Dim start_outer As Int32 = _ToMask.Length
            ReDim Preserve _ToMask(_ToMask.Length + others_to_mask.Length - 1)
            For i As Int32 = 0 To others_to_mask.Length - 1
                _ToMask(start_outer) = others_to_mask(i)
                start_outer += 1
            Next
        End If
    End Sub

    Public ReadOnly Property RxPacketId As Byte
        Get
            Return _RxPacketid
        End Get
    End Property

    Private Function IsToMask(ByVal val As Byte) As Boolean
        Dim ret As Boolean = False
        For i As Int32 = 0 To _ToMask.Length - 1
            If val = _ToMask(i) Then
                ret = True
                Exit For
            End If
        Next
        Return ret
    End Function

    Public Function EncodeMessage(ByVal msg() As Byte) As Byte()

        ' Worst case is every payload byte and both CRC bytes escaped: 2n + 6 bytes, which fits in
        ' the 2n + 11 elements allocated.
        Dim buffer() As Byte = New Byte(msg.Length * 2 + 10) {} 'Worst case
        Dim pos As Int32 = 1
        Dim to_send_byte As Byte = 0
        Dim crc As UInt16 = CRC16.Calculate(msg, msg.Length, _Polynomial, _Seed)

        CRC16.Calc(msg, msg.Length, _Seed)
        buffer(0) = STX

        For i As Int32 = 0 To msg.Length - 1
            to_send_byte = msg(i)
            ' Example: payload byte &H02 (STX) goes out as &H10 followed by &H82.
            If IsToMask(to_send_byte) Then
                buffer(pos) = DLE
                pos += 1
                to_send_byte = CByte(to_send_byte Or &H80)
            End If
            buffer(pos) = to_send_byte
            pos += 1
        Next
        'crc
        to_send_byte = CByte(crc And &HFF)
        ' The CRC goes low byte first and is escaped the same way as payload bytes.
        If IsToMask(to_send_byte) Then
            buffer(pos) = DLE
            pos += 1
            to_send_byte = CByte(to_send_byte Or &H80)
        End If
        buffer(pos) = to_send_byte
        pos += 1
        to_send_byte = CByte(crc >> 8)
        If IsToMask(to_send_byte) Then
            buffer(pos) = DLE
            pos += 1
            to_send_byte = CByte(to_send_byte Or &H80)
        End If
        buffer(pos) = to_send_byte
        pos += 1

        buffer(pos) = ETX

        ' Trims the buffer to pos + 1 bytes so that ETX is the last element.
        ReDim Preserve buffer(pos)
        Return buffer
    End Function

    ''' <summary>
    ''' decoded must be allocated by the caller with room for the payload; the method never resizes
    ''' it, and on any failure it returns False and leaves decoded_len unchanged.
    ''' </summary>
    Public Function DecodeMessage(ByVal msg() As Byte, ByVal len As Int32, ByRef decoded() As Byte, ByRef decoded_len As Int32) As Boolean

        Dim ret As Boolean = False

        ' Rejects input shorter than 5 bytes, lengths past the array, or a frame not starting with
        ' STX at index 0 and ending with ETX at index len-1.
        If msg Is Nothing OrElse len < 5 OrElse len > msg.Length OrElse msg(0) <> STX OrElse msg(len - 1) <> ETX Then Return False
        ' Unescaped data never exceeds the len - 2 bytes between STX and ETX, so len + 2 elements
        ' is enough.
        Dim n_decoded(len + 1) As Byte
        Dim j As Int32 = 0
        Dim prec As Boolean = False
        Dim i As Int32 = 1
        While i < len - 1
            Dim to_elab As Byte = msg(i)
            i += 1
            ' A DLE is dropped and marks the next byte, whose bit 7 is then cleared, for example
            ' &H10 &H83 becomes &H03.
            If to_elab = DLE Then
                prec = True
            Else
                If prec Then
                    to_elab = CByte(to_elab And &H7F)
                End If
                prec = False
                n_decoded(j) = to_elab
                j += 1
            End If
        End While

        ' The last two decoded bytes are the CRC, so fewer than two means there is no frame, and
        ' the payload is j - 2 bytes long.
        If j < 2 OrElse decoded Is Nothing OrElse decoded.Length < j - 2 Then Return False

        Dim crc_to_verify As UInt16 = CRC16.Calculate(n_decoded, j - 2, _Polynomial, _Seed)
        ' Rebuilds the CRC with the low byte first, as EncodeMessage wrote it: &H34 then &H12
        ' gives &H1234.
        If CType(n_decoded(j - 1) * 256US, UInt16) + CType(n_decoded(j - 2), UInt16) = crc_to_verify Then
            For i = 0 To j - 3
                decoded(i) = n_decoded(i)
            Next
            decoded_len = j - 2

            ' RxPacketId changes only when a frame passes the CRC check.
            If decoded.Length > 0 Then
                _RxPacketid = decoded(0)
            End If
            ret = True
        End If
        Return ret
    End Function

End Class
