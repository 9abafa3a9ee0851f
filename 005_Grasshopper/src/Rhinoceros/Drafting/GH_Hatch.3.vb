' Wraps a Rhino Hatch as geometric Grasshopper data that either holds its own geometry or refers
' to a document object by id and loads a copy on demand. Alongside the geometry it keeps a
' pattern, a background colour and a boundary-visibility flag, and duplication and goo-to-goo
' casting carry these over. Boundaries, pattern lines and the solid fill are computed from the
' hatch on every read. Preview, baking and content pushing all work from the same m_value.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Represents a Rhino hatch in Grasshopper.
  ''' </summary>
  Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Hatch)
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_GeometricGooWithObjRef

#Region "Fields"

    ''' <summary>
    ''' Id of the referenced Rhino object; Guid.Empty means the hatch is not tied to any document
    ''' object.
    ''' </summary>
    Private m_referenceId As Guid
    Private m_pattern As GH_ModelHatchPattern
    Private m_backgroundColor As Color
    Private m_boundaryVisible As Boolean

#End Region

#Region "Methods"

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' With no reference id there is no object to point at, so Nothing is returned instead of an
      ' ObjRef to Guid.Empty.
      If m_referenceId = Guid.Empty Then Return Nothing
      Return New ObjRef(m_referenceId)
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateHatch()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateHatch()
    End Function

    ''' <summary>
    ''' Create a duplicate of this hatch.
    ''' </summary>
    Public Function DuplicateHatch() As GH_Hatch
      Dim dup As New GH_Hatch()
      ' Only the Hatch geometry is duplicated and the other fields are assigned; a missing value
      ' stays Nothing in the copy.
      If m_value IsNot Nothing Then dup.m_value = CType(m_value.Duplicate(), Hatch)
      ' The reference id is kept, so the duplicate still points at the same document object;
      ' Transform and Morph clear it on their copies.
      dup.m_referenceId = m_referenceId
      dup.m_pattern = m_pattern
      dup.m_backgroundColor = m_backgroundColor
      dup.m_boundaryVisible = m_boundaryVisible
      Return dup
    End Function

#End Region

#Region "Properties"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value IsNot Nothing AndAlso m_value.IsValid
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If m_value Is Nothing Then Return "No hatch data"
        Dim log As String = Nothing
        ' IsValidWithLog fills log with the reason; the empty string returned otherwise signals
        ' valid geometry.
        If Not m_value.IsValidWithLog(log) Then Return log
        Return String.Empty
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        ' Passing True requests an accurate box rather than a quick estimate.
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    ''' <inheritdoc/>
    Public Overrides Property Value As Hatch
      Get
        Return m_value
      End Get
      Set(value As Hatch)
        m_value = value
        ' New geometry is detached from any document object by clearing the id, so it is no longer
        ' treated as referenced.
        m_referenceId = Guid.Empty
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Rhino hatch Grasshopper data type."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Hatch"
      End Get
    End Property

    ''' <summary>
    ''' Hatch pattern of this hatch.
    ''' </summary>
    Public Property Pattern As GH_ModelHatchPattern
      Get
        Return m_pattern
      End Get
      Set(value As GH_ModelHatchPattern)
        m_pattern = value
      End Set
    End Property

    ''' <summary>
    ''' Background fill color of this hatch.
    ''' </summary>
    Public Property BackgroundColor As Color
      Get
        Return m_backgroundColor
      End Get
      Set(value As Color)
        m_backgroundColor = value
      End Set
    End Property

    ''' <summary>
    ''' Whether the boundary of this hatch is displayed.
    ''' </summary>
    Public Property BoundaryVisible As Boolean
      Get
        Return m_boundaryVisible
      End Get
      Set(value As Boolean)
        m_boundaryVisible = value
      End Set
    End Property

    ''' <summary>
    ''' Outer and inner boundary curves of this hatch.
    ''' </summary>
    Public ReadOnly Property Boundaries As Curve()
      Get
        ' An empty array rather than Nothing lets callers such as DrawViewportWires loop without a
        ' null check.
        If m_value Is Nothing Then Return New Curve() {}
        Dim curves As New List(Of Curve)
        ' True fetches outer loops and False inner ones, so all outer curves come before any inner
        ' curve; a square outline with a round hole gives the square first, then the circle.
        Dim outer = m_value.Get3dCurves(True)
        If outer IsNot Nothing Then curves.AddRange(outer)
        Dim inner = m_value.Get3dCurves(False)
        If inner IsNot Nothing Then curves.AddRange(inner)
        Return curves.ToArray()
      End Get
    End Property

    ''' <summary>
    ''' Pattern lines of this hatch.
    ''' </summary>
    Public ReadOnly Property Lines As Line()
      Get
        If m_value Is Nothing Then Return New Line() {}
        Dim lineList As New List(Of Line)
        ' Explode runs on every read; each piece that is a linear curve becomes a Line between its
        ' end points, and anything else is skipped.
        Dim pieces = m_value.Explode()
        If pieces IsNot Nothing Then
          For Each piece In pieces
            Dim segment = TryCast(piece, Curve)
            If segment IsNot Nothing AndAlso segment.IsLinear() Then
              lineList.Add(New Line(segment.PointAtStart, segment.PointAtEnd))
            End If
          Next
        End If
        Return lineList.ToArray()
      End Get
    End Property

    ''' <summary>
    ''' Solid fill of this hatch.
    ''' </summary>
    Public ReadOnly Property Brep As Brep
      Get
        If m_value Is Nothing Then Return Nothing
        ' The first Brep among the exploded pieces is returned; with no hatch, or no Brep piece,
        ' the result is Nothing.
        Dim pieces = m_value.Explode()
        If pieces IsNot Nothing Then
          For Each piece In pieces
            Dim solid = TryCast(piece, Brep)
            If solid IsNot Nothing Then Return solid
          Next
        End If
        Return Nothing
      End Get
    End Property

    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Hatch"
      Return "Hatch"
    End Function

#End Region

#Region "Referencing"

    ''' <inheritdoc/>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_referenceId
      End Get
      Set(value As Guid)
        m_referenceId = value
      End Set
    End Property

    ''' <inheritdoc/>
    Public Overrides Sub ClearCaches()
      ' Only referenced hatches drop their geometry, because LoadGeometry can fetch it again by
      ' id; a hatch without a reference keeps m_value.
      If IsReferencedGeometry Then m_value = Nothing
    End Sub

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Geometry that is already loaded is not refreshed from the document.
      If IsGeometryLoaded Then Return True
      If doc Is Nothing OrElse m_referenceId = Guid.Empty Then Return False

      Dim obj = doc.Objects.FindId(m_referenceId)
      If obj Is Nothing Then Return False

      Dim hatchGeometry = TryCast(obj.Geometry, Hatch)
      If hatchGeometry Is Nothing Then Return False

      ' A duplicate is stored, so changes made through this wrapper never touch the document
      ' object.
      m_value = CType(hatchGeometry.Duplicate(), Hatch)
      Return True
    End Function

#End Region

#Region "Transformation"

    ''' <inheritdoc/>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If m_value Is Nothing Then Return Nothing
      Dim dup = DuplicateHatch()
      ' The transformed copy no longer matches the document object, so its reference is cleared;
      ' the original wrapper is untouched.
      dup.m_referenceId = Guid.Empty
      dup.m_value.Transform(xform)
      Return dup
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If m_value Is Nothing Then Return Nothing
      Dim dup = DuplicateHatch()
      dup.m_referenceId = Guid.Empty
      ' When the morph fails the result is Nothing, not the unmorphed copy.
      If Not xmorph.Morph(dup.m_value) Then Return Nothing
      Return dup
    End Function

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(source As Object) As Boolean
      If source Is Nothing Then Return False

      Dim other = TryCast(source, GH_Hatch)
      If other IsNot Nothing Then
        ' Geometry is taken by reference, not duplicated, so both wrappers share one Hatch
        ' instance until one of them is reassigned.
        m_value = other.m_value
        m_referenceId = other.m_referenceId
        m_pattern = other.m_pattern
        m_backgroundColor = other.m_backgroundColor
        m_boundaryVisible = other.m_boundaryVisible
        Return True
      End If

      ' Other goo is unwrapped to its script value, so any goo whose ScriptVariable is a Hatch
      ' converts too; pattern, colour and boundary flag keep their current values in that case.
      If TypeOf source Is IGH_Goo Then source = CType(source, IGH_Goo).ScriptVariable()

      Dim hatchGeometry = TryCast(source, Hatch)
      If hatchGeometry IsNot Nothing Then
        m_value = hatchGeometry
        m_referenceId = Guid.Empty
        Return True
      End If

      ' Sources that are neither GH_Hatch nor Hatch fail here; no base cast is attempted.
      Return False
    End Function

    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      ' Because the test is IsAssignableFrom, asking for GeometryBase or Object also returns the
      ' stored Hatch itself, not a copy.
      If m_value IsNot Nothing AndAlso GetType(T).IsAssignableFrom(GetType(Hatch)) Then
        target = CType(CType(m_value, Object), T)
        Return True
      End If

      Return MyBase.CastTo(target)
    End Function

    Public Overrides Function ScriptVariable() As Object
      Return m_value
    End Function

#End Region

#Region "I/O"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The reference id is always written, even when empty, while geometry is written only if
      ' loaded; a referenced hatch whose cache was cleared saves only its id.
      writer.SetGuid("RefID", m_referenceId)
      If m_value IsNot Nothing Then writer.SetByteArray("Hatch", GH_Convert.CommonObjectToByteArray(m_value))
      writer.SetDrawingColor(NameOf(BackgroundColor), m_backgroundColor)
      writer.SetBoolean(NameOf(BoundaryVisible), m_boundaryVisible)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Id and geometry are reset first so missing items leave them empty; colour and boundary
      ' flag keep their current values when absent. Key names must match those in Write.
      m_referenceId = Guid.Empty
      m_value = Nothing

      If reader.ItemExists("RefID") Then m_referenceId = reader.GetGuid("RefID")
      If reader.ItemExists("Hatch") Then m_value = GH_Convert.ByteArrayToCommonObject(Of Hatch)(reader.GetByteArray("Hatch"))
      If reader.ItemExists(NameOf(BackgroundColor)) Then m_backgroundColor = reader.GetDrawingColor(NameOf(BackgroundColor))
      If reader.ItemExists(NameOf(BoundaryVisible)) Then m_boundaryVisible = reader.GetBoolean(NameOf(BoundaryVisible))

      Return True
    End Function

#End Region

#Region "IGH_PreviewData"

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If m_value Is Nothing Then Return
      ' The fill uses the preview material's diffuse colour with a transparent boundary; outlines
      ' come from DrawViewportWires instead.
      args.Pipeline.DrawHatch(m_value, args.Material.Diffuse, Color.Transparent)
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then Return
      ' Boundaries rebuilds the curve array on each draw call.
      For Each boundary In Boundaries
        args.Pipeline.DrawCurve(boundary, args.Color, args.Thickness)
      Next
    End Sub

#End Region

#Region "IGH_BakeAwareData"

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing OrElse doc Is Nothing Then Return False
      ' Missing attributes are replaced with the document defaults, so AddHatch always receives an
      ' attributes object.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      obj_guid = doc.Objects.AddHatch(m_value, att)
      ' AddHatch returns Guid.Empty when the document does not accept the hatch, and that maps to
      ' False.
      Return obj_guid <> Guid.Empty
    End Function

#End Region

#Region "IGH_PushAwareContentGeometry"

    Private Function GetGeometryContent(context As PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' Hands over the stored hatch itself; False only when no geometry is loaded.
      geometry = m_value
      Return geometry IsNot Nothing
    End Function

#End Region

  End Class

End Namespace
