#Region "Imports"
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino.Geometry
#End Region

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_Matrix defines a Grasshopper Goo wrapper class for 
  ''' <see cref="Rhino.Geometry.Matrix"/> objects.
  ''' </summary>
  Public Class GH_Matrix
    Inherits GH_Goo(Of Matrix)
    Implements IGH_QuickCast

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class, wrapping 
    ''' an existing <see cref="Rhino.Geometry.Matrix"/>.
    ''' </summary>
    ''' <param name="matrix">A Rhino matrix object.</param>
    Public Sub New(matrix As Matrix)
      ' Matrix is a class, so the matrix is cloned; sharing the caller's instance would let later
      ' edits on either side reach the other. Nothing leaves the value empty, and IsValid then
      ' reports False.
      If matrix Is Nothing Then Return
      m_value = CloneMatrix(matrix)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class, wrapping the 
    ''' underlying matrix value of <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">Matrix to wrap.</param>
    Public Sub New(other As GH_Matrix)
      ' A null wrapper, or one holding no matrix, gives an empty instance instead of throwing.
      If other Is Nothing Then Return
      If other.m_value Is Nothing Then Return
      m_value = CloneMatrix(other.m_value)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Matrix and underlying Matrix.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMatrix()
    End Function

    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Matrix and underlying Matrix.</returns>
    Public Function DuplicateMatrix() As GH_Matrix
      Return New GH_Matrix(Me)
    End Function

    ''' <summary>
    ''' Duplicates an instance of <see cref="Rhino.Geometry.Matrix"/>.
    ''' </summary>
    ''' <param name="matrix">Original matrix to duplicate.</param>
    ''' <returns>A new matrix with the same content as the original.</returns>
    Public Shared Function CloneMatrix(matrix As Matrix) As Matrix
      If matrix Is Nothing Then
        Return Nothing
      End If

      ' Copies element by element into a new matrix of the same size, so the result shares no
      ' storage with the source.
      Dim rc As New Rhino.Geometry.Matrix(matrix.RowCount, matrix.ColumnCount)
      For r As Integer = 0 To matrix.RowCount - 1
        For c As Integer = 0 To matrix.ColumnCount - 1
          rc(r, c) = matrix(r, c)
        Next
      Next

      Return rc
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets a value indicating whether or not this matrix is considered valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' An empty wrapper is invalid rather than throwing.
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Provides an implementation of the ToString() method. 
    ''' This implementation calls <see cref="GH_Format.FormatMatrix(Grasshopper.Kernel.Types.GH_Matrix)"/>.
    ''' </summary>
    ''' <returns>A string with formatted, numeric values.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatMatrix(Me)
    End Function

    ''' <summary>
    ''' Returns the type description of this data.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "An arbitrarily sized matrix"
      End Get
    End Property

    ''' <summary>
    ''' Gets the type name of this Goo type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Matrix"
      End Get
    End Property

    ''' <summary>
    ''' Gets a deep duplicate of Value that is suitable for 
    ''' being used as a script variable.
    ''' </summary>
    ''' <returns>A deep duplicate of the <see cref="Matrix"/>.</returns>
    Public Overrides Function ScriptVariable() As Object
      ' Scripts get a clone, so editing the matrix in a script does not change the stored value.
      Return CloneMatrix(m_value)
    End Function
#End Region

#Region "Casting Methods"
    ''' <summary>
    ''' Attempt to cast a raw instance to this wrapper.
    ''' </summary>
    ''' <param name="source">Instance to cast from.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both)
    End Function

    ''' <summary>
    ''' Attempt to cast this wrapper to a raw instance.
    ''' </summary>
    ''' <typeparam name="T">Type to cast to.</typeparam>
    ''' <param name="target">Instance of the output type or any assignable type.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Abort casting if the Value is null.
      If m_value Is Nothing Then
        Return False
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix) Then
        ' The target receives a clone, never the stored instance.
        target = DirectCast(CObj(CloneMatrix(m_value)), T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "I/O methods"
    ''' <summary>
    ''' Writes the underlying Rhino data type to a Grasshopper Binary Writer.
    ''' </summary>
    ''' <param name="writer">Writer to write data to.</param>
    ''' <returns>True on success; false on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Value IsNot Nothing Then
        ' Layout is "rows" and "columns", then one double per element keyed "row;column". Example:
        ' a 2 by 3 matrix writes keys "0;0" through "1;2", six doubles in all. An empty wrapper
        ' writes nothing and still reports success.
        writer.SetInt32("rows", Value.RowCount)
        writer.SetInt32("columns", Value.ColumnCount)
        For r As Integer = 0 To Value.RowCount - 1
          For c As Integer = 0 To Value.ColumnCount - 1
            writer.SetDouble(String.Format("{0};{1}", r, c), Value(r, c))
          Next
        Next
      End If
      Return True
    End Function

    ''' <summary>
    ''' Reads an underlying Rhino data type from a Grasshopper Binary Reader.
    ''' </summary>
    ''' <param name="reader">Reader to read data from.</param>
    ''' <returns>True on success; false on failure.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Value is reset first, so a file without "rows" and "columns" leaves it empty. Success is
      ' reported in either case.
      Value = Nothing
      If reader.ItemExists("rows") AndAlso reader.ItemExists("columns") Then
        Dim r As Integer = reader.GetInt32("rows")
        Dim c As Integer = reader.GetInt32("columns")

        Value = New Matrix(r, c)

        For i As Integer = 0 To r - 1
          For j As Integer = 0 To c - 1
            ' t is reset for each element so a value read for an earlier cell is never carried
            ' into a cell whose key is absent.
            Dim t As Double = 0
            reader.TryGetDouble(String.Format("{0};{1}", i, j), t)
            Value(i, j) = t
          Next
        Next
      End If

      Return True
    End Function
#End Region

#Region "IGH_QuickCast Members"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.matrix
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' An empty wrapper hashes to 0.
      If m_value Is Nothing Then Return 0
      Return m_value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.matrix
          ' Every pair of matrices is at distance 1, whatever their size or content; other types
          ' throw.
          Return 1.0
        Case Else
          Throw New InvalidOperationException("GH_Integer.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Boolean")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Complex number")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      ' Returns a clone so callers cannot alter the stored matrix.
      Return CloneMatrix(m_value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Integer")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Double")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Throw New InvalidCastException("GH_Matrix cannot be converted into text")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Point3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Vector3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Color")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      ' Comparison of matrices.
      Dim other_matrix As Matrix = DirectCast(other, GH_Matrix).Value
      ' Any value reporting the matrix quick-cast type must be a GH_Matrix, or the cast above
      ' throws. Empty values sort before any matrix, and two empty values compare equal.
      If m_value Is Nothing Then
        If other_matrix Is Nothing Then
          Return 0
        End If
        Return -1
      End If
      If other_matrix Is Nothing Then
        Return 1
      End If

      ' Sort by size first, then element by element.
      Dim rc As Integer = 0
      ' Order is rows, then columns, then elements row by row. Example: a 2 by 3 matrix sorts
      ' before a 3 by 1 matrix because it has fewer rows, even though it has more columns.
      rc = m_value.RowCount.CompareTo(other_matrix.RowCount)
      If rc <> 0 Then Return rc
      rc = m_value.ColumnCount.CompareTo(other_matrix.ColumnCount)
      If rc <> 0 Then Return rc

      For i As Integer = 0 To m_value.RowCount - 1
        For j As Integer = 0 To m_value.ColumnCount - 1
          ' Double.CompareTo places NaN below every number and equal to another NaN, so the
          ' ordering stays consistent even for such elements.
          rc = m_value(i, j).CompareTo(other_matrix(i, j))
          If rc <> 0 Then Return rc
        Next
      Next

      Return 0
    End Function
#End Region
  End Class

End Namespace
