Imports System.IO
''' <summary>
''' Checks a firmware image whose last 64 bytes form a trailer. The trailer holds four fixed marker
''' bytes, four reserved bytes, a four-byte checksum over all preceding bytes, and 52 bytes of
''' '#'-separated text that is read back into Filename, Version and Product.
''' </summary>
Public Class FileSigner
    Private AppTypes() As String = {"MONITOR", "APPLICATION", "PARAMETERS"}
    Private Architecture() As String = {"STM32F1XX", "STM32F2XX", "STM32F3XX", "STM32F4XX", "AT-MEGA64", "AT-MEGA128", "KINETIS-FREESCALE", "LPC2368", "LPC2468", "ANY"}
    Private OffsetApp() As Integer = {2713, 17827, 11011}
    ''' <summary>
    ''' Paired by position with Architecture in the constructor; the chosen value is added to each
    ''' byte position in the checksum.
    ''' </summary>
    Private OffsetArch() As Integer = {3, 7, 13, 19, 29, 37, 43, 61, 67, 53}
    Private OffsetPosition As Integer
    Private dicArchitectures As New Dictionary(Of String, Integer)
    Public Property AppType As String
    Public Property Architect As String
    Public Property Version As String
    Public Property Product As String
    Public Property Filename As String
    Sub New()
        For i = 0 To Architecture.Length - 1
            dicArchitectures.Add(Architecture(i), OffsetArch(i))
        Next
    End Sub

    Public Function ValidateSignature(ByVal AppType As String, ByVal CPUType As String, ByVal File As String) As Boolean
        ' Opened outside the Try, so a missing or locked file throws instead of returning False.
        Dim st As New IO.FileStream(File, IO.FileMode.Open, IO.FileAccess.Read)
        Dim Sr As New IO.BinaryReader(st, Text.Encoding.Default)
        Dim FileVars As New IO.FileInfo(File)
        Dim CheckSum As UInt64
        Dim Increment As Integer = 2
        Try


            ' An unknown AppType gives index -1 and an unknown CPUType a missing key; both throw
            ' inside the Try and return False.
            CheckSum = CULng(OffsetApp(Array.IndexOf(Of String)(AppTypes, AppType)))
            OffsetPosition = dicArchitectures(CPUType)
            ' Each body byte adds (byte + 2) * (position + architecture offset), and the sum is
            ' kept within 32 bits. For example, MONITOR on STM32F1XX starts at 2713, and a first
            ' byte of 16 adds 18 * 3 = 54, giving 2767.
            For i As Long = 0 To FileVars.Length - 64 - 1
                Dim FileByte As Byte = Sr.ReadByte()
                Dim X As UInt32 = Convert.ToUInt32((CULng(FileByte) + Increment))
                Dim Y As UInt32 = Convert.ToUInt32((CULng(i) + OffsetPosition))
                CheckSum = Convert.ToUInt64((CheckSum + (X * Y Mod 4294967296)))
                CheckSum = Convert.ToUInt64((CheckSum Mod 4294967296))
            Next
            Dim a As Byte = Sr.ReadByte()
            Dim b As Byte = Sr.ReadByte()
            Dim c As Byte = Sr.ReadByte()
            Dim d As Byte = Sr.ReadByte()
            ' The marker bytes must match exactly; a file shorter than 64 bytes fails here on
            ' reading past the end.
            If a <> 222 Then Return False
            If b <> 173 Then Return False
            If c <> 190 Then Return False
            If d <> 239 Then Return False
            Dim Reserved As Byte = Sr.ReadByte()
            Reserved = Sr.ReadByte()
            Reserved = Sr.ReadByte()
            Reserved = Sr.ReadByte()
            Dim mylist As List(Of Byte) = New List(Of Byte)
            mylist.Add(Sr.ReadByte())
            mylist.Add(Sr.ReadByte())
            mylist.Add(Sr.ReadByte())
            mylist.Add(Sr.ReadByte())
            ' The stored checksum is read in the platform's byte order, which is little-endian on
            ' common hardware.
            Dim Checksum2 As UInt32 = BitConverter.ToUInt32(mylist.ToArray, 0)
            If Checksum2 <> CheckSum Then Return False
            mylist = New List(Of Byte)
            For i As Integer = 0 To 51
                mylist.Add(Sr.ReadByte())
            Next
            ' NUL padding is removed before splitting, so "app.bin#1.2#X" sets all three
            ' properties; with fewer parts, Version and Product keep their earlier values.
            Dim text As String = System.Text.Encoding.Default.GetString(mylist.ToArray)
            text = text.Replace(vbNullChar, "")
            Dim Parser() As String = text.Split(CChar("#"))
            Me.Filename = Parser(0)
            If Parser.Count >= 2 Then Me.Version = Parser(1)
            If Parser.Count = 3 Then Me.Product = Parser(2)
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Closing the reader also closes the file stream, on every path through the Try.
            Sr.Close()
        End Try
    End Function
End Class
