' Loads installation records from the data store into shared dictionaries keyed by installation
' id, then starts them: Load and Start handle plain installations, while LoadMaster and
' StartMaster handle master ones. Each start method only walks what its loader added, so loading
' must come first.
Imports DataStore
Imports BriroRo.Common
Imports MasterSlaveInterface


Public Class InstallationsManager

  Public Shared Installations As New Dictionary(Of Integer, Installation)
  Public Shared MasterInstallations As New Dictionary(Of Integer, MasterInstallation)

  ''' <summary>
  ''' Load and LoadMaster given an id both set this, so whichever ran last decides it.
  ''' </summary>
  Public Shared CurrentInstallation As Integer

  Public Shared Function Load(Optional InstallationId As Integer? = Nothing) As Boolean

    Dim db As New DataStore.Models.DbStore()

    Logger.SetLogger()

    Dim Dbi = db.GetInstallations(InstallationId)
    For Each installationdb In Dbi
      Dim inst As New Installation(installationdb)
      ' Dictionary.Add throws on a repeated key, so calling Load again for an id that is already
      ' loaded fails rather than replacing the entry.
      Installations.Add(installationdb.InstallationId, inst)
    Next

    ' With no id given, CurrentInstallation keeps its previous value.
    If InstallationId.HasValue Then CurrentInstallation = InstallationId

    Log.Info($"{Dbi.Count} Installations Loaded.")

    Return True
  End Function

  Public Shared Function Start() As Boolean
    ' An exception from one Start stops the loop, leaving later installations unstarted.
    For Each inst In Installations.Values
      inst.Start()
      Log.Info($"Installation {inst.Setup.Name} Started.")
    Next
    Return True
  End Function

  Public Shared Function LoadMaster(Optional InstallationId As Integer? = Nothing) As Boolean
    Dim db As New DataStore.Models.DbStore()
    Dim Dbi = db.GetInstallations(InstallationId)

    Logger.SetLogger()

    For Each installationdb In Dbi
      Dim inst As New MasterInstallation(installationdb)
      ' Like Load, a repeated id makes Add throw.
      MasterInstallations.Add(installationdb.InstallationId, inst)
    Next

    If InstallationId.HasValue Then CurrentInstallation = InstallationId

    Log.Info($"{Dbi.Count} Installations Loaded.")

    Return True
  End Function

  Public Shared Function StartMaster() As Boolean

    Log.Info("Starting Master Installation")

    For Each inst In MasterInstallations.Values
      inst.Start()

      Log.Info($"Master Installation {inst.Setup.Name} Started.")
    Next

    Return True
  End Function

End Class
