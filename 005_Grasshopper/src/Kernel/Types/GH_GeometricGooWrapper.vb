Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Wraps any other object inside an IGH_GeometricGoo interface.
  ''' </summary>
  Public NotInheritable Class GH_GeometricGooWrapper
    Implements IGH_GeometricGoo

#Region "properties"
    Private m_goo As IGH_GeometricGoo = Nothing
#End Region

    ''' <summary>
    ''' Initializes a new instance of a geometry wrapper.
    ''' </summary>
    Public Sub New()
      m_goo = Nothing
    End Sub

    ''' <summary>
    ''' Initialized a goo wrapper class.
    ''' </summary>
    ''' <param name="goo">Goo to wrap.</param>
    Public Sub New(goo As IGH_GeometricGoo)
      m_goo = goo
    End Sub

#Region "IGH_Goo"
    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>A perfect duplicate of this instance.</returns>
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DuplicateGeometry()
    End Function

    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>A perfect duplicate of this instance.</returns>
    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      If m_goo Is Nothing Then
        Return New GH_GeometricGooWrapper()
      End If

      ' The result is the inner goo's own duplicate, not a new wrapper around it. Only an empty
      ' wrapper duplicates as a wrapper.
      Return m_goo.DuplicateGeometry()
    End Function

    ''' <summary>
    ''' Returns the wrapped goo.
    ''' </summary>
    Public ReadOnly Property InternalGoo As IGH_GeometricGoo
      Get
        Return m_goo
      End Get
    End Property

    ''' <summary>
    ''' Returns a string representation of this instance of _Object
    ''' </summary>
    ''' <returns>A string representation of this instance of _Object.</returns>
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      If m_goo Is Nothing Then
        Return "Null geometry"
      End If
      Return DirectCast(m_goo, IGH_Goo).ToString()
    End Function

    ''' <summary>
    ''' Emits a GH_ValueProxy instance for this class. A value proxy is used to provide a "user interface"
    ''' using the various choser-scripts in the Grasshopper toolset.
    ''' </summary>
    ''' <returns>A new GH_ValueProxy instance or null if no such value proxy exists.</returns>
    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return New GH_GeometricGooProxy(Me)
    End Function

    ''' <summary>
    ''' Writes the items of the object to an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Empty content writes nothing. Read treats a missing TypeName as empty content and
      ' succeeds, so an empty wrapper round-trips.
      If m_goo Is Nothing Then Return True

      ' Read uses this assembly-qualified name to re-create the concrete type.
      writer.SetString("TypeName", m_goo.GetType().AssemblyQualifiedName)

      ' Each write stores the goo in a chunk named after a fresh Guid and records that Guid under
      ' ChunkID. Read finds the chunk by that name, so both keys must stay in step. Two saves of
      ' the same data produce different chunk names.
      Dim ID As String = String.Format("{0}", Guid.NewGuid())
      writer.SetString("ChunkID", ID)
      Dim chunk As GH_IWriter = writer.CreateChunk("Goo_" & ID)
      Return m_goo.Write(chunk)
    End Function

    ''' <summary>
    ''' Reads the items of the object from an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Cleared first so that every failure below leaves the wrapper empty rather than holding
      ' earlier content.
      m_goo = Nothing

      If Not reader.ItemExists("TypeName") Then Return True

      Dim assemblyTypename As String = reader.GetString("TypeName")
      Dim ID As String = reader.GetString("ChunkID")
      Dim chunk As GH_IReader = reader.FindChunk("Goo_" & ID)
      ' A TypeName without its chunk counts as a failed read.
      If chunk Is Nothing Then Return False

      Try
        ' The name is passed through GH_Convert before lookup, and FindType matches the converted
        ' name.
        assemblyTypename = GH_Convert.To_GH_ClassPrefixTypeName(assemblyTypename)
        ' If FindType finds nothing it returns Nothing, and CreateInstance then throws. The catch
        ' below reports that as an error and returns False.
        Dim obj As Object = Activator.CreateInstance(FindType(assemblyTypename, GetType(IGH_GeometricGoo)))
        m_goo = DirectCast(obj, IGH_GeometricGoo)
        Return m_goo.Read(chunk)
      Catch ex As Exception
        reader.AddMessage("An error occured while instantiating geometric data: " & ex.Message, GH_Message_Type.[error])
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Looks up a type by name that also implements base_type when one is given. An exact,
    ''' case-insensitive lookup that does not throw is tried first. Failing that, exported types are
    ''' searched by name.
    ''' </summary>
    Private Function FindType(fullTypeName As String, base_type As Type) As Type
      Try
        Dim t As Type = Type.GetType(fullTypeName, False, True)
        If t IsNot Nothing AndAlso (base_type Is Nothing OrElse base_type.IsAssignableFrom(t)) Then
          Return t
        End If
      Catch ex As Exception
      End Try
      ' Only this one assembly is scanned, so types elsewhere must be found by the exact lookup
      ' above.
      Dim types As Type() = System.Reflection.Assembly.GetCallingAssembly().GetExportedTypes()
      If types Is Nothing Then Return Nothing
      If types.Length = 0 Then Return Nothing

      Dim possibles As New List(Of Type)()

      For Each t As Type In types
        If base_type Is Nothing OrElse base_type.IsAssignableFrom(t) Then
          ' A full-name match wins at once; short-name matches are only candidates.
          If fullTypeName.Contains(t.FullName) Then
            Return t
          End If
          ' Matching is by substring, so a short name can also match inside a longer type name.
          ' The first candidate in export order is returned.
          If fullTypeName.Contains(t.Name) Then
            possibles.Add(t)
          End If
        End If
      Next

      If possibles.Count > 0 Then
        Return possibles(0)
      End If
      Return Nothing
    End Function

#End Region

#Region "IGH_GeometricGoo"
    ''' <summary>
    ''' Gets the current boundingbox in world units.
    ''' </summary>
    Public ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        If m_goo Is Nothing Then
          Return Rhino.Geometry.BoundingBox.Empty
        End If
        Return m_goo.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Gets the current boundingbox in world units.
    ''' </summary>
    ''' <param name="xform">Transform instance that used to morph the geometry first.</param>
    ''' <returns>A boundingbox with the new boundaries.</returns>
    Public Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      If m_goo Is Nothing Then
        Return Rhino.Geometry.BoundingBox.Empty
      End If
      Return m_goo.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' Clears any cached values, including the bounding box.
    ''' </summary>
    Public Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      If m_goo IsNot Nothing Then
        m_goo.ClearCaches()
      End If
    End Sub

    ''' <summary>
    ''' Loads any referenced geometry for immediate use.
    ''' </summary>
    ''' <returns>True on success. False on failure.</returns>
    Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' An empty wrapper has nothing to load and reports failure.
      If m_goo Is Nothing Then Return False
      Return m_goo.LoadGeometry()
    End Function

    ''' <summary>
    ''' Loads any referenced geometry for immediate use.
    ''' </summary>
    ''' <param name="doc">The Rhino document to load the geometry from.</param>
    ''' <returns>True on success. False on failure.</returns>
    Public Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      If m_goo Is Nothing Then Return False
      Return m_goo.LoadGeometry(doc)
    End Function

    ''' <summary>
    ''' Gets whether the geometry is currently loaded or not.
    ''' </summary>
    Public ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsGeometryLoaded
      End Get
    End Property

    ''' <summary>
    ''' Gets whether this instance represents referenced geometry that is
    ''' currently not loaded or not.
    ''' </summary>
    Public ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsReferencedGeometry
      End Get
    End Property

    ''' <summary>
    ''' Gets the reference ID to the referenced geometry.
    ''' </summary>
    Public Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        If m_goo Is Nothing Then Return Guid.Empty
        Return m_goo.ReferenceID
      End Get
      Set(value As Guid)
        ' Setting an id on an empty wrapper does nothing.
        If m_goo Is Nothing Then Return
        m_goo.ReferenceID = value
      End Set
    End Property

    ''' <summary>
    ''' Applies an Euclidean transformation to this instance. Transformations that are
    ''' non-Euclidean are rejected by this overload.
    ''' </summary>
    ''' <param name="xform">Transformation to apply.</param>
    ''' <returns>A new independent, transformed instance of this class.</returns>
    Public Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' Empty or invalid content yields Nothing. Otherwise the result is whatever the inner goo
      ' returns, not a wrapper.
      If Not IsValid Then Return Nothing
      Return m_goo.Transform(xform)
    End Function

    ''' <summary>
    ''' Applies a morphological deformation to this instance.
    ''' </summary>
    ''' <param name="xmorph">Transformation to apply.</param>
    ''' <returns>A new independent, transformed instance of this class.</returns>
    Public Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      If Not IsValid Then Return Nothing
      Return m_goo.Morph(xmorph)
    End Function
#End Region

#Region "IGH_Item"
    ''' <summary>
    ''' Returns whether or not the inner goo is valid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Returns the reason for validity.
    ''' </summary>
    Public ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        If m_goo Is Nothing Then
          Return "Geometry data is a null reference."
        End If
        Return m_goo.IsValidWhyNot
      End Get
    End Property

    ''' <summary>
    ''' Returns the name of this type.
    ''' </summary>
    Public ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        If m_goo Is Nothing Then
          Return "A generic geometry wrapper object"
        End If
        ' The doubled braces are format escapes, so the inner name comes out enclosed in literal
        ' braces.
        Return String.Format("{{{0}}}", m_goo.TypeDescription)
      End Get
    End Property

    ''' <summary>
    ''' Gets the short name of this object.
    ''' </summary>
    Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        If m_goo Is Nothing Then
          Return "Generic geometry"
        End If
        Return String.Format("{{{0}}}", m_goo.TypeName)
      End Get
    End Property

    ''' <summary>
    ''' Tries to cast a native item to it's wrapper. Such a method should exist in all types that wrap
    ''' some system basetype.
    ''' </summary>
    ''' <param name="source">Item to cast from. This parameter is defined as "object" in overrides.</param>
    ''' <returns>True if the cast was successful, false otherwise.</returns>
    Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      If source Is Nothing Then
        Return False
      End If

      If TypeOf source Is GH_GeometricGooWrapper Then
        Dim wrp As GH_GeometricGooWrapper = TryCast(source, GH_GeometricGooWrapper)
        If wrp.m_goo Is Nothing Then
          m_goo = Nothing
          Return True
        End If

        ' The source's inner goo is taken as is, without duplicating it.
        m_goo = wrp.m_goo
        Return True
      End If

      ' Registered conversions are tried before the direct interface check below. If both fail,
      ' m_goo is Nothing from here on, so every later False return leaves the wrapper empty.
      m_goo = GH_Convert.ToGeometricGoo(source)
      If m_goo IsNot Nothing Then Return True
      If GetType(IGH_GeometricGoo).IsAssignableFrom(source.GetType()) Then
        Dim _goo As IGH_GeometricGoo = DirectCast(source, IGH_GeometricGoo)
        m_goo = _goo
        Return True
      End If

      ' Anything convertible to a Guid is treated as an object id and looked up in the active
      ' Rhino document.
      Dim id As Guid = Nothing
      If GH_Convert.ToGUID(source, id, GH_Conversion.Both) Then
        Dim obj As RhinoObject = Instances.ActiveRhinoDoc.Objects.Find(id)
        If obj IsNot Nothing Then

          If obj.ObjectType = ObjectType.Point Then
            ' Referenced geometry is loaded right away. The LoadGeometry result is not checked, so
            ' the cast reports success even if loading fails.
            m_goo = New GH_Point(id)
            m_goo.LoadGeometry()
            Return True
          End If

          If obj.ObjectType = ObjectType.Curve Then
            m_goo = New GH_Curve(id)
            m_goo.LoadGeometry()
            Return True
          End If

          If obj.ObjectType = ObjectType.Surface Then
            m_goo = New GH_Surface(id)
            m_goo.LoadGeometry()
            Return True
          End If

          If obj.ObjectType = ObjectType.Brep Then
            ' A brep with exactly one face is wrapped as a surface; breps with more faces stay
            ' breps.
            If DirectCast(obj.Geometry, Rhino.Geometry.Brep).Faces.Count = 1 Then
              m_goo = New GH_Surface(id)
            Else
              m_goo = New GH_Brep(id)
            End If
            m_goo.LoadGeometry()
            Return True
          End If

          If obj.ObjectType = ObjectType.Mesh Then
            m_goo = New GH_Mesh(id)
            m_goo.LoadGeometry()
            Return True
          End If

        End If
      End If

      ' Other object types, ids not found in the document and sources that cannot be converted are
      ' rejected.
      Return False
    End Function
    ''' <summary>
    ''' Tries to cast the object to it's wrapper. This method should exist in all types that wrap
    ''' some system basetype.
    ''' </summary>
    ''' <param name="target">Target object to cast to. This parameter is defined as an "out" parameter in overrides.</param>
    ''' <returns>True if the cast was successful, false otherwise.</returns>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      If m_goo Is Nothing Then Return False

      ' When T can hold any IGH_GeometricGoo, such as IGH_Goo or Object, the inner goo itself is
      ' handed out, neither wrapped nor duplicated. Otherwise the inner goo decides the cast.
      If GetType(T).IsAssignableFrom(GetType(IGH_GeometricGoo)) Then
        target = DirectCast(CObj(m_goo), T)
        Return True
      End If

      Return m_goo.CastTo(Of T)(target)
    End Function

    ''' <summary>
    ''' Duplicates the internal element but uses a generic goo interface.
    ''' The data is not wrapped in any way.
    ''' </summary>
    ''' <returns>A value or null on failure.</returns>
    Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      If m_goo IsNot Nothing Then
        Return m_goo.ScriptVariable()
      End If

      Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' GeometryProxy are used by Grasshopper to generically create a "choser UI" to
    ''' input/output a parameter value from within a script.
    ''' </summary>
    Friend Class GH_GeometricGooProxy
      Inherits GH_GooProxy(Of GH_GeometricGooWrapper)

      Public Sub New(owner As GH_GeometricGooWrapper)
        MyBase.New(owner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The document editor is faded out while geometry is picked. Finally restores it even if
          ' the getter throws.
          Instances.DocumentEditorFadeOut()

          Dim _goo As IGH_GeometricGoo = Grasshopper.Getters.GH_GeometryGetter.GetGeometry()
          Owner.m_goo = _goo
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return False
        End Get
      End Property
      Public Overrides Function ToString() As String
        If Owner.m_goo Is Nothing Then Return "Null Geometry"
        Return DirectCast(Owner.m_goo, IGH_Goo).ToString()
      End Function
      Public Overrides ReadOnly Property Valid As Boolean
        Get
          If Owner Is Nothing Then Return False
          If Owner.IsValid Then Return True
          ' Referenced geometry that is not loaded gets one load attempt before validity is
          ' reported.
          If Owner.IsReferencedGeometry Then Owner.LoadGeometry()
          Return Owner.IsValid
        End Get
      End Property

      Public ReadOnly Property ReferenceID As String
        Get
          ' Reports "none" when there is no owner, no content, or content that is not referenced
          ' geometry.
          If Owner Is Nothing Then Return "none"
          If Owner.m_goo Is Nothing Then Return "none"
          If Not Owner.m_goo.IsReferencedGeometry Then Return "none"
          Return Owner.m_goo.ReferenceID.ToString()
        End Get
      End Property
    End Class
  End Class
End Namespace
