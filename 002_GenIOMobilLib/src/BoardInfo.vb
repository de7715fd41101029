''' <summary>
''' Holds the display names of one board's digital and analog inputs and outputs, error texts,
''' counters, actions, action step texts, header, views and named sections, all read from a text
''' file. LoadBoard builds the file path and hands an open reader to LoadBoardFromStream. That
''' method switches lists on '#' marker lines and appends each following line to the current list.
''' The Get properties look names up by index and fall back to generated names such as "DI3" when
''' the file had too few entries. Loading appends to the lists, so Reset clears them between boards,
''' and Active and Created report how the last load ended.
''' </summary>
Public Class BoardInfo
    Private _FileExist As Boolean = False
    Private _Loaded As Boolean
    Private _ExtendedData As Boolean
    Private DI As New List(Of String)
    Private [DO] As New List(Of String)
    Private AnalogI As New List(Of String)
    Private AnalogO As New List(Of String)
    Private Errors As New List(Of String)
    Private Counters As New List(Of String)
    Private Actions As New List(Of String)
    ''' <summary>
    ''' Keyed by action number times 100 plus step number, the same formula GetActionsDetail uses;
    ''' for example, action 3, step 7 is key 307.
    ''' </summary>
    Private ActionsDetail As New Dictionary(Of Integer, String)
    Public Sections As New Dictionary(Of String, Integer)
    Private Head As New List(Of String)
    Public Views As New List(Of String)
    ''' <summary>
    ''' LoadBoard resets this to -1 before any lookup has set it, so the next lookup is logged as
    ''' new.
    ''' </summary>
    Private LastActionDetailKey As Integer = -1
    ''' <summary>
    ''' Section kinds chosen by the letter after '#' in the board file; PARAMETERS, EOF and NONE
    ''' collect nothing, so lines under them are skipped.
    ''' </summary>
    Public Enum TEXT_TYPES As Byte
        NONE
        DIGITAL_INPUT
        DIGITAL_OUTPUT
        ANALOG_INPUT
        ANALOG_OUTPUT
        ERRORES
        COUNTERS
        ACTIONS
        HEADER
        PARAMETERS
        ACTIONS_DETAIL
        VIEWS
        SECTIONS
        EOF
    End Enum

    ''' <summary>
    ''' True only after a load whose file existed and was read without error; LoadBoard sets _Loaded
    ''' before reading, and a failed read clears _FileExist.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return (_FileExist And _Loaded)
        End Get
    End Property

    Public ReadOnly Property Created As Boolean
        Get
            Return _FileExist
        End Get
    End Property
    ''' <summary>
    ''' Default indexer with zero-based indexes; an index past the loaded names yields a generated
    ''' one, so index 2 with two names gives "DI3". The other Get properties follow the same pattern
    ''' with their own prefixes.
    ''' </summary>
    Default Public ReadOnly Property GetDI(ByVal Index As Integer) As String
        Get
            If Not DI.Count > Index Then Return "DI" & (Index + 1).ToString
            Return DI(Index)
        End Get
    End Property
    Public ReadOnly Property GetDO(ByVal Index As Integer) As String
        Get
            If Not [DO].Count > Index Then Return "DO" & (Index + 1).ToString
            Return [DO](Index)
        End Get
    End Property
    Public ReadOnly Property GetAnalogI(ByVal Index As Integer) As String
        Get
            If Not AnalogI.Count > Index Then Return "AI" & (Index + 1).ToString
            Return AnalogI(Index)
        End Get
    End Property
    Public ReadOnly Property GetAnalogO(ByVal Index As Integer) As String
        Get
            If Not AnalogO.Count > Index Then Return "AO" & (Index + 1).ToString
            Return AnalogO(Index)
        End Get
    End Property
    ''' <summary>
    ''' Error codes start at 17. An index below 17 yields an empty string, 17 maps to the first
    ''' error text and 18 to the second, and a code past the loaded texts yields "???".
    ''' </summary>
    Public ReadOnly Property GetErrors(ByVal Index As Integer) As String
        Get
            If Not Errors.Count > Index - 17 Then Return "???"
            If Index - 17 < 0 Then Return ""
            Return Errors(Index - 17)
        End Get
    End Property
    Public ReadOnly Property GetCounters(ByVal Index As Integer) As String
        Get
            ' A counter without a name falls back to its one-based number alone, so index 4 gives
            ' "5".
            If Not Counters.Count > Index Then Return (Index + 1).ToString
            Return Counters(Index)
        End Get
    End Property
    Public ReadOnly Property GetActions(ByVal Index As Integer) As String
        Get
            If Not Actions.Count > Index Then Return "ACT" & (Index + 1).ToString
            Return Actions(Index)
        End Get
    End Property
    Public ReadOnly Property GetActionsDetail(ByVal ActionIndex As Integer, ByVal ActionMessage As Integer) As String
        Get
            ' Keys stay distinct only for step numbers 0 to 99.
            Dim tmpKey As Integer = (ActionIndex * 100) + ActionMessage
            If ActionsDetail.Keys.Contains(tmpKey) Then
                ' Logs only when the requested key differs from the previous lookup, so polling
                ' the same step repeatedly writes a single log line.
                If tmpKey <> LastActionDetailKey Then
                    Globals.Log.Info(ActionsDetail(tmpKey))
                    LastActionDetailKey = tmpKey
                End If
                Return ActionsDetail(tmpKey)
            Else
                If tmpKey <> LastActionDetailKey Then
                    Globals.Log.Info("ACT{0}:ST{1}", ActionIndex, ActionMessage)
                    LastActionDetailKey = tmpKey
                End If

                ' A missing text falls back to a generated label, so action 3, step 7 gives
                ' "ACT3:ST7".
                Return String.Format("ACT{0}:ST{1}", ActionIndex, ActionMessage)
            End If
        End Get
    End Property

    Public ReadOnly Property GetHead As String
        Get
            ' Only the first header line is exposed; later lines under '#H' are stored but never
            ' returned.
            If Head.Count = 0 Then Return ""
            Return Head(0)
        End Get
    End Property

    Public Property ExtendedData() As Boolean
        Get
            Return _ExtendedData
        End Get
        Set(ByVal value As Boolean)
            _ExtendedData = value
        End Set
    End Property
    Public Property Language() As String
    ''' <summary>
    ''' Clears every list and the section map but leaves _Loaded, ExtendedData and Language
    ''' unchanged; loading only appends, so call this before loading another board.
    ''' </summary>
    Public Sub Reset()
        _FileExist = False
        DI.Clear()
        [DO].Clear()
        AnalogI.Clear()
        AnalogO.Clear()
        Actions.Clear()
        ActionsDetail.Clear()
        Errors.Clear()
        Counters.Clear()
        Sections.Clear()
        Head.Clear()
        Views.Clear()
    End Sub
    ''' <summary>
    ''' Accepts integers only, so "2.5" returns False; used to check the numbers in action detail
    ''' lines.
    ''' </summary>
    Public Function IsNumeric(ByVal Value As String) As Boolean
        Dim Num As Integer
        Return Integer.TryParse(Value, Num)
    End Function
    Public Function LoadBoard(ByVal IdPlaca As UInt16) As Boolean
        Dim CurrentType As TEXT_TYPES = TEXT_TYPES.NONE
        LastActionDetailKey = -1
        ' The base path is AppFolder\boards\<id>, with an 's' appended for extended data.
        Dim BoardPath As String = System.IO.Path.Combine(System.IO.Path.Combine(Globals.AppFolder, "boards"), IdPlaca.ToString)
        If ExtendedData Then BoardPath &= "s"
        ' The language file is used only if it exists; for example, id 1234 with ExtendedData and
        ' Language "en" tries boards\1234s.en.dat, then boards\1234s.dat.
        If Me.Language IsNot Nothing Then
            If IO.File.Exists(BoardPath & "." & Me.Language & ".dat") Then
                BoardPath &= "." & Me.Language & ".dat"
            Else
                BoardPath &= ".dat"
            End If
        Else
            BoardPath &= ".dat"
        End If

        ' A missing file leaves the lists untouched and makes Created and Active False.
        If Not IO.File.Exists(BoardPath) Then
            _FileExist = False
            Return False
        Else
            Try
                _Loaded = True
                ' Read as UTF-8; the Using block disposes the reader even though a successful
                ' LoadBoardFromStream has already closed it.
                Using BoardSr As IO.StreamReader = New IO.StreamReader(BoardPath, Text.Encoding.UTF8)
                    Return LoadBoardFromStream(BoardSr)
                End Using
            Catch ex As Exception
                _FileExist = False
                Return False
            End Try
        End If

    End Function
    ''' <summary>
    ''' Reads to the end of the stream. Any exception, such as a duplicate action detail key, stops
    ''' reading, keeps what was already appended and returns False.
    ''' </summary>
    Public Function LoadBoardFromStream(ByVal Sr As IO.StreamReader) As Boolean
        Dim CurrentType As TEXT_TYPES = TEXT_TYPES.NONE
        Dim Line As String

        Try
            Do While Not Sr.EndOfStream()
                Line = Sr.ReadLine()
                ' Empty lines name nothing and are skipped.
                If Line.Trim.Length = 0 Then Continue Do
                If Line.StartsWith("#"c) Then
                    ' A lone '#' has no type letter and leaves the section as it was.
                    Select Case Line.PadRight(2)(1)
                        ' Letters are case-sensitive: '#A' selects analog inputs while '#a'
                        ' selects action details, and an unknown letter keeps the current section.
                        Case "I"c
                            CurrentType = TEXT_TYPES.DIGITAL_INPUT
                        Case "O"c
                            CurrentType = TEXT_TYPES.DIGITAL_OUTPUT
                        Case "A"c
                            CurrentType = TEXT_TYPES.ANALOG_INPUT
                        Case "S"c
                            CurrentType = TEXT_TYPES.ANALOG_OUTPUT
                        Case "E"c
                            CurrentType = TEXT_TYPES.ERRORES
                        Case "C"c
                            CurrentType = TEXT_TYPES.COUNTERS
                        Case "M"c
                            CurrentType = TEXT_TYPES.ACTIONS
                        Case "H"c
                            CurrentType = TEXT_TYPES.HEADER
                        Case "P"c
                            CurrentType = TEXT_TYPES.PARAMETERS
                        Case "a"c
                            CurrentType = TEXT_TYPES.ACTIONS_DETAIL
                        Case "V"c
                            CurrentType = TEXT_TYPES.VIEWS
                        Case "Z"c
                            CurrentType = TEXT_TYPES.SECTIONS
                        ' '#F' does not stop reading; it only switches to a section whose lines
                        ' are discarded.
                        Case "F"c
                            CurrentType = TEXT_TYPES.EOF
                    End Select
                    Continue Do
                End If
                Select Case CurrentType
                    Case TEXT_TYPES.DIGITAL_INPUT
                        ' Data lines are trimmed and their last character dropped, so "Pump on;"
                        ' is stored as "Pump on" and a one-character line becomes empty.
                        DI.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.DIGITAL_OUTPUT
                        [DO].Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.ANALOG_INPUT
                        AnalogI.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.ANALOG_OUTPUT
                        AnalogO.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.COUNTERS
                        Counters.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.ERRORES
                        Errors.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.ACTIONS
                        Actions.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.HEADER
                        Head.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                    Case TEXT_TYPES.SECTIONS
                        ' Section lines are split on commas without trimming or dropping a
                        ' character. "Main,3" adds Main=3, and a duplicate name, a missing comma
                        ' or a non-number is ignored.
                        Dim Item() As String = Line.Split(CChar(","))
                        Try
                            Sections.Add(Item(0), CInt(Item(1)))
                        Catch ex As Exception

                        End Try
                    Case TEXT_TYPES.ACTIONS_DETAIL
                        ' "2,5,Open valve;" becomes "2,5,Open valve" and is stored under key
                        ' 2*100+5 = 205. Only the text up to a further comma is kept, and lines
                        ' with fewer than three fields or non-integer numbers are skipped.
                        Dim tmp As String = Line.Trim.Substring(0, Line.Trim.Length - 1)
                        Dim Items() As String = tmp.Split(CChar(","))
                        If Items.Count >= 3 Then
                            If IsNumeric(Items(0)) AndAlso IsNumeric(Items(1)) Then
                                Dim tmpKey As Integer = CInt(CDbl(Items(0)) * 100 + CDbl(Items(1)))
                                ActionsDetail.Add(tmpKey, Items(2))
                            End If

                        End If
                    Case TEXT_TYPES.VIEWS
                        Views.Add(Line.Trim.Substring(0, Line.Trim.Length - 1))
                End Select
            Loop
            ' Success marks the file as existing; Active also needs _Loaded, which only LoadBoard
            ' sets.
            Sr.Close()
            _FileExist = True
            Return True
        Catch ex As Exception
            _FileExist = False
            Return False
        End Try

    End Function

End Class
