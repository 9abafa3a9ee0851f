' Holds centermark goo as a geometry parameter that previews and bakes its own data. PreferredCast
' wraps raw Centermark values. Persistent values come from the singular or plural getter, and a
' missing or empty result is treated as a cancel. The preview box comes from the stored data, and
' only wires are drawn. Baking iterates the stored data and lets each goo add itself to the Rhino
' document, gathering the returned ids.
Imports System.Collections.Generic

Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports System.Drawing
Imports System.Linq
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Centermark goo parameter
  ''' </summary>
  Public Class Param_Centermark
    Inherits GH_PersistentGeometryParam(Of GH_Centermark)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' Create a new instance of the Centermark parameter
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Centermark", "Centermark", "Contains a collection of centermarks", "Params", "Geometry"))
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Shown in the quarternary toolbar section inside a dropdown group.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for this component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_Centermark
      Return New GH_Centermark()
    End Function

    ''' <summary>
    ''' Wraps Centermark input in a new goo; any other data returns Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Centermark
      ' Wraps only a raw Centermark; every other input gets Nothing, meaning there is no preferred
      ' conversion.
      If TypeOf data Is Centermark Then
        Return New GH_Centermark(CType(data, Centermark))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
      value = GH_CentermarkGetter.GetCentermark()
      ' A getter result of Nothing becomes a cancel.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
      values = GH_CentermarkGetter.GetCentermarks()
      ' A Nothing list or an empty list is a cancel, so success requires at least one centermark.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return New GH_HtmlFormatter(Me) With {
    .Title = "Centermark parameter",
    .Description = "Represents a collection of centermarks.",
    .ContactURI = "https://discourse.teltera.com/"
  }.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Defers entirely to the base reading.
      Return MyBase.Read(reader)
    End Function

#Region "IGH_PreviewObject Implementation"

    ''' <summary>
    ''' Defaults to False, so the parameter previews until it is hidden.
    ''' </summary>
    Public Property Hidden As Boolean = False Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean _
    Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always True, independent of the stored data.
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox _
                    Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed afresh from the stored data whenever it is read.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Centermarks have no shaded pass; their whole preview is drawn by DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) _
    Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) _
    Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in Wireframe and Shaded modes, and nothing in any other mode.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

#Region "IGH_BakeAwareObject Implementation"

    Public ReadOnly Property IsBakeCapable As Boolean _
    Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bakeable as soon as the stored data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) _
    Implements IGH_BakeAwareObject.BakeGeometry
      ' Supplies Nothing for the attributes, so each goo's bake decides which attributes to use.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) _
    Implements IGH_BakeAwareObject.BakeGeometry
      If (m_data IsNot Nothing) Then
        Dim count As Integer = 0
        For Each item As Object In m_data
          ' Null entries add nothing to obj_ids.
          If item Is Nothing Then Continue For
          Dim ghCentermark As GH_Centermark = DirectCast(item, GH_Centermark)
          Dim obj_guid As Guid = Guid.Empty
          If ghCentermark IsNot Nothing Then
            ' obj_guid is filled by reference and then appended, giving one id per non-null item
            ' in data order.
            ghCentermark.BakeGeometry(doc, att, obj_guid)
            obj_ids.Add(obj_guid)
            count += 1
          End If
        Next
      End If
    End Sub

#End Region
  End Class
End Namespace
