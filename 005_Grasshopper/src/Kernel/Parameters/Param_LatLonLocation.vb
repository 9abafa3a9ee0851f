Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports System

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Holds latitude-longitude coordinates. It is hidden from the toolbar and offers no viewport
  ''' picking, so values come from wires or from the multiline text editor.
  ''' </summary>
  Public Class Param_LatLonLocation
  Inherits GH_PersistentParam(Of GH_LonLatCoordinate)
    ''' <summary>
    ''' Initializes a new instance of the class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Location", "Loc", "Contains a collection of latitude-longitude coordinates", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
      Return New GH_LonLatCoordinate
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{87391AF3-35FE-4A40-B001-2BD4547CCD45}")
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Location_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Location"
      End Get
    End Property

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LonLatCoordinate)) As GH_GetterResult
      ' Picking coordinates in the viewport is not supported, so both prompts return cancel.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values can still be set by hand, through the multiline text editor rather than a
      ' prompt.
      Return Menu_CreateMultilineTextEditItem()
    End Function
  End Class
End Namespace
