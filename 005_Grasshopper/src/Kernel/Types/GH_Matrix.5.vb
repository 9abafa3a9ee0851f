' Wraps a Rhino matrix of any size as Grasshopper data. The matrix is a reference type, so the
' constructors copy it, and ScriptVariable, CastTo and QC_Matrix hand out copies too; outside code
' cannot change the stored cells through those paths. The stored matrix may be Nothing, and
' IsValid, CastTo, QC_Hash, Write and QC_CompareTo each handle that case. Write and Read share one
' layout: two counts followed by one number per cell, keyed by row and column.
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Grasshopper matrix of any size.
  ''' </summary>
  Public Class GH_Matrix
    Inherits GH_Goo(Of Rhino.Geometry.Matrix)
    Implements IGH_QuickCast

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal matrix As Rhino.Geometry.Matrix)
      If matrix Is Nothing = False Then
        ' The argument is copied, so later changes the caller makes to it do not reach this
        ' instance.
        m_value = GH_Matrix.CloneMatrix(matrix)
      End If
    End Sub
    Public Sub New(ByVal other As GH_Matrix)
      ' A Nothing source, or one holding no matrix, is skipped and nothing is copied.
      If other Is Nothing OrElse other.m_value Is Nothing Then
        Return
      End If
      m_value = GH_Matrix.CloneMatrix(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateMatrix
    End Function
    Public Function DuplicateMatrix() As GH_Matrix
      Return New GH_Matrix(Me)
    End Function

    Public Shared Function CloneMatrix(ByVal matrix As Rhino.Geometry.Matrix) As Rhino.Geometry.Matrix
      If matrix Is Nothing Then
        Return Nothing
      End If

      ' Copies cell by cell into a new matrix of the same size, so the copy shares no storage with
      ' the source.
      Dim newmatrix As New Rhino.Geometry.Matrix(matrix.RowCount, matrix.ColumnCount)

      For rc As Integer = 0 To matrix.RowCount - 1
        For cc As Integer = 0 To matrix.ColumnCount - 1
          newmatrix(rc, cc) = matrix.Item(rc, cc)
        Next
      Next

      Return newmatrix
    End Function
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then
          Return False
        End If
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatMatrix(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "一个任意大小的矩阵"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "矩阵"
      End Get
    End Property

    Public Overrides Function ScriptVariable() As Object
      Return GH_Matrix.CloneMatrix(Me.m_value)
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' An instance holding no matrix cannot be cast to anything.
      If (m_value Is Nothing) Then
        Return False
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix)) Then
        ' The caller gets a copy, so edits to the cast result do not alter this instance.
        Dim obj As Object = GH_Matrix.CloneMatrix(Me.m_value)
        target = CType(obj, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' With no matrix nothing is written, yet True is still returned; Read then finds no counts
      ' and leaves the value at Nothing.
      If (Not Me.Value Is Nothing) Then
        writer.SetInt32("rows", Me.Value.RowCount)
        writer.SetInt32("columns", Me.Value.ColumnCount)

        For r As Integer = 0 To Me.Value.RowCount - 1
          For c As Integer = 0 To Me.Value.ColumnCount - 1
            ' Each cell goes under a key made of its row and column joined by a semicolon, e.g.
            ' row 1, column 2 is "1;2".
            writer.SetDouble(String.Format("{0};{1}", r, c), Me.Value.Item(r, c))
          Next
        Next
      End If
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Cleared first, so a rejected or count-less read never leaves an earlier matrix behind.
      Value = Nothing
      If reader.ItemExists("rows") AndAlso reader.ItemExists("columns") Then
        Dim rows As Integer = reader.GetInt32("rows")
        Dim columns As Integer = reader.GetInt32("columns")

        ' The product is taken in Long so large counts cannot overflow, e.g. 100000 by 100000 is
        ' 10^10. Each cell needs its own item, so a size with more cells than the reader holds
        ' cannot have come from Write; a 3 by 4 matrix from Write has 12 cell items plus the two
        ' counts, 14 in all.
        If rows < 0 OrElse columns < 0 OrElse CLng(rows) * CLng(columns) > CLng(reader.ItemCount) Then
          Return False
        End If

        Value = New Rhino.Geometry.Matrix(rows, columns)

        For row As Integer = 0 To rows - 1
          For col As Integer = 0 To columns - 1
            ' Reset for every cell so that a value from the previous cell is never carried into
            ' this one.
            Dim number As Double = 0
            reader.TryGetDouble(String.Format("{0};{1}", row, col), number)
            Value.Item(row, col) = number
          Next
        Next
      End If
      Return True
    End Function

#Region "IGH_QuickCast"
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.matrix
      End Get
    End Property
    Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      If (m_value Is Nothing) Then
        Return 0
      Else
        Return m_value.GetHashCode
      End If
    End Function
    Function QC_Distance(ByVal other As Types.IGH_QuickCast) As Double Implements Types.IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.matrix
          ' Any two matrices are 1.0 apart, whatever their size or content; other kinds are
          ' rejected.
          Return 1.0
        Case Else
          Throw New InvalidOperationException("GH_Integer.QC_Distance不能被此类型参数调用，类型为 " & other.GetType.FullName)
      End Select
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Bool() As Boolean Implements Types.IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_Matrix不能转换为一个布尔值")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Complex() As Complex Implements Types.IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Matrix不能转换为一个复数")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Matrix() As Rhino.Geometry.Matrix Implements Types.IGH_QuickCast.QC_Matrix
      Return GH_Matrix.CloneMatrix(Me.m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Int() As Integer Implements Types.IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_Matrix不能转换为一个整数")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Num() As Double Implements Types.IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Matrix不能转换为一个双精度型浮点数")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Text() As String Implements Types.IGH_QuickCast.QC_Text
      Throw New InvalidCastException("GH_Matrix不能转换为文本整数")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Pt() As Rhino.Geometry.Point3d Implements Types.IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Matrix不能转换为空间点")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Vec() As Rhino.Geometry.Vector3d Implements Types.IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Matrix不能转换为空间向量")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Col() As System.Drawing.Color Implements Types.IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Matrix不能转换为一个色彩")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Interval() As Rhino.Geometry.Interval Implements Types.IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Matrix不能转换为一个区间")
    End Function

    Public Function QC_CompareTo(ByVal other As Types.IGH_QuickCast) As Integer Implements Types.IGH_QuickCast.QC_CompareTo
      If (Me.QC_Type <> other.QC_Type) Then
        Return CType(Me.QC_Type, IComparable).CompareTo(other.QC_Type)
      End If

      ' An equal quick-cast kind is taken to mean the other object is a GH_Matrix, so its stored
      ' matrix is read directly.
      Dim otherMatrix As Rhino.Geometry.Matrix = CType(other, GH_Matrix).Value

      ' A missing matrix sorts before any present one, and two missing ones are equal.
      If (Me.m_value Is Nothing) Then
        If (otherMatrix Is Nothing) Then Return 0
        Return -1
      ElseIf (otherMatrix Is Nothing) Then
        Return +1
      End If

      ' Ordered by row count, then column count, then by the first differing cell in row-major
      ' order, e.g. a 2 by 3 sorts before a 3 by 1, and two 2 by 2 matrices that differ only at
      ' cell (1,0), holding 4 and 5, give -1.
      Dim temp As Integer = (Me.m_value.RowCount.CompareTo(otherMatrix.RowCount))
      If temp <> 0 Then
        Return temp
      End If
      temp = (Me.m_value.ColumnCount.CompareTo(otherMatrix.ColumnCount))
      If temp <> 0 Then
        Return temp
      End If

      For r As Integer = 0 To Me.m_value.RowCount - 1
        For c As Integer = 0 To Me.m_value.ColumnCount - 1
          temp = (m_value.Item(r, c).CompareTo(otherMatrix.Item(r, c)))
          If temp <> 0 Then
            Return temp
          End If
        Next
      Next

      Return 0
    End Function

#End Region

  End Class
End Namespace
