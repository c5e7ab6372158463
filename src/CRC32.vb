''' <summary>
''' Computes the standard CRC-32 (the value zlib's crc32 gives) of a stream's bytes, read from its
''' current position to its end. The unsigned CRC is returned as a signed Integer.
''' </summary>
Public Class CRC32
    Public Function GetCrc32(ByVal objStream As IO.Stream) As Integer
        Dim objCrc As New IO.Hashing.Crc32

        objCrc.Append(objStream)
        Return Buffers.Binary.BinaryPrimitives.ReadInt32LittleEndian(objCrc.GetCurrentHash())
    End Function
End Class
