' Wraps a Rhino numeric Matrix as Grasshopper goo, with IsValid requiring only a non-null
' reference. The constructors, CastFrom and CastTo(Matrix) share the caller's Matrix object, while
' Duplicate and CastTo(GH_Matrix) go through CloneMatrix to copy every cell. Write stores the row
' and column counts under the indexed key Dimension and each cell under a "row,col" key, and Read
' rebuilds a matrix of that size from those keys. In quick casts the goo offers only itself as a
' matrix; every other conversion returns a default.
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Represents a geometry matrix goo.
  ''' </summary>
  Public Class GH_Matrix
    Inherits GH_Goo(Of Matrix)
    Implements IGH_QuickCast

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    Public Sub New(m As Matrix)
      Value = m
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    Public Sub New(goo As GH_Matrix)
      ' The Matrix reference is stored as is, so this instance and goo point at the same cells
      ' until one is duplicated.
      Value = goo.Value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMatrix()
    End Function

    Public Function DuplicateMatrix() As GH_Matrix
      ' A goo without a matrix duplicates to another empty goo, because CloneMatrix needs a
      ' non-null matrix to read its size.
      If Value Is Nothing Then Return New GH_Matrix()
      Return New GH_Matrix(CloneMatrix(Value))
    End Function

    Public Shared Function CloneMatrix(matrix As Matrix) As Matrix
      ' The copy takes the source's row and column counts and then copies each cell, so a 2x3
      ' source produces a separate 2x3 matrix holding the same six values.
      Dim m As New Matrix(matrix.RowCount, matrix.ColumnCount)
      For x As Integer = 0 To m.RowCount - 1
        For y As Integer = 0 To m.ColumnCount - 1
          m(x, y) = matrix(x, y)
        Next
      Next
      Return m
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function ToString() As String
      If Not IsValid Then Return "Invalid Matrix"
      ' For a matrix with 3 rows and 4 columns this gives "Matrix 3x4".
      Return String.Concat("Matrix ", Value.RowCount, "x", Value.ColumnCount)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a numeric matrix."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Matrix"
      End Get
    End Property

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      If source Is Nothing Then Return False

      If TypeOf source Is Matrix Then
        'Do not duplicate, but share Rhino objects for script access.
        Value = DirectCast(source, Matrix)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(Matrix)) Then
        ' The stored Matrix is handed out without copying, so changes made through the target show
        ' up in this goo.
        target = DirectCast(CType(Value, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Matrix)) Then
        target = DirectCast(CType(Duplicate(), Object), T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The row count is stored at index 0 and the column count at index 1 of the same key, and
      ' Read fetches them in the same order. Write expects a non-null Value.
      writer.SetInt32("Dimension", 0, Value.RowCount)
      writer.SetInt32("Dimension", 1, Value.ColumnCount)
      For j As Integer = 0 To Value.RowCount - 1
        For i As Integer = 0 To Value.ColumnCount - 1
          ' Each cell key joins row and column with a comma, so the cell at row 1, column 2 is
          ' stored as "1,2".
          writer.SetDouble(j & "," & i, Value(j, i))
        Next
      Next
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' GetInt32 is used here without a Try form, so the two dimension entries must be present in
      ' the archive.
      Dim x As Integer = reader.GetInt32("Dimension", 0)
      Dim y As Integer = reader.GetInt32("Dimension", 1)
      Value = New Matrix(x, y)

      Dim item As Double
      For j As Integer = 0 To x - 1
        For i As Integer = 0 To y - 1
          ' The item is reset before each lookup, so any cell that the lookup does not write reads
          ' 0 instead of the previous cell's value.
          item = 0
          reader.TryGetDouble(j & "," & i, item)
          Value(j, i) = item
        Next i
      Next j
      Return True
    End Function

#Region "quickcast"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        ' The matrix is flagged only as a matrix; QC_Num and QC_Int return 0 for every matrix.
        Return GH_QuickCastType.type_matrix
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' A goo without a matrix hashes to 0 rather than dereferencing Nothing.
      If Value Is Nothing Then Return 0
      Return Value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Return QuickCast.Distance(Me, other)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return False
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Return Value
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return 0
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return 0
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return ""
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return New Point3d
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return New Vector3d
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return Nothing
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      Return QuickCast.CompareTo(Me, other)
    End Function

#End Region

  End Class
End Namespace
