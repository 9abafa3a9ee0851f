' Declares a hidden persistent parameter for GH_LonLatCoordinate values. Its only editing route is
' a multiline text editor in the context menu, because both viewport prompts return cancel.
Imports System.Collections.Generic

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data


Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Defines a parameter that can hold the values for locations.
  ''' </summary>
  Public Class Param_LatLonLocation
    Inherits GH_PersistentParam(Of GH_LonLatCoordinate)


    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Location", "Loc", "Contains a collection of latitude-longitude coordinates", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
      Return New GH_LonLatCoordinate()
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Only the hidden flag is set, with no tier or dropdown flag combined.
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{87391AF3-35FE-4A40-B001-2BD4547CCD45}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Location_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Location"
      End Get
    End Property

    ''' <summary>
    ''' Both prompts decline, so persistent coordinates are entered only as text through the menu
    ''' item built below.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LonLatCoordinate)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Replaces the base multi-value entry with the standard multiline text editor, where
    ''' coordinates are typed.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

  End Class

End Namespace
