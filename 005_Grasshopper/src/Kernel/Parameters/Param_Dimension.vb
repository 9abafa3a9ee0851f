' Defines three parameters that hold linear, ordinate and radial dimension annotations, all built
' on the same persistent-geometry base, so one pattern repeats for each type. Data arrives in one
' of two ways. PreferredCast wraps a raw Rhino dimension, and the Prompt_ methods let the user
' pick dimensions in the viewport through the matching getter. The stored items in m_data then
' drive the rest: the preview members draw them and size the clipping box, and the bake members
' copy them into a Rhino document. Baking is offered only once m_data holds at least one item.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports My.Resources
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Grasshopper.Getters
Imports Rhino
Imports GH_GUI = Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Parameter for linear dimensions; the stored type is the GH_LinearDimension wrapper, not the
  ''' Rhino LinearDimension itself.
  ''' </summary>
  Public Class Param_LinearDimension
    Inherits GH_PersistentGeometryParam(Of Types.GH_LinearDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      ' Name and nickname are the same text; the last two arguments place the parameter under the
      ' Params tab, Geometry group.
      MyBase.New(New Kernel.GH_InstanceDescription("Linear Dimension", "Linear Dimension", "Contains a collection of linear dimensions", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_LinearDimension
      ' Supplies a new, empty wrapper whenever the base class needs a fresh instance of the stored
      ' type.
      Return New Types.GH_LinearDimension()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_LinearDimension
      ' Only a raw Rhino LinearDimension is wrapped directly; any other object, including Nothing
      ' or an already wrapped value, falls through to Nothing, so no preferred conversion is
      ' offered.
      If TypeOf data Is LinearDimension Then
        Return New Types.GH_LinearDimension(CType(data, LinearDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_LinearDimension) As GH_GetterResult
      ' The getter returns Nothing when the user makes no pick, and this method reports that as a
      ' cancel rather than storing a null item.
      value = GH_LinearDimensionGetter.GetLinearDimension()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_LinearDimension)) As GH_GetterResult
      values = GH_LinearDimensionGetter.GetLinearDimensions()
      ' An empty selection also counts as a cancel, so success always comes with at least one
      ' dimension.
      If (values Is Nothing OrElse (values.Count = 0)) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Empty override, so no collection-management entries are added to this parameter's context
    ''' menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Fixed identity for this parameter type; changing it would stop saved files from
        ' resolving to this class.
        Return New Guid("{ba477838-8571-4bfe-8e3c-cd71bd946d7d}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The two flags are combined with Or, placing the parameter in the fourth toolbar section
        ' and inside its drop-down panel.
        Return (GH_Exposure.dropdown Or GH_Exposure.quarternary)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_Dimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Builds the help page from the instance description, then sets the title and description
      ' before rendering to HTML.
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Linear dimension parameter"
      m_html.Description = "Represents a collection of linear dimensions."
      m_html.ContactURI = "https://forum.example/"

      Return m_html.HtmlFormat()
    End Function

    Public Overrides Function [Read](ByVal reader As GH_IReader) As Boolean
      ' Adds nothing of its own to reading; the base result is passed through, so a False from the
      ' base still signals a failed read.
      Dim parent As Boolean = MyBase.Read(reader)
      Return parent
    End Function

    ' === Preview
#Region "Preview"
    ''' <summary>
    ''' Backing value for Hidden; it starts False, so a new instance is not marked hidden.
    ''' </summary>
    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always True, so any instance can be previewed whether or not it holds data.
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed on each access by the base-class helper from the current items; nothing is
        ' cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Dimensions are drawn only as wires, so the mesh pass is left empty.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub


    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Shaded and Wireframe both draw the same wires; any other preview mode matches no case and
      ' nothing is drawn.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True only when m_data holds at least one item; an empty parameter reports False.
        Return (m_data.IsEmpty = False)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing attributes, so the three-argument overload bakes without
      ' caller-supplied attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility is tied to the document that owns this parameter, found through
      ' OnPingDocument.
      Dim bakeUtil = New GH_BakeUtility(OnPingDocument)
      ' Every item in m_data is baked into doc with att, which is Nothing when reached through the
      ' two-argument overload.
      bakeUtil.BakeObjects(m_data, att, doc)
      ' Appends the new object ids to the caller's list without clearing it, so one list can
      ' collect ids across several bakes.
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub

  End Class

  ''' <summary>
  ''' Same structure as the linear parameter, but it stores GH_OrdinateDimension wrappers and has
  ''' its own type id and icon.
  ''' </summary>
  Public Class Param_OrdinateDimension
    Inherits GH_PersistentGeometryParam(Of Types.GH_OrdinateDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New Kernel.GH_InstanceDescription("Ordinate Dimension", "Ordinate Dimension", "Contains a collection of ordinate dimensions", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_OrdinateDimension
      Return New Types.GH_OrdinateDimension()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_OrdinateDimension
      ' Wraps only a raw Rhino OrdinateDimension; all other input, Nothing included, yields
      ' Nothing.
      If TypeOf data Is OrdinateDimension Then
        Return New Types.GH_OrdinateDimension(CType(data, OrdinateDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_OrdinateDimension) As GH_GetterResult
      ' A Nothing result from the ordinate getter becomes a cancel instead of a stored null.
      value = GH_OrdinateDimensionGetter.GetOrdinateDimension()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_OrdinateDimension)) As GH_GetterResult
      ' Both Nothing and an empty list from the ordinate getter end as a cancel.
      values = GH_OrdinateDimensionGetter.GetOrdinateDimensions()
      If (values Is Nothing OrElse (values.Count = 0)) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{b23c41cf-6b36-46f1-9843-bcc0d9d69301}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return (GH_Exposure.dropdown Or GH_Exposure.quarternary)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_OrdinateDimensionSettings_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Ordinate dimension parameter"
      m_html.Description = "Represents a collection of ordinate dimensions."
      m_html.ContactURI = "https://forum.example/"

      Return m_html.HtmlFormat()
    End Function

    Public Overrides Function [Read](ByVal reader As GH_IReader) As Boolean
      Dim parent As Boolean = MyBase.Read(reader)
      Return parent
    End Function

    ' === Preview
#Region "Preview"

    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub


    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' As with linear dimensions, only Shaded and Wireframe modes draw; the remaining modes skip
      ' drawing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is available only while the stored data is non-empty.
        Return (m_data.IsEmpty = False)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes into doc through a utility bound to the owning document, then adds the created ids
      ' to obj_ids.
      Dim bakeUtil = New GH_BakeUtility(OnPingDocument)
      bakeUtil.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub

  End Class
  ''' <summary>
  ''' Radial-dimension version of the same pattern, storing GH_RadialDimension wrappers.
  ''' </summary>
  Public Class Param_RadialDimension
    Inherits GH_PersistentGeometryParam(Of Types.GH_RadialDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New Kernel.GH_InstanceDescription("Radial Dimension", "Radial Dimension", "Contains a collection of radial dimensions", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_RadialDimension
      Return New Types.GH_RadialDimension()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_RadialDimension
      ' Only an unwrapped Rhino RadialDimension is converted here; anything else returns Nothing.
      If TypeOf data Is RadialDimension Then
        Return New Types.GH_RadialDimension(CType(data, RadialDimension))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_RadialDimension) As GH_GetterResult
      ' A Nothing result from the radial getter is reported as a cancel.
      value = GH_RadialDimensionGetter.GetRadialDimension()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_RadialDimension)) As GH_GetterResult
      values = GH_RadialDimensionGetter.GetRadialDimensions()
      ' Cancels on a null or empty list, so a successful prompt always yields at least one radial
      ' dimension.
      If (values Is Nothing OrElse (values.Count = 0)) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{9b1495a1-6c40-447a-b8fb-60b7ea71b47f}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return (GH_Exposure.dropdown Or GH_Exposure.quarternary)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_RadialDimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Radial dimension parameter"
      m_html.Description = "Represents a collection of radial dimensions."
      m_html.ContactURI = "https://forum.example/"

      Return m_html.HtmlFormat()
    End Function

    Public Overrides Function [Read](ByVal reader As GH_IReader) As Boolean
      Dim parent As Boolean = MyBase.Read(reader)
      Return parent
    End Function


    ' === Preview
#Region "Preview"


    Private _hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' No mesh pass for radial dimensions; all drawing happens in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub


    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' An empty m_data makes this False, so there is nothing to bake.
        Return (m_data.IsEmpty = False)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bakeUtil = New GH_BakeUtility(OnPingDocument)
      bakeUtil.BakeObjects(m_data, att, doc)
      ' Existing entries in obj_ids are kept and the newly baked ids are appended after them.
      obj_ids.AddRange(bakeUtil.BakedIds)
    End Sub

  End Class

End Namespace
