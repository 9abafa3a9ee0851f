' Declares the Grasshopper parameter for GH_ModelDisplayMode values on top of
' GH_ModelContentParam. It supplies its identity, icon and exposure, wraps raw data through
' PreferredCast, and switches off interactive input: both prompts cancel, and the prompt and
' collection-management menu hooks are empty overrides.
Imports System.Collections.Generic

Imports Grasshopper.Kernel

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ModelDisplayMode
    Inherits Rhinoceros.Params.GH_ModelContentParam(Of GH_ModelDisplayMode)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{920CECC6-4071-489f-B655-EE75A6EAD318}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The obscure flag is Or-ed onto the base exposure, keeping its other bits.
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_ModelDisplayMode
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelDisplayMode
      Return New GH_ModelDisplayMode(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDisplayMode) As GH_GetterResult
      ' Cancelling with a Nothing value means no display mode is ever picked interactively; values
      ' come only from inputs or stored data.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDisplayMode)) As GH_GetterResult
      values = Nothing
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub
  End Class
End Namespace
