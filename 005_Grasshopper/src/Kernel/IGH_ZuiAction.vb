' Contract for a named action that can be performed and that shows tooltips through its inherited
' interface.
Imports System.Drawing
Imports Eto.Forms
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Rhino.UI

Namespace Grasshopper.Kernel
  Public Interface IGH_ZuiAction
    Inherits IGH_TooltipAwareObject

#Region "properties"
    ReadOnly Property Name() As String
#End Region

    Sub Perform()
  End Interface
End Namespace
