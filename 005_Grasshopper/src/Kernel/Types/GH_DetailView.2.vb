Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino.Geometry
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Rhinoceros.Display
Imports System.Windows.Forms
Imports Rhino.DocObjects
Imports System.Drawing
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents a Detail View in Grasshopper
''' </summary>
Public Class GH_DetailView
  Inherits GH_GeometricGoo(Of DetailView)
  Implements IGH_GeometricGooWithObjRef
  Implements IGH_PreviewData

#Region "constructors"
  ''' <summary>
  ''' Default Constructor.
  ''' </summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Duplicating constructor
  ''' </summary>
  ''' <param name="dv"></param>
  Public Sub New(dv As GH_DetailView)
    Me.CloneFrom(dv)
  End Sub

  ''' <summary>
  ''' Value constructor.
  ''' </summary>
  ''' <param name="dv"></param>
  Public Sub New(dv As DetailView)
    MyBase.New(dv)
  End Sub
#End Region

#Region "properties"
  Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
    ' This type never offers a document object reference.
    Return Nothing
  End Function
  ''' <summary>
  ''' Gets the duplicate of this instance. The duplicate shares no memory references with the original.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    ' Requires a held value; the copy is built from DetailView.Duplicate so the two holders share
    ' no view.
    Return New GH_DetailView(CType(m_value.Duplicate(), DetailView))
  End Function
  ''' <summary>
  ''' Gets the duplicate of this instance. The duplicate shares no memory references with the original.
  ''' </summary>
  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    ' Goes through Duplicate, which this class overrides. Otherwise the base Duplicate would call
    ' back into this method without end.
    Return Duplicate()
  End Function
  ''' <summary>
  ''' Create a duplicate of the internal geometry in this holder, if any.
  ''' </summary>
  ''' <returns>A Detail View if any exists, Nothing otherwise.</returns>
  Public Function DuplicateDetailView() As GH_DetailView
    If m_value Is Nothing Then Return Nothing
    Return CType(Duplicate(), GH_DetailView)
  End Function
  ''' <summary>
  ''' Refers to Geometry.IsValid
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return m_value IsNot Nothing AndAlso m_value.IsValid
    End Get
  End Property
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      Return "The geometry is not sensible"
    End Get
  End Property
  ''' <summary>
  ''' Returns a textual representation of the value carried by this container.
  ''' </summary>
  ''' <returns>The string that describes this instance.</returns>
  Public Overrides Function ToString() As String
    ' Requires a held value. The text uses the accurate world bounding box and the viewport name.
    Return String.Format(
      "Detail View: {0} → {1}",
      BoundingBox.ToString(),
      m_value.Viewport.Name)
  End Function
  ''' <summary>
  ''' Gets the concrete BoundingBox of this object in world coordinates.
  ''' </summary>
  ''' <returns></returns>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      ' True asks for the accurate box rather than a quick estimate.
      Return m_value.GetBoundingBox(True)
    End Get
  End Property
  ''' <summary>
  ''' Gets the bounding box of this object after a transformation is applied to the geometry.
  ''' This member is not meant to alter the state of this instance.
  ''' </summary>
  ''' <param name="xform">The transformation to compute the bounding box for.</param>
  ''' <returns>The deformed bounding box.</returns>
  Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
    ' BoundingBox.Transform boxes the eight transformed corners, so under rotation the result can
    ' be larger than a tight box around the transformed view.
    Dim bbx As BoundingBox = m_value.GetBoundingBox(True)
    bbx.Transform(xform)
    Return bbx
  End Function
  ''' <summary>
  ''' Gets or sets the Detail View held by this container.
  ''' </summary>
  Public Overloads Overrides Property Value As DetailView
    Get
      Return m_value
    End Get
    Set(dv As DetailView)
      ' Unlike the base setter, this stores the given instance without duplicating it, so the
      ' caller and this holder share it. Either way any reference is cleared.
      If (dv Is Nothing) Then
        m_value = Nothing
        m_reference = Nothing
      Else
        m_value = dv
        m_reference = Nothing
      End If
    End Set
  End Property
  ''' <summary>
  ''' Gets a short but descriptive overview of what type of input should be associated with this data.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a Detail View object"
    End Get
  End Property
  ''' <summary>
  ''' Gets the full type name of this object instance. Typically this name is based on the class name.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "DetailView"
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the specific viewport contained within this detailview.
  ''' </summary>
  Public Property Viewport As ModelDetailViewport
    Get
      Return ModelDetailViewport.Wire(m_value.Viewport.Detail)
    End Get
    Set(value As ModelDetailViewport)

    End Set
  End Property

#End Region

#Region "NOP"
  ''' <summary>
  ''' These overrides replace base versions that throw NotSupportedException. The view is always
  ''' treated as loaded, even when empty.
  ''' </summary>
  Public Overrides Sub ClearCaches()
  End Sub
  Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides Function LoadGeometry() As Boolean
    Return True
  End Function
  Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
    Return True
  End Function
#End Region

#Region "transformations"
  ''' <summary>
  ''' Moves, rotates or scales this Detail View by applying a transformation.
  ''' </summary>
  ''' <param name="xform">The transformation to apply.</param>
  Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
    MyBase.ClearCaches()
    Return Nothing
  End Function
  ''' <summary>
  ''' Morphs this Detail View using a spacemorph.
  ''' </summary>
  ''' <param name="xmorph">The morph to apply.</param>
  Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
    If (xmorph Is Nothing) Then
      Throw New ArgumentNullException("xmorph", "Morph cannot be null")
    End If
    MyBase.ClearCaches()
    Return Nothing
  End Function
#End Region

#Region "input and casting"
  Public Overrides Function ScriptVariable() As Object
    ' Scripts receive this wrapper rather than the DetailView it holds.
    Return Me
  End Function
  ''' <summary>
  ''' Attempt to cast this object to the target type.
  ''' </summary>
  ''' <param name="target">The address of the target object.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
    ' An empty holder still succeeds and yields Nothing. Otherwise a duplicate is handed out, so
    ' the receiver cannot alter the held view.
    If (GetType(Q).IsAssignableFrom(GetType(DetailView))) Then
      If (m_value Is Nothing) Then
        target = Nothing
        Return True
      End If

      target = CType(CType(m_value.Duplicate(), [Object]), Q)
      Return True
    End If

    Return False
  End Function
#End Region

#Region "serialisation"
  ''' <summary>
  ''' Serialization support method.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    Dim dv As DetailView = Nothing
    If (Value IsNot Nothing) Then
      dv = Value.Duplicate()
    End If

    If dv Is Nothing Then
      writer.CreateChunk("Detail View")
      Return True
    End If

    writer.CreateChunk("Detail View")
    Return True
  End Function
  ''' <summary>
  ''' Deserialization support method.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Dim cc As GH_IO.Serialization.GH_Chunk = reader.FindChunk("Detail View")

    Value = Nothing

    Return True
  End Function
#End Region

#Region "clipping box"
  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      ' Same accurate box as Boundingbox; requires a held value.
      Return Boundingbox
    End Get
  End Property
#End Region

#Region "preview"
  Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
  End Sub

  Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    Return
  End Sub
#End Region
End Class
End Namespace
