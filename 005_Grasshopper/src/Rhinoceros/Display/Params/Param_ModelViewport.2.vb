' Declares the Grasshopper parameter for GH_ModelViewport values on top of GH_ModelContentParam.
' It converts raw data through PreferredCast and supplies no icon bitmap. Interactive entry is
' removed: the prompts cancel with no value, and the three menu hooks add nothing.
Imports System.Collections.Generic

Imports Grasshopper.Kernel

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ModelViewport
    Inherits Rhinoceros.Params.GH_ModelContentParam(Of GH_ModelViewport)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return WorkInProgress
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Keeps the base exposure bits and adds obscure.
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelViewport
      Return New GH_ModelViewport(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelViewport) As GH_GetterResult
      ' value is cleared before cancelling, so callers never receive a viewport from a prompt.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelViewport)) As GH_GetterResult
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
