' Builds the byte packets that upload a local file in 2048-byte pages under command byte 119, and
' checks the replies. A profile file of key="value" lines supplies the local path, remote path,
' file name, compression and version. GetFileInfo reads that profile and produces the file-info
' packet, along with the length and page count that GetDataBlock then relies on. Each GetDataBlock
' call reads the next page, adds its bytes to a running checksum and advances Progress, opening
' the file on the first page and closing it after the last. Confirmation, update and
' version-request packets are built separately, and the two Validate functions check replies.
Imports System.IO

Public Class LinuxUpdater
    Public UpdState As UPD_STATE
    Private _LocalPath As String
    Public Property LocalPath() As String
        Get
            Return _LocalPath
        End Get
        Set(value As String)
            _LocalPath = value
        End Set
    End Property

    Private _RemotePath As String
    Public Property RemotePath() As String
        Get
            Return _RemotePath
        End Get
        Set(value As String)
            _RemotePath = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Private _FileLength As Integer
    Public Property FileLength() As Integer
        Get
            Return _FileLength
        End Get
        Set(value As Integer)
            _FileLength = value
        End Set
    End Property

    Private _Compression As COMPRESSION_TYPES
    Public Property Compression() As COMPRESSION_TYPES
        Get
            Return _Compression
        End Get
        Set(value As COMPRESSION_TYPES)
            _Compression = value
        End Set
    End Property

    Private _FileVersion As String
    Public Property FileVersion() As String
        Get
            Return _FileVersion
        End Get
        Set(value As String)
            _FileVersion = value
        End Set
    End Property

    Private _FullFileName As String
    Public Property FullFileName() As String
        Get
            Return _FullFileName
        End Get
        Set(value As String)
            _FullFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Page count set by GetFileInfo: the file length divided by 2048, rounded up.
    ''' </summary>
    Private _Pages As UInt16
    Public Property Pages() As UInt16
        Get
            Return _Pages
        End Get
        Set(value As UInt16)
            _Pages = value
        End Set
    End Property

    Private _FirmwareSent As Boolean
    Public Property FirmwareSent() As Boolean
        Get
            Return _FirmwareSent
        End Get
        Set(value As Boolean)
            _FirmwareSent = value
        End Set
    End Property

    ''' <summary>
    ''' Zero-based index of the next page to send; GetDataBlock treats 0 as the start and opens the
    ''' file again.
    ''' </summary>
    Private _Progress As UInt16
    Public Property Progress() As UInt16
        Get
            Return _Progress
        End Get
        Set(value As UInt16)
            _Progress = value
        End Set
    End Property

    Private _Profile As String
    Public Property Profile() As String
        Get
            Return _Profile
        End Get
        Set(value As String)
            _Profile = value
        End Set
    End Property

    Private _Model As UPD_MODELS = UPD_MODELS.DORRERIX318
    Public Property Model() As UPD_MODELS
        Get
            Return _Model
        End Get
        Set(value As UPD_MODELS)
            _Model = value
        End Set
    End Property

    Private _RequestedFileVersion As String
    Public Property RequestedFileVersion() As String
        Get
            Return _RequestedFileVersion
        End Get
        Set(value As String)
            _RequestedFileVersion = value
        End Set
    End Property

    Private Br As BinaryReader
    Private Fs As FileStream
    ''' <summary>
    ''' Running sum of every data byte read so far, modulo 2^32. GetFileInfo and OpenFirmware reset
    ''' it, and data confirmation requests send it.
    ''' </summary>
    Private ChkFile As UInt32 = 0
    Private DataBlock As List(Of Byte)
    ''' <summary>
    ''' Command byte at the front of every outgoing packet; a subcommand from LINUX_UPLOAD_COMANDS
    ''' follows it.
    ''' </summary>
    Private Const LINUX_UPLOAD As Byte = 119

    Private Const DEFAULT_PAGE_SIZE As Int32 = 2048
    Private Const ACK As Byte = 6
    Private Const NACK As Byte = 21

    Enum UPD_STATE
        PUBLISH_FINFO
        CONFIRM_FINFO
        CONFIRM_FINFO_NEXT
        CONFIRM_PACKET
        CONFIRM_PACKET_NEXT
        FINISHED
    End Enum

    Enum COMPRESSION_TYPES As Byte
        PLAIN = 0
        GZ = 1
    End Enum

    Public Enum UPD_MODELS
        DORRERIX318
    End Enum

    Enum LINUX_UPLOAD_COMANDS As Byte
        FILE_INFO = 1
        FILE_DATA = 2
        FILE_UPDATE = 3
        FILE_VERSION_REQ = 4
        ''' <summary>
        ''' Each reply code is 0x80 plus its request code, so 0x84 answers 4 and 0x85 answers 5.
        ''' </summary>
        FILE_VERSION_RES = &H84
        CONFIRM_REQ = 5
        CONFIRM_RES = &H85
    End Enum


    ''' <summary>
    ''' Parses the profile into the properties and returns True. On any failure, such as a missing
    ''' file or a line without '=', it logs and returns False. Every value except compression loses
    ''' its first and last character, so filename="fw.bin" yields fw.bin. Compression is parsed
    ''' unstripped, as a COMPRESSION_TYPES name or number. Unknown keys are skipped, and a repeated
    ''' key keeps its last value.
    ''' </summary>
    Function LoadProfile()
        Dim sr As StreamReader = Nothing
        Try
            Dim IniFile As FileStream = New FileStream(Profile, FileMode.Open)

            sr = New StreamReader(IniFile)
            While Not sr.EndOfStream
                Dim line As String = sr.ReadLine()
                ' Only the text between the first and second '=' is kept as the value.
                Dim Field As String = line.Split("=")(0)
                Dim Record As String = line.Split("=")(1)

                Select Case Field.ToLower
                    Case "localpath"
                        LocalPath = Record.Substring(1, Record.Length - 2)
                    Case "remotepath"
                        RemotePath = Record.Substring(1, Record.Length - 2)
                    Case "filename"
                        FileName = Record.Substring(1, Record.Length - 2)
                    Case "compression"
                        Compression = [Enum].Parse(GetType(COMPRESSION_TYPES), Record)
                    Case "fileversion"
                        FileVersion = Record.Substring(1, Record.Length - 2)
                End Select
            End While
            FullFileName = Path.Combine(LocalPath, FileName)
            sr.Close()
            Return True
        Catch
            sr?.Close()
            Common.Log.Error("Error on decoding Profile. Uploading Aborted.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rereads the profile the same way LoadProfile does, then resets the checksum and Progress and
    ''' builds the packet. It holds 119, 1, the compression byte, a 4-byte length and a 2-byte page
    ''' count. Then come the file name, remote path and version, each as a one-byte character count
    ''' followed by its bytes in the system default encoding. Returns Nothing after logging if
    ''' anything throws. It must run before GetDataBlock, which uses the FullFileName, FileLength
    ''' and Pages set here.
    ''' </summary>
    Function GetFileInfo() As List(Of Byte)
        Dim sr As StreamReader = Nothing
        Try
            Dim IniFile As FileStream = New FileStream(Profile, FileMode.Open)
            sr = New StreamReader(IniFile)
            Dim rawData As List(Of Byte) = New List(Of Byte)

            ChkFile = 0
            Progress = 0
            While Not sr.EndOfStream
                Dim line As String = sr.ReadLine()
                Dim Field As String = line.Split("=")(0)
                Dim Record As String = line.Split("=")(1)

                Select Case Field.ToLower
                    Case "localpath"
                        LocalPath = Record.Substring(1, Record.Length - 2)
                    Case "remotepath"
                        RemotePath = Record.Substring(1, Record.Length - 2)
                    Case "filename"
                        FileName = Record.Substring(1, Record.Length - 2)
                    Case "compression"
                        Compression = [Enum].Parse(GetType(COMPRESSION_TYPES), Record)
                    Case "fileversion"
                        FileVersion = Record.Substring(1, Record.Length - 2)
                End Select
            End While
            sr.Close()
            FullFileName = Path.Combine(LocalPath, FileName)
            Dim Fi As FileInfo = New FileInfo(FullFileName)

            rawData.Add(LINUX_UPLOAD)                                       'Command
            rawData.Add(LINUX_UPLOAD_COMANDS.FILE_INFO)                     'Subcommand
            rawData.Add(Compression)                                        'Compression
            FileLength = Fi.Length
            ' BitConverter writes in the machine's byte order, so the receiver must read the same
            ' order.
            rawData.AddRange(BitConverter.GetBytes(FileLength).ToList())    'Lenght
            ' Example: 5000 bytes gives 5000 \ 2048 = 2, and the 904-byte remainder adds a third
            ' page; 4096 bytes gives exactly 2.
            Pages = (FileLength \ DEFAULT_PAGE_SIZE)
            If FileLength Mod DEFAULT_PAGE_SIZE > 0 Then Pages += 1
            rawData.AddRange(BitConverter.GetBytes(Pages).ToList())         'Pages
            rawData.Add(FileName.Length)                                    'FileName
            rawData.AddRange(Text.Encoding.Default.GetBytes(FileName).ToList())
            rawData.Add(RemotePath.Length)                                   'FilePath for remote
            rawData.AddRange(Text.Encoding.Default.GetBytes(RemotePath).ToList())
            rawData.Add(FileVersion.Length)                                  'Version
            rawData.AddRange(Text.Encoding.Default.GetBytes(FileVersion).ToList())

            Return rawData
        Catch ex As Exception
            sr?.Close()
            Common.Log.Error("Error on decoding Profile. Uploading Aborted.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the next page packet: 119, 2, the 2-byte zero-based page index, the 2-byte data
    ''' length, then the data. Call it Pages times after GetFileInfo. The first call opens the file,
    ''' and the last closes it and sets FirmwareSent.
    ''' </summary>
    Function GetDataBlock() As List(Of Byte)
        Dim rawData As List(Of Byte) = New List(Of Byte)
        If Progress = 0 Then OpenFirmware()  'First Block

        Dim DataLen As UInt16 = DEFAULT_PAGE_SIZE
        ' Only the final page can be short: with 5000 bytes, the third call (Progress 2) reads
        ' 5000 Mod 2048 = 904 bytes.
        If Progress + 1 = Pages AndAlso FileLength Mod DEFAULT_PAGE_SIZE > 0 Then DataLen = FileLength Mod DEFAULT_PAGE_SIZE
        DataBlock = Br.ReadBytes(DataLen).ToList
        For Ctrl = 0 To DataBlock.Count - 1
            ' Summing in a 64-bit value and then masking lets the 32-bit checksum wrap around
            ' instead of overflowing.
            ChkFile = CUInt((ChkFile + CULng(DataBlock(Ctrl))) And UInt32.MaxValue)     'Kept modulo 2^32
        Next

        rawData.Add(LINUX_UPLOAD)                                           'Command
        rawData.Add(LINUX_UPLOAD_COMANDS.FILE_DATA)                         'Subcommand
        rawData.AddRange(BitConverter.GetBytes(Progress).ToList)                           'Progress
        rawData.AddRange(BitConverter.GetBytes(DataLen).ToList)                            'Data Len
        rawData.AddRange(DataBlock)                                         'DataBlock
        ' Progress is incremented after the packet is built, so the packet carries the index of
        ' the page just read.
        Progress += 1
        If Progress = Pages Then CloseFirmware()     'last block

        Return rawData
    End Function

    ''' <summary>
    ''' Builds 119, 5 and the subcommand being confirmed. For FILE_DATA it also appends the index of
    ''' the last page sent (Progress - 1, so call it after GetDataBlock) and the 4-byte checksum
    ''' over all pages so far.
    ''' </summary>
    Function GetRequestConfirmation(Type As LINUX_UPLOAD_COMANDS) As List(Of Byte)
        Dim rawData As List(Of Byte) = New List(Of Byte)

        rawData.Add(LINUX_UPLOAD)                                           'Command
        rawData.Add(LINUX_UPLOAD_COMANDS.CONFIRM_REQ)                       'Subcommand
        rawData.Add(Type)
        If Type = LINUX_UPLOAD_COMANDS.FILE_DATA Then                             'CONFIRM_DATA_REQ
            rawData.AddRange(BitConverter.GetBytes(CUShort(Progress - 1)).ToList)                   'Progress
            rawData.AddRange(BitConverter.GetBytes(ChkFile).ToList)                        'ckeckSum
        End If
        Return rawData
    End Function

    ''' <summary>
    ''' Two-byte packet 119, 3 that asks the receiver to apply the uploaded file.
    ''' </summary>
    Function GetDoFileUpdate() As List(Of Byte)
        Dim rawData As List(Of Byte) = New List(Of Byte)

        rawData.Add(LINUX_UPLOAD)                                           'Command
        rawData.Add(LINUX_UPLOAD_COMANDS.FILE_UPDATE)                       'Subcommand
        Return rawData
    End Function

    ''' <summary>
    ''' Packet 119, 4, a one-byte character count of the name, then the name in the default
    ''' encoding.
    ''' </summary>
    Function GetRequestVersion(File As String) As List(Of Byte)
        Dim rawData As List(Of Byte) = New List(Of Byte) From {
            LINUX_UPLOAD,
            LINUX_UPLOAD_COMANDS.FILE_VERSION_REQ,
            File.Length
        }
        rawData.AddRange(Text.Encoding.Default.GetBytes(File).ToList())
        Return rawData
    End Function

    ''' <summary>
    ''' Expects a reply laid out as command, subcommand, confirmed type and status. Returns true
    ''' only when byte 2 matches Type and byte 3 is ACK (6). A reply shorter than four bytes throws
    ''' instead of returning False.
    ''' </summary>
    Function ValidateConfirmRequest(Type As LINUX_UPLOAD_COMANDS, Data As List(Of Byte)) As Boolean
        If Data(2) = Type AndAlso Data(3) = ACK Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Takes every byte after the third as the version text and stores it in RequestedFileVersion.
    ''' Because byte 2 is read, a reply shorter than three bytes fails and returns False.
    ''' </summary>
    Function ValidateVersionRequest(Data As List(Of Byte)) As Boolean
        Try
            Dim Type As Byte = Data(2)
            Dim rawData As Byte() = Data.Skip(3).ToArray
            RequestedFileVersion = Text.Encoding.Default.GetString(rawData)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "Utilities"
    ''' <summary>
    ''' Opens the file read-only and restarts the page index and checksum; only the first
    ''' GetDataBlock call reaches it.
    ''' </summary>
    Private Sub OpenFirmware()
        Fs = New FileStream(FullFileName, FileMode.Open, FileAccess.Read)
        Br = New BinaryReader(Fs)
        FirmwareSent = False
        Progress = 0
        ChkFile = 0
    End Sub

    Private Sub CloseFirmware()
        FirmwareSent = True
        ' Closing the BinaryReader also closes the FileStream beneath it.
        If Not IsNothing(Br) Then Br.Close()
    End Sub
#End Region
End Class
