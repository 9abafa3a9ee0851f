' Defines the Box parameter, which stores oriented boxes as GH_Box. Users can pick boxes in the
' Rhino viewport through GH_BoxGetter, and the parameter draws its boxes in the preview and bakes
' them into a Rhino document. Raw Rhino Box values are wrapped directly by PreferredCast. The
' preview members hand their work to the base class's Preview_ helpers, while the hidden flag is
' kept in this class. Baking walks the stored data and reports the id of each object that was
' successfully added.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Box
    Inherits GH_PersistentGeometryParam(Of GH_Box)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region " Properties "

    ''' <summary>
    ''' Places the parameter on the Params &gt; Geometry tab through its instance description.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Box", "Box", "Represents a collection of oriented Boxes", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Box
      Return New GH_Box()
    End Function
#End Region

    ''' <summary>
    ''' Boxed Rhino.Geometry.Box values are wrapped as GH_Box; any other object gives Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Box
      If TypeOf (data) Is Rhino.Geometry.Box Then
        Return New GH_Box(DirectCast(data, Rhino.Geometry.Box))
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Interactive pick of one box. A Nothing result from the getter is treated as a cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
      value = Getters.GH_BoxGetter.GetBox()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    ''' <summary>
    ''' A Nothing list and an empty list both count as cancel, so a success result always carries at
    ''' least one box.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult

      values = Getters.GH_BoxGetter.GetBoxes()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Box_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

      html.Title = "Box parameter"
      html.Description = "Represents a collection of oriented Box geometry. " & _
                         "Box parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@vendor.example"

      html.AddRemark("Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, " & _
                     "box primitives can have any orientation in world space. A Box is defined by a Plane and " & _
                     "three numeric intervals.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Box parameters accept data in multiple formats. " & _
                     "When confronted with any kind of non-box geometry, " & _
                     "the world boundingbox of that geometry will be used to instantiate a new Box", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#Region " IGH_PreviewObject "
    ''' <summary>
    ''' Per-instance preview visibility flag, which defaults to visible.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Private m_hidden As Boolean = False

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Computed from the current data by the base helper on each read; this class caches nothing.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region " IGH_BakeAwareObject "
    ''' <summary>
    ''' Baking is offered as soon as the parameter holds any data.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Convenience overload: it forwards with no attributes, so the document's defaults get used.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Missing attributes are replaced by the document's default attributes before any item is
      ' baked.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      For Each item As Object In m_data
        ' An item that is Nothing comes through the cast as Nothing and is skipped.
        Dim bakeObj As IGH_BakeAwareData = DirectCast(item, IGH_BakeAwareData)
        If bakeObj Is Nothing Then Continue For

        Dim id As Guid
        ' An id is recorded only when the item reports a successful bake, so obj_ids can end up
        ' shorter than the number of items.
        If bakeObj.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

    ''' <summary>
    ''' Constant identifier for this parameter type; each call builds an equal Guid.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
      End Get
    End Property
  End Class

End Namespace
