' Draws Grasshopper preview geometry inside Rhino's display pipeline as a display conduit that
' answers two channels: bounding-box calculation and drawing after the scene's objects. Preview
' content arrives in two ways: loose temporary points, lines, vectors, planes and curves are
' copied into lists by the AddTemp methods, and buckets are registered through AddBucket, with
' mesher buckets also handed to the mesher server. Every addition grows a shared clipping box,
' which the bounding-box channel finishes once per reset by letting buckets grow it and then
' padding it. The drawing channel caches the viewport, pipeline and camera plane that all Draw
' helpers and SetupAttributes rely on, so those helpers work only while that channel is running.
' Colours, thickness and shading material are per-conduit state set through SetupAttributes
' presets or custom values.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports RMA
Imports RMA.OpenNURBS
Imports RMA.Rhino

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Display
Public Class GH_Conduit
  Inherits MRhinoDisplayConduit
  Implements IGH_ConduitClippingBox

#Region " HELPERS                       "
  ''' <summary>
  ''' Shared across every conduit instance and initialised to -1.
  ''' </summary>
  Protected Shared m_OGLSpriteIndex As Int32 = -1

  Protected m_Document As GH_Document
  ''' <summary>
  ''' Reread from the settings by ReEvaluateStickySettings; when False, sprite drawing is never
  ''' chosen even on an OpenGL pipeline.
  ''' </summary>
  Protected m_bUseOpenGLExtension As Boolean = True
#End Region

#Region " TEMPORARY GEOMETRY            "
  ''' <summary>
  ''' Temporary geometry lists hold private copies made by the AddTemp methods; they are drawn on
  ''' every frame until ClearTemporaryGeometry empties them.
  ''' </summary>
  Protected t_Lines As New List(Of OnLine)
  Protected t_Wires As New List(Of OnCurve)
  Protected t_Vectors As New List(Of OnLine)
  Protected t_Planes As New List(Of OnPlane)
  Protected t_Points As New List(Of On3dPoint)
#End Region

#Region " BUCKETS                       "
  ''' <summary>
  ''' An empty bucket list is what makes ExecConduit call BakePreview on the document's objects, so
  ''' clearing it forces previews to be rebuilt on the next conduit call.
  ''' </summary>
  Protected m_Buckets As New List(Of IGH_ConduitBucket)
  ''' <summary>
  ''' Nothing until the first Grow call after a reset; the first grown point or box becomes the
  ''' whole box.
  ''' </summary>
  Protected m_BBox As OnBoundingBox
  ''' <summary>
  ''' Set once the box has been grown by the buckets and padded; it stops the bounding-box channel
  ''' from padding the same box again on every frame.
  ''' </summary>
  Private m_BBoxComplete As Boolean = False
#End Region

#Region " ATTRIBUTES                    "
  ''' <summary>
  ''' Per-instance copies of the shared preset colours and materials, used by the SetupAttributes
  ''' presets and restorable with ResetDefaultColoursAndMaterials.
  ''' </summary>
  Public default_UnselectedWireColour As OnColor
  Public default_SelectedWireColour As OnColor
  Public default_PreviewWireColour As OnColor

  Public default_UnselectedMaterial As MDisplayPipelineMaterial
  Public default_SelectedMaterial As MDisplayPipelineMaterial
  Public default_PreviewMaterial As MDisplayPipelineMaterial

  ''' <summary>
  ''' Read from the settings once, when the class is first used; ReEvaluateStickySettings does not
  ''' reread these two values.
  ''' </summary>
  Public Shared m_plane_grid_spacing As Double = Global_Proc.Settings.GetValue("Display:GridSpacing", 0.5)
  Public Shared m_plane_grid_count As Int32 = Global_Proc.Settings.GetValue("Display:GridCount", 2)
#End Region

#Region " CONSTRUCTORS                  "
  Public Sub New(ByVal Owner As GH_Document)
    ' Registers for exactly two channels, bounding-box calculation and post-object drawing, which
    ' are the two cases ExecConduit handles.
    MyBase.New(New MSupportChannels(MSupportChannels.SC_CALCBOUNDINGBOX Or MSupportChannels.SC_POSTDRAWOBJECTS), True)

    ' Defaults are filled before the document is stored; neither step depends on the other.
    ResetDefaultColoursAndMaterials()
    m_Document = Owner

    ReEvaluateStickySettings()
  End Sub

  Public Sub ReEvaluateStickySettings()
    m_bUseOpenGLExtension = Global_Proc.Settings.GetValue("Display:OGLExtensions", True)
  End Sub

  ''' <summary>
  ''' Drops every reference and empties every list before handing over to the base class, so
  ''' geometry, materials and pipeline objects are no longer held by this conduit.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal Param As Boolean)
    m_Document = Nothing
    m_BBox = Nothing
    m_Buckets.Clear()

    If t_Lines IsNot Nothing Then t_Lines.Clear()
    If t_Vectors IsNot Nothing Then t_Vectors.Clear()
    If t_Planes IsNot Nothing Then t_Planes.Clear()
    If t_Points IsNot Nothing Then t_Points.Clear()
    If t_Wires IsNot Nothing Then t_Wires.Clear()

    If m_CamXForm IsNot Nothing Then m_CamXForm = Nothing
    If m_CamPlane IsNot Nothing Then m_CamPlane = Nothing
    If m_Viewport IsNot Nothing Then m_Viewport = Nothing
    If m_Pipeline IsNot Nothing Then m_Pipeline = Nothing
    If m_CurrentShadingMaterial IsNot Nothing Then m_CurrentShadingMaterial = Nothing

    If default_UnselectedMaterial IsNot Nothing Then default_UnselectedMaterial = Nothing
    If default_PreviewMaterial IsNot Nothing Then default_PreviewMaterial = Nothing
    If default_SelectedMaterial IsNot Nothing Then default_SelectedMaterial = Nothing

    MyBase.Dispose(Param)
  End Sub
#End Region

#Region " Clear All Temporary Geometry "
  ''' <summary>
  ''' Empties only the loose temporary geometry; the clipping box is left as grown and buckets are
  ''' untouched.
  ''' </summary>
  Public Sub ClearTemporaryGeometry()
    t_Points.Clear()
    t_Lines.Clear()
    t_Vectors.Clear()
    t_Planes.Clear()
    t_Wires.Clear()
  End Sub
#End Region

#Region " BOX RESTRICTION               "
  ''' <summary>
  ''' Adds a temporary line to the scene.
  ''' </summary>
  ''' <param name="iLn">Line to draw in world space. The line will be duplicated.</param>
  Public Sub AddTempLine(ByVal iLn As IOnLine)
    ' The line is copied, so later changes to the caller's line do not affect the preview; the
    ' clipping box grows by the line's bounding box.
    t_Lines.Add(New OnLine(iLn))
    GrowClippingBox(iLn.BoundingBox)
  End Sub

  ''' <summary>
  ''' Adds a temporary curve to the scene.
  ''' </summary>
  ''' <param name="iCrv">Curve to draw in world space. The curve will be duplicated.</param>
  Public Sub AddTempCurve(ByVal iCrv As IOnCurve)
    ' The curve is duplicated and its geometric bounding box is merged into the clipping box.
    t_Wires.Add(iCrv.DuplicateCurve)
    GrowClippingBox(CType(iCrv, IOnGeometry).BoundingBox)
  End Sub

  ''' <summary>
  ''' Adds a temporary plane to the scene.
  ''' </summary>
  ''' <param name="iPl">Plane to draw in world space. The plane will be duplicated.</param>
  Public Sub AddTempPlane(ByVal iPl As IOnPlane)
    t_Planes.Add(New OnPlane(iPl))

    ' The plane is drawn as a grid, so its four corners at plus and minus PlaneRadius along the
    ' plane's own axes are added to the box; with the default spacing 0.5 and count 2, r is about
    ' 1.414.
    Dim r As Double = PlaneRadius()
    GrowClippingBox(iPl.PointAt(-r, -r))
    GrowClippingBox(iPl.PointAt(r, -r))
    GrowClippingBox(iPl.PointAt(r, r))
    GrowClippingBox(iPl.PointAt(-r, r))
  End Sub

  ''' <summary>
  ''' Adds a temporary point to the scene.
  ''' </summary>
  ''' <param name="iPt">Point to draw in world space. The point will be duplicated.</param>
  Public Sub AddTempPoint(ByVal iPt As IOn3dPoint)
    t_Points.Add(New On3dPoint(iPt))
    GrowClippingBox(iPt)
  End Sub

  ''' <summary>
  ''' Adds a temporary vector to the scene.
  ''' </summary>
  ''' <param name="iVector">Line to draw in world space. The line will be duplicated.</param>
  Public Sub AddTempVector(ByVal iVector As IOnLine)
    t_Vectors.Add(New OnLine(iVector))
    GrowClippingBox(iVector.BoundingBox)
  End Sub
#End Region

#Region " BUCKET MANAGEMENT             "
  ''' <summary>
  ''' Delete all buckets and their contents from the drawing conduit.
  ''' </summary>
  Public Sub ClearBuckets()
    ' Asks the mesher server to abort before the list is emptied; the next ExecConduit call then
    ' finds no buckets and bakes previews again.
    GH_ThreadMesherServer.RequestAbort()
    m_Buckets.Clear()
  End Sub

  ''' <summary>
  ''' Remove a bucket from the bucket pool.
  ''' </summary>
  ''' <param name="nBucket">Bucket to remove.</param>
  Public Sub RemoveBucket(ByVal nBucket As IGH_ConduitBucket)
    If m_Buckets Is Nothing Then Exit Sub
    ' Removing a bucket that is not in the list leaves the list unchanged.
    m_Buckets.Remove(nBucket)
  End Sub

  ''' <summary>
  ''' Adds a new bucket to the pool.
  ''' </summary>
  ''' <param name="nBucket">New bucket to add.</param>
  Public Sub AddBucket(ByVal nBucket As IGH_ConduitBucket)
    m_Buckets.Add(nBucket)
    ' Only buckets implementing IGH_BucketMesher are also registered with the mesher server; all
    ' buckets go into the drawing list.
    If TypeOf nBucket Is IGH_BucketMesher Then
      GH_ThreadMesherServer.AddBucket(CType(nBucket, IGH_BucketMesher))
    End If
  End Sub

  Public Sub StartBucketMeshing()
    ' Meshing is started with threading switched off on the shared server, so its meshing is not
    ' pushed onto other threads.
    GH_ThreadMesherServer.UseThreading = False
    GH_ThreadMesherServer.StartMeshing()
  End Sub
#End Region

#Region " CLIPPING BOX MANAGEMENT       "
  ''' <summary>
  ''' Reset the clipping box to nothing. This function should be called
  ''' before traversing through the objects.
  ''' </summary>
  Public Sub ResetClippingBox() Implements IGH_ConduitClippingBox.ResetClippingBox
    ' Clearing the completion flag as well means the next bounding-box pass will grow the box from
    ' the buckets and pad it again.
    m_BBox = Nothing
    m_BBoxComplete = False
  End Sub

  ''' <summary>
  ''' Adds a new point to the clipping box.
  ''' </summary>
  ''' <param name="x">X coordinate of new point</param>
  ''' <param name="y">Y coordinate of new point</param>
  ''' <param name="z">Z coordinate of new point</param>
  Public Sub GrowClippingBox(ByVal x As Double, ByVal y As Double, ByVal z As Double) Implements IGH_ConduitClippingBox.GrowClippingBox
    ' The first point creates a zero-size box at that point; later points extend it through Set
    ' with the grow flag True.
    If m_BBox Is Nothing Then
      m_BBox = New OnBoundingBox( _
        New On3dPoint(x, y, z), _
        New On3dPoint(x, y, z))
    Else
      m_BBox.Set(New On3dPoint(x, y, z), True)
    End If
  End Sub

  ''' <summary>
  ''' Adds a new point to the clipping box.
  ''' </summary>
  ''' <param name="Point">Any 3d point.</param>
  Public Sub GrowClippingBox(ByVal Point As IOn3dPoint) Implements IGH_ConduitClippingBox.GrowClippingBox
    ' Same growth rule as the coordinate overload, using the point object directly for both
    ' corners of a new box.
    If m_BBox Is Nothing Then
      m_BBox = New OnBoundingBox(Point, Point)
    Else
      m_BBox.Set(Point, True)
    End If
  End Sub

  ''' <summary>
  ''' Adds a bounding box to the clipping box.
  ''' </summary>
  ''' <param name="BoundingBox"></param>
  Public Sub GrowClippingBox(ByVal BoundingBox As IOnBoundingBox) Implements IGH_ConduitClippingBox.GrowClippingBox
    ' A new box is built as a copy of the argument, so later unions do not change the caller's
    ' box.
    If m_BBox Is Nothing Then
      m_BBox = New OnBoundingBox(BoundingBox)
    Else
      m_BBox.Union(BoundingBox)
    End If
  End Sub

  ''' <summary>
  ''' Adds a new point to the clipping box.
  ''' </summary>
  ''' <param name="Point">Any 3d point</param>
  ''' <param name="Radius">Radius of point</param>
  Public Sub GrowClippingBox(ByVal Point As IOn3dPoint, ByVal Radius As Double) Implements IGH_ConduitClippingBox.GrowClippingBox
    ' Grows by an axis-aligned cube around the point; for point (1,2,3) and Radius 0.5 the corners
    ' (0.5,1.5,2.5) and (1.5,2.5,3.5) are added.
    If m_BBox Is Nothing Then
      m_BBox = New OnBoundingBox( _
        New On3dPoint(Point.x - Radius, Point.y - Radius, Point.z - Radius), _
        New On3dPoint(Point.x + Radius, Point.y + Radius, Point.z + Radius))
    Else
      m_BBox.Set(New On3dPoint(Point.x - Radius, Point.y - Radius, Point.z - Radius), True)
      m_BBox.Set(New On3dPoint(Point.x + Radius, Point.y + Radius, Point.z + Radius), True)
    End If
  End Sub


  ''' <summary>
  ''' Return the clipping box of a Grasshopper.display.GH_Conduit object.
  ''' </summary>
  Public ReadOnly Property CurrentBox() As OnBoundingBox Implements IGH_ConduitClippingBox.CurrentBox
    Get
      ' Returns the live box, not a copy, so changes made through it change the conduit's clipping
      ' box; it is Nothing before anything has been grown.
      Return m_BBox
    End Get
  End Property
#End Region

#Region " DISPLAY ATTRIBUTE DEFAULTS    "
  Public ReadOnly Property Mode() As GH_ConduitMode
    Get
      ' Read from the owning document on every call, so a change of preview mode takes effect on
      ' the next frame.
      Return m_Document.PreviewMode
    End Get
  End Property

  Public ReadOnly Property SupportsShading() As Boolean
    Get
      ' Depends on m_Pipeline, which is only assigned during the drawing channel.
      Return m_Pipeline.SupportsShading
    End Get
  End Property

  Public Sub ResetDefaultColoursAndMaterials()
    ' Each shared property builds a new colour or material, so these defaults are independent
    ' objects owned by this conduit.
    default_UnselectedWireColour = UnselectedWireColour
    default_SelectedWireColour = SelectedWireColour
    default_PreviewWireColour = PreviewWireColour

    default_UnselectedMaterial = UnselectedMaterial
    default_SelectedMaterial = SelectedMaterial
    default_PreviewMaterial = PreviewMaterial
  End Sub

  Public Shared ReadOnly Property UnselectedWireColour() As OnColor
    Get
      Return New OnColor(200, 0, 0)
    End Get
  End Property
  Public Shared ReadOnly Property SelectedWireColour() As OnColor
    Get
      Return New OnColor(0, 150, 0)
    End Get
  End Property
  Public Shared ReadOnly Property PreviewWireColour() As OnColor
    Get
      Return New OnColor(0, 50, 200)
    End Get
  End Property

  Public Shared ReadOnly Property UnselectedMaterial() As MDisplayPipelineMaterial
    Get
      ' All three preset materials use the same transparency of 0.5 with their matching wire
      ' colour.
      Return CreateGrasshopperMaterial(UnselectedWireColour, 0.5)
    End Get
  End Property
  Public Shared ReadOnly Property SelectedMaterial() As MDisplayPipelineMaterial
    Get
      Return CreateGrasshopperMaterial(SelectedWireColour, 0.5)
    End Get
  End Property
  Public Shared ReadOnly Property PreviewMaterial() As MDisplayPipelineMaterial
    Get
      Return CreateGrasshopperMaterial(PreviewWireColour, 0.5)
    End Get
  End Property

  Public Shared Function CreateGrasshopperMaterial(ByVal color As OnColor, Optional ByVal transparency As Double = 0.5) As MDisplayPipelineMaterial
    ' Colour overloads only unpack the components and forward to the integer overload.
    Return CreateGrasshopperMaterial(color.Red, color.Green, color.Blue, transparency)
  End Function
  Public Shared Function CreateGrasshopperMaterial(ByVal color As System.Drawing.Color, Optional ByVal transparency As Double = 0.5) As MDisplayPipelineMaterial
    Return CreateGrasshopperMaterial(CInt(color.R), CInt(color.G), CInt(color.B), transparency)
  End Function
  Public Shared Function CreateGrasshopperMaterial(ByVal red As Int32, ByVal green As Int32, ByVal blue As Int32, ByVal transparency As Double) As MDisplayPipelineMaterial
    ' Diffuse and transparent colours are the given colour, shine is 10 percent of the maximum,
    ' and emission is a quarter of each component; green 150 gives 37.5, which Convert.ToInt32
    ' rounds to the even value 38.
    Dim Mat As New OnMaterial
    Mat.m_diffuse.SetRGB(red, green, blue)
    Mat.m_transparent.SetRGB(red, green, blue)
    Mat.m_transparency = transparency
    Mat.m_shine = 0.1 * OnMaterial.MaxShine
    Mat.m_emission.SetRGB(Convert.ToInt32(red * 0.25), Convert.ToInt32(green * 0.25), Convert.ToInt32(blue * 0.25))
    Return New Rhino.MDisplayPipelineMaterial(Mat)
  End Function
#End Region

#Region " DISPLAY ATTRIBUTE CONTROL     "
  ''' <summary>
  ''' Chosen per frame by Conduit_GetOpenGLSpriteMode; it decides whether points are drawn as
  ''' sprites or as screen-sized crosses.
  ''' </summary>
  Protected m_bOpenGLSprites As Boolean = False
  Protected m_CurrentAttributes As GH_ConduitAttributes = GH_ConduitAttributes.Unselected
  Protected m_CurrentWireColour As OnColor
  Protected m_CurrentWireThickness As Int32 = 2
  Protected m_CurrentShadingMaterial As Rhino.MDisplayPipelineMaterial

  ''' <summary>
  ''' Custom overloads mark the attributes as Custom; the thickness is pushed to the pipeline at
  ''' once, so a pipeline must already be set.
  ''' </summary>
  Public Sub SetupAttributes(ByVal iWireThickness As Int32)
    m_CurrentWireThickness = iWireThickness
    m_Pipeline.SetCurveThickness(iWireThickness)
    m_CurrentAttributes = GH_ConduitAttributes.Custom
  End Sub
  Public Sub SetupAttributes(ByVal iWireColor As OnColor)
    m_CurrentWireColour = iWireColor
    ' The colour is both stored for the pipeline-based helpers and pushed to the viewport, whose
    ' own drawing calls use it.
    m_Viewport.SetDrawColor(iWireColor)
    m_CurrentAttributes = GH_ConduitAttributes.Custom
  End Sub
  Public Sub SetupAttributes(ByVal iMaterial As Rhino.MDisplayPipelineMaterial)
    ' The material is only stored; DrawMesh and DrawMeshShaded read it when shading.
    m_CurrentShadingMaterial = iMaterial
    m_CurrentAttributes = GH_ConduitAttributes.Custom
  End Sub
  Public Sub SetupAttributes(ByVal iWireThickness As Int32, ByVal iWireColor As OnColor, ByVal iMaterial As Rhino.MDisplayPipelineMaterial)
    ' Applies thickness, colour and material in turn, each through its single-value overload.
    SetupAttributes(iWireThickness)
    SetupAttributes(iWireColor)
    SetupAttributes(iMaterial)
  End Sub

  Public Sub SetupAttributes(ByVal type As GH_ConduitAttributes)
    If type = GH_ConduitAttributes.Custom Then
      ' Custom is not a preset, so the call is rejected through ASSERT and returns without
      ' changing any attribute.
      Global_Proc.ASSERT(New Guid("{0A95408E-3BDE-485c-8ED5-C4CEB50A25BA}"), "SetupAttributes(GH_ConduitAttributes type) can only be called with a valid preset type")
      Exit Sub
    End If

    m_CurrentAttributes = type
    Select Case type
      Case GH_ConduitAttributes.Unselected
        m_CurrentWireColour = default_UnselectedWireColour
        ' Every preset uses thickness 1 and takes its colour and material from this instance's
        ' defaults.
        m_CurrentWireThickness = 1
        m_CurrentShadingMaterial = default_UnselectedMaterial
      Case GH_ConduitAttributes.Selected
        m_CurrentWireColour = default_SelectedWireColour
        m_CurrentWireThickness = 1
        m_CurrentShadingMaterial = default_SelectedMaterial
      Case GH_ConduitAttributes.Preview
        m_CurrentWireColour = default_PreviewWireColour
        m_CurrentWireThickness = 1
        m_CurrentShadingMaterial = default_PreviewMaterial
    End Select

    ' Pushes the chosen colour and thickness to the viewport and pipeline so subsequent Rhino
    ' drawing calls use them.
    m_Viewport.SetDrawColor(m_CurrentWireColour)
    m_Pipeline.SetCurveThickness(m_CurrentWireThickness)
  End Sub

  Public ReadOnly Property Pipeline() As Rhino.MRhinoDisplayPipeline
    Get
      Return m_Pipeline
    End Get
  End Property
  Public ReadOnly Property Viewport() As Rhino.MRhinoViewport
    Get
      Return m_Viewport
    End Get
  End Property

  Public ReadOnly Property CurrentWireThickness() As Int32
    Get
      Return m_CurrentWireThickness
    End Get
  End Property
  Public ReadOnly Property CurrentWireColour() As OnColor
    Get
      Return m_CurrentWireColour
    End Get
  End Property
  Public ReadOnly Property CurrentMaterial() As Rhino.MDisplayPipelineMaterial
    Get
      Return m_CurrentShadingMaterial
    End Get
  End Property
#End Region

#Region " FUNCTIONALITIES "
#Region " POINTS                        "
  ''' <summary>
  ''' Converts 0 to 255 colour components into the 0 to 1 range the sprite calls take; a component
  ''' of 200 becomes about 0.784.
  ''' </summary>
  Private one_over_255 As Double = 1.0 / 255.0

  Public Sub DrawPoint(ByVal Pt As IOn3dPoint)
    If m_bOpenGLSprites Then
      DrawPointAsSprite(Pt)
    Else
      DrawPointAsCross(Pt)
    End If
  End Sub
  Public Sub DrawPoints(ByVal Pts As List(Of On3dPoint))
    If m_bOpenGLSprites Then
      DrawPointsAsSprite(Pts)
    Else
      ' Without sprites each point becomes its own cross, drawn one at a time.
      For i As Int32 = 0 To Pts.Count - 1
        DrawPointAsCross(Pts(i))
      Next
    End If
  End Sub
  Public Sub DrawPoints(ByVal Pts As IOn3dPointArray)
    If m_bOpenGLSprites Then
      DrawPointsAsSprite(Pts)
    Else
      For i As Int32 = 0 To Pts.Count - 1
        DrawPointAsCross(Pts(i))
      Next
    End If
  End Sub

  Private Sub DrawPointAsCross(ByVal Pt As IOn3dPoint)
    ' Points outside the view are skipped before any scale lookup.
    If Not m_Viewport.IsVisible(Pt) Then Exit Sub

    Dim screen_size As Double
    ' The world-to-screen scale at the point gives pixels per world unit; if it cannot be found,
    ' nothing is drawn.
    If m_Viewport.VP.GetWorldToScreenScale(Pt, screen_size) Then
      ' The camera's near plane is moved onto the point, so the cross lies parallel to the screen;
      ' this changes the shared m_CamPlane origin for later users too.
      m_CamPlane.origin.Set(Pt.x, Pt.y, Pt.z)
      ' Arms extend 4 pixels in each diagonal direction; at 2 pixels per unit dx is 2 world units,
      ' giving an 8-pixel cross of width 3.
      Dim dx As Double = 4 / screen_size
      m_Pipeline.DrawLine(m_CamPlane.PointAt(-dx, -dx), m_CamPlane.PointAt(dx, dx), m_CurrentWireColour, 3)
      m_Pipeline.DrawLine(m_CamPlane.PointAt(-dx, dx), m_CamPlane.PointAt(dx, -dx), m_CurrentWireColour, 3)
    End If
  End Sub

  Private Sub DrawPointAsSprite(ByVal Pt As IOn3dPoint)
    Dim r, g, b As Double
    r = m_CurrentWireColour.Red * one_over_255
    g = m_CurrentWireColour.Green * one_over_255
    b = m_CurrentWireColour.Blue * one_over_255
    ' A single sprite needs its own begin and end calls around the one point.
    CSharpOpenGL.Sprites.BeginDrawCustomPoints(m_Pipeline)
    CSharpOpenGL.Sprites.DrawCustomPoint(Pt.x, Pt.y, Pt.z, r, g, b)
    CSharpOpenGL.Sprites.EndDrawCustomPoints()
  End Sub

  Private Sub DrawPointsAsSprite(ByVal Pts As List(Of On3dPoint))
    Dim r, g, b As Double
    r = m_CurrentWireColour.Red * one_over_255
    g = m_CurrentWireColour.Green * one_over_255
    b = m_CurrentWireColour.Blue * one_over_255
    CSharpOpenGL.Sprites.DrawPoints(Pts, m_Pipeline, r, g, b)
  End Sub
  Private Sub DrawPointsAsSprite(ByVal Pts As IOn3dPointArray)
    Dim r, g, b As Double
    r = m_CurrentWireColour.Red * one_over_255
    g = m_CurrentWireColour.Green * one_over_255
    b = m_CurrentWireColour.Blue * one_over_255
    CSharpOpenGL.Sprites.DrawPoints(Pts, m_Pipeline, r, g, b)
  End Sub
#End Region

#Region " LINES                         "
  Public Sub DrawLine(ByVal iLine As IOnLine)
    ' Drawn by the viewport with its current draw colour, which SetupAttributes sets.
    m_Viewport.DrawLine(iLine.from, iLine.to)
  End Sub
  Public Sub DrawLine(ByVal A As IOn3dPoint, ByVal B As IOn3dPoint)
    m_Viewport.DrawLine(A, B)
  End Sub
  Public Sub DrawVector(ByVal iVector As OnLine)
    DrawLine(CType(iVector, IOnLine))
    ' The head sits at the line's end and points along its tangent.
    DrawArrowHead(iVector.to, iVector.Tangent)
  End Sub
#End Region

#Region " POLYLINES "
  Public Sub DrawPolyline(ByVal pLine As IOnPolyline)
    ' Unlike the viewport-based line calls, this passes the current colour and thickness
    ' explicitly.
    m_Pipeline.DrawPolyline(pLine, m_CurrentWireColour, m_CurrentWireThickness)
  End Sub
#End Region

#Region " ARROW MARKERS                 "
  Public Sub DrawArrowHead(ByVal pt As On3dPoint, ByVal dir As On3dVector)
    DrawArrowHead(m_Viewport, pt, dir, m_CurrentWireColour)
  End Sub

  Public Sub DrawArrowHead(ByVal pt As On3dPoint, ByVal dir As On3dVector, ByVal col As OnColor)
    DrawArrowHead(m_Viewport, pt, dir, col)
  End Sub

  Public Shared Sub DrawArrowHead(ByVal vp As Rhino.MRhinoViewport, ByVal pt As On3dPoint, ByVal dir As On3dVector, ByVal col As OnColor)
    ' Sizes are in pixels: converted by the world-to-screen scale, a unit direction gives a head
    ' 15 pixels long and 10 pixels wide.
    Dim arrow_size As Double = 15.0
    Dim arrow_ratio As Double = 5.0
    Dim zf As Double
    If vp.VP.GetWorldToScreenScale(pt, zf) Then

      ' World units per pixel at the tip, used to keep the head the same on-screen size at any
      ' zoom.
      Dim scale As Double = 1.0 / zf

      Dim dir2 As On3dVector = dir * scale
      ' The sideways axis is perpendicular to both the arrow direction and the camera's Z axis, so
      ' the head is spread across the screen rather than toward the viewer.
      Dim yaxis As On3dVector = OnUtil.ON_CrossProduct(dir, vp.VP.CameraZ)
      yaxis.Unitize()
      yaxis *= scale * arrow_ratio

      ' Base centre of the triangle, 15 pixels back from the tip along the direction.
      Dim diro As On3dPoint = pt - dir2 * arrow_size

      Dim verts As New On3dPointArray
      verts.Append(pt)
      verts.Append(diro + yaxis)
      verts.Append(diro - yaxis)

      ' Drawn as a filled triangle from the tip and the two base corners.
      vp.DisplayPipeline.DrawPolygon(verts, col, True)
    End If
  End Sub

  Public Sub DrawArrowMarker(ByVal tip As On3dPoint, ByVal dir As On3dVector, _
                             Optional ByVal angle As Double = 0.0, _
                             Optional ByVal size As Double = 16.0, _
                             Optional ByVal thickness As Int32 = 3)
    ' Draws three line segments from the tip: a shaft and two barbs at 45 degrees on either side,
    ' sized in pixels.
    If Not m_Viewport.IsVisible(tip) Then Exit Sub
    Dim v1, v2, v3 As On3dPoint, screen_size As Double
    If Not m_Viewport.VP.GetWorldToScreenScale(tip, screen_size) Then Exit Sub

    ' A plane through the tip parallel to the screen; the direction is projected onto it so the
    ' marker lies flat on screen.
    Dim plane As New OnPlane(tip, m_CamPlane.xaxis, m_CamPlane.yaxis)
    ' Converts the pixel size to world units at the tip; size 16 at 2 pixels per unit becomes 8
    ' units.
    size /= screen_size
    Dim t As On3dPoint = plane.ClosestPointTo(tip + dir)
    dir = t - tip
    ' A direction that points straight at the viewer projects to almost nothing, so no marker is
    ' drawn.
    If dir.IsTiny Then Exit Sub
    dir.Unitize()

    ' Turning by pi plus angle makes the shaft run back from the tip, with angle rotating it
    ' further in the screen plane.
    dir.Rotate(Math.PI + angle, plane.zaxis)
    v1 = tip + dir * size
    ' Rotations are cumulative: plus 45 degrees gives the first barb, then minus 90 degrees gives
    ' the second barb at minus 45 degrees from the shaft, each half the shaft length.
    dir.Rotate(Math.PI / 4, plane.zaxis)
    v2 = tip + dir * 0.5 * size
    dir.Rotate((-Math.PI) / 2, plane.zaxis)
    v3 = tip + dir * 0.5 * size

    m_Pipeline.DrawLine(tip, v1, m_CurrentWireColour, thickness)
    m_Pipeline.DrawLine(tip, v2, m_CurrentWireColour, thickness)
    m_Pipeline.DrawLine(tip, v3, m_CurrentWireColour, thickness)
  End Sub
#End Region

#Region " PLANES                        "
  Public Shared Function PlaneRadius() As Double
    ' Half-diagonal of a square grid of side spacing times count; defaults 0.5 and 2 give a side
    ' of 1 and a radius of about 1.414, used by AddTempPlane for its clipping corners.
    Dim grid_diameter As Double = m_plane_grid_spacing * m_plane_grid_count
    Return System.Math.Sqrt(2.0 * grid_diameter * grid_diameter)
  End Function
  Public Sub DrawPlane(ByVal Plane As IOnPlane)
    Dim color1, color2, color3 As UInt32
    ' All construction plane colours come from the current wire colour.
    color1 = m_CurrentWireColour
    color2 = m_CurrentWireColour
    color3 = m_CurrentWireColour

    Dim c_plane As New On3dmConstructionPlane
    c_plane.m_plane = New OnPlane(Plane)
    c_plane.m_bDepthBuffer = True
    ' Uses the same shared spacing and count as PlaneRadius, so the drawn grid matches the corners
    ' added to the clipping box.
    c_plane.m_grid_spacing = m_plane_grid_spacing
    c_plane.m_grid_line_count = m_plane_grid_count
    m_Pipeline.DrawConstructionPlane(c_plane, True, True, color3, color3, color1, color2)
  End Sub
#End Region

#Region " CURVES                        "
  Public Sub DrawCircle(ByVal Circle As IOnCircle)
    m_Viewport.DrawCircle(Circle)
  End Sub

  Public Sub DrawCurve(ByVal Curve As IOnCurve)
    m_Viewport.DrawCurve(Curve)
  End Sub
#End Region

#Region " BREPS / MESHES                "
  Public Sub DrawBRep(ByVal BRep As IOnBrep, Optional ByVal density As Int32 = 0)
    ' Density is passed through unchanged to the viewport; the default is 0.
    m_Viewport.DrawBrep(BRep, density)
  End Sub

  Public Sub DrawMesh(ByVal mesh As IOnMesh)
    ' Shading happens only in shaded mode on a pipeline that supports it; otherwise the mesh is
    ' drawn as wireframe.
    If (Mode = GH_ConduitMode.shaded) AndAlso m_Pipeline.SupportsShading Then
      ' Meshes with vertex colours are drawn with those colours instead of the current material.
      If mesh.HasVertexColors Then
        m_Viewport.DrawFalseColorMesh(mesh, False)
      Else
        m_Pipeline.DrawShadedMesh(mesh, m_CurrentShadingMaterial)
      End If

    Else
      m_Viewport.DrawWireframeMesh(mesh, False)
    End If
  End Sub

  Public Sub DrawMeshWires(ByVal Mesh As IOnMesh)
    ' The display attributes' mesh wire thickness is forced to 1 for this draw and then restored,
    ' and it is left alone when it is already 1.
    Dim unaltered_width As Int32 = m_pDisplayAttrs.m_nMeshWireThickness

    If unaltered_width = 1 Then
      m_Pipeline.DrawWireframeMesh(Mesh, m_CurrentWireColour, True)
    Else
      m_pDisplayAttrs.m_nMeshWireThickness = 1
      m_Pipeline.DrawWireframeMesh(Mesh, m_CurrentWireColour, True)
      m_pDisplayAttrs.m_nMeshWireThickness = unaltered_width
    End If

  End Sub
  Public Sub DrawMeshShaded(ByVal Mesh As IOnMesh)
    ' Draws nothing at all outside shaded mode or on a pipeline without shading, unlike DrawMesh
    ' which falls back to wireframe.
    If Not m_Pipeline.SupportsShading Then Exit Sub
    If Mode <> GH_ConduitMode.shaded Then Exit Sub
    m_Pipeline.DrawShadedMesh(Mesh, m_CurrentShadingMaterial)
  End Sub
#End Region

#Region " TYPES "
  Public Sub DrawBox(ByVal Box As GH_Box)
    ' Twelve edges: the loop A to D, the loop E to H, and four connectors pairing A with E, B with
    ' F, C with G and D with H.
    m_Pipeline.DrawLine(Box.A, Box.B, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.B, Box.C, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.C, Box.D, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.D, Box.A, m_CurrentWireColour, m_CurrentWireThickness)

    m_Pipeline.DrawLine(Box.A, Box.E, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.B, Box.F, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.C, Box.G, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.D, Box.H, m_CurrentWireColour, m_CurrentWireThickness)

    m_Pipeline.DrawLine(Box.E, Box.F, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.F, Box.G, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.G, Box.H, m_CurrentWireColour, m_CurrentWireThickness)
    m_Pipeline.DrawLine(Box.H, Box.E, m_CurrentWireColour, m_CurrentWireThickness)
  End Sub
  Public Sub DrawBox(ByVal Box As IOnBoundingBox)
    m_Pipeline.DrawBox(Box, m_CurrentWireColour, m_CurrentWireThickness)
  End Sub
#End Region

#End Region

#Region " BIAS                          "
  ''' <summary>
  ''' Tracks whether a bias transform has been pushed, so pushes and pops stay paired: SetBias
  ''' pushes at most once and UnsetBias pops only when a push happened.
  ''' </summary>
  Protected m_xform_adjusted As Boolean = False
  Public Sub SetBias()
    ' Called when preview geometry is drawn; the transform then stays in place for the bucket
    ' drawing that follows until ExecConduit's Finally calls UnsetBias.
    If Not m_xform_adjusted Then Push_BiasXForm(m_Pipeline, 0.01, 0.99)
    m_xform_adjusted = True
  End Sub
  Public Sub UnsetBias()
    If m_xform_adjusted Then m_Pipeline.PopModelTransform()
    m_xform_adjusted = False
  End Sub

  Protected Sub Push_BiasXForm(ByVal iPipeline As Rhino.MRhinoDisplayPipeline, ByVal dBias As Double, ByVal sFactor As Double)
    Dim xform_cam_to_world As New OnXform
    Dim xform_world_to_cam As New OnXform

    Dim vp As Rhino.MRhinoViewport

    vp = iPipeline.VP()
    ' The first call fills xform_cam_to_world with the world-to-clip mapping and the second fills
    ' xform_world_to_cam with clip-to-world.
    vp.GetXform(IOn.coordinate_system.world_cs, IOn.coordinate_system.clip_cs, xform_cam_to_world)
    vp.GetXform(IOn.coordinate_system.clip_cs, IOn.coordinate_system.world_cs, xform_world_to_cam)

    Dim scale As New OnXform
    Dim bias As New OnXform
    scale.Identity()
    bias.Identity()

    If sFactor <> 1 Then
      Dim plane As New OnPlane(New On3dPoint(0, 0, 1), New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))
      ' Scales clip z about the plane z = 1 by sFactor, leaving x and y alone.
      scale.Scale(plane, 1, 1, sFactor)
    End If

    ' Sets the z translation entry of the bias matrix, adding dBias to every clip z.
    If dBias <> 0.0 Then bias.set_m_xform(2, 3, dBias)

    ' Applied right to left: world to clip, add the bias, scale about z = 1, back to world; with
    ' 0.01 and 0.99, clip z 0.5 becomes 0.51, then 1 + (0.51 - 1) * 0.99 = 0.5149.
    Dim xform As OnXform = xform_world_to_cam * scale * bias * xform_cam_to_world
    iPipeline.Engine.PushModelTransform(xform)
  End Sub
#End Region

#Region " CONDUIT "
  ''' <summary>
  ''' Viewport, pipeline, camera plane and transform are assigned at the start of each drawing
  ''' channel call; the Draw helpers and SetupAttributes need them.
  ''' </summary>
  Protected m_Viewport As MRhinoViewport, m_Pipeline As MRhinoDisplayPipeline
  Protected m_CamPlane As OnPlane, m_CamXForm As OnXform
  Public Overrides Function ExecConduit(ByRef dp As Rhino.MRhinoDisplayPipeline, ByVal current_channel As UInt32, ByRef termination_flag As Boolean) As Boolean
    ' A disabled document or preview mode skips all work but still returns True.
    If Not m_Document.Enabled Then Return True
    If Mode = GH_ConduitMode.disabled Then Return True

    Try
      ' With no buckets, every active object is handed this conduit through BakePreview; if the
      ' list is still empty afterwards, this repeats on the next call.
      If m_Buckets.Count = 0 Then
        If m_Document.ObjectCount = 0 Then Return True
        For Each obj As IGH_DocumentObject In m_Document.Objects
          If TypeOf obj Is IGH_ActiveObject Then
            DirectCast(obj, IGH_ActiveObject).BakePreview(Me)
          End If
        Next

        ' In shaded mode the mesher server is started once the previews are baked.
        If Mode = GH_ConduitMode.shaded Then
          StartBucketMeshing()
        End If

      End If

      Select Case current_channel
        Case MSupportChannels.SC_CALCBOUNDINGBOX
          ' Merging the padded box into the channel's bounding box keeps Rhino from clipping
          ' preview geometry that lies outside the model's own objects.
          Conduit_ComputeClippingBox()
          If m_BBox IsNot Nothing Then m_pChannelAttrs.m_BoundingBox.Union(m_BBox)
        Case MSupportChannels.SC_POSTDRAWOBJECTS
          m_Viewport = dp.GetRhinoVP
          m_Pipeline = dp
          m_CamPlane = New OnPlane
          m_CamXForm = New OnXform
          ' The near plane supplies screen-parallel axes for crosses and arrow markers; the
          ' world-to-screen transform is captured alongside it.
          m_Viewport.VP.GetNearPlane(m_CamPlane)
          m_Viewport.VP.GetXform(IOn.coordinate_system.world_cs, IOn.coordinate_system.screen_cs, m_CamXForm)
          ' The previous curve thickness and draw colour are saved here and restored after the
          ' buckets have drawn, so other drawing is unaffected.
          Dim OldLineWidth As Int32 = dp.SetCurveThickness(1)
          Dim OldColor As OnColor = m_Viewport.DrawColor

          ' Sprite mode is decided per frame because it depends on the current pipeline; the
          ' texture resource is created only when sprites are used.
          m_bOpenGLSprites = Conduit_GetOpenGLSpriteMode()
          If (m_bOpenGLSprites) Then CSharpOpenGL.Sprites.CreateTextureResource()
          ' Cleared so the SetBias call during preview drawing pushes a fresh transform for this
          ' frame.
          m_xform_adjusted = False

          Conduit_RenderPreviewGeometry()

          ' All wires are drawn before any faces, and buckets whose owner is hidden or locked are
          ' skipped in both passes.
          For Each bucket As IGH_ConduitBucket In m_Buckets
            If Not bucket.Owner.Hidden AndAlso Not bucket.Owner.Locked Then bucket.Draw(Me, GH_ConduitChannel.wires)
          Next
          For Each bucket As IGH_ConduitBucket In m_Buckets
            If Not bucket.Owner.Hidden AndAlso Not bucket.Owner.Locked Then bucket.Draw(Me, GH_ConduitChannel.faces)
          Next
          dp.SetCurveThickness(OldLineWidth)
          m_Viewport.SetDrawColor(OldColor)
      End Select

    Catch ex As Exception
      ' Any exception is printed to Rhino's command line instead of propagating out of the
      ' pipeline.
      RhUtil.RhinoApp.Print(String.Format("Exception was thrown in ExecConduit(): {0}", ex.Message) & Global_Proc.lf)
    Finally
      ' Runs on both channels and on failure; it pops only if a bias was pushed during this call.
      UnsetBias()
    End Try

    Return True
  End Function
#End Region

#Region " Draw functions                "

  Private Sub Conduit_ComputeClippingBox()
    ' Clipping box and other bounding boxes have been pre-calculated.
    ' All we need to do here is grow the clipping box.

    If m_BBoxComplete Then Exit Sub
    ' This block runs once after each reset. A box already grown by the AddTemp methods is
    ' grown further by the buckets and then padded.
    For Each bucket As IGH_ConduitBucket In m_Buckets
      ' Each bucket adds its own extent through the GrowClippingBox overloads on this conduit.
      bucket.Grow(Me)
    Next

    ' Padding is 1 plus 2 percent of the diagonal; a diagonal of 100 pads every side by 3. If
    ' nothing was grown the box stays Nothing, the flag stays False, and the next pass tries
    ' again.
    If m_BBox IsNot Nothing Then
      Dim padding As Double = 1.0 + (m_BBox.Diagonal().Length * 0.02)
      m_BBox.m_min -= New On3dVector(padding, padding, padding)
      m_BBox.m_max += New On3dVector(padding, padding, padding)
      m_BBoxComplete = True
    End If
  End Sub

  Private Function Conduit_GetOpenGLSpriteMode() As Boolean
    ' Sprites need all three: the setting enabled, an OpenGL pipeline, and sprite support reported
    ' by the OpenGL helper.
    If Not m_bUseOpenGLExtension Then Return False
    If Not m_Pipeline.IsOpenGLPipeline() Then Return False
    If Not CSharpOpenGL.Sprites.OpenGLSupportsSprites Then Return False

    Return True
  End Function
  Private Sub Conduit_RenderPreviewGeometry()
    ' Temporary geometry always uses the preview preset and is drawn with the bias transform
    ' pushed.
    SetupAttributes(GH_ConduitAttributes.Preview)
    SetBias()

    If m_bOpenGLSprites AndAlso t_Points.Count > 0 Then
      ' Sprite points use a fixed blue-violet colour rather than the current wire colour.
      CSharpOpenGL.Sprites.DrawPoints(t_Points, m_Pipeline, 0.2, 0.0, 0.9)
    Else
      For Each point As On3dPoint In t_Points
        DrawPointAsCross(point)
      Next
    End If

    For Each Line As OnLine In t_Lines
      DrawLine(CType(Line, IOnLine))
    Next
    For Each Vector As OnLine In t_Vectors
      DrawVector(Vector)
    Next
    For Each Plane As OnPlane In t_Planes
      DrawPlane(Plane)
    Next
    For Each Wire As OnCurve In t_Wires
      DrawCurve(Wire)
    Next
  End Sub

#End Region

End Class
End Namespace
