' Stores model hatch lines in a hidden persistent parameter that offers the user no way to set
' values directly. Both prompts cancel and all three menu hooks add nothing, so data arrives only
' through casting or incoming wires.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public Class Param_ModelHatchLine
    Inherits GH_PersistentParam(Of GH_ModelHatchLine)

    ''' <summary>
    ''' Gets the unique identifier for this instance.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{778E8A8D-3AE6-4253-BD63-F0E725CB852E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Gets an Image that represents this instance.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_HatchPattern_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelHatchLine class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch Line", "Hatch Line", "Contains a collection of model hatch lines", "Params", "Hatches"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelHatchLine
      ' Only GH_ModelHatchLine.Attributes is accepted, and it is converted to GH_ModelHatchLine
      ' with CType. Any other input returns Nothing.
      Return If(TypeOf data Is GH_ModelHatchLine.Attributes, CType(DirectCast(data, GH_ModelHatchLine.Attributes), GH_ModelHatchLine), Nothing)
    End Function

    ''' <summary>
    ''' Left empty so that no single-value prompt item is added to the context menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Left empty so that no multiple-value prompt item is added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Left empty so that no collection-management items are added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelHatchLine) As GH_GetterResult
      ' Always returns cancel, and value is left untouched.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelHatchLine)) As GH_GetterResult
      ' Always returns cancel, and values is left untouched.
      Return GH_GetterResult.cancel
    End Function

  End Class
End Namespace
