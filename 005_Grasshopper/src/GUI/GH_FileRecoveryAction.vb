Namespace Grasshopper.GUI
  ''' <summary>
  ''' What the user chose to do with an auto-save recovery file.
  ''' </summary>
  Public Enum GH_FileRecoveryAction
    None
    OpenRecoveryFile
    SaveRecoveryFile
    DeleteRecoveryFile
  End Enum
End Namespace
