' Fast-conversion contract. An implementer reports its native kind through QC_Type and converts
' directly to booleans, integers, numbers, text, colours, points, vectors, complex numbers,
' matrices and intervals. It also offers hashing, a distance and an ordering against another
' instance.
Imports System.ComponentModel
Imports System.Drawing
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Codes start at zero; bool is 0, so a zero-initialised type reads as bool.
  ''' </summary>
  Public Enum GH_QuickCastType
    [bool] = 0
    [int] = 1
    num = 2
    text = 3
    col = 4
    pt = 5
    vec = 6
    complex = 7
    interval = 8
    matrix = 9
  End Enum

  Public Interface IGH_QuickCast
    ''' <summary>
    ''' These two attributes hide every QC member except QC_Type from designer property grids and
    ''' from editor completion.
    ''' </summary>
    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Distance(other As IGH_QuickCast) As Double

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Hash() As Integer

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Bool() As Boolean

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Int() As Integer

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Num() As Double

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Text() As String

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Col() As Color

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Pt() As Point3d

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Vec() As Vector3d

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Complex() As Complex

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Matrix() As Matrix

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Interval() As Interval

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_CompareTo(other As IGH_QuickCast) As Integer
    ReadOnly Property QC_Type As GH_QuickCastType
  End Interface

End Namespace
