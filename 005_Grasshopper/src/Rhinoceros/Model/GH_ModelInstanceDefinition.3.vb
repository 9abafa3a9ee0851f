' Wraps a Rhino block definition as Grasshopper goo whose content is an array of GH_ModelObject
' values plus URL, file and update metadata, all held in the nested Attributes class. Every
' geometric query, preview call and geometry load runs over that array, so an empty definition has
' an empty bounding box, counts as valid, referenced and loaded, and draws nothing. Transform,
' Morph and DuplicateGeometry clone the attributes and build a fresh object array, leaving the
' source untouched. Baking, PushReference and Attributes.From give False or Nothing, and the
' enabler returned by ContentEnabler also reports a failed push.
Imports System.Collections.Generic

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Block Definition"), TypeDescription("Rhino model block definition")>
  Partial Public Class GH_ModelInstanceDefinition
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGoo

#Region "Content"
    Public Overrides Function ToDetails() As String
      Return ToAttributes.ToDetails
    End Function
#End Region

#Region "Members"
#End Region

    ''' <summary>
    ''' Gets the objects of the block definition.
    ''' </summary>
    Public ReadOnly Property Objects As IReadOnlyList(Of GH_ModelObject)
      Get
        ' A fresh Attributes starts with an empty Objects array. Every member below that iterates
        ' it relies on the array being assigned.
        Return Attribs.Objects
      End Get
    End Property
    ''' <summary>
    ''' Gets the text string that defines a universal resource locator (URL).
    ''' </summary>
    Public ReadOnly Property Url As String
      Get
        ' Url, UrlDescription, FilePath and UpdateType pass straight through to the current
        ' attributes; each is Nothing until assigned.
        Return Attribs.Url
      End Get
    End Property
    ''' <summary>
    ''' Gets the url description.
    ''' </summary>
    Public ReadOnly Property UrlDescription As String
      Get
        Return Attribs.UrlDescription
      End Get
    End Property
    ''' <summary>
    ''' Gets the full path to the file where the instance definition was defined.
    ''' </summary>
    Public ReadOnly Property [FilePath] As String
      Get
        Return Attribs.FilePath
      End Get
    End Property
    ''' <summary>
    ''' Gets the update type.
    ''' </summary>
    Public ReadOnly Property UpdateType As InstanceDefinitionUpdateType?
      Get
        ' UpdateType is nullable, so Nothing marks an unset update mode, apart from every defined
        ' InstanceDefinitionUpdateType value.
        Return Attribs.UpdateType
      End Get
    End Property
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' All over an empty array yields True, so a definition with no objects counts as valid.
        Return Attribs.Objects.All(Function(modelObject) modelObject.IsValid)
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' Joins the reasons of just the invalid objects with single spaces, giving an empty string
        ' when every object is valid. Example: A valid, and B and C invalid with reasons "x" and
        ' "y", give "x y".
        Return String.Join(" ", From modelObject In Attribs.Objects Where Not modelObject.IsValid Select whyNot = DirectCast(modelObject, IGH_Goo).IsValidWhyNot)
      End Get
    End Property

#Region "Instance Data"
    Public Shadows Function ToAttributes() As Attributes
      ' DirectCast throws InvalidCastException if the base hands back anything other than this
      ' nested Attributes type.
      Dim attribs_ As Attributes = DirectCast(MyBase.ToAttributes(), Attributes)
      ' The array is assigned by reference, so the returned attributes share the same Objects
      ' array with this instance.
      attribs_.Objects = Me.Objects
      attribs_.Url = Me.Url
      attribs_.UrlDescription = Me.UrlDescription
      attribs_.FilePath = Me.FilePath
      attribs_.UpdateType = Me.UpdateType
      Return attribs_
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        ' Typed view over the base storage; reading throws InvalidCastException if the base holds
        ' attributes of another type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(attribs_ As Attributes)
        MyBase.Attribs = attribs_
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        ' Each call returns a separate instance, so default attributes are never shared between
        ' goo objects.
        Return New Attributes
      End Get
    End Property
#End Region

#Region "Conversion"
#Region "Cast From"
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelInstanceDefinition
      ' Widening lets an Attributes, a name or an InstanceDefinition be passed wherever this goo
      ' is expected; all three hand the work to GH_ModelObject.Create.
      Return GH_ModelObject.Create(Of GH_ModelInstanceDefinition)(attributes)
    End Operator
    Public Shared Widening Operator CType(name As String) As GH_ModelInstanceDefinition
      Return GH_ModelObject.Create(Of GH_ModelInstanceDefinition)(name)
    End Operator
    Public Shared Widening Operator CType(instanceDefinition As InstanceDefinition) As GH_ModelInstanceDefinition
      Return GH_ModelObject.Create(Of GH_ModelInstanceDefinition)(instanceDefinition)
    End Operator
#End Region
#End Region

#Region "Operations"
#Region "Data"
#Region "IGH_GeometricGoo"
    Public ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        ' The untransformed box is the box under the identity transform.
        Dim xform As Transform = Rhino.Geometry.Transform.Identity
        Return GetBoundingBox(xform)
      End Get
    End Property
    Public Overloads Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      ' Starting from BoundingBox.Empty keeps the union neutral, so with no objects the result
      ' stays empty. Example: boxes (0,0,0)-(1,1,1) and (2,0,0)-(3,1,1) merge into
      ' (0,0,0)-(3,1,1).
      Dim box As BoundingBox = BoundingBox.Empty
      For Each modelObject In Attribs.Objects
        ' An object whose Geometry is Nothing throws here.
        box.Union(DirectCast(modelObject.Geometry, IGH_GeometricGoo).GetBoundingBox(xform))
      Next
      Return box
    End Function
    Protected Overrides Property ReferenceID As Guid
      Get
        ' A block definition carries no reference id: the getter always gives Guid.Empty and the
        ' setter discards its value.
        Return Guid.Empty
      End Get
      Set(id As Guid)
      End Set
    End Property
    Public ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        ' Not Any over a negation means every object must be referenced; an empty array gives
        ' True.
        Return Not Attribs.Objects.Any(Function(modelObject) Not DirectCast(modelObject, IGH_GeometricGoo).IsReferencedGeometry)
      End Get
    End Property
    Public ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' True only when every object reports loaded, and also True for an empty array.
        Return Attribs.Objects.All(Function(modelObject) DirectCast(modelObject, IGH_GeometricGoo).IsGeometryLoaded)
      End Get
    End Property
    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      ' Clone is MemberwiseClone, so the objects are duplicated into a new array for the copy.
      Dim attribs_ As Attributes = DirectCast(Attribs.Clone, Attributes)
      ' ConvertAll writes into a new array, so the clone stops sharing its Objects array with the
      ' source.
      attribs_.Objects = Array.ConvertAll(Of GH_ModelObject, GH_ModelObject)(attribs_.Objects, Function(modelObject) DirectCast(DirectCast(modelObject, IGH_GeometricGoo).DuplicateGeometry(), GH_ModelObject))
      Return New GH_ModelInstanceDefinition(attribs_)
    End Function
    Public Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' The clone is shallow, so each model object is duplicated before it is transformed and
      ' the results go into a new array.
      Dim attribs_ As Attributes = Attribs.Clone
      attribs_.Objects = Array.ConvertAll(Of GH_ModelObject, GH_ModelObject)(attribs_.Objects, Function(modelObject) DirectCast(DirectCast(modelObject, IGH_GeometricGoo).DuplicateGeometry().Transform(xform), GH_ModelObject))
      Return New GH_ModelInstanceDefinition(attribs_)
    End Function
    Public Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      ' The clone is shallow here too, so each object is duplicated before it is morphed.
      Dim attribs_ As Attributes = DirectCast(Attribs.Clone, GH_ModelInstanceDefinition.Attributes)
      attribs_.Objects = Array.ConvertAll(Of GH_ModelObject, GH_ModelObject)(attribs_.Objects, Function(modelObject) DirectCast(DirectCast(modelObject, IGH_GeometricGoo).DuplicateGeometry().Morph(xmorph), GH_ModelObject))
      Return New GH_ModelInstanceDefinition(attribs_)
    End Function
    Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' The loop does not stop at the first failure: every object gets a load attempt, and the
      ' flag ends False if any failed. Example: with three objects where only the second fails,
      ' all three are tried and the result is False.
      Dim isGeometryLoaded_ As Boolean = True
      For Each modelObject In Attribs.Objects
        If Not DirectCast(modelObject.Geometry, IGH_GeometricGoo).LoadGeometry() Then
          isGeometryLoaded_ = False
        End If
      Next
      Return isGeometryLoaded_
    End Function
    Public Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Same as the overload above, except that each geometry loads against the given document.
      Dim isGeometryLoaded_ As Boolean = True
      For Each modelObject In Attribs.Objects
        If Not DirectCast(modelObject.Geometry, IGH_GeometricGoo).LoadGeometry(doc) Then
          isGeometryLoaded_ = False
        End If
      Next
      Return isGeometryLoaded_
    End Function
    Protected Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      For Each modelObject In Attribs.Objects
        DirectCast(modelObject.Geometry, IGH_GeometricGoo).ClearCaches()
      Next
    End Sub
#End Region
#End Region

#Region "Preview"
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Preview clipping uses the identity bounding box of all objects, so it is empty when the
        ' definition has no objects.
        Return Boundingbox
      End Get
    End Property
    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      For Each modelObject In Attribs.Objects
        ' Drawing is handed to each object in turn with the same args; an empty definition draws
        ' nothing.
        modelObject.Geometry.DrawViewportWires(args)
      Next
    End Sub
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      For Each modelObject In Attribs.Objects
        modelObject.Geometry.DrawViewportMeshes(args)
      Next
    End Sub
#End Region

#Region "Bake"
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Baking a definition always fails here: obj_guid is cleared and False is returned.
      obj_guid = Guid.Empty
      Return False
    End Function
#End Region
#End Region

#Region "Plumbing"
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelInstanceDefinition) As InstanceDefinition
      ' Returns Nothing for any context and value.
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        ' A new enabler is created on each access rather than cached.
        Return New ModelContentEnabler
      End Get
    End Property
#End Region

#Region "Types"
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
      End Sub

#Region "Instance Data"
      ''' <summary>
      ''' Assigning Nothing here would make the outer class's loops, which iterate this array
      ''' without checks, throw NullReferenceException.
      ''' </summary>
      Public Property Objects As GH_ModelObject() = New GH_ModelObject() {}
      Public Property Url As String
      Public Property UrlDescription As String
      Public Property [FilePath] As String
      Public Property UpdateType As InstanceDefinitionUpdateType?
#End Region

#Region "Equality"
      Public Overrides Function GetHashCode() As Integer
        ' Only base fields feed the hash; two instances that differ only in members declared here
        ' share a hash, and Equals still tells them apart.
        Return MyBase.GetHashCode()
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Anything that is not a block-definition Attributes, including Nothing, compares unequal.
        Return Not ReferenceEquals(other, Nothing) AndAlso TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Strings are compared exactly, so Nothing and an empty Url differ; two unset UpdateType
        ' values are equal through Nullable.Equals.
        Return Not ReferenceEquals(other, Nothing) AndAlso MyBase.Equals(other) AndAlso ObjectsEqual(Objects, other.Objects) AndAlso String.Equals(Url, other.Url) AndAlso String.Equals(UrlDescription, other.UrlDescription) AndAlso String.Equals(FilePath, other.FilePath) AndAlso Nullable.Equals(UpdateType, other.UpdateType)
      End Function
      Private Shared Function ObjectsEqual(a As GH_ModelObject(), b As GH_ModelObject()) As Boolean
        ' Two Nothing arrays are equal; one Nothing array against a set one is not.
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        ' Order matters and elements use their own Equals: {A, B} and {B, A} are unequal.
        Return a.SequenceEqual(b)
      End Function
#End Region

#Region "Operations"
      Public Overrides Function Clone() As GH_ModelData.Attributes
        ' The copy shares the Objects array with the source until a caller replaces it, as
        ' DuplicateGeometry, Transform and Morph do.
        Return MemberwiseClone()
      End Function
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelInstanceDefinition(Me)
      End Function
#Region "Cast From"
      Public Shared Widening Operator CType(name As String) As Attributes
        ' Only Name is set; the object array starts empty and every other member stays Nothing.
        Return New Attributes With {.Name = name}
      End Operator
      Public Shared Function From(instanceDefinition As InstanceDefinition) As Attributes
        ' Returns Nothing for any InstanceDefinition.
        Return Nothing
      End Function
#End Region

#Region "IO"
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Only the base class's data is written and read back; none of the members declared in
        ' this class enter the stream here.
        Return MyBase.WriteData(writer)
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function
#End Region
#End Region
    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelInstanceDefinition)

#Region "Content"
      Protected Overrides Function SubPushContent(modelContent As GH_ModelInstanceDefinition, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Pushing always reports failure and sets externalId to Nothing.
        externalId = Nothing
        Return False
      End Function
#End Region
    End Class
#End Region
  End Class
End Namespace
