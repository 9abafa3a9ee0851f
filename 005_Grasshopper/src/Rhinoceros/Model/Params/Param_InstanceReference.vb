' Holds block instance references as a Grasshopper parameter, with a preview in the Rhino
' viewports and baking into a Rhino document. Raw InstanceReferenceGeometry is wrapped by
' PreferredCast, and interactive picking goes through the static GH_InstanceReferenceGetter
' helpers. Preview members pass the document's preview mode and the display's shading support to
' the base Preview_* helpers. Baking reads the volatile data m_data: the two BakeGeometry
' overloads funnel into one GH_BakeUtility pass, and the ids it creates go into the caller's list.
Imports System.Drawing
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_InstanceReference
    Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of this parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(
        New GH_InstanceDescription(
          "Block Instance",
          "Block Instance",
          "Contains a collection of block instances",
          "Params", "Geometry")
      )
    End Sub

#Region "Params Hints Override"
    ''' <summary>
    ''' Factory the generic base calls whenever it needs a blank item of this parameter's type;
    ''' every call returns a new instance.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_InstanceReference
      Return New GH_InstanceReference()
    End Function

    ''' <summary>
    ''' Only InstanceReferenceGeometry is wrapped directly here; returning Nothing signals that this
    ''' shortcut does not apply to the given object.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_InstanceReference
      If TypeOf data Is InstanceReferenceGeometry Then
        Return New GH_InstanceReference(CType(data, InstanceReferenceGeometry))
      End If
      Return Nothing
    End Function
#End Region

#Region "Getters"
    ''' <summary>
    ''' The getter yields Nothing when the user aborts the pick, and that is reported as cancel
    ''' rather than as success with an empty value.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
      value = Getters.GH_InstanceReferenceGetter.GetInstanceReference()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' A Nothing list and an empty list are both reported as cancel, so picking zero instances is
    ''' treated the same as aborting.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_InstanceReference)) As GH_GetterResult
      values = Getters.GH_InstanceReferenceGetter.GetInstanceReferences()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function
#End Region

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{6E669311-7C38-400B-94BD-CC3684C71204}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are OR-combined, so the parameter is placed in the seventh exposure section
        ' and also listed in that section's dropdown.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_InstanceReference_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim desc = New GH_HtmlFormatter(Me) With {
          .Title = "Block instance parameter",
          .Description = "Represents a collection of block instances.",
          .ContactURI = "https://forum.example/"
      }
      Return desc.HtmlFormat()
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#Region "Volatile data (simplification of the generic class)"
    ''' <summary>
    ''' Backing field for Hidden; it starts False, so a new parameter begins with its preview shown.
    ''' </summary>
    Private _hidden As Boolean = False

    ''' <summary>Do not show any special preview on data</summary>
    Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(Value As Boolean)
        _hidden = Value
      End Set
    End Property

    ''' <summary>Geometry is drawable always.</summary>
    ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Recomputed from the current data through the base helper on every read; nothing is cached
    ''' here.
    ''' </summary>
    ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Meshes are drawn only when the document is in shaded preview mode and the display pipeline
      ' can shade; in any other case the method returns without drawing.
      If args.Document.PreviewMode <> GH_PreviewMode.Shaded Then Exit Sub
      If args.Display.SupportsShading = False Then Exit Sub
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn in both wireframe and shaded modes, so shaded previews show edges over the
      ' meshes; any other mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub

    ''' <summary>
    ''' Gets whether there is any geometry to bake. Implementation required for IGH_BakeAwareObject.
    ''' </summary>
    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered exactly when the volatile data tree from the current solution is not
        ' empty.
        Return Not (m_data.IsEmpty)
      End Get
    End Property

    ''' <summary>
    ''' Bake the preview geometry for this Param. Implementation required for IGH_BakeAwareObject.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing for the attributes, leaving attribute handling to the full overload
      ' and its bake utility.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bake the preview geometry for this param. Implementation required for IGH_BakeAwareObject.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility gets the owning document from OnPingDocument; ids of the objects it bakes are
      ' appended, so entries already in obj_ids are kept.
      Dim bk As New GH_BakeUtility(OnPingDocument)
      bk.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bk.BakedIds)
    End Sub
#End Region

  End Class
End Namespace
