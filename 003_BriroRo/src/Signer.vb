' Checks signed firmware images for a given application type and CPU architecture. TargetExtension
' maps an architecture to the file extension its images must carry, and ValidateSignature uses it
' before reading anything else. ValidateSignature then recomputes a weighted 32-bit checksum over
' the payload and compares it, along with a fixed marker and a length field, against a 64-byte
' trailer at the end of the file. Each check returns a distinct ERRORS value, so callers can tell
' which check failed.
Imports System.IO
Imports System.Text

Public Class Signer
  Public Enum APP_TYPES
    MONITOR = 2713
    APPLICATION = 17827
    PARAMETERS = 11011
  End Enum

  Public Enum ARQUITECTURES
    UNKNOWN = 0
    STM32F1XX = 3
    STM32F2XX = 7
    STM32F3XX = 13
    STM32F4XX = 19
    AT_MEGA64 = 29
    AT_MEGA128 = 37
    KINETIS_FREESCALE = 43
    LPC2368 = 61
    LPC2468 = 67
    RA6 = 59
    SAME7 = 71
    SAME41 = 73
    SAME42 = 79
    STM32H747 = 83
    STM32MP1 = 89
    ANY = 53
  End Enum

  Public Enum ERRORS
    NO_ERROR = 0
    DEADBEEF_MISSING = 1
    LENGTH_MISSMATCH = 2
    BAD_CHECKSUM = 3
    GENERAL_ERROR = 4
    INVALID_EXTENSION = 5
  End Enum

  ''' <summary>
  ''' Architectures without their own case, such as STM32F4XX or ANY, all map to ".bin".
  ''' </summary>
  Public Shared Function TargetExtension(Target As ARQUITECTURES) As String
    Dim result As String

    Select Case Target
      Case ARQUITECTURES.RA6
        result = ".ra6"
      Case ARQUITECTURES.SAME41
        result = ".sam41"
      Case ARQUITECTURES.SAME42
        result = ".sam42"
      Case ARQUITECTURES.SAME7
        result = ".sam7"
      Case ARQUITECTURES.STM32H747
        result = ".sth7"
      Case ARQUITECTURES.STM32MP1
        result = ".stmp1"
      Case Else
        result = ".bin"
    End Select
    Return result
  End Function

  ''' <summary>
  ''' Expects the file to be the payload followed by a 64-byte trailer: 4 marker bytes, a 4-byte
  ''' length, a 4-byte checksum and 52 bytes of library text. The checks run in that order and stop
  ''' at the first failure.
  ''' </summary>
  Public Shared Function ValidateSignature(AppType As APP_TYPES, CPUType As ARQUITECTURES, File As String) As ERRORS
    Dim fs As New FileStream(File, FileMode.Open, FileAccess.Read)
    Dim reader As New BinaryReader(fs, Encoding.Default)
    Dim info As New FileInfo(File)
    ' The extension is compared without regard to case, so "FW.RA6" passes for RA6. A mismatch
    ' returns before any byte is read.
    If Path.GetExtension(File).ToUpper <> TargetExtension(CPUType).ToUpper Then
      reader.Close()
      Return ERRORS.INVALID_EXTENSION
    End If
    Try
      Dim Offset As Integer = 2
      Dim FileChecksum As ULong = AppType
      Dim Tarch As Integer = CType(CPUType, Integer)
      Dim i As ULong
      ' Sums (byte + 2) * (index + architecture value) over every byte except the last 64. The sum
      ' starts at the app type value. Example: an APPLICATION image for STM32F1XX whose first byte
      ' is 16 gives 18 * 3 = 54, so the running sum becomes 17827 + 54 = 17881.
      While (i <= info.Length - 64 - 1)
        Dim c As UInteger = reader.ReadByte() + Offset
        Dim s As UInteger = i + Tarch
        Dim t As ULong = CULng(c) * s
        ' Both the product and the running sum are kept modulo 2^32, so the result matches an
        ' unsigned 32-bit accumulator that wraps on overflow.
        Dim int32t As ULong = t Mod (System.Convert.ToUInt64(UInt32.MaxValue) + 1)
        FileChecksum += int32t
        FileChecksum = FileChecksum Mod (0 + UInt32.MaxValue + 1)
        i += 1
      End While

      Dim b1 As Byte = reader.ReadByte
      Dim b2 As Byte = reader.ReadByte
      Dim b3 As Byte = reader.ReadByte
      Dim b4 As Byte = reader.ReadByte

      ' The marker must sit immediately after the checksummed bytes. Any of the four bytes
      ' differing fails the check.
      If b1 <> &HDE Or b2 <> &HAD Or b3 <> &HBE Or b4 <> &HEF Then
        Return ERRORS.DEADBEEF_MISSING
      End If

      ' BitConverter reads the four bytes in the machine's byte order. The stored length must
      ' equal the payload size, that is, the file size minus the 64-byte trailer.
      Dim FileLen As UInt32 = BitConverter.ToUInt32({reader.ReadByte, reader.ReadByte, reader.ReadByte, reader.ReadByte}.ToArray, 0)

      If FileLen <> info.Length - 64 Then
        Return ERRORS.LENGTH_MISSMATCH
      End If
      ' A file that ends early makes ReadByte throw EndOfStreamException. The Catch turns that
      ' into GENERAL_ERROR.
      Dim ManualChecksum As UInt32 = BitConverter.ToUInt32({reader.ReadByte, reader.ReadByte, reader.ReadByte, reader.ReadByte}.ToArray, 0)
      If ManualChecksum <> FileChecksum Then
        Return ERRORS.BAD_CHECKSUM
      End If

      ' Reads the remaining 52 trailer bytes as text with NULs stripped. This completes the 4 + 4
      ' + 4 + 52 = 64 trailer bytes.
      Dim LibBuffer As New List(Of Byte)
      For index = 0 To 51
        LibBuffer.Add(reader.ReadByte())
      Next
      Dim [Lib] As String = Encoding.Default.GetString(LibBuffer.ToArray).Replace(vbNullChar, "")
      Return ERRORS.NO_ERROR
    Catch ex As Exception
      reader.Close()
      Return ERRORS.GENERAL_ERROR
    Finally
      reader.Close()
    End Try
  End Function
End Class
