' Defines a Grasshopper parameter that holds extrusion geometry. It wraps incoming Rhino Extrusion
' objects as GH_Extrusion values and lets the user pick extrusions from the Rhino model through
' GH_ExtrusionGetter. Preview calls are passed to the inherited Preview_ helpers. Baking hands the
' stored data tree to GH_BakeUtility, which writes the objects into the given Rhino document and
' reports the new object ids. The Hidden flag is the only state this class adds; preview and
' baking both read the inherited m_data tree.
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.ComponentModel

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Getters

Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Extrusion
    Inherits GH_PersistentGeometryParam(Of GH_Extrusion)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region "Constructor"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Extrusion", "Extrusion", "Contains a collection of Extrusions", "Params", "Geometry"))
    End Sub
#End Region

#Region "Methods (IO)"
    ''' <summary>
    ''' Supplies a fresh, empty GH_Extrusion whenever the base class needs a new instance of the
    ''' stored type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Extrusion
      Return New GH_Extrusion()
    End Function

    ''' <summary>
    ''' Only a Rhino Extrusion is wrapped here; any other input yields Nothing, so this override
    ''' makes no conversion for it.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Extrusion
      If TypeOf (data) Is Extrusion Then
        ' The TypeOf check above guarantees this TryCast succeeds, so the wrapper never receives
        ' Nothing.
        Dim rhinoExtrusion = TryCast(data, Extrusion)
        Return New GH_Extrusion(rhinoExtrusion)
      End If

      Return Nothing

    End Function
#End Region

#Region "Methods (Capture)"
    ''' <summary>
    ''' A Nothing result from the getter is treated as the user aborting, so value stays Nothing and
    ''' cancel is reported.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Extrusion) As GH_GetterResult
      value = GH_ExtrusionGetter.GetExtrusion()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' An empty list also counts as cancel, so picking zero objects is reported the same way as
    ''' aborting the prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Extrusion)) As GH_GetterResult
      values = GH_ExtrusionGetter.GetExtrusions()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
#End Region

#Region "Custom UI"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, placing the parameter in the tertiary section and in the
        ' dropdown at the same time.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Extrusion_24x24
      End Get
    End Property

    ''' <summary>
    ''' Builds the help page from a title, a description and three remarks, each drawn black on
    ''' white, then formats it all in one call.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim description = New GH_HtmlFormatter(Me) With {.Title = "Extrusion parameter",
        .Description = "Represents a collection of Extrusion geometry. If an Extrusion has only one face, it is considered a surface in Grasshopper.",
        .ContactURI = "https://discourse.example/"}
      description.AddRemark("Extrusion data can either be inherited from other components inside the " &
                     "Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing Extrusion, this Grasshopper Network " &
                     "becomes dependent to your current Rhino model.",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)
      description.AddRemark("Extrusion geometry can instantiate itself from other Breps and Boxes.",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)
      description.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)
      Return description.HtmlFormat()
    End Function

#End Region

#Region "Preview"
    ''' <summary>
    ''' Flag, which allows disabling the preview of an IGH_PreviewObject.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set
        m_hidden = Value
      End Set
    End Property
    ''' <summary>
    ''' Defaults to False, so a new parameter draws its preview until it is hidden.
    ''' </summary>
    Private m_hidden As Boolean = False

    ''' <summary>
    ''' The IGH_PreviewObject interface exposes methods, which Grasshopper can call to preview an object in a Rhino Document.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' The preview clipping bounds come from the inherited helper rather than being computed in
    ''' this class.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Shaded and wire preview both go through inherited Preview_ helpers, so this class adds no
    ''' drawing logic of its own.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' Present only to satisfy IGH_RenderAwareObject: the body is empty, so no render geometry is
    ''' appended, and the attributes mark it obsolete and hide it from editors.
    ''' </summary>
    <Obsolete>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

#Region "Baking"
    ''' <summary>
    ''' Baking is offered only when the data tree holds something; an empty tree reports False.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' This overload passes Nothing for the attributes, leaving their handling to the
    ''' three-argument version and GH_BakeUtility.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' GH_BakeUtility is created for the owning document from OnPingDocument and bakes m_data into
    ''' doc with the given attributes. The ids it reports are appended to obj_ids, so the caller
    ''' must pass an existing list.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As New GH_BakeUtility(OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region

    ''' <summary>
    ''' The Guid is built from the same constant string on each call, so every call returns an equal
    ''' identity for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{F638F034-5CE2-4536-8FA5-2C6AB8E9456C}")
      End Get
    End Property
  End Class
End Namespace
