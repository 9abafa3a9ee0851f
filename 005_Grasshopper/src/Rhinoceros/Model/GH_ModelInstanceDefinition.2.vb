' Wraps a Rhino block definition as Grasshopper data and writes it back to a Rhino document.
' Reading goes through Attributes.From, which copies the name, notes, URL fields and member
' objects into an Attributes record that each instance holds. Bounding boxes, previews and
' validity checks are all derived from the member GH_ModelObject entries, and null entries are
' skipped. Baking runs through BakeGeometry and then ModelContentExtension.PushContent into
' ModelContentEnabler.SubPushContent. That method finds, undeletes, adds or modifies the
' definition in the target document and returns its Id as a string.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render

Imports System.Runtime.CompilerServices

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Block Definition")>
  <TypeDescription("Rhino model block definition")>
  Public Class GH_ModelInstanceDefinition
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_GeometricGoo

    ''' <summary>
    ''' One shared default record, returned by DefaultAttributes and used by the parameterless and
    ''' Guid constructors.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()

    ''' <summary>
    ''' A shared, non-nullable, empty instance.
    ''' </summary>
    Public Shared ReadOnly [Empty] As New GH_ModelInstanceDefinition(New Attributes() With {
      .FullName = "*",
      .Notes = "Missing block definition replacement.",
      .Objects = New GH_ModelObject() {
        New GH_ModelObject.Attributes() With {
          .FullName = "Base Point",
          .Geometry = New GH_Point(Point3d.Origin),
          .Display = New GH_ObjectDisplay.Attributes() With {
            .Color = ObjectColorSource.ColorFromParent
          },
          .Drafting = New GH_ObjectDrafting.Attributes() With {
            .Color = ObjectPlotColorSource.PlotColorFromParent
          },
          .Render = New GH_ObjectRender.Attributes() With {
            .Material = ObjectMaterialSource.MaterialFromParent
          }
        }
      }
    })

#Region " Properties "
    ''' <summary>
    ''' Not meant for end users.
    ''' Internal use only.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' Every instance returns the same shared enabler, which does the document push work below.
        Return SharedContentEnabler
      End Get
    End Property
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

#Region "Attributes"
    ''' <summary>
    ''' Get a "deep copy" of the Attribute objects.
    ''' </summary>
    ''' <returns>Attributes.</returns>
    Public Function ToAttributes() As Attributes
      ' Clone gives the copy its own Objects array, so replacing entries in the copy leaves this
      ' instance alone; the member objects themselves are not duplicated.
      Return Attribs.Clone()
    End Function

    ''' <summary>
    ''' Shadows the base property so that members here get the typed Attributes without casting at
    ''' each use.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public ReadOnly Property Objects As IReadOnlyList(Of GH_ModelObject)
      Get
        Return Attribs.Objects
      End Get
    End Property

    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property

    Public ReadOnly Property UrlDescription As String
      Get
        Return Attribs.UrlDescription
      End Get
    End Property

    Public ReadOnly Property FilePath As String
      Get
        Return Attribs.FilePath
      End Get
    End Property

    Public ReadOnly Property UpdateType As InstanceDefinitionUpdateType?
      Get
        Return Attribs.UpdateType
      End Get
    End Property
#End Region

#End Region

#Region " Construction "
    ''' <summary>
    ''' A null Objects list counts as invalid, but null entries inside it are ignored. For example,
    ''' members {valid object, Nothing} with FullName "Chair" give True, while a blank name gives
    ''' False.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Objects IsNot Nothing Then
          For Each _object In Objects
            If _object IsNot Nothing AndAlso Not _object.IsValid Then Return False
          Next
          If String.IsNullOrWhiteSpace(FullName) Then Return False
          Return True
        End If
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Checks the name before the members, although IsValid checks the members first; either way
    ''' the first non-empty reason is returned.
    ''' </summary>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If IsValid Then Return String.Empty
        If String.IsNullOrWhiteSpace(FullName) Then Return "Name is invalid."
        If Objects IsNot Nothing Then
          For Each _object In Objects
            If _object IsNot Nothing Then
              Dim reason As String = DirectCast(_object, IGH_Goo).IsValidWhyNot
              If Not String.IsNullOrEmpty(reason) Then Return reason
            End If
          Next
        End If
        ' Reached when IsValid is False but neither the name nor any member gives a reason, for
        ' instance when Objects is Nothing.
        Return "This block definition is not valid, but I don't know why."
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    Public Sub New(block As InstanceDefinition)
      ' Attributes.From throws InvalidCastException when the block is not attached to a document.
      MyBase.New(Attributes.From(block))
    End Sub

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelInstanceDefinition
      ' A Nothing record converts to Nothing rather than to an empty definition.
      Return If(attributes Is Nothing, Nothing, New GH_ModelInstanceDefinition(attributes))
    End Operator
    Public Shared Widening Operator CType(name As String) As GH_ModelInstanceDefinition
      ' Goes through the string-to-Attributes conversion, so an invalid name throws
      ' InvalidCastException and Nothing gives Nothing.
      Return CType(CType(name, Attributes), GH_ModelInstanceDefinition)
    End Operator
    Public Shared Widening Operator CType(instanceDefinition As Rhino.DocObjects.InstanceDefinition) As GH_ModelInstanceDefinition
      Return CType(Attributes.From(instanceDefinition), GH_ModelInstanceDefinition)
    End Operator

#End Region

#Region " GeometricGoo "
    Public ReadOnly Property Boundingbox() As BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        Return GetBoundingBox(Rhino.Geometry.Transform.Identity)
      End Get
    End Property
    ''' <summary>
    ''' Unions each member's geometry box under xform. Null members or members without geometry add
    ''' BoundingBox.Empty, so a definition with no geometry yields an empty box.
    ''' </summary>
    Public Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      If Objects Is Nothing Then Return BoundingBox.Empty
      Dim box As BoundingBox = BoundingBox.Empty
      For Each _object In Objects
        box.Union(If(_object?.Geometry?.GetBoundingBox(xform), BoundingBox.Empty))
      Next
      Return box
    End Function

    Protected Overrides Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property

    Public ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        Return MyBase.IsReferencedData
      End Get
    End Property

    Public ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        Return MyBase.IsReferencedDataLoaded
      End Get
    End Property

    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      ' Relies on the IGH_Goo Duplicate implementation and recasts the result to the geometric
      ' interface.
      Return DirectCast(DirectCast(Me, IGH_Goo).Duplicate, IGH_GeometricGoo)
    End Function

    ''' <summary>
    ''' Invalid definitions return Nothing. Otherwise each member is rebuilt from a copy of its
    ''' attributes with duplicated, transformed geometry, and the new goo is stored back into this
    ''' record's Objects array. This instance is changed in place and returned.
    ''' </summary>
    Public Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      If Not IsValid Then Return Nothing

      For i = 0 To Objects.Count - 1
        Dim objectAttributes As GH_ModelObject.Attributes = Me.Attribs.Objects(i).ToAttributes()
        objectAttributes.Geometry = objectAttributes.Geometry.DuplicateGeometry().Transform(xform)
        Me.Attribs.Objects(i) = objectAttributes.ToGoo()
      Next

      ' After the transform the content no longer matches any document object, so the reference id
      ' is cleared and cached referenced data is dropped.
      Me.ReferenceID = Guid.Empty
      Me.ClearCaches()
      Return Me
    End Function

    Public Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      ' Returns Nothing for every SpaceMorph, so callers get no morphed result.
      Return Nothing
    End Function

    ''' <summary>
    ''' Forces reloading of referenced geometry into memory.
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return LoadReferencedData()
    End Function

    Public Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Refreshes the content from the given document through the shared content extension instead
      ' of the default reference loading.
      Return ModelContentExtension.PullContent(DirectCast(Me, IGH_ModelContent), doc)
    End Function

    ''' <summary>
    ''' Clears all caches (geometry, meshes, previews...).
    ''' </summary>
    Protected Overloads Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      ' Clearing caches here means unloading referenced data in the base class.
      MyBase.UnloadReferencedData()
    End Sub

#End Region

#Region " Preview/Display "
    ''' <summary>
    ''' The clipping box is the identity-transform bounding box of all members.
    ''' </summary>
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Drawing is delegated to each non-null member, so each one uses its own preview settings.
    ''' </summary>
    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Objects Is Nothing Then Return
      For Each _object In Objects
        If _object Is Nothing Then Continue For
        DirectCast(_object, IGH_PreviewData).DrawViewportWires(args)
      Next
    End Sub

    ''' <summary>
    ''' Same delegation as the wire pass, using the mesh preview of each member.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Objects Is Nothing Then Return
      For Each _object In Objects
        If _object Is Nothing Then Continue For
        DirectCast(_object, IGH_PreviewData).DrawViewportMeshes(args)
      Next
    End Sub
#End Region

#Region " Bake "
    Public Overloads Function BakeGeometry(
      doc As RhinoDoc,
      att As ObjectAttributes,
      ByRef obj_guid As Guid
    ) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid definition is baked only when the central settings report the user accepts
      ' baking invalid objects of this type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then Return False

      ' Bake contexts come from the target document and attributes. On success the external id is
      ' the new definition's Id, which Guid.Parse turns into obj_guid.
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If ModelContentExtension.PushContent(Me, context, externalId) Then
        obj_guid = Guid.Parse(externalId)
      End If
      ' Success is judged by obj_guid. If the push fails, obj_guid keeps whatever value the caller
      ' passed in.
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves a definition to the InstanceDefinition in the context's target document. A null
    ''' value is routed through NullReference with the Empty placeholder. If the push fails or the
    ''' id cannot be parsed, the result is Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelInstanceDefinition) As InstanceDefinition
      Dim externalId As String = Nothing
      If value Is Nothing Then
        If context.NullReference([Empty], externalId) Then
          Dim id As Guid
          If Guid.TryParse(externalId, id) Then
            Return context.Target.InstanceDefinitions.FindId(id)
          End If
        End If
        Return Nothing
      End If

      Dim idref As Guid
      If context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, idref) Then
        Return context.Target.InstanceDefinitions.FindId(idref)
      End If

      Return Nothing
    End Function

#End Region

#Region " Attributes "
    ''' <summary>
    ''' Value record behind each instance. Equality, hashing, cloning and serialization all cover
    ''' the five fields below plus the base fields.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Builds one indented line per field that is set. For example, Notes "Chair" and three
      ''' objects give "  Description = Chair" and "  Objects = 3", joined with a newline.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        If Notes IsNot Nothing Then details.Add("Description = " & Notes)
        If UrlDescription IsNot Nothing Then details.Add("UrlDescription = " & UrlDescription)
        If Url IsNot Nothing Then details.Add("Url = " & Url)
        If FilePath IsNot Nothing Then details.Add("FilePath = " & FilePath)
        If UpdateType.HasValue Then details.Add($"UpdateType = {UpdateType}")
        If Objects IsNot Nothing Then details.Add($"Objects = {Objects.Count()}")

        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Public Property Objects As GH_ModelObject()
      Public Property Url As String
      Public Property UrlDescription As String
      Public Property FilePath As String
      Public Property UpdateType As InstanceDefinitionUpdateType?

      ''' <summary>
      ''' FilePath is lowercased before hashing so that paths differing only in case, which Equals
      ''' treats as equal, also hash alike. Objects are hashed structurally by element.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(Objects) Xor
          comparer.GetHashCode(Url) Xor
          comparer.GetHashCode(UrlDescription) Xor
          comparer.GetHashCode(FilePath?.ToLower()) Xor
          comparer.GetHashCode(UpdateType)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      ''' <summary>
      ''' Objects are compared element by element through the structural comparer, and FilePath is
      ''' compared with ordinal case-insensitive rules. All base fields must also match.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(DirectCast(other, GH_ModelComponentContent.Attributes)) AndAlso
          comparer.Equals(Objects, other.Objects) AndAlso
          comparer.Equals(Url, other.Url) AndAlso
          comparer.Equals(UrlDescription, other.UrlDescription) AndAlso
          String.Equals(FilePath, other.FilePath, StringComparison.OrdinalIgnoreCase) AndAlso
          comparer.Equals(UpdateType, other.UpdateType)
      End Function

      ''' <summary>
      ''' The base clone is followed by a copy of the Objects array, so the duplicate does not share
      ''' the array instance.
      ''' </summary>
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim duplicate As Attributes = DirectCast(MyBase.Clone(), Attributes)
        If Objects IsNot Nothing Then duplicate.Objects = DirectCast(duplicate.Objects.Clone(), GH_ModelObject())
        Return duplicate
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelInstanceDefinition(Me)
      End Function

      ''' <summary>
      ''' Nothing maps to Nothing. A name that fails ModelComponent.IsValidComponentName throws
      ''' instead of producing an invalid record.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        If Not ModelComponent.IsValidComponentName(name) Then
          Throw New InvalidCastException($"'{name}' is not a valid instance definition name.")
        End If
        Return New Attributes() With {.FullName = name}
      End Operator

      ''' <summary>
      ''' Returns Nothing for a null definition and throws if it has no document. Name, description
      ''' and URL fields are copied, and each member object is converted through
      ''' GH_ModelObject.Attributes.From.
      ''' </summary>
      Public Shared Function From(instanceDefinition As InstanceDefinition) As Attributes
        If instanceDefinition Is Nothing Then Return Nothing
        If ModelComponentExtensions.Document(instanceDefinition) Is Nothing Then
          Throw New InvalidCastException("Input instance definition has no Document")
        End If

        Dim result As New Attributes() With {
          .FullName = instanceDefinition.Name,
          .Notes = instanceDefinition.Description,
          .Url = instanceDefinition.Url,
          .UrlDescription = instanceDefinition.UrlDescription
        }
        result.Objects = instanceDefinition.GetObjects().Select(
          Function(x)
            Dim objectAttributes As GH_ModelObject.Attributes = GH_ModelObject.Attributes.From(x)
            ' Keeps each member's document object Id so that the converted member still refers to
            ' the object it came from.
            objectAttributes.Id = x.Id
            Return DirectCast(objectAttributes.ToGoo(), GH_ModelObject)
          End Function
        ).ToArray()
        Return result
      End Function

      ''' <summary>
      ''' Base fields are written first, and a failure there stops the write. ReadData reads the
      ''' same five keys after its own base read.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        GH_ModelData.Write(writer, "Objects", Objects)
        GH_ModelData.Write(writer, "Url", Url)
        GH_ModelData.Write(writer, "UrlDescription", UrlDescription)
        GH_ModelData.Write(writer, "FilePath", FilePath)
        GH_ModelData.Write(writer, "UpdateType", UpdateType)
        Return True
      End Function

      ''' <summary>
      ''' Reads the same keys that WriteData writes, after the base fields.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        GH_ModelData.Read(reader, "Objects", Objects)
        GH_ModelData.Read(reader, "Url", Url)
        GH_ModelData.Read(reader, "UrlDescription", UrlDescription)
        GH_ModelData.Read(reader, "FilePath", FilePath)
        GH_ModelData.Read(reader, "UpdateType", UpdateType)
        Return True
      End Function
    End Class
#End Region

#Region " ModelContentEnabler "
    ''' <summary>
    ''' Carries out pushing a block definition into a Rhino document under the permissions of a
    ''' PushContentContext.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelInstanceDefinition)

      ''' <summary>
      ''' Picks the target definition by Id, by name, or by adding a new one, depending on the Find,
      ''' Modify and Add permissions. When Modify applies, it then updates the metadata, member
      ''' geometry and source archive. The definition Id is returned as a string, or the method
      ''' returns False when no definition results.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelInstanceDefinition, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim name As String = context.Batch(modelContent.FullName)
        Dim definition As InstanceDefinition = Nothing
        Dim index As Integer = -1
        Dim geometryChanged As Boolean = False

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          ' With both Find and Modify and a known Id, lookup is by Id through the manifest. An
          ' explicit Guid.Empty Id fails at once.
          If modify AndAlso modelContent.Id.HasValue Then
            If modelContent.Id.Value = Guid.Empty Then Return False

            definition = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.InstanceDefinition), InstanceDefinition)
            index = If(definition Is Nothing, -1, definition.Index)
            ' A deleted definition is brought back only if Add is allowed and no definition
            ' currently holds its deleted name. Restoring it forces a metadata and geometry
            ' rewrite.
            If index >= 0 AndAlso definition.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
              If context.Target.Manifest.FindName(definition.DeletedName, ModelComponentType.InstanceDefinition, Guid.Empty) IsNot Nothing Then Return False
              If Not context.Target.InstanceDefinitions.Undelete(index) Then Return False

              TrackContent(definition, context.TrackingId)
              modify = True
              geometryChanged = True
            End If
          Else
            ' Without a usable Id, lookup is by name, and a blank name cannot be found.
            If String.IsNullOrWhiteSpace(name) Then Return False

            definition = context.Target.InstanceDefinitions.Find(name)
            index = If(definition Is Nothing, -1, definition.Index)
          End If
        Else
          ' Without Find, an unused name is always generated, either a fresh one or one derived
          ' from the given name, so the Add step below creates a new definition.
          name = If(String.IsNullOrWhiteSpace(name),
            context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(),
            context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(name))
        End If

        Dim geometryAttributes As New List(Of ObjectAttributes)
        Dim geometry As New List(Of GeometryBase)

        ' New definitions are added with empty geometry lists. Setting geometryChanged makes
        ' ModifyGeometry fill in the members afterwards.
        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          index = context.Target.InstanceDefinitions.Add(name, String.Empty, Point3d.Origin, geometry, geometryAttributes)
          If index < 0 Then Return False

          modify = True
          geometryChanged = True
          definition = context.Target.InstanceDefinitions(index)
          TrackContent(definition, context.TrackingId)
        End If

        If index >= 0 Then
          If modify Then
            ' Metadata is rewritten only when some value that was supplied (non-null) differs from
            ' the document. Null fields count as "leave unchanged".
            If (name IsNot Nothing AndAlso name <> definition.Name) OrElse
              (modelContent.Notes IsNot Nothing AndAlso modelContent.Notes <> definition.Description) OrElse
              (modelContent.Url IsNot Nothing AndAlso modelContent.Url <> definition.Url) OrElse
              (modelContent.UrlDescription IsNot Nothing AndAlso modelContent.UrlDescription <> definition.UrlDescription) Then
              If Not context.Target.InstanceDefinitions.Modify(index, name, modelContent.Notes, modelContent.Url, modelContent.UrlDescription, True) Then Return False
            End If

            If modelContent.Objects IsNot Nothing Then
              For Each modelObject In modelContent.Objects
                Dim objectGeometry As GeometryBase = Nothing
                Dim objectAttributes As ObjectAttributes = Nothing
                ' Members that the context cannot convert to geometry are skipped, so the geometry
                ' list can be shorter than Objects.
                If context.Geometry(modelObject, objectGeometry, objectAttributes) Then
                  ' Members must be marked as instance-definition objects before they are stored
                  ' inside a block.
                  objectAttributes.Mode = ObjectMode.InstanceDefinitionObject
                  geometryAttributes.Add(objectAttributes)
                  geometry.Add(objectGeometry)
                End If
              Next

              ' A count mismatch forces a rewrite. Otherwise members are compared pairwise by
              ' attributes and geometry, stopping at the first difference. For example, three
              ' converted members against three stored ones, where the second differs, gives a
              ' rewrite.
              geometryChanged = geometryChanged OrElse geometry.Count <> definition.ObjectCount
              For i = 0 To geometry.Count - 1
                If geometryChanged Then Exit For

                Dim rhinoObject As RhinoObject = definition.Object(i)
                geometryChanged = Not GH_ModelObject.ModelContentEnabler.ObjectAttributesEquals(geometryAttributes(i), rhinoObject.Attributes) OrElse
                  Not GeometryBase.GeometryEquals(geometry(i), rhinoObject.Geometry)
              Next
            End If

            If geometryChanged AndAlso Not context.Target.InstanceDefinitions.ModifyGeometry(index, geometry, geometryAttributes) Then Return False

            ' Whenever Modify applies, the source archive is set. A null FilePath becomes an empty
            ' path, and a missing UpdateType takes the enum's default value.
            If Not context.Target.InstanceDefinitions.ModifySourceArchive(index, FileReference.CreateFromFullPath(If(modelContent.FilePath, String.Empty)), modelContent.UpdateType.GetValueOrDefault(), True) Then Return False
          End If
        End If

        ' The external id is the definition's Guid text, which BakeGeometry and PushReference
        ' parse back.
        externalId = If(definition IsNot Nothing, definition.Id.ToString(), Nothing)
        Return definition IsNot Nothing
      End Function
    End Class
#End Region

  End Class

End Namespace
