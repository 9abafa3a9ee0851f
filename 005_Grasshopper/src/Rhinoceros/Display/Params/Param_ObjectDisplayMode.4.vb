' Declares the persistent parameter for GH_ObjectDisplayMode values. Raw data becomes goo through
' PreferredCast and the exposure gains the obscure flag. All interactive input is shut off: both
' prompts cancel with a cleared value, and the one, many and manage-collection menu hooks add no
' entries.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ObjectDisplayMode
    Inherits GH_PersistentParam(Of GH_ObjectDisplayMode)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{a7d6edd1-344d-4d72-b5c7-b8d556a8d626}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Base exposure bits survive; only obscure is added.
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_Display
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDisplayMode
      ' Conversion is left to the GH_ObjectDisplayMode constructor that takes the raw object.
      Return New GH_ObjectDisplayMode(data)
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDisplayMode) As GH_GetterResult
      ' The ByRef value is set to Nothing, so a cancelled prompt never hands back a display mode.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDisplayMode)) As GH_GetterResult
      values = Nothing
      Return GH_GetterResult.cancel
    End Function
  End Class
End Namespace
