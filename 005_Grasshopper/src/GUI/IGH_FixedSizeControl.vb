' Contract for controls that snap requested widths and heights to sizes they support.
Namespace Grasshopper.GUI
Public Interface IGH_FixedSizeControl

    Function NearestWidth(ByVal w As Integer) As Integer
    Function NearestHeight(ByVal h As Integer) As Integer

End Interface
End Namespace
