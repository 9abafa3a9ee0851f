' Wraps Rhino display modes and the main viewports of page layouts as Grasshopper model data, each
' carried by an Attributes object holding its identity and settings. Rhino objects, ids and names
' become model data through the Attributes From helpers and the widening operators. Each type's
' ModelContentEnabler moves data the other way. SubPullContent fills the attributes from a
' referenced document object once and marks them loaded. SubPushContent finds, creates or updates
' the matching Rhino object according to the context's Find, Add and Modify permissions, and
' reports its id as a string that baking and PushReference then parse.
Imports System.Linq
Imports Rhino.DocObjects
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Display

#Region "Display"

  ''' <summary>
  ''' Represents a Rhino display mode for viewports
  ''' </summary>
  <Grasshopper.Kernel.Types.TypeName("Display Mode")>
  <Grasshopper.Kernel.Types.TypeDescription("Rhino display mode")>
  Public NotInheritable Class GH_ModelDisplayMode
    Inherits GH_ModelContent
    Implements IGH_BakeAwareData

#Region "Members"

    ''' <summary>
    ''' Hands out a clone rather than the held Attributes, so edits made by the caller never reach
    ''' this instance.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

#Region "Attributes"

    Public Class Attributes : Inherits GH_ModelContent.Attributes

      Public Overrides Function ToString() As String
        ' ByView carries an empty Id, so any attributes with Guid.Empty report "By View" before
        ' the path is considered; otherwise the path is shown, or "Unknown" when it is blank.
        If Id = ByView.Id Then Return "By View"
        If Not String.IsNullOrWhiteSpace(Path) Then Return Path
        Return "Unknown"
      End Function
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelDisplayMode(Me)
      End Function

      ''' <summary>
      ''' Only the English name is captured and no Id is set, so the result names the mode by path
      ''' alone, unlike the conversion operators below, which copy the id as well.
      ''' </summary>
      Friend Shared Function [From](ByVal displayMode As Rhino.Display.DisplayModeDescription) As GH_ModelDisplayMode.Attributes
        If displayMode Is Nothing Then Return Nothing
        Return New GH_ModelDisplayMode.Attributes With {.Path = displayMode.EnglishName}
      End Function

      ''' <summary>
      ''' Display modes add no fields of their own, so serialization only defers to the base and
      ''' passes its failure through.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        Return True
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Return True
      End Function

    End Class

#End Region

#Region "Accessors And Properties"

    ''' <summary>
    ''' The default used by the parameterless and document constructors and returned by
    ''' DefaultAttributes; Shadows gives this class a default of its own Attributes type instead of
    ''' the base one.
    ''' </summary>
    Protected Shared Shadows _DefaultAttribs As New Attributes
    Protected Shadows Property Attribs() As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#End Region

#Region "Construction And Casting"

    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelDisplayMode"/> with default state. 
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelDisplayMode"/> from specified <see cref="GH_ModelDisplayMode.Attributes"/>.
    ''' </summary>
    Public Sub New(ByVal attributes As GH_ModelDisplayMode.Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelDisplayMode"/> from a specified <see cref="Rhino.Display.DisplayModeDescription"/>.
    ''' </summary>
    Public Sub New(ByVal displayMode As Rhino.Display.DisplayModeDescription)
      MyBase.New(GH_ModelDisplayMode.Attributes.From(displayMode))
    End Sub

    ''' <summary>
    ''' Refers to an existing document object by id; the attributes stay at the defaults until
    ''' SubPullContent loads them.
    ''' </summary>
    Public Sub New(ByVal doc As Rhino.RhinoDoc, ByVal guid As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, guid))
    End Sub

    ''' <summary>
    ''' Built through the Attributes widening operator; its empty Id is the marker that ToString and
    ''' the Guid operator treat as "By View".
    ''' </summary>
    Private Shared _ByView As GH_ModelDisplayMode = New GH_ModelDisplayMode.Attributes With {.Id = Guid.Empty}
    Friend Shared ReadOnly Property ByView As GH_ModelDisplayMode
      Get
        Return _ByView
      End Get
    End Property

    ''' <summary>
    ''' A snapshot of the display modes installed when the type is first initialized, keyed by id,
    ''' so repeated conversions return one shared instance per mode; modes added later are missing
    ''' from it and fall through to the live lookups in the operators. Shared initializers run in
    ''' declaration order, so this must stay above Wireframe and Shaded, which convert through the
    ''' Guid operator and read this dictionary.
    ''' </summary>
    Private Shared ReadOnly InstalledDisplayModes As Dictionary(Of Guid, GH_ModelDisplayMode) =
      Rhino.Display.DisplayModeDescription.GetDisplayModes().ToDictionary(
        Function(x) x.Id,
        Function(v) CType(New GH_ModelDisplayMode.Attributes With {.Id = v.Id, .Path = v.EnglishName}, GH_ModelDisplayMode))

    ''' <summary>
    ''' Converted through the Guid operator, so when the wireframe mode is installed this is the
    ''' same instance as its dictionary entry.
    ''' </summary>
    Friend Shared ReadOnly Property Wireframe As GH_ModelDisplayMode = Rhino.Display.DisplayModeDescription.WireframeId

    Friend Shared ReadOnly Property Shaded As GH_ModelDisplayMode = Rhino.Display.DisplayModeDescription.ShadedId

    ''' <summary>
    ''' Unset and ByView are the same instance, which is also what the Guid operator returns for
    ''' Guid.Empty.
    ''' </summary>
    Public Shared ReadOnly Property Unset As GH_ModelDisplayMode = GH_ModelDisplayMode.ByView

    Public Shared Widening Operator CType(ByVal attributes As GH_ModelDisplayMode.Attributes) As GH_ModelDisplayMode
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelDisplayMode(attributes)
    End Operator

    ''' <summary>
    ''' Installed modes come from the cache, keeping instance identity; any other mode gets fresh
    ''' attributes with both its id and its English name.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal mode As Rhino.Display.DisplayModeDescription) As GH_ModelDisplayMode
      If mode Is Nothing Then Return Nothing

      Dim value As GH_ModelDisplayMode = Nothing
      If InstalledDisplayModes.TryGetValue(mode.Id, value) Then Return value
      Return New GH_ModelDisplayMode.Attributes With {.Id = mode.Id, .Path = mode.EnglishName}
    End Operator
    ''' <summary>
    ''' Example: Guid.Empty gives Unset; WireframeId gives the cached wireframe entry; an unknown id
    ''' is looked up live, and if Rhino returns Nothing the DisplayModeDescription operator passes
    ''' that Nothing through.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal id As Guid) As GH_ModelDisplayMode
      If id = Guid.Empty Then Return Unset

      Dim value As GH_ModelDisplayMode = Nothing
      If InstalledDisplayModes.TryGetValue(id, value) Then Return value
      Return Rhino.Display.DisplayModeDescription.GetDisplayMode(id)
    End Operator
    ''' <summary>
    ''' Cached modes are matched on Name first, and Rhino is asked by name only when none matches; a
    ''' null name yields Nothing without any lookup.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal name As String) As GH_ModelDisplayMode
      If name Is Nothing Then Return Nothing

      Dim value = InstalledDisplayModes.Values.FirstOrDefault(Function(x) x.Name = name)
      If value IsNot Nothing Then Return value

      Return Rhino.Display.DisplayModeDescription.FindByName(name)
    End Operator

    Public Overloads Shared Function PreferredCast(ByVal source As Object) As GH_ModelDisplayMode
      Return PreferredCast(Of GH_ModelDisplayMode.Attributes, GH_ModelDisplayMode)(source)
    End Function

    ''' <summary>
    ''' Invalid data is baked only when the user's settings allow it. Success is judged solely by
    ''' whether a non-empty id came back, so a push that returns True but found or added nothing,
    ''' and so reports the empty Guid, still makes the bake fail.
    ''' </summary>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim rc As String = Nothing
      If PushContent(Me, context, rc) Then obj_guid = Guid.Parse(rc)

      Return obj_guid <> Guid.Empty
    End Function
#End Region

    Public Overrides Function TooltipString() As String
      Dim s = TypeName

      If Not String.IsNullOrWhiteSpace(DisplayName) Then
        s += String.Format(" : {0}", DisplayName)
      End If

      Return s
    End Function
    Public Overrides Function ToString() As String
      Return DisplayName
    End Function

    ''' <summary>
    ''' Resolves the value through the context to an id string and returns the live display mode for
    ''' it; returns Nothing when the reference fails or the string is not a Guid.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As GH_ModelDisplayMode) As Rhino.Display.DisplayModeDescription
      Dim rc As String = Nothing, displayModeId As Guid
      If Not context.Reference(value, rc) OrElse Not Guid.TryParse(rc, displayModeId) Then Return Nothing

      Return Rhino.Display.DisplayModeDescription.GetDisplayMode(displayModeId)
    End Function

#Region "Enabler"

    Friend Overrides ReadOnly Property ContentEnabler() As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend Shared SharedContentEnabler As New ModelContentEnabler()

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelContent.ModelContentEnabler(Of GH_ModelDisplayMode)

      ''' <summary>
      ''' Once loaded, this returns at once. For referenced data it replaces the attributes with the
      ''' live mode's id and English name; non-referenced data has nothing to load and is simply
      ''' marked loaded. A missing mode returns False without setting the flag, so a later pull
      ''' tries again.
      ''' </summary>
      Protected Overrides Function SubPullContent(ByVal content As GH_ModelDisplayMode) As Boolean
        If content.IsReferencedDataLoaded Then Return content.IsReferencedDataLoaded

        If content.IsReferencedData Then
          Dim view = Rhino.Display.DisplayModeDescription.GetDisplayMode(content.Reference.ContentId)
          If view Is Nothing Then Return False

          content.Attribs = New GH_ModelDisplayMode.Attributes With {.Id = view.Id, .Path = view.EnglishName}
        End If

        content.IsReferencedDataLoaded = True
        Return content.IsReferencedDataLoaded
      End Function
      Protected Overrides Function SubPushContent(ByVal modelContent As GH_ModelDisplayMode, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        ' Under Find, a Modify push with a known Id looks the mode up by id; any other push looks
        ' it up by path name.
        Dim doModify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim path = modelContent.Path
        Dim displayMode As Rhino.Display.DisplayModeDescription = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          Dim id As Guid
          If doModify AndAlso modelContent.Id.HasValue Then
            id = modelContent.Id.Value
            ' An Id of Guid.Empty, the By View marker, names no concrete mode to modify, so the
            ' push fails.
            If id = Guid.Empty Then Return False

            displayMode = Rhino.Display.DisplayModeDescription.GetDisplayMode(id)
          ElseIf String.IsNullOrWhiteSpace(path) Then
            Return False
          Else
            displayMode = Rhino.Display.DisplayModeDescription.FindByName(path)
          End If
        Else
          ' Without Find, a new unused name is generated and a counter suffix is always appended.
          ' Example: path "Custom" with "Custom (1)" already present tries i=1, finds it, then i=2
          ' and settles on "Custom (2)"; an empty path starts from "Mode".
          path = If(path.IsDefaultOrEmpty,
                   CType("Mode", ModelContentName),
                   path)

          Dim i = 0
          Dim view As Rhino.Display.DisplayModeDescription = Nothing
          Dim name As String
          Do
            i += 1
            name = String.Format("{0} ({1})", path, i)
            view = Rhino.Display.DisplayModeDescription.FindByName(name)
          Loop While view IsNot Nothing
          path = name
        End If

        ' A new mode is a copy of the Shaded mode under the chosen name, and once created it
        ' counts as something to modify.
        If displayMode Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          Dim newModeId = Rhino.Display.DisplayModeDescription.CopyDisplayMode(Rhino.Display.DisplayModeDescription.ShadedId, path)
          If newModeId = Guid.Empty Then Return False

          doModify = True
          displayMode = Rhino.Display.DisplayModeDescription.GetDisplayMode(newModeId)
        End If

        If displayMode IsNot Nothing Then
        End If

        ' When nothing was found or added, externalId holds the empty Guid's text while the method
        ' still returns True, so callers must check the id.
        externalId = If(displayMode Is Nothing, Guid.Empty, displayMode.Id).ToString
        Return True
      End Function

    End Class

#End Region

#End Region

  End Class

#End Region

#Region "Model Page Viewport"

  ''' <summary>
  ''' Represents model view port in the layout pages (as opposed to model viewports)
  ''' </summary>
  <Grasshopper.Kernel.Types.TypeName("Model Page")>
  <Grasshopper.Kernel.Types.TypeDescription("Page layout viewport")>
  Public NotInheritable Class GH_ModelPageViewport
    Inherits GH_ModelViewport

    ''' <summary>
    ''' Same cloning contract as the display mode type, returning page viewport attributes.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    Public Class Attributes
      Inherits GH_ModelViewport.Attributes

      ''' <summary>
      ''' Only PageNumber is listed, indented two spaces; blank entries are dropped, so an unset
      ''' page number gives an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        If PageNumber.HasValue Then details.Add(String.Format("PageNumber = {0}", PageNumber))

        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

#Region "Accessors And Properties"

      Public Property PageNumber As Integer?

      ''' <summary>
      ''' The page number is folded into the base hash through the structural comparer, which
      ''' accepts Nothing as well as a value.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = Collections.StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor comparer.GetHashCode(PageNumber)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer = Collections.StructuralComparisons.StructuralEqualityComparer
        ' Two attributes are equal only when the base fields and the page number both match;
        ' SubPushContent relies on this to leave unchanged pages alone.
        Return MyBase.Equals(other) AndAlso comparer.Equals(PageNumber, other.PageNumber)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelPageViewport(Me)
      End Function

      ''' <summary>
      ''' Accepts only the main viewport of a page view; detail viewports and model views give
      ''' Nothing. Name, user strings (Empty when there are none), view projection, construction
      ''' plane and page number are captured, but no Id is set.
      ''' </summary>
      Friend Shared Function [From](ByVal rhinoViewport As Rhino.Display.RhinoViewport,
                                    Optional ByVal document As Rhino.RhinoDoc = Nothing) As GH_ModelPageViewport.Attributes
        If rhinoViewport Is Nothing Then Return Nothing
        document = If(rhinoViewport.ParentView?.Document, document)

        Dim parent = TryCast(rhinoViewport.ParentView, Rhino.Display.RhinoPageView)
        If parent Is Nothing OrElse rhinoViewport.ViewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then Return Nothing

        Return New GH_ModelPageViewport.Attributes With {
          .Path = rhinoViewport.Name,
          .UserText = If(rhinoViewport.UserStringCount = 0,
                         ModelUserText.Empty,
                         New ModelUserText(rhinoViewport.GetUserStrings())),
          .View = New GH_ModelView(rhinoViewport),
          .ConstructionPlane = rhinoViewport.ConstructionPlane(),
          .PageNumber = parent.PageNumber
        }
      End Function

      ''' <summary>
      ''' PageNumber is written after the base data under the "PageNumber" key, and ReadData reads
      ''' it back under the same key in the same order, so the two must change together.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        GH_ModelData.Write(writer, "PageNumber", PageNumber)

        Return True
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        GH_ModelData.Read(reader, "PageNumber", PageNumber)

        Return True
      End Function

#End Region

    End Class

    Protected Shared Shadows _DefaultAttribs As New Attributes
    Protected Shadows Property Attribs() As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Fixed rather than read from the attributes, so every instance reports a page-space main
    ''' viewport.
    ''' </summary>
    Public Overrides ReadOnly Property ViewportType() As Rhino.Display.ViewportType
      Get
        Return Rhino.Display.ViewportType.PageViewMainViewport
      End Get
    End Property

    Public Overrides ReadOnly Property Space As Rhino.DocObjects.ActiveSpace
      Get
        Return Rhino.DocObjects.ActiveSpace.PageSpace
      End Get
    End Property

    Public ReadOnly Property PageNumber As Integer?
      Get
        Return Attribs.PageNumber
      End Get
    End Property

#Region "Construction And Casting"

    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelPageViewport"/> with default state.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelPageViewport"/> from specified <see cref="GH_ModelPageViewport.Attributes"/>.
    ''' </summary>
    Public Sub New(ByVal attributes As GH_ModelPageViewport.Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Creates a new instance of a <see cref="GH_ModelPageViewport"/> from a specified <see cref="Rhino.Display.RhinoViewport"/>.
    ''' </summary>
    Public Sub New(ByVal viewport As Rhino.Display.RhinoViewport)
      MyBase.New(attributes:=GH_ModelPageViewport.Attributes.From(viewport))
    End Sub

    ''' <summary>
    ''' Refers to an existing view by id; the attributes stay at the defaults until SubPullContent
    ''' loads them.
    ''' </summary>
    Public Sub New(ByVal doc As Rhino.RhinoDoc, ByVal guid As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, guid))
    End Sub

    Public Overloads Shared Function PreferredCast(ByVal data As Object) As GH_ModelPageViewport
      Return PreferredCast(Of GH_ModelPageViewport.Attributes, GH_ModelPageViewport)(data)
    End Function

    Public Shared Widening Operator CType(ByVal attributes As GH_ModelPageViewport.Attributes) As GH_ModelPageViewport
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelPageViewport(attributes)
    End Operator
    ''' <summary>
    ''' Goes through From and then the Attributes operator, so a viewport that is not a page's main
    ''' viewport converts to Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal viewport As Rhino.Display.RhinoViewport) As GH_ModelPageViewport
      Return GH_ModelPageViewport.Attributes.From(viewport)
    End Operator

#End Region

    ''' <summary>
    ''' Loads referenced data first when needed, then resolves the reference to an id, finds that
    ''' view in the target document and returns it only when its main viewport is a page viewport.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As GH_ModelPageViewport) As Rhino.Display.RhinoView
      If value Is Nothing Then Return Nothing
      If Not value.IsReferencedDataLoaded AndAlso Not SharedContentEnabler.PullContent(value) Then Return Nothing

      Dim rc As String = Nothing, rcId As Guid
      If context.Reference(value, rc) AndAlso Guid.TryParse(rc, rcId) Then
        Dim view = context.Target.Views.Find(rcId)
        If view IsNot Nothing AndAlso view.MainViewport.ViewportType = Rhino.Display.ViewportType.PageViewMainViewport Then Return view
      End If

      Return Nothing
    End Function

#Region "Enabler"

    Friend Overrides ReadOnly Property ContentEnabler() As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend Shared SharedContentEnabler As New ModelContentEnabler()

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelViewport.ModelContentEnabler(Of GH_ModelPageViewport)

      Protected Overrides Function SubPullContent(ByVal modelContent As GH_ModelPageViewport) As Boolean
        If modelContent.IsReferencedDataLoaded Then Return modelContent.IsReferencedDataLoaded

        If modelContent.IsReferencedData Then
          ' Unlike display modes, page views live in a document, so a reference without one cannot
          ' be loaded.
          Dim doc = modelContent.Reference.Document
          If doc Is Nothing Then Return False

          Dim view = doc.Views.Find(modelContent.Reference.ContentId)
          If view Is Nothing Then Return False

          Dim viewport = view.MainViewport
          If viewport.ViewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then Return False

          modelContent.Attribs = GH_ModelPageViewport.Attributes.From(viewport)
          ' From leaves the Id unset, so it is copied from the viewport; the loaded attributes
          ' then carry the id that SubPushContent later passes to Views.Find.
          modelContent.Attribs.Id = viewport.Id
        End If

        modelContent.IsReferencedDataLoaded = True
        Return modelContent.IsReferencedDataLoaded
      End Function
      Protected Overrides Function SubPushContent(ByVal modelContent As GH_ModelPageViewport, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        Dim doModify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim path = modelContent.Path
        Dim page As Rhino.Display.RhinoPageView = Nothing
        ' Under Find, a Modify push with a known Id looks the view up by id and keeps it only if
        ' it is a page view; any other push matches the path against each page's main viewport
        ' name.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          Dim id As Guid
          If doModify AndAlso modelContent.Id.HasValue Then
            id = modelContent.Id.Value
            If id = Guid.Empty Then Return False

            page = TryCast(context.Target.Views.Find(id), Rhino.Display.RhinoPageView)
          ElseIf String.IsNullOrWhiteSpace(path) Then
            Return False
          Else
            page = context.Target.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = path)
          End If
        Else
          path = If(path.IsDefaultOrEmpty,
                   CType("Page", ModelContentName),
                   path)

          Dim i = 0
          ' Uniqueness is checked against existing page names, while the Find branch matches on
          ' main viewport names. Example: with "Page (1)" present, an empty path becomes "Page
          ' (2)".
          Dim uniquePageNames = New HashSet(Of String)(context.Target.Views.GetPageViews().Select(Of String)(Function(x) x.PageName))
          Dim name As String
          Do
            i += 1
            name = String.Format("{0} ({1})", path, i)
          Loop While uniquePageNames.Contains(name)
          path = name
        End If

        If page Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' The view that was active before the add is put back afterwards, and the new page is
          ' tracked under the context's tracking id.
          Dim activeView = context.Target.Views.ActiveView
          page = context.Target.Views.AddPageView(path)
          If page Is Nothing Then Return False

          doModify = True
          context.Target.Views.ActiveView = activeView

          TrackContent(page, context.TrackingId)
        End If

        If page IsNot Nothing Then
          If doModify Then
            ' Attributes rebuilt from the live viewport, with its Id, are compared to the
            ' content's; only when they differ are the name, projection, a valid construction
            ' plane and non-default user text written, and any of these left unset keeps the
            ' viewport's current value.
            Dim viewport = page.MainViewport
            Dim pageAttributes = GH_ModelPageViewport.Attributes.From(viewport)
            pageAttributes.Id = viewport.Id
            If Not modelContent.Attribs.Equals(pageAttributes) Then
              viewport.Name = path
              If modelContent.View IsNot Nothing Then
                Using v = modelContent.View.ToViewportInfo()
                  viewport.SetViewProjection(v, True)
                End Using
              End If
              If modelContent.ConstructionPlane.HasValue Then
                If modelContent.ConstructionPlane.Value.IsValid Then viewport.SetConstructionPlane(modelContent.ConstructionPlane.Value)
              End If
              If Not modelContent.UserText.IsDefault Then viewport.SetUserStrings(modelContent.UserText)
            End If
          End If
        End If

        ' The reported id is the main viewport's Id, or the empty Guid when no page was found or
        ' added; the method still returns True.
        externalId = If(page Is Nothing, Guid.Empty, page.MainViewport.Id).ToString
        Return True
      End Function

    End Class

#End Region

  End Class

#End Region

End Namespace
