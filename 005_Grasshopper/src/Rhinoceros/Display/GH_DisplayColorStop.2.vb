Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display
  Partial Public NotInheritable Class GH_DisplayColorStop
    Inherits GH_Goo(Of ColorStop)
    Implements IGH_QuickCast

#Region "generic accessors"

    ''' <summary>
    ''' Builds a new wrapper around the current Value.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_DisplayColorStop(Me.Value)
    End Function
    Public Function DuplicateColorStop() As GH_DisplayColorStop
      ' Since the class is NotInheritable and Duplicate here returns a GH_DisplayColorStop, the
      ' TryCast always succeeds and only gives the result its concrete type instead of IGH_Goo.
      Return TryCast(Me.Duplicate(), GH_DisplayColorStop)
    End Function

    ''' <summary>
    ''' Valid only when a stop is present.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Pairs with IsValid: "No data" when there is no stop, otherwise an empty string, so callers
    ''' get a reason text only when IsValid is False.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (Value Is Nothing) Then Return "No data"
        Return String.Empty
      End Get
    End Property
    Public Overrides Function ToString() As String
      ' Neither text carries the position or the colour, so any two stops print alike; QC_Text
      ' reuses this result.
      If (Value Is Nothing) Then Return "Null Color Stop"
      Return "Color Stop"
    End Function

#End Region

#Region "methods_new"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a Grasshopper Colour Gradient."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "ColorStop"
      End Get
    End Property

#End Region

#Region "methods_casting"

    ''' <summary>
    ''' No conversions of its own are added, so a cast in either direction succeeds only when the
    ''' base GH_Goo implementation accepts it.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    ''' <summary>
    ''' Mirrors CastFrom: the generic target type Q is handed unchanged to the base implementation.
    ''' </summary>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      Return MyBase.CastTo(Of Q)(target)
    End Function

#End Region

#Region "methods_quickcasting"

    ''' <summary>
    ''' No quick-cast category. Numeric and geometric conversions return fixed values (-1, Unset or
    ''' Nothing) rather than data from the stop.
    ''' </summary>
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.qc_NA
      End Get
    End Property
    ''' <summary>
    ''' Value.GetHashCode is called with no Nothing check, so a stop must be present; equal stops
    ''' hash alike only as far as ColorStop's own GetHashCode makes them.
    ''' </summary>
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return Value.GetHashCode
    End Function
    ''' <summary>
    ''' Every pair reports the same distance, -1, so distance gives no ordering.
    ''' </summary>
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Return -1.0
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Always True, whatever the stop holds.
      Return True
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      ' A stop has nothing to map onto a complex number or a matrix, so these return the default
      ' of the returned type.
      Return Nothing
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Return Nothing
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return -1
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return -1.0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' Yields only "Color Stop" or "Null Color Stop" from ToString, never the stop's position or
      ' colour.
      Return ToString()
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return Point3d.Unset
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return Vector3d.Unset
    End Function
    ''' <summary>
    ''' Like QC_Hash, this reads Value directly, so a stop must be present.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' Colour is the only quick cast that returns data from the stop.
      Return Value.Color
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return Interval.Unset
    End Function

    ''' <summary>
    ''' Orders stops by position, e.g. 0.25 against 0.75 gives -1. other must be a
    ''' GH_DisplayColorStop, or CType throws InvalidCastException.
    ''' </summary>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Position is read from both stops, so each wrapper needs a Value; two stops with equal
      ' positions compare as 0 whatever their colours.
      Dim stop0 = CType(other, GH_DisplayColorStop)
      Return Value.Position.CompareTo(stop0.Value.Position)
    End Function

#End Region

#Region "methods_io"

    ''' <summary>
    ''' Nothing specific to the stop is written here; Read below also defers to the base, so the two
    ''' stay in step.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
