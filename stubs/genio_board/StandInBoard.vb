' Stand-in for a GenIO board on its serial link, for the library's example program and tests. The
' library's USBDevice opens only ports the system lists (none here), so this is an IDevice: it reads
' the frames the host writes and answers, one frame per reply and on another thread, as the three
' devices on the link would:
' - the I/O board at address 250, short frames: status (54h), outputs (53h/73h), actions (41h),
'   counters (43h) and fault history (45h);
' - the section service at address 1, long frames: information (33h), download (34h, 35h) and
'   upload (B4h, B5h); each section is the file section<N>.bin in the folder given;
' - the wall-box charge controller at address 1, short frames: API calls 38h answered with B8h.
' Its state is small: inputs and analog values it is given, outputs the host switched, counters,
' faults, sections and the wall-box settings. Wire layouts follow the library's parsing code.
Imports System.Collections.Concurrent
Imports System.IO
Imports GenIOMobilLib

Public Class StandInBoard
    Implements IDevice

    Public Event ConnectionError(Sender As Object) Implements IDevice.ConnectionError
    Public Event IncommingData(Data As List(Of Byte)) Implements IDevice.IncommingData

    ' --- I/O board ---
    ''' <summary>Above 255 the status reply sends 0 in its one-byte id and the id in two bytes.</summary>
    Public Property BoardId As UShort = 300
    Public Property Version As Byte() = {1, 3}
    Public Property Reference As String = "GIO-4x8A"
    ''' <summary>Signal states as the status reply packs them: 0 off, 1 on, 2 error, 3 unknown.</summary>
    Public Property Inputs As Byte() = {1, 0, 0, 0}
    Public Property Outputs As Byte() = New Byte(7) {}
    Public Property AnalogInputs As UShort() = {230, 1600}
    Public Property AnalogOutputs As UShort() = {0}
    Public Property Actions As Integer = 2
    ''' <summary>Action status requests answered "running" before the action ends well.</summary>
    Public Property ActionSteps As Integer = 2
    Public Property LastError As Byte
    ''' <summary>Each counter is {total, partial}.</summary>
    Public ReadOnly Property Counters As New List(Of UInteger())
    ''' <summary>The last 8 fault records; FaultsLogged counts every fault since the last delete.</summary>
    Public ReadOnly Property Faults As New List(Of Byte())
    Public Property FaultsLogged As Integer
    Private ReadOnly FaultSlots(7) As Short
    Private ActionLeft As Integer

    ' --- wall-box controller ---
    Public Property WallBoxId As UShort = &H76D
    Public Property Charging As Boolean
    Public Property Clock As Date
    ''' <summary>Hours allowed to charge, one bit an hour, Monday first.</summary>
    Public Property Calendar As UInteger() = New UInteger(6) {}
    Public Property Connection As Byte
    ''' <summary>Power in W (kW times 1000).</summary>
    Public Property CompanyPower As UInteger = 5750
    Public Property MaxPower As Byte = 32
    Public Property Pin As UShort = 1234
    Public Property Identity As String = "WB-0001#1.2#DEMO"
    Private ChargeStart As Date

    ' --- link ---
    ''' <summary>While set the board answers nothing, as with a pulled cable.</summary>
    Public Property Mute As Boolean
    ''' <summary>Every request payload received, oldest first.</summary>
    Public ReadOnly Property Requests As New ConcurrentQueue(Of List(Of Byte))

    Private Class Section
        Public Size As UInteger
        Public PacketSize As UShort
        Public Enabled As Boolean
        Public Upload As MemoryStream
        Public UploadSize As Integer
    End Class
    Private ReadOnly Sections As New Dictionary(Of Byte, Section)
    Private ReadOnly Folder As String
    Private ReadOnly Rx As New List(Of Byte)
    Private ReadOnly SendLock As New Object
    Private Connected As Boolean

    Public Sub New(SectionsFolder As String)
        Folder = SectionsFolder
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub AddSection(Id As Byte, Size As UInteger, PacketSize As UShort, Enabled As Boolean)
        Sections(Id) = New Section With {.Size = Size, .PacketSize = PacketSize, .Enabled = Enabled}
    End Sub

    Public Function SectionFile(Id As Byte) As String
        Return Path.Combine(Folder, "section" & Id & ".bin")
    End Function

    Public Sub AddFault(Code As Byte, Operation As UInteger, Value As UShort)
        SyncLock Rx
            Dim f As New List(Of Byte) From {Code}
            f.AddRange(BitConverter.GetBytes(Operation))
            f.AddRange(BitConverter.GetBytes(Value))
            Faults.Add(f.ToArray())
            If Faults.Count > 8 Then Faults.RemoveAt(0)
            FaultsLogged += 1
            If Code >= 17 AndAlso Code < 17 + FaultSlots.Length Then FaultSlots(Code - 17) += 1S
        End SyncLock
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IDevice.IsConnected
        Get
            Return Connected
        End Get
    End Property

    Public Function Connect() As Boolean Implements IDevice.Connect
        Connected = True
        Return True
    End Function

    Public Function Close() As Boolean Implements IDevice.Close
        Connected = False
        Return True
    End Function

    Public Function Write(Data As String) As Boolean Implements IDevice.Write
        Return Write(Text.Encoding.ASCII.GetBytes(Data))
    End Function

    Public Function Write(Bytes() As Byte) As Boolean Implements IDevice.Write
        If Not Connected Then Return False
        SyncLock Rx
            Rx.AddRange(Bytes)
            Dim payload As List(Of Byte) = Nothing
            Dim address As Integer
            Dim extended As Boolean
            While TakeFrame(payload, address, extended)
                Requests.Enqueue(payload)
                Dim reply As List(Of Byte) = Nothing
                If address = 250 AndAlso Not extended Then reply = IOBoard(payload)
                If address = 1 AndAlso extended Then reply = SectionService(payload)
                If address = 1 AndAlso Not extended AndAlso payload(0) = &H38 Then reply = WallBox(payload)
                If reply IsNot Nothing AndAlso Not Mute Then Send(Frame(reply, address, extended OrElse reply.Count > 256))
            End While
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Takes the first whole frame out of Rx: 02 addr len payload crc 04 (a length of 0 stands for
    ''' 256), or 01 aH aL lH lL payload crc 04. The checksum XORs the customer mask and the masked
    ''' payload. Bytes before a start byte and frames with a bad checksum or end byte are dropped.
    ''' </summary>
    Private Function TakeFrame(ByRef Payload As List(Of Byte), ByRef Address As Integer, ByRef Extended As Boolean) As Boolean
        Do
            While Rx.Count > 0 AndAlso Rx(0) <> 1 AndAlso Rx(0) <> 2
                Rx.RemoveAt(0)
            End While
            If Rx.Count = 0 Then Return False
            Extended = Rx(0) = 1
            Dim head = If(Extended, 5, 3)
            If Rx.Count < head Then Return False
            Address = If(Extended, Rx(1) * 256 + Rx(2), CInt(Rx(1)))
            Dim length = If(Extended, Rx(3) * 256 + Rx(4), If(Rx(2) = 0, 256, CInt(Rx(2))))
            If Rx.Count < head + length + 2 Then Return False
            Dim body = Rx.GetRange(head, length)
            Dim crc As Byte = Customer.GetMask
            For Each b In body
                crc = crc Xor b
            Next
            If Rx(head + length) <> crc OrElse Rx(head + length + 1) <> 4 Then
                Rx.RemoveAt(0)
                Continue Do
            End If
            Rx.RemoveRange(0, head + length + 2)
            Payload = Masked(body)
            Return True
        Loop
    End Function

    ''' <summary>XOR with a mask that starts at the customer mask and shifts left, bit 0 set once the top bit was.</summary>
    Private Shared Function Masked(Data As List(Of Byte)) As List(Of Byte)
        Dim m As Byte = Customer.GetMask
        Dim carry As Byte = 0
        Dim out As New List(Of Byte)
        For Each d In Data
            out.Add(d Xor m)
            If (m And &H80) <> 0 Then carry = 1
            m = CByte((m << 1) Or carry)
        Next
        Return out
    End Function

    Private Shared Function Frame(Payload As List(Of Byte), Address As Integer, Extended As Boolean) As List(Of Byte)
        Dim body = Masked(Payload)
        Dim out As New List(Of Byte)
        If Extended Then
            out.AddRange(New Byte() {1, CByte(Address >> 8), CByte(Address And &HFF), CByte(body.Count >> 8), CByte(body.Count And &HFF)})
        Else
            out.AddRange(New Byte() {2, CByte(Address), CByte(body.Count And &HFF)})
        End If
        Dim crc As Byte = Customer.GetMask
        For Each b In body
            crc = crc Xor b
        Next
        out.AddRange(body)
        out.Add(crc)
        out.Add(4)
        Return out
    End Function

    ''' <summary>Like a serial port, replies arrive on another thread, one frame at a time.</summary>
    Private Sub Send(Frame As List(Of Byte))
        Task.Run(Sub()
                     SyncLock SendLock
                         RaiseEvent IncommingData(Frame)
                     End SyncLock
                 End Sub)
    End Sub

    Private ReadOnly Property Id8 As Byte
        Get
            Return If(BoardId < 256, CByte(BoardId), CByte(0))
        End Get
    End Property

    Private Function IOBoard(Req As List(Of Byte)) As List(Of Byte)
        Select Case Req(0)
            Case &H54
                Dim r As New List(Of Byte) From {&H54, CByte(Inputs.Length), CByte(Outputs.Length), CByte(AnalogInputs.Length), CByte(AnalogOutputs.Length), Id8, CByte(Actions), LastError}
                r.AddRange(Packed(Inputs))
                r.AddRange(Packed(Outputs))
                For Each v In AnalogInputs.Concat(AnalogOutputs)
                    r.AddRange(BE(v))
                Next
                If Id8 = 0 Then r.AddRange(BE(BoardId))
                r.AddRange(Version)
                r.AddRange(Text.Encoding.ASCII.GetBytes(Reference))
                Return r
            Case &H53, &H73
                If Req(1) >= 1 AndAlso Req(1) <= Outputs.Length Then Outputs(Req(1) - 1) = If(Req(0) = &H53, CByte(1), CByte(0))
                Return New List(Of Byte) From {Req(0), Req(1)}
            Case &H41
                ' A number starts that action; 0 asks for the running one: 99 and a step while it
                ' runs, then 255 (ended well).
                If Req(1) > 0 AndAlso Req(1) <= Actions Then
                    ActionLeft = ActionSteps
                    Return New List(Of Byte) From {&H41, 0, 0}
                End If
                If ActionLeft > 0 Then
                    ActionLeft -= 1
                    Return New List(Of Byte) From {&H41, 99, CByte(ActionSteps - ActionLeft)}
                End If
                Return New List(Of Byte) From {&H41, 255}
            Case &H43
                ' Action 1 clears the partial readings, 2 the totals.
                For Each c In Counters
                    If Req(1) = 1 Then c(1) = 0
                    If Req(1) = 2 Then c(0) = 0
                Next
                Dim r = Head(&H43, Counters.Count, Req)
                For Each c In Counters
                    r.AddRange(BitConverter.GetBytes(c(0)))
                    r.AddRange(BitConverter.GetBytes(c(1)))
                Next
                Return r
            Case &H45
                Select Case Req(1)
                    Case 1
                        Faults.Clear()
                        FaultsLogged = 0
                        Array.Clear(FaultSlots, 0, FaultSlots.Length)
                        Return Head(&H45, 0, Req)
                    Case 2
                        ' Faults counted per code, one two-byte slot for each code from 17.
                        Dim r = Head(&H45, FaultSlots.Length, Req)
                        For Each n In FaultSlots
                            r.AddRange(BitConverter.GetBytes(n))
                        Next
                        Return r
                    Case Else
                        Dim r = Head(&H45, FaultsLogged, Req)
                        For Each f In Faults
                            r.AddRange(f)
                        Next
                        Return r
                End Select
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Counter and fault replies start with the code, a count, the request's date, the one-byte
    ''' board id, the action count and the last error; a one-byte id of 0 adds the two-byte id.
    ''' </summary>
    Private Function Head(Code As Byte, Count As Integer, Req As List(Of Byte)) As List(Of Byte)
        Dim r As New List(Of Byte) From {Code, CByte(Count), Req(2), Req(3), Req(4), Id8, CByte(Actions), LastError}
        If Id8 = 0 Then r.AddRange(BE(BoardId))
        Return r
    End Function

    ''' <summary>Two bits a signal, four to a byte, lowest bits first.</summary>
    Private Shared Function Packed(States As Byte()) As List(Of Byte)
        Dim r As New List(Of Byte)
        For i = 0 To States.Length - 1
            If i Mod 4 = 0 Then r.Add(0)
            r(r.Count - 1) = CByte(r(r.Count - 1) Or ((States(i) And 3) << (2 * (i Mod 4))))
        Next
        Return r
    End Function

    Private Shared Function BE(Value As UShort) As Byte()
        Return {CByte(Value >> 8), CByte(Value And &HFF)}
    End Function

    Private Shared Function BE(Value As UInteger) As Byte()
        Return {CByte(Value >> 24), CByte((Value >> 16) And &HFF), CByte((Value >> 8) And &HFF), CByte(Value And &HFF)}
    End Function

    Private Function SectionService(Req As List(Of Byte)) As List(Of Byte)
        Dim s As Section = Nothing
        If Not Sections.TryGetValue(Req(1), s) Then s = New Section
        Dim en As Byte = If(s.Enabled, CByte(1), CByte(0))
        Dim file = SectionFile(Req(1))
        Dim data = If(s.Enabled AndAlso IO.File.Exists(file), IO.File.ReadAllBytes(file), Array.Empty(Of Byte)())
        Dim r As New List(Of Byte) From {Req(0), Req(1)}
        Select Case Req(0)
            Case &H33
                ' Enabled, size, packet size, state (1 filled, 0 empty), mode (3 read and write),
                ' filled size, board id.
                r.Add(en)
                r.AddRange(BE(s.Size))
                r.AddRange(BE(s.PacketSize))
                r.Add(If(data.Length > 0, CByte(1), CByte(0)))
                r.Add(If(s.Enabled, CByte(3), CByte(0)))
                r.AddRange(BE(CUInt(data.Length)))
                r.AddRange(BE(BoardId))
            Case &H34
                ' A download reads the bytes stored.
                r.Add(en)
                r.AddRange(BE(CUInt(data.Length)))
                r.AddRange(BE(s.PacketSize))
            Case &H35
                Dim index = Req(2) * 256 + Req(3)
                r.AddRange(New Byte() {Req(2), Req(3), en})
                r.AddRange(data.Skip(index * s.PacketSize).Take(s.PacketSize))
            Case &HB4
                ' Upload request: file size (4 bytes, high first), first packet, file name, 0.
                If s.Enabled Then
                    s.Upload = New MemoryStream
                    s.UploadSize = (CInt(Req(2)) << 24) Or (CInt(Req(3)) << 16) Or (CInt(Req(4)) << 8) Or Req(5)
                End If
                r.Add(en)
                r.AddRange(BE(s.Size))
                r.AddRange(BE(s.PacketSize))
            Case &HB5
                ' 1 keeps the packet; the file is stored once the size announced has arrived.
                r.AddRange(New Byte() {Req(2), Req(3)})
                If s.Upload Is Nothing Then
                    r.Add(0)
                Else
                    s.Upload.Position = (Req(2) * 256 + Req(3)) * s.PacketSize
                    s.Upload.Write(Req.ToArray(), 4, Req.Count - 4)
                    If s.Upload.Length >= s.UploadSize Then
                        IO.File.WriteAllBytes(file, s.Upload.ToArray())
                        s.Upload = Nothing
                    End If
                    r.Add(1)
                End If
            Case Else
                Return Nothing
        End Select
        Return r
    End Function

    ''' <summary>
    ''' Call: 38, controller id (low byte first), command, data. Answer: B8, id, 06 (15h refuses),
    ''' command, data.
    ''' </summary>
    Private Function WallBox(Req As List(Of Byte)) As List(Of Byte)
        If Req.Count < 4 OrElse Req(1) + Req(2) * 256 <> WallBoxId Then Return Nothing
        Dim a = Req.ToArray()
        Dim r As New List(Of Byte) From {&HB8, Req(1), Req(2), 6, Req(3)}
        Select Case Req(3)
            Case 1
                ' The call carries the host's clock (yy mm dd hh mi ss, day of week); the answer is
                ' state (1 available, 2 charging), error, charging seconds (u32) and the clock.
                Clock = New Date(2000 + Req(4), Req(5), Req(6), Req(7), Req(8), Req(9))
                r.Add(If(Charging, CByte(2), CByte(1)))
                r.Add(0)
                r.AddRange(BitConverter.GetBytes(If(Charging, CUInt((Date.Now - ChargeStart).TotalSeconds), 0UI)))
                r.AddRange(New Byte() {CByte(Clock.Year - 2000), CByte(Clock.Month), CByte(Clock.Day), CByte(Clock.Hour), CByte(Clock.Minute), CByte(Clock.Second)})
            Case 2
                Charging = Req(4) = 1
                ChargeStart = Date.Now
            Case 3
                For Each d In Calendar
                    r.AddRange(BitConverter.GetBytes(d))
                Next
            Case 4
                For i = 0 To 6
                    Calendar(i) = BitConverter.ToUInt32(a, 4 + 4 * i)
                Next
            Case 5
                ' Connection, power (u32, W), maximum current, pin (u16), "serial#version#product".
                r.Add(Connection)
                r.AddRange(BitConverter.GetBytes(CompanyPower))
                r.Add(MaxPower)
                r.AddRange(BitConverter.GetBytes(Pin))
                r.AddRange(Text.Encoding.ASCII.GetBytes(Identity))
            Case 6
                Connection = Req(4)
                CompanyPower = CUInt(BitConverter.ToInt32(a, 5))
                MaxPower = Req(9)
            Case Else
                r(3) = &H15
        End Select
        Return r
    End Function
End Class
