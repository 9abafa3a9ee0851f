Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters


Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a traditional matrix in Grasshopper.
  ''' </summary>
  Public Class GH_Matrix
    Inherits GH_Goo(Of Matrix)
    Implements IGH_QuickCast

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class
    ''' without any content.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class
    ''' as a duplicate of another matrix. This copy constructor duplicates
    ''' all content areas to avoid shared references.
    ''' </summary>
    ''' <param name="matrix">Matrix to clone.</param>
    Public Sub New(ByVal matrix As Matrix)
      ' Passing Nothing leaves the instance empty, and IsValid then reports False.
      If (matrix IsNot Nothing) Then
        m_value = GH_Matrix.CloneMatrix(matrix)
      End If
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class as
    ''' a Duplicate of another <paramref name="other"/> instance. This copy constructor
    ''' duplicates all content areas to avoid shared references.
    ''' </summary>
    ''' <param name="other">Matrix to duplicate.</param>
    Public Sub New(ByVal other As GH_Matrix)
      ' An empty source gives an empty duplicate rather than an exception.
      If (other IsNot Nothing AndAlso other.m_value IsNot Nothing) Then
        m_value = CloneMatrix(other.m_value)
      End If
    End Sub
#End Region

#Region " Properties & Methods "
    ''' <summary>
    ''' Implements <see cref="IGH_Goo.Duplicate"/>.
    ''' Simply calls the <see cref="DuplicateMatrix"/> overload.
    ''' </summary>
    ''' <returns>A duplicate of this Matrix.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateMatrix
    End Function

    ''' <summary>
    ''' Overloads the base method to return a proper clone of this container.
    ''' </summary>
    ''' <returns>A new Matrix with a copy of the value content of this instance.</returns>
    Public Function DuplicateMatrix() As GH_Matrix
      Return New GH_Matrix(Me)
    End Function

    ''' <summary>
    ''' Creates a copy of a given matrix object.
    ''' </summary>
    ''' <param name="matrix">Matrix to duplicate.</param>
    ''' <returns>A new matrix that is a duplicate of the given matrix.</returns>
    Public Shared Function CloneMatrix(ByVal matrix As Matrix) As Matrix
      ' A missing source gives a missing result instead of an exception.
      If (matrix Is Nothing) Then Return Nothing
      ' Copy element by element into a new matrix, so the result shares no storage with the
      ' source.
      Dim m As Matrix = New Matrix(matrix.RowCount, matrix.ColumnCount)
      For r As Integer = 0 To matrix.RowCount - 1 Step 1
        For c As Integer = 0 To matrix.ColumnCount - 1 Step 1
          m(r, c) = matrix.Item(r, c)
        Next
      Next
      Return m
    End Function

    ''' <summary>
    ''' Gets a value indicating whether this instance contains a valid matrix.
    ''' </summary>
    ''' <returns>Valid if the current matrix is valid.</returns>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' An empty instance is never valid.
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Formats the content to a string.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatMatrix(Me)
    End Function

    ''' <summary>
    ''' The user readable description of this Type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "An arbitrarily sized matrix"
      End Get
    End Property

    ''' <summary>
    ''' The user readable name of this Type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Matrix"
      End Get
    End Property

    ''' <summary>
    ''' Implements <see cref="IGH_Goo.ScriptVariable"/>. 
    ''' Gets a copy of the value of this Matrix.
    ''' </summary>
    ''' <returns>This Matrix value.</returns>
    Public Overrides Function ScriptVariable() As Object
      ' Scripts get a copy, so changes made in a script do not reach the stored matrix.
      Return CloneMatrix(m_value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      If GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both) Then Return True
      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then Return False

      ' Test Matrix before Transform, so a target type that can hold either, such as Object, gets
      ' a Matrix copy and never a Transform.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix) Then
        ' Hand out a copy so the caller cannot change the matrix stored in this instance.
        Dim q_matrix As Object = CloneMatrix(m_value)
        target = DirectCast(q_matrix, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_transform) Then
        ' Start from identity so that a 3×4 matrix keeps the fourth row at 0,0,0,1 and becomes an
        ' affine transform. Any size other than 3×4 or 4×4 falls through and returns False.
        If m_value.ColumnCount = 4 AndAlso m_value.RowCount = 3 Then
          Dim q_transform As Transform = Transform.Identity
          q_transform.M00 = m_value(0, 0) : q_transform.M01 = m_value(0, 1) : q_transform.M02 = m_value(0, 2) : q_transform.M03 = m_value(0, 3)
          q_transform.M10 = m_value(1, 0) : q_transform.M11 = m_value(1, 1) : q_transform.M12 = m_value(1, 2) : q_transform.M13 = m_value(1, 3)
          q_transform.M20 = m_value(2, 0) : q_transform.M21 = m_value(2, 1) : q_transform.M22 = m_value(2, 2) : q_transform.M23 = m_value(2, 3)

          Dim q_transform_object As Object = q_transform
          target = DirectCast(q_transform_object, T)
          Return True
        ElseIf m_value.ColumnCount = 4 AndAlso m_value.RowCount = 4 Then
          Dim q_transform As Transform = Transform.Identity
          q_transform.M00 = m_value(0, 0) : q_transform.M01 = m_value(0, 1) : q_transform.M02 = m_value(0, 2) : q_transform.M03 = m_value(0, 3)
          q_transform.M10 = m_value(1, 0) : q_transform.M11 = m_value(1, 1) : q_transform.M12 = m_value(1, 2) : q_transform.M13 = m_value(1, 3)
          q_transform.M20 = m_value(2, 0) : q_transform.M21 = m_value(2, 1) : q_transform.M22 = m_value(2, 2) : q_transform.M23 = m_value(2, 3)
          q_transform.M30 = m_value(3, 0) : q_transform.M31 = m_value(3, 1) : q_transform.M32 = m_value(3, 2) : q_transform.M33 = m_value(3, 3)

          Dim q_transform_object As Object = q_transform
          target = DirectCast(q_transform_object, T)
          Return True
        End If
      End If

      Return False
    End Function

#End Region

#Region " I/O methods "
    ''' <summary>
    ''' Writes the content of the Matrix to stream.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' An empty instance writes no items but still reports success. Read then finds no "rows"
      ' item and yields an empty instance.
      If (Value IsNot Nothing) Then
        writer.SetInt32("rows", Value.RowCount)
        writer.SetInt32("columns", Value.ColumnCount)
        For r As Integer = 0 To Value.RowCount - 1 Step 1
          For c As Integer = 0 To Value.ColumnCount - 1 Step 1
            ' Cells are stored one item each under "row;column", e.g. a 3×4 matrix writes 12
            ' doubles from "0;0" to "2;3".
            writer.SetDouble(String.Format("{0};{1}", r, c), Value.Item(r, c))
          Next
        Next
      End If
      Return True
    End Function

    ''' <summary>
    ''' Reads the content of the Matrix from stream.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Clear first, so a record lacking "rows" or "columns" leaves this instance empty rather
      ' than keeping an earlier value.
      Value = Nothing

      If (reader.ItemExists("rows")) Then
        If (reader.ItemExists("columns")) Then
          Dim r As Integer = reader.GetInt32("rows")
          Dim c As Integer = reader.GetInt32("columns")
          Value = New Matrix(r, c)
          For i As Integer = 0 To r - 1 Step 1
            For j As Integer = 0 To c - 1 Step 1
              ' Each cell starts at 0, so no value from the previous cell is carried into the
              ' next.
              Dim a As Double = 0
              ' The key format must match Write, e.g. row 2, column 3 is stored under "2;3".
              reader.TryGetDouble(String.Format("{0};{1}", i, j), a)
              Value.Item(i, j) = a
            Next
          Next
        End If
      End If
      Return True
    End Function
#End Region

#Region " IGH_QuickCast Members "
    ''' <summary>
    ''' Gets the type of this type. Never returns GH_QuickCastType.invalid.
    ''' </summary>
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.matrix
      End Get
    End Property
    ''' <summary>
    ''' Gets an integer hash code for this instance. 
    ''' </summary>
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' All empty instances share the hash 0.
      If m_value Is Nothing Then Return 0
      Return m_value.GetHashCode()
    End Function
    ''' <summary>
    ''' Calculates the distance 'within this type'.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' Every pair of matrices is at distance 1, whatever their size or content. Any other type
      ' throws.
      Select Case other.QC_Type
        Case GH_QuickCastType.matrix : Return 1
      End Select
      Throw New InvalidOperationException("GH_Integer.QC_Distance cannot be called with a parameter of type " & other.GetType.FullName)
    End Function

    ''' <summary>Cannot cast Matrix to Boolean.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Boolean")
    End Function
    ''' <summary>Cannot cast Matrix to Complex.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Complex number")
    End Function
    ''' <summary>Casts a Matrix to a Matrix.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      ' Returns a copy, and Nothing when the instance is empty.
      Return GH_Matrix.CloneMatrix(m_value)
    End Function
    ''' <summary>Cannot cast Matrix to Integer.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Integer")
    End Function
    ''' <summary>Cannot cast Matrix to Double.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Double")
    End Function
    ''' <summary>Cannot cast Matrix to String.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Throw New InvalidCastException("GH_Matrix cannot be converted into text")
    End Function
    ''' <summary>Cannot cast Matrix to Point3d.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Point3d")
    End Function
    ''' <summary>Cannot cast Matrix to Vector3d.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Vector3d")
    End Function
    ''' <summary>Cannot cast Matrix to Color.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Color")
    End Function
    ''' <summary>Cannot cast Matrix to Interval.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Interval")
    End Function
    ''' <summary>
    ''' Compares this instance with another QuickCast instance. Assumes all QuickCast checks have been done,
    ''' and that the compared instance is compatible with this type.
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different kinds are ordered by their quick-cast type before anything else.
      If (QC_Type <> other.QC_Type) Then Return QC_Type.CompareTo(other.QC_Type)

      ' Once the types match, the other value must be a GH_Matrix, or this cast throws.
      Dim b As Matrix = DirectCast(other, GH_Matrix).Value
      ' An empty matrix sorts before any non-empty one, and two empty matrices are equal.
      If (m_value Is Nothing) Then
        If (b Is Nothing) Then
          Return 0
        Else
          Return -1
        End If
      End If
      If (b Is Nothing) Then Return 1

      ' Order first by row count, then by column count, then cell by cell in row-major order. For
      ' example, a 2×5 matrix sorts before any 3×1 matrix.
      Dim c As Integer = m_value.RowCount.CompareTo(b.RowCount)
      If (c <> 0) Then Return c
      c = m_value.ColumnCount.CompareTo(b.ColumnCount)
      If (c <> 0) Then Return c

      For i As Integer = 0 To m_value.RowCount - 1 Step 1
        For j As Integer = 0 To m_value.ColumnCount - 1 Step 1
          ' The first differing cell decides the result. Later cells are not looked at.
          c = m_value.Item(i, j).CompareTo(b.Item(i, j))
          If (c <> 0) Then Return c
        Next
      Next
      Return 0
    End Function

#End Region

  End Class
End Namespace
