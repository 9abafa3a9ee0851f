' Grasshopper parameter carrying render sun content. It is listed in the quarternary, obscure
' exposure with its own icon, has several ParameterAutocomplete attributes on both sides, and
' converts data through ModelRenderSun.Cast. It also implements the preview interface: it reports
' that it can preview, stores a Hidden flag, returns a default clipping box and draws nothing.
' Both prompts return cancel, and "Manage Suns" is shown disabled.
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{ebf48843-1ae3-43e0-bdd3-1ae99d723b73}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{ebf48843-1ae3-43e0-bdd3-1ae99d723b73}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{4F381629-ECE5-4012-BA3C-1906311E8B2E}")>
  Public NotInheritable Class Param_ModelRenderSun
    Inherits ModelContentParam(Of ModelRenderSun)
    Implements IGH_PreviewObject

    ''' <summary>
    ''' Persistent component id that saved documents use to find this parameter, so it must stay
    ''' fixed.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{14AD2E3A-312B-41a2-93D3-3770C35F9F56}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Icon_ModelRenderSun
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderSun
      ' All incoming data goes through ModelRenderSun.Cast.
      Return ModelRenderSun.Cast(data)
    End Function

    ''' <summary>
    ''' Plain stored flag required by the preview interface; nothing in this class reads it.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Nothing here gives the default BoundingBox value, because BoundingBox is a structure.
        Return Nothing
      End Get
    End Property
    ''' <summary>
    ''' Both draw methods are empty, so no geometry is drawn whether the parameter is hidden or not.
    ''' </summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    End Sub
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderSun) As GH_GetterResult
      ' Both prompts cancel immediately, so suns can only arrive through wires.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderSun)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' Shows the management entry but leaves it disabled.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Dim subMenu = Menu_AppendItem(menu, "Manage Suns") : subMenu.Enabled = False
    End Sub
  End Class
End Namespace
