' Holds parametric circles as GH_Circle values, wrapping Rhino Circle input directly and asking
' the user for circles through GH_CircleGetter. Unlike the Box and Brep parameters, it derives
' from the plain persistent parameter base and implements preview and bake but not render.
' Previews draw wires only, and baking sends each non-null collected item to the Rhino document,
' gathering the ids of those that bake.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.Input
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a parametric non-nurbs circle parameter component.
  ''' </summary>
  Public Class Param_Circle
    Inherits GH_PersistentParam(Of GH_Circle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Properties"
#Region "Core properties"
    ''' <summary>
    ''' Initializes a new instance of the Param_Circle class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Circle", "Circle", "Contains a collection of circles", "Params", "Geometry"))
    End Sub
#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Circle
      Return New GH_Circle
    End Function
    ''' <summary>
    ''' Only a Rhino.Geometry.Circle value is wrapped directly; returning Nothing reports that no
    ''' direct wrap applies.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Circle
      If TypeOf data Is Circle Then
        Return New GH_Circle(DirectCast(data, Circle))
      End If
      Return Nothing
    End Function
#End Region

#Region "Prompting Heuristics"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
      ' A Nothing result from the getter turns into cancel; any circle returned becomes success.
      value = GH_CircleGetter.GetCircle
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult
      values = GH_CircleGetter.GetCircles
      ' A null or empty list cancels, so success guarantees at least one circle.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Menu"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Secondary exposure level, shared with the Colour parameter.
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Circle parameter"
      html.Description = "Represents a collection of Circle primitives. Circles are stored as parametric (non-nurbs) curves internally and can thus not be linked to circular curve objects in the Rhino model since circles in Rhino are not guaranteed to remain circles; both linear transforms and morphs might turn them into ellipses or nurbs curves. <BR> <BR> " & System.Environment.NewLine &
                         "Circle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "info@studio.example"

      html.AddRemark("Circles always have a domain from zero to two times pi (0.0 ~ 2.0*Pi).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Circles can instantiate themselves from other parametric circles and from circular curves. Although Circle parameters do not accept Rhino object references, they are able to recognize circular nurbs curves when they are offered as input. This means you can sometimes feed circles through components that accept and output curve geometry and still end up with valid circles on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#End Region

#Region "Preview mechanism"
    ''' <summary>
    ''' Backing field for the Hidden preview flag; a new circle parameter is visible by default.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is claimed regardless of how much data the parameter holds.
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from the current data by the base helper each time it is read.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Left empty, so no shaded meshes are drawn for circles.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Circles show only as wires, drawn by the base helper.
      Preview_DrawWires(args)
    End Sub
#End Region

#End Region

#Region "Baking"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is allowed only when collected data is present.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates with Nothing as the attributes, which the fuller overload swaps for the
      ' document's defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' The id variable is shared across iterations and only recorded when a bake succeeds, so
      ' nulls and failed bakes add nothing to obj_ids.
      Dim id As Guid
      For Each geometry As IGH_BakeAwareData In m_data
        If geometry Is Nothing Then Continue For
        If geometry.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

#Region "Id"
    ''' <summary>
    ''' Provides an Identifier for this component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Fixed identifier, identical for every circle parameter instance.
        Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
      End Get
    End Property
#End Region
  End Class
End Namespace
