' Defines the parameter that stores and passes radial dimensions as GH_RadialDimension. Data
' arrives either by wrapping a RhinoCommon RadialDimension in PreferredCast or through
' GH_RadialDimensionGetter when the user picks from Rhino. The same data, held in m_data, feeds
' the viewport preview through the base class's clipping-box and wire-drawing helpers, and is
' handed whole to GH_BakeUtility when baking.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Commands
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_RadialDimension
    Inherits GH_PersistentGeometryParam(Of GH_RadialDimension)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Boxes"


#End Region

#Region "standard param methods"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Radial Dimension", "Radial Dimension", "Contains a collection of radial dimensions", "Params", "Geometry"))
    End Sub


    Protected Overrides Function InstantiateT() As GH_RadialDimension
      Return New GH_RadialDimension
    End Function

    ''' <summary>
    ''' Only a RadialDimension instance gets a direct wrapper; any other input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_RadialDimension
      If TypeOf data Is RadialDimension Then
        Return New GH_RadialDimension(DirectCast(data, RadialDimension))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' The getter returns Nothing when nothing was picked, which is mapped to cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(Byref value As GH_RadialDimension) As GH_GetterResult
      value = GH_RadialDimensionGetter.GetRadialDimension
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' Both a Nothing list and an empty one count as cancel, so success always carries at least one
    ''' dimension.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(Byref values As System.Collections.Generic.List(Of GH_RadialDimension)) As GH_GetterResult
      values = GH_RadialDimensionGetter.GetRadialDimensions
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If

    End Function
    ''' <summary>
    ''' Left empty so the base class adds no collection-management item to this parameter's menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

#End Region

#Region "properties"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{9b1495a1-6c40-447a-b8fb-60b7ea71b47f}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_RadialDimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Radial dimension parameter",
        .Description = "Represents a collection of radial dimensions.",
        .ContactURI = "https://forum.example/"
      }
      Return help.HtmlFormat
    End Function

#End Region

#Region "preview methods"
    ''' <summary>
    ''' Backs IGH_PreviewObject.Hidden; it starts False, so a new parameter is previewed.
    ''' </summary>
    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal Value As Boolean)
        _hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Recomputed from the current data on every read rather than cached.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Draws nothing in the mesh pass; all preview output comes from DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub
    ''' <summary>
    ''' Wireframe and shaded modes both draw wires; any other preview mode draws nothing.
    ''' </summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "baking"
    ''' <summary>
    ''' Baking is offered only while the parameter holds data.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not Me.m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Delegates with Nothing attributes, leaving their choice to GH_BakeUtility.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility receives the document that owns this parameter; ids of baked objects are
      ' appended to obj_ids, so entries already in the list are kept.
      Dim bake As New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
