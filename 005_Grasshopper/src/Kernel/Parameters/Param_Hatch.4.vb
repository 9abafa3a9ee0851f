' Grasshopper parameter for hatches, stored as GH_Hatch items in the base class's m_data.
' PreferredCast wraps a raw Rhino Hatch, and the prompts fetch values through GH_HatchGetter. The
' stored items are drawn as wires in wireframe and shaded previews. Baking differs from the
' annotation parameters: instead of looping over items itself, this class hands the result of
' m_data.Duplicate to a GH_BakeUtility tied to the owning document, then copies out the ids it
' reports.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.UI
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Rhino.Geometry.Collections
Imports Grasshopper.Kernel.Data
Imports System.Runtime.CompilerServices
Imports Rhino.RhinoApp
Imports Eto.Forms
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Rhino.DocObjects
Imports System.Drawing
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
Public Class Param_Hatch
  Inherits GH_PersistentGeometryParam(Of GH_Hatch)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_Hatch"/> class.
  ''' </summary>
  Public Sub New()
    ' Sets the display name, English nickname "Hatch", description, tab and panel for this
    ' parameter.
    MyBase.New(New GH_InstanceDescription("填充", "Hatch", "包含一组填充图案", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Returns a blank GH_Hatch for the base to fill in.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_Hatch
    Return New GH_Hatch
  End Function
  ''' <summary>
  ''' Wraps a Hatch, or any subclass of it; every other input gives Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Hatch
    If (TypeOf (data) Is Hatch) Then
      Return New GH_Hatch(DirectCast(data, Hatch))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Returns cancel whenever GetHatch yields Nothing.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Hatch) As GH_GetterResult
    value = Getters.GH_HatchGetter.GetHatch()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' Treats a null or empty result from GetHatches as cancel, so success implies at least one
  ''' hatch.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Hatch)) As GH_GetterResult
    values = Getters.GH_HatchGetter.GetHatches()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' Fixed literal identifying this parameter type; every instance reports the same value.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{a4bfb03e-700d-4517-8c6b-1e88b466a781}")
    End Get
  End Property
  ''' <summary>
  ''' Placed in the quarternary section, shown as a dropdown entry through the Or-ed flag.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.quarternary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Hatch_24x24
    End Get
  End Property
  ''' <summary>
  ''' Formats the help page from this object and the given title and description.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "填充 参数",
      .Description = "表示图案填充的集合。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' Pure delegation to the base reader.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Holds the preview-hidden state in _hidden with no side effects.
  ''' </summary>
  Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return _hidden
    End Get
    Set(ByVal value As Boolean)
      _hidden = value
    End Set
  End Property
  ''' <summary>
  ''' Defaults to visible.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Bounds are computed by the base from the current data on each access.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Nothing is drawn in the mesh pass for this type.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  ''' <summary>
  ''' Same wire drawing in Wireframe and Shaded; other modes draw nothing.
  ''' </summary>
  Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Select Case args.Document.PreviewMode
      Case GH_PreviewMode.Wireframe
        Preview_DrawWires(args)
      Case GH_PreviewMode.Shaded
        Preview_DrawWires(args)
    End Select
  End Sub
  ''' <summary>
  ''' True whenever m_data has any item.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Passes Nothing as attributes to the full overload.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' The bake utility receives the duplicate rather than m_data itself, and it is built with
  ''' OnPingDocument, the Grasshopper document that owns this parameter. All ids it reports in
  ''' BakedIds are appended to obj_ids in one AddRange call.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    If (m_data IsNot Nothing) Then
      Dim data = m_data.Duplicate
      Dim baking = New GH_BakeUtility(OnPingDocument())
      baking.BakeObjects(data, att, doc)
      obj_ids.AddRange(baking.BakedIds)
    End If
  End Sub

#End Region
End Class
End Namespace
