' Base for Grasshopper data that stands for a Rhino model component such as a layer, material,
' linetype, view or display mode, keeping its identity and naming in a nested Attributes object.
' Content is either internal, carrying full attributes, or referenced, carrying only a ReferenceID
' into a Rhino document. Referenced content is filled in by LoadReferencedData through the
' ContentEnabler, whose nested ModelContentEnabler looks up attributes by id and accepts them only
' when their type matches. Equality, hashing and serialization all switch on whether ReferenceID
' is set. FullName is the single stored name; ParentName and Name are views of it split at the
' path separator.
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Render

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Base class for linetypes that aim to help write CustomContent.
  ''' A bit like GH_Component in that it requires you to implement some functions.
  ''' </summary>
  ''' <remarks>
  ''' OVERRIDE <see cref="LoadReferencedData"/> and <see cref="UnloadReferencedData"/>
  ''' if you're planning on using custom content.
  ''' </remarks>
  <TypeName("Model Content"), TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelContent : Inherits GH_ModelData : Implements IGH_ReferencedData, IGH_ModelContent, IGH_InternaliseAwareData

    ''' <summary>
    ''' Mirrors the Rhino model component separator; the array form is what String.Split needs.
    ''' </summary>
    Public Shared ReadOnly Property NamePathSeparator As String = ModelComponent.NamePathSeparator
    Public Shared ReadOnly Property NamePathSeparators As String() = New String() {NamePathSeparator}

    Public Overloads Function ToAttributes() As GH_ModelContent.Attributes
      ' Returns a clone, so callers can change the result without touching this content's
      ' attributes.
      Return DirectCast(MyBase.Attribs.Clone, GH_ModelContent.Attributes)
    End Function

    ''' <summary>
    ''' Overrides the base attribs cast.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        ' The constructors only accept GH_ModelContent.Attributes, and this cast relies on that.
        Return DirectCast(MyBase.Attribs, GH_ModelContent.Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Generates the tooltip text.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim result = Me.TypeName
      If Not String.IsNullOrWhiteSpace(Me.FullName) Then result += $" : {Me.FullName}"
      Return result
    End Function

    Public Overrides Function ToString() As String
      Dim result = Me.TypeName
      If Not String.IsNullOrWhiteSpace(Me.FullName) Then result += $" : {Me.FullName}"
      ' Adds the first eight characters of the hyphenated id, which is its first group, in braces
      ' followed by an ellipsis.
      If Me.Id.HasValue Then result += $" : {{{Me.Id.Value.ToString("D").Substring(0, 8)}…}}"
      Return result
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A missing or invalid full name fails validity here even when the base data is valid.
        Return MyBase.IsValid AndAlso
          Me.Attribs.FullName IsNot Nothing AndAlso
          ModelComponent.IsValidComponentName(Me.Attribs.FullName)
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim why_not = MyBase.IsValidWhyNot
        ' Base reasons take precedence; a name problem is reported only when the base has none.
        If Not String.IsNullOrWhiteSpace(why_not) Then Return why_not
        If Me.Attribs.FullName Is Nothing OrElse
          Not ModelComponent.IsValidComponentName(Me.Attribs.FullName) Then Return $"'{Me.FullName}' is not a valid {Me.TypeName.ToLowerInvariant} name."
        Return Nothing
      End Get
    End Property

    Protected ReadOnly Property IsReferencedData As Boolean Implements IGH_ReferencedData.IsReferencedData
      Get
        ' Any non-empty ReferenceID marks this as referenced content whose attributes come from a
        ' Rhino document.
        Return Me.ReferenceID <> Guid.Empty
      End Get
    End Property
    Protected Property IsReferencedDataLoaded As Boolean Implements IGH_ReferencedData.IsReferencedDataLoaded
    Protected Overridable Function LoadReferencedData() As Boolean Implements IGH_ReferencedData.LoadReferencedData
      ' Pulls only from the active Rhino document.
      Return Rhinoceros.ContentEnabler.PullContent(Me, Instances.ActiveRhinoDoc)
    End Function
    Protected Overridable Sub UnloadReferencedData() Implements IGH_ReferencedData.UnloadReferencedData
      ' Only loaded referenced content is reset. Its attributes fall back to the defaults and the
      ' loaded flag clears, so the next load looks them up again.
      If (Me.IsReferencedData And Me.IsReferencedDataLoaded) = True Then
        Me.Attribs = DirectCast(Me.DefaultAttributes, Attributes)
        Me.IsReferencedDataLoaded = False
      End If
    End Sub

    ''' <summary>Initializes a new instance of a content from a RhinoObject. from an Id.</summary>
    Public Shared Function FromId(document As RhinoDoc, guid As Guid) As GH_ModelComponentContent
      ' Resolves the id to attributes of whichever content type matches and lets those attributes
      ' build the goo; returns Nothing when no component has that id.
      Dim attributes = GH_ModelContent.Attributes.FromId(document, guid)
      If attributes Is Nothing Then
        Return Nothing
      End If
      Return DirectCast(attributes.ToGoo, GH_ModelComponentContent)
    End Function

    ''' <summary>
    ''' Gets or sets the ReferencedData ID. That is, the ID to pull geometry into the document,
    ''' if this envelope does belong to a _ReferencedData instance.
    ''' </summary>
    Protected Overridable Property ReferenceID() As Guid Implements IGH_ReferencedData.ReferenceID

    Public ReadOnly Property Id As Guid? Implements IGH_ModelContent.Id
      Get
        Return Me.Attribs.Id
      End Get
    End Property
    Public ReadOnly Property FullName As String Implements IGH_ModelContent.FullName
      Get
        Return Me.Attribs.FullName
      End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property ParentName As String Implements IGH_ModelContent.ParentName
      Get
        Return Me.Attribs.ParentName
      End Get
    End Property
    Public Overridable ReadOnly Property Name As String Implements IGH_ModelContent.Name
      Get
        Return Me.Attribs.Name
      End Get
    End Property
    Public ReadOnly Property Notes As String Implements IGH_ModelContent.Notes
      Get
        Return Me.Attribs.Notes
      End Get
    End Property
    Public ReadOnly Property Tags As String Implements IGH_ModelContent.Tags
      Get
        Return Me.Attribs.Tags
      End Get
    End Property

    'The custom content stuff.
    Protected Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Protected Sub New(attributes As Attributes, guid As Guid)
      MyBase.New(attributes)
      Me.ReferenceID = guid
    End Sub

    Public Overrides Function GetHashCode() As Integer
      ' Referenced content hashes by its reference id, which matches Equals: two referenced items
      ' of the same type and id are equal whatever attributes they have loaded.
      If Me.ReferenceID <> Guid.Empty Then Return Me.ReferenceID.GetHashCode
      Return MyBase.GetHashCode
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Me.Equals(TryCast(other, GH_ModelContent))
    End Function
    Public Overloads Function Equals(other As GH_ModelContent) As Boolean
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False

      If Me.ReferenceID <> Guid.Empty Then
        Return Me.GetType.Equals(other.GetType) AndAlso
              Me.ReferenceID = other.ReferenceID
      End If

      ' Unreferenced content falls back to the base comparison.
      Return MyBase.Equals(DirectCast(other, GH_ModelData))
    End Function

    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Casting to a Guid reports success even when no id is set; in that case target becomes
      ' Nothing.
      If GetType(T).IsAssignableFrom(GetType(GH_Guid)) Then
        If Me.Id.HasValue Then
          Dim t_source = DirectCast(CObj(New GH_Guid(Me.Id.Value)), T)
          target = t_source
        Else
          target = Nothing
        End If
        Return True
      End If

      Return MyBase.CastTo(target)
    End Function
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' Text becomes new content only if it is a valid component name. The attributes are reset to
      ' a clone of the defaults, so any previous id, notes and tags are dropped and only FullName
      ' comes from the text.
      If GetType(Kernel.Types.GH_String).IsAssignableFrom(source.GetType) Then
        Dim text = DirectCast(source, GH_String).Value
        If Not ModelComponent.IsValidComponentName(text) Then Return False

        Me.Attribs = DirectCast(Me.DefaultAttributes.Clone, Attributes)
        Me.Attribs.FullName = text
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function

    Protected Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Referenced content writes only its id. Its attributes are looked up again from the
      ' document when the data is loaded, instead of being stored.
      If Me.ReferenceID = Guid.Empty Then
        Return MyBase.Write(writer)
      End If

      writer.SetGuid("ReferenceID", Me.ReferenceID)
      Return True
    End Function
    Protected Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reset first, so content without a stored ReferenceID reads as internal and takes its full
      ' data from the base reader.
      Me.ReferenceID = Guid.Empty
      If reader.TryGetGuid("ReferenceID", Me.ReferenceID) = False Then
        Return MyBase.Read(reader)
      End If

      Return True
    End Function

    Protected Function InternaliseData() As Boolean Implements IGH_InternaliseAwareData.InternaliseData
      If Me.ReferenceID <> Guid.Empty Then
        ' Captures the currently loaded attributes before the id is cleared and then reassigns
        ' them. They become this content's own data, so Write stores them in full instead of just
        ' an id.
        Dim att = Me.Attribs
        Me.ReferenceID = Guid.Empty
        Me.Attribs = att
      End If
      Return True
    End Function

    ''' <summary>
    ''' Gets the _ModelContent identification key.
    ''' </summary>
    Public ReadOnly Property ContentId As String Implements IGH_ModelContent.ContentId
      Get
        Dim uuid = Me.Attribs.Id
        ' Uses the default Guid string form; returns Nothing when the attributes carry no id.
        Return If(uuid.HasValue, uuid.Value.ToString(), Nothing)
      End Get
    End Property

    #Region "Attributes"
    ''' <summary>
    ''' Holds the stored identity and naming. Subclasses add their own fields and serialize them
    ''' through WriteData and ReadData.
    ''' </summary>
    Public MustInherit Shadows Class Attributes : Inherits GH_ModelData.Attributes

      Protected Sub New()
      End Sub

      Public Property Id As Guid?
      Public Property FullName As String
      Public Property ParentName As String
        Get
          ' ParentName is derived from FullName: it is everything before the last separator, an
          ' empty string when there is none, and Nothing when FullName is Nothing.
          If Me.FullName Is Nothing Then Return Nothing
          Dim index = Me.FullName.LastIndexOf(NamePathSeparator)
          If index < 0 Then
            Return String.Empty
          End If
          Return Me.FullName.Substring(0, index)
        End Get
        Set(value As String)
          ' Rebuilds FullName as the new parent segments followed by the current Name, dropping
          ' empty segments. Setting Nothing or an empty string leaves just the name. For example,
          ' with Name c and a new parent of a and b joined by the separator, FullName becomes a,
          ' b, c joined by the separator.
          Dim path = If(value Is Nothing, New String() {}, value.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries))
          Me.FullName = String.Join(NamePathSeparator, path.Take(Math.Max(0, path.Length)).Append(Me.Name))
        End Set
      End Property
      Public Property Name As String
        Get
          If Me.FullName Is Nothing Then Return Nothing
          ' Returns the last non-empty segment; separators at the ends or doubled separators are
          ' skipped.
          Return Me.FullName.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries).LastOrDefault
        End Get
        Set(value As String)
          Dim path = If(Me.FullName Is Nothing, New String() {}, Me.FullName.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries))
          ' Keeps every segment except the last and appends the new value, so renaming c in a, b,
          ' c gives a, b, value. With no FullName, the new name becomes the whole FullName.
          Me.FullName = String.Join(NamePathSeparator, path.Take(Math.Max(0, path.Length - 1)).Append(value))
        End Set
      End Property
      Public Property Notes As String
      Public Property Tags As String

      Public Overrides Function ToString() As String
        Dim components = New List(Of String)
        Return String.Join(Environment.NewLine, From x In components Where Not String.IsNullOrWhiteSpace(x) Select $"  {x}")
      End Function

      Public Overrides Function GetHashCode() As Integer
        ' StructuralEqualityComparer accepts Nothing values. Name and ParentName are not hashed
        ' separately because both derive from FullName.
        Dim default_comparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return default_comparer.GetHashCode(Id) Xor default_comparer.GetHashCode(FullName) Xor
          default_comparer.GetHashCode(Notes) Xor default_comparer.GetHashCode(Tags)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        If other Is Nothing Then Return False
        Dim default_comparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        ' Attributes of different concrete types never compare equal, even with the same id and
        ' name.
        Return default_comparer.Equals(Me.GetType, other.GetType) AndAlso
          default_comparer.Equals(Me.Id, other.Id) AndAlso default_comparer.Equals(Me.FullName, other.FullName) AndAlso
          default_comparer.Equals(Me.Notes, other.Notes) AndAlso default_comparer.Equals(Me.Tags, other.Tags)
      End Function

      ''' <summary>
      ''' Tries sources in a fixed order: the document manifest, render materials, views, then
      ''' display modes. The first source that yields attributes wins, and its Id is set to the
      ''' requested id.
      ''' </summary>
      Public Shared Shadows Function FromId(document As RhinoDoc, id As Guid) As Attributes
        Dim attributes = Attributes.From(document.Manifest.FindId(id))
        If attributes Is Nothing Then attributes = GH_ModelRenderMaterial.Attributes.From(document.RenderMaterials.Find(id))
        If attributes Is Nothing Then
          Dim view = document.Views.Find(id)
          If view IsNot Nothing Then
            ' Only standard modelling views and page layouts are handled; other viewport types
            ' find no attributes here.
            Select Case view.MainViewport.ViewportType
              Case ViewportType.StandardModelingViewport
                attributes = GH_ModelViewport.Attributes.From(view.MainViewport)
              Case ViewportType.PageViewMainViewport
                attributes = GH_PageLayout.Attributes.From(view.MainViewport)
            End Select
          End If
        End If
        If attributes Is Nothing Then attributes = GH_ModelDisplayMode.Attributes.From(DisplayModeDescription.GetDisplayMode(id))
        If attributes Is Nothing Then Return Nothing
        attributes.Id = id
        Return attributes
      End Function
      Private Shared Function From(component As ModelComponent) As Attributes
        If component Is Nothing Then Return Nothing
        ' Deleted components and components marked as references produce no attributes.
        If component.IsDeleted Then Return Nothing
        If component.IsReference Then Return Nothing

        ' Dispatches on component type to the matching content's attribute factory; types not
        ' listed yield Nothing.
        Select Case component.ComponentType
          Case ModelComponentType.ModelGeometry
            Return GH_ModelObject.Attributes.From(DirectCast(component, RhinoObject))
          Case ModelComponentType.Material
            Return GH_ModelRenderMaterial.Attributes.From(DirectCast(component, Material))
          Case ModelComponentType.LinePattern
            Return GH_ModelLinetype.Attributes.From(DirectCast(component, Linetype), Nothing)
          Case ModelComponentType.Layer
            Return GH_ModelLayer.Attributes.From(DirectCast(component, Layer))
          Case ModelComponentType.HatchPattern
            Return GH_ModelHatchPattern.Attributes.From(DirectCast(component, HatchPattern))
          Case ModelComponentType.DimStyle
            Return GH_ModelDimensionStyle.Attributes.From(DirectCast(component, DimensionStyle))
          Case ModelComponentType.InstanceDefinition
            Return GH_ModelInstanceDefinition.Attributes.From(DirectCast(component, InstanceDefinition))
          Case Else
            Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' Sealed, so each subclass writes base data, Id and FullName in this order before its own
      ''' WriteData fields; Read mirrors the same order.
      ''' </summary>
      Protected Friend NotOverridable Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' A failing base write stops here and reports failure.
        If Not MyBase.Write(writer) Then Return False
        GH_ModelData.Write(writer, "Id", Me.Id)
        GH_ModelData.Write(writer, "FullName", Me.FullName)

        Return Me.WriteData(writer)
      End Function
      ''' <summary>
      ''' Overrides that skip this base call lose Notes and Tags from the stream.
      ''' </summary>
      Protected Overridable Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        GH_ModelData.Write(writer, "Notes", Me.Notes)
        GH_ModelData.Write(writer, "Tags", Me.Tags)
        Return True
      End Function
      Protected Friend NotOverridable Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        GH_ModelData.Read(reader, "Id", Me.Id)
        GH_ModelData.Read(reader, "FullName", Me.FullName)

        Return Me.ReadData(reader)
      End Function
      Protected Overridable Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        GH_ModelData.Read(reader, "Notes", Me.Notes)
        GH_ModelData.Read(reader, "Tags", Me.Tags)
        Return True
      End Function
    End Class
    #End Region

    ''' <summary>
    ''' Utility class that helps you enable content types.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelContent)
      Inherits Rhinoceros.ModelContentEnabler(Of TModelContent)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Content ids that are not Guid strings produce Nothing.
      ''' </summary>
      Protected Overrides Function SubPullContent(doc As RhinoDoc, contentId As String) As TModelContent
        Dim componentId = Guid.Empty
        If Not Guid.TryParse(contentId, componentId) Then Return Nothing

        ' A fresh instance of the requested content type gets the parsed id as its reference and
        ' is then filled by the overload below. The result is Nothing if that fails.
        Dim modelContent = Activator.CreateInstance(Of TModelContent)()
        modelContent.ReferenceID = componentId
        If Not Me.SubPullContent(modelContent, doc) Then Return Nothing

        Return modelContent
      End Function
      Protected Overrides Function SubPullContent(modelContent As TModelContent, doc As RhinoDoc) As Boolean
        If doc Is Nothing Then Return False
        ' Content that is already loaded reports as loaded without another lookup.
        If Not modelContent.IsReferencedDataLoaded Then
          If modelContent.IsReferencedData Then
            Dim attributes = GH_ModelContent.Attributes.FromId(doc, modelContent.ReferenceID)
            If attributes Is Nothing Then Return False
            ' The found attributes must be exactly the type the content already holds, so an id
            ' belonging to a layer, for example, cannot load into linetype content.
            If attributes.GetType IsNot DirectCast(modelContent, GH_ModelContent).Attribs.GetType Then Return False

            DirectCast(modelContent, GH_ModelContent).Attribs = attributes
          End If

          ' Internal content has nothing to fetch and is simply marked loaded.
          modelContent.IsReferencedDataLoaded = True
        End If
        Return modelContent.IsReferencedDataLoaded
      End Function
    End Class

  End Class
End Namespace
