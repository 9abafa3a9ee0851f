' Wraps a Rhino numeric interval (a domain with bounds T0 and T1) as Grasshopper goo. CastFrom
' passes its input to GH_Convert, CastTo hands out the raw Interval, and Write/Read store and
' restore both bounds under the "Interval" key. The IGH_QuickCast members let generic code hash,
' compare and measure distance between domains, and every scalar, colour, point or vector
' conversion throws. EmitProxy returns a property-grid proxy whose setters assign into the owner's
' m_value field, so edits change this wrapper's own value.
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a <see cref="Rhino.Geometry.Interval"/> object as an instance of <see cref="IGH_Goo"/>.
  ''' </summary>
  Public Class GH_Interval
    Inherits GH_Goo(Of Rhino.Geometry.Interval)
    Implements IGH_QuickCast
#Region " Constructors "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Interval is a structure, so the wrapper holds its own copy and later changes to the caller's
    ''' variable do not reach it.
    ''' </summary>
    Public Sub New(ByVal interval As Rhino.Geometry.Interval)
      m_value = interval
    End Sub
    Public Sub New(ByVal other As GH_Interval)
      ' Reads other.Value, so other must not be Nothing or a NullReferenceException is raised
      ' before the base constructor runs.
      MyBase.New(other.Value)
    End Sub
#End Region

#Region " IGH_Goo interface "
    Public Overrides Function Duplicate() As IGH_Goo
      ' The new wrapper copies the structure value, so changing the duplicate never affects this
      ' instance.
      Return New GH_Interval(Me)
    End Function
    Public Overloads Function DuplicateInterval() As GH_Interval
      Return New GH_Interval(Me)
    End Function
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' GH_Format builds the reason text and labels it "Domain".
        Return GH_Format.FormatIntervalValidity(m_value, "Domain", False, False)
      End Get
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Numeric domain"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Domain"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatInterval(m_value)
    End Function
#End Region

#Region " Casting methods "
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      'Convert rhino types to goo
      Return GH_Convert.ToGHInterval(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds for Interval and for any type an Interval can be assigned to, so CastTo(Of
      ' Object) yields a boxed Interval, while CastTo(Of Double) falls through to False.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_interval) Then
        ' Boxing to Object first is what lets DirectCast reach the open generic type T.
        Dim obj_target As Object = DirectCast(m_value, Object)
        target = DirectCast(obj_target, T)
        Return True
      End If
      ' On failure target keeps whatever value the caller passed in.
      Return False
    End Function
#End Region

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.interval
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.interval
          ' Distance is the sum of the absolute bound differences: [0,10] against [2,7] gives
          ' |2-0| + |7-10| = 5, and [0,10] against [10,0] gives 20, so orientation counts.
          Dim dx As Double = Math.Abs(other.QC_Interval.T0 - m_value.T0)
          Dim dy As Double = Math.Abs(other.QC_Interval.T1 - m_value.T1)
          Return dx + dy

        Case Else
          ' Any other quick-cast kind, such as a number, is rejected with an exception instead of
          ' a distance.
          Throw New InvalidOperationException("GH_Interval.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If Me.QC_Type <> other.QC_Type Then
        ' Values of different kinds are ordered by their QC_Type enum values, so a mixed list
        ' groups by kind before comparing values.
        Return Me.QC_Type.CompareTo(other.QC_Type)
      End If
      ' Two domains are ordered by Interval.CompareTo.
      Return m_value.CompareTo(other.QC_Interval)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' This and the following conversions to Boolean, Color, Complex, Matrix, Integer, Double,
      ' point and vector all throw; only text and interval requests return a value.
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Boolean")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to System.Drawing.Color")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Numerics.Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Interval cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Integer")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Double")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' Gives the same text as ToString.
      Return GH_Format.FormatInterval(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      ' Called on the other operand by QC_Distance and QC_CompareTo to read its bounds.
      Return m_value
    End Function

#Region " IO methods "
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The indexer gives T0 at 0 and T1 at 1; Read looks up the same "Interval" key.
      writer.SetInterval1D("Interval", New GH_Interval1D(m_value(0), m_value(1)))
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim interval As GH_Interval1D
      interval = reader.GetInterval1D("Interval")
      ' Bound a becomes T0 and b becomes T1 unchanged, so a decreasing domain such as [5,1] reads
      ' back as [5,1].
      m_value = New Rhino.Geometry.Interval(interval.a, interval.b)
      Return True
    End Function
#End Region

#Region " Proxy class "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Edits the owning GH_Interval through the property grid; each setter writes into
    ''' Owner.m_value.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)

      Public Sub New(ByVal nValue As GH_Interval)
        MyBase.New(nValue)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Parsed text is written straight into the owner, and the conversion's success flag is
        ' returned.
        Return GH_Convert.ToGHInterval([in], GH_Conversion.Both, Owner)
      End Function

      <Description("Start of numeric domain"), Category("Domain"), RefreshProperties(RefreshProperties.All)>
      Public Property T0 As String
        Get
          Return NumberToString(Owner.m_value.T0)
        End Get
        Set(value As String)
          ' Text that does not give a valid double leaves T0 as it was; RefreshProperties.All
          ' makes the grid reread Middle and Length after a change.
          Dim x As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(x) Then Owner.m_value.T0 = x
        End Set
      End Property

      <Description("End of numeric domain"), Category("Domain"), RefreshProperties(RefreshProperties.All)>
      Public Property T1 As String
        Get
          Return NumberToString(Owner.m_value.T1)
        End Get
        Set(value As String)
          Dim x As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(x) Then Owner.m_value.T1 = x
        End Set
      End Property

      <Description("Middle of numeric domain"), Category("Properties")>
      Public ReadOnly Property Middle As String
        Get
          Return NumberToString(Owner.m_value.Mid)
        End Get
      End Property

      <Description("Length of numeric domain"), Category("Properties")>
      Public Property Length As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim d As Double = StringToNumber(value)
          ' T0 stays fixed and T1 moves: with T0 = 2, entering "5" gives [2,7] and entering "-3"
          ' gives the decreasing [2,-1].
          If Rhino.RhinoMath.IsValidDouble(d) Then Owner.m_value.T1 = Owner.m_value.T0 + d
        End Set
      End Property

      <Description("Increasing interval bounds"), Category("Properties")>
      Public Property IsIncreasing As Boolean
        Get
          Return Owner.m_value.IsIncreasing
        End Get
        Set(value As Boolean)
          ' Making the domain increasing first and then swapping gives a fixed result: [5,1] set
          ' to True becomes [1,5], set to False becomes [1,5] and then [5,1].
          Owner.m_value.MakeIncreasing()
          If Not value Then Owner.m_value.Swap
        End Set
      End Property

      <Description("Increasing interval bounds"), Category("Properties")>
      Public Property IsNormalized As Boolean
        Get
          ' Exact comparison with no tolerance, so a length of 0.9999999 reads as False.
          Return Owner.m_value.Length = 1
        End Get
        Set(value As Boolean)
          ' Setting True replaces the domain with [T0, T0 + 1], for example T0 = 4 gives [4,5];
          ' setting False changes nothing.
          If value Then
            Dim t As Double = Owner.m_value.T0
            Owner.m_value = New Rhino.Geometry.Interval(t, t + 1)
          End If
        End Set
      End Property
    End Class
#End Region
  End Class
End Namespace
