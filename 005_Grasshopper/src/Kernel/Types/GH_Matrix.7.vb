' Wraps a RhinoCommon Matrix, which may be Nothing, as Grasshopper data with casting, file storage
' and quick-cast support. The constructors, ScriptVariable, CastTo and QC_Matrix all duplicate the
' matrix, so a matrix passed in or handed out is never the one this instance holds. Write and Read
' agree on a layout of "rows" and "columns" integers plus one double per cell, keyed "row;column".
' Among the quick-cast members, only QC_Matrix converts. The other scalar and geometric
' conversions throw, and QC_CompareTo gives matrices a total order.
#Region " Option Switches "
Option Explicit On
Option Strict On
#End Region

#Region " Imports "
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Geometry.SpatialTrees

Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Geometry.Collections

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization
#End Region

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents an arbitrarily sized rectangular array of numbers.
''' </summary>
Public Class GH_Matrix
  Inherits GH_Goo(Of Matrix)
  Implements IGH_QuickCast

#Region " Constructors "
  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(ByVal matrix As Matrix)
    ' A Nothing matrix leaves m_value unset, so IsValid reports False instead of the constructor
    ' throwing.
    If (matrix Is Nothing) Then
      Return
    End If

    ' Duplicating means later edits to the caller's matrix do not reach this instance.
    m_value = matrix.Duplicate()
  End Sub
  Public Sub New(ByVal other As GH_Matrix)
    If other Is Nothing Then
      Return
    End If

    ' Copying an instance that holds no matrix gives another empty instance.
    If other.m_value IsNot Nothing Then
      m_value = other.m_value.Duplicate()
    End If
  End Sub
#End Region

#Region " Properties "
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateMatrix()
  End Function
  Public Function DuplicateMatrix() As GH_Matrix
    Return New GH_Matrix(Me)
  End Function
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      If m_value Is Nothing Then Return False
      Return m_value.IsValid
    End Get
  End Property
#End Region

#Region " Formatting "
  Public Overrides Function ToString() As String
    Return GH_Format.FormatMatrix(Me)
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
#End Region

#Region " Casting "
  Public Overloads Overrides Function ScriptVariable() As Object
    If (m_value Is Nothing) Then
      Return Nothing
    End If

    ' Scripts get their own copy, so changes they make to it do not alter the stored matrix.
    Return m_value.Duplicate()
  End Function

  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    ' m_value is given to the converter as the destination, so a successful cast replaces the
    ' stored matrix.
    Return GH_Convert.ToMatrix(source, m_value, GH_Conversion.Both)
  End Function
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If (m_value Is Nothing) Then
      Return False
    End If

    If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_matrix)) Then
      ' A duplicate is handed out, so the receiver can modify it freely.
      Dim obj_target As Object = m_value.Duplicate
      target = DirectCast(obj_target, T)
      Return True
    End If

    Return False
  End Function
#End Region

#Region " IO "
  Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
    ' A Nothing matrix writes no items but still reports success. Read then finds no "rows" key
    ' and restores Nothing.
    If (Value IsNot Nothing) Then
      writer.SetInt32("rows", Value.RowCount)
      writer.SetInt32("columns", Value.ColumnCount)

      For r As Integer = 0 To Value.RowCount - 1
        For c As Integer = 0 To Value.ColumnCount - 1
          ' Cells are keyed by zero-based row and column, so a 2×3 matrix produces the keys "0;0"
          ' through "1;2".
          writer.SetDouble(String.Format("{0};{1}", r, c), Value(r, c))
        Next
      Next
    End If

    Return True
  End Function
  Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
    ' Cleared first, so a chunk missing either dimension reads back as Nothing and not as a stale
    ' matrix.
    Value = Nothing

    If (reader.ItemExists("rows") AndAlso reader.ItemExists("columns")) Then
      Dim rows As Integer = reader.GetInt32("rows")
      Dim cols As Integer = reader.GetInt32("columns")

      Value = New Matrix(rows, cols)

      For r As Integer = 0 To rows - 1
        For c As Integer = 0 To cols - 1
          Dim v As Double = 0

          ' A missing cell is not an error; the 0 set just above stays in that cell.
          reader.TryGetDouble(String.Format("{0};{1}", r, c), v)

          Value(r, c) = v
        Next
      Next
    End If

    Return True
  End Function
#End Region

#Region " QuickCast "
  ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
    Get
      Return GH_QuickCastType.matrix
    End Get
  End Property

  Function QC_Hash() As Int32 Implements IGH_QuickCast.QC_Hash
    If (m_value Is Nothing) Then
      Return 0
    End If

    ' An empty instance hashes to 0.
    Return m_value.GetHashCode
  End Function
  ''' <summary>
  ''' Every pair of matrices is the same distance, 1.0, whatever their size or contents. A
  ''' non-matrix argument throws.
  ''' </summary>
  Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
    Select Case (other.QC_Type)
      Case GH_QuickCastType.matrix
        Return 1.0

      Case Else
        Throw New InvalidOperationException("GH_Integer.QC_Distance cannot be called with a parameter of type " + other.GetType.FullName)
    End Select
  End Function

  ''' <summary>
  ''' These conversions always throw InvalidCastException. The attributes keep them out of code
  ''' completion and property grids.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Boolean")
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Complex number")
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
    ' Returns a copy, or Nothing when no matrix is stored.
    If (m_value Is Nothing) Then
      Return Nothing
    End If

    Return m_value.Duplicate
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Int() As System.Int32 Implements IGH_QuickCast.QC_Int
    Throw New InvalidCastException("GH_Matrix cannot be converted into an Integer")
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Double")
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Text() As String Implements IGH_QuickCast.QC_Text
    Throw New InvalidCastException("GH_Matrix cannot be converted into a String")
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Point3d")
  End Function
  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Vector3d")
  End Function
  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
    Throw New InvalidCastException("GH_Matrix cannot be converted into a Color")
  End Function
  <EditorBrowsable(EditorBrowsableState.Never)> _
  <Browsable(False)> _
  Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
    Throw New InvalidCastException("GH_Matrix cannot be converted into an Interval")
  End Function
  ''' <summary>
  ''' Values of different quick-cast types are ordered by their type enum. Among matrices, Nothing
  ''' sorts first, then row count decides, then column count, then the first unequal entry in
  ''' row-major order. For example, a 2×3 matrix sorts before a 3×1 matrix because rows are compared
  ''' before columns.
  ''' </summary>
  Function QC_CompareTo(ByVal other As IGH_QuickCast) As Int32 Implements IGH_QuickCast.QC_CompareTo
    If (QC_Type <> other.QC_Type) Then Return QC_Type.CompareTo(other.QC_Type)

    Dim val_a As Matrix = m_value
    ' Assumes any argument reporting the matrix quick-cast type is a GH_Matrix; anything else
    ' makes DirectCast throw.
    Dim val_b As Matrix = DirectCast(other, GH_Matrix).Value

    If (val_a Is Nothing) Then
      If (val_b Is Nothing) Then Return 0
      Return -1
    End If
    If (val_b Is Nothing) Then Return 1

    Dim c As Integer = val_a.RowCount.CompareTo(val_b.RowCount)
    If (c <> 0) Then Return c
    c = val_a.ColumnCount.CompareTo(val_b.ColumnCount)
    If (c <> 0) Then Return c

    For i As Integer = 0 To val_a.RowCount - 1
      For j As Integer = 0 To val_a.ColumnCount - 1
        c = val_a(i, j).CompareTo(val_b(i, j))
        If (c <> 0) Then Return c
      Next
    Next

    Return 0
  End Function
#End Region

End Class
End Namespace
