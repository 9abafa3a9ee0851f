' Wraps a standard Rhino modeling viewport as model content. The class reports the standard
' modeling type and model space. Its nested Attributes adds no fields, so hashing, equality,
' equivalence and serialization all defer to the base viewport attributes. Conversions run through
' ModelData.Cast, and the nested enabler registers the type as View content backed by RhinoView.
' The enabler pushes the viewport through ModelViewport.PushReference and produces no external id.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents a standard Rhino viewport.
  ''' </summary>
  <TypeName("Standard Viewport")>
  <TypeDescription("Standard modeling viewport")>
  Public NotInheritable Class ModelStandardViewport
    Inherits ModelSpaceViewport

    ''' <summary>
    ''' Returns the held attributes object itself, not a copy.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return Attribs
    End Function
    ''' <summary>
    ''' Shadows the inherited typed view. DirectCast requires _attribs to be this nested Attributes
    ''' type or Nothing.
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
    ''' Fallback attributes reported to the base content when none are given.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return Attributes.None
      End Get
    End Property

    ''' <summary>
    ''' Fixed, so every instance reports the standard modeling type whatever its attributes hold.
    ''' </summary>
    Public Overrides ReadOnly Property ViewportType As ViewportType
      Get
        Return ViewportType.StandardModelingViewport
      End Get
    End Property
    Public Overrides ReadOnly Property Space As ActiveSpace
      Get
        ' Repeats the model-space value also given by ModelSpaceViewport.
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    Public Shared Shadows Function Cast(data As Object) As ModelStandardViewport
      ' Every conversion into this type, including both CType operators and PushReference, goes
      ' through ModelData.Cast.
      Return ModelData.Cast(Of ModelStandardViewport)(data)
    End Function
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelStandardViewport
      Return Cast(attributes)
    End Operator
    Public Shared Shadows Widening Operator CType(viewport As RhinoViewport) As ModelStandardViewport
      Return Cast(viewport)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Casts the value and lets ModelViewport.PushReference obtain the view and apply the
    ''' attributes to it; the view comes back typed as RhinoView.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelStandardViewport) As RhinoView
      Return ModelViewport.PushReference(context, Cast(value))
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        ' Creates a new enabler on every get.
        Return New ModelContentEnabler()
      End Get
    End Property

    Public NotInheritable Class Attributes
      Inherits ModelSpaceViewport.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Public Sub New() : End Sub

      Public Overrides Function ToDetails() As String
        ' There are no standard-specific fields, so the details are exactly the base text.
        Return MyBase.ToDetails()
      End Function

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' The hash is the base hash, since nothing extra takes part in equality.
        Dim result = MyBase.GetHashCode(comparer)
        Return result
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Any object that is not this Attributes type is unequal; a matching object goes to the
        ' typed overload, which checks only the base fields.
        If TryCast(other, Attributes) Is Nothing Then Return False
        Return Equals(DirectCast(other, Attributes))
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return MyBase.Equals(other)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        ' Equivalence rests wholly on the base check with the given comparer.
        Return MyBase.Equivalents(other, comparer)
      End Function

      Public Overrides Function ToModelData() As ModelData
        ' Wraps these attributes in a new standard viewport.
        Return New ModelStandardViewport(Me)
      End Function

      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
        ' ExtractFrom fills the new object from the viewport and the optional document. A False
        ' result throws a bare Exception rather than returning Nothing.
        Dim value As New Attributes()
        If ExtractFrom(value, rhinoViewport, document) Then Return value

        Throw New Exception()
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Writes base data only, and returns False if the base write fails.
        If Not MyBase.WriteData(writer) Then Return False
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Reads base data only; the result mirrors the base read.
        If Not MyBase.ReadData(reader) Then Return False
        Return True
      End Function
    End Class
    ''' <summary>
    ''' Registers standard viewports as View content backed by RhinoView.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelViewport.ModelContentEnabler(Of ModelStandardViewport, RhinoView)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.View
        End Get
      End Property
      Protected Overrides Function SubPushContent(modelContent As ModelStandardViewport, context As PushContentContext, ByRef externalId As String) As Boolean
        ' The returned RhinoView is discarded. No external id is produced, and the push always
        ' reports success.
        Call ModelStandardViewport.PushReference(context, modelContent)
        externalId = Nothing
        Return True
      End Function
    End Class
  End Class

End Namespace
