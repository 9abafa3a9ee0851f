' Shows any previewable geometry in the Rhino viewports with a chosen material, and hands the same
' items to render pipelines and to baking. Each solution starts in BeforeSolveInstance by
' replacing the item list, the material cache and the bounding box. SolveInstance then appends one
' item per geometry/material pair and grows the box. The drawing methods, the render callbacks and
' the bake all read that shared list and do nothing while it is Nothing, which is the state before
' the first solve and after ClearData. A viewport name filter limits which viewports draw or
' render the items; it is stored in files and edited from the context menu.
Imports System.Linq
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.Render
Imports Grasshopper.Kernel.Parameters
Imports Rhino.UI
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Components
  Public Class GH_CustomPreviewComponent
    Inherits GH_Component

    Implements IGH_CustomPreviewObject

    ''' <summary>
    ''' Items from the latest solution, in input order. This is Nothing until BeforeSolveInstance
    ''' runs and again after ClearData, so every reader checks for it.
    ''' </summary>
    Private _items As List(Of GH_CustomPreviewItem)
    ''' <summary>
    ''' Cache keyed by RenderMaterial.RenderHash, so items with equal materials in one solution
    ''' share one RenderMaterial and one DisplayMaterial. For example, fifty items that all use the
    ''' default plum material create a single entry.
    ''' </summary>
    Private _materials As Dictionary(Of UInteger, (RenderMaterial, DisplayMaterial))
    ''' <summary>
    ''' Union of all item clipping boxes in the current solution. It starts as BoundingBox.Empty,
    ''' which is invalid, so a solution with no items leaves no valid box.
    ''' </summary>
    Private _boundingBox As BoundingBox

#Region " Special Component "

    ''' <summary>
    ''' Initializes a new instance of the GH_CustomPreviewComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Custom Preview",
                 "Preview",
                 "Allows for customized geometry previews",
                 "Display",
                 "Preview")

      ' An empty filter matches every viewport, and so does "*".
      _ViewportFilter = String.Empty
      _IncludeInRender = True
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{537B0419-BBC2-4ff4-BF08-AFE526367B2C}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_CustomPreview_24x24
      End Get
    End Property
#End Region

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGeometryParameter("Geometry", "G", "Geometry to preview", GH_ParamAccess.item)
      ' Hides the preview of the geometry input itself, so the geometry is only seen through this
      ' component's material.
      pManager.HideParameter(0)

      Dim mat As New Param_OGLShader
      ' Because of this persistent plum material, an unconnected M input still yields a material
      ' and the items still appear.
      mat.SetPersistentData(New GH_Material(Color.Plum))
      pManager.AddParameter(mat, "Material", "M", "The material override", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)

    End Sub

#Region " Data Processing "

    ''' <summary>
    ''' May return Nothing between ClearData and the next solve. It is the same list that the
    ''' drawing methods use.
    ''' </summary>
    Public ReadOnly Property DisplayItems As IEnumerable(Of GH_CustomPreviewItem) Implements IGH_CustomPreviewObject.DisplayItems
      Get
        Return _items
      End Get
    End Property

    Dim _IncludeInRender As Boolean
    Public Property IncludeInRender() As Boolean Implements IGH_CustomPreviewObject.IncludeInRender
      Get
        Return _IncludeInRender
      End Get
      Set(Value As Boolean)
        _IncludeInRender = Value
      End Set
    End Property

    ''' <summary>
    ''' Dropping the list makes drawing, rendering and baking do nothing until the next solution.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      _items = Nothing
      _materials = Nothing
    End Sub

    ''' <summary>
    ''' A fresh list each solution gives it a new identity, which GetRenderHash uses to report the
    ''' change.
    ''' </summary>
    Protected Overrides Sub BeforeSolveInstance()
      _items = New List(Of GH_CustomPreviewItem)
      _materials = New Dictionary(Of UInteger, (RenderMaterial, DisplayMaterial))
      _boundingBox = BoundingBox.Empty
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim g0 As IGH_GeometricGoo = Nothing
      Dim m0 As GH_Material = Nothing
      ' Both inputs must arrive and the geometry must be valid; otherwise this iteration adds
      ' nothing and raises no message.
      If DA.GetData(0, g0) AndAlso DA.GetData(1, m0) AndAlso g0.IsValid Then
        If Not TypeOf g0 Is IGH_PreviewData Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, g0.TypeName & " does not support previews")
          Return
        End If

        ' A material goo with no value is skipped silently, so that geometry is neither drawn,
        ' rendered nor baked.
        If m0.Value IsNot Nothing Then
          Dim myrendermat As RenderMaterial = m0.MaterialBestGuess()
          Dim mydispmat As DisplayMaterial
          Dim index = myrendermat.RenderHash
          Dim res As (RenderMaterial, DisplayMaterial)
          res = Nothing
          ' On a hit, TryGetValue fills res. On a miss, res stays the default tuple and is filled
          ' and stored here, with textures skipped when converting to the display material.
          If Not _materials.TryGetValue(index, res) Then
            res.Item1 = myrendermat
            res.Item2 = New DisplayMaterial(myrendermat.ToMaterial(RenderTexture.TextureGeneration.Skip))
            _materials.Add(index, res)
          End If
          mydispmat = res.Item2

          ' The preview colour is the display material's diffuse colour. The render material is
          ' the cached instance, shared with other items that have the same hash.
          Dim item As GH_CustomPreviewItem = Nothing
          item.Geometry = CType(g0, IGH_PreviewData)
          item.Material = m0
          item.Colour = mydispmat.Diffuse
          item.Shader = mydispmat
          item.RenderMaterial = res.Item1
          _items.Add(item)

          ' Union changes the structure field in place, so the first item turns the empty box into
          ' its own clipping box.
          _boundingBox.Union(item.Geometry.ClippingBox)

        End If
      End If
    End Sub

    ''' <summary>
    ''' EvaluateDocument and BakeGeometry commands want to know about the bounding box.
    ''' </summary>
    Public Overrides ReadOnly Property ClippingBox As BoundingBox
      Get
        ' Reflects only the last completed solution.
        Return _boundingBox
      End Get
    End Property
#End Region

#Region " Data Previewing "

    Public Overrides Sub DrawViewportWires(args As IGH_PreviewArgs)
      If _items Is Nothing Then Return
      ' The VB Like operator matches the viewport name against the filter as a pattern. For
      ' example, "Top*" accepts "Top" and "TopLeft" but not "Perspective".
      If (String.IsNullOrEmpty(ViewportFilter) OrElse ViewportFilter = "*") OrElse args.Viewport.Name Like ViewportFilter Then

        ' When the component is selected, all items share the selected wire colour instead of
        ' their own material colours.
        If Me.Attributes.Selected Then
          Dim args2 As GH_PreviewWireArgs = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)

          For Each item In _items
            ' Mesh wires are drawn only while the global mesh-edge preview setting is on.
            If TypeOf item.Geometry Is GH_Mesh AndAlso Not CentralSettings.PreviewMeshEdges Then Continue For
            item.Geometry.DrawViewportWires(args2)
          Next

        Else

          ' Unselected items draw no wires in render-mesh pipeline viewports.
          If args.Document.IsRenderMeshPipelineViewport(args.Display) Then Return

          For Each item In _items
            If TypeOf item.Geometry Is GH_Mesh AndAlso Not CentralSettings.PreviewMeshEdges Then Continue For

            ' Each unselected item's wires take the diffuse colour of its material.
            Dim args2 As GH_PreviewWireArgs = New GH_PreviewWireArgs(args.Viewport, args.Display, item.Shader.Diffuse, args.DefaultCurveThickness)
            item.Geometry.DrawViewportWires(args2)
          Next

        End If
      End If

    End Sub

    ''' <summary>
    ''' Gets the transparency threshold for meshes drawn with the given display attributes.
    ''' </summary>
    ''' <param name="displayAttributes">Display pipeline attributes to be tested</param>
    ''' <returns>Threshold to use for meshes using this attribute.</returns>
    Friend Shared Function TransparencyThresold(displayAttributes As DisplayPipelineAttributes) As Double
      ' Returns 0.1 when the display ignores assigned object materials, and 1 otherwise.
      If displayAttributes.UseAssignedObjectMaterial = False Then Return 0.1
      Return 1
    End Function

    Public Overrides Sub DrawViewportMeshes(args As IGH_PreviewArgs)
      If _items Is Nothing Then Return
      If (String.IsNullOrEmpty(ViewportFilter) OrElse ViewportFilter = "*") OrElse args.Viewport.Name Like ViewportFilter Then

        If Me.Attributes.Selected Then

          ' Selected items are shaded with the selected material, which replaces their own.
          Dim args2 As GH_PreviewMeshArgs = New GH_PreviewMeshArgs(args.Viewport, args.Display, args.ShadeMaterial_Selected, args.MeshingParameters)
          For Each item In _items
            item.Geometry.DrawViewportMeshes(args2)
          Next

        Else

          ' Unselected items are not shaded here in render-mesh pipeline viewports that use
          ' assigned object materials. AppendCustomGeometry, which acts only on render-mesh
          ' pipeline viewports, is the path for those.
          If args.Document.IsRenderMeshPipelineViewport(args.Display) AndAlso args.Display.DisplayPipelineAttributes.UseAssignedObjectMaterial Then Return

          For Each item In _items
            Dim args2 As GH_PreviewMeshArgs = New GH_PreviewMeshArgs(args.Viewport, args.Display, item.Shader, args.MeshingParameters)
            item.Geometry.DrawViewportMeshes(args2)
          Next
        End If
      End If

    End Sub

    Dim _ViewportFilter As String
    ''' <summary>
    ''' A pattern for the VB Like operator, matched against viewport names; empty or "*" means all
    ''' viewports. Write saves it, and after Read or an edit it is shown as the component message.
    ''' </summary>
    Public Property ViewportFilter() As String
      Get
        Return _ViewportFilter
      End Get
      Set(Value As String)
        _ViewportFilter = Value
      End Set
    End Property

#End Region

#Region " Data Persistence "

    ''' <summary>
    ''' The keys written here must stay in step with the keys Read looks for.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("ViewportFilter", ViewportFilter)
      writer.SetBoolean("IncludeInRender", IncludeInRender)

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Defaults are set before reading, so a file lacking either key loads with an empty filter
      ' and with rendering included.
      ViewportFilter = String.Empty
      If (reader.ItemExists("ViewportFilter")) Then
        ViewportFilter = reader.GetString("ViewportFilter")
      End If

      ' Mirrors the filter text on the component, as the menu editor also does.
      Message = ViewportFilter

      IncludeInRender = True
      If reader.ItemExists("IncludeInRender") Then
        IncludeInRender = reader.GetBoolean("IncludeInRender")
      End If

      Return MyBase.Read(reader)
    End Function

#End Region

#Region " Export Options and User Interfacing "

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
      ' The Render toggle is checked while IncludeInRender is True, and it is moved next to the
      ' Preview menu item.
      Menu_MoveItem(Menu_AppendItem(menu, "Render", AddressOf RenderClick, True, IncludeInRender), True, "Preview")
      Menu_AppendItem(menu, "Viewport Filter")
      ' The text box shows the current filter; a change applies only when Enter is pressed (see
      ' ViewportFilterKeyDown).
      Menu_AppendTextItem(menu, ViewportFilter, AddressOf ViewportFilterKeyDown, Nothing, False)
    End Sub

    Private Sub RenderClick(sender As Object, e As EventArgs)
      ' The undo record is taken before the toggle, so undoing restores the previous value. Its
      ' name describes the change about to happen.
      If IncludeInRender = True Then
        Me.RecordUndoEvent("Render Exclusion")
      Else
        Me.RecordUndoEvent("Render Inclusion")
      End If
      IncludeInRender = Not IncludeInRender

    End Sub
    Private Sub ViewportFilterKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        ' Pressing Enter on unchanged text records no undo and redraws nothing.
        If (ViewportFilter <> sender.Text) Then
          Me.RecordUndoEvent("Filter: " & sender.Text)
          ViewportFilter = sender.Text
          Message = sender.Text
          ' The message text changes, so the component layout is rebuilt. The full redraw applies
          ' the new filter in every viewport.
          Me.Attributes.ExpireLayout()
          Instances.RedrawAll()
        End If
      End If
    End Sub

#End Region

#Region " Render Output "

    Private ReadOnly Property IsRenderPreviewCapable As Boolean Implements IGH_CustomPreviewObject.IsRenderPreviewCapable
      Get
        ' No render preview is offered by locked or hidden components, or by one without a valid
        ' box, such as after a solution that produced no items.
        If Locked Then Return False
        If Hidden Then Return False
        If Not ClippingBox.IsValid Then Return False

        Return True
      End Get
    End Property

    Private Sub AppendCustomGeometry(args As GH_RenderArgs) Implements IGH_CustomPreviewObject.AppendCustomGeometry

      ' With rendering excluded, the items still go to pipelines whose attributes exist and carry
      ' an empty realtime display id; every other pipeline gets nothing.
      If Not IncludeInRender AndAlso (args.PipelineAttributes Is Nothing OrElse args.PipelineAttributes.RealtimeDisplayId <> Guid.Empty) Then Return

      ' Past that check, only render-mesh pipeline viewports receive geometry.
      If Not GH_Document.IsRenderMeshPipelineViewport(args.PipelineAttributes) Then Return

      ' Uses the same filter rule as the drawing methods, matched here against args.ViewportName.
      If (String.IsNullOrEmpty(ViewportFilter) OrElse ViewportFilter = "*") OrElse args.ViewportName Like ViewportFilter Then
        AppendRenderGeometry(args)
      End If

    End Sub

    Public Overrides Sub AppendRenderGeometry(args As GH_RenderArgs)
      If _items Is Nothing OrElse _items.Count = 0 Then Return

      For Each item In _items
        ' Each item pushes its own geometry and material; this method adds no filtering of its
        ' own.
        item.PushToRenderPipeline(args)
      Next
    End Sub

#End Region

#Region " Render Pipeline "
    Private Function GetRenderFlags(context As GH_RenderContext) As GH_RenderFlags Implements IGH_CustomPreviewObject.GetRenderFlags
      ' Checks come in this order: Empty when there are no items, then Hidden for hidden or locked
      ' components, then None. So a hidden component with no items still reports Empty.
      If _items Is Nothing OrElse _items.Count = 0 Then Return GH_RenderFlags.Empty
      If Hidden OrElse Locked Then Return GH_RenderFlags.Hidden
      Return GH_RenderFlags.None
    End Function

    ''' <summary>Changes whenever a solution produced a new set of items.</summary>
    Private Function GetRenderHash() As Integer Implements IGH_CustomPreviewObject.GetRenderHash
      If _items Is Nothing Then Return 0
      ' XORs the list's identity hash with its count. Since BeforeSolveInstance allocates a new
      ' list, each solution normally yields a new value; for example, identity hash 0x1234 with 3
      ' items gives 0x1237.
      Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(_items) Xor _items.Count
    End Function

    ''' <summary>Sends the mesh items with their render materials down the pipeline.</summary>
    Private Sub Render(pipeline As GH_RenderPipeline) Implements IGH_CustomPreviewObject.Render
      If _items Is Nothing Then Return
      For Each item In _items
        ' Only mesh items with a mesh value reach the render pipeline; other geometry is passed
        ' over here.
        Dim mesh = TryCast(item.Geometry, GH_Mesh)
        If mesh IsNot Nothing AndAlso mesh.Value IsNot Nothing Then pipeline.RenderMesh(mesh.Value, item.RenderMaterial)
      Next
    End Sub
#End Region

#Region " Document Exporting "
    Public Overrides ReadOnly Property IsBakeCapable As Boolean
      Get
        ' True only when the latest solution produced at least one item.
        Return _items IsNot Nothing AndAlso _items.Count > 0
      End Get
    End Property

    Public Overrides Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, objectIds As List(Of Guid))
      If _items Is Nothing OrElse _items.Count = 0 Then Return
      ' If no attributes are given, the document's default attributes are used, and every baked
      ' item shares them.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      For Each item In _items

        Dim objectId As Guid = item.PushToRhinoDocument(doc, att)
        ' An item whose push returns Guid.Empty adds no id.
        If objectId <> Guid.Empty Then

          objectIds.Add(objectId)
        End If
      Next

    End Sub
#End Region

  End Class
End Namespace
