' Wraps a link to a board (IDevice) and a framing protocol (IProtocol) in a bindable model of that
' board. A caller picks the link with SetDevice or SetCommAndBauds, picks the framing with
' SetProtocol, and then calls Connect. Write encodes outgoing bytes through the protocol, and
' bytes arriving on the link are decoded, counted in CommCycle and raised again as IncommingData
' or IncommingDummyData. Setting BoardId loads a BoardInfo, renames the signals in the six signal
' collections by position, and rebuilds Views. SetProtocol must run before Write or any incoming
' data, because both use the protocol object directly.
Imports System.ComponentModel
Imports System.IO.Ports

Public Class GenIODevice
Implements INotifyPropertyChanged


    ''' <summary>
    ''' SetProtocol maps each value to one protocol class.
    ''' </summary>
    Public Enum PROTOCOL_TYPES
        TEXT
        STANDARD
        EXTENDED
    End Enum


    ''' <summary>
    ''' No code here moves ClearCounters between these states; the class only stores the value.
    ''' </summary>
    Public Enum DELETE_STATES
        IDLE
        DELETE
        DELETING
    End Enum

    ''' <summary>
    ''' Raised only when the protocol accepts incoming bytes, carrying the protocol's payload rather
    ''' than the raw bytes.
    ''' </summary>
    Public Event IncommingData(Sender As Object, Data As List(Of Byte))
    Public Event IncommingDummyData(Sender As Object, Data As String)
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event ConnectionError(Sender As Object)
    Public Event BoardInfoCompleted(Sender As Object)

    Property BoardId As UInt16
        Get
            Return _BoardId
        End Get
        Set
            ' Zero and the current id are both ignored. The signal collections must already hold
            ' their items, because each item is renamed by its position: with three digital
            ' inputs, they take GetDI(0), GetDI(1) and GetDI(2).
            If _BoardId <> Value And Value > 0 Then
                _BoardId = Value
                ' Language and ExtendedData are copied into the new BoardInfo before LoadBoard, so
                ' they must be set beforehand to affect the load.
                BoardInfo = New BoardInfo
                BoardInfo.Language = Language
                BoardInfo.ExtendedData = ExtendedData
                BoardInfo.LoadBoard(_BoardId)
                Dim l As Integer = 0
                For Each signal In DigitalInputs
                    signal.Name = BoardInfo.GetDI(l)
                    l += 1
                Next
                l = 0
                For Each signal In DigitalOutputs
                    signal.Name = BoardInfo.GetDO(l)
                    l += 1
                Next
                l = 0
                For Each signal In AnalogInputs
                    signal.Name = BoardInfo.GetAnalogI(l)
                    l += 1
                Next
                l = 0
                For Each signal In AnalogOutputs
                    signal.Name = BoardInfo.GetAnalogO(l)
                    l += 1
                Next
                l = 0
                For Each signal In Actions
                    signal.Name = BoardInfo.GetActions(l)
                    l += 1
                Next
                l = 0
                For Each signal In Counters
                    signal.Name = BoardInfo.GetCounters(l)
                    l += 1
                Next
                Try
                    Dim ViewName As String
                    Dim oView As GenIOView = Nothing
                    Dim oSignal As Object
                    ' Views of a board set earlier are dropped.
                    Views.Clear()
                    ' An entry starting with '*' closes the current view and opens a new one
                    ' titled by the rest of the entry. Any other entry is a signal name added to
                    ' the open view. Names before the first '*' entry, and names GetViewSignal
                    ' cannot find, are skipped. For example, "*Main","In1","*Aux","AI1" gives two
                    ' views.
                    If BoardInfo.Views.Count > 0 Then
                        For Each ViewName In BoardInfo.Views
                            ' An empty entry makes this index throw, which the handler below
                            ' catches.
                            If ViewName(0) = "*"c Then
                                If oView IsNot Nothing Then
                                    ' ItemsSize allows 50 per signal plus one extra row, so a view
                                    ' with 3 signals gets (3+1)*50 = 200.
                                    oView.ItemsSize = (oView.Signals.Count + 1) * 50
                                    Views.Add(oView)
                                End If
                                oView = New GenIOView
                                oView.Title = ViewName.Substring(1)
                            Else
                                If oView IsNot Nothing Then
                                    oSignal = GetViewSignal(ViewName)
                                    If oSignal IsNot Nothing Then
                                        oView.Signals.Add(oSignal)
                                    End If
                                End If
                            End If
                        Next
                        ' The last view has no following '*' entry to close it, so it is added
                        ' here.
                        If oView IsNot Nothing Then
                            oView.ItemsSize = (oView.Signals.Count + 1) * 50
                            Views.Add(oView)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure logs the error and leaves Views empty rather than partly built.
                    Log.Error(My.Resources.GenIOMsg.ViewsDefError)
                    Views.Clear()
                End Try
                ' Raised even when view building failed, after the names and views are in place.
                RaiseEvent BoardInfoCompleted(Me)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Identification"))
            End If
        End Set
    End Property
    Property BoardVersion As String
        Get
            Return _BoardVersion
        End Get
        Set(value As String)
            _BoardVersion = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Identification"))
        End Set
    End Property
    Property BoardReference As String
        Get
            Return _BoardReference
        End Get
        Set(value As String)
            _BoardReference = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Identification"))
        End Set
    End Property
    Property BoardInfo As BoardInfo
    Property DigitalInputs As New ObjectModel.ObservableCollection(Of DigitalInput)
    Property DigitalOutputs As New ObjectModel.ObservableCollection(Of DigitalOutput)
    Property AnalogInputs As New ObjectModel.ObservableCollection(Of AnalogInput)
    Property AnalogOutputs As New ObjectModel.ObservableCollection(Of AnalogOutput)
    Property Actions As New ObjectModel.ObservableCollection(Of BoardAction)
    Property Counters As New ObjectModel.ObservableCollection(Of Counter)
    Property Incidences As New ObjectModel.ObservableCollection(Of Incidence)
    Property IncidenceGroups As New ObjectModel.ObservableCollection(Of IncidenceGroup)
    ''' <summary>
    ''' Logs only when the value changes. The high four bits are logged as the group and the low
    ''' four bits as the error within it: 0x35 logs group 3, error 5. Going back to zero logs that
    ''' the errors were removed.
    ''' </summary>
    Property LastError As Byte
        Get
            Return _LastError
        End Get
        Set
            If Value <> _LastError Then
                _LastError = Value
                If Value = 0 Then
                    Log.Info(My.Resources.GenIOMsg.LogGenDevBoard & " [{0}] " & My.Resources.GenIOMsg.LogGenDevErrorsRemoved, BoardId)
                Else
                    Log.Error(My.Resources.GenIOMsg.LogGenDevLastError & " [{0}]: " & My.Resources.GenIOMsg.LogGenDevGroup & " {1} - " & My.Resources.GenIOMsg.LogGenDevError & " {2} ->'{3}'", BoardId, (_LastError And 240) >> 4, _LastError And 15, BoardInfo.GetErrors(_LastError))
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reports the link's own state and returns False when no link has been set.
    ''' </summary>
    ReadOnly Property IsConnected As Boolean
        Get
            If oDev IsNot Nothing Then
                Return oDev.IsConnected
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the board's head text once a BoardInfo with a non-empty head is loaded, and a generic
    ''' board label otherwise. The reference and version part is added only when BoardVersion is
    ''' set, e.g. id 12, reference R and version 2 give "&lt;head&gt; (12)-R-&lt;version label&gt;.
    ''' 2".
    ''' </summary>
    ReadOnly Property Identification As String
        Get
            If BoardInfo Is Nothing OrElse BoardInfo.GetHead = "" Then
                If BoardVersion IsNot Nothing Then
                    Return String.Format(My.Resources.GenIOMsg.LogGenDevBoard & " ({0})-{1}-" & My.Resources.GenIOMsg.LogGenDevVersión & ". {2}", BoardId, BoardReference, BoardVersion)
                Else
                    Return String.Format(My.Resources.GenIOMsg.LogGenDevBoard & " ({0})", BoardId)
                End If
            Else
                If BoardVersion IsNot Nothing Then
                    Return String.Format(BoardInfo.GetHead.Trim & " ({0})-{1}-" & My.Resources.GenIOMsg.LogGenDevVersión & ". {2}", BoardId, BoardReference, BoardVersion)
                Else
                    Return String.Format(BoardInfo.GetHead.Trim & " ({0})", BoardId)
                End If
            End If
        End Get
    End Property
    Property UseOperation As Boolean
        Get
            Return _UseOperation
        End Get
        Set
            _UseOperation = Value
            NotifyPropertyChanged("UseOperation")
        End Set
    End Property
    Property UseDateTime As Boolean
        Get
            Return _UseDateTime
        End Get
        Set
            _UseDateTime = Value
            NotifyPropertyChanged("UseDateTime")
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the value with the time-stamp label in front of it, so the getter returns
    ''' the labelled text, not the value that was set.
    ''' </summary>
    Property DataTimeStamp As String
        Get
            Return _DataTimeStamp
        End Get
        Set(value As String)
            _DataTimeStamp = My.Resources.GenIOMsg.CountersTimeStamp & " " & value
            NotifyPropertyChanged("DataTimeStamp")
        End Set
    End Property
    Property ClearCounters As DELETE_STATES = DELETE_STATES.IDLE
    Property CommCycle As Byte
        Get
            Return _CommCycle
        End Get
        Set
            _CommCycle = Value
            NotifyPropertyChanged("CommCycle")
        End Set
    End Property
    ''' <summary>
    ''' Raises the change notification directly, with the same effect as NotifyPropertyChanged.
    ''' </summary>
    Property ParametersInfo As String
        Get
            Return _ParametersInfo
        End Get
        Set
            _ParametersInfo = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ParametersInfo"))
        End Set
    End Property
    Property ExtendedData As Boolean

    Property Views As New List(Of GenIOView)

    ''' <summary>
    ''' Declared WithEvents, so assigning a new link moves the IncommingData and ConnectionError
    ''' handlers to that link.
    ''' </summary>
    Private WithEvents oDev As IDevice
    Private oProtocol As IProtocol
    Private _BoardId As UInt16
    Private _BoardVersion As String
    Private _BoardReference As String
    Private _LastError As Byte
    Private _IsConnected As Boolean
    Private _UseOperation As Boolean
    Private _UseDateTime As Boolean
    Private _DataTimeStamp As String
    Private _CommCycle As Byte
    Private _ParametersInfo As String

    Public Sub ClearStatus()
        ' The board id is cleared directly, as its setter ignores zero, so the next id set, even
        ' the same one, loads its board again. The rest go through the property setters, so they
        ' raise change notifications and the error log as usual.
        _BoardId = 0
        ' BoardInfo and Views are left as they are until a new id is set. LastError = 0 logs only
        ' if an error was pending.
        BoardReference = Nothing
        BoardVersion = Nothing
        DigitalInputs.Clear()
        DigitalOutputs.Clear()
        AnalogInputs.Clear()
        AnalogOutputs.Clear()
        Actions.Clear()
        Counters.Clear()
        Incidences.Clear()
        IncidenceGroups.Clear()
        LastError = 0
        CommCycle = 0
    End Sub

    ''' <summary>
    ''' Replaces any earlier link without closing it. Connect is still needed.
    ''' </summary>
    Public Function SetDevice(Dev As IDevice) As Boolean
        oDev = Dev
        Return True
    End Function

    Public Function GetDevice() As IDevice
        Return oDev
    End Function

    ''' <summary>
    ''' Builds a USB link for the given port name and baud rate and replaces any earlier link. It
    ''' does not open it.
    ''' </summary>
    Public Function SetCommAndBauds(Comm As String, Bauds As UInt32) As Boolean
        Dim usbDevice As New USBDevice
        usbDevice.Comm = Comm
        usbDevice.Bauds = Bauds
        oDev = usbDevice
        Return True
    End Function

    Public Function SetIpAndPort(Ip As String, Port As UInt16) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Address defaults to 1 and is handed to the new protocol object.
    ''' </summary>
    Public Function SetProtocol(ProtocolType As PROTOCOL_TYPES, Optional Address As UInt16 = 1) As Boolean
        Select Case ProtocolType
            Case PROTOCOL_TYPES.STANDARD
                oProtocol = New ProtocolDorrerix
            Case PROTOCOL_TYPES.EXTENDED
                oProtocol = New ProtocolDorrerixExtended
            Case PROTOCOL_TYPES.TEXT
                oProtocol = New ProtocolText
        End Select
        oProtocol.SetAddress(Address)
        Return True
    End Function

    ''' <summary>
    ''' The start of the connection is logged even when there is no link to connect. Otherwise the
    ''' link's own result is returned.
    ''' </summary>
    Public Function Connect() As Boolean
        Log.Info(My.Resources.GenIOMsg.LogGenDevStartConnection)
        If oDev Is Nothing Then
            Return False
        End If
        Return oDev.Connect
    End Function

    ''' <summary>
    ''' Returns False only when there is no link; once a link exists, closing always reports True.
    ''' </summary>
    Public Function Close() As Boolean
        Log.Info(My.Resources.GenIOMsg.LogGenDevCloseConnection)
        If oDev Is Nothing Then
            Return False
        End If
        oDev.Close()
        Return True
    End Function

    ''' <summary>
    ''' The payload is framed by the protocol before it goes to the link as an array.
    ''' </summary>
    Public Function Write(Bytes As List(Of Byte)) As Boolean
        If oDev Is Nothing Then Return False
        Return oDev.Write(oProtocol.Encode(Bytes).ToArray)
    End Function
    Public Function ChangeSpeed(BaudRate As Integer) As Boolean
        Return False
    End Function

    Private Sub oDev_IncommingData(Data As List(Of Byte)) Handles oDev.IncommingData

        ' CommCycle counts decoded frames from 0 to 100 and then wraps: at 100 the next frame sets
        ' it to 0. Each step raises a change notification through the property setter.
        If oProtocol.Decode(Data) Then
            If CommCycle < 100 Then
                CommCycle += 1
            Else
                CommCycle = 0
            End If
            RaiseEvent IncommingData(Me, oProtocol.Payload)
        End If
        ' Checked whether or not decoding succeeded. The text is emptied after it is raised, so
        ' the same text is not raised again with the next data.
        If oProtocol.HasDummyData Then
            RaiseEvent IncommingDummyData(Me, oProtocol.DummyData)
            oProtocol.DummyData = ""
        End If
    End Sub

    Private Sub oDev_ConnectionError(Sender As Object) Handles oDev.ConnectionError
        ' Raised again with this object as sender, so listeners never see the link itself.
        RaiseEvent ConnectionError(Me)
    End Sub

    Private Sub NotifyPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Matches the exact name, searching digital inputs, digital outputs, analog inputs and then
    ''' analog outputs. The first match wins, so a name shared by a digital input and an analog
    ''' output resolves to the input. Actions and counters are not searched, so views cannot contain
    ''' them.
    ''' </summary>
    Public Function GetViewSignal(SignalName As String) As Object
        Dim Signal As DigitalInput = DigitalInputs.FirstOrDefault(Function(x) x.Name = SignalName)
        If Signal IsNot Nothing Then
            Return Signal
        End If
        Dim SignalDO As DigitalOutput = DigitalOutputs.FirstOrDefault(Function(x) x.Name = SignalName)
        If SignalDO IsNot Nothing Then
            Return SignalDO
        End If
        Dim SignalAI As AnalogInput = AnalogInputs.FirstOrDefault(Function(x) x.Name = SignalName)
        If SignalAI IsNot Nothing Then
            Return SignalAI
        End If
        Dim SignalAO As AnalogOutput = AnalogOutputs.FirstOrDefault(Function(x) x.Name = SignalName)
        If SignalAO IsNot Nothing Then
            Return SignalAO
        End If
        Return Nothing
    End Function

End Class
