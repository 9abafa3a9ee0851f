' Grasshopper parameter for standard viewport values, converting input through
' ModelStandardViewport.Cast, disabling prompts and menu management, and expiring a stored id when
' the document has no view with it.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects
Imports Rhino

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Standard viewport parameter</summary>
  Public NotInheritable Class Param_ModelStandardViewport
    Inherits ModelContentParam(Of ModelStandardViewport)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{5bb5f3e3-b149-4aac-9fe9-eda629152c98}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Quinary section with the obscure flag added by bitwise Or.
        Return GH_Exposure.quinary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Params_View_Standard
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelStandardViewport
      Return ModelStandardViewport.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelStandardViewport) As GH_GetterResult
      ' Cancel disables picking a value in Rhino; the plural prompt and menu hooks below are
      ' disabled the same way.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelStandardViewport)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      ' Expired if the base check says so, or if document.Views.Find returns Nothing because no
      ' view in the document has that id.
      Return MyBase.RemoteIdExpired(document, id, change) OrElse Object.Equals(Nothing, document.Views.Find(id))
    End Function

  End Class

End Namespace
