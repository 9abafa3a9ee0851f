' Grasshopper parameter that stores angular dimension annotations as GH_AngularDimension items in
' the persistent base class's m_data. Values reach it in two ways: PreferredCast wraps a raw Rhino
' AngularDimension, and the singular and plural prompts fetch values through
' GH_AngularDimensionGetter. The same m_data then feeds the viewport preview, which draws wires
' only, and baking, which adds each non-null item to a Rhino document and collects the new object
' ids. The base class drives these steps; this class supplies the type-specific hooks.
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
Public NotInheritable Class Param_AngularDimension
  Inherits GH_PersistentGeometryParam(Of GH_AngularDimension)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_AngularDimension"/> class.
  ''' </summary>
  Public Sub New()
    ' Passes display name, nickname, description, tab and panel to the base. Only the nickname is
    ' in English; the other texts are Chinese UI strings.
    MyBase.New(New GH_InstanceDescription("角度标注", "Angular Dimension", "包含一组角度标注", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Supplies a blank GH_AngularDimension whenever the generic base needs a new instance of the
  ''' stored type.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_AngularDimension
    Return New GH_AngularDimension
  End Function
  ''' <summary>
  ''' TypeOf also accepts subclasses of AngularDimension and wraps them. Every other input,
  ''' including Nothing, yields Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_AngularDimension
    If (TypeOf (data) Is AngularDimension) Then
      Return New GH_AngularDimension(DirectCast(data, AngularDimension))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' A Nothing from the getter becomes cancel, so the base never receives success together with a
  ''' null value.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_AngularDimension) As GH_GetterResult
    value = Getters.GH_AngularDimensionGetter.GetAngularDimension()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' A null list and an empty list are both reported as cancel. For example, a pick that returns
  ''' zero items leaves the parameter's data as it was, just like an aborted prompt.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AngularDimension)) As GH_GetterResult
    values = Getters.GH_AngularDimensionGetter.GetAngularDimensions()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function

  ''' <summary>
  ''' The override appends nothing, so this parameter adds no collection-management items to its
  ''' menu.
  ''' </summary>
  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    ' Marked as not supported
  End Sub

  ''' <summary>
  ''' A fixed literal, so every instance reports the same identifier for this parameter type.
  ''' Editing it would make this class a different type as far as the identifier is concerned.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{1eb74534-dba3-4d5b-b177-264c9dd58549}")
    End Get
  End Property
  ''' <summary>
  ''' The two flags are combined with Or, so the parameter is placed in the quarternary section and
  ''' also listed in a dropdown.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.quarternary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_AngularDimension_24x24
    End Get
  End Property
  ''' <summary>
  ''' Builds the help page from this object plus the title and description set here, and returns the
  ''' formatter's HtmlFormat output.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "角度标注",
      .Description = "表示角度尺寸标注的集合。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' Adds nothing to the base read; all deserialization of m_data happens in
  ''' GH_PersistentGeometryParam.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Preview visibility lives only in _hidden. Setting it changes no data and triggers no redraw
  ''' from this class.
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
  ''' Starts False, so a new parameter shows its preview until it is hidden.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Recomputed from the current data on every read; nothing is cached here.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Draws nothing during the mesh pass; all preview drawing for this type happens in
  ''' DrawViewportWires.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  ''' <summary>
  ''' Wireframe and Shaded modes both draw wires. Any other preview mode falls through the Select
  ''' and draws nothing.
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
  ''' True as soon as m_data holds any item, even if every item is null. BakeGeometry skips null
  ''' items.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Forwards with Nothing attributes, so the item-level bake receives no explicit attributes.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' Walks m_data in enumeration order and casts each non-null entry to GH_AngularDimension. Before
  ''' each bake call, id is reset to Guid.Empty so a value from the previous item cannot leak into
  ''' this one. For example, with three entries where the middle one is null, the item bake runs
  ''' twice and two ids are appended to obj_ids.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    If (m_data IsNot Nothing) Then
      Dim i = 0
      Dim item As GH_AngularDimension
      Dim id As Guid

      For Each o As Object In m_data
        If (o IsNot Nothing) Then
          item = DirectCast(o, GH_AngularDimension)
          id = Guid.Empty
          If item IsNot Nothing Then
            item.BakeGeometry(doc, att, id)
            obj_ids.Add(id)
            i += 1
          End If
        End If
      Next
    End If
  End Sub

#End Region
End Class
End Namespace
