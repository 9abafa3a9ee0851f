' Grasshopper parameter for model space viewport values: input converts through
' ModelSpaceViewport.Cast, prompting and collection menus are switched off, and a stored id
' expires when the document has no view with it.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects
Imports Rhino

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Model space viewport parameter</summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{d79e5455-9dc8-4ecb-9fa2-fe511258841e}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{d79e5455-9dc8-4ecb-9fa2-fe511258841e}")>
  Public NotInheritable Class Param_ModelSpaceViewport
    Inherits ModelContentParam(Of ModelSpaceViewport)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Same id as in the ParameterAutocomplete attributes, written in upper case; Guid parsing
        ' ignores case, so they match.
        Return New Guid("{D79E5455-9DC8-4ECB-9FA2-FE511258841E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Tertiary section, also flagged obscure.
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Params_View_Perspective
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelSpaceViewport
      Return ModelSpaceViewport.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelSpaceViewport) As GH_GetterResult
      ' Cancel on both prompts, so no value is picked in Rhino.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSpaceViewport)) As GH_GetterResult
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
      ' OrElse calls document.Views.Find only when the base check says the id is still valid; a
      ' Nothing result then marks it expired.
      Return MyBase.RemoteIdExpired(document, id, change) OrElse Object.Equals(Nothing, document.Views.Find(id))
    End Function

    ''' <summary>Get the descriptive name of a viewport</summary>
    Public Structure ViewportItem

      Public ReadOnly Property DescriptiveName As String

    End Structure
  End Class

End Namespace
