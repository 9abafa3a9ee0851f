Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI

  Partial Public Class GH_DocumentEditor
    Inherits Windows.Forms.Form

  End Class


End Namespace
