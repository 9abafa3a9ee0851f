Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' According to the member descriptions, PickedOne, PickedMore and Preselected report objects.
  ''' Cancel, Nothing and Option report no pick.
  ''' </summary>
  Public Enum EH_RhinoGetterResult
    ''' <summary>
    ''' User canceled the command.
    ''' </summary>
    Cancel = 0
    ''' <summary>
    ''' Command did not cancel, but user did not pick anything, possibly after 
    ''' selecting a different option.
    ''' </summary>
    [Nothing] = 1
    ''' <summary>
    ''' User picked one object and everything worked fine.
    ''' </summary>
    PickedOne = 2
    ''' <summary>
    ''' User picked more than one object and things worked fine.
    ''' </summary>
    PickedMore = 3
    ''' <summary>
    ''' Objects were preselected and things worked fine.
    ''' </summary>
    Preselected = 4
    ''' <summary>
    ''' User pressed enter before picking anything and therefore is wanting to 
    ''' edit an option.
    ''' </summary>
    [Option] = 5
  End Enum

End Namespace
