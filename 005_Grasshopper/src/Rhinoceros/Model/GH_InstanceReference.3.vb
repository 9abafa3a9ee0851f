Imports System.Runtime.InteropServices
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Render
Imports GeometryBase = Rhino.Geometry.GeometryBase
Imports System

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Represents a Rhino instance reference.
  ''' </summary>
  Public Class GH_InstanceReference
    Inherits GH_GeometricGoo(Of Transform)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements IGH_PreviewData
    Implements IGH_RenderAwareData

#Region " ICloneable "

    ''' <summary>
    ''' Creates a complete duplicate of the entire object.
    ''' </summary>
    ''' <returns>A new IGH_Goo instance that contains a complete duplicate of the original object.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Returns an empty instance. Value, InstanceDefinition and ReferenceID are not carried over.
      Return New GH_InstanceReference
    End Function

    ''' <summary>
    ''' Creates a transformed complete duplicate of the object.
    ''' </summary>
    ''' <returns>A new IGH_GeometricGoo instance that contains a completely duplicate geometry object.</returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      ' Also returns an empty instance. No part of the current state is copied.
      Dim dup As New GH_InstanceReference()
      Return dup
    End Function

    Public Function DuplicateInstanceReference() As GH_InstanceReference
      ' DirectCast cannot fail here, because DuplicateGeometry always creates a
      ' GH_InstanceReference.
      Return DirectCast(DuplicateGeometry(), GH_InstanceReference)
    End Function

#End Region

#Region " IGH_Goo "

    ''' <summary>
    ''' Gets whether the current m_value is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Always False, whatever the value or definition.
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Useful for tracking error messages. If the value is not valid, why is it not?
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' With IsValid fixed at False, this always returns "NA".
        If IsValid = False Then
          Return "NA"
        End If

        Return [String].Empty
      End Get
    End Property

#End Region

#Region " IGH_GeometricGoo "

    ''' <summary>
    ''' The world axis-aligned bounding box for the geometry. If the item is not geometry or is invalid, the returned
    ''' bounding box is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Dim definition = InstanceDefinition
        ' Without a definition there is nothing to measure, so the box is empty.
        If definition Is Nothing Then Return BoundingBox.Empty
        Return definition.Value.GetBoundingBox(Value)
      End Get
    End Property
    ''' <summary>
    ''' Gets the bounding box of the geometry once it has been transformed.
    ''' </summary>
    ''' <param name="xform">Transformation to apply to the object before determining the bounding box.</param>
    ''' <returns>The world axis-aligned bounding box.</returns>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      Dim definition = InstanceDefinition
      If definition Is Nothing Then Return BoundingBox.Empty
      ' RhinoCommon combines transforms from right to left, so xform * Value applies Value before
      ' xform.
      Return definition.Value.GetBoundingBox(xform * Value)
    End Function

    ''' <summary>
    ''' May be Nothing. Both bounding box members check for this before using it.
    ''' </summary>
    Public Property InstanceDefinition As GH_ModelInstanceDefinition

#End Region

#Region " IGH_Goo "

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a Rhino instance reference"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Instance Reference"
      End Get
    End Property

    ''' <summary>
    ''' Provides a text representation of the content.
    ''' </summary>
    ''' <returns>The type and value of the content.</returns>
    Public Overrides Function ToString() As String
      Return $"Instance Reference"
    End Function

#End Region

#Region " IGH_GeometricGooWithObjRef "
    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Always Nothing, so no document object reference is produced.
      Return Nothing
    End Function

    ''' <summary>
    ''' Gets the internal object ID that identifies this Rhino object instance in a Rhino document. This ID is only unique and stable
    ''' for the lifetime of the underlying geometric object. Undoing a deletion or reopening the Rhino file will cause the underlying
    ''' object to be reconstructed with a different ID.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property
    Public Overrides ReadOnly Property IsReferencedGeometry As Boolean
      Get
        ' Counts as referenced exactly when ReferenceID is not Guid.Empty.
        Return (ReferenceID <> Guid.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Forces the display values to be freed. Call this function when you think a Rhino window couldhave been closed down or the unmanaged reference could be released.
    ''' </summary>
    ''' <seealso cref="IsGeometryLoaded"/>
    ''' <seealso cref="LoadGeometry"/>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
    End Sub
    ''' <summary>
    ''' Tests if the actual geometry is not currently in memory. This function can be used to skip accessing items that are slow to calculate and push in to
    ''' memory. Pull mechanisms on expensive reference networks should test this function before picking up values. Further, this function only tests for memory
    ''' residency, not whether the object actually exists. You should always test if the object is valid in addition.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return MyBase.IsGeometryLoaded
      End Get
    End Property
    ''' <summary>
    ''' Tries to load the actual geometry from the current document. You should test if the object MayLoadActualGeometry and is valid in addition.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      Return MyBase.LoadGeometry(doc)
    End Function
    ''' <summary>
    ''' Loads the geometry and allows changing its definition compared to definitions stored in the Rhino Model.
    ''' </summary>
    Public Function MakeDeformable() As Boolean
      ' Calls the base loader with a Nothing document instead of a real one.
      Return MyBase.LoadGeometry(Nothing)
    End Function

    ''' <summary>
    ''' Transform the geometry of a Goo object. This makes it look like a Geometric-Goo instance, but ideally it's really of the same type as the current
    ''' Goo-instance (and a transformed clone of the original). If this function cannot be implemented or the transformation moves the object off the
    ''' native grid, a conversion to a Geometric-Goo instance is acceptable.
    ''' </summary>
    ''' <param name="xform">Transformation to apply.</param>
    ''' <returns>A new Goo instance with a transformed value, or null on failure.</returns>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      ' xform is not used. The result is the empty duplicate from DuplicateGeometry.
      Return DuplicateInstanceReference()
    End Function

    ''' <summary>
    ''' Morph the geometry of a Goo object. This looks like a Geometric-Goo instance, but ideally it's really of the same type as the current Goo-instance
    ''' (and a morphed clone of the original). If this function cannot be implemented, a conversion to a Geometric-Goo instance is acceptable.
    ''' </summary>
    ''' <param name="xmorph">Morph provider.</param>
    ''' <returns>A new Goo instance with a morphed value, or null on failure.</returns>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      ' xmorph is not used, and the same empty duplicate is returned.
      Return DuplicateInstanceReference()
    End Function
#End Region

#Region " Casting "

    ''' <summary>
    ''' Cast from the provided type to the current Goo.
    ''' If the type is not supported, return false.
    ''' </summary>
    ''' <param name="source">Source to convert.</param>
    ''' <returns>true if the cast succeeded, false otherwise.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    ''' <summary>
    ''' Casts from the current Goo to the type provided.
    ''' </summary>
    ''' <typeparam name="T">Type to cast this Goo to.</typeparam>
    ''' <param name="target">Target that will receive cast data.</param>
    ''' <returns>true if the current Goo can be cast into an instance
    ''' of the type requested, false otherwise.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

#End Region

#Region " Scriptability "

    Public Overrides Function ScriptVariable() As Object
      Return MyBase.ScriptVariable()
    End Function

#End Region

#Region " Serialization "

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The same box as Boundingbox, so an instance without a definition clips to empty.
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    ''' <summary>
    ''' Gives the override a chance to add a mesh or lines to a pre-existing mesh that will be pushed to the screen. The
    ''' RenderMaterial instance exists to be tested and its properties can be overridden in each shape.
    ''' </summary>
    ''' <param name="args">Context for this call. Add your custom meshes here.</param>
    ''' <param name="material">Material that will be used for rendering. This material is only valid within this call.</param>
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
    End Sub

#Region " IGH_BakeAwareData "

    Public Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Always fails. obj_guid is not assigned, so the caller keeps whatever value it passed in.
      Return False
    End Function

#End Region

#Region " IGH_PushAwareContentGeometry "
    Private Function GetGeometryContent(context As PushContentContext, <Out> ByRef geometry As Rhino.Geometry.GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' Reports failure and gives Nothing as the geometry.
      geometry = Nothing
      Return False
    End Function
#End Region

  End Class
End Namespace
