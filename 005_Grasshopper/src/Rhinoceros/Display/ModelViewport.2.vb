' Wraps a Rhino viewport as model content built from four parts: user text, a view, a construction
' plane and a display mode. The parts sit in a nested Attributes object, which subclasses narrow
' through shadowed Attribs properties over the shared _attribs field. The class can bake itself
' into a document as a named view and report the content it references. It pushes itself into a
' document by letting ModelContent.PushReference produce a RhinoView and then applying its
' attributes to that view. Attributes hashes, compares and serializes the parts under the chunks
' "Text", "View", "Grid" and "DisplayMode". The generic enabler collects a document's views and
' tracks each one by its active viewport id and an archived key.
Imports System.ComponentModel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a Rhino viewport with its view, construction plane and display mode.
  ''' </summary>
  <TypeName("Viewport")>
  <TypeDescription("Viewport")>
  Public Class ModelViewport
    Inherits ModelContent
    Implements IGH_BakeAwareData, IGH_UserTextHolder

    Public Overloads Function ToAttributes() As Attributes
      ' Returns the held attributes object itself, not a clone; SetUserText is the copying path.
      Return Attribs
    End Function
    ''' <summary>
    ''' Typed view of the shared _attribs field, which the page and standard subclasses shadow with
    ''' their own nested Attributes types.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(_attribs, Attributes)
      End Get
      Set(value As Attributes)
        _attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return Attributes.None
      End Get
    End Property

    Public Overridable ReadOnly Property ViewportType As ViewportType
      Get
        ' The base reports -1 cast to ViewportType; the page and standard subclasses override this
        ' with their fixed types.
        Return CType(-1, ViewportType)
      End Get
    End Property
    Public Overridable ReadOnly Property Space As ActiveSpace
      Get
        ' The base reports no space; subclasses return page space or model space.
        Return ActiveSpace.None
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property View As ModelView
      Get
        Return Attribs.View
      End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property ConstructionPlane As ModelConstructionPlane
      Get
        Return Attribs.ConstructionPlane
      End Get
    End Property
    Public ReadOnly Property DisplayMode As ModelDisplayMode
      Get
        Return Attribs.DisplayMode
      End Get
    End Property

    Public Overloads ReadOnly Property UserText As ModelUserText
      Get
        Return Attribs.UserText
      End Get
    End Property
    ''' <summary>
    ''' Copy on write. A MemberwiseClone of this viewport receives its own cloned Attributes before
    ''' UserText is set, so the original keeps its text and the caller gets the new holder.
    ''' </summary>
    Private Function SetUserText(userText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      Dim value As ModelViewport = DirectCast(MemberwiseClone(), ModelViewport)
      value.Attribs = CType(Attribs.Clone(), Attributes)
      value.Attribs.UserText = userText

      Return value
    End Function

    Friend Shared ReadOnly Property ModelSpace As ModelViewport
      Get
        ' Converts the model-space attribute type's Unset value to a viewport; Unset below uses
        ' it.
        Return CType(ModelSpaceViewport.Attributes.Unset, ModelViewport)
      End Get
    End Property
    Public Shared Shadows ReadOnly Property Unset As ModelViewport
      Get
        ' Built by CastToT from Attributes.None, with ModelSpace passed as the second argument.
        Return CastToT(Of ModelViewport)(Attributes.None, ModelSpace)
      End Get
    End Property
    Public Shared Shadows Function Cast(data As Object) As ModelViewport
      Return ModelData.Cast(Of ModelViewport)(data)
    End Function
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelViewport
      Return Cast(attributes)
    End Operator
    Public Shared Shadows Widening Operator CType(viewport As RhinoViewport) As ModelViewport
      Return Cast(viewport)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Bakes a named view rather than a geometry object, so obj_guid is always Guid.Empty. The data
    ''' is duplicated before conversion to a RhinoViewport, and success means NamedViews.Add
    ''' returned an index of 0 or more.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Dim viewport = DirectCast(DuplicateData(), ModelViewport).ToRhinoViewport(doc)
      Dim index = doc.NamedViews.Add(viewport)
      Return index >= 0
    End Function

    ''' <summary>
    ''' After the base references, adds those of the construction plane and then the view; display
    ''' mode and user text are not searched.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      MyBase.GetReferences(references)
      Call Document_GetReferences(Attribs.ConstructionPlane, references)
      Document_GetReferences(Attribs.View, references)
    End Sub
    ''' <summary>
    ''' ModelContent.PushReference yields the view, and ToRhinoViewport then writes the attributes
    ''' into it using the context's document. If the base returns anything other than a RhinoView,
    ''' DirectCast throws before any attributes are applied.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelViewport) As RhinoView
      Dim content = DirectCast(ModelContent.PushReference(context, value), RhinoView)
      value.Attribs.ToRhinoViewport(context.Document, content)
      Return content
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        ' Creates a new enabler on every get.
        Return New ModelContentEnabler()
      End Get
    End Property

    Protected Overrides Function RenderItem(graphics As Drawing.Graphics, area As Drawing.RectangleF, alpha As Integer) As Boolean
      Return MyBase.RenderItem(graphics, area, alpha)
    End Function

    ''' <summary>
    ''' Holds the four viewport parts; subclasses extend it with their own fields and chain to these
    ''' members.
    ''' </summary>
    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of ModelViewport.Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Public Sub New() : End Sub

      Public Overrides Function ToDetails() As String
        ' For example, base text "X", view V and display mode D give "X; Vw:V; DM:D"; a null part
        ' formats as empty. The construction plane and user text are left out.
        Return String.Format("{0}; Vw:{1}; DM:{2}", MyBase.ToDetails(), View, DisplayMode)
      End Function

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' XORs each non-null part's hash onto the base hash. UserText is compared in Equals but
        ' not hashed, so equal objects still hash alike.
        Dim result = MyBase.GetHashCode(comparer)
        If Not ConstructionPlane Is Nothing Then result = result Xor ConstructionPlane.GetHashCode()
        If Not View Is Nothing Then result = result Xor View.GetHashCode()
        If Not DisplayMode Is Nothing Then result = result Xor DisplayMode.GetHashCode()
        Return result
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Any object that is not a ModelViewport.Attributes is unequal; a matching object goes to
        ' the typed overload.
        If TryCast(other, Attributes) Is Nothing Then Return False
        Return Equals(DirectCast(other, Attributes))
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of ModelViewport.Attributes).Equals
        ' Object.Equals treats two Nothing parts as equal and one Nothing part as unequal. The
        ' checks stop at the first part that differs, starting with the base fields.
        Return MyBase.Equals(other) AndAlso Object.Equals(UserText, other.UserText) AndAlso Object.Equals(View, other.View) AndAlso Object.Equals(ConstructionPlane, other.ConstructionPlane) AndAlso Object.Equals(DisplayMode, other.DisplayMode)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        ' Same as Equals, except that the base part uses the comparer's equivalence; the four
        ' parts still need exact equality.
        Return MyBase.Equivalents(other, comparer) AndAlso Object.Equals(UserText, other.UserText) AndAlso Object.Equals(View, other.View) AndAlso Object.Equals(ConstructionPlane, other.ConstructionPlane) AndAlso Object.Equals(DisplayMode, other.DisplayMode)
      End Function

      Public Overloads Property UserText As ModelUserText
      ''' <summary>
      ''' Gets or sets associated camera and projection settings.
      ''' </summary>
      Public Property View As ModelView
      ''' <summary>
      ''' Gets or sets the construction plane and work plane grid settings.
      ''' </summary>
      Public Property ConstructionPlane As ModelConstructionPlane
      ''' <summary>
      ''' Gets or sets a value indicating the current display mode setting for the associated viewport.
      ''' </summary>
      Public Property DisplayMode As ModelDisplayMode

      Public Overrides Function ToModelData() As ModelData
        ' Wraps these attributes in a new base viewport, not in a page or standard subclass.
        Return New ModelViewport(Me)
      End Function

      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
        ' A False result from ExtractFrom throws a bare Exception instead of returning Nothing.
        Dim value As New Attributes()
        If ExtractFrom(value, rhinoViewport, document) Then Return value

        Throw New Exception()
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' A failed base write aborts with False. Each part is written as its own chunk ("Grid"
        ' holds the construction plane). A part is skipped when it is null or when an item of that
        ' name already exists in the writer.
        If Not MyBase.WriteData(writer) Then Return False
        If Not UserText Is Nothing AndAlso Not writer.ItemExists("Text") Then
          Dim chunk = writer.CreateChunk("Text")
          Call UserText.Write(chunk)
        End If
        If Not View Is Nothing AndAlso Not writer.ItemExists("View") Then
          Dim chunk = writer.CreateChunk("View")
          Call View.Write(chunk)
        End If
        If Not ConstructionPlane Is Nothing AndAlso Not writer.ItemExists("Grid") Then
          Dim chunk = writer.CreateChunk("Grid")
          Call ConstructionPlane.Write(chunk)
        End If
        If Not DisplayMode Is Nothing AndAlso Not writer.ItemExists("DisplayMode") Then
          Dim chunk = writer.CreateChunk("DisplayMode")
          Call DisplayMode.Write(chunk)
        End If
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Each part is replaced only when its chunk exists. View, grid and display mode are also
        ' replaced only when the chunk reads successfully into a fresh object, while UserText
        ' takes whatever ModelUserText.Read returns. Missing or failed chunks leave current
        ' values, and the method returns True once the base read succeeds.
        If Not MyBase.ReadData(reader) Then Return False
        If reader.ChunkExists("Text") Then
          Dim chunk = reader.FindChunk("Text")
          UserText = ModelUserText.Read(chunk)
        End If
        If reader.ChunkExists("View") Then
          Dim chunk = reader.FindChunk("View")
          Dim value As New ModelView()
          If value.Read(chunk) Then View = value
        End If
        If reader.ChunkExists("Grid") Then
          Dim chunk = reader.FindChunk("Grid")
          Dim value As New ModelConstructionPlane()
          If value.Read(chunk) Then ConstructionPlane = value
        End If
        If reader.ChunkExists("DisplayMode") Then
          Dim chunk = reader.FindChunk("DisplayMode")
          Dim value As New ModelDisplayMode()
          If value.Read(chunk) Then DisplayMode = value
        End If
        Return True
      End Function
    End Class
    ''' <summary>
    ''' Enabler for the base viewport type, registered as View content over RhinoView.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelViewport.ModelContentEnabler(Of ModelViewport, RhinoView)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.View
        End Get
      End Property
    End Class
    ''' <summary>
    ''' Shared tracking logic for all viewport enablers; TContent fixes which RhinoView type each
    ''' subclass handles.
    ''' </summary>
    Friend MustInherit Class ModelContentEnabler(Of T As ModelViewport, TContent As RhinoView)
      Inherits ModelContent.ModelContentEnabler(Of T, TContent)
      Protected Sub New()
      End Sub
      ''' <summary>
      ''' Yields every view in doc.Views as an untyped object, with no filtering by view kind.
      ''' </summary>
      Public Shared Shadows Iterator Function Collect(doc As RhinoDoc) As System.Collections.Generic.IEnumerable(Of Object)
        For Each content In doc.Views
          Yield content
        Next
      End Function
      Protected Overrides Function SubId(content As TContent) As Guid
        ' A view is identified by its active viewport's id, so switching the active viewport
        ' changes the id reported for the same view.
        Return content.ActiveViewportID()
      End Function
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        ' Stores the tracking key on the view through TagArchive.
        Call ModelContent.TagArchive(content, key)
      End Sub
      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        ' Reads the key back from the view; an empty or missing key means the view is not tracked.
        key = ModelContent.TagArchive(content)
        Return Not String.IsNullOrEmpty(key)
      End Function
      Protected Overrides Sub SubAuditTrackInfo(content As TContent, action As Rhinoceros.ModelContentEnabler.TrackingAction)
        ModelContent.AuditTrackId2Archive(content, action)
      End Sub
    End Class
  End Class
End Namespace
