' Converts loosely typed values into Grasshopper goo wrappers in two ways: by exact type match
' (the _Primary methods), or by passing the value to a lenient value converter and wrapping what
' comes back (the _Secondary methods). All methods share one contract. They return False on input
' they cannot take. On success they build a new wrapper when the caller's target is Nothing, or
' else overwrite the existing wrapper's fields in place. Hatch, text, leader, dimension, block and
' clipping-plane conversions are compiled only when MODEL_CONTENT is defined. The generic
' dimension dispatcher routes to the five specific dimension converters in a fixed order.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

  Partial Public NotInheritable Class GH_Convert
#Region "primary"

#Region "embedded geometric"

    ''' <summary>
    ''' Accepts only a RhinoCommon Mesh or a GH_Mesh, recognised by comparing the type id looked up
    ''' for the runtime type of data. Any other input returns False and leaves target alone,
    ''' including other geometry that could be meshed.
    ''' </summary>
    Public Shared Function ToGHMesh_Primary(data As Object, ByRef target As GH_Mesh) As Boolean
      If data Is Nothing Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      ' A raw mesh either becomes a new wrapper or replaces the Value of the caller's existing
      ' wrapper, so a caller can reuse one GH_Mesh across many calls without allocating a new
      ' wrapper each time.
      If (id = id_rc_mesh) Then
        If (target Is Nothing) Then
          target = New GH_Mesh(TryCast(data, Rhino.Geometry.Mesh))
        Else
          target.Value = TryCast(data, Rhino.Geometry.Mesh)
        End If
        Return True
      End If

      If (id = id_gh_mesh) Then
        If (target Is Nothing) Then
          ' With no target supplied, the caller receives the very GH_Mesh instance passed in as
          ' data, not a duplicate, so later edits made through target are also seen through data.
          target = TryCast(data, GH_Mesh)
        Else
          ' With an existing target, both the mesh and the ReferenceID come from the source goo,
          ' so the target afterwards refers to the same document object as the source, if the
          ' source refers to one.
          target.Value = DirectCast(data, GH_Mesh).Value
          target.ReferenceID = DirectCast(data, GH_Mesh).ReferenceID
        End If
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToGHMeshFace_Primary(data As Object, ByRef target As GH_MeshFace) As Boolean
      If data Is Nothing Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      ' MeshFace is a value type, so DirectCast unboxes it here and the wrapper stores its own
      ' copy of the face.
      If (id = id_rc_meshface) Then
        If (target Is Nothing) Then
          target = New GH_MeshFace(DirectCast(data, Rhino.Geometry.MeshFace))
        Else
          target.Value = DirectCast(data, Rhino.Geometry.MeshFace)
        End If
        Return True
      End If
      If (id = id_gh_meshface) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_MeshFace)
        Else
          ' Only Value is copied into an existing target in this branch.
          target.Value = DirectCast(data, GH_MeshFace).Value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Follows the same exact-match contract as the mesh converter, but the test compares the
    ''' runtime Type directly. An instance whose runtime type differs from the stored type therefore
    ''' fails, even if it derives from that type.
    ''' </summary>
    Public Shared Function ToGHPointCloud_Primary(data As Object, ByRef target As GH_PointCloud) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_pointcloud) Then
        If (target Is Nothing) Then
          target = New GH_PointCloud(TryCast(data, Rhino.Geometry.PointCloud))
        Else
          ' Clearing ReferenceID detaches a reused target from any document object it referenced
          ' before, since its new value is raw geometry.
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.PointCloud)
        End If
        Return True
      End If
      If (t0 = t_gh_pointcloud) Then
        If (target Is Nothing) Then
          ' The caller again receives the same instance as data rather than a copy.
          target = TryCast(data, GH_PointCloud)
          Return (target IsNot Nothing)
        Else
          ' Value and ReferenceID are copied together, so a reused target mirrors both the
          ' geometry and the document link of the source goo.
          target.Value = DirectCast(data, GH_PointCloud).Value
          target.ReferenceID = DirectCast(data, GH_PointCloud).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
#If MODEL_CONTENT Then
    ''' <summary>
    ''' Converts a Hatch or GH_Hatch using the point cloud pattern, with one added step that
    ''' resolves the hatch pattern when an existing target is reused.
    ''' </summary>
    Public Shared Function ToGHHatch_Primary(data As Object, ByRef target As GH_Hatch) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType


      If (t0 = t_rc_hatch) Then
        If (target Is Nothing) Then
          target = New GH_Hatch(TryCast(data, Rhino.Geometry.Hatch))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.Hatch)
          ' For a document-controlled hatch, the pattern is looked up by PatternIndex in the
          ' active Rhino document. With no active document, the null-conditional operator makes
          ' Pattern Nothing. A newly constructed target does not pass through this step here.
          If target.Value.IsDocumentControlled Then target.Pattern = Instances.ActiveRhinoDoc?.HatchPatterns.Item(target.Value.PatternIndex)
        End If
        Return True
      End If
      If (t0 = t_gh_hatch) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_Hatch)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_Hatch).Value
          target.ReferenceID = DirectCast(data, GH_Hatch).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Converts a TextEntity or GH_TextEntity the way the point cloud converter works, clearing
    ''' ReferenceID whenever raw geometry replaces the value of a reused target.
    ''' </summary>
    Public Shared Function ToGHTextEntity_Primary(data As Object, ByRef target As GH_TextEntity) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_textentity) Then
        If (target Is Nothing) Then
          target = New GH_TextEntity(TryCast(data, Rhino.Geometry.TextEntity))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.TextEntity)
        End If
        Return True
      End If
      If (t0 = t_gh_textentity) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_TextEntity)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_TextEntity).Value
          target.ReferenceID = DirectCast(data, GH_TextEntity).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Text dots are handled the same way: an exact runtime type match of either the raw TextDot or
    ''' its goo, and no other input.
    ''' </summary>
    Public Shared Function ToGHTextDot_Primary(data As Object, ByRef target As GH_TextDot) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_textdot) Then
        If (target Is Nothing) Then
          target = New GH_TextDot(TryCast(data, Rhino.Geometry.TextDot))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.TextDot)
        End If
        Return True
      End If
      If (t0 = t_gh_textdot) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_TextDot)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_TextDot).Value
          target.ReferenceID = DirectCast(data, GH_TextDot).ReferenceID
          Return True
        End If
      End If


      Return False
    End Function
    ''' <summary>
    ''' Leaders follow the same exact-match pattern; a GH_Leader source passes its ReferenceID on to
    ''' a reused target.
    ''' </summary>
    Public Shared Function ToGHLeader_Primary(data As Object, ByRef target As GH_Leader) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_leader) Then
        If (target Is Nothing) Then
          target = New GH_Leader(TryCast(data, Rhino.Geometry.Leader))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.Leader)
        End If
        Return True
      End If
      If (t0 = t_gh_leader) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_Leader)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_Leader).Value
          target.ReferenceID = DirectCast(data, GH_Leader).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Tries the specific converters in the order linear, radial, angular, ordinate, centre mark,
    ''' and returns on the first success. Each result is cast back to GooType through Object, so the
    ''' cast throws InvalidCastException unless the wrapper produced is a GooType. If no kind
    ''' matches, target keeps whatever the caller passed in.
    ''' </summary>
    Friend Shared Function ToGHDimension_Primary(Of GooType As GH_Dimension)(data As Object, <Out> ByRef target As GooType) As Boolean
      If data Is Nothing Then Return False

      ' An existing target is reused only if it already is the matching kind; otherwise TryCast
      ' gives Nothing and the specific converter builds a new wrapper. Example: target holds a
      ' GH_RadialDimension and data is a LinearDimension. Then dimension starts as Nothing, a new
      ' GH_LinearDimension is created, and target is replaced rather than updated.
      Dim dimension As GH_LinearDimension = TryCast(target, GH_LinearDimension)
      ' TypeOf accepts subclasses, but the specific converter compares exact runtime types. A
      ' derived dimension type therefore passes this test, fails the conversion, and moves on to
      ' the later kinds.
      If (TypeOf data Is LinearDimension OrElse TypeOf data Is GH_LinearDimension) AndAlso GH_Convert.ToGHLinearDimension_Primary(data, dimension) Then
        target = DirectCast(CObj(dimension), GooType)
        Return True
      End If
      Dim ghRadial As GH_RadialDimension = TryCast(target, GH_RadialDimension)
      ' Radial is the second candidate, so it is reached only when data is neither a
      ' LinearDimension nor a GH_LinearDimension.
      If (TypeOf data Is RadialDimension OrElse TypeOf data Is GH_RadialDimension) AndAlso GH_Convert.ToGHRadialDimension_Primary(data, ghRadial) Then
        target = DirectCast(CObj(ghRadial), GooType)
        Return True
      End If
      Dim ghAngular As GH_AngularDimension = TryCast(target, GH_AngularDimension)
      If (TypeOf data Is AngularDimension OrElse TypeOf data Is GH_AngularDimension) AndAlso GH_Convert.ToGHAngularDimension_Primary(data, ghAngular) Then
        target = DirectCast(CObj(ghAngular), GooType)
        Return True
      End If
      Dim ghOrdinate As GH_OrdinateDimension = TryCast(target, GH_OrdinateDimension)
      If (TypeOf data Is OrdinateDimension OrElse TypeOf data Is GH_OrdinateDimension) AndAlso GH_Convert.ToGHOrdinateDimension_Primary(data, ghOrdinate) Then
        target = DirectCast(CObj(ghOrdinate), GooType)
        Return True
      End If
      Dim ghCentermark As GH_Centermark = TryCast(target, GH_Centermark)
      If (TypeOf data Is Centermark OrElse TypeOf data Is GH_Centermark) AndAlso GH_Convert.ToGHCentermark_Primary(data, ghCentermark) Then
        target = DirectCast(CObj(ghCentermark), GooType)
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Exact-match converter for linear dimensions, called first by the generic dispatcher. The
    ''' radial, angular, ordinate and centre-mark converters below repeat this shape for their own
    ''' types.
    ''' </summary>
    Public Shared Function ToGHLinearDimension_Primary(data As Object, ByRef target As GH_LinearDimension) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_lineardimension) Then
        If (target Is Nothing) Then
          target = New GH_LinearDimension(TryCast(data, Rhino.Geometry.LinearDimension))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.LinearDimension)
        End If
        Return True
      End If
      If (t0 = t_gh_lineardimension) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_LinearDimension)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_LinearDimension).Value
          target.ReferenceID = DirectCast(data, GH_LinearDimension).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Second candidate of the dispatcher. A GH_RadialDimension source passes both its value and
    ''' its ReferenceID to a reused target.
    ''' </summary>
    Public Shared Function ToGHRadialDimension_Primary(data As Object, ByRef target As GH_RadialDimension) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_radialdimension) Then
        If (target Is Nothing) Then
          target = New GH_RadialDimension(TryCast(data, Rhino.Geometry.RadialDimension))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.RadialDimension)
        End If
        Return True
      End If
      If (t0 = t_gh_radialdimension) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_RadialDimension)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_RadialDimension).Value
          target.ReferenceID = DirectCast(data, GH_RadialDimension).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Third candidate of the dispatcher; accepts only an exact AngularDimension or
    ''' GH_AngularDimension.
    ''' </summary>
    Public Shared Function ToGHAngularDimension_Primary(data As Object, ByRef target As GH_AngularDimension) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_angulardimension) Then
        If (target Is Nothing) Then
          target = New GH_AngularDimension(TryCast(data, Rhino.Geometry.AngularDimension))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.AngularDimension)
        End If
        Return True
      End If
      If (t0 = t_gh_angulardimension) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_AngularDimension)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_AngularDimension).Value
          target.ReferenceID = DirectCast(data, GH_AngularDimension).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Fourth candidate of the dispatcher; accepts only an exact OrdinateDimension or
    ''' GH_OrdinateDimension.
    ''' </summary>
    Public Shared Function ToGHOrdinateDimension_Primary(data As Object, ByRef target As GH_OrdinateDimension) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_ordinatedimension) Then
        If (target Is Nothing) Then
          target = New GH_OrdinateDimension(TryCast(data, Rhino.Geometry.OrdinateDimension))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.OrdinateDimension)
        End If
        Return True
      End If
      If (t0 = t_gh_ordinatedimension) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_OrdinateDimension)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_OrdinateDimension).Value
          target.ReferenceID = DirectCast(data, GH_OrdinateDimension).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Last candidate of the dispatcher; accepts only an exact Centermark or GH_Centermark.
    ''' </summary>
    Public Shared Function ToGHCentermark_Primary(data As Object, ByRef target As GH_Centermark) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_centermark) Then
        If (target Is Nothing) Then
          target = New GH_Centermark(TryCast(data, Rhino.Geometry.Centermark))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.Centermark)
        End If
        Return True
      End If
      If (t0 = t_gh_centermark) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_Centermark)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_Centermark).Value
          target.ReferenceID = DirectCast(data, GH_Centermark).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
    ''' <summary>
    ''' Block instance converter. Raw InstanceReferenceGeometry is wrapped as in the other
    ''' converters, and for a reused target the instance definition is also resolved from the active
    ''' document.
    ''' </summary>
    Public Shared Function ToGHInstanceReference_Primary(data As Object, ByRef target As GH_InstanceReference) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_instancereference) Then
        If (target Is Nothing) Then
          target = New GH_InstanceReference(TryCast(data, Rhino.Geometry.InstanceReferenceGeometry))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.InstanceReferenceGeometry)
          ' The definition is found by ParentIdefId among the active document's instance
          ' definitions; with no active document, InstanceDefinition becomes Nothing.
          If target.Value.IsDocumentControlled Then target.InstanceDefinition = Instances.ActiveRhinoDoc?.InstanceDefinitions.FindId(target.Value.ParentIdefId)
        End If
        Return True
      End If
      If (t0 = t_gh_instancereference) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_InstanceReference)
        Else
          target.Value = DirectCast(data, GH_InstanceReference).Value
          ' InstanceDefinition is copied along with Value, so a reused target carries the source's
          ' block definition as well as its geometry.
          target.InstanceDefinition = DirectCast(data, GH_InstanceReference).InstanceDefinition
          target.ReferenceID = DirectCast(data, GH_InstanceReference).ReferenceID
        End If
        Return True
      End If

      Return False
    End Function
#End If
#If MODEL_CONTENT Then
    ''' <summary>
    ''' Lenient wrappers: each one asks the matching To*_Secondary value converter for a raw object
    ''' and wraps it. On failure target is left unchanged; on reuse only the Value of target is
    ''' replaced.
    ''' </summary>
    Public Shared Function ToGHHatch_Secondary(data As Object, ByRef target As GH_Hatch) As Boolean
      Dim value As Hatch = Nothing
      If Not ToHatch_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_Hatch(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHTextDot_Secondary(data As Object, ByRef target As GH_TextDot) As Boolean
      Dim value As TextDot = Nothing
      If Not ToTextDot_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_TextDot(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHTextEntity_Secondary(data As Object, ByRef target As GH_TextEntity) As Boolean
      Dim value As TextEntity = Nothing
      If Not ToTextEntity_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_TextEntity(value) Else target.Value = value
      Return True
    End Function
    Public Shared Function ToGHLeader_Secondary(data As Object, ByRef target As GH_Leader) As Boolean
      Dim value As Leader = Nothing
      If Not ToLeader_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_Leader(value) Else target.Value = value
      Return True
    End Function
    ''' <summary>
    ''' Clipping planes go through the same convert-then-wrap steps, yielding a ClippingPlaneSurface
    ''' value.
    ''' </summary>
    Public Shared Function ToGHClippingPlane_Secondary(data As Object, ByRef target As GH_ClippingPlane) As Boolean
      Dim value As ClippingPlaneSurface = Nothing
      If Not ToClippingPlane_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_ClippingPlane(value) Else target.Value = value
      Return True
    End Function
    ' Dimensions, centre marks and block instances have no lenient form: only direct matches convert.
    ''' <summary>
    ''' A dimension of the kind referencing the active document's object of that id, with its geometry
    ''' loaded; fails for a missing object or an object of another kind.
    ''' </summary>
    Friend Shared Function ToGHDimension_Secondary(Of GooType As GH_Dimension, RhinoObjectType As DimensionObject)(id As Guid, <Out> ByRef target As GooType) As Boolean
      ' Only the active document is searched. A missing document or an empty id fails before any
      ' lookup.
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing OrElse id = Guid.Empty Then Return False
      ' TypeOf on Nothing is False, which is how an id with no matching object is rejected here.
      If Not TypeOf doc.Objects.FindId(id) Is RhinoObjectType Then Return False
      ' Activator needs GooType to have a public constructor taking a single Guid. Without one,
      ' CreateInstance throws MissingMethodException instead of returning False.
      Dim goo As GooType = DirectCast(Activator.CreateInstance(GetType(GooType), id), GooType)
      ' The wrapper is handed to target only after its geometry has loaded, so a failed load
      ' leaves the caller's target as it was.
      If Not goo.LoadGeometry(doc) Then Return False
      target = goo
      Return True
    End Function
    Public Shared Function ToGHLinearDimension_Secondary(data As Object, ByRef target As GH_LinearDimension) As Boolean
      Return False
    End Function
    Public Shared Function ToGHRadialDimension_Secondary(data As Object, ByRef target As GH_RadialDimension) As Boolean
      Return False
    End Function
    Public Shared Function ToGHAngularDimension_Secondary(data As Object, ByRef target As GH_AngularDimension) As Boolean
      Return False
    End Function
    Public Shared Function ToGHOrdinateDimension_Secondary(data As Object, ByRef target As GH_OrdinateDimension) As Boolean
      Return False
    End Function
    Public Shared Function ToGHCentermark_Secondary(data As Object, ByRef target As GH_Centermark) As Boolean
      Return False
    End Function
    Public Shared Function ToGHInstanceReference_Secondary(data As Object, ByRef target As GH_InstanceReference) As Boolean
      Return False
    End Function
#End If
    ''' <summary>
    ''' Light follows the lenient wrapper pattern but sits outside the MODEL_CONTENT condition, so
    ''' it is always compiled.
    ''' </summary>
    Public Shared Function ToGHLight_Secondary(data As Object, ByRef target As GH_Light) As Boolean
      Dim value As Light = Nothing
      If Not ToLight_Secondary(data, value) Then Return False
      If target Is Nothing Then target = New GH_Light(value) Else target.Value = value
      Return True
    End Function
    ''' <summary>
    ''' Exact-match light converter, also always compiled. ReferenceID is cleared when raw Light
    ''' geometry replaces the value of a reused target.
    ''' </summary>
    Public Shared Function ToGHLight_Primary(data As Object, ByRef target As GH_Light) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_light) Then
        If (target Is Nothing) Then
          target = New GH_Light(TryCast(data, Rhino.Geometry.Light))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.Light)
        End If
        Return True
      End If
      If (t0 = t_gh_light) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_Light)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_Light).Value
          target.ReferenceID = DirectCast(data, GH_Light).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
#If MODEL_CONTENT Then
    ''' <summary>
    ''' Exact-match clipping-plane converter; the raw type it accepts is ClippingPlaneSurface.
    ''' </summary>
    Public Shared Function ToGHClippingPlane_Primary(data As Object, ByRef target As GH_ClippingPlane) As Boolean
      If data Is Nothing Then Return False

      Dim t0 As Type = data.GetType

      If (t0 = t_rc_clippingplane) Then
        If (target Is Nothing) Then
          target = New GH_ClippingPlane(TryCast(data, Rhino.Geometry.ClippingPlaneSurface))
        Else
          target.ReferenceID = Guid.Empty
          target.Value = TryCast(data, Rhino.Geometry.ClippingPlaneSurface)
        End If
        Return True
      End If
      If (t0 = t_gh_clippingplane) Then
        If (target Is Nothing) Then
          target = TryCast(data, GH_ClippingPlane)
          Return (target IsNot Nothing)
        Else
          target.Value = DirectCast(data, GH_ClippingPlane).Value
          target.ReferenceID = DirectCast(data, GH_ClippingPlane).ReferenceID
          Return True
        End If
      End If

      Return False
    End Function
#End If

#End Region

#End Region

#Region "secondary"

    ''' <summary>
    ''' The wrappers below share one shape: reject Nothing, ask the matching To*_Secondary converter
    ''' for a value, then build or update the wrapper. The local value is declared before the null
    ''' check but is read only after the converter returns True.
    ''' </summary>
    Public Shared Function ToGHBoolean_Secondary(data As Object, ByRef target As GH_Boolean) As Boolean
      Dim value As Boolean
      If data Is Nothing Then Return False

      If ToBoolean_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Boolean(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Whatever rules apply to non-integer or out-of-range input come from ToInt32_Secondary; this
    ''' method only wraps its result.
    ''' </summary>
    Public Shared Function ToGHInteger_Secondary(data As Object, ByRef target As GH_Integer) As Boolean
      Dim value As Int32
      If data Is Nothing Then Return False

      If ToInt32_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Integer(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToGHNumber_Secondary(data As Object, ByRef target As GH_Number) As Boolean
      Dim value As Double
      If data Is Nothing Then Return False

      If ToDouble_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Number(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Wraps the Complex produced by ToComplex_Secondary in a new or reused GH_ComplexNumber.
    ''' </summary>
    Public Shared Function ToGHComplexNumber_Secondary(data As Object, ByRef target As GH_ComplexNumber) As Boolean
      Dim value As Complex
      If data Is Nothing Then Return False

      If ToComplex_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_ComplexNumber(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' GH_Time holds the DateTime produced by ToDate_Secondary.
    ''' </summary>
    Public Shared Function ToGHTime_Secondary(data As Object, ByRef target As GH_Time) As Boolean
      Dim value As DateTime
      If data Is Nothing Then Return False

      If ToDate_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Time(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Unlike the value-type cases, value is a reference that starts as Nothing; whatever string
    ''' the converter sets is stored as given.
    ''' </summary>
    Public Shared Function ToGHString_Secondary(data As Object, ByRef target As GH_String) As Boolean
      If data Is Nothing Then Return False

      Dim value As String = Nothing
      If ToString_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_String(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' The colour is a System.Drawing.Color taken from ToColor_Secondary.
    ''' </summary>
    Public Shared Function ToGHColour_Secondary(data As Object, ByRef target As GH_Colour) As Boolean
      Dim value As Color
      If data Is Nothing Then Return False

      If ToColor_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Colour(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Wraps the Guid from ToGUID_Secondary. The point converter below uses the strict
    ''' ToGUID_Primary instead.
    ''' </summary>
    Public Shared Function ToGHGuid_Secondary(data As Object, ByRef target As GH_Guid) As Boolean
      Dim value As Guid
      If data Is Nothing Then Return False

      If ToGUID_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Guid(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' A one-dimensional Interval from ToInterval_Secondary goes into GH_Interval.
    ''' </summary>
    Public Shared Function ToGHInterval_Secondary(data As Object, ByRef target As GH_Interval) As Boolean
      Dim value As Interval
      If data Is Nothing Then Return False

      If ToInterval_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Interval(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' GH_Interval2D wraps a UVInterval, a pair of intervals, produced by ToUVInterval_Secondary.
    ''' </summary>
    Public Shared Function ToGHInterval2D_Secondary(data As Object, ByRef target As GH_Interval2D) As Boolean
      Dim value As UVInterval
      If data Is Nothing Then Return False

      If ToUVInterval_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Interval2D(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Matrix is a reference type, so value starts as Nothing and holds whatever instance the
    ''' converter returns.
    ''' </summary>
    Public Shared Function ToGHMatrix_Secondary(data As Object, ByRef target As GH_Matrix) As Boolean
      If data Is Nothing Then Return False

      Dim value As Matrix = Nothing
      If ToMatrix_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Matrix(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Wraps the Vector3d from ToVector3d_Secondary in a new or reused GH_Vector.
    ''' </summary>
    Public Shared Function ToGHVector_Secondary(data As Object, ByRef target As GH_Vector) As Boolean
      Dim value As Vector3d
      If data Is Nothing Then Return False

      If ToVector3d_Secondary(data, value) Then
        If (target Is Nothing) Then
          target = New GH_Vector(value)
        Else
          target.Value = value
        End If
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Tries, in order: a document object id; the string forms (coordinate list, expression, object
    ''' name); and finally the lenient point converter. The three referencing and coordinate
    ''' branches assign target before checking IsValid. A False result from them can therefore still
    ''' leave the caller holding a new or changed GH_Point.
    ''' </summary>
    Public Shared Function ToGHPoint_Secondary(data As Object, ByRef target As GH_Point) As Boolean
      Dim id As Guid
      Dim point As Point3d
      Dim x, y, z, w As Double
      If data Is Nothing Then Return False

      ' A Guid is treated as the id of a point object in the document. The wrapper is switched to
      ' reference that object and its geometry is loaded, and the result depends on whether that
      ' produced a valid point.
      If ToGUID_Primary(data, id) Then
        If (target Is Nothing) Then target = New GH_Point()
        target.CreateFromPointObject(id)
        target.LoadGeometry()
        Return target.IsValid
      End If

      Dim text As String = Nothing
      ' The string branches run only when data converts to text under the strict rules. If none of
      ' them succeeds, control falls through to the lenient conversion below.
      If ToString_Primary(data, text) Then
        ' Like "#*,#*" needs a leading digit and a comma followed by a digit. "3,4,5" passes,
        ' while "-3,4,5", "3, 4" and "{3,4,5}" fail and go on to the expression parser. Braces are
        ' stripped only after the pattern has matched, and the point is built from x, y and z.
        If (text Like "#*,#*") AndAlso ToCoordinates(text.Replace("{", String.Empty).Replace("}", String.Empty), x, y, z, w) Then
          If (target Is Nothing) Then target = New GH_Point()
          target.CreateFromCoordinate(New Point3d(x, y, z))
          Return target.IsValid
        End If

        ' Text that the pattern rejects is evaluated as an expression. Only a result whose variant
        ' type is point is used; any other result moves on to the name lookup.
        Dim parser As New GH_ExpressionParser(False)
        Dim result As GH_Variant = parser.Evaluate(text)
        If result IsNot Nothing AndAlso result.Type = GH_VariantType.point Then
          If (target Is Nothing) Then target = New GH_Point()
          target.CreateFromCoordinate(result._Point)
          Return target.IsValid
        End If

        ' The last string attempt treats the text as the name of a point object in the document.
        ' The object found is referenced by id and its geometry loaded, as in the Guid branch.
        Dim obj As RhinoObject = FindRhinoObjectByNameAndType(text, ObjectType.Point)
        If obj IsNot Nothing Then
          If (target Is Nothing) Then target = New GH_Point()
          target.CreateFromPointObject(obj.Id)
          target.LoadGeometry()
          Return target.IsValid
        End If
      End If

      ' Non-string input, and strings that matched nothing above, reach the lenient point
      ' converter. This branch alone sets Value directly and returns True without a validity
      ' check.
      If ToPoint3d_Secondary(data, point) Then
        If (target Is Nothing) Then
          target = New GH_Point(point)
        Else
          target.Value = point
        End If
        Return True
      End If

      Return False
    End Function

#End Region
  End Class

End Namespace
