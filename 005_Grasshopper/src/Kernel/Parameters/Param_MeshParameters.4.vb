' Persistent Grasshopper parameter that holds meshing parameter values; it supplies its display
' info and identity, while both prompt methods cancel and both prompt menu hooks add nothing.
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_MeshParameters
    Inherits GH_PersistentParam(Of GH_MeshingParameters)

#Region "Component Info"

    Public Sub New()
      MyBase.New("Mesh Parameters", "MP", "Mesh parameters such as edge length and minimum angle.", "Params", "Special")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Icons_Param_Parameters_Mesh
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Keep this Guid fixed, since it identifies the parameter type; a new value would make it
        ' a different type.
        Return New Guid("ca7cc229-7601-40ef-8277-90d0c51cf007")
      End Get
    End Property

#End Region

#Region "Value Management"

    ''' <summary>
    ''' Returning cancel means a request to pick one value interactively yields nothing.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshingParameters) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshingParameters)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Menu Items"

    ''' <summary>
    ''' Left empty so the menu gains no entry for picking one value, matching the cancelled prompt.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Likewise empty for picking many values, matching Prompt_Plural.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

End Namespace
