' Wraps a Rhino document object, meaning its geometry plus layer, visibility, display, drafting,
' render, URL and frame settings, as Grasshopper data that can be previewed, rendered, serialized
' and pushed back into a Rhino document. The nested Attributes class holds the values and
' normalizes incoming geometry. GH_ModelObject reads them through the shadowed Attribs property
' and exposes them read-only. Objects come in through Attributes.From, the CType operators or
' PreferredCast, and go out through BakeGeometry or the ModelContentEnabler, whose SubPushContent
' finds, adds, modifies or replaces the document object. GetGeometryContent fills the target
' ObjectAttributes through GetAttributesContent before any geometry is added, and that step pushes
' layers, display modes, linetypes, materials and page viewports, failing the whole push if one
' cannot be resolved.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Render

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports System.ComponentModel

Namespace Grasshopper.Rhinoceros.Model

  ''' <summary>
  ''' Sealed model content type whose state lives entirely in a GH_ModelObject.Attributes instance
  ''' held by the base class. It implements the preview, render, bake and push interfaces by
  ''' delegating to the wrapped geometry goo when that goo supports them.
  ''' </summary>
  <TypeName("Model Object")>
  <TypeDescription("Rhino model object")>
  Public NotInheritable Class GH_ModelObject
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_RenderAwareData

#Region "Sub-classes"

    ''' <summary>
    ''' Value bag for one model object. Every setting is optional: a Nothing field means the setting
    ''' is not specified, and push code leaves the matching Rhino attribute as the target already
    ''' has it.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Parameterless so it can be used with object initializers, as From and PreferredCast do,
      ''' and as the shared default instance.
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Builds a multi-line summary from the sections that are set. Each part is prefixed with two
      ''' spaces, and parts that are empty or whitespace are dropped. With only a layer named
      ''' "Walls" and a URL set, the result has the two lines "  Layer = Walls" and "  URL = …".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim parts As New List(Of String)
        If Layer IsNot Nothing Then parts.Add($"Layer = {Layer.DisplayName}")
        If Visibility IsNot Nothing Then parts.Add($"{Visibility.ToDetails()}")
        If Display IsNot Nothing Then parts.Add($"{Display.ToDetails()}")
        If Drafting IsNot Nothing Then parts.Add($"{Drafting.ToDetails()}")
        If Render IsNot Nothing Then parts.Add($"{Render.ToDetails()}")
        If Url IsNot Nothing Then parts.Add($"URL = {Url}")
        Return String.Join(Environment.NewLine, parts.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      ''' <summary>
      ''' Combines the base hash with structural hashes of the same fields that Equals compares, so
      ''' equal attribute sets produce equal hashes.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(Frame) Xor
          comparer.GetHashCode(Url) Xor
          comparer.GetHashCode(Layer) Xor
          comparer.GetHashCode(Visibility) Xor
          comparer.GetHashCode(Display) Xor
          comparer.GetHashCode(Drafting) Xor
          comparer.GetHashCode(Render)
      End Function

      ''' <summary>
      ''' Routes untyped comparisons to the typed overload; any object that is not a
      ''' GH_ModelObject.Attributes arrives there as Nothing.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, GH_ModelObject.Attributes))
      End Function

      ''' <summary>
      ''' Base fields must match first, then each optional section, compared structurally through
      ''' StructuralEqualityComparer so nested structures are compared by content.
      ''' </summary>
      Public Overloads Function Equals(other As GH_ModelObject.Attributes) As Boolean
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(DirectCast(other, GH_ModelComponentContent.Attributes)) AndAlso
        comparer.Equals(Frame, other.Frame) AndAlso
        comparer.Equals(Url, other.Url) AndAlso
        comparer.Equals(Layer, other.Layer) AndAlso
        comparer.Equals(Visibility, other.Visibility) AndAlso
        comparer.Equals(Display, other.Display) AndAlso
        comparer.Equals(Drafting, other.Drafting) AndAlso
        comparer.Equals(Render, other.Render)
      End Function

#Region "Properties"

      ''' <summary>
      ''' Holds the normalized geometry. Assignments go through the setter below, which converts
      ''' boxes and planes into other goo types and detaches geometry from document objects.
      ''' </summary>
      Private _Geometry As IGH_GeometricGoo
      Public Property Geometry As IGH_GeometricGoo
        Get
          Return _Geometry
        End Get
        Set(value As IGH_GeometricGoo)

          ' Goo that can carry an object reference is kept as given. If it currently refers to a
          ' document object, a duplicate is stored instead and its ReferenceID is cleared, so the
          ' attributes own standalone geometry.
          If TypeOf value Is IGH_GeometricGooWithObjRef Then
            _Geometry = value
            If _Geometry.IsReferencedGeometry Then
              _Geometry = _Geometry.DuplicateGeometry()
              _Geometry.ReferenceID = Guid.Empty
            End If

          ElseIf TypeOf value Is GH_Box Then
            ' Handle degenerate geometry and optimize nice cases

            Dim boxValue = DirectCast(value, GH_Box).Value
            ' An invalid box leaves the previously stored geometry unchanged.
            If Not boxValue.IsValid Then Return

            ' A box interval that is a singleton means the box has no extent along that axis. The
            ' number of collapsed axes picks the result: three gives a point, two a line, one a
            ' planar surface, and none a closed brep.
            Dim p = boxValue.X.IsSingleton, l = boxValue.Y.IsSingleton, r = boxValue.Z.IsSingleton
            If p AndAlso l AndAlso r Then ' Point
              ' All three axes are collapsed, so the box is a single location, stored as a
              ' GH_Point.
              _Geometry = New GH_Point(boxValue.PointAt(boxValue.X.Mid, boxValue.Y.Mid, boxValue.Z.Mid))
              Return
            ElseIf (p AndAlso l) OrElse (l AndAlso r) OrElse (r AndAlso p) Then ' Curve
              ' Exactly one axis still has extent. The line runs across the box along that axis,
              ' from parameter 0 to 1, at 0.5 on the other two, and its curve domain is set to
              ' that axis interval. For X = [0, 10] with Y and Z collapsed, the result is a line
              ' along X whose domain is [0, 10].
              Dim c As LineCurve = Nothing
              If Not p Then
                c = New LineCurve(New Line(boxValue.PointAt(0.0, 0.5, 0.5), boxValue.PointAt(1.0, 0.5, 0.5))) With {.Domain = boxValue.X}
              ElseIf Not l Then
                c = New LineCurve(New Line(boxValue.PointAt(0.5, 0.0, 0.5), boxValue.PointAt(0.5, 1.0, 0.5))) With {.Domain = boxValue.Y}
              ElseIf Not r Then
                c = New LineCurve(New Line(boxValue.PointAt(0.5, 0.5, 0.0), boxValue.PointAt(0.5, 0.5, 1.0))) With {.Domain = boxValue.Z}
              End If
              _Geometry = New GH_Curve(c)
              Return
            ElseIf p OrElse l OrElse r Then ' Surface
              ' One axis is collapsed. The surface lies in the plane through that axis's midpoint,
              ' spanned by the other two box axes over their intervals. For X = [3, 3], the plane
              ' sits at 3 along the box X axis and spans the Y and Z intervals.
              Dim pl = boxValue.Plane, sf As PlaneSurface = Nothing
              If p Then
                sf = New PlaneSurface(New Plane(pl.PointAt(boxValue.X.Mid, 0.0, 0.0), pl.YAxis, pl.ZAxis), boxValue.Y, boxValue.Z)
              ElseIf l Then
                sf = New PlaneSurface(New Plane(pl.PointAt(0.0, boxValue.Y.Mid, 0.0), pl.ZAxis, pl.XAxis), boxValue.Z, boxValue.X)
              ElseIf r Then
                sf = New PlaneSurface(New Plane(pl.PointAt(0.0, 0.0, boxValue.Z.Mid), pl.XAxis, pl.YAxis), boxValue.X, boxValue.Y)
              End If
              _Geometry = New GH_Surface(sf)
              Return
            Else ' Attempt brep conversion
              ' Builds the six faces of the box as planar surfaces at the interval starts and
              ' ends, with each face's axis pair ordered to set its orientation, then joins them
              ' with the fixed tolerance passed here.
              Dim pl = boxValue.Plane, jn = Brep.JoinBreps({
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(0.0, 0.0, boxValue.Z.T0), pl.YAxis, pl.XAxis), boxValue.Y, boxValue.X)),
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(0.0, boxValue.Y.T0, 0.0), pl.XAxis, pl.ZAxis), boxValue.X, boxValue.Z)),
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(boxValue.X.T0, 0.0, 0.0), pl.ZAxis, pl.YAxis), boxValue.Z, boxValue.Y)),
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(boxValue.X.T1, 0.0, 0.0), pl.YAxis, pl.ZAxis), boxValue.Y, boxValue.Z)),
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(0.0, boxValue.Y.T1, 0.0), pl.ZAxis, pl.XAxis), boxValue.Z, boxValue.X)),
                Brep.CreateFromSurface(New PlaneSurface(New Plane(pl.PointAt(0.0, 0.0, boxValue.Z.T1), pl.XAxis, pl.YAxis), boxValue.X, boxValue.Y))
              }, 2.3283064365386963E-10)
              ' Only a join that yields a single brep is stored. Any other result leaves the
              ' previous geometry in place.
              If jn.Length = 1 Then
                _Geometry = New GH_Brep(jn.First)
                Return
              End If
            End If

          ElseIf TypeOf value Is GH_Plane Then
            ' Make sure that all our goo are GH_ModelXXX converted
            _Geometry = New GH_InstanceReference(
                Transform.PlaneToPlane(Plane.WorldXY,
                  DirectCast(value, GH_Plane).Value
                )) With {.InstanceDefinition = GH_ModelInstanceDefinition.Plane}
            ' A plane is stored as an instance reference to the shared plane definition,
            ' transformed from world XY onto the given plane, so it can be pushed as document
            ' geometry.
            Return

          ElseIf value IsNot Nothing Then
            ' Other goo is converted through its GeometryBase form. A failed CastTo falls back to
            ' converting its script variable.
            Dim internalGeo As GeometryBase = Nothing
            If Not value.CastTo(internalGeo) Then
              internalGeo = GH_Convert.ToGeometryBase(value.ScriptVariable())
            End If

            Dim geo = Grasshopper.Kernel.GH_Convert.ToGeometricGoo(internalGeo)
            ' Input that cannot become document geometry is rejected with an exception rather than
            ' stored.
            If geo Is Nothing Then
              Throw New InvalidCastException($"{value.TypeName} is not a valid model geometry.")
            End If
            _Geometry = geo
            ' Converted geometry never keeps a document reference.
            _Geometry.ReferenceID = Guid.Empty
            Return

          Else
            ' Assigning Nothing clears the geometry. Nothing passed to the box branch is
            ' impossible here, since the TypeOf tests fail for Nothing.
            _Geometry = Nothing
          End If
        End Set
      End Property

      ''' <summary>
      ''' Optional object frame. A Nothing value leaves the target object's frame untouched when
      ''' pushing.
      ''' </summary>
      Private _Frame As Plane?
      Public Property Frame As Plane?
        Get
          Return _Frame
        End Get
        Set(value As Plane?)
          _Frame = value
        End Set
      End Property

      Private _Url As String
      Public Property Url As String
        Get
          Return _Url
        End Get
        Set(value As String)
          _Url = value
        End Set
      End Property

      Private _Layer As GH_ModelLayer
      Public Property Layer As GH_ModelLayer
        Get
          Return _Layer
        End Get
        Set(value As GH_ModelLayer)
          _Layer = value
        End Set
      End Property

      Private _Visibility As GH_ObjectVisibility
      Public Property Visibility As GH_ObjectVisibility
        Get
          Return _Visibility
        End Get
        Set(value As GH_ObjectVisibility)
          _Visibility = value
        End Set
      End Property

      Private _Display As GH_ObjectDisplay
      Public Property Display As GH_ObjectDisplay
        Get
          Return CType(_Display, GH_ObjectDisplay)
        End Get
        Set(value As GH_ObjectDisplay)
          _Display = value
        End Set
      End Property

      Private _Drafting As GH_ObjectDrafting
      Public Property Drafting As GH_ObjectDrafting
        Get
          Return CType(_Drafting, GH_ObjectDrafting)
        End Get
        Set(value As GH_ObjectDrafting)
          _Drafting = value
        End Set
      End Property

      Private _Render As GH_ObjectRender
      Public Property Render As GH_ObjectRender
        Get
          Return CType(_Render, GH_ObjectRender)
        End Get
        Set(value As GH_ObjectRender)
          _Render = value
        End Set
      End Property

#End Region

#Region "Casting"

      ''' <summary>
      ''' Converting attributes back to model data wraps this instance in a new GH_ModelObject.
      ''' </summary>
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelObject(Me)
      End Function

      ''' <summary>
      ''' Reads the object frame from the Rhino attributes. When that plane is invalid, the
      ''' structure's default value is returned, and From tests IsValid again before storing it.
      ''' </summary>
      Private Shared Function GetObjectFrame(rhinoObject As RhinoObject) As Plane
        Dim rhinoFrame = rhinoObject.Attributes.ObjectFrame() 'This gives you a valid plane even if you haven't explicity changed or set the frame
        If Not rhinoFrame.IsValid Then
          Return Nothing
        End If
        Return rhinoFrame
      End Function

      ''' <summary>
      ''' Builds attributes from a live Rhino object. The object's own document takes precedence
      ''' over the optional argument, and one of the two must be present. A Nothing object yields
      ''' Nothing.
      ''' </summary>
      Friend Shared Function From(rhinoObject As RhinoObject, Optional document As RhinoDoc = Nothing) As GH_ModelObject.Attributes
        If rhinoObject Is Nothing Then Return Nothing
        document = If(rhinoObject.Document, document)
        If document Is Nothing Then Throw New InvalidCastException("Input object has no Document")
        Dim objAttributes = rhinoObject.Attributes
        Dim objFrame = GetObjectFrame(rhinoObject)
        ' _Geometry is assigned directly, so the setter's duplication and ReferenceID clearing do
        ' not run on the geometry read from the object.
        Dim result = New GH_ModelObject.Attributes With {
          .Path = objAttributes.Name,
          .UserText = If(objAttributes.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(objAttributes.GetUserStrings())),
          .Url = objAttributes.Url,
          ._Geometry = GH_Convert.ObjRefToGeometry(New ObjRef(rhinoObject)),
          .Frame = If(objFrame.IsValid, New Plane?(objFrame), Nothing),
          .Layer = GH_ModelLayer.FromIndex(document, objAttributes.LayerIndex),
          .Visibility = GH_ObjectVisibility.ExtractFrom(objAttributes, document),
          .Display = GH_ObjectDisplay.ExtractFrom(objAttributes),
          .Drafting = GH_ObjectDrafting.ExtractFrom(objAttributes, document),
          .Render = GH_ObjectRender.ExtractFrom(objAttributes, document)
        }
        ' Extended attributes stored in the object's user dictionary are copied after
        ' construction, so they are layered onto the values set above.
        GH_ModelContent.ExtractExtendedAttributesFrom(objAttributes.UserDictionary, result)
        Return result
      End Function

      ''' <summary>
      ''' Base data is written first, and a base failure stops the write. The keys here must match
      ''' those read in ReadData.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        GH_ModelData.Write(writer, "Geometry", Geometry)
        GH_ModelData.Write(writer, "Frame", Frame)
        GH_ModelData.Write(writer, "Layer", Layer)
        GH_ModelData.Write(writer, "Visibility", Visibility)
        GH_ModelData.Write(writer, "Display", Display)
        GH_ModelData.Write(writer, "Drafting", Drafting)
        GH_ModelData.Write(writer, "Render", Render)
        GH_ModelData.Write(writer, "Url", Url)
        Return True
      End Function

      ''' <summary>
      ''' Reads in the same order and with the same keys as WriteData, after the base data has been
      ''' read successfully.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        GH_ModelData.Read(reader, "Geometry", Geometry)
        GH_ModelData.Read(reader, "Frame", Frame)
        GH_ModelData.Read(reader, "Layer", Layer)
        GH_ModelData.Read(reader, "Visibility", Visibility)
        GH_ModelData.Read(reader, "Display", Display)
        GH_ModelData.Read(reader, "Drafting", Drafting)
        GH_ModelData.Read(reader, "Render", Render)
        GH_ModelData.Read(reader, "Url", Url)
        Return True
      End Function

#End Region

    End Class

#End Region

#Region "Members"

    ''' <summary>
    ''' Shared instance used by constructors that have no attributes of their own. ToAttributes
    ''' clones, so callers receive a copy.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As GH_ModelObject.Attributes = New GH_ModelObject.Attributes()

    ''' <summary>
    ''' Returns a clone so callers can edit attributes without changing this object or the shared
    ''' defaults.
    ''' </summary>
    Public Function ToAttributes() As GH_ModelObject.Attributes
      Return CType(Attribs.Clone(), GH_ModelObject.Attributes)
    End Function

    ''' <summary>
    ''' Typed view of the base class attributes. The cast assumes the base always holds a
    ''' GH_ModelObject.Attributes.
    ''' </summary>
    Protected Shadows Property Attribs As GH_ModelObject.Attributes
      Get
        Return DirectCast(MyBase.Attribs, GH_ModelObject.Attributes)
      End Get
      Set(value As GH_ModelObject.Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Lets attributes be returned where a GH_ModelObject is expected, as PreferredCast and the
    ''' RhinoObject operator do. Nothing maps to Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As GH_ModelObject.Attributes) As GH_ModelObject
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelObject(attributes)
    End Operator
    ''' <summary>
    ''' Deleted objects and reference objects convert to Nothing rather than to model data.
    ''' </summary>
    Public Shared Widening Operator CType([object] As RhinoObject) As GH_ModelObject
      If [object] Is Nothing Then Return Nothing
      If [object].IsDeleted Then Return Nothing
      If [object].IsReference Then Return Nothing
      Dim doc = [object].Document
      ' From throws when the object has no document, because no fallback document is passed here.
      Dim attr As GH_ModelObject.Attributes = GH_ModelObject.Attributes.From([object], Nothing)
      If doc IsNot Nothing Then
        attr.Id = [object].Id
      End If
      ' Returned through the attributes-to-object operator above.
      Return attr
    End Operator

#End Region

#Region "Static helpers"
    ''' <summary>
    ''' Takes the geometry's own plane when the secondary plane conversion succeeds. Otherwise it
    ''' uses a world-Z plane at the bounding box centre, and fails only when the box is invalid.
    ''' </summary>
    Private Shared Function TryGetPlane(geo As IGH_GeometricGoo, ByRef result As Plane) As Boolean
      If GH_Convert.ToPlane_Secondary(geo, result) Then
        Return True
      End If
      Dim bbox = geo.Boundingbox
      If Not bbox.IsValid Then
        Return False
      End If
      result = New Plane(bbox.Center, Vector3d.ZAxis)
      Return True
    End Function

    ''' <summary>
    ''' Builds an oriented box around the geometry by measuring its bounding box in the coordinates
    ''' of the plane from TryGetPlane.
    ''' </summary>
    Private Shared Function TryGetBox(geo As IGH_GeometricGoo, ByRef result As Box) As Boolean
      Dim basePlane As Plane = Plane.Unset
      If Not TryGetPlane(geo, basePlane) Then
        Return False
      End If
      Dim bbox = geo.GetBoundingBox(Transform.ChangeBasis(Plane.WorldXY, basePlane))
      If Not bbox.IsValid Then
        Return False
      End If
      result = New Box(basePlane,
                    New Interval(bbox.Min.X, bbox.Max.X),
                    New Interval(bbox.Min.Y, bbox.Max.Y),
                    New Interval(bbox.Min.Z, bbox.Max.Z))
      Return True
    End Function

    ''' <summary>
    ''' The generic content conversion is tried first. Geometric goo is then resolved in three ways:
    ''' through its ObjRef to the live document object, through its ReferenceID in the active
    ''' document, or as fresh unreferenced geometry.
    ''' </summary>
    Public Shared Function PreferredCast([source] As Object) As GH_ModelObject
      Dim modelObject = GH_ModelContent.PreferredCast(Of GH_ModelObject.Attributes, GH_ModelObject)([source])
      If modelObject IsNot Nothing Then Return modelObject

      If GetType(IGH_GeometricGoo).IsAssignableFrom([source].GetType()) Then
        Dim objectRef = TryCast([source], IGH_GeometricGooWithObjRef)?.GetObjRef()
        If objectRef IsNot Nothing Then
          Using objectRef
            ' The ObjRef is disposed after the conversion. The RhinoObject operator returns
            ' Nothing for deleted or reference objects.
            Return CType(objectRef.Object(), GH_ModelObject)
          End Using
        Else
          Dim geo = DirectCast([source], IGH_GeometricGoo)
          If geo.IsReferencedGeometry Then
            ' Referenced goo without an ObjRef can only be resolved against the active Rhino
            ' document, so there is no result without one.
            Dim doc = Instances.ActiveRhinoDoc
            If doc Is Nothing Then Return Nothing
            Return doc.Objects.FindId(geo.ReferenceID)
          Else
            ' The Geometry setter normalizes the goo, which may turn a box or plane into another
            ' goo type.
            Return New GH_ModelObject.Attributes With {.Geometry = geo}
          End If
        End If
      End If

      Return Nothing
    End Function
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Uses the shared default attributes, so a new instance has no geometry and is not valid.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As GH_ModelObject.Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Reads everything from the Rhino object through Attributes.From, which throws if the object
    ''' has no document.
    ''' </summary>
    Public Sub New(rhinoObject As RhinoObject)
      MyBase.New(GH_ModelObject.Attributes.From(rhinoObject, Nothing))
    End Sub
    ''' <summary>
    ''' Identifies existing document content by document and id while carrying only default
    ''' attributes.
    ''' </summary>
    Public Sub New(doc As RhinoDoc, guid As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, guid))
    End Sub

#End Region

#Region "Properites"
    ''' <summary>
    ''' Prefixes the geometry goo's type name. A curve, for example, gives "Model Curve". Without
    ''' geometry the base name is used.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        If Attribs.Geometry Is Nothing Then Return MyBase.TypeName
        Return $"Model {Attribs.Geometry.TypeName}"
      End Get
    End Property

    ''' <summary>
    ''' Valid only when geometry exists and that geometry reports itself valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Attribs.Geometry IsNot Nothing AndAlso
               Attribs.Geometry.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Base reasons take precedence. After them, a missing geometry is reported, and then the
    ''' geometry's own reason.
    ''' </summary>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim reason = MyBase.IsValidWhyNot
        If Not String.IsNullOrEmpty(reason) Then Return reason
        Dim geo = Me.Attribs.Geometry
        If geo Is Nothing Then Return $"{TypeName} has no geometry."
        Return geo.IsValidWhyNot
      End Get
    End Property

    ''' <summary>
    ''' Maps the exact goo type to a Rhino object type, because Select Case compares Type objects
    ''' for equality. Goo subclasses therefore fall to Case Else, where annotation goo is recognised
    ''' by TypeOf and everything else becomes Phantom.
    ''' </summary>
    Public ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
      Get
        Dim geo = Me.Attribs.Geometry
        If geo Is Nothing Then Return Rhino.DocObjects.ObjectType.None
        Select Case geo.GetType()
          Case GetType(GH_Point)
            Return Rhino.DocObjects.ObjectType.Point
          Case GetType(GH_PointCloud)
            Return Rhino.DocObjects.ObjectType.PointSet
          Case GetType(GH_Curve)
            Return Rhino.DocObjects.ObjectType.Curve
          Case GetType(GH_Surface)
            Return Rhino.DocObjects.ObjectType.Surface
          Case GetType(GH_Brep)
            Return Rhino.DocObjects.ObjectType.Brep
          Case GetType(GH_Mesh)
            Return Rhino.DocObjects.ObjectType.Mesh
          Case GetType(GH_InstanceReference)
            Return Rhino.DocObjects.ObjectType.InstanceReference
          Case GetType(GH_TextDot)
            Return Rhino.DocObjects.ObjectType.TextDot
          Case GetType(GH_DetailView)
            Return Rhino.DocObjects.ObjectType.Detail
          Case GetType(GH_Hatch)
            Return Rhino.DocObjects.ObjectType.Hatch
          Case GetType(GH_SubD)
            Return Rhino.DocObjects.ObjectType.SubD
          Case GetType(GH_Extrusion)
            Return Rhino.DocObjects.ObjectType.Extrusion
          Case Else
            If TypeOf geo Is GH_AnnotationBase Then Return Rhino.DocObjects.ObjectType.Annotation
            Return Rhino.DocObjects.ObjectType.Phantom
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Returns a fresh goo built from the stored goo's script variable, so callers get new wrappers
    ''' rather than the stored instance.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Try
          ' Instance references, hatches and annotations carry their definition, pattern or style
          ' across to the new wrapper.
          Select Case ObjectType
            Case ObjectType.None : Return Nothing
            Case ObjectType.Point : Return New GH_Point(DirectCast(Attribs.Geometry.ScriptVariable(), Point3d))
            Case ObjectType.PointSet : Return New GH_PointCloud(DirectCast(Attribs.Geometry.ScriptVariable(), PointCloud))
            Case ObjectType.Curve : Return New GH_Curve(DirectCast(Attribs.Geometry.ScriptVariable(), Rhino.Geometry.Curve))
            ' GH_Surface is rebuilt from the Brep held in its script variable.
            Case ObjectType.Surface : Return New GH_Surface(DirectCast(Attribs.Geometry.ScriptVariable(), Rhino.Geometry.Brep))
            Case ObjectType.Extrusion : Return New GH_Extrusion(DirectCast(Attribs.Geometry.ScriptVariable(), Extrusion))
            Case ObjectType.Brep : Return New GH_Brep(DirectCast(Attribs.Geometry.ScriptVariable(), Rhino.Geometry.Brep))
            Case ObjectType.SubD : Return New GH_SubD(DirectCast(Attribs.Geometry.ScriptVariable(), SubD))
            Case ObjectType.Mesh : Return New GH_Mesh(DirectCast(Attribs.Geometry.ScriptVariable(), Rhino.Geometry.Mesh))
            Case ObjectType.InstanceReference : Return New GH_InstanceReference(DirectCast(Attribs.Geometry.ScriptVariable(), InstanceReferenceGeometry), CType(Attribs.Geometry, GH_InstanceReference).InstanceDefinition)
            Case ObjectType.Hatch : Return New GH_Hatch(DirectCast(Attribs.Geometry.ScriptVariable(), Rhino.Geometry.Hatch), CType(Attribs.Geometry, GH_Hatch).Pattern)
            Case ObjectType.TextDot : Return New GH_TextDot(DirectCast(Attribs.Geometry.ScriptVariable(), TextDot))
            Case ObjectType.Detail : Return New GH_DetailView(DirectCast(Attribs.Geometry.ScriptVariable(), DetailView))
            Case ObjectType.Annotation
              Dim annotation = CType(Attribs.Geometry, GH_AnnotationBase)
              If TypeOf annotation Is GH_Leader Then Return New GH_Leader(DirectCast(Attribs.Geometry.ScriptVariable(), Leader), annotation.Style)
              If TypeOf annotation Is GH_TextEntity Then Return New GH_TextEntity(DirectCast(Attribs.Geometry.ScriptVariable(), TextEntity), annotation.Style)
              If TypeOf annotation Is GH_LinearDimension Then Return New GH_LinearDimension(DirectCast(Attribs.Geometry.ScriptVariable(), LinearDimension), annotation.Style)
              If TypeOf annotation Is GH_AngularDimension Then Return New GH_AngularDimension(DirectCast(Attribs.Geometry.ScriptVariable(), AngularDimension), annotation.Style)
              If TypeOf annotation Is GH_RadialDimension Then Return New GH_RadialDimension(DirectCast(Attribs.Geometry.ScriptVariable(), RadialDimension), annotation.Style)
              If TypeOf annotation Is GH_OrdinateDimension Then Return New GH_OrdinateDimension(DirectCast(Attribs.Geometry.ScriptVariable(), OrdinateDimension), annotation.Style)
              If TypeOf annotation Is GH_Centermark Then Return New GH_Centermark(DirectCast(Attribs.Geometry.ScriptVariable(), Centermark), annotation.Style)
              Return Nothing
            ' Unlisted goo types, including Phantom, are recreated through a constructor taking
            ' the script variable. If no such constructor exists, the exception is caught.
            Case Else : Return TryCast(Activator.CreateInstance(Attribs.Geometry.GetType(), Attribs.Geometry.ScriptVariable()), IGH_GeometricGoo)
          End Select
        Catch
          ' Any failing cast or constructor yields Nothing instead of an exception.
          Return Nothing
        End Try
      End Get
    End Property

    '''<summary>Retrieves the layer for this model object.</summary>
    Public ReadOnly Property Layer As GH_ModelLayer
      Get
        Return Attribs.Layer
      End Get
    End Property

    '''<summary>Retrieves the visibility for this model object.</summary>
    Public ReadOnly Property Visibility As GH_ObjectVisibility
      Get
        Return Attribs.Visibility
      End Get
    End Property

    '''<summary>Retrieves the display settings for this model object.</summary>
    Public ReadOnly Property Display As GH_ObjectDisplay
      Get
        Return Attribs.Display
      End Get
    End Property

    '''<summary>Retrieves the drafting settings for this model object.</summary>
    Public ReadOnly Property Drafting As GH_ObjectDrafting
      Get
        Return Attribs.Drafting
      End Get
    End Property

    '''<summary>Retrieves the render settings for this model object.</summary>
    Public ReadOnly Property Render As GH_ObjectRender
      Get
        Return Attribs.Render
      End Get
    End Property

    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property Frame As Plane?
      Get
        Return Attribs.Frame
      End Get
    End Property

    ''' <summary>
    ''' Empty box when there is no geometry. Otherwise the geometry's box under the given transform.
    ''' </summary>
    Public Function GetBoundingBox(xform As Transform) As BoundingBox
      If Me.Attribs.Geometry Is Nothing Then
        Return BoundingBox.Empty
      End If
      Return Me.Attribs.Geometry.GetBoundingBox(xform)
    End Function

    Public ReadOnly Property BoundingBox As BoundingBox
      Get
        If Me.Attribs.Geometry Is Nothing Then
          Return BoundingBox.Empty
        End If
        Return Me.Attribs.Geometry.Boundingbox
      End Get
    End Property
#End Region


    ''' <summary>
    ''' Shared mask of document object types. The value is used as given.
    ''' </summary>
    Public Shared Property ObjectTypeMask As Rhino.DocObjects.ObjectType = CType(1074082367, Rhino.DocObjects.ObjectType)

    ''' <summary>
    ''' Clears the geometry's caches before unloading referenced data.
    ''' </summary>
    Protected Sub ClearCaches()
      If Attribs.Geometry IsNot Nothing Then
        Attribs.Geometry.ClearCaches()
      End If
      UnloadReferencedData()
    End Sub

#Region "Display"

    ''' <summary>
    ''' Objects assigned to a page-space viewport give an empty clipping box and are not drawn. Only
    ''' objects with no viewport or with the model-space viewport delegate to their geometry's
    ''' preview.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = GH_ModelViewport.ModelSpace.Id Then
          Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
          If preview IsNot Nothing Then Return preview.ClippingBox
        End If
        Return BoundingBox.Empty
      End Get
    End Property

    ''' <summary>
    ''' Same viewport rule as ClippingBox. Geometry without preview support draws nothing.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = GH_ModelViewport.ModelSpace.Id Then
        Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
        If preview IsNot Nothing Then
          preview.DrawViewportWires(args)
        End If
      End If
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = GH_ModelViewport.ModelSpace.Id Then
        Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
        If preview IsNot Nothing Then
          preview.DrawViewportMeshes(args)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Render meshes come only from geometry goo that supports rendering. Other geometry adds
    ''' nothing.
    ''' </summary>
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If TypeOf Attribs.Geometry Is IGH_RenderAwareData Then
        DirectCast(Attribs.Geometry, IGH_RenderAwareData).AppendRenderGeometry(args, material)
      End If
    End Sub

#End Region

#Region "RhinoObject Baking"

    ''' <summary>
    ''' Baking runs one of two paths. Push-aware geometry goes through the full push pipeline and
    ''' reports its id as a string. Other bake-aware geometry gets its attributes filled by
    ''' GetAttributesContent and then bakes itself. An invalid object is baked only if the user
    ''' setting allows it.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Attribs.Geometry Is Nothing Then Return False
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, att)
      If TypeOf Attribs.Geometry Is IGH_PushAwareContentGeometry Then
        Dim modelId As String = Nothing
        If Not ModelContentExtension.PushContent(Me, context, modelId) Then
          Return False
        End If
        ' An id string that does not parse leaves obj_guid empty, and the check below then reports
        ' failure.
        Guid.TryParse(modelId, obj_guid)
      Else
        Dim bakeAware = TryCast(Attribs.Geometry, IGH_BakeAwareData)
        If bakeAware Is Nothing Then Return False
        If Not GetAttributesContent(context) Then Return False
        If Not bakeAware.BakeGeometry(context.Target, context.Attributes, obj_guid) Then Return False
      End If
      ' Success requires a non-empty resulting object id.
      Return obj_guid <> Guid.Empty
    End Function

#End Region

#Region "ModelContent"
    ''' <summary>
    ''' Instance references, annotations and hatches name a definition, style or pattern, and its
    ''' path is shown in tooltips and strings. Other geometry has none.
    ''' </summary>
    Private Function GetStylePath() As ModelContentName
      Dim geo = Attribs.Geometry
      If TypeOf geo Is GH_InstanceReference Then
        Return DirectCast(geo, GH_InstanceReference).InstanceDefinition?.Path
      ElseIf TypeOf geo Is GH_AnnotationBase Then
        Return DirectCast(geo, GH_AnnotationBase).Style?.Path
      ElseIf TypeOf geo Is GH_Hatch Then
        Return DirectCast(geo, GH_Hatch).Pattern?.Path
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Joins the type name, the style path and the model path with " : ", skipping parts that are
    ''' empty.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim tooltip = TypeName

      Dim stylePath = GetStylePath()
      If Not stylePath.IsDefaultOrEmpty Then tooltip &= $" : {stylePath}"

      Dim modelPath = Path
      If Not modelPath.IsDefaultOrEmpty Then tooltip &= $" : {modelPath}"

      Return tooltip
    End Function

    ''' <summary>
    ''' Like TooltipString, but falls back to the object name when there is no path, and appends the
    ''' first eight characters of the Id in braces with an ellipsis when a non-empty Id is set.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim str = TypeName

      Dim stylePath = GetStylePath()
      If Not stylePath.IsDefaultOrEmpty Then str &= $" : {stylePath}"

      Dim modelPath = Path
      If Not modelPath.IsDefaultOrEmpty Then
        str &= $" : {modelPath}"
      ElseIf Not String.IsNullOrWhiteSpace(Name) Then
        str &= $" : {Name}"
      End If

      If Id.HasValue AndAlso Id.Value <> Guid.Empty Then
        str &= $" : {{{Id.Value.ToString("D").Substring(0, 8)}…}}"
      End If

      Return str
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' One enabler instance is shared by all GH_ModelObject values.
    ''' </summary>
    Friend Shared ReadOnly Property SharedContentEnabler As ModelContentEnabler = New ModelContentEnabler()
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelObject)
      ''' <summary>
      ''' Finds, adds or updates the document object, according to the Find, Add and Modify
      ''' permission flags. The id comes from the content's Id if set, else from the context
      ''' attributes. On success externalId is the final object id. When an object is found but
      ''' Modify is not allowed, its id is returned unchanged.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelObject, context As PushContentContext, ByRef [externalId] As String) As Boolean
        externalId = Nothing

        Dim findExisting = CType(context.Permisions, PushContentPermissions).HasFlag(PushContentPermissions.Find)
        Dim allowAdd = CType(context.Permisions, PushContentPermissions).HasFlag(PushContentPermissions.Add)
        Dim allowModify = CType(context.Permisions, PushContentPermissions).HasFlag(PushContentPermissions.Modify)

        Dim oldObject As RhinoObject = Nothing
        Dim objectId As Guid = If(modelContent.Id, context.Attributes.ObjectId)
        If findExisting Then
          oldObject = context.Target.Objects.FindId(objectId)
          If oldObject IsNot Nothing Then
            ' Starts from a copy of the existing object's attributes, so settings the model object
            ' leaves unspecified keep their current document values.
            context = context.Content(context.Target, oldObject.Attributes.Duplicate())
          End If
        End If

        If allowAdd OrElse allowModify Then
          Dim geo As GeometryBase = Nothing
          ' Fills context.Attributes and produces the geometry. The Using block disposes the
          ' geometry after it has been added or replaced.
          If Not modelContent.GetGeometryContent(context, geo) Then Return False

          Using geo
            If oldObject Is Nothing Then
              ' Reached when no existing object was found. Creating one needs Add, even if Modify
              ' is allowed.
              If Not CType(context.Permisions, PushContentPermissions).HasFlag(PushContentPermissions.Add) Then
                Return False
              End If

              If Not geo.IsValid Then
                Return False
              End If

              ' The tracking key is written into the attributes before adding, so the new object
              ' is recognised as tracked content.
              TrackContent(context.Attributes, context.TrackingId)
              objectId = context.Target.Objects.Add(geo, context.Attributes)
            Else
              If allowModify Then
                If Not geo.IsValid Then
                  ' Invalid replacement geometry removes the existing object and the push fails.
                  context.Target.Objects.Delete(oldObject, True, True)
                  Return False
                End If
                ' Block definition objects may only be updated in model space with no viewport,
                ' and they keep their mode. A normal object can never be turned into one.
                If oldObject.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                  If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return False
                  If context.Attributes.ViewportId <> Guid.Empty Then Return False
                  context.Attributes.Mode = ObjectMode.InstanceDefinitionObject
                ElseIf context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                  Return False
                End If

                If oldObject.[Geometry].ObjectType = geo.ObjectType Then
                  ' Geometry counts as unchanged when it still references this object's id, or
                  ' when it compares equal to the existing geometry. Unchanged geometry is not
                  ' replaced, so only changed attributes are written.
                  Dim fastCheck As Boolean = Object.Equals(modelContent.Attribs.Geometry.ReferenceID, modelContent.Id) OrElse
                                   GeometryBase.GeometryEquals(oldObject.[Geometry], geo)
                  If fastCheck AndAlso geo.ObjectType = Rhino.DocObjects.ObjectType.Annotation Then
                    ' Special case for dimensions repositioning themselves automaticaly.
                    Dim oldDim = DirectCast(oldObject.Geometry, AnnotationBase)
                    Dim newDim = DirectCast(geo, AnnotationBase)
                    ' Dimensions may move themselves, so for annotations an unchanged result also
                    ' requires the same dimension style name and scale.
                    fastCheck = oldDim.ParentDimensionStyle.Name = newDim.ParentDimensionStyle.Name AndAlso
                                oldDim.DimensionScale = newDim.DimensionScale
                  End If
                  ' Geometry inside a block definition cannot be replaced, so any geometry change
                  ' fails.
                  If Not fastCheck AndAlso context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                    Return False
                  End If
                  ' Attributes are written only when they differ, and a failed write aborts before
                  ' the geometry is touched.
                  If Not ObjectAttributesEquals(oldObject.Attributes, context.Attributes) AndAlso Not context.Target.Objects.ModifyAttributes(objectId, context.Attributes, True) Then Return False
                  If Not fastCheck AndAlso Not context.Target.Objects.Replace(objectId, geo, True) Then Return False
                Else
                  If context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                    ' We can't switch geometry types on such an object.
                    Return False
                  End If
                  ' A different geometry type needs a new object. The old one is deleted and the
                  ' new one is added under the same id.
                  If Not context.Target.Objects.Delete(oldObject, True, True) Then Return False
                  context.Attributes.ObjectId = objectId
                  objectId = context.Target.Objects.Add(geo, context.Attributes)
                End If
              End If
            End If
          End Using
        End If
        If objectId = Guid.Empty Then Return False
        externalId = objectId.ToString()
        Return True
      End Function

      ''' <summary>
      ''' Compares the attributes that GetAttributesContent can set, field by field. User strings
      ''' must match in count, order, keys and values, and then the extended attributes in the user
      ''' dictionaries are compared.
      ''' </summary>
      Public Shared Function ObjectAttributesEquals(left As ObjectAttributes, right As ObjectAttributes) As Boolean
        If left.Name <> right.Name Then Return False
        If left.Url <> right.Url Then Return False

        If left.LayerIndex <> right.LayerIndex Then Return False
        If left.Mode <> right.Mode Then Return False
        If left.Space <> right.Space Then Return False
        If left.ViewportId <> right.ViewportId Then Return False
        ' Display mode overrides are compared for the Guid.Empty viewport key only.
        If left.GetDisplayModeOverride(Guid.Empty) <> right.GetDisplayModeOverride(Guid.Empty) Then Return False
        If left.ColorSource <> right.ColorSource Then Return False
        If left.ObjectColor <> right.ObjectColor Then Return False
        If left.WireDensity <> right.WireDensity Then Return False

        If left.PlotColorSource <> right.PlotColorSource Then Return False
        If left.PlotColor <> right.PlotColor Then Return False
        If left.LinetypeSource <> right.LinetypeSource Then Return False
        If left.LinetypeIndex <> right.LinetypeIndex Then Return False
        If left.LinetypePatternScale <> right.LinetypePatternScale Then Return False
        If left.PlotWeightSource <> right.PlotWeightSource Then Return False
        If left.PlotWeight <> right.PlotWeight Then Return False
        If left.DisplayOrder <> right.DisplayOrder Then Return False

        If left.CastsShadows <> right.CastsShadows Then Return False
        If left.ReceivesShadows <> right.ReceivesShadows Then Return False
        If left.MaterialSource <> right.MaterialSource Then Return False
        If left.MaterialIndex <> right.MaterialIndex Then Return False
        If Not Object.Equals(left.CustomMeshingParameters, right.CustomMeshingParameters) Then Return False

        Dim count = left.UserStringCount
        If count <> right.UserStringCount Then Return False

        Dim leftUserStrings = left.GetUserStrings()
        Dim rightUserStrings = right.GetUserStrings()
        ' Strings are compared by index, so equal sets stored in a different order count as
        ' different.
        For i As Integer = 0 To count - 1
          If leftUserStrings.GetKey(i) <> rightUserStrings.GetKey(i) Then Return False
          If leftUserStrings.[Get](i) <> rightUserStrings.[Get](i) Then Return False
        Next

        If Not ExtendedAttributesEquals(left.UserDictionary, right.UserDictionary) Then Return False

        Return True
      End Function

      Protected Overrides Function IsContentTracked(content As Rhino.DocObjects.ModelComponent) As Boolean
        ' Content is tracked when its user dictionary holds the tracking key, whatever its value.
        Return DirectCast(content, RhinoObject).Attributes.UserDictionary.ContainsKey(TrackingKeyField)
      End Function
      ''' <summary>
      ''' Tracked under a specific key only when the stored tracking value equals that key.
      ''' </summary>
      Protected Overrides Function IsContentTracked(content As Rhino.DocObjects.ModelComponent, key As String) As Boolean
        Dim value As String = Nothing
        Return DirectCast(content, RhinoObject).Attributes.UserDictionary.TryGetString(TrackingKeyField, value) AndAlso value = key
      End Function

      Protected Overrides Sub TrackContent(content As Rhino.DocObjects.ModelComponent, key As String)
        TrackContent(DirectCast(content, RhinoObject).Attributes, key)
      End Sub
      ''' <summary>
      ''' Writes the tracking key, or removes it when key is Nothing, directly on the attributes.
      ''' SubPushContent uses this to tag objects before they are added.
      ''' </summary>
      Protected Overloads Sub TrackContent(attributes As Rhino.DocObjects.ObjectAttributes, key As String)
        If key IsNot Nothing Then
          attributes.UserDictionary.[Set](TrackingKeyField, key)
        Else
          attributes.UserDictionary.Remove(TrackingKeyField)
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Returns the document layer index for this object. With no layer set, a default layer is
    ''' chosen by object type, and defaultLayer tells PushReference that the layer is a default.
    ''' Int32.MinValue is the failure value checked by GetAttributesContent.
    ''' </summary>
    Private Function PushLayer(context As PushContentContext) As Integer
      Dim defaultLayer = False
      Dim modelLayer = Me.Layer
      If modelLayer Is Nothing Then
        defaultLayer = True
        Select Case ObjectType
          Case ObjectType.Point
            modelLayer = GH_ModelLayer.Point
          Case ObjectType.PointSet
            modelLayer = GH_ModelLayer.Point
          Case ObjectType.Curve
            modelLayer = GH_ModelLayer.Curve
          Case ObjectType.Surface
            modelLayer = GH_ModelLayer.Surface
          Case ObjectType.Extrusion
            modelLayer = GH_ModelLayer.Extrusion
          Case ObjectType.Brep
            modelLayer = GH_ModelLayer.Brep
          Case ObjectType.SubD
            modelLayer = GH_ModelLayer.SubD
          Case ObjectType.Mesh
            modelLayer = GH_ModelLayer.Mesh
          Case ObjectType.TextDot
            modelLayer = GH_ModelLayer.Annotation
          Case ObjectType.Hatch
            modelLayer = GH_ModelLayer.Annotation
          Case ObjectType.Annotation
            modelLayer = GH_ModelLayer.Annotation
          Case ObjectType.InstanceReference
            ' Instance references use their definition's layer name. The plane definition's layer
            ' maps to the predefined plane layer, and any other name is converted from the string.
            ' If the name is empty, modelLayer stays Nothing.
            Dim ldn = CType(Attribs.Geometry, GH_InstanceReference).InstanceDefinition?.Layer
            If Not String.IsNullOrEmpty(ldn) Then
              If ldn = GH_ModelLayer.Plane.Path Then
                modelLayer = GH_ModelLayer.Plane
              Else
                modelLayer = ldn
              End If
            End If
        End Select
      End If
      Return If(GH_ModelLayer.PushReference(context, modelLayer, defaultLayer)?.Index, Int32.MinValue)
    End Function

    ''' <summary>
    ''' Writes every specified setting of this object into context.Attributes and leaves unspecified
    ''' settings as they are. It returns False as soon as a referenced layer, display mode,
    ''' linetype, page viewport or viewport space cannot be resolved, so a partly filled attribute
    ''' set is never used.
    ''' </summary>
    Private Function GetAttributesContent(context As PushContentContext) As Boolean
      Dim objAttributes = context.Attributes
      ' The name comes from the context's Batch of the model path, and it is only applied when
      ' that yields a value.
      Dim batchPath = context.Batch(Me.Path)

      If Id.HasValue Then objAttributes.ObjectId = Id.Value
      If batchPath IsNot Nothing Then objAttributes.Name = batchPath
      ApplyExtendedAttributesTo(objAttributes.UserDictionary, Me)

      If Not UserText.IsDefault Then
        objAttributes.SetUserStrings(UserText)
      End If
      If Url IsNot Nothing Then objAttributes.Url = Url

      ' Layer resolution may create layers in the target document, and a failure ends the push
      ' here.
      objAttributes.LayerIndex = PushLayer(context)
      If objAttributes.LayerIndex = Int32.MinValue Then
        Return False
      End If

      If Frame.HasValue Then objAttributes.SetObjectFrame(Frame.Value)

      If Me.Display IsNot Nothing Then
        If Me.Display.Mode IsNot Nothing Then
          ' The Unset display mode removes any override rather than pushing a mode.
          If Me.Display.Mode.Id = GH_ModelDisplayMode.Unset.Id Then
            objAttributes.RemoveDisplayModeOverride()
          Else
            Dim mode = GH_ModelDisplayMode.PushReference(context, Me.Display.Mode)
            If mode Is Nothing Then
              Return False
            End If
            objAttributes.SetDisplayModeOverride(mode)
          End If
        End If
        If Me.Display.Color.HasValue Then
          With Me.Display.Color.Value
            objAttributes.ColorSource = .Source
            objAttributes.ObjectColor = .Color
          End With
        End If
        If Me.Display.WireDensity.HasValue Then
          objAttributes.WireDensity = Me.Display.WireDensity.Value
        End If
      End If

      If Me.Drafting IsNot Nothing Then
        If Me.Drafting.Color.HasValue Then
          With Me.Drafting.Color.Value
            objAttributes.PlotColorSource = .Source
            objAttributes.PlotColor = .Color
          End With
        End If
        If Me.Drafting.Linetype.HasValue Then
          With Me.Drafting.Linetype.Value
            objAttributes.LinetypeSource = .Source
            ' A linetype index is pushed only when the linetype comes from the object itself.
            ' Other sources keep only the source setting.
            If objAttributes.LinetypeSource = Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromObject Then
              objAttributes.LinetypeIndex = If(GH_ModelLinetype.PushReference(context, .Linetype)?.Index, Int32.MinValue)
              If objAttributes.LinetypeIndex = Int32.MinValue Then Return False
            End If
          End With
        End If
        If Me.Drafting.LineScale.HasValue Then
          objAttributes.LinetypePatternScale = Me.Drafting.LineScale.Value
        End If
        If Me.Drafting.LineWidth.HasValue Then
          With Me.Drafting.LineWidth.Value
            objAttributes.PlotWeightSource = .Source
            objAttributes.PlotWeight = .Width
          End With
        End If
        If Me.Drafting.Order.HasValue Then
          objAttributes.DisplayOrder = Me.Drafting.Order.Value
        End If
      End If

      If Me.Render IsNot Nothing Then
        If Me.Render.CastsShadows.HasValue Then objAttributes.CastsShadows = Me.Render.CastsShadows.Value
        If Me.Render.ReceivesShadows.HasValue Then objAttributes.ReceivesShadows = Me.Render.ReceivesShadows.Value
        If Me.Render.MeshingParameters IsNot Nothing Then
          Me.Render.MeshingParameters.ApplyTo(objAttributes)
        End If
        If Me.Render.Material.HasValue Then
          With Me.Render.Material.Value
            objAttributes.MaterialSource = .Source
            If objAttributes.MaterialSource = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then
              ' A missing or default material sets index -1. Otherwise a material slot is created
              ' if the attributes have none, and the pushed material is written into that slot.
              If .Material Is Nothing OrElse .Material.Id = GH_ModelRenderMaterial.Default.Id Then
                objAttributes.MaterialIndex = -1
              Else
                If objAttributes.MaterialIndex < 0 Then
                  objAttributes.MaterialIndex = context.Target.Materials.Add()
                End If
                Dim targetMaterial = context.Target.Materials(objAttributes.MaterialIndex)
                If .Material.PushReference(context, targetMaterial) Then context.Target.Materials.Modify(targetMaterial, objAttributes.MaterialIndex, True)
              End If
            End If
          End With
        End If
      End If

      If Me.Visibility IsNot Nothing Then
        ' Mode is touched only if Locked or Hidden has a value. It is reset to Normal, then Locked
        ' and then Hidden are applied, so with both true the object ends up hidden. A nullable
        ' value of Nothing counts as False in these If tests.
        If If(Me.Visibility.Locked, Me.Visibility.Hidden).HasValue Then
          objAttributes.Mode = Rhino.DocObjects.ObjectMode.Normal
          'Hidden takes precedence over locked
          If CType(Me.Visibility.Locked, Boolean?) Then
            objAttributes.Mode = Rhino.DocObjects.ObjectMode.Locked
          End If
          If CType(Me.Visibility.Hidden, Boolean?) Then
            objAttributes.Mode = Rhino.DocObjects.ObjectMode.Hidden
          End If
        End If
        Dim viewport = Me.Visibility.Viewport
        If viewport IsNot Nothing Then
          ' Page-space objects are attached to the main viewport of the pushed page. In model
          ' space only the shared model-space viewport is accepted, and any other viewport fails
          ' the push.
          If viewport.Space = Rhino.DocObjects.ActiveSpace.PageSpace Then
            Dim view = GH_ModelPageViewport.PushReference(context, TryCast(viewport, GH_ModelPageViewport))
            If view Is Nothing Then
              Return False
            End If
            objAttributes.ViewportId = view.MainViewport.Id
            objAttributes.Space = viewport.Space
          ElseIf viewport.Space = Rhino.DocObjects.ActiveSpace.ModelSpace AndAlso viewport.Id = GH_ModelViewport.ModelSpace.Id Then
            objAttributes.ViewportId = viewport.Id.Value
            objAttributes.Space = viewport.Space
          Else
            Return False
          End If
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Push-aware geometry produces its own GeometryBase, but only after attributes have been
    ''' filled, because AndAlso stops at a failure. Other goo is converted and duplicated shallowly,
    ''' or its script variable is used. No geometry means failure.
    ''' </summary>
    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As Rhino.Geometry.GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      Dim bakeTypeResolver = TryCast(Attribs.Geometry, IGH_PushAwareContentGeometry)
      If bakeTypeResolver IsNot Nothing Then
        Return Me.GetAttributesContent(context) AndAlso bakeTypeResolver.GetGeometryContent(context, geometry)
      Else
        geometry = If(GH_Convert.ToGeometryBase(Attribs.Geometry)?.DuplicateShallow(), TryCast(Attribs.Geometry.ScriptVariable(), GeometryBase))
        If geometry IsNot Nothing Then
          Return Me.GetAttributesContent(context)
        Else
          Return False
        End If
      End If
    End Function

#End Region

  End Class

End Namespace
