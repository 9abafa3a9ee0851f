' Grasshopper parameter for block instances, stored as GH_InstanceReference items in the base
' class's m_data. PreferredCast wraps a raw Rhino InstanceReferenceGeometry, and the prompts fetch
' values through GH_InstanceReferenceGetter. Unlike the annotation parameters, it previews both
' meshes and wires. Baking goes through GH_BakeUtility, which receives m_data directly; the ids it
' reports are passed back to the caller.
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
Public Class Param_InstanceReference
  Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_InstanceReference"/> class.
  ''' </summary>
  Public Sub New()
    ' Passes display name, English nickname "Block Instance", description, tab and panel.
    MyBase.New(New GH_InstanceDescription("图块引例", "Block Instance", "包含一组图块引例", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Supplies a blank GH_InstanceReference when the base needs a new stored value.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_InstanceReference
    Return New GH_InstanceReference
  End Function
  ''' <summary>
  ''' Only InstanceReferenceGeometry, or a subclass, is wrapped; everything else returns Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_InstanceReference
    If (TypeOf (data) Is InstanceReferenceGeometry) Then
      Return New GH_InstanceReference(DirectCast(data, InstanceReferenceGeometry))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' A Nothing from GetInstanceReference becomes cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
    value = Getters.GH_InstanceReferenceGetter.GetInstanceReference()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' A null or zero-length list is reported as cancel, so success carries at least one block
  ''' instance.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_InstanceReference)) As GH_GetterResult
    values = Getters.GH_InstanceReferenceGetter.GetInstanceReferences()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function

  ''' <summary>
  ''' Constant type identifier shared by all instances of this parameter.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{6e669311-7c38-400b-94bd-cc3684c71204}")
    End Get
  End Property
  ''' <summary>
  ''' Uses the septenary section rather than quarternary, combined with the dropdown flag.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.septenary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_InstanceReference_24x24
    End Get
  End Property
  ''' <summary>
  ''' Returns help HTML built from this object and the title and description set here.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "图块引例 参数",
      .Description = "表示图块引例的集合。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' No extra state to read; the base handles everything.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Backed by _hidden alone, with no side effects.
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
  ''' New parameters start with their preview shown.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Recomputed by the base from current data on each access.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Meshes are drawn only when the document is in Shaded mode and the display also supports
  ''' shading. In Wireframe, or on a display without shading support, this pass draws nothing and
  ''' only the wire pass shows the blocks.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    If (args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading) Then Preview_DrawMeshes(args)
  End Sub
  ''' <summary>
  ''' Wires are drawn in both Wireframe and Shaded modes. In Shaded mode this adds to the meshes
  ''' drawn above.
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
  ''' True whenever m_data contains any item.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Bakes with Nothing attributes through the overload below.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' The whole of m_data goes to a GH_BakeUtility created for the owning Grasshopper document
  ''' (OnPingDocument). Every id in BakedIds is then appended to obj_ids.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Dim baking = New GH_BakeUtility(OnPingDocument())
    baking.BakeObjects(m_data, att, doc)
    obj_ids.AddRange(baking.BakedIds)
  End Sub

#End Region
End Class
End Namespace
