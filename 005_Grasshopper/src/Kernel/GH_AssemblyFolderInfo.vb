Namespace Grasshopper.Kernel
  ''' <summary>A folder searched for libraries, how deep to search it and where it comes from.</summary>
  Public Class GH_AssemblyFolderInfo
    Public Sub New(ByVal folder As String, ByVal searchOption As IO.SearchOption, ByVal type As GH_PluginFolderType)
      Me.Folder = folder
      Me.SearchOption = searchOption
      Me.Type = type
    End Sub

    Public ReadOnly Property Folder As String
    Public ReadOnly Property SearchOption As IO.SearchOption
    Public ReadOnly Property Type As GH_PluginFolderType
  End Class
End Namespace
