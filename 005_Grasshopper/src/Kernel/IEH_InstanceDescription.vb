Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Provides a common interface for Grasshopper Instance Description.
  ''' </summary>
  Public Interface IEH_InstanceDescription

    Inherits GH_ISerializable
    
    ''' <summary>
    ''' Without an argument, a fresh Guid is assigned. The overload sets the given UUID instead.
    ''' </summary>
    Sub NewInstanceGuid()
    Sub NewInstanceGuid(ByVal UUID As System.Guid)

  End Interface

End Namespace
