' Wraps a Rhino print width as a Grasshopper value, with sentinel numbers standing for special
' states: NaN means none, -10 inherited, any other negative no print, 0 the default, and anything
' up to 0.0001 hairline. Equality and hashing use the double alone, shared instances give the
' common sentinels, and conversion out goes to Double or GH_Number. Incoming values are built only
' by the shared Cast, and serialization omits the default 0 so that reading a missing key restores
' it.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Drafting


  <TypeName("Print Width")>
  <TypeDescription("Rhino model print width")>
  Public NotInheritable Class ModelLineWidth : Implements IGH_Goo, IEquatable(Of ModelLineWidth)

    Private m_value As Double
    ReadOnly Property Value As Double
      Get
        Return m_value
      End Get
    End Property

    Public Overrides Function GetHashCode() As Integer
      Return Value.GetHashCode()
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      ' Any non-ModelLineWidth argument becomes Nothing and compares unequal.
      Return Equals(TryCast(other, ModelLineWidth))
    End Function
    Public Overloads Function Equals(other As ModelLineWidth) As Boolean Implements IEquatable(Of ModelLineWidth).Equals
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False

      ' Double.Equals treats NaN as equal to NaN, unlike =, so None equals None and matches its
      ' hash.
      Return Value.Equals(other.Value)
    End Function

    ''' <summary>
    ''' The order matters: -10 is tested before other negatives or it would read as No Print, and 0
    ''' before the hairline range, so 0.00005 gives Hairline and 0.5 is formatted as a number.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      If Double.IsNaN(Value) Then
        Return "(None)"
      ElseIf Value = -10 Then
        Return "Inherited"
      ElseIf Value < 0 Then
        Return "No Print"
      ElseIf Value = 0 Then
        Return "Default"
      ElseIf Value <= 0.0001 Then
        Return "Hairline"
      Else
        Return GH_Format.FormatDouble(Value)
      End If
    End Function
    ''' <summary>
    ''' No proxy is offered, so the value has no proxy-based editing.
    ''' </summary>
    Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function
    Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return m_value
    End Function
    ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property
    ReadOnly Property IsValidWhyNot() As String Implements IGH_Goo.IsValidWhyNot
      Get
        Return Nothing
      End Get
    End Property
    ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
      Get
        Return "Rhino model print width"
      End Get
    End Property

    ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
      Get
        Return "Print Width"
      End Get
    End Property

    Shared ReadOnly Property None As ModelLineWidth
      Get
        Return _None
      End Get
    End Property

    Shared ReadOnly Property [Default] As ModelLineWidth
      Get
        Return _Default
      End Get
    End Property

    Shared ReadOnly Property Hairline As ModelLineWidth
      Get
        Return _Hairline
      End Get
    End Property

    Shared ReadOnly Property NoPrint As ModelLineWidth
      Get
        Return _NoPrint
      End Get
    End Property

    Private Shared _None As New ModelLineWidth(Double.NaN)
    Private Shared _Default As New ModelLineWidth(0.0)
    Private Shared _Hairline As New ModelLineWidth(0.0001)
    Private Shared _NoPrint As New ModelLineWidth(-1.0)


    ''' <summary>
    ''' Leaves the value at 0.0, which ToString shows as Default.
    ''' </summary>
    Sub New()
    End Sub
    Sub New(value As Double)
      Me.m_value = value
    End Sub
    Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return New ModelLineWidth(Value)
    End Function

    ''' <summary>
    ''' Accepts anything GH_Convert can turn into a double under both conversion modes, e.g. 0.25
    ''' gives a width of 0.25; failure returns Nothing rather than throwing.
    ''' </summary>
    Public Shared Function Cast(ByVal source As Object) As ModelLineWidth
      Dim number As Double
      If Not GH_Convert.ToDouble(source, number, GH_Conversion.Both) Then
        Return Nothing
      End If
      Return New ModelLineWidth(number)
    End Function
    ''' <summary>
    ''' Always declines; only the shared Cast builds an instance from other input.
    ''' </summary>
    Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      Return False
    End Function
    ''' <summary>
    ''' IsAssignableFrom means T = Object also takes the first branch and receives the raw double,
    ''' not a GH_Number.
    ''' </summary>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      Dim type As Type = GetType(T)

      If type.IsAssignableFrom(GH_TypeLib.t_double) Then
        target = DirectCast(CType(Me.m_value, Object), T)
        Return True
      ElseIf type.IsAssignableFrom(GH_TypeLib.t_gh_number) Then
        target = DirectCast(CType(New GH_Number(Me.m_value), Object), T)
        Return True
      End If
      Return False
    End Function

    Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Zero is skipped and NaN is written because NaN <> 0 is True; Read turns a missing key back
      ' into 0.
      If (Me.m_value <> 0R) Then writer.SetDouble("number", Me.m_value)
      Return True
    End Function

    Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      If Not reader.TryGetDouble("number", Me.m_value) Then Me.m_value = 0R
      Return True
    End Function

  End Class

End Namespace
