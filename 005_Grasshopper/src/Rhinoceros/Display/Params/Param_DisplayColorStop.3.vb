' Declares a hidden, icon-less persistent parameter for GH_DisplayColorStop values. Both prompt
' methods cancel, so no value can be picked interactively, although the set-one and set-multiple
' menu items are still added through the shared GH_DocumentObject helpers. PreferredCast accepts
' only objects that already are GH_DisplayColorStop and returns Nothing for anything else.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_DisplayColorStop
    Inherits GH_PersistentParam(Of GH_DisplayColorStop)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A fixed id, which has to stay the same for saved documents to find this parameter type
        ' again.
        Return New Guid("{f072a2d9-1f5d-43c3-8f1c-4bca0efb8fda}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_DisplayColorStop
      Return TryCast(data, GH_DisplayColorStop)
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptOne(menu, Me)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptMore(menu, Me)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_DisplayColorStop) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DisplayColorStop)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

  End Class
End Namespace
