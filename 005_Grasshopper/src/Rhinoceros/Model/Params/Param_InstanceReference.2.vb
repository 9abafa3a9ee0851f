' Defines the Grasshopper parameter that stores block instances as GH_InstanceReference items,
' picks them from the Rhino model, previews them and bakes them back into a document.
' PreferredCast wraps raw InstanceReferenceGeometry values, and the prompts hand the picking to
' GH_InstanceReferenceGetter. Preview drawing relies on helpers of the base class. Baking relies
' on GH_BakeUtility, which receives the data tree m_data and reports the ids of the objects it
' added.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports My.Resources
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_InstanceReference
    Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ' ==============================
    ' Base class overrides
    ' ==============================
    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                        "Block Instance",
                        "Block Instance",
                        "Contains a collection of block instances",
                        "Rhino",
                        "Blocks"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_InstanceReference
      Return New GH_InstanceReference()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_InstanceReference
      ' Only InstanceReferenceGeometry is wrapped here; any other input returns Nothing.
      If Not TypeOf data Is InstanceReferenceGeometry Then Return Nothing
      Return New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
    End Function

    ''' <summary>
    ''' A getter result of Nothing is treated as the user cancelling.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
      value = GH_InstanceReferenceGetter.GetInstanceReference()

      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' An empty selection counts as a cancel, just like Nothing, so a successful plural prompt
    ''' always carries at least one item.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_InstanceReference)) As GH_GetterResult
      values = GH_InstanceReferenceGetter.GetInstanceReferences()

      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed id for this parameter type; saved documents refer to the parameter by it, so it
        ' must not change.
        Return New Guid("{6e669311-7c38-400b-94bd-cc3684c71204}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_InstanceReference_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
                .Title = "Block instance parameter",
                .Description = "Represents a collection of block instances.",
                .ContactURI = "https://forum.example/"}

      Return html.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    ' ==============================
    ' Preview and bake implementation
    ' ==============================
    Private _hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(Value As Boolean)
        _hidden = Value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Meshes are drawn only in shaded preview mode and only on displays that support shading.
      If args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading Then
        Preview_DrawMeshes(args)
      End If
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in wireframe and shaded modes alike; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered whenever the data tree holds any items.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates with Nothing attributes, which leaves the choice of attributes to
      ' GH_BakeUtility.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is built for the owning Grasshopper document and bakes m_data into the Rhino
      ' document. The ids it reports are then appended to the caller's list.
      Dim baseUtil As New GH_BakeUtility(OnPingDocument())
      baseUtil.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(baseUtil.BakedIds)
    End Sub
  End Class
End Namespace
