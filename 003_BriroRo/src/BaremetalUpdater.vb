' Holds the state of a firmware transfer that sends a binary file in 512-byte pages. The calls run
' in this order. Setting Model picks a profile file under Settings.FirmwarePath. LoadProfile reads
' FileName, FileVersion and Section from that profile. The caller sets Firmsize, then calls
' OpenFirmware, then calls LoadDataBlock repeatedly until it returns True. Each LoadDataBlock call
' adds the page's bytes to the ChkFile sum and exposes them in DataChunk behind a command byte.
' UpdState, InfoSection and InfoChecksum are only stored here; no method of the class reads or
' advances them.
Imports System.IO
Imports BriroRo.Common
Public Class BaremetalUpdater
    ''' <summary>
    ''' The Model setter maps each of these values to its own profile file name.
    ''' </summary>
    Public Enum UPD_MODELS
        DORRERIX217 = 0
        DORRERIX317 = 1
        DORRERIX418A = 2
        DORRERIX418B = 3
    End Enum

    Public Enum UPD_STATE
        INIT
        NOTIFY_UPDATE
        READ_REFERENCE
        NOTIFY_SECTION
        SEND_FIRMWARE
        VALIDATE_CHECKSUM
        VALIDATE_CHECKSUM_NEXT
        RESTART_DEVICE
    End Enum
    'Inputs
    Public Enum UPD_COMMANDS As Byte
        ''' <summary>
        ''' Byte values used as command codes on the wire.
        ''' </summary>
        SET_TELECARGA = &HF
        GET_REFERENCE = &H23
        SET_SECTION = &H54
        READ_CHEKSUM = &H43
        RESTART = &H46
        ''' <summary>
        ''' LoadDataBlock puts this byte in front of every page it places in DataChunk.
        ''' </summary>
        BROADCAST_PACKET = &H53
    End Enum

    Public Sub New()
        ' Starts the running byte sum at zero before any page is read.
        ChkFile = 0
    End Sub

    Public Property Model As UPD_MODELS
        Get
            Return Me._Model
        End Get
        Set(ByVal value As UPD_MODELS)
            Me._Model = value
            ' A value outside the four listed members matches no case, so Profile keeps its
            ' previous path.
            Select Case value
                Case UPD_MODELS.DORRERIX217
                    Profile = IO.Path.Combine(Settings.FirmwarePath, "dorrerix217.pfl")
                Case UPD_MODELS.DORRERIX317
                    Profile = IO.Path.Combine(Settings.FirmwarePath, "dorrerix317.pfl")
                Case UPD_MODELS.DORRERIX418A
                    Profile = IO.Path.Combine(Settings.FirmwarePath, "dorrerix418a.pfl")
                Case UPD_MODELS.DORRERIX418B
                    Profile = IO.Path.Combine(Settings.FirmwarePath, "dorrerix418b.pfl")
            End Select
        End Set
    End Property

    Public Property Profile As String
        Get
            Return Me._Profile
        End Get
        Set(ByVal value As String)
            Me._Profile = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return Me._FileName
        End Get
        Set(ByVal value As String)
            Me._FileName = value
        End Set
    End Property

    Public Property FileVersion As String
        Get
            Return Me._FileVersion
        End Get
        Set(ByVal value As String)
            Me._FileVersion = value
        End Set
    End Property

    Public Property UpdState As UPD_STATE
        Get
            Return Me._UpdState
        End Get
        Set(ByVal value As UPD_STATE)
            Me._UpdState = value
        End Set
    End Property

    Public Property DataChunk As List(Of Byte)
        Get
            Return _DataChunk
        End Get
        Set(ByVal value As List(Of Byte))
            Me._DataChunk = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class assigns it, so the caller must set it before OpenFirmware, which
    ''' derives Pages from it.
    ''' </summary>
    Public Property Firmsize As Integer
        Get
            Return Me._Firmsize
        End Get
        Set(ByVal value As Integer)
            Me._Firmsize = value
        End Set
    End Property


    ''' <summary>
    ''' Running sum of every firmware byte read so far, reset by LoadProfile and OpenFirmware.
    ''' </summary>
    Public Property ChkFile As Integer
        Get
            Return Me._ChkFile
        End Get
        Set(ByVal value As Integer)
            Me._ChkFile = value
        End Set
    End Property

    ''' <summary>
    ''' Number of PAGE_SIZE pages needed to hold Firmsize bytes, rounded up.
    ''' </summary>
    Public Property Pages As UInt16
        Get
            Return Me._Pages
        End Get
        Set(ByVal value As UInt16)
            Me._Pages = value
        End Set
    End Property

    ''' <summary>
    ''' Pages read so far; LoadDataBlock reports the end when this reaches Pages.
    ''' </summary>
    Public Property Progress As UInt16
        Get
            Return Me._Progress
        End Get
        Set(ByVal value As UInt16)
            Me._Progress = value
        End Set
    End Property

    Public Property InfoSection As List(Of Byte)
        Get
            Return Me._InfoSection
        End Get
        Set(ByVal value As List(Of Byte))
            Me._InfoSection = value
        End Set
    End Property

    Public Property InfoChecksum As List(Of Byte)
        Get
            Return Me._InfoChecksum
        End Get
        Set(ByVal value As List(Of Byte))
            Me._InfoChecksum = value
        End Set
    End Property

    Public Property Section As Integer
        Get
            Return Me._Section
        End Get
        Set(ByVal value As Integer)
            Me._Section = value
        End Set
    End Property

    ''' <summary>
    ''' Reads Profile as key=value lines and strips the first and last character of each value, so
    ''' filename="fw.bin" becomes FirmwarePath\fw.bin. Any exception returns False after logging.
    ''' This includes a missing file, a line without "=", a value shorter than two characters, or a
    ''' non-numeric section.
    ''' </summary>
    Public Function LoadProfile() As Boolean
        Dim reader As IO.StreamReader = Nothing
        Try
            Dim stream As New IO.FileStream(Profile, FileMode.Open)
            reader = New IO.StreamReader(stream)
            ChkFile = 0
            Progress = 0
            While Not reader.EndOfStream

                Dim element = reader.ReadLine
                ' Only the text between the first and second "=" is kept as the value, so a=b=c
                ' yields b.
                Dim prop As String = element.Split("=", StringSplitOptions.None)(0)
                Dim value As String = element.Split("=", StringSplitOptions.None)(1)


                ' Keys match case-insensitively; localpath and unknown keys are read and ignored.
                Select Case prop.ToLower
                    Case "localpath"
                    Case "filename"
                        FileName = IO.Path.Combine(Settings.FirmwarePath, value.Substring(1, value.Length - 2))
                    Case "fileversion"
                        FileVersion = value.Substring(1, value.Length - 2)
                    Case "section"
                        Section = CInt(value.Substring(1, value.Length - 2))
                    Case Else
                End Select
            End While
            ' Closing the StreamReader also closes the FileStream it wraps.
            reader.Close()
            Log.Error("End of loading profile.")
            Return True
        Catch
            reader?.Close()
            Log.Error("Error on decoding Profile. Uploading Aborted.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The parameter shadows the FileName property, so the caller must pass the path explicitly.
    ''' Progress and ChkFile are reset so a new transfer starts from zero.
    ''' </summary>
    Public Sub OpenFirmware(ByVal FileName As String)
        Fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        Br = New BinaryReader(Fs)
        Pages = CType(Firmsize \ PAGE_SIZE, UInt16)
        ' Rounds up for a partial last page: Firmsize 1300 gives 1300\512 = 2, and 2*512 = 1024 is
        ' not 1300, so Pages becomes 3. Firmsize 1024 stays at 2.
        If Pages * PAGE_SIZE <> Firmsize Then
            Pages = CType(Pages + 1, UInt16)
        End If
        Progress = 0
        ChkFile = 0
    End Sub

    Public Sub CloseFirmware()
        If Not Br Is Nothing Then
            Br.Close()
        End If
    End Sub

    ''' <summary>
    ''' ReadBytes returns fewer than PAGE_SIZE bytes at the end of the file, so the last page can be
    ''' short. A full page yields a 513-byte DataChunk. Once this returns True the reader is closed,
    ''' so it must not be called again without reopening.
    ''' </summary>
    Public Function LoadDataBlock() As Boolean
        DataBlock = Br.ReadBytes(PAGE_SIZE)
        For i As Integer = 0 To DataBlock.Length - 1
            ' Plain sum of byte values: a page of 1, 2, 3 adds 6 to ChkFile.
            ChkFile = ChkFile + CType(DataBlock(i), Int32)
        Next
        DataChunk = DataBlock.ToList()
        DataChunk.Insert(0, UPD_COMMANDS.BROADCAST_PACKET)
        Progress = CType(Progress + 1, UInt16)
        If Progress = Pages Then
            CloseFirmware()
            Return True
        Else
            Return False
        End If
    End Function

    Private _Model As UPD_MODELS
    Private _Profile As String
    Private _FileName As String
    Private _FileVersion As String
    Private _UpdState As UPD_STATE
    Private _DataChunk As List(Of Byte)
    Private _Firmsize As Integer
    Private _ChkFile As Integer
    Private _Pages As UInt16
    Private _Progress As UInt16
    Private _InfoSection As List(Of Byte)
    Private _InfoChecksum As List(Of Byte)
    Private _Section As Integer
    Private Fs As FileStream
    Private Br As BinaryReader
    Private DataBlock() As Byte
    Private Const PAGE_SIZE As Integer = 512


End Class
