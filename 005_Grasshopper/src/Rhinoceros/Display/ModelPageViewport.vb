' Wraps the main viewport of a Rhino page layout as Grasshopper model content. Its Attributes hold
' the view, construction plane, display mode, zero-based page order and paper settings, and they
' can be compared, serialized and summarized as text. Attributes.From reads a live page viewport
' into attributes, and the widening operators and Cast turn attributes, viewports or page views
' into ModelPageViewport values. The nested enabler's SubPushContent writes content back: it finds
' a page by runtime id or name, or adds one, then copies the attributes onto it. RenderItem draws
' a cached capture of the live page.
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.PlugIns
Imports Rhino.UI

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.ModelContentEnabler
Imports G = Grasshopper.Kernel
Imports Q = Rhino.Render.RenderWindow
Imports V = Rhino.Render

Namespace Grasshopper.Rhinoceros.Display

#Region "ModelPageViewport"

''' <summary>
''' Represents a <see cref="RhinoViewport">viewport</see> in the
''' page layout space of the Rhino document model.
''' </summary>
<TypeName("Layout Viewport")>
<TypeDescription("Page layout viewport")>
Public NotInheritable Class ModelPageViewport : Inherits ModelViewport

  ''' <summary>
  ''' Shared default attributes passed to the base by the parameterless and id constructors, and
  ''' returned by DefaultAttributes.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As New Attributes()
  ''' <summary>
  ''' Registers one enabler for RhinoPageView content when the type initializes; ContentEnabler
  ''' returns it for every instance, and PushReference uses it to pull unloaded references.
  ''' </summary>
  Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RhinoPageView), New ModelContentEnabler())

#Region "Attributes"

  ''' <summary>
  ''' Returns a clone of the held attributes, cast back to the page-specific type, so callers get a
  ''' separate Attributes object rather than the stored one.
  ''' </summary>
  Public Shadows Function ToAttributes() As Attributes

    Return DirectCast(Attribs.Clone, Attributes)

  End Function

  ''' <summary>
  ''' Presents the base attributes as the page type; the DirectCast throws if the base holds a
  ''' different attributes type.
  ''' </summary>
  Protected Shadows Property Attribs As Attributes
    Get
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set(value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property

  ''' <summary>
  ''' Defines attributes, properties and features of <see cref="ModelPageViewport"/> objects.
  ''' </summary>
  Public NotInheritable Class Attributes : Inherits ModelViewport.Attributes
    Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Zero-based page index as stored by the page view; PageNumber is the one-based form of the
    ''' same value, and Nothing means unset.
    ''' </summary>
    Friend Property Order As Integer?

    Public Property PageNumber As Integer?
      Get
        If Not _Order.HasValue Then Return Nothing
        ' Example: Order 0 reads as PageNumber 1.
        Return _Order + 1
      End Get
      Set(value As Integer?)
        ' Setting PageNumber 3 stores Order 2, and setting Nothing clears Order.
        _Order = If(Not value.HasValue, New Integer?(), value - 1)
      End Set
    End Property

    Public Property PageSettings As PageSettings

    ' ========================================
    ' Comparison
    ' ========================================

    Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
      ' XORs the base hash with Order and PageSettings, the same fields Equivalents compares, so
      ' equal attributes hash alike.
      Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(Order) Xor
        comparer.GetHashCode(PageSettings)
    End Function

    Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
      ' Adapts the comparer to an equivalence comparer; an argument of another type reaches
      ' Equivalents as Nothing through TryCast.
      Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function

    Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
    End Function

    Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean

      ' Base fields are checked first and AndAlso stops at the first mismatch; Order is compared,
      ' not PageNumber, using the same comparer as the base.
      Return _
        MyBase.Equivalents(other, comparer) AndAlso
        comparer.Equivalents(Order, other.Order) AndAlso
        comparer.Equivalents(PageSettings, other.PageSettings)

    End Function

    Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
      Return Equivalents(other, comparer)
    End Function

    ' ========================================
    ' Conversion
    ' ========================================

    Public Overrides Function ToModelData() As ModelData

      Return New ModelPageViewport(Me)

    End Function

    ''' <summary>
    ''' Returns Nothing unless the viewport is the main viewport of a page view; the document
    ''' argument is then replaced by the page view's own document.
    ''' </summary>
    Friend Shared Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes

      If rhinoViewport Is Nothing Then Return Nothing

      Dim pageView As RhinoPageView = TryCast(rhinoViewport.ParentView, RhinoPageView)
      If pageView Is Nothing OrElse rhinoViewport.ViewportType <> ViewportType.PageViewMainViewport Then Return Nothing

      ' The caller's document is overwritten, so the paper units below always come from the
      ' document that owns the page.
      document = pageView.Document

      Dim model_view As New ModelView(pageView)
      Dim construction_plane As New ModelConstructionPlane(rhinoViewport)
      Dim display_mode As ModelDisplayMode = CType(rhinoViewport.DisplayMode, ModelDisplayMode)

      ' UserText uses the shared Empty value when the viewport has no strings; Order takes the
      ' page view's PageNumber unchanged, and the paper size is tagged with that document's
      ' page-space units.
      Return New Attributes With
      {
        .Path = rhinoViewport.Name,
        .UserText = If(rhinoViewport.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(rhinoViewport.GetUserStrings)),
        .View = model_view,
        .ConstructionPlane = construction_plane,
        .DisplayMode = display_mode,
        .Order = pageView.PageNumber,
        .PageSettings = CType(New PageSettings.Attributes With
        {
          .PaperHeight = pageView.PageHeight,
          .PaperWidth = pageView.PageWidth,
          .PaperName = pageView.PaperName,
          .Units = New ModelUnitSystem(ActiveSpace.PageSpace, document)
        }, PageSettings)
      }

    End Function

    ' ========================================
    ' Serialization
    ' ========================================

    Protected Overrides Function WriteData([writer] As GH_IWriter) As Boolean
      ' Base data goes first, and a failure there stops before the page fields are written;
      ' ReadData reads the same keys in the same order.
      If Not MyBase.WriteData([writer]) Then Return False

      ModelData.Write([writer], "Order", Order)
      ModelData.Write([writer], "PageSettings", PageSettings)

      Return True
    End Function

    Protected Overrides Function ReadData([reader] As GH_IReader) As Boolean
      If Not MyBase.ReadData([reader]) Then Return False

      ModelData.Read([reader], "Order", Order)
      ModelData.Read([reader], "PageSettings", PageSettings)

      Return True
    End Function

#Region "ToDetails"

    ''' <summary>
    ''' Lists the one-based page number and the page settings' details, drops blank entries and
    ''' prefixes each entry with two spaces; the settings lines are joined into one entry, so only
    ''' the start of that block gets the prefix.
    ''' </summary>
    Public Overrides Function ToDetails() As String

      Dim strings As New List(Of String)

      If PageNumber.HasValue Then
        strings.Add(FormattableString.Invariant($"Page Number = {PageNumber}"))
      End If

      If PageSettings IsNot Nothing Then
        strings.Add(String.Join(Environment.NewLine, PageSettings.ToDetails))
      End If

      Dim details = strings.
        Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
        Select(Function(x) "  " & x)
      Return String.Join(Environment.NewLine, details)

    End Function

#End Region

  End Class

#End Region

#Region "Viewports"

  Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property

  Public Overrides ReadOnly Property ViewportType As ViewportType
    Get
      Return ViewportType.PageViewMainViewport
    End Get
  End Property

  Public Overrides ReadOnly Property Space As ActiveSpace
    Get
      Return ActiveSpace.PageSpace
    End Get
  End Property

  ''' <summary>
  ''' Order, PageNumber and PageSettings read straight from the current attributes.
  ''' </summary>
  Friend ReadOnly Property Order As Integer?
    Get
      Return Attribs.Order
    End Get
  End Property

  Public ReadOnly Property PageNumber As Integer?
    Get
      Return Attribs.PageNumber
    End Get
  End Property

  Public ReadOnly Property PageSettings As PageSettings
    Get
      Return Attribs.PageSettings
    End Get
  End Property

  Public Sub New()
    MyBase.New(_DefaultAttribs)
  End Sub

  Public Sub New(attributes As Attributes)
    MyBase.New(attributes)
  End Sub

  Public Sub New(viewport As RhinoViewport)
    ' Attributes.From yields Nothing for a viewport that is not a page main viewport, so the base
    ' receives Nothing in that case.
    MyBase.New(Attributes.From(viewport))
  End Sub

  Public Sub New(id As Guid)
    MyBase.New(_DefaultAttribs, id)
  End Sub

  Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelPageViewport
    Return If(attributes Is Nothing, Nothing, New ModelPageViewport(attributes))
  End Operator

  ''' <summary>
  ''' Nothing gives Nothing, and a viewport that is not a page main viewport throws. With a
  ''' document, the result is the manifest's existing reference for the viewport id, and a missing
  ''' entry throws; without a document, a detached instance is built from the viewport's attributes.
  ''' </summary>
  Public Shared Shadows Widening Operator CType([viewport] As RhinoViewport) As ModelPageViewport

    If [viewport] Is Nothing Then Return Nothing
    If [viewport].ViewportType <> ViewportType.PageViewMainViewport Then Throw New InvalidCastException

    ' A viewport without a parent view yields no document here.
    Dim document As RhinoDoc = If([viewport].ParentView, Nothing)?.Document
    If document Is Nothing Then Return CType(Attributes.From([viewport]), ModelPageViewport)

    Dim page As ModelPageViewport = Nothing
    If Not ModelManifest.TryGetReference(Of ModelPageViewport)(document, [viewport].Id, page) Then _
      Throw New InvalidCastException($"{[viewport].Id} not found")
    Return page

  End Operator

  ''' <summary>
  ''' Page views go through the generic content cast, giving Nothing if it produces another content
  ''' type; other inputs are cast through the Attributes path.
  ''' </summary>
  Public Shared Shadows Function Cast([data] As Object) As ModelPageViewport
    If TypeOf [data] Is RhinoPageView Then
      Return TryCast(ModelContent.Cast([data]), ModelPageViewport)
    Else
      Return ModelContent.Cast(Of Attributes, ModelPageViewport)([data])
    End If
  End Function

  ''' <summary>
  ''' Resolves a value to its page view in the target document. Unloaded referenced data is pulled
  ''' through the shared enabler first. The id recorded in the context is then parsed as a Guid and
  ''' looked up. Returns Nothing for a Nothing value, a failed pull, an unparseable id or a view
  ''' that is not a page layout.
  ''' </summary>
  Friend Shared Function PushReference(context As PushContentContext, value As ModelPageViewport) As RhinoView

    If value Is Nothing Then Return Nothing

    If Not value.IsReferencedDataLoaded AndAlso Not SharedContentEnabler.PullReference(value, context.Target) Then Return Nothing

    Dim id As String = Nothing
    Dim view_guid As Guid
    ' SubPushContent records the id in braces, a form Guid.TryParse accepts.
    If context.Reference(value, id) AndAlso Guid.TryParse(id, view_guid) Then
      Dim view As RhinoView = context.Target.Views.Find(view_guid)
      If view IsNot Nothing AndAlso view.MainViewport.ViewportType = ViewportType.PageViewMainViewport Then Return view
    End If

    Return Nothing

  End Function

#Region "ON_Instance"

  Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
    Get
      Return SharedContentEnabler
    End Get
  End Property

  ''' <summary>
  ''' The capture is cached in Attribs.PreviewBitmap and reused until the page's media size at 24
  ''' DPI differs from the bitmap, when it is disposed and captured again.
  ''' </summary>
  Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
    If Not IsValid Then Return False
    If Not Id.HasValue Then Return False

    ' Looks the page up by content id in the runtime document; returns False if the view is gone
    ' or is not a page view.
    Dim rhinoPageView As RhinoPageView = TryCast(Attribs.RuntimeId.Value.Document.Views.Find(Attribs.RuntimeId.Value.ContentId), RhinoPageView)
    If rhinoPageView Is Nothing Then Return False

    Using captureSettings As New ViewCaptureSettings(rhinoPageView, 24.0)
      If Attribs.PreviewBitmap IsNot Nothing Then
        Dim captureSize As Size = captureSettings.MediaSize
        If (Attribs.PreviewBitmap.Width <> captureSize.Width OrElse Attribs.PreviewBitmap.Height <> captureSize.Height) Then
          Attribs.PreviewBitmap.Dispose() : Attribs.PreviewBitmap = Nothing
        End If
      End If
      If Attribs.PreviewBitmap Is Nothing Then
        ' The preview is a raster capture without grid or axes but with margins, clipping planes
        ' and background.
        captureSettings.RasterMode = True
        captureSettings.DrawGrid = False
        captureSettings.DrawAxis = False
        captureSettings.DrawMargins = True
        captureSettings.DrawClippingPlanes = True
        captureSettings.DrawBackground = True
        captureSettings.ApplyDisplayModeThicknessScales = True
        Attribs.PreviewBitmap = ViewCapture.CaptureToBitmap(captureSettings)
      End If
    End Using
    GUI.GH_GraphicsUtil.RenderCenteredImage(graphics, area, alpha, Attribs.PreviewBitmap)

    Return True
  End Function

#End Region

#Region "ModelContentEnabler"

  Friend NotInheritable Class ModelContentEnabler
    Inherits ModelContentEnabler(Of ModelPageViewport, RhinoPageView)

    Public Overrides ReadOnly Property ContentType As ContentType
      Get
        Return ContentType.Layouts
      End Get
    End Property

    ''' <summary>
    ''' Returns True only when a page view was found or added; externalId is set either way.
    ''' </summary>
    Protected Overrides Function SubPushContent(modelContent As ModelPageViewport, context As PushContentContext, ByRef externalId As String) As Boolean
      ' Modify permission allows updating a page that already exists; a page added below is always
      ' updated.
      Dim allow_update As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
      Dim page_path As ModelContentName = modelContent.Path
      ' The runtime id is used only for the default batch; otherwise it stays empty and the page
      ' is found by name.
      Dim page_runtimeid = If(context.Batch(ContentType).IsDefault, modelContent.RuntimeId(context.Target), New Guid?)
      Dim pageView As RhinoPageView = Nothing

      If context.Permisions.HasFlag(PushContentPermissions.Find) Then

        ' Try locate existing page in document

        If page_runtimeid.HasValue Then

          ' An empty runtime id ends the push instead of falling back to the name lookup.
          If page_runtimeid.Value = Guid.Empty Then Return False
          pageView = TryCast(context.Target.Views.Find(page_runtimeid.Value), RhinoPageView)

        End If

        If pageView Is Nothing Then

          If page_path.IsDefaultOrEmpty Then Return False
          ' Takes the first page whose main viewport name equals the content path; an empty path
          ' fails.
          pageView = context.Target.Views.GetPageViews.FirstOrDefault(Function(x) x.MainViewport.Name = page_path)

        End If

      Else

        ' Without Find a new name is always made: an empty path becomes "Page", and a counter from
        ' 1 is appended until the name is free under ModelContentName.Comparer. Example: with
        ' "Page (1)" present, "Page" becomes "Page (2)".
        page_path = If(page_path.IsDefaultOrEmpty, CType("Page", ModelContentName), page_path)

        Dim i As Integer = 0
        Dim uniqueNames As New HashSet(Of String)(context.Target.Views.GetPageViews.Select(Function(x) x.PageName), ModelContentName.Comparer)
        Dim uniqueName As String
        Do
          i += 1
          uniqueName = $"{page_path} ({i})"
        Loop While uniqueNames.Contains(uniqueName)
        page_path = CType(uniqueName, ModelContentName)

      End If

      ' A page is added only when none was found and Add is permitted, and it is tracked under the
      ' context's tracking id.
      If pageView Is Nothing AndAlso
        context.Permisions.HasFlag(PushContentPermissions.Add) Then

        pageView = context.Target.Views.AddPageView(CStr(page_path), False)
        If pageView Is Nothing Then Return False

        allow_update = True
        TrackContent(pageView, context.TrackingId)

      End If

      ' Only primary pushes copy attributes, and only when they differ under AlikeEquivalence from
      ' those read off the live viewport.
      If context.Primary Then

        If pageView IsNot Nothing AndAlso allow_update Then

          Dim viewport As RhinoViewport = pageView.MainViewport

          ' Converting the live viewport uses the widening operator above, so the comparison runs
          ' against the manifest's reference for that viewport.
          If Not EquivalenceComparisons.AlikeEquivalence.Equivalents(modelContent.Attribs, CType(viewport, ModelPageViewport).Attribs) Then

            ' Order is compared with the page view's zero-based PageNumber.
            If modelContent.Order IsNot Nothing AndAlso
              modelContent.Order <> pageView.PageNumber Then

              pageView.PageNumber = CInt(modelContent.Order)

            End If

            viewport.Name = CStr(page_path)

            If modelContent.View IsNot Nothing Then
              ' Screen port and aspect come from the live viewport, so only the camera comes from
              ' the content; the projection lock is lifted so SetViewProjection applies, then
              ' restored.
              Using vpi As ViewportInfo = modelContent.View.ToViewportInfo
                vpi.SetScreenPort(viewport.Bounds)
                vpi.FrustumAspect = viewport.ScreenPortAspect
                Dim locked_projection As Boolean = viewport.LockedProjection
                viewport.LockedProjection = False
                viewport.SetViewProjection(vpi, True)
                viewport.LockedProjection = locked_projection
              End Using
            End If

            If modelContent.ConstructionPlane IsNot Nothing Then
              Dim plane As ConstructionPlane = viewport.GetConstructionPlane
              ' The content plane is built on the current plane and set only if the result
              ' differs.
              Dim construction_plane = modelContent.ConstructionPlane.ToConstructionPlane(viewport.GetConstructionPlane)
              If Not ModelConstructionPlane.Equals(construction_plane, plane) Then _
                viewport.SetConstructionPlane(construction_plane)
            End If

            If modelContent.PageSettings IsNot Nothing Then
              ' Missing units default to None. Example: a width of 210 in millimetres (0.001 m per
              ' unit) pushed into an inch layout (0.0254) becomes 210 × 0.001 / 0.0254 ≈ 8.27.
              Dim unitSystem = If(modelContent.PageSettings.Units, ModelUnitSystem.Value.None)
              Dim pageLayoutUnits As New ModelUnitSystem(ActiveSpace.PageSpace, context.Target)
              ' Scale from unit systems exterior to the page layout space to the current unit system of the page layout space
              Dim unitScale As Double = (unitSystem.MetersPerUnit / pageLayoutUnits.MetersPerUnit)

              If modelContent.PageSettings.PaperWidth.HasValue Then
                Dim reference_value As Double = CDbl(modelContent.PageSettings.PaperWidth) * unitScale
                ' Assigned only when different, leaving an unchanged page size alone.
                If pageView.PageWidth <> reference_value Then pageView.PageWidth = reference_value
              End If
              If modelContent.PageSettings.PaperHeight.HasValue Then
                Dim reference_value As Double = CDbl(modelContent.PageSettings.PaperHeight) * unitScale
                If pageView.PageHeight <> reference_value Then pageView.PageHeight = reference_value
              End If
            End If

            ' Default user text leaves the viewport's strings untouched.
            If Not modelContent.UserText.IsDefault Then _
              viewport.SetUserStrings(modelContent.UserText)

          End If

        End If

      End If

      ' The external id is the main viewport Guid in braces; with no page view it is "{}".
      externalId = $"{{{pageView?.MainViewport.Id}}}"

      Return pageView IsNot Nothing

    End Function

  End Class

#End Region

#End Region

End Class

#End Region

End Namespace
