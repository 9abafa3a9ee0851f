' Declares two parameters for GH_Interval2D data. The first derives from GH_Param and only
' supplies a hidden exposure, an obsolete icon, help text, a name and its own component id. The
' second derives from GH_PersistentParam and overrides the persistent-data hooks so that both
' prompts report cancel, no preferred cast is offered and no custom single-value menu item is
' built. It is also hidden, and it carries four autocomplete attributes: two for inputs and two
' for outputs.
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry

Imports System.Drawing.Drawing2D

Imports GH_IO.Serialization
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Interval2D_OBSOLETE

    Inherits GH_Param(Of GH_Interval2D)

#Region "Properties"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter out of the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_par_obsolete
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>OBSOLETE: Use Param_Interval2D instead. This is a exact copy.</p>"
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain2D (obsolete)", "Obs.", "Represents a collection of 2D domains", "Params", "Primitive"))
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This id is distinct from the one in Param_Interval2D, so the two classes are told apart
        ' by id.
        Return New Guid("{a62b64ac-eefe-49f5-8b55-9160310afad4}")
      End Get
    End Property
#End Region

  End Class

  ''' <summary>
  ''' Each attribute pairs a parameter side with a component id.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{8555A743-36C1-42b8-ABCC-06D9CB94519F}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9083B87F-A98C-4e41-9591-077AE4220B19}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{F0ADFC96-B175-46a6-80C7-2B0EE17395C4}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{47C30F9D-B685-4d4d-9B20-5B60E48D5AF8}")>
  Public Class Param_Interval2D
    Inherits GH_PersistentParam(Of GH_Interval2D)


#Region "Methods"
    Protected Overrides Function InstantiateT() As GH_Interval2D
      Return New GH_Interval2D()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Interval2D
      ' Returning Nothing means no preferred cast is supplied for incoming data.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval2D) As GH_GetterResult
      ' No interactive input is offered. Both prompts report cancel and leave the ByRef argument
      ' unchanged.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval2D)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' Nothing means no custom single-value item is added to the context menu.
      Return Nothing
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_par_interval2d
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Interval 2D"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>2D domains are used for mapping plane coordinates, e.g. the initial help screen in Grasshopper. Two domains; U and V make up interval 2D elements which can be integer, floating point or boolean values.</p>"
    End Function

#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain2D", "Domain2D", "Contains a collection of two dimensional intervals", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2e3d0b2b-3e7a-4e2d-bcdd-46b020f2081d}")
      End Get
    End Property

#End Region

  End Class
End Namespace
