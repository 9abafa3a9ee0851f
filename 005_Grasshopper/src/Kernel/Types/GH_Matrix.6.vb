' Wraps a Rhino matrix of any size as Grasshopper data and supports duplication, casting, saving,
' loading and QuickCast comparison. The constructors and the members that hand the value out
' (ScriptVariable, CastTo, QC_Matrix) all go through CloneMatrix, so the stored matrix is not
' shared with those callers. An empty wrapper holding Nothing is allowed everywhere: it is
' invalid, writes no items, hashes to 0 and sorts before any matrix. Saved data holds the row and
' column counts, followed by one double per cell keyed by its position.
Imports System
Imports System.ComponentModel

Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Parameters.Hints

Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Matrix in Grasshopper.
  ''' </summary>
  Public Class GH_Matrix
        Inherits GH_Goo(Of Rhino.Geometry.Matrix)
    Implements IGH_QuickCast
#Region "Standard Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    ''' <param name="matrix"></param>
    Public Sub New(ByVal matrix As Rhino.Geometry.Matrix)
      MyBase.New()
      ' A Nothing argument leaves m_value unset; otherwise a copy is stored, so later edits to the
      ' caller's matrix do not reach this wrapper.
      If (Not (matrix) Is Nothing) Then
        m_value = CloneMatrix(matrix)
      End If
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Matrix"/> class.
    ''' </summary>
    ''' <param name="other">To copy from.</param>
    Public Sub New(ByVal other As GH_Matrix)
      MyBase.New()
      ' A Nothing source and a source that holds no matrix both give an empty wrapper.
      If (Not (other) Is Nothing) Then
        If (Not (other.m_value) Is Nothing) Then
          m_value = CloneMatrix(other.m_value)
        End If
      End If
    End Sub
#End Region

#Region "Duplication methods"

    ''' <summary>
    ''' Creates a deep duplicate of this Grasshopper Matrix class.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMatrix()
    End Function

    ''' <summary>
    ''' Create a duplicate of this matrix wrapper.
    ''' </summary>
    ''' <returns>A new duplicate instance of this Grasshopper matrix.</returns>
    Public Function DuplicateMatrix() As GH_Matrix
      Return (New GH_Matrix(Me))
    End Function

    ''' <summary>
    ''' Builds a new matrix of the same size and copies each cell, so the copy shares no storage
    ''' with the input; a Nothing input gives Nothing.
    ''' </summary>
    Public Shared Function CloneMatrix(ByVal matrix As Rhino.Geometry.Matrix) As Rhino.Geometry.Matrix
      If (Not (matrix) Is Nothing) Then
        Dim m_out As New Rhino.Geometry.Matrix(matrix.RowCount, matrix.ColumnCount)
        For i As Integer = 0 To matrix.RowCount - 1
          For j As Integer = 0 To matrix.ColumnCount - 1
            m_out(i, j) = matrix(i, j)
          Next
        Next
        Return m_out
      Else
        Return Nothing
      End If
    End Function
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' An empty wrapper is invalid; otherwise validity is the matrix's own.
        If (m_value Is Nothing) Then
          Return (False)
        End If
        Return (m_value.IsValid)
      End Get
    End Property


#End Region

#Region "Methods"
    Public Overrides Function ToString() As String
      Return (GH_Format.FormatMatrix(Me))
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "An arbitrarily sized matrix"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Matrix"
      End Get
    End Property

    public overrides function ScriptVariable() as Object
      ' Scripts get a copy, so changing the matrix in a script does not alter the data stored in
      ' this wrapper.
      return CloneMatrix(m_value)
    end function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' GH_Convert.ToMatrix does the conversion with m_value as its target, and its result decides
      ' success.
      Return (GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both))
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Only a non-empty matrix can be cast, and only to a T that accepts the type in
      ' GH_TypeLib.t_rc_matrix; the target receives a copy.
      If (Not (m_value) Is Nothing) Then
        If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix)) Then
          target = CType(CObj(CloneMatrix(m_value)), T)
          Return (True)
        End If
      End If

      Return (False)
    End Function

#End Region

#Region "Formatting and IO"

    ''' <summary>
    ''' Writes this <see cref="GH_Matrix"/> class to a persistent storage medium.
    ''' </summary>
    ''' <param name="writer">Writer.</param>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' An empty wrapper writes nothing yet still reports success, so it reads back as empty.
      If (Value IsNot Nothing) Then
        writer.SetInt32("rows", Value.RowCount)
        writer.SetInt32("columns", Value.ColumnCount)
        For row As Integer = 0 To Value.RowCount - 1
          For col As Integer = 0 To Value.ColumnCount - 1
            ' Each cell is keyed "row;col", counting from zero; for example the cell at row 1,
            ' column 2 is stored as "1;2". Read expects exactly these keys.
            writer.SetDouble(String.Format("{0};{1}", row, col), Value(row, col))
          Next
        Next
      End If
      Return (True)
    End Function
    ''' <summary>
    ''' Reads this <see cref="GH_Matrix"/> class from a persistent storage medium.
    ''' </summary>
    ''' <param name="reader">Reader.</param>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The value is cleared first, so if the size items are missing the wrapper ends up empty
      ' rather than keeping an older matrix.
      Value = Nothing
      If (reader.ItemExists("rows") AndAlso reader.ItemExists("columns")) Then
        Dim rows As Integer = (reader.GetInt32("rows"))
        Dim cols As Integer = (reader.GetInt32("columns"))
        Value = (New Rhino.Geometry.Matrix(rows, cols))
        For row As Integer = 0 To rows - 1
          For col As Integer = 0 To cols - 1
            Dim v As Double = 0.0
            ' A missing cell key does not stop the read; the matrix keeps the size from "rows" and
            ' "columns", and Read still returns True.
            reader.TryGetDouble(String.Format("{0};{1}", row, col), v)
            Value(row, col) = v
          Next
        Next
      End If
      Return (True)
    End Function
#End Region

#Region "IGH_QuickCast"

    ''' <summary>
    ''' Get the QuickCast type.
    ''' </summary>
    Public ReadOnly Property QC_Type() As Grasshopper.Kernel.GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return (GH_QuickCastType.matrix)
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements Kernel.IGH_QuickCast.QC_Hash
      ' An empty wrapper hashes to 0; otherwise the matrix's own GetHashCode is used.
      If m_value Is Nothing Then Return (0)
      Return m_value.GetHashCode()
    End Function

    Public Function QC_Distance(ByVal other As Kernel.IGH_QuickCast) As Double Implements Kernel.IGH_QuickCast.QC_Distance
      ' Distance is defined only between matrices, and any two matrices are 1 apart whatever their
      ' contents; any other QuickCast type throws InvalidOperationException.
      Dim type_ As Grasshopper.Kernel.GH_QuickCastType = other.QC_Type
      Select Case (type_)
        Case GH_QuickCastType.matrix
        Case Else
          Throw New InvalidOperationException(("GH_Integer.QC_Distance cannot be called with a parameter of type " + other.GetType().FullName))
      End Select
      Return (1)
    End Function

#Region "Inherited casts"

    ''' <summary>
    ''' The scalar, complex, text, point, vector, colour and interval conversions all throw
    ''' InvalidCastException; the attributes hide these members from editors and property grids.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements Kernel.IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Boolean")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Function QC_Complex() As Grasshopper.Kernel.Types.Complex Implements Kernel.IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Complex number")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Function QC_Matrix() As Rhino.Geometry.Matrix Implements Kernel.IGH_QuickCast.QC_Matrix
      ' This is the only QuickCast conversion that succeeds; it returns a copy, or Nothing for an
      ' empty wrapper.
      Return CloneMatrix(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements Kernel.IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Integer")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements Kernel.IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Double")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements Kernel.IGH_QuickCast.QC_Text
      Throw New InvalidCastException("GH_Matrix cannot be converted into text")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements Kernel.IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements Kernel.IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As System.Drawing.Color Implements Kernel.IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Matrix cannot be converted into a Color")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Function QC_Interval() As Rhino.Geometry.Interval Implements Kernel.IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Matrix cannot be converted into an Interval")
    End Function
#End Region

#End Region

    Public Function QC_CompareTo(ByVal other As Kernel.IGH_QuickCast) As Integer Implements Kernel.IGH_QuickCast.QC_CompareTo
      ' Values of different QuickCast types are ordered by their type values, so two matrices are
      ' compared only past this point.
      If Me.QC_Type <> other.QC_Type Then
        Return Me.QC_Type.CompareTo(other.QC_Type)
      End If
      ' When the QuickCast type matches, other must be a GH_Matrix, and DirectCast throws
      ' otherwise.
      Dim m As Matrix = DirectCast(other, GH_Matrix).Value
      ' An empty wrapper sorts before a non-empty one, and two empty wrappers are equal.
      If (m_value Is Nothing) Then
        If (m Is Nothing) Then
          Return 0
        End If
        Return -1
      End If
      If (m Is Nothing) Then
        Return 1
      End If
      ' Size decides before contents, first by row count and then by column count, so a 2x5 matrix
      ' sorts before any 3x1 matrix.
      Dim compVal As Integer = m_value.RowCount.CompareTo(m.RowCount)
      If (compVal <> 0) Then
        Return compVal
      End If
      compVal = m_value.ColumnCount.CompareTo(m.ColumnCount)
      If (compVal <> 0) Then
        Return compVal
      End If
      ' Cells are compared in row-major order, and the first unequal pair decides; for example [1
      ' 2; 3 4] against [1 2; 3 5] first differs at (1,1), where 4 < 5 gives -1.
      For r As Integer = 0 To m_value.RowCount - 1
        For c As Integer = 0 To m_value.ColumnCount - 1
          compVal = m_value(r, c).CompareTo(m(r, c))
          If (compVal <> 0) Then
            Return compVal
          End If
        Next
      Next
      Return 0
    End Function


  End Class
End Namespace
