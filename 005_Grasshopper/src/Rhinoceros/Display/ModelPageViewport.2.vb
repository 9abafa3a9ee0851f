' Wraps a Rhino page layout viewport as model content. The outer class reports itself as the main
' viewport of page space and exposes the order, page number and page settings read from its nested
' Attributes. Attributes extends the base viewport attributes with those values and folds page
' number and settings into hashing, equality and equivalence. It writes them as a "PageNumber"
' item and a "PageSettings" chunk after the base data. The nested ModelContentEnabler binds the
' type to RhinoPageView content of the Page kind and pushes it through PushReference, which
' delegates to ModelViewport.PushReference.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a Rhino page layout viewport.
  ''' </summary>
  <TypeName("Layout Viewport")>
  <TypeDescription("Page layout viewport")>
  Public NotInheritable Class ModelPageViewport
    Inherits ModelViewport

    ''' <summary>
    ''' Returns the held attributes object itself, not a clone, so changes made through it affect
    ''' this viewport.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return Attribs
    End Function
    ''' <summary>
    ''' Typed view of the shared _attribs field. DirectCast in the getter throws
    ''' InvalidCastException if the field holds attributes of any other type, so only this nested
    ''' Attributes type, or Nothing, may be stored there.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(_attribs, Attributes)
      End Get
      Set(value As Attributes)
        _attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Fallback attributes reported to the base content when no specific attributes are given.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return Attributes.None
      End Get
    End Property

    ''' <summary>
    ''' Fixed to the page view's main viewport, so every instance reports this type whatever its
    ''' attributes hold.
    ''' </summary>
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
    ''' Represents the order that this view was created in.
    ''' </summary>
    Friend ReadOnly Property Order As Integer?
      Get
        ' Null when no order was set. Order is not written by WriteData and is not part of Equals,
        ' so it does not survive a write and read round trip.
        Return Attribs.Order
      End Get
    End Property

    ''' <summary>
    ''' Unique value representing the number. This is the same as the value
    ''' for the title object associated with this detail.
    ''' </summary>
    Public ReadOnly Property PageNumber As Integer?
      Get
        ' Stays null until it is set or a "PageNumber" item is read.
        Return Attribs.PageNumber
      End Get
    End Property
    ''' <summary>
    ''' Gets the settings for the pages that can be created in the layout space. 
    ''' This determines whether the page displays the actual or a user-specified size.
    ''' </summary>
    Public ReadOnly Property PageSettings As PageSettings
      Get
        Return Attribs.PageSettings
      End Get
    End Property

    Public Sub New()
      ' Passes Nothing as the attributes and leaves the base constructor to choose defaults.
      MyBase.New(Nothing)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(viewport As RhinoViewport)
      ' Builds the content from a live Rhino viewport, leaving extraction of the attributes to the
      ' base constructor.
      MyBase.New(viewport)
    End Sub
    Public Sub New(id As Guid)
      ' Identifies the content by id only, with no attributes.
      MyBase.New(Nothing, id)
    End Sub

    Public Shared Shadows Function Cast(data As Object) As ModelPageViewport
      ' All conversions into this type, including both CType operators and PushReference, run
      ' through the generic ModelData.Cast.
      Return ModelData.Cast(Of ModelPageViewport)(data)
    End Function
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelPageViewport
      Return Cast(attributes)
    End Operator
    Public Shared Shadows Widening Operator CType(viewport As RhinoViewport) As ModelPageViewport
      Return Cast(viewport)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Casts the value and hands it to ModelViewport.PushReference. That method obtains the
    ''' RhinoView and writes the attributes into it, so the result is the base RhinoView type, not a
    ''' RhinoPageView.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelPageViewport) As RhinoView
      Return ModelViewport.PushReference(context, Cast(value))
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        ' Creates a new enabler on every get, so two reads never return the same instance.
        Return New ModelContentEnabler()
      End Get
    End Property

    Protected Overrides Function RenderItem(graphics As Drawing.Graphics, area As Drawing.RectangleF, alpha As Integer) As Boolean
      Return MyBase.RenderItem(graphics, area, alpha)
    End Function

    Public NotInheritable Class Attributes
      Inherits ModelViewport.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Public Sub New() : End Sub

      Public Overrides Function ToDetails() As String
        ' Appends the page number to the base details. For example, base text "X" and page 3 give
        ' "X; Pg:3", while a null page number formats as empty and gives "X; Pg:".
        Return String.Format("{0}; Pg:{1}", MyBase.ToDetails(), PageNumber)
      End Function

      Friend Property Order As Integer?
      ''' <summary>
      ''' Unique value representing the number. This is the same as the value
      ''' for the title object associated with this detail.
      ''' </summary>
      Public Property PageNumber As Integer?
      ''' <summary>
      ''' Gets or sets the settings for the pages that can be created in the layout space. 
      ''' This determines whether the page displays the actual or a user-specified size.
      ''' </summary>
      Public Property PageSettings As PageSettings

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' XORs the page number and the settings hash onto the base hash. Null values add nothing,
        ' so page 0 and no page hash alike, and Equals still tells them apart.
        Dim result = MyBase.GetHashCode(comparer)
        If PageNumber.HasValue Then result = result Xor PageNumber.Value
        If Not PageSettings Is Nothing Then result = result Xor PageSettings.GetHashCode()
        Return result
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Any object that is not this Attributes type is unequal; a matching object goes to the
        ' typed overload.
        If TryCast(other, Attributes) Is Nothing Then Return False
        Return Equals(DirectCast(other, Attributes))
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Compares base fields first, then the page number (two nulls count as equal), then the
        ' settings through Object.Equals, which also treats two Nothing values as equal.
        Return MyBase.Equals(other) AndAlso Nullable.Equals(PageNumber, other.PageNumber) AndAlso Object.Equals(PageSettings, other.PageSettings)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        ' Runs the same checks as Equals, except that the base part uses the comparer's
        ' equivalence; page number and settings still need exact equality.
        Return MyBase.Equivalents(other, comparer) AndAlso Nullable.Equals(PageNumber, other.PageNumber) AndAlso Object.Equals(PageSettings, other.PageSettings)
      End Function

      Public Overrides Function ToModelData() As ModelData
        Return New ModelPageViewport(Me)
      End Function

      ''' <summary>
      ''' ExtractFrom fills a fresh object from the viewport and the optional document. A False
      ''' result becomes a bare Exception, so callers get a throw, never Nothing.
      ''' </summary>
      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
        Dim value As New Attributes()
        If ExtractFrom(value, rhinoViewport, document) Then Return value

        Throw New Exception()
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' A failed base write aborts with False. Each value is skipped when it is null or when the
        ' writer already has an entry of that name, so an entry written earlier is not replaced.
        If Not MyBase.WriteData(writer) Then Return False
        If PageNumber.HasValue AndAlso Not writer.ItemExists("PageNumber") Then Call writer.SetInt32("PageNumber", PageNumber.Value)
        If Not PageSettings Is Nothing AndAlso Not writer.ItemExists("PageSettings") Then
          Dim chunk = writer.CreateChunk("PageSettings")
          Call PageSettings.Write(chunk)
        End If
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Missing entries leave the current values unchanged. PageSettings is replaced only when
        ' its chunk reads successfully, and a failed chunk read still returns True.
        If Not MyBase.ReadData(reader) Then Return False
        If reader.ItemExists("PageNumber") Then PageNumber = reader.GetInt32("PageNumber")
        If reader.ChunkExists("PageSettings") Then
          Dim chunk = reader.FindChunk("PageSettings")
          Dim value As New PageSettings()
          If value.Read(chunk) Then PageSettings = value
        End If
        Return True
      End Function
    End Class
    ''' <summary>
    ''' Registers page viewports as Page content backed by RhinoPageView.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelViewport.ModelContentEnabler(Of ModelPageViewport, RhinoPageView)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Page
        End Get
      End Property
      Protected Overrides Function SubPushContent(modelContent As ModelPageViewport, context As PushContentContext, ByRef externalId As String) As Boolean
        ' The RhinoView returned by PushReference is discarded. No external id is produced, and
        ' the push always reports success.
        Call ModelPageViewport.PushReference(context, modelContent)
        externalId = Nothing
        Return True
      End Function
    End Class
  End Class
End Namespace
