Imports System
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Outcomes a Rhino getter can report, from cancelling to picking or preselection.
  ''' </summary>
  Public Enum GH_RhinoGetterResult
    Cancel
    [Nothing]
    PickedOne
    PickedMore
    Preselected
    [Option]
  End Enum

End Namespace
