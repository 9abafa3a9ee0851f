Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Xml.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Imports Rhino.Geometry
Imports Rhino.Display
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Matrix in Grasshopper.
  ''' </summary>
  Public Class GH_Matrix
    Inherits GH_Goo(Of Matrix)
    Implements IGH_QuickCast


    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class.
    ''' </summary>
    ''' <param name="matrix"></param>
    Public Sub New(matrix As Matrix)
      ' The matrix is stored as a copy, so later edits to the caller's matrix do not reach this
      ' wrapper. A null matrix leaves the value unset, and IsValid then returns false.
      If matrix IsNot Nothing Then
        m_value = CloneMatrix(matrix)
      End If
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Matrix class (duplicate).
    ''' </summary>
    ''' <param name="other">GH_Matrix to duplicate.</param>
    Public Sub New(other As GH_Matrix)
      ' A null source, or a source holding no matrix, gives an empty wrapper and does not throw.
      If other IsNot Nothing AndAlso other.m_value IsNot Nothing Then
        m_value = CloneMatrix(other.m_value)
      End If
    End Sub

    ''' <summary>
    ''' Perform duplication of this object.
    ''' </summary>
    ''' <returns>A copy of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' This is a deep copy through the copy constructor, so the duplicate shares no matrix with
      ' this instance.
      Return DuplicateMatrix()
    End Function
    ''' <summary>
    ''' Creates a deep duplicate of the matrix.
    ''' </summary>
    ''' <returns>Duplicated matrix instance.</returns>
    Public Function DuplicateMatrix() As GH_Matrix
      Return New GH_Matrix(Me)
    End Function

    ''' <summary>
    ''' Builds a new matrix of the same size and copies it cell by cell, so the result is
    ''' independent of the input. Returns Nothing for Nothing.
    ''' </summary>
    Public Shared Function CloneMatrix(matrix As Matrix) As Matrix
      If matrix Is Nothing Then Return Nothing

      Dim copy = New Matrix(matrix.RowCount, matrix.ColumnCount)

      For row As Integer = 0 To matrix.RowCount - 1
        For col As Integer = 0 To matrix.ColumnCount - 1
          copy(row, col) = matrix(row, col)
        Next
      Next

      Return copy
    End Function

    ''' <summary>
    ''' Gets a value indicating whether or not this Matrix is valid.
    ''' </summary>
    ''' <value>
    ''' If the Matrix is nothing, then this Matrix is not valid.
    ''' </value>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' An unset matrix is invalid, and the matrix itself is not asked.
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Returns a string representation of the Matrix.
    ''' </summary>
    ''' <returns>A text string.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatMatrix(Me)
    End Function

    ''' <summary>
    ''' Provides a name for the type of this object.
    ''' </summary>
    ''' <value>
    ''' The name of the object type.
    ''' </value>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "一个任意大小的矩阵"
      End Get
    End Property
    ''' <summary>
    ''' Gets the name of this type of Goo.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Matrix"
      End Get
    End Property

    ''' <summary>
    ''' Convert this Matrix to something that can be used in GhPython.
    ''' </summary>
    ''' <returns>A clone of the matrix.</returns>
    Public Overrides Function ScriptVariable() As Object
      ' Scripts get a copy, so a script cannot change the stored matrix.
      Return CloneMatrix(m_value)
    End Function

    ''' <summary>
    ''' Try to cast some data to this class.
    ''' </summary>
    ''' <param name="source">Source to convert from.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The conversion writes its result straight into the stored value.
      Return GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' Try to cast this objects data to something else
    ''' </summary>
    ''' <typeparam name="T">Target type. This type must be assignable to IGH_Goo.</typeparam>
    ''' <param name="target">Variable to store the result in.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' An unset matrix cannot be cast to any type.
      If m_value Is Nothing Then
        Return False
      End If

      ' Cast to Rhino.Geometry.Matrix
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix) Then
        ' The caller gets a copy, not the stored instance.
        Dim scriptMatrix = CloneMatrix(m_value)
        target = DirectCast(TryCast(scriptMatrix, Object), T)
        Return True
      End If

      ' Cast to Rhino.Geometry.Transform
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_transform) Then

        ' 3 x 4 form
        If m_value.ColumnCount = 4 AndAlso m_value.RowCount = 3 Then

          ' For three rows by four columns, the transform starts from identity so that its fourth
          ' row stays 0,0,0,1. For example, rows [1,0,0,5], [0,1,0,6] and [0,0,1,7] give a
          ' translation by (5,6,7).
          Dim T0 = Transform.Identity
          T0.M00 = m_value(0, 0)
          T0.M01 = m_value(0, 1)
          T0.M02 = m_value(0, 2)
          T0.M03 = m_value(0, 3)

          T0.M10 = m_value(1, 0)
          T0.M11 = m_value(1, 1)
          T0.M12 = m_value(1, 2)
          T0.M13 = m_value(1, 3)

          T0.M20 = m_value(2, 0)
          T0.M21 = m_value(2, 1)
          T0.M22 = m_value(2, 2)
          T0.M23 = m_value(2, 3)

          target = DirectCast(CObj(T0), T)
          Return True
        End If

        ' 4 x 4 form
        If m_value.ColumnCount = 4 AndAlso m_value.RowCount = 4 Then

          ' For four by four, all sixteen cells are copied, including the bottom row.
          Dim T0 = Transform.Identity
          T0.M00 = m_value(0, 0)
          T0.M01 = m_value(0, 1)
          T0.M02 = m_value(0, 2)
          T0.M03 = m_value(0, 3)

          T0.M10 = m_value(1, 0)
          T0.M11 = m_value(1, 1)
          T0.M12 = m_value(1, 2)
          T0.M13 = m_value(1, 3)

          T0.M20 = m_value(2, 0)
          T0.M21 = m_value(2, 1)
          T0.M22 = m_value(2, 2)
          T0.M23 = m_value(2, 3)

          T0.M30 = m_value(3, 0)
          T0.M31 = m_value(3, 1)
          T0.M32 = m_value(3, 2)
          T0.M33 = m_value(3, 3)

          target = DirectCast(CObj(T0), T)
          Return True
        End If
      End If

      ' A matrix of any other size fails the cast, and so does any other target type.
      Return False
    End Function

    ''' <summary>
    ''' Writes this Matrix to a GH_IWriter object.
    ''' </summary>
    ''' <param name="writer">Writer to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' An unset matrix writes no items. Read then finds no "rows" entry and restores an unset
      ' value.
      If (Value IsNot Nothing) Then
        writer.SetInt32("rows", Value.RowCount)
        writer.SetInt32("columns", Value.ColumnCount)

        For row As Integer = 0 To Value.RowCount - 1
          For col As Integer = 0 To Value.ColumnCount - 1
            ' Each cell is stored under a "row;column" key, so the cell in row 1, column 2 uses
            ' "1;2". Read must build exactly the same keys.
            writer.SetDouble([String].Format("{0};{1}", row, col), Value(row, col))
          Next
        Next
      End If

      Return True
    End Function

    ''' <summary>
    ''' Reads this Matrix from a GH_IReader object.
    ''' </summary>
    ''' <param name="reader">Reader to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The value is cleared first, so a stream without size items gives an unset matrix and the
      ' previous one is not kept.
      Value = Nothing
      If reader.ItemExists("rows") AndAlso reader.ItemExists("columns") Then
        Dim rowCount = reader.GetInt32("rows")
        Dim columnCount = reader.GetInt32("columns")

        Value = New Matrix(rowCount, columnCount)

        For row As Integer = 0 To rowCount - 1
          For col As Integer = 0 To columnCount - 1
            Dim temp As Double = 0
            ' A missing cell is read as 0, and the rest of the read goes on.
            reader.TryGetDouble([String].Format("{0};{1}", row, col), temp)
            Value(row, col) = temp
          Next
        Next
      End If

      Return True
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.matrix
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Every unset matrix hashes to 0.
      If m_value Is Nothing Then
        Return 0
      End If
      Return m_value.GetHashCode()
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double _
                         Implements IGH_QuickCast.QC_Distance
      ' Any two matrices are 1 apart, whatever their contents. Every other quick-cast type throws.
      Dim tp = other.QC_Type
      Select Case (tp)
        Case GH_QuickCastType.matrix
          Return 1
        Case Else
          Throw New InvalidOperationException("GH_Matrix.QC_Distance不能被此类型参数调用，类型为 " + other.GetType().FullName)
      End Select
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_Matrix不能转换为一个布尔值")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Matrix不能转换为一个复数")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      ' Returns a copy, or Nothing when the matrix is unset.
      Return CloneMatrix(m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_Matrix不能转换为一个整数")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Matrix不能转换为一个双精度型浮点数")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Throw New InvalidCastException("GH_Matrix不能转换为文本整数")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Matrix不能转换为空间点")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Matrix不能转换为空间向量")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Matrix不能转换为一个色彩")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Matrix不能转换为一个区间")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer _
                Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types sort by type. An unset matrix sorts before any set
      ' one. Set matrices sort by row count, then by column count, then by their cells in
      ' row-major order. For example, a 2×5 matrix sorts before a 3×1 matrix.
      Dim tp = other.QC_Type
      If (QC_Type <> tp) Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      ' A matching QC_Type is taken to mean the other value is a GH_Matrix. This cast throws if it
      ' is not.
      Dim M0 = DirectCast(other, GH_Matrix).Value

      If (m_value Is Nothing) Then
        If (M0 Is Nothing) Then
          Return 0
        Else
          Return -1
        End If
      End If

      If (M0 Is Nothing) Then
        Return 1
      End If
      Dim idx = m_value.RowCount.CompareTo(M0.RowCount)
      If (idx <> 0) Then
        Return idx
      End If

      idx = m_value.ColumnCount.CompareTo(M0.ColumnCount)
      If (idx <> 0) Then
        Return idx
      End If

      For i As Integer = 0 To m_value.RowCount - 1 Step 1
        For j As Integer = 0 To m_value.ColumnCount - 1 Step 1
          idx = m_value(i, j).CompareTo(M0(i, j))
          If (idx <> 0) Then
            Return idx
          End If
        Next
      Next

      Return 0
    End Function

  End Class


End Namespace
