' Declares the hidden Location parameter, which stores GH_LonLatCoordinate values under the type
' name Location. It offers no command-line entry, because both prompt overrides return cancel
' straight away. Values can come only from wiring or from the multiline text editor in the menu.
Imports System
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_LatLonLocation : Inherits GH_PersistentParam(Of GH_LonLatCoordinate)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Location", "Loc", "Contains a collection of latitude-longitude coordinates", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
      Return New GH_LonLatCoordinate()
    End Function

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{87391AF3-35FE-4A40-B001-2BD4547CCD45}")
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon() As Bitmap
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
    ''' Returns cancel without prompting and leaves values untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LonLatCoordinate)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function
  End Class
End Namespace
