' Computes the standard CRC-32 checksum. The shared constructor fills a 256-entry lookup table
' once before first use, and ComputeChecksum walks the input bytes, folding in one byte per step
' through the table.
Imports Cylaza.Sysatro.RestAPI
Namespace Global.Cylaza.Sysatro.PaymentGateways
Public Class Crc32
    'http://stackoverflow.com/questions/2587766/how-is-a-crc32-checksum-calculated
    Dim Shared table(255) As UInt32
    Shared Sub New()
        Const poly As UInt32 = &HEDB88320UI
        Dim temp As UInt32 = 0
        Dim idx = 0
        For idx = 0 To table.Length - 1
            temp = CType(idx, UInt32)
            Dim j As Integer = 8

            ' Runs eight times, once per bit, shifting right and XORing in poly whenever the low
            ' bit is set.
            Do
                If (temp And 1UI) = 1 Then
                    temp = CType((temp >> 1) Xor poly, UInt32)
                Else
                    temp >>= 1
                End If
                j = j - 1
            Loop While j >= 1
            table(idx) = temp
        Next
    End Sub

    Public Shared Function ComputeChecksum(ByVal bytes As Byte()) As UInt32
        Dim crc = &HFFFFFFFFUI
        Dim idx = 0
        Dim index = 0
        For idx = 0 To bytes.Length - 1
            index = (((crc) And &HFF) Xor bytes(idx))
            crc = (crc >> 8) Xor table(index)
        Next
        ' The final inversion undoes the all-ones starting value, so an empty array returns 0.
        Return Not crc
    End Function
End Class
End Namespace
