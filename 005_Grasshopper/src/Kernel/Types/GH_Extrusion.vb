#Region " Usings "

Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Render

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Runtime

Imports Grasshopper.GUI
Imports Grasshopper.Getters

#End Region

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a Goo wrapper class for an Extrusion.
  ''' </summary>
  ''' <since>5.0</since>
  Public Class GH_Extrusion
    Inherits Types.GH_GeometricGoo(Of Extrusion)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData, IGH_GeometricGooWithObjRef

#Region " Constructors "

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <since>5.0</since>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor for an embedded Extrusion.
    ''' </summary>
    ''' <since>5.0</since>
    Public Sub New(extrusion As Extrusion)
      MyBase.New(extrusion)
    End Sub

    ''' <summary>
    ''' Constructor for embedded rountine, but use ID when rendering
    ''' the extrusion, NOT the value stored in this structure.
    ''' </summary>
    ''' <since>5.0</since>
    Public Sub New(id As Guid)
      ' No geometry is stored here; the value stays Nothing until LoadGeometry resolves this id
      ' against a document.
      MyBase.New()
      m_ref_id = id
    End Sub

    ''' <summary>
    ''' Constructor for an _Extrusion from an ObjRef which you can get from a rhobjref_# in GH.  
    ''' By incorporating the RhinoDoc into the definition of this geometry,
    ''' if the associated object is modified, the definition will be able to update itself.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New()
      m_ref_id = objectReference.ObjectId
      ' A new ObjRef is built from the document and id only, so this instance owns it and the
      ' caller's ObjRef can be disposed on its own.
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Each call returns a new ObjRef that the caller must dispose. With no stored reference, one
      ' without a document is built from ReferenceID, and Nothing is returned for embedded
      ' geometry.
      If (m_objref Is Nothing) Then
        Return If(ReferenceID <> Guid.Empty, New ObjRef(CType(Nothing, RhinoDoc), ReferenceID), Nothing)
      Else
        Return New ObjRef(m_objref)
      End If
    End Function

    ''' <summary>
    ''' Constructors can implement constructor to perform deep copy.
    ''' </summary>
    ''' <since>5.0</since>
    Public Sub New(other As GH_Extrusion)
      If (other Is Nothing) Then Throw New ArgumentNullException(NameOf(other))

      ' The field is set directly rather than through the ReferenceID setter, so the ObjRef copied
      ' below is not disposed as mismatched.
      m_ref_id = other.ReferenceID
      If Not other.m_objref Is Nothing Then
        m_objref = New ObjRef(other.m_objref)
      End If

      If Not other.m_value Is Nothing Then
        ' TryCast yields Nothing if the duplicate is not an Extrusion, which leaves the copy empty
        ' and invalid.
        m_value = TryCast(other.m_value.Duplicate(), Extrusion)
      End If

      If (other.m_wires IsNot Nothing) Then
        ' Cloning the array alone would share the curve objects. Each element is therefore
        ' shallow-duplicated, so disposing or transforming one instance's cache does not reach the
        ' other's.
        m_wires = CType(other.m_wires.Clone(), Rhino.Geometry.Curve())
        For i As Integer = 0 To m_wires.Length - 1
          m_wires(i) = TryCast(m_wires(i).DuplicateShallow(), Rhino.Geometry.Curve)
        Next
      End If

      If (other.m_meshes IsNot Nothing) Then
        m_meshes = CType(other.m_meshes.Clone(), Rhino.Geometry.Mesh())
        For i As Integer = 0 To m_meshes.Length - 1
          m_meshes(i) = TryCast(m_meshes(i).DuplicateShallow(), Rhino.Geometry.Mesh)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Reference ID when this extrusion is associated with a Rhino object
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty

    ''' <summary>
    ''' Reference object, when association to document object
    ''' </summary>
    Private m_objref As ObjRef = Nothing

#End Region

#Region " Methods "

    ''' <summary>
    ''' Duplicate this instance.
    ''' </summary>
    ''' <returns>An exact duplicate of this instance.</returns>
    ''' <since>5.0</since>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateExtrusion()
    End Function

    ''' <summary>
    ''' Duplicate this instance.
    ''' </summary>
    ''' <returns>An exact duplicate of this instance, as <see cref="IGH_GeometricGoo"/>.</returns>
    ''' <since>7.0</since>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateExtrusion()
    End Function

    ''' <summary>
    ''' Refer to <see cref="Duplicate()"/>
    ''' </summary>
    Public Function DuplicateExtrusion() As GH_Extrusion
      Return New GH_Extrusion(Me)
    End Function

    ''' <inheritdoc />
    Public Overrides Sub ClearCaches()
      ' The base call drops m_value only for referenced geometry. Preview wires and meshes are
      ' always destroyed.
      MyBase.ClearCaches()

      DestroyPreviewWires()
      DestroyPreviewMeshes()
    End Sub

    ''' <summary>
    ''' Gets or sets the Extrusion value of the wrapper. Setting null or an invalid extrusion
    ''' is allowed and is properly handled in the bool IsValid and string IsValidWhyNot functions.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Property Value As Extrusion
      Get
        Return MyBase.Value
      End Get
      Set(value As Extrusion)
        MyBase.Value = value
        ' The cached previews were built from the old value, so they are dropped whenever the
        ' value is replaced.
        m_meshes = Nothing
        m_wires = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Returns true if m_value is not null and m_value.IsValid. Should be overloaded in derived
    ''' classes if you don't derive from a GH_Goo wrapper class (for example, maybe you don't have a
    ''' Value property in your class).
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Sometimes when this IsValid property is false, the user may want to know why?
    ''' If that is the case, let that person check this string, if it's Nothing or Empty
    ''' then the geometry is fine - otherwise, the geometry *may* be repairable to a valid
    ''' state. Note that IsValidWhyNot may return a non-empty string, even if the geometry
    ''' is valid without any repairs during a cast.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatExtrusionValidity(m_value, "Extrusion")
      End Get
    End Property

    ''' <summary>
    ''' If the current m_value is Nothing, then this function will return an invalid bounding box.
    ''' In all other cases it should return a valid and correct bounding box for the goo.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        ' This passes accurate = True. ClippingBox uses the cheaper, possibly looser box.
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    ''' <summary>
    ''' Computes a world aligned bounding box of the geometry that is transformed by the given Transform.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' Return a string representing this instance. This should include the
    ''' full type name as well as some instance data. Good idea to make the
    ''' ToString return the same as ToScriptSyntax, for user copy/paste
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatExtrusion(Me)
    End Function

    ''' <summary>
    ''' Gets the type description.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D Extrusion"
      End Get
    End Property

    ''' <summary>
    ''' Gets the type name.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Extrusion"
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the reference id for this instance.
    ''' </summary>
    ''' <since>6.0</since>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set(value As Guid)

        ' The stored ObjRef is kept only while its ObjectId matches the new id. Any other id,
        ' including Guid.Empty, disposes it so it cannot point at a different object.
        m_ref_id = value
        'preserves instance if still active
        If Not m_objref Is Nothing Then
          If Not m_objref.ObjectId = m_ref_id Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    ''' <inheritdoc />
    ''' <since>5.11</since>
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property

    ''' <inheritdoc />
    ''' <since>5.11</since>
    Public Overrides Function LoadGeometry() As Boolean
      ' A stored ObjRef with a document is reloaded from that document. Otherwise the base
      ' overload resolves the id against the active Rhino document.
      Return If(m_objref?.Document Is Nothing, MyBase.LoadGeometry(), LoadGeometry(m_objref))
    End Function

    ''' <inheritdoc />
    ''' <since>5.11</since>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Embedded geometry has nothing to load; the result then only reports whether a value is
      ' present.
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Internal worker which loads the geometry for this extrusion from a specific <see cref="ObjRef"/>:
    ''' </summary>
    ''' <param name="objRef">
    ''' The <see cref="ObjRef"/> object to load the geometry from.
    ''' </param>
    ''' <returns>
    ''' true if and only if the geometry could be loaded successfully, otherwise false.
    ''' </returns>
    ''' <since>5.11</since>
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ' ClearCaches first discards the stale value and preview caches, so a failed load leaves the
      ' value empty rather than outdated.
      ClearCaches()
      ' The same instance is not disposed, otherwise m_objref would be left pointing at a disposed
      ' reference.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If
      ' m_value is filled through the ByRef argument.
      Return GH_Convert.GetExtrusionFromDocument(objRef.Document, objRef.ObjectId, m_value)
    End Function

    ''' <summary>
    ''' Applies a spatial transformation to the underlying Extrusion object.
    ''' All GH_Goo classes that wrap around Rhino Geometry classes should implement this
    ''' function in a way that is consistent with what is happening to their underlying
    ''' Rhino Geometry object. This function will try to handle similarity transformations
    ''' and maintain the goo in its original native type if possible. Only when the similarity
    ''' test fails will the goo contain a pure geometric object.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo

      If Not (IsValid) Then Return Nothing
      ' A non-similarity (for example a non-uniform scale) cannot keep an extrusion shape. The
      ' result is a new Brep goo, and this instance is left unchanged.
      Select Case xform.SimilarityType
        Case TransformSimilarityType.NotSimilarity

          Dim b As New GH_Brep(m_value.ToBrep())
          Return b.Transform(xform)

        Case Else

          ' Similarity transforms modify this instance in place and return Me, along with the
          ' cached wires and meshes, so the previews need no rebuild.
          m_value.Transform(xform)
          If (m_wires IsNot Nothing) Then
            For Each wire In m_wires
              wire.Transform(xform)
            Next
          End If

          If (m_meshes IsNot Nothing) Then
            For Each mesh In m_meshes
              mesh.Transform(xform)
              ' A mirroring transform turns the cached meshes inside out, so their normals are
              ' flipped to keep shading correct.
              If (xform.SimilarityType = TransformSimilarityType.OrientationReversing) Then
                mesh.Flip(True, True, False)
              End If
            Next
          End If

          ' Transformed geometry no longer matches the document object, so the reference is
          ' dropped. This must happen before MyBase.ClearCaches: while still referenced, the base
          ' would discard the just-transformed m_value.
          ReferenceID = Guid.Empty
          MyBase.ClearCaches()
          Return Me

      End Select
    End Function

    ''' <summary>
    ''' Applies a spatial deformation to the underlying Extrusion object.
    ''' All GH_Goo classes that wrap around Rhino Geometry classes should implement this
    ''' function in a way that is consistent with what is happening to their underlying
    ''' Rhino Geometry object. This function will try to handle similarity Morphs
    ''' and maintain the goo in its original native type if possible. Only when the similarity
    ''' test fails will the goo contain a pure geometric object.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not (IsValid) Then Return Nothing
      ' Every morph goes through a Brep because an arbitrary deformation does not preserve an
      ' extrusion. The returned goo is a new GH_Brep.
      Dim gBrep As New GH_Brep(m_value.ToBrep())
      Return gBrep.Morph(xmorph)
    End Function

    ''' <summary>
    ''' By calling clear caches, we keep the user's world sane.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Caches are cleared first so previews of the previous value are not shown with the new one.
      ClearCaches()
      Return GH_Convert.ToGHExtrusion(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Attempt to extract an instance of T from this GH_Goo instance.
    ''' If you don't support casting to T, make sure you always return False.
    ''' This overload allows safe casting to supertypes of T.
    ''' </summary>
    ''' <param name="target">Target to deposit item into.</param>
    ''' <returns>True if the cast succeeded.</returns>
    ''' <since>5.0</since>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      If m_value Is Nothing Then Return False
      ' Only targets assignable from the type in GH_TypeLib.t_rc_extrusion succeed. They receive a
      ' DuplicateShallow result rather than m_value itself.
      If GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_extrusion) Then
        Dim obj As Object = m_value.DuplicateShallow()
        target = DirectCast(obj, Q)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Gets the value handed to script components.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function

    ''' <summary>
    ''' This serialization routine will allow the object to store a live
    ''' reference instead of an actual geometric object. Do not assume that
    ''' the live reference has been updated whenever write is called,
    ''' there is a function in the base class that can get the live
    ''' reference for you.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Both the reference id and the embedded geometry are written, so a reader can relink to the
      ' document object or fall back to the stored copy.
      writer.SetGuid("RefID", ReferenceID)
      GH_Convert.WriteCommonObject(Of Extrusion)(writer, m_value)
      Return True
    End Function

    ''' <summary>
    ''' This deserialization routine will allow the object to restore its
    ''' reference to a live object if it is still available. Often, the Read
    ''' function is called before scene, so you should never try to get a
    ''' live reference here. (That will happen later in PostProcess)
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' ClearCaches runs while the old ReferenceID is still set, so a referenced value is dropped
      ' along with the previews.
      ClearCaches()
      Value = Nothing
      ' Assigning through ReferenceID runs its setter, which disposes an ObjRef left over from
      ' before. A missing entry resets the instance to embedded.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then ReferenceID = Guid.Empty
      GH_Convert.ReadCommonObject(Of Extrusion)(reader, m_value)
      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Returns False only when there is no value. Otherwise it returns True with whatever id the
      ' document hands back.
      If m_value Is Nothing Then Return False

      obj_guid = doc.Objects.AddExtrusion(m_value, att)
      Return True

    End Function

#Region " Preview "

    Private Function CreatePreviewWires() As Boolean

      If m_value Is Nothing Then Return False
      ' A missing wireframe is cached as an empty array, so it is not recomputed on every redraw.
      ' The method then returns False.
      If m_wires Is Nothing Then m_wires = If(m_value.GetWireframe(), Array.Empty(Of Rhino.Geometry.Curve)())
      Return (m_wires.Length > 0)

    End Function

    ''' <summary>
    ''' The cache is not keyed by meshType or parameters, so whichever call fills it first decides
    ''' what later preview and render calls get until it is cleared.
    ''' </summary>
    Private Function CreatePreviewMeshes(meshType As MeshType, parameters As MeshingParameters) As Boolean
      If Not IsGeometryLoaded Then Return False
      If m_meshes Is Nothing Then
        ' The cache is set to an empty array before any attempt, so a failure is remembered and
        ' not retried every frame. With Nothing as parameters, no meshes are ever made.
        m_meshes = Array.Empty(Of Mesh)()
        If parameters IsNot Nothing Then

          'First try to get the rendermesh from the document
          If IsReferencedGeometry Then
            Using objRef As ObjRef = GetObjRef()
              Dim rhObj As RhinoObject = objRef.Object()
              If rhObj IsNot Nothing Then
                ' Existing document meshes are used if present; if none exist and none can be
                ' created, this fails without trying the extrusion itself.
                If rhObj.MeshCount(meshType, parameters) = 0 AndAlso
               rhObj.CreateMeshes(meshType, parameters, False) = 0 Then
                  Return False
                End If
                m_meshes = rhObj.GetMeshes(meshType)
              End If
            End Using
          End If

          ' This is the fallback for embedded geometry, or when the document object could not be
          ' found.
          If m_meshes.Length = 0 Then
            Dim mesh As Mesh = Mesh.CreateFromExtrusion(m_value, parameters)
            If mesh IsNot Nothing Then m_meshes = {mesh}
          End If

          'If we managed to create more than one mesh, join them all into one.
          If (m_meshes.Length > 1) Then
            ' Several meshes are appended into one, so drawing and render output handle a single
            ' mesh.
            Dim joinedMesh = New Mesh()
            joinedMesh.Append(m_meshes)
            m_meshes = {joinedMesh}
          End If

        End If
      End If
      ' Meshes with no faces do not count as success.
      Return m_meshes.Any(Function(x) x.Faces.Count > 0)
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Not IsGeometryLoaded Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(False)
      End Get
    End Property

    ''' <summary>
    ''' This overload handles wire display.
    ''' You should plan on drawing your preview objects via this method when
    ''' there are a large number of possible members.
    ''' </summary>
    ''' <param name="args"></param>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsGeometryLoaded Then Return

      Dim dp As DisplayPen = args.SurfacePen
      ' A zero-thickness pen means wires are hidden, so no wireframe is built.
      If dp.Thickness = 0 Then Return

      If CreatePreviewWires() Then
        For Each c In m_wires
          args.Pipeline.DrawCurve(c, dp)
        Next
      End If
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Not args.Pipeline.SupportsShading Then Return
      If Not CreatePreviewMeshes(MeshType.Preview, args.MeshingParameters) Then Return
      For Each m In m_meshes
        args.Pipeline.DrawMeshShaded(m, args.Material)
      Next
    End Sub

    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      ' With no caller parameters, the default meshing settings are used.
      Return If(CreatePreviewMeshes(MeshType.Preview, MeshingParameters.Default), m_meshes, Array.Empty(Of Mesh)())
    End Function

    Private m_wires() As Rhino.Geometry.Curve = Nothing
    Private m_meshes() As Rhino.Geometry.Mesh = Nothing

    ''' <summary>
    ''' Destroys all the wires that were used for preview display.
    ''' </summary>
    Private Sub DestroyPreviewWires()
      If m_wires IsNot Nothing Then
        For Each item In m_wires
          item.Dispose()
        Next
      End If
      m_wires = Nothing
    End Sub

    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If (m_meshes IsNot Nothing) Then
        ' For referenced geometry the meshes may come from the document object's own mesh set, so
        ' they are dropped without being disposed.
        If (Not IsReferencedGeometry) Then
          For Each mesh In m_meshes
            mesh.Dispose()
          Next
        End If
      End If
      m_meshes = Nothing
    End Sub

#End Region

#Region " Render "

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If CreatePreviewMeshes(MeshType.Render, args.MeshingParameters) Then
        args.AddGeometry(materialHint, m_meshes)
      End If
    End Sub

#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_ExtrusionProxy(Me)
    End Function

#End Region

#Region " Proxy "
    Public Class GH_ExtrusionProxy
      Inherits GH_GooProxy(Of GH_Extrusion)

      Public Sub New(Value As GH_Extrusion)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor is faded out while the user picks an object. Finally restores it even if
          ' picking throws.
          Instances.DocumentEditorFadeOut()
          Dim EG As GH_Extrusion = GH_ExtrusionGetter.GetExtrusion()
          If (EG IsNot Nothing) Then
            ' The id is assigned through the ReferenceID setter, so a stored ObjRef is kept for
            ' LoadGeometry only while it still names the same object.
            Owner.m_value = EG.m_value
            Owner.ReferenceID = EG.m_ref_id
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Text input is not supported; the value can only be set by picking.
        Return False
      End Function

      <System.ComponentModel.Category("Reference")>
      <System.ComponentModel.DisplayName("Object ID")>
      <System.ComponentModel.Description("Object ID of referenced Extrusion")>
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(ByVal Value As String)
          ' Only an already referenced extrusion can be relinked. Text that is not a valid GUID
          ' throws inside the Try and is ignored, which leaves the reference unchanged.
          If Owner.IsReferencedGeometry Then
            Try
              Dim g As New Guid(Value)
              Owner.ReferenceID = g
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Topology")>
      <System.ComponentModel.Description("Number of profiles")>
      Public ReadOnly Property ProfileCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.ProfileCount
        End Get
      End Property

      <System.ComponentModel.Category("Topology")>
      <System.ComponentModel.Description("Number of caps")>
      Public ReadOnly Property CapCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.CapCount
        End Get
      End Property

      <System.ComponentModel.Category("Topology")>
      <System.ComponentModel.Description("Solid (closed) Extrusion")>
      Public ReadOnly Property Solid As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property

      <System.ComponentModel.Category("Geometry")>
      <System.ComponentModel.Description("Added surface area of all faces")>
      Public ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          Dim mp = AreaMassProperties.Compute(Owner.Value.ToBrep)
          If mp Is Nothing Then Return "none"
          ' The absolute value is shown. For example, an area of 12.5 formats as "12.500" followed
          ' by the unit symbol and "²".
          Return String.Format("{0:0.000} {1}²", Math.Abs(mp.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <System.ComponentModel.Category("Geometry")>
      <System.ComponentModel.Description("Volume of closed extrusion")>
      Public ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          Dim b = Owner.Value.IsSolid
          ' Volume is computed only for a closed extrusion; for an open one it would not be
          ' meaningful.
          If Not b Then Return "Non-solid Extrusion"
          Dim mp = VolumeMassProperties.Compute(Owner.Value.ToBrep)
          If mp Is Nothing Then Return "none"
          Return String.Format("{0:0.000} {1}³", mp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

    End Class
#End Region

  End Class

End Namespace
