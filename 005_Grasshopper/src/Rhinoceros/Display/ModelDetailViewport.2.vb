' Wraps a Rhino page detail viewport as Grasshopper model content, reusing the model space
' viewport base and only narrowing its types. A RhinoViewport widens into an instance whose nested
' Attributes hold the viewport name and a content id built from the viewport Id. The nested
' enabler reports the Detail content type and maps viewports to ids. Attribs reads the base
' attributes as the nested type, which works because DefaultAttributes and every conversion here
' supply that type.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>Detail viewport</summary>
  <TypeName("Detail Viewport")>
  <TypeDescription("Page detail viewport")>
  Public NotInheritable Class ModelDetailViewport
    Inherits ModelSpaceViewport

#Region "NESTED"

    ''' <summary>Constant model reference data</summary>
    Public NotInheritable Class Attributes
      Inherits ModelSpaceViewport.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      ''' <summary>
      ''' Creates a new instance of <see cref="Attributes"/>
      ''' </summary>
      Public Sub New()
        ' Leaves the content id to the base viewport attributes; this type adds no fields of its
        ' own.
        MyBase.New()
      End Sub

      ''' <inheritdoc/>
      Public Overrides Function ToDetails() As String
        Return MyBase.ToDetails()
      End Function

      ''' <summary>
      ''' With no extra fields, hashing and equality match the base viewport attributes exactly.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return MyBase.Equals(other, comparer)
      End Function

      ''' <summary>
      ''' The typed IEquatable implementation is private and forwards to the base comparison, so
      ''' only base data decides equality.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return MyBase.Equals(other)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return MyBase.Equivalents(other, comparer)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToModelData() As ModelData
        ' Wraps the result of Duplicate(Of Attributes) rather than Me, so the new value does not
        ' hold this attributes object.
        Return New ModelDetailViewport With {.Attribs = Me.Duplicate(Of Attributes)}
      End Function

      ''' <summary>
      ''' Keys the reference on the viewport Id, without a content type, and copies the viewport
      ''' name for display.
      ''' </summary>
      Friend Shared Shadows Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
        Return New Attributes With {.name = rhinoViewport.Name,
                                    .reference = New ModelContentId(rhinoViewport.Id)}
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Return MyBase.WriteData(writer)
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function

    End Class

    ''' <summary>Constant enabler for <see cref="ModelDetailViewport"/> class</summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelDetailViewport, RhinoViewport)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Detail
        End Get
      End Property

      Protected Overrides Function SubId(content As RhinoViewport) As Guid
        ' A Nothing viewport maps to Guid.Empty instead of throwing.
        Return If(content?.Id, Guid.Empty)
      End Function

      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelDetailViewport
        Return If(reference?.Id, Nothing)?.CastTo(Of ModelDetailViewport)
      End Function

      Protected Overrides Function SubPullReference(modelContent As ModelDetailViewport, document As RhinoDoc) As Boolean
        ' Always reports success without consulting the document.
        Return True 'Pulled by Id in Attributes
      End Function

    End Class

#End Region

    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast throws InvalidCastException if the base holds attributes of another type;
        ' DefaultAttributes below keeps new instances on this nested type.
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
    Public Overrides ReadOnly Property ViewportType As ViewportType
      Get
        ' Tells shared viewport code that this value is a page detail.
        Return Rhino.Display.ViewportType.Detail
      End Get
    End Property

    ''' <summary>
    ''' Returns a duplicate when CastFrom succeeds; otherwise the function ends without a Return and
    ''' yields Nothing, so callers must check for Nothing rather than catch an exception.
    ''' </summary>
    Public Overloads Shared Function Cast(data As Object) As ModelDetailViewport
      With New ModelDetailViewport
        If .CastFrom(data) Then Return .Duplicate
      End With
    End Function

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelDetailViewport
      ' Stores attributes.Duplicate, not the argument itself; a Nothing argument throws
      ' NullReferenceException.
      Return New ModelDetailViewport With {.Attribs = attributes.Duplicate}
    End Operator

    Public Overloads Shared Widening Operator CType(viewport As RhinoViewport) As ModelDetailViewport
      ' Nothing yields an empty viewport value; otherwise the parent view's document is passed
      ' along, and it is Nothing when the viewport has no parent view.
      Return If(viewport Is Nothing,
        New ModelDetailViewport,
        New ModelDetailViewport With {.Attribs = Attributes.From(viewport, viewport.ParentView?.Document)})
    End Operator

    ''' <summary>Attempts to cast the provided object to T</summary>
    ''' <param name="target">The instance of the class to cast to</param>
    ''' <returns>True on success; False on failure</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' Returns the nested enabler, so the Detail content type and the id rules above apply to
        ' this value.
        Return GetEnabler(Of ModelContentEnabler)()
      End Get
    End Property

  End Class

End Namespace
