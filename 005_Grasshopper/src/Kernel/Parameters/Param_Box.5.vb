' Holds oriented boxes as persistent geometry for a canvas parameter, and lets them be drawn in
' the viewports and baked into a Rhino document. Persistent values are picked through the box
' getter, one or many at a time. Preview calls pass straight to the base class helpers for the
' clipping box, meshes and wires, while the hidden flag is only stored here. Baking walks the
' collected data and appends the id of each object that bakes successfully to the caller's list.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a collection of box geometry on the Grasshopper Canvas.
  ''' </summary>
  Public Class Param_Box
    Inherits GH_PersistentGeometryParam(Of GH_Box)
    Implements Kernel.IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Backing value for Hidden; it starts False.
    ''' </summary>
    Private m_hidden As Boolean = False

#Region "Constructor"
    ''' <summary>
    ''' Call the base constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Box", "Box", "Represents a collection of oriented Boxes", "Params", "Geometry"))
    End Sub
#End Region

#Region "UI methods"
    Protected Overrides Function InstantiateT() As GH_Box
      Return New GH_Box()
    End Function
    ''' <summary>
    ''' Only a Rhino.Geometry.Box structure is wrapped directly; anything else yields Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Box
      If TypeOf data Is Rhino.Geometry.Box Then
        Dim bx As Rhino.Geometry.Box = CType(data, Rhino.Geometry.Box)
        Return New GH_Box(bx)
      End If
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
      ' The getter returning Nothing is treated as a cancelled prompt.
      value = Getters.GH_BoxGetter.GetBox()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult
      values = Getters.GH_BoxGetter.GetBoxes()
      ' A null list and an empty list both count as cancel, so success means at least one box was
      ' picked.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel Else Return GH_GetterResult.success
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the tertiary exposure of the Box parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    ''' <summary>
    ''' Gets the default icon for the Box parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Box_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Box parameter"
      html.Description = "Represents a collection of oriented Box geometry. Box parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@plugin.example"
      html.AddRemark("Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, box primitives can have any orientation in world space. A Box is defined by a Plane and three numeric domains.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("Box parameters accept data in multiple formats. When confronted with any kind of non-box geometry, the world boundingbox of that geometry will be used to instantiate a new Box", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
#End Region

#Region "Preview methods"
    ''' <summary>
    ''' Support hidden preview.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    ''' <summary>
    ''' Boxes are always previewed.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Bounding Box required by the preview engine.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The clipping box is produced by the base helper on every read; nothing is stored in this
        ' class.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Draw all meshes in the Data tree.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    ''' <summary>
    ''' Draw all wires in the Data tree.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "Bake methods"
    ''' <summary>
    ''' Only baked data if the internal data set is non-null.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake capability depends only on whether the collected data tree is empty; null items
        ' inside it are skipped later in BakeGeometry.
        Return (Not m_data.IsEmpty)
      End Get
    End Property

    ''' <summary>
    ''' Bakes geometry with default attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes, so the overload below substitutes the document
      ' defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bakes geometry with OVERRIDE attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' With no attributes supplied, one default set from the document is used for every item in
      ' this call.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' Each item in the data is taken as IGH_BakeAwareData, and null entries are skipped.
      For Each item As IGH_BakeAwareData In m_data
        If item Is Nothing Then
          Continue For
        End If

        Dim obj_id As Guid = Nothing
        ' An id is appended only when the item reports a successful bake. The caller's list is
        ' added to and not cleared here, so three items of which one fails add two ids.
        If item.BakeGeometry(doc, att, obj_id) Then
          obj_ids.Add(obj_id)
        End If
      Next
    End Sub
#End Region

#Region "Obsolete methods"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
      End Get
    End Property
#End Region

  End Class

End Namespace
