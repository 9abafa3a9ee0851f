' Four folder categories for assemblies, taking the implicit values 0 to 3.
Namespace Grasshopper.Kernel
  Public Enum GH_AssemblyFolderType
    Core
    [Default]
    RhiFolder
    UserFolder
  End Enum
End Namespace
