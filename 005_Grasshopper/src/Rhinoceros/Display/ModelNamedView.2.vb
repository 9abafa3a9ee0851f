' Represents a Rhino named view as Grasshopper model content that is looked up by name rather than
' by id. A ViewInfo widens into an instance whose Attributes hold the view name, a name-based
' content id and the view's viewport as View. The nested enabler resolves a reference back to a
' ViewInfo through the document's named view table. Baking creates nothing: it finds the existing
' named view with the same name and reports its viewport id.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>Named view</summary>
  <TypeName("Named View")>
  <TypeDescription("Named View")>
  Public NotInheritable Class ModelNamedView
    Inherits ModelContent
    Implements IGH_BakeAwareData

#Region "NESTED"

    ''' <summary>Constant model reference data</summary>
    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      ''' <summary>
      ''' Creates a new instance of <see cref="Attributes"/>
      ''' </summary>
      Public Sub New()
        ' Starts with a NamedView content id that has no name yet; From fills in the name.
        MyBase.New(New ModelContentId(ContentType.NamedView))
        ' View stays Nothing until From assigns a viewport, and ToDetails then returns Nothing.
        View = Nothing
      End Sub

      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Equality and hashing ignore View and use only the base attributes.
        Return MyBase.GetHashCode(comparer)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return MyBase.Equals(other, comparer)
      End Function

      ''' <inheritdoc/>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return MyBase.Equals(other)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return MyBase.Equivalents(other, comparer)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToModelData() As ModelData
        ' Wraps Duplicate(Of Attributes) rather than this instance in a new named view value.
        Return New ModelNamedView With {.Attribs = Me.Duplicate(Of Attributes)}
      End Function

      Public Property View As ModelView
      Public Overrides Function ToDetails() As String
        Return View?.ToDetails()
      End Function

      ''' <summary>
      ''' Every field tolerates a Nothing view info through the null-conditional operators, giving a
      ''' Nothing name and View; the reference is keyed by name, so a later lookup finds the view
      ''' only while it keeps that name.
      ''' </summary>
      Friend Shared Shadows Function From(viewInfo As ViewInfo, Optional document As RhinoDoc = Nothing) As Attributes
        Return New Attributes With {.name = viewInfo?.Name,
                                    .reference = New ModelContentId(ContentType.NamedView, viewInfo?.Name),
                                    .View = viewInfo?.Viewport}
      End Function

      ''' <summary>
      ''' Persists only what the base attributes write.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Return MyBase.WriteData(writer)
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function

    End Class

    ''' <summary>Constant enabler for <see cref="ModelNamedView"/> class</summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelNamedView, ViewInfo)

      ''' <inheritdoc/>
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.NamedView
        End Get
      End Property

      ''' <inheritdoc/>
      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelNamedView
        Dim nview As ViewInfo = Nothing
        ' A missing name or no active document leaves nview as Nothing; FindByName returns a
        ' negative index when no view has that name.
        If reference?.Name IsNot Nothing AndAlso RhDoc IsNot Nothing Then
          Dim index = RhDoc.NamedViews.FindByName(reference.Name)
          If index >= 0 Then nview = RhDoc.NamedViews(index)
        End If
        ' A found ViewInfo widens through the operator below; a missing view yields Nothing.
        If nview Is Nothing Then Return Nothing
        Return nview
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function SubPushContent(modelContent As ModelNamedView, context As PushContentContext, ByRef externalId As String) As Boolean
        externalId = modelContent.ContentEnabler.PushContent(context)
        Return True
      End Function

      ''' <summary>Collects the named views of the given document.</summary>
      ''' <param name="doc">Document</param>
      Public Shared Function Collect(doc As Rhino.RhinoDoc) As IEnumerable(Of Object)
        ' Returns the named view table itself; a Nothing doc throws NullReferenceException.
        Return doc.NamedViews
      End Function

      Protected Overrides Function SubId(content As ViewInfo) As Guid
        ' Uses the viewport Id, not a named view id; Nothing content gives Guid.Empty.
        Return If(content?.Viewport.Id, Guid.Empty)
      End Function

    End Class

#End Region

    ''' <summary>The singleton instance</summary>
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return GetEnabler(Of ModelContentEnabler)()
      End Get
    End Property

    ''' <summary>Returns the data needed to the save the current instance of the model reference</summary>
    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function

    ''' <summary>Model reference data that is saved to the file</summary>
    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast throws InvalidCastException if the base holds another attributes type;
        ' DefaultAttributes keeps new instances on this nested type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return New Attributes
      End Get
    End Property

    ''' <summary>The value of the named view</summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property View As ModelView
      Get
        ' Reads View from the attributes, so it is Nothing for a default instance or one built
        ' from a Nothing view info.
        Return Attribs.View
      End Get
    End Property

#Region "CONVERSION"

    ''' <summary>Casts a view info into a <see cref="ModelNamedView"/> value</summary>
    ''' <param name="viewportInfo">A view info</param>
    Public Overloads Shared Widening Operator CType(viewportInfo As ViewInfo) As ModelNamedView

      ' Nothing gives an empty value instead of failing.
      Return If(viewportInfo Is Nothing,
        New ModelNamedView,
        New ModelNamedView With {.Attribs = Attributes.From(viewportInfo)})
    End Operator

#End Region

    ''' <summary>
    ''' Unlike the detail viewport Cast, a failed CastFrom throws InvalidCastException here instead
    ''' of returning Nothing.
    ''' </summary>
    Public Overloads Shared Function Cast(data As Object) As ModelNamedView
      With New ModelNamedView
        If .CastFrom(data) Then Return .Duplicate
      End With

      Throw New InvalidCastException($"Cannot cast object of type {If(data Is Nothing, "Nothing", data.GetType().Name)} to {GetType(ModelNamedView).Name}")
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Takes the first named view whose Name equals Attribs.Name, so duplicate names resolve to
      ' whichever comes first in the table.
      Dim originalNamedView As ViewInfo = (From nview In doc.NamedViews Where nview?.Name = Attribs.Name).FirstOrDefault()
      ' Nothing is copied; obj_guid receives the existing view's viewport id. It becomes
      ' Guid.Empty when no view matches, and False is then returned.
      obj_guid = If(originalNamedView?.Viewport.Id, Guid.Empty)
      Return originalNamedView IsNot Nothing
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Only a set reference is reported; the set keeps one entry when several values share the
      ' same reference.
      If Attribs.reference IsNot Nothing Then references.Add(Attribs.reference)
    End Sub

    Friend Shared Function PushReference(context As PushContentContext, value As ModelNamedView) As ViewInfo
      ' Resolves through the enabler's PullContent and DirectCasts the result, which throws
      ' InvalidCastException if it is not a ViewInfo.
      Return DirectCast(value.ContentEnabler.PullContent(context), ViewInfo)
    End Function

  End Class

End Namespace
