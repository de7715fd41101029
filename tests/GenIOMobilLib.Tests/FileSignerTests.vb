Imports System.IO
Imports GenIOMobilLib
Imports Xunit

Public Class FileSignerTests

    ''' <summary>
    ''' Payload, then the 64-byte trailer: DE AD BE EF, 4 reserved bytes, the checksum (u32 little
    ''' endian) and 52 bytes of "name#version#product". APPLICATION seeds 17827, STM32F4XX offsets 19.
    ''' </summary>
    Private Shared Function Signed(payload As Byte()) As Byte()
        Dim sum As ULong = 17827
        For i = 0 To payload.Length - 1
            sum = (sum + CULng(payload(i) + 2) * CULng(i + 19)) Mod 4294967296UL
        Next
        Dim name = Text.Encoding.ASCII.GetBytes("galroro_f#1.4.2#EM")
        Dim trailer(63) As Byte
        trailer(0) = &HDE : trailer(1) = &HAD : trailer(2) = &HBE : trailer(3) = &HEF
        BitConverter.GetBytes(CUInt(sum)).CopyTo(trailer, 8)
        name.CopyTo(trailer, 12)
        Return payload.Concat(trailer).ToArray()
    End Function

    <Fact>
    Public Sub SignedFilePassesAndTamperedOrUnsignedFails()
        Dim payload = Enumerable.Range(0, 5000).Select(Function(i) CByte((i * 7) And &HFF)).ToArray()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, Signed(payload))
        Dim signer As New FileSigner
        Assert.True(signer.ValidateSignature("APPLICATION", "STM32F4XX", file))
        Assert.Equal("galroro_f", signer.Filename)
        Assert.Equal("1.4.2", signer.Version)
        Assert.Equal("EM", signer.Product)
        ' The same file checked for another architecture has the wrong checksum.
        Assert.False(New FileSigner().ValidateSignature("APPLICATION", "STM32F1XX", file))

        Dim tampered = Signed(payload)
        tampered(100) = CByte(tampered(100) Xor 1)
        IO.File.WriteAllBytes(file, tampered)
        Assert.False(New FileSigner().ValidateSignature("APPLICATION", "STM32F4XX", file))

        IO.File.WriteAllBytes(file, payload)
        Assert.False(New FileSigner().ValidateSignature("APPLICATION", "STM32F4XX", file))
        IO.File.Delete(file)
    End Sub
End Class
