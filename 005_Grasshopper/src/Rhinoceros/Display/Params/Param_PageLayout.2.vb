' Declares the GH_ModelContentParam-based parameter for GH_PageLayout values. PreferredCast wraps
' raw data into GH_PageLayout and the exposure gains obscure. Interactive entry is removed: both
' prompts cancel after clearing their ByRef output, and the three menu hooks add nothing.
Imports System.Collections.Generic

Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_PageLayout
    Inherits Rhinoceros.Params.GH_ModelContentParam(Of GH_PageLayout)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Must stay unchanged so saved definitions still resolve to this parameter.
        Return New Guid("{d858dc97-af36-404a-9e20-0b73592ab6cc}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_PageLayout
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_PageLayout
      Return New GH_PageLayout(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_PageLayout) As GH_GetterResult
      ' No page layout can be picked; the prompt always ends in cancel with value cleared.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_PageLayout)) As GH_GetterResult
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
