' Defines the rectangle parameter and the canvas attributes that let persistent rectangles be
' edited with Rhino gumballs. Param_RectangleAttributes makes one gumball per non-null persistent
' rectangle, framed on the rectangle's plane and sized from its box in that plane. While the
' gumball is dragged, RectangleGumball rebuilds the stored Rectangle3d from the gumball frame and
' scale grips. Param_Rectangle wraps Rectangle3d values in GH_Rectangle, prompts for rectangles in
' Rhino, previews wires only, bakes through GH_BakeUtility and publishes an IRcpItem proxy.
Option Strict Off
Option Explicit On

Imports System
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.Base
Imports Rhino.UI
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Parameters
#Region "Attributes"
  ''' <summary>
  ''' Canvas attributes for Param_Rectangle that supply gumball editing of its persistent
  ''' rectangles.
  ''' </summary>
  Friend Class Param_RectangleAttributes
    Inherits GH_FloatingGeometryParamAttributes(Of GH_Rectangle)

    Public Sub New(param As Param_Rectangle)
      MyBase.New(param)
    End Sub
    ''' <summary>
    ''' Yields nothing if the owner is not a Param_Rectangle. Each non-null item's box is taken
    ''' after mapping its plane onto WorldXY, so the box is in the rectangle's own plane
    ''' coordinates. For example, X domain 0 to 4 and Y domain 0 to 2 give a box from (0,0,0) to
    ''' (4,2,0). The gumball is placed on the item's plane with that box.
    ''' </summary>
    Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
      Dim param = TryCast(Owner, Param_Rectangle)
      If param Is Nothing Then Return
      For Each item In param.PersistentData.NonNulls
        Dim itemPlane = item.Value.Plane
        Dim worldBox = item.GetBoundingBox(Rhino.Geometry.Transform.PlaneToPlane(itemPlane, Rhino.Geometry.Plane.WorldXY))
        Dim gball As New Rhino.UI.Gumball.GumballObject()
        gball.SetFromBoundingBox(itemPlane, worldBox)
        Yield New RectangleGumball(item, gball)
      Next
    End Function
    ''' <summary>
    ''' Gumball item bound to one GH_Rectangle, using the shared appearance settings below.
    ''' </summary>
    Protected Class RectangleGumball
      Inherits ItemGumball

      ''' <summary>
      ''' One settings object is shared by all instances. Menu and relocation are off, rotation and
      ''' scaling are on for every axis, and translation is allowed only within the frame's XY
      ''' plane.
      ''' </summary>
      Private Shared ReadOnly Settings As New Rhino.UI.Gumball.GumballAppearanceSettings() With {
        .MenuEnabled = False, .RotateXEnabled = True, .RotateYEnabled = True, .RotateZEnabled = True, .ScaleXEnabled = True, .ScaleYEnabled = True, .ScaleZEnabled = True, .TranslateXYEnabled = True, .TranslateYZEnabled = False, .TranslateZXEnabled = False, .RelocateEnabled = False, .Radius = 50
      }
      Public Sub New(ByVal value As GH_Rectangle, ByVal gumball As Rhino.UI.Gumball.GumballObject)
        MyBase.New(value, gumball, Settings)
      End Sub

      Public Overrides Function OnMouseMove(e As MouseCallbackEventArgs) As Boolean

        ' The reference id is cleared as soon as the rectangle is edited by hand, so the edited
        ' value no longer points at a referenced object.
        Value.ReferenceID = Guid.Empty

        Dim frame = Me.Conduit.Gumball.Frame.Plane
        ' Each interval is centred on the frame origin and spans twice the scale grip distance.
        ' Grip distances of 3 and 2 give X from -3 to 3 and Y from -2 to 2, a 6 by 4 rectangle.
        Dim intervalX = New Rhino.Geometry.Interval(-Me.Conduit.Gumball.Frame.ScaleGripDistance.X, Me.Conduit.Gumball.Frame.ScaleGripDistance.X)
        Dim intervalY = New Rhino.Geometry.Interval(-Me.Conduit.Gumball.Frame.ScaleGripDistance.Y, Me.Conduit.Gumball.Frame.ScaleGripDistance.Y)
        ' A negative grip distance gives a decreasing interval, which is made increasing while the
        ' matching frame axis is reversed. For example, X grip -3 gives 3 to -3, which becomes -3
        ' to 3 on -XAxis.
        If intervalX.IsDecreasing Then
          intervalX.MakeIncreasing()
          frame = New Rhino.Geometry.Plane(frame.Origin, -frame.XAxis, frame.YAxis)
        End If
        If intervalY.IsDecreasing Then
          intervalY.MakeIncreasing()
          frame = New Rhino.Geometry.Plane(frame.Origin, frame.XAxis, -frame.YAxis)
        End If
        ' The stored value is replaced as a whole with a rectangle built from the adjusted frame
        ' and intervals.
        Value.Value = New Rhino.Geometry.Rectangle3d(frame, intervalX, intervalY)

        Return True
      End Function
    End Class
  End Class
#End Region

  ''' <summary>
  ''' Autocomplete entries for the input side and the output side, each naming a component by id.
  ''' </summary>
  <ParameterAutocompleteAttribute(GH_ParameterSide.[Input], "{D93100B6-D50B-40b2-831A-814659DC38E3}")>
  <ParameterAutocompleteAttribute(GH_ParameterSide.Output, "{E5C33A79-53D5-4F2B-9A97-D3D45C780EDC}")>
  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Rectangle", "Rec", "Contains a collection of rectangles", "Params", "Geometry"))
      ' Preview starts on, because this class's own m_hidden field is cleared after the base
      ' constructor.
      Me.m_hidden = False
    End Sub

    ''' <summary>
    ''' Always create Param_RectangleAttributes for this parameter.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_RectangleAttributes(Me)
    End Sub

#Region "Customisation"
    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Rectangle
      ' Only a Rhino.Geometry.Rectangle3d value is wrapped directly. Anything else returns Nothing
      ' from this method.
      If TypeOf data Is Rhino.Geometry.Rectangle3d Then
        Return New GH_Rectangle(DirectCast(data, Rhino.Geometry.Rectangle3d))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      ' A Nothing result from the rectangle getter is reported as cancel.
      value = Getters.GH_RectangleGetter.GetRectangle()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
      values = Getters.GH_RectangleGetter.GetRectangles()
      ' An empty or Nothing list is reported as cancel, so success carries at least one rectangle.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Exposure & Icon"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
      End Get
    End Property
#End Region

#Region "Docs"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Help page: title, a description containing HTML line breaks, three black-on-white remarks,
      ' then rendering by HtmlFormat.
      Dim _doc As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Rectangle parameter",
        .Description = "Represents a collection of Rectangle primitives. Rectangles are stored as parametric (non-nurbs) curves internally " &
                       "and can thus not be linked to rectangular curve objects in the Rhino model since rectangles in Rhino are not guaranteed " &
                       "to remain rectangles; both linear transforms and morphs might turn them into parallelograms or nurbs curves. <BR> <BR> " & Environment.NewLine &
                       "Rectangle parameters are capable of storing persistent data. " &
                       "You can set the persistent records through the parameter menu.",
        .ContactURI = "https://discourse.teltera.com/"
      }
      _doc.AddRemark("Rectangles always have a domain from zero to four.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      _doc.AddRemark("Rectangles can instantiate themselves from other parametric rectangles and from rectangular curves. Although Rectangle parameters " &
                     "do not accept Rhino object references, they are able to recognize rectangular nurbs curves when they are offered as input. This means " &
                     "you can sometimes feed rectangles through components that accept and output curve geometry and still end up with valid rectangles on the " &
                     "other end.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      _doc.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return _doc.HtmlFormat()
    End Function
#End Region

#Region "IGH_PreviewObject Members"
    ''' <summary>
    ''' Backing field for Hidden, read and written without any change check.
    ''' </summary>
    Private m_hidden As Boolean
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Rectangles are always preview capable, regardless of content.
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Draws nothing, so rectangles appear only in the wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when m_data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes all of m_data into the given document through a utility bound to the owning
      ' Grasshopper document, then appends the new ids to the caller's list.
      Dim bake = New GH_BakeUtility(OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Publishes this parameter as an IRcpItem through the generic
      ' GH_PersistentParamPublishProxy.
      Return New GH_PersistentParam(Of GH_Rectangle).GH_PersistentParamPublishProxy(Me)
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Parsed from a constant on each access, so every call returns the same identifier.
        Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
      End Get
    End Property

  End Class
End Namespace
