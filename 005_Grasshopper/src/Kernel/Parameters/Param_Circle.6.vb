' Holds parametric circles as persistent data for a canvas parameter, with viewport preview and
' baking into a Rhino document. Circles are picked through the circle getter, one or several at a
' time. Unlike the box and Brep parameters, it derives from the plain persistent parameter base.
' It still uses the base preview helpers for its clipping box and wires, and draws no meshes.
' Baking applies the given or default attributes to each item and collects the ids of successful
' bakes.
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
  ''' Represents a collection of circle geometry on the Grasshopper Canvas.
  ''' </summary>
  Public Class Param_Circle
    Inherits GH_PersistentParam(Of GH_Circle)
    Implements Kernel.IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Backing store for Hidden, initially False.
    ''' </summary>
    Private m_hidden As Boolean = False

#Region "Constructor"
    ''' <summary>
    ''' Call the base constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Circle", "Circle", "Represents a collection of 3D Circles", "Params", "Geometry"))
    End Sub
#End Region

#Region "UI methods"
    Protected Overrides Function InstantiateT() As GH_Circle
      Return New GH_Circle()
    End Function
    ''' <summary>
    ''' A Rhino.Geometry.Circle structure is wrapped directly; other types give Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Circle
      If TypeOf data Is Rhino.Geometry.Circle Then
        Dim bx As Rhino.Geometry.Circle = CType(data, Rhino.Geometry.Circle)
        Return New GH_Circle(bx)
      End If
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
      ' No circle picked means cancel.
      value = Getters.GH_CircleGetter.GetCircle()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult
      values = Getters.GH_CircleGetter.GetCircles()
      ' Null and empty lists are both cancel, so success requires at least one circle.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel Else Return GH_GetterResult.success
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the secondary exposure of the Circle parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Gets the default icon for the Circle parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Circle parameter"
      html.Description = "Represents a collection of Circle primitives. Circles are stored as parametric (non-nurbs) curves internally and can thus not be linked to circular curve objects in the Rhino model since circles in Rhino are not guaranteed to remain circles; both linear transforms and morphs might turn them into ellipses or nurbs curves. <BR> <BR> " & Global_Proc.lf & "Circle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@plugin.example"
      html.AddRemark("Circles always have a domain from zero to two times pi (0.0 ~ 2.0*Pi).", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("Circles can instantiate themselves from other parametric circles and from circular curves. Although Circle parameters do not accept Rhino object references, they are able to recognize circular nurbs curves when they are offered as input. This means you can sometimes feed circles through components that accept and output curve geometry and still end up with valid circles on the other end.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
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
    ''' Circle parameter is always previewed.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Bounding box required by the preview engine.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed by the base helper on each read and not kept in this class.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' No meshes to draw... 
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes
    End Sub

    ''' <summary>
    ''' Draw all wires in the Data tree.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
      ' Circles appear only through this wire pass, since the mesh pass above draws nothing.
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "Bake methods"
    ''' <summary>
    ''' Only bake data if the internal data set is non-null.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Depends only on whether the collected data tree is empty; null items are skipped at bake
        ' time.
        Return (Not m_data.IsEmpty)
      End Get
    End Property

    ''' <summary>
    ''' Bakes geometry with default attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Nothing as attributes lets the overload below use the document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bakes geometry with OVERRIDE attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' One default attribute set is created per call and used for every circle.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' Items are read as IGH_BakeAwareData, and null items are passed over.
      For Each item As IGH_BakeAwareData In m_data
        If item Is Nothing Then
          Continue For
        End If

        Dim obj_id As Guid = Nothing
        ' An id is appended only for a successful bake, and the list keeps its earlier entries.
        ' For example, baking two circles into a list that already holds one id leaves three.
        If item.BakeGeometry(doc, att, obj_id) Then
          obj_ids.Add(obj_id)
        End If
      Next
    End Sub
#End Region

#Region "Obsolete methods"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
      End Get
    End Property
#End Region

  End Class

End Namespace
