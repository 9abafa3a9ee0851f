' Wraps a Rhino named construction plane as Grasshopper model content. Its data lives in a nested
' Attributes class that holds the plane, while the base content path serves as the plane's name.
' Cast and the widening operators turn RhinoCommon planes, viewports, views and model planes into
' Attributes, and then into an instance through ToModelData. Baking and referencing go through a
' shared content enabler. Its SubPushContent finds or adds a plane in the target document's
' NamedConstructionPlanes table and reports the plane name as its external id. Callers then look
' the plane up again by that name, since every plane maps to an empty Guid.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables

Imports RhinoCommon = Rhino.DocObjects.ConstructionPlane


Namespace Grasshopper.Rhinoceros.Display

  <Grasshopper.Kernel.Types.TypeName("Named CPlane")>
  <Grasshopper.Kernel.Types.TypeDescription("Named Construction Plane")>
  Public NotInheritable Class ModelNamedConstructionPlane
    Inherits ModelContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Tries to extract a <see cref="ModelNamedConstructionPlane"/> from the given <paramref name="data"/> object.
    ''' </summary>
    ''' <param name="data">The source object.</param>
    ''' <returns><para>
    ''' Returns a <see cref="ModelNamedConstructionPlane"/> object, possibly with <see cref="ModelComponent.IsValid"/> set to <c>False</c>.
    ''' </para>
    ''' <para>Returns <c>Nothing</c> (null) if no api object can be extracted, or conversion failed.</para></returns>
    Public Shadows Shared Function Cast( data As Object ) As ModelNamedConstructionPlane
      ' The plane converts through the widening operators below, so its Name becomes the content
      ' path.
      If TypeOf data Is RhinoCommon Then Return DirectCast( data, RhinoCommon )
      ' Viewport and view planes take the same conversion route; for a view, the main viewport's
      ' plane is used.
      If TypeOf data Is RhinoViewport Then Return DirectCast( data, RhinoViewport ).GetConstructionPlane()
      If TypeOf data Is RhinoView Then Return DirectCast( data, RhinoView ).MainViewport.GetConstructionPlane()
      ' A viewport without a construction plane gives Nothing, which the widening chain carries
      ' through to a Nothing result.
      If TypeOf data Is ModelViewport Then Return DirectCast( data, ModelViewport ).ConstructionPlane?.ToConstructionPlane( Nothing )
      If TypeOf data Is ModelConstructionPlane Then
        Dim v = DirectCast( data, ModelConstructionPlane )
        If Not v.IsValid Then Return Nothing
        ' Built directly rather than through From, so the given ModelConstructionPlane object is
        ' stored instead of being rebuilt from a RhinoCommon plane. The title becomes the path
        ' only when it is non-empty; otherwise the default path stays.
        Dim m As Attributes = New ModelNamedConstructionPlane.Attributes() With {.CPlane = v}
        If Not String.IsNullOrEmpty( v.Title ) Then m.Path = CType( v.Title, ModelContentName )
        Return m
      End If
      Return Nothing
    End Function

#Region " Model Attributes "

    ''' <inheritdoc cref="ModelData.ToAttributes()"/>
    Public Shadows Function ToAttributes() As Attributes
      ' Clones the base attributes and casts the clone to this type's Attributes, which holds
      ' because every constructor stores an Attributes instance.
      Return DirectCast(MyBase.Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Model attributes for an instance of <see cref="ModelNamedConstructionPlane"/>.
    ''' </summary>
    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode( comparer As System.Collections.IEqualityComparer ) As Integer
        ' Combines the base hash with the CPlane hash by XOR, matching Equals, which compares the
        ' base fields and CPlane.
        Return MyBase.GetHashCode(comparer ) Xor comparer.GetHashCode(CPlane)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function Equals( other As Object, comparer As System.Collections.IEqualityComparer ) As Boolean
        ' A non-Attributes argument becomes Nothing through TryCast, and the comparer is adapted
        ' to an equivalence comparer so all equality paths share Equivalents.
        Return Equivalents(TryCast(other, Attributes ), EquivalenceComparisons.AsEquivalenceComparer(comparer ))
      End Function

      ''' <inheritdoc/>
      Private Overloads Function IEquatable_Equals( other As Attributes ) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents( other, EquivalenceComparisons.DefaultEquivalence )
      End Function

      ''' <inheritdoc/>
      Friend Shadows Function Equivalents( other As Attributes, comparer As IEquivalenceComparer ) As Boolean
        ' Two attributes are equivalent only when the base content fields match and the comparer
        ' judges their CPlane values equivalent.
        Return MyBase.Equivalents( other, comparer) AndAlso
          comparer.Equivalents(CPlane, other.CPlane )
      End Function

      ''' <inheritdoc/>
      Private Overloads Function IEquivatable_Equivalents( other As Attributes, comparer As IEquivalenceComparer ) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents( other, comparer )
      End Function

      ''' <summary>
      ''' The plane data itself; it is Nothing for the default attributes, and is then omitted from
      ''' the details text.
      ''' </summary>
      Public Property CPlane As ModelConstructionPlane

      Public Overrides Function ToModelData() As ModelData
        Return New ModelNamedConstructionPlane( Me )
      End Function

      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)
        If CPlane IsNot Nothing Then lines.Add( $"CPlane = {CPlane}" )
        ' Each non-blank line is indented by two spaces and joined with the platform newline; with
        ' no CPlane the result is an empty string.
        Return String.Join( Environment.NewLine, lines.Where( Function( x ) Not String.IsNullOrWhiteSpace( x ) ).Select( Function( x ) $"  {x}" ) )
      End Function

      Friend Overloads Shared Function From( plane As ConstructionPlane,
        Optional document As Rhino.RhinoDoc = Nothing ) As Attributes
        ' A Nothing plane gives Nothing, which the widening operators pass on. Otherwise the
        ' plane's Name becomes the path and the plane is wrapped in a new ModelConstructionPlane.
        If plane Is Nothing Then Return Nothing Else Return New Attributes() With
          {.Path = CType( plane.Name, ModelContentName ), .CPlane = New ModelConstructionPlane( plane )}
      End Function

#Region "I/O"

      Protected Overrides Function WriteData( writer As GH_IWriter ) As Boolean
        If Not MyBase.WriteData( writer ) Then Return False
        ' The CPlane chunk is written after the base data and read back in the same order by
        ' ReadData, so the chunk name must match on both sides.
        WriteChunk( writer, "CPlane", CPlane )
        Return True
      End Function

      Protected Overrides Function ReadData( reader As GH_IReader ) As Boolean
        If Not MyBase.ReadData( reader ) Then Return False
        ReadChunk( reader, "CPlane", CPlane )
        Return True
      End Function

#End Region

    End Class

#End Region

    ''' <summary>
    ''' One enabler instance serves every named CPlane and is returned by ContentEnabler.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast( MyBase.Attribs, Attributes )
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    ''' <summary>
    ''' Shared default attributes with no CPlane, used by the parameterless constructor and by
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    <Browsable( False )>
    Public ReadOnly Property CPlane As ModelConstructionPlane
      Get
        Return Attribs.CPlane
      End Get
    End Property

#Region " De/Constructors & Casting "

    Friend Sub New()
      MyBase.New( _DefaultAttribs )
    End Sub

    Friend Sub New( attributes As Attributes )
      MyBase.New( attributes )
    End Sub

    Friend Sub New( attributes As Attributes, id As Guid )
      MyBase.New( attributes, id )
    End Sub

    ''' <summary>
    ''' Nothing maps to Nothing; otherwise the attributes build the instance through ToModelData, so
    ''' the results of Cast pass through here.
    ''' </summary>
    Public Shared Widening Operator CType( attributes As Attributes ) As ModelNamedConstructionPlane
      If attributes Is Nothing Then Return Nothing
      Return DirectCast( attributes.ToModelData(), ModelNamedConstructionPlane )
    End Operator

    Public Shared Widening Operator CType( plane As RhinoCommon ) As ModelNamedConstructionPlane
      Return Attributes.From(plane, Nothing)
    End Operator

#End Region

#Region "I/O"

    Private Function IGH_BakeAwareData_BakeGeometry( doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid ) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only when the user setting allows it for this type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject( TypeName.ToLowerInvariant ) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content( doc, att )
      Dim refId As String = Nothing
      ' PushContent reports the plane name as refId, and the plane is then looked up by that name
      ' so the enabler can track the actual table entry. A false or empty result, or a name not
      ' found in the table, fails the bake.
      If Not Me.PushContent( context, refId ) Then Return False
      If Not String.IsNullOrEmpty( refId ) Then
        Dim index = doc.NamedConstructionPlanes.Find( refId )
        If index >= 0 Then
          Dim plane = doc.NamedConstructionPlanes(index)
          ContentEnabler.TrackContent( plane, Nothing )
          Return True
        End If
      End If
      Return False
    End Function


    Friend Overrides Sub GetReferences( references As ISet(Of ModelContentId) )
      ' A reference is added only when a runtime id is already assigned; otherwise the set is left
      ' unchanged.
      If Attribs.RuntimeId.HasValue Then references.Add( Attribs.RuntimeId.Value )
    End Sub

    Friend Shared Function PushReference( context As PushContentContext, value As ModelNamedConstructionPlane ) As ConstructionPlane
      Dim ref As String = Nothing
      If value Is Nothing Then Return Nothing
      ' Try to reference named plane by its new path name or its runtime path name
      If context.Reference( value, ref ) AndAlso Not String.IsNullOrEmpty( ref ) Then
        ' Named planes are matched by name in the target table. A failed reference or a miss logs
        ' an error through the context and returns Nothing.
        Dim index = context.Target.NamedConstructionPlanes.Find( ref )
        If index >= 0 Then Return context.Target.NamedConstructionPlanes(index)
      End If
      context.Error( $"Failed to reference {value}" )
      Return Nothing
    End Function

#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelNamedConstructionPlane, ConstructionPlane )
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.None ' not applicable
        End Get
      End Property
      Protected Overrides Function SubPullContent( reference As ModelContentId ) As ModelNamedConstructionPlane
        Return Nothing ' not applicable
      End Function
      Protected Overrides Function SubPushContent(modelContent As ModelNamedConstructionPlane, context As PushContentContext, ByRef externalId As String ) As Boolean
        ' With Modify permission, the primary pass below adds a plane carrying the push data when
        ' one was found by name.
        Dim addDbContent As Boolean = context.Permisions.HasFlag( PushContentPermissions.Modify )
        Dim name As ModelContentName = modelContent.Path
        ' Make sure model data has a runtime (temp) id assigned already
        If context.Batch( ContentType ).IsDefault Then modelContent.RuntimeId( context.Target )
        ' Try to find and update
        Dim content As ConstructionPlane = Nothing
        ' An invalid name fails with an error before any lookup or table change.
        If Not modelContent.IsValidContentName( name, Nothing ) Then Return context.Error( $"'{name}' is not a valid CPlane name" )
        Dim index As Integer = -1
        ' With Find permission the lookup is by exact name, and an empty name fails outright;
        ' without it, a new unique name is always generated.
        If context.Permisions.HasFlag( PushContentPermissions.Find ) Then
          If content Is Nothing Then
            If name.IsDefaultOrEmpty Then Return False
            index = context.Target.NamedConstructionPlanes.Find( CStr( name ) )
            If index >= 0 Then content = context.Target.NamedConstructionPlanes(index)
          End If
        Else
          ' Just create a new item if not found in the doc
          name = If( name.IsDefaultOrEmpty, CType( "CPlane", ModelContentName ), name )
          ' The loop always appends a counter, even when the bare name is free. For example, with
          ' an existing 'CPlane (1)' and an empty path, the first free name is 'CPlane (2)'. Names
          ' are compared with ModelContentName.Comparer.
          Dim i As Integer = 0
          Dim existing = New HashSet(Of String)( context.Target.NamedConstructionPlanes.Select( Function( x ) x.Name ), ModelContentName.Comparer )
          Dim indexedName As String
          Do
            i += 1
            indexedName = $"{name} ({i})"
          Loop Until Not existing.Contains( indexedName )
          name = CType( indexedName, ModelContentName )
        End If
        ' A new plane is created from the model data, under the resolved name, only when none was
        ' found and Add permission is held.
        If content Is Nothing AndAlso context.Permisions.HasFlag( PushContentPermissions.Add ) Then
          ' cplane not found, so add a new one with all push data
          Dim cplane As ConstructionPlane = modelContent.CPlane.ToConstructionPlane( Nothing )
          cplane.Name = CStr( name )
          index = context.Target.NamedConstructionPlanes.Add( cplane )
          ' A negative index means the table refused the plane, so the push fails.
          If index < 0 Then Return False
          content = context.Target.NamedConstructionPlanes(index)
          ' Clearing the flag keeps the primary step below from adding this new plane a second
          ' time.
          addDbContent = False
        End If
        If context.Primary AndAlso content IsNot Nothing Then
          If addDbContent Then
            Dim cplane As ConstructionPlane = modelContent.CPlane.ToConstructionPlane( Nothing )
            cplane.Name = CStr( name )
            index = context.Target.NamedConstructionPlanes.Add(cplane)
            If index < 0 Then Return False
          End If
        End If
        ' The name, not an id, is the external id, and callers look the plane up by it. The result
        ' is True only when a plane was found or added.
        externalId = CStr( name )
        Return content IsNot Nothing

      End Function
      Public Shared Iterator Function Collect( doc As Rhino.RhinoDoc ) As IEnumerable(Of Object)
        ' Yields each named plane of the document as Object, in table order.
        For Each cplane As Object In doc.NamedConstructionPlanes
          Yield cplane
        Next
      End Function
      Protected Overrides Function SubId( content As ConstructionPlane ) As Guid
        ' Every plane maps to the empty Guid; named planes are identified by name throughout this
        ' class.
        Return Guid.Empty
      End Function
    End Class

  End Class

End Namespace
