' Wraps a single Rhino object as Grasshopper goo: a geometry goo plus optional frame, URL, layer,
' visibility, display, drafting and render data, all stored in the nested Attributes. The
' geometric, preview and render interface members forward to that inner geometry, so nearly every
' member needs Geometry to be set. CastFrom fills the attributes from a RhinoObject found in the
' source. BakeGeometry writes layer, visibility and display data onto the caller's
' ObjectAttributes before handing the bake to the geometry. The nested ModelContentEnabler pushes
' objects into the context document and requires tracked content to be ObjectAttributes.
Imports System.Drawing

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Render

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Object"), TypeDescription("Rhino model object")>
  Partial Public NotInheritable Class GH_ModelObject
    Inherits GH_ModelComponentContent
    Implements IGH_GeometricGooWithObjRef, IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_RenderAwareData

#Region "Content"
    Public Overrides Function ToDetails() As String
      Return ToAttributes.ToDetails
    End Function
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' With no geometry the base type name is used; otherwise the goo reports the type name of
        ' the geometry it wraps.
        If Geometry Is Nothing Then Return MyBase.TypeName
        Return Geometry.TypeName
      End Get
    End Property
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity and its explanation both come from the attributes' own check in the base class.
        Return Attribs.IsValid
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return Attribs.IsValidWhyNot
      End Get
    End Property
#End Region

#Region "Instance Data"
    Public Shadows Function ToAttributes() As Attributes
      ' DirectCast demands the nested Attributes type; all eight members are then copied by
      ' reference onto it.
      Dim attribs_ As Attributes = DirectCast(MyBase.ToAttributes, Attributes)
      attribs_.Geometry = Me.Geometry
      attribs_.Frame = Me.Frame
      attribs_.Url = Me.Url
      attribs_.Layer = Me.Layer
      attribs_.Visibility = Me.Visibility
      attribs_.Display = Me.Display
      attribs_.Drafting = Me.Drafting
      attribs_.Render = Me.Render
      Return attribs_
    End Function
    Protected Overloads Property Attribs As Attributes
      Get
        ' Throws InvalidCastException when the stored attributes are of another type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(attribs_ As Attributes)
        MyBase.Attribs = attribs_
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return New Attributes
      End Get
    End Property

#Region "Geometry"
    <HiddenProperty>
    Public ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Return Attribs.Geometry
      End Get
    End Property
    Public ReadOnly Property Layer As GH_ModelLayer
      Get
        Return Attribs.Layer
      End Get
    End Property
    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property
    <HiddenProperty>
    Public ReadOnly Property Frame As Plane?
      Get
        Return Attribs.Frame
      End Get
    End Property
#End Region

#Region "State"
    Public ReadOnly Property Visibility As GH_ObjectVisibility
      Get
        Return Attribs.Visibility
      End Get
    End Property
#End Region

#Region "Context"
    Public ReadOnly Property Display As GH_ObjectDisplay
      Get
        Return Attribs.Display
      End Get
    End Property
    Public ReadOnly Property Drafting As GH_ObjectDrafting
      Get
        Return Attribs.Drafting
      End Get
    End Property
    Public ReadOnly Property Render As GH_ObjectRender
      Get
        Return Attribs.Render
      End Get
    End Property
#End Region
#End Region

#Region "Conversion"
#Region "Cast From"
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelObject
      ' Both widening casts go through Create; the RhinoObject one lets Rhino objects be passed
      ' directly where this goo is expected.
      Return Create(Of GH_ModelObject)(attributes)
    End Operator
    Public Shared Widening Operator CType(modelObject As RhinoObject) As GH_ModelObject
      Return Create(Of GH_ModelObject)(modelObject)
    End Operator
#End Region

#Region "Cast To"
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' When the source yields no RhinoObject, False is returned and nothing changes.
      Dim rhObject As RhinoObject = RhinoObject.FromInstanceObject(source)
      If rhObject Is Nothing Then Return False

      ' Attributes are replaced wholesale by those read from the Rhino object.
      Attribs = Attributes.From(rhObject)
      ' The ?. operator leaves Context Nothing if the second lookup finds no object.
      Context = RhinoObject.FromInstanceObject(source)?.Document
      ' The reference id is cleared, so the goo does not point back at the Rhino object it was
      ' read from.
      ReferenceID = Guid.Empty

      Return True
    End Function
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' No conversion out is offered; every target type fails and target is left untouched.
      Return False
    End Function
#End Region
#End Region

#Region "Operations"
#Region "Data"
#Region "IGH_GeometricGooWithObjRef"
    ''' <summary>
    ''' Auto-property: holds whatever is assigned, and Guid.Empty until then.
    ''' </summary>
    Protected Overrides Property ReferenceID As Guid

    ''' <summary>
    ''' Always True, whatever the geometry or reference id.
    ''' </summary>
    Protected ReadOnly Property IsReferencedGeometry As Boolean
      Get
        Return True
      End Get
    End Property
    Protected ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return True
      End Get
    End Property
    Protected Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' The ObjRef is always built on Guid.Empty, not on ReferenceID.
      Return New ObjRef(Guid.Empty)
    End Function
#Region "IGH_GeometricGoo"
    Public ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        ' The plain bounding box is the one under the identity transform.
        Return GetBoundingBox(Rhino.Geometry.Transform.Identity)
      End Get
    End Property
    Private Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      ' Each IGH_GeometricGoo member from here on forwards to Geometry and returns its result
      ' unchanged; with Geometry Nothing they throw NullReferenceException.
      Return Geometry.GetBoundingBox(xform)
    End Function
    Private Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return Geometry.DuplicateGeometry
    End Function
    Private Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      Return Geometry.Transform(xform)
    End Function
    Private Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      Return Geometry.Morph(xmorph)
    End Function
    Private Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return Geometry.LoadGeometry
    End Function
    Private Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return Geometry.LoadGeometry(doc)
    End Function
    Protected Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      Geometry.ClearCaches()
    End Sub
#End Region
#End Region
#End Region

#Region "Preview"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Preview members forward to Geometry the same way and throw if it is Nothing.
        Return Geometry.ClippingBox
      End Get
    End Property
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Geometry.DrawViewportWires(args)
    End Sub
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Geometry.DrawViewportMeshes(args)
    End Sub
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' TryCast yields Nothing for geometry that does not carry an object colour.
      Dim objectColor = TryCast(Geometry, IGH_ObjectColor)
      Dim renderColor As Color?
      ' The TypeOf test matches exactly when the TryCast succeeded, so otherwise renderColor stays
      ' Nothing and no colour override reaches AddRenderMeshes.
      If TypeOf Geometry Is IGH_ObjectColor Then
        renderColor = objectColor.ObjectColor
      End If
      Geometry.AddRenderMeshes(args, material, renderColor)
    End Sub
#End Region

#Region "Bake"
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' baking by doc
      Dim bakeableGeometry = TryCast(Geometry, IGH_BakeAwareData)
      ' Fails when the geometry cannot bake, leaving att as the caller passed it, or when its
      ' bake fails.
      If bakeableGeometry Is Nothing Then Return False

      ' get the instance data
      Dim modelManagement As Boolean = True
      If modelManagement Then
        Dim modelLayer As GH_ModelLayer = Attribs.Layer
        ' When a layer is set, it is added to doc's layer table from its name and id and the
        ' result is applied to att; with no layer, att keeps the layer it came with.
        If modelLayer IsNot Nothing Then
          att.ApplyLayerInfo(doc.Layers.AddLayer(New ModelComponentDescription(modelLayer.Name, modelLayer.Id, Nothing), True))
        End If

        ' att is modified in place, so the caller's ObjectAttributes carries these settings after
        ' the call.
        att.Mode = ObjectMode.Normal
        ' Missing visibility data bakes the object hidden and unlocked: with Visibility Nothing
        ' both expressions are False.
        att.Visible = Attribs.Visibility IsNot Nothing AndAlso Attribs.Visibility.Visible
        att.IsLocked = Attribs.Visibility IsNot Nothing AndAlso Attribs.Visibility.Locked
      End If

      ' get the display data
      Dim display_ As GH_ObjectDisplay = Attribs.Display
      ' With Display set, its ObjectLinetype and ObjectMaterial must be set too, since their
      ' Source values are read without checks.
      If display_ IsNot Nothing Then
        att.ColorSource = display_.ObjectColorSource
        att.ObjectColor = display_.ObjectColor
        att.LinetypeSource = display_.ObjectLinetypeSource
        att.LinetypeIndex = display_.ObjectLinetype.Source
        att.MaterialSource = display_.ObjectMaterialSource

        att.RenderMaterialIndex = display_.ObjectMaterial.Source
      End If

      ' The result is whatever the geometry's own bake reports, with obj_guid filled in by it.
      If Not bakeableGeometry.BakeGeometry(doc, att, obj_guid) Then Return False

      Return True
    End Function
#End Region
#End Region

#Region "Plumbing"
    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return New ModelContentEnabler
      End Get
    End Property
    Private Function IGH_PushAwareContentGeometry_GetGeometryContent(context As PushContentContext, ByRef geometryContent As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' Geometry that is not push-aware, or Nothing, gives False and leaves geometryContent as the
      ' caller passed it.
      Dim content = TryCast(Geometry, IGH_PushAwareContentGeometry)
      Return content IsNot Nothing AndAlso content.GetGeometryContent(context, geometryContent)
    End Function
#End Region

#Region "Types"
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
      End Sub

#Region "Equality"
      Public Overrides Function GetHashCode() As Integer
        ' base hashcode needs to be included
        Dim hashCode As Integer = MyBase.GetHashCode()
        ' Members declared here do not feed the hash; Equals still separates instances that differ
        ' only in them.
        Return hashCode
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Nothing and other types are unequal before the typed overload runs.
        Return Not ReferenceEquals(other, Nothing) AndAlso TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Equals with two arguments is the shared, null-safe Object.Equals, and Url uses VB string
        ' comparison, under which Nothing and "" are equal.
        Return Not ReferenceEquals(other, Nothing) AndAlso MyBase.Equals(other) AndAlso
          Equals(Geometry, other.Geometry) AndAlso
          Nullable.Equals(Frame, other.Frame) AndAlso
          Url = other.Url AndAlso
          Equals(Layer, other.Layer) AndAlso
          Equals(Visibility, other.Visibility) AndAlso
          Equals(Display, other.Display) AndAlso
          Equals(Drafting, other.Drafting) AndAlso
          Equals(Render, other.Render)
      End Function
#End Region

#Region "Instance Data"
      Public Property Geometry As IGH_GeometricGoo
      Public Property Frame As Plane?
      Public Property Url As String
      Public Property Layer As GH_ModelLayer
      Public Property Visibility As GH_ObjectVisibility
      Public Property Display As GH_ObjectDisplay
      Public Property Drafting As GH_ObjectDrafting
      Public Property Render As GH_ObjectRender
#End Region

#Region "Operations"
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelObject(Me)
      End Function
      Public Shared Function From(rhinoObject As RhinoObject) As Attributes
        ' Conversion is handed to the To(Of Attributes) extension on the Rhino object.
        Return rhinoObject.To(Of Attributes)
      End Function
#Region "IO"
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Only base data is written and read; the members declared here are not added to the
        ' stream.
        Return MyBase.WriteData(writer)
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function
#End Region
#End Region
    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelObject)

#Region "Properties"
#End Region

#Region "Content"
      Protected Overrides Function SubPushContent(modelContent As GH_ModelObject, context As PushContentContext, ByRef externalId As String) As Boolean
        ' The result is the document's Push outcome; externalId is not assigned and keeps the
        ' caller's value.
        Return context.Document.Push(modelContent)
      End Function
#End Region

      Public Shared Function AttributesEquals(left As ObjectAttributes, right As ObjectAttributes) As Boolean
        ' True when both are Nothing or both are set; the contents of two set attributes are not
        ' compared. Example: any two non-Nothing ObjectAttributes give True.
        Return left Is Nothing AndAlso right Is Nothing OrElse
          left IsNot Nothing AndAlso right IsNot Nothing
      End Function

#Region "TrackedOccurrences"
      Protected Overrides Function IsContentTracked(content As ModelComponent) As Boolean
        ' Content that is not ObjectAttributes, including Nothing, raises ArgumentNullException
        ' before the base check runs; the overrides below keep the same rule.
        Dim attributes As ObjectAttributes = TryCast(content, ObjectAttributes)
        If attributes Is Nothing Then Throw New ArgumentNullException

        Return MyBase.IsContentTracked(content)
      End Function
      Protected Overrides Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Dim attributes As ObjectAttributes = TryCast(content, ObjectAttributes)
        If attributes Is Nothing Then Throw New ArgumentNullException

        Return MyBase.IsContentTracked(content, key)
      End Function
      Protected Overrides Sub TrackContent(content As ModelComponent, key As String)
        Dim attributes As ObjectAttributes = TryCast(content, ObjectAttributes)
        If attributes Is Nothing Then Throw New ArgumentNullException

        MyBase.TrackContent(content, key)
      End Sub
      ''' <summary>
      ''' Overload for callers that already hold ObjectAttributes; only Nothing is rejected.
      ''' </summary>
      Protected Sub TrackContent(attributes As ObjectAttributes, key As String)
        If attributes Is Nothing Then Throw New ArgumentNullException

        MyBase.TrackContent(attributes, key)
      End Sub
#End Region
    End Class
#End Region
  End Class
End Namespace
