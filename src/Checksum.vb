Namespace GalvaRa
Public Class Checksum

    ''' <summary>
    ''' implements the standard CRC-32 with a lookup table:
    ''' CRC32 = 0xffffffff
    ''' For each byte in the file
    ''' CRC32 = (CRC32 SHIFTED RIGHT BY 8 BITS) ^ CRC32_TABLE_VALUE( 0xff LOGICAL AND (CRC32 ^ byte) )
    ''' CRC32 = CRC32 XOR 0xffffffff
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    Public Shared Function ComputeCRC32Checksum(bytes() As Byte) As UInt32

        Dim uiChecksum As UInt32 = &HFFFFFFFFUI
        For iIndex = 0 To bytes.Length - 1
            ' And binds tighter than Xor, so the index is the low byte of the running value Xor
            ' the input byte, always 0 to 255.
            uiChecksum = (uiChecksum >> 8) Xor mauiCRC32Table(CType(uiChecksum And 255UI Xor bytes(iIndex), Byte))
        Next

        ' Final inversion; an empty array returns 0.
        Return Not uiChecksum

    End Function

    Private Shared mauiCRC32Table() As UInt32
    Shared Sub New()
        ' Reflected polynomial, so bits are consumed low bit first with right shifts.
        Dim uiPolynomialCRC32 As UInt32 = &HEDB88320UI
        Dim uiCRC As UInt32 = 0
        ReDim mauiCRC32Table(255)

        For uiIndex As UInt32 = 0 To mauiCRC32Table.Length - 1

            uiCRC = uiIndex
            For uiInnerIndex As Integer = 8 To 1 Step -1

                If (uiCRC And &H1UI) = 1UI Then
                    uiCRC = (uiCRC >> 1) Xor uiPolynomialCRC32
                Else
                    uiCRC >>= 1
                End If

            Next

            mauiCRC32Table(uiIndex) = uiCRC

        Next

    End Sub

End Class
End Namespace
