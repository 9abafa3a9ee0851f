' Defines a Grasshopper parameter for Rhino radial dimensions wrapped as GH_RadialDimension.
' Values reach it in three ways: picking through GH_RadialDimensionGetter in the prompt overrides,
' casting a Rhino.Geometry.RadialDimension in PreferredCast, or the base class's own data
' handling. Preview is limited to wires in the Wireframe and Shaded modes. Baking turns each
' stored wrapper into a Rhino document object and reports its id back to the caller's list.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_RadialDimension
    Inherits GH_PersistentGeometryParam(Of GH_RadialDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Radial Dimension", "Radial Dimension", "Contains a collection of radial dimensions", "Params", "Geometry"))
      ' New instances start with preview shown; Hidden toggles this field later.
      _hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_RadialDimension
      Return New GH_RadialDimension()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_RadialDimension
      ' A Rhino.Geometry.RadialDimension is wrapped directly, and every other input returns
      ' Nothing from this override.
      If TypeOf data Is Rhino.Geometry.RadialDimension Then Return New GH_RadialDimension(CType(data, Rhino.Geometry.RadialDimension))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_RadialDimension) As GH_GetterResult
      value = GH_RadialDimensionGetter.GetRadialDimension()
      ' A Nothing value from the getter means the user aborted, so the prompt reports a cancel.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_RadialDimension)) As GH_GetterResult
      values = GH_RadialDimensionGetter.GetRadialDimensions()
      ' Both a Nothing list and a zero-length list cancel, so a successful plural prompt always
      ' carries at least one dimension.
      If values Is Nothing OrElse values.Count() = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Constant identity of this param type, looked up when saved definitions are loaded, so it
        ' has to stay the same.
        Return New Guid("{9b1495a1-6c40-447a-b8fb-60b7ea71b47f}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Bitwise OR of two exposure flags places the param inside a dropdown in the quarternary
        ' section.
        Return GH_Exposure.dropdown Or GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_RadialDimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim mainHelp As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
        .Title = "Radial dimension parameter",
        .Description = "Represents a collection of radial dimensions.",
        .ContactURI = "https://forum.example/"
      }

      Return mainHelp.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The override only calls the base reader and adds no fields of its own.
      Return MyBase.Read(reader)
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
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

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Delegates to the base helper, which computes the box from the param's current data.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Don't mesh the RadialDimension
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in Wireframe and Shaded modes only, and other preview modes draw nothing.
      ' With DrawViewportMeshes left empty, these dimensions never render as meshes.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe, GH_PreviewMode.Shaded
          Preview_DrawWires(args)
          Return
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' The param reports itself bakeable only while m_data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing for the attributes lets the bake logic live in the full overload alone.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If m_data Is Nothing Then
        ' Without data the method returns before touching obj_ids.
        Return
      End If

      Dim count As Integer = 0

      ' Null entries and failed bakes are skipped. Every other entry appends one id to obj_ids, in data order.
      For Each value As Object In m_data
        If value Is Nothing Then
          Continue For
        End If

        ' Entries are cast to GH_RadialDimension, the wrapper type this param stores.
        Dim dimension As GH_RadialDimension = CType(value, GH_RadialDimension)

        ' The id starts as Guid.Empty. It is appended only when BakeGeometry reports success.
        Dim objectId As Guid = Guid.Empty
        If dimension IsNot Nothing Then
          If dimension.BakeGeometry(doc, att, objectId) Then
            obj_ids.Add(objectId)
            count += 1
          End If
        End If
      Next
    End Sub
  End Class
End Namespace
