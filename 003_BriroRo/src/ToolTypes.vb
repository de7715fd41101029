''' <summary>
''' Shared helpers for the binary and JSON message forms. DateToBin packs a nullable DateTime into a
''' fixed seven bytes: the year as a two-byte UShort in machine byte order, then month, day, hour,
''' minute and second, with no time-zone conversion. Nothing gives seven zero bytes, so the frame
''' length stays the same. Translate and Untranslate rewrite whole JSON strings by plain substring
''' replacement, turning underscore names, which VB identifiers need, into dotted or dashed
''' spellings such as L1-N, and back again. Each dictionary is filled on the first call only while
''' it is empty, so entries a caller adds earlier suppress the defaults.
''' </summary>
Public Class ToolTypes

  Public Enum CURRENT_STATUS As Byte
    Available
    Preparing
    Charging
    SuspendedEVSE
    SuspendedEV
    Finishing
    Reserved
    Unavailable
    Faulted
    Unknown = 100
  End Enum

  Public Enum STATUS_ERROR_CODES As Byte
    ConnectorLockFailure
    EVCommunicationError
    GroundFailure
    HighTemperature
    InternalError
    LocalListConflict
    NoError
    OtherError
    OverCurrentFailure
    OverVoltage
    PowerMeterFailure
    PowerSwitchFailure
    ReaderFailure
    ResetFailure
    UnderVoltage
    WeakSignal
  End Enum

  Public Shared Property Translations As New Dictionary(Of String, String)

  Public Shared Function DateToBin(TDate As DateTime?) As Byte()
    Dim ret As New List(Of Byte)
    If TDate.HasValue Then
      Dim GMDT = TDate.Value

      ret.AddRange(BitConverter.GetBytes(CUShort(GMDT.Year)))
      ret.Add(CByte(GMDT.Month))
      ret.Add(CByte(GMDT.Day))
      ret.Add(CByte(GMDT.Hour))
      ret.Add(CByte(GMDT.Minute))
      ret.Add(CByte(GMDT.Second))

    Else
      ret = New List(Of Byte) From {0, 0, 0, 0, 0, 0, 0}
    End If

    Return ret.ToArray
  End Function

  Public Shared Function Translate(JSONData As String) As String
    If Translations.Count = 0 Then
      Translations.Add("Interruption_Begin", "Interruption.Begin")
      Translations.Add("Interruption_End", "Interruption.End")
      Translations.Add("Sample_Clock", "Sample.Clock")
      Translations.Add("Sample_Periodic", "Sample.Periodic")
      Translations.Add("Transaction_Begin", "Transaction.Begin")
      Translations.Add("Transaction_End", "Transaction.End")
      Translations.Add("Current_Export", "Current.Export")
      Translations.Add("Current_Import", "Current.Import")
      Translations.Add("Current_Offered", "Current.Offered")
      Translations.Add("Energy_Active_Export_Register", "Energy.Active.Export.Register")
      Translations.Add("Energy_Active_Import_Register", "Energy.Active.Import.Register")
      Translations.Add("Energy_Reactive_Export_Register", "Energy.Reactive.Export.Register")
      Translations.Add("Energy_Reactive_Import_Register", "Energy.Reactive.Import.Register")
      Translations.Add("Energy_Active_Export_Interval", "Energy.Active.Export.Interval")
      Translations.Add("Energy_Active_Import_Interval", "Energy.Active.Import.Interval")
      Translations.Add("Energy_Reactive_Export_Interval", "Energy.Reactive.Export.Interval")
      Translations.Add("Energy_Reactive_Import_Interval", "Energy.Reactive.Import.Interval")
      Translations.Add("Power_Active_Export", "Power.Active.Export")
      Translations.Add("Power_Active_Import", "Power.Active.Import")
      Translations.Add("Power_Factor", "Power.Factor")
      Translations.Add("Power_Offered", "Power.Offered")
      Translations.Add("Power_Reactive_Export", "Power.Reactive.Export")
      Translations.Add("Power_Reactive_Import", "Power.Reactive.Import")
      Translations.Add("L1_N", "L1-N")
      Translations.Add("L2_N", "L2-N")
      Translations.Add("L3_N", "L3-N")
      Translations.Add("L1_L2", "L1-L2")
      Translations.Add("L2_L3", "L2-L3")
      Translations.Add("L3_L1", "L3-L1")
    End If

    For Each Entry In Translations
      JSONData = JSONData.Replace(Entry.Key, Entry.Value)
    Next

    Return JSONData
  End Function

  Public Shared Function Untranslate(JSONData As String) As String
    If Untranslations.Count = 0 Then
      Untranslations.Add("Interruption.Begin", "Interruption_Begin")
      Untranslations.Add("Interruption.End", "Interruption_End")
      Untranslations.Add("Sample.Clock", "Sample_Clock")
      Untranslations.Add("Sample.Periodic", "Sample_Periodic")
      Untranslations.Add("Transaction.Begin", "Transaction_Begin")
      Untranslations.Add("Transaction.End", "Transaction_End")
      Untranslations.Add("Current.Export", "Current_Export")
      Untranslations.Add("Current.Import", "Current_Import")
      Untranslations.Add("Current.Offered", "Current_Offered")
      Untranslations.Add("Energy.Active.Export.Register", "Energy_Active_Export_Register")
      Untranslations.Add("Energy.Active.Import.Register", "Energy_Active_Import_Register")
      Untranslations.Add("Energy.Reactive.Export.Register", "Energy_Reactive_Export_Register")
      Untranslations.Add("Energy.Reactive.Import.Register", "Energy_Reactive_Import_Register")
      Untranslations.Add("Energy.Active.Export.Interval", "Energy_Active_Export_Interval")
      Untranslations.Add("Energy.Active.Import.Interval", "Energy_Active_Import_Interval")
      Untranslations.Add("Energy.Reactive.Export.Interval", "Energy_Reactive_Export_Interval")
      Untranslations.Add("Energy.Reactive.Import.Interval", "Energy_Reactive_Import_Interval")
      Untranslations.Add("Power.Active.Export", "Power_Active_Export")
      Untranslations.Add("Power.Active.Import", "Power_Active_Import")
      Untranslations.Add("Power.Factor", "Power_Factor")
      Untranslations.Add("Power.Offered", "Power_Offered")
      Untranslations.Add("Power.Reactive.Export", "Power_Reactive_Export")
      Untranslations.Add("Power.Reactive.Import", "Power_Reactive_Import")
      Untranslations.Add("L1-N", "L1_N")
      Untranslations.Add("L2-N", "L2_N")
      Untranslations.Add("L3-N", "L3_N")
      Untranslations.Add("L1-L2", "L1_L2")
      Untranslations.Add("L2-L3", "L2_L3")
      Untranslations.Add("L3-L1", "L3_L1")
    End If

    For Each Entry In Untranslations
      JSONData = JSONData.Replace(Entry.Key, Entry.Value)
    Next

    Return JSONData
  End Function

  Public Shared Property Untranslations As New Dictionary(Of String, String)

End Class
