' Wraps a Rhino mesh face, a value holding three or four vertex indices, as a Grasshopper data
' item that can be duplicated, cast, serialized and edited. The face lives in the base class
' value. Write stores its four indices under keys A to D, and Read sets them back on that stored
' value. The nested proxy exposes the indices to a property grid. Because the face is a structure,
' each proxy setter takes a copy from Owner.Value, changes one index and assigns the copy back.
Imports System.ComponentModel
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types


  Public Class GH_MeshFace
    Inherits GH_Goo(Of MeshFace)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_MeshFace"/> class.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds a triangular face from three vertex indices; the four-index overload below builds a
    ''' quad.
    ''' </summary>
    Public Sub New(nA As Int32, nB As Int32, nC As Int32)
      MyBase.New(New MeshFace(nA, nB, nC))
    End Sub
    Public Sub New(nA As Int32, nB As Int32, nC As Int32, nD As Int32)
      MyBase.New(New MeshFace(nA, nB, nC, nD))
    End Sub
    Public Sub New(other As Rhino.Geometry.MeshFace)
      MyBase.New(other)
    End Sub
    ''' <summary>
    ''' Copies only the face value, and since MeshFace is a structure the new instance shares no
    ''' state with other.
    ''' </summary>
    Public Sub New(other As GH_MeshFace)
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMeshFace()
    End Function

    Public Function DuplicateMeshFace() As GH_MeshFace
      Return New GH_MeshFace(Me)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_MeshFaceProxy(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' The parameterless check has no vertex count, so it cannot test the indices against any
        ' mesh.
        Return m_value.IsValid()
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatMeshFaceValidity(m_value, "MeshFace")
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Polygonal mesh face (triangle or quadrangle)"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Meshface"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatMeshFace(Me)
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHMeshFace(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Succeeds only when T can hold a Rhino MeshFace, for example MeshFace itself or Object; any
      ' other target returns False and leaves target untouched.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_meshface) Then 'RH-62076
        ' Boxing through Object lets DirectCast convert to the generic T, which a direct cast from
        ' MeshFace would not allow.
        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' All four indices are written whatever the face kind, so Read restores a triangle or a quad
      ' exactly.
      writer.SetInt32("A", m_value.A)
      writer.SetInt32("B", m_value.B)
      writer.SetInt32("C", m_value.C)
      writer.SetInt32("D", m_value.D)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' m_value is a field, so each index is set on the stored face itself rather than on a copy.
      m_value.A = reader.GetInt32("A")
      m_value.B = reader.GetInt32("B")
      m_value.C = reader.GetInt32("C")
      m_value.D = reader.GetInt32("D")
      Return True
    End Function

#Region "Proxy Class"
    Public Class GH_MeshFaceProxy
      Inherits GH_GooProxy(Of GH_MeshFace)

      Public Sub New(nValue As GH_MeshFace)
        MyBase.New(nValue)
      End Sub

      <Description("Index of first corner"), Category("Indices"), RefreshProperties(RefreshProperties.All)>
      Public Property A As Int32
        Get
          Return Owner.Value.A
        End Get
        Set
          ' Negative input is clamped to zero, so -3 becomes 0; no upper bound is applied.
          value = Math.Max(value, 0)
          ' Owner.Value returns a copy of the structure, so the edit only takes effect once the
          ' copy is assigned back.
          Dim face As MeshFace = Owner.Value
          face.A = value
          Owner.Value = face
        End Set
      End Property

      <Description("Index of second corner"), Category("Indices"), RefreshProperties(RefreshProperties.All)>
      Public Property B As Int32
        Get
          Return Owner.Value.B
        End Get
        Set
          value = Math.Max(value, 0)
          Dim face As MeshFace = Owner.Value
          face.B = value
          Owner.Value = face
        End Set
      End Property

      <Description("Index of third corner"), Category("Indices"), RefreshProperties(RefreshProperties.All)>
      Public Property C As Int32
        Get
          Return Owner.Value.C
        End Get
        Set
          value = Math.Max(value, 0)
          Dim face As MeshFace = Owner.Value
          face.C = value
          Owner.Value = face
        End Set
      End Property

      <Description("Index of fourth corner"), Category("Indices"), RefreshProperties(RefreshProperties.All)>
      Public Property D As Int32
        Get
          Return Owner.Value.D
        End Get
        Set
          value = Math.Max(value, 0)
          Dim face As MeshFace = Owner.Value
          face.D = value
          Owner.Value = face
        End Set
      End Property

      <Description("Index of fourth corner"), Category("Topology"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Kind As String
        Get
          ' An invalid face reports Degenerate before its triangle or quad shape is examined.
          If Owner.IsValid Then
            If Owner.Value.IsTriangle Then
              Return "Triangle"
            Else
              Return "Quad"
            End If
          Else
            Return "Degenerate"
          End If
        End Get
      End Property


    End Class

#End Region

  End Class

End Namespace
