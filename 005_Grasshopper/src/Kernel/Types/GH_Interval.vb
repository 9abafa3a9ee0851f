#Region "Imports"
Imports System.ComponentModel

Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Rhino
Imports Rhino.Geometry
#End Region

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_Interval defines a Grasshopper Goo wrapper class for 
  ''' <see cref="Rhino.Geometry.Interval"/> objects.
  ''' </summary>
  Public Class GH_Interval
    Inherits GH_Goo(Of Interval)
    Implements IGH_QuickCast

    ''' <summary>
    ''' Property grid proxy. Its setters write straight into the owning GH_Interval.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)

      Public Sub New(nValue As GH_Interval)
        MyBase.New(nValue)
      End Sub

      ''' <summary>
      ''' True lets the editor accept typed text, which FromString parses into the owner through the
      ''' same conversion CastFrom uses.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString([in] As String) As Boolean
        Return GH_Convert.ToGHInterval([in], GH_Conversion.Both, Owner)
      End Function

      <Category("Domain"), Description("Start of numeric domain")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property T0 As String
        Get
          Return MyBase.NumberToString(Me.Owner.m_value.T0)
        End Get
        Set(value As String)
          Dim num As Double
          num = MyBase.StringToNumber(value)
          ' Text that does not give a valid double is ignored. The bounds are not reordered, so a
          ' start above the end leaves a decreasing interval.
          If Not RhinoMath.IsValidDouble(num) Then
            Return
          End If
          Me.Owner.m_value.T0 = num
        End Set
      End Property

      <Category("Domain"), Description("End of numeric domain")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property T1 As String
        Get
          Return MyBase.NumberToString(Me.Owner.m_value.T1)
        End Get
        Set(value As String)
          Dim num As Double
          num = MyBase.StringToNumber(value)
          ' As with T0, the bounds are not reordered, so an end below the start gives a decreasing
          ' interval.
          If Not RhinoMath.IsValidDouble(num) Then
            Return
          End If
          Me.Owner.m_value.T1 = num
        End Set
      End Property

      <Category("Properties"), Description("Middle of numeric domain")>
      Public ReadOnly Property Middle As String
        Get
          Return MyBase.NumberToString(Me.Owner.m_value.Mid)
        End Get
      End Property

      <Category("Properties"), Description("Length of numeric domain")>
      Public Property Length As String
        Get
          Return MyBase.NumberToString(Me.Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim num As Double
          num = MyBase.StringToNumber(value)
          If Not RhinoMath.IsValidDouble(num) Then
            Return
          End If
          ' Length keeps T0 and moves T1. Example: T0 = 2 and length 5 give T1 = 7; length -5
          ' gives T1 = -3, a decreasing interval.
          Me.Owner.m_value.T1 = Me.Owner.m_value.T0 + num
        End Set
      End Property

      <Category("Properties"), Description("Increasing interval bounds")>
      Public Property IsIncreasing As Boolean
        Get
          Return Me.Owner.m_value.IsIncreasing
        End Get
        Set(value As Boolean)
          ' The interval is made increasing first and then swapped for False, so the result
          ' follows the requested direction whatever the current order. Example: [5, 2] set True
          ' becomes [2, 5], and set False becomes [5, 2]. Equal bounds stay unchanged either way.
          Me.Owner.m_value.MakeIncreasing()
          If Not value Then
            Me.Owner.m_value.Swap()
          End If
        End Set
      End Property

      <Category("Properties"), Description("Increasing interval bounds")>
      Public ReadOnly Property IsNormalized As Boolean
        Get
          ' Length is signed (T1 - T0) and is compared exactly, with no tolerance, so [0, 1] and
          ' [3, 4] count but [1, 0] does not.
          Return Me.Owner.m_value.Length = 1.0
        End Get
      End Property
    End Class

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_Interval class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Interval class, wrapping 
    ''' an existing <see cref="Interval"/>.
    ''' </summary>
    ''' <param name="interval">A numeric domain.</param>
    Public Sub New(interval As Interval)
      ' Interval is a structure, so this stores a copy of the caller's value.
      m_value = interval
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Interval class, wrapping the 
    ''' underlying number value of <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">Interval to wrap.</param>
    Public Sub New(other As GH_Interval)
      MyBase.New(other.Value)
    End Sub
#End Region

#Region "methods"
    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Interval and underlying Interval.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInterval()
    End Function

    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Interval and underlying Interval.</returns>
    Public Function DuplicateInterval() As GH_Interval
      Return New GH_Interval(Me)
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets a value indicating whether or not this interval is considered valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Gets a string stating why an interval is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatIntervalValidity(m_value, "Domain", False, False)
      End Get
    End Property

    ''' <summary>
    ''' Returns the type description of this data.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Numeric domain"
      End Get
    End Property

    ''' <summary>
    ''' Gets the type name of this Goo type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Domain"
      End Get
    End Property

    ''' <summary>
    ''' Provides an implementation of the ToString() method. 
    ''' This implementation calls <see cref="GH_Format.FormatInterval(Interval)"/>.
    ''' </summary>
    ''' <returns>A string with formatted, numeric values.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatInterval(m_value)
    End Function
#End Region

#Region "Casting Methods"
    ''' <summary>
    ''' Attempt to cast a raw instance to this wrapper.
    ''' </summary>
    ''' <param name="source">Instance to cast from.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHInterval(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Attempt to cast this wrapper to a raw instance.
    ''' </summary>
    ''' <typeparam name="T">Type to cast to.</typeparam>
    ''' <param name="target">Instance of the output type or any assignable type.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' If you can duplicate the underlying type, the following logic will be sufficient.
      ' It can otherwise be ignored.

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_interval) Then
        ' The target receives a copy of the structure, so editing it does not change this wrapper.
        target = DirectCast(CObj(m_value), T)
        Return True
      End If

      ' If you cannot duplicate the underlying type, you will have to write extra logic and 
      ' add it inbetween these lines. If you cannot cast to the desired type, simply return false.

      Return False
    End Function
#End Region

#Region "IGH_QuickCast Members"
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.interval
          ' Distance is the sum of the absolute differences of both bounds. Example: [0, 10]
          ' against [1, 8] gives 1 + 2 = 3.
          Dim d0 As Double = Math.Abs(other.QC_Interval().T0 - m_value.T0)
          Dim d1 As Double = Math.Abs(other.QC_Interval().T1 - m_value.T1)
          Return d0 + d1

        Case Else
          ' Only another interval can be measured against; every other quick-cast type throws.
          Throw New InvalidOperationException("GH_Interval.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)

      End Select
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.interval
      End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types are ordered by their GH_QuickCastType value before
      ' any content is compared.
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      Return m_value.CompareTo(other.QC_Interval())
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Only text and interval conversions are supported; every other conversion below throws.
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Boolean")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to System.Drawing.Color")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Complex")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Interval cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Integer")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Double")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Point3d")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' Uses the same formatting as ToString, so text conversion and display agree.
      Return GH_Format.FormatInterval(m_value)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return m_value
    End Function
#End Region

#Region "I/O methods"
    ''' <summary>
    ''' Writes the underlying Interval value to the Grasshopper Binary Writer.
    ''' </summary>
    ''' <param name="writer">Writer to write data to.</param>
    ''' <returns>True on success; false on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Index 0 is T0 and index 1 is T1, stored together under the item name "Interval".
      writer.SetInterval1D("Interval", New GH_Interval1D(m_value(0), m_value(1)))
      Return True
    End Function

    ''' <summary>
    ''' Reads the Interval value that Write stored under "Interval".
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim itv As GH_Interval1D = reader.GetInterval1D("Interval")
      ' Bound a becomes T0 and b becomes T1 unchanged, so a decreasing interval is restored as it
      ' was written.
      m_value = New Interval(itv.a, itv.b)
      Return True
    End Function
#End Region

#Region "IGH_GooProxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
#End Region
  End Class

End Namespace
