' Fills and reads fixed-size frames in the shared SerialNative buffers: padding a range, measuring
' a range without its trailing pad bytes, byte-sum checksums, and building and sending fixed
' end-of-batch and cancel frames.
Namespace App.Encoding
    Friend Module TableBuilder

        Friend Sub PadRange(ByVal startIndex As Integer, ByVal count As Integer)
            Dim c As Integer

            For c = 0 To count - 1
                ' Writes the pad value 26 into ReceiveBuffer, the same value UnpaddedLength strips
                ' from TransmitBuffer.
                SerialNative.ReceiveBuffer(startIndex + c) = 26
            Next
        End Sub

        Friend Function UnpaddedLength(ByVal length As Integer) As Object
            Dim c As Integer
            Dim d As Integer

            ' Scans from TransmitBuffer index 2+length down to index 3; the first non-26 byte
            ' fixes the length, so length 4 with bytes X,Y,26,26 gives 2, and all-pad data leaves
            ' d at 0.
            For c = 0 To length - 1
                If SerialNative.TransmitBuffer(2 + length - c) <> 26 Then
                    d = length - c
                    Exit For
                End If
            Next

            UnpaddedLength = d
        End Function

        Friend Sub SendEndOfBatch()
            SerialNative.ReceiveBuffer(0) = 1
            SerialNative.ReceiveBuffer(1) = 0
            SerialNative.ReceiveBuffer(2) = 255
            Dim c As Int16

            For c = 0 To 127
                SerialNative.ReceiveBuffer(c + 3) = 0
            Next
            ' Three header bytes, 128 zero data bytes, and the CRC at 131–132, high byte first,
            ' give a 133-byte frame.
            SerialNative.ComputeCrc16(3, 128, False)

            SerialNative.ReceiveBuffer(131) = SerialNative.CrcHighByte
            SerialNative.ReceiveBuffer(132) = SerialNative.CrcLowByte

            SerialNative.WriteChunks(0, 133)
        End Sub

        Friend Function ComputeChecksum(ByVal startIndex As Integer, ByVal count As Integer, ByVal useTransmitBuffer As Boolean) As Byte
            Dim i As Integer
            Dim sum As Int32

            For i = 0 To count - 1
                If useTransmitBuffer = False Then
                    sum = sum + SerialNative.ReceiveBuffer(startIndex + i)
                Else
                    sum = sum + SerialNative.TransmitBuffer(startIndex + i)
                End If
            Next i

            ' Summing into Int32 avoids Byte overflow, so 200+100=300 returns 44.
            ComputeChecksum = sum Mod 256
        End Function

        Friend Sub SendCancelSequence()
            Dim c As Integer

            For c = 0 To 2 ' Bytes 0 through 2
                SerialNative.ReceiveBuffer(c) = 24
            Next

            For c = 0 To 2 ' Bytes 3 through 5
                SerialNative.ReceiveBuffer(3 + c) = 8
            Next

            ' Sends three 24 bytes followed by three 8 bytes.
            SerialNative.WriteChunks(0, 6)
        End Sub
    End Module
End Namespace
