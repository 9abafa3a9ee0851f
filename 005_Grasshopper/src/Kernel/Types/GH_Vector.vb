' Wraps a Rhino Vector3d as a data item. The nested proxy backs an editor: Construct fetches a
' vector interactively, and the X, Y, Z and Length properties parse text and write into the
' owner's vector directly. The quick-cast members let the vector stand in for other primitive
' kinds: a point with the same coordinates, its length as a number, its formatted text, or a
' complex number from X and Y, while matrix and interval casts throw. Storage reuses the Point3D
' slot under the key "vector".
Imports System.ComponentModel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Plugin
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Public Class GH_Vector
    Inherits GH_Goo(Of Vector3d)
    Implements IGH_QuickCast

#Region "Editor"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_VectorProxy(Me)
    End Function

#Region "Drop_Down"
    Public Class GH_VectorProxy
      Inherits GH_GooProxy(Of GH_Vector)

      Public Sub New(ByVal nOwner As GH_Vector)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The fade-out is paired with the fade-in in Finally, so the editor reappears even if
          ' picking throws.
          Instances.DocumentEditorFadeOut()

          Dim picked As GH_Vector = Getters.GH_VectorGetter.GetVector()

          ' If nothing is picked, the owner is unchanged.
          If picked IsNot Nothing Then
            Owner.Value = picked.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim vector As GH_Vector = Owner
        ' Parsing targets the owner instance, and the conversion's success flag is the result.
        Return GH_Convert.ToGHVector([in], GH_Conversion.Both, vector)
      End Function

      Public Overrides Function ToString() As String
        ' Doubled braces are literal braces in String.Format, so a vector prints as {1, 2, 3}.
        Return String.Format("{{{0}, {1}, {2}}}", Owner.Value.X, Owner.Value.Y, Owner.Value.Z)
      End Function

      <Description("X-component"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public Property X As String
        Get
          Return NumberToString(Owner.m_value.X)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          ' Text that gives no valid double is ignored and the component keeps its value;
          ' UserString is cleared only after an accepted edit.
          If RhinoMath.IsValidDouble(num) Then
            Owner.m_value.X = num
            UserString = Nothing
          End If
        End Set
      End Property

      <Description("Y-component"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public Property Y As String
        Get
          Return NumberToString(Owner.m_value.Y)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            Owner.m_value.Y = num
            UserString = Nothing
          End If
        End Set
      End Property

      <Description("Z-component"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public Property Z As String
        Get
          Return NumberToString(Owner.m_value.Z)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            Owner.m_value.Z = num
            UserString = Nothing
          End If
        End Set
      End Property

      <Description("Length of vector"), Category("Properties"), RefreshProperties(RefreshProperties.All)>
      Public Property Length As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            ' Scales along the current direction: (3, 4, 0) set to length 10 becomes (6, 8, 0),
            ' and a negative length reverses the direction.
            Owner.m_value.Unitize()
            Owner.m_value *= num

            UserString = Nothing
          End If
        End Set
      End Property
    End Class
#End Region
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal vector As Vector3d)
      MyBase.New(vector)
    End Sub
    Public Sub New(ByVal other As GH_Vector)
      MyBase.New(other.Value)
    End Sub
#End Region

#Region "Methods"
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateVector()
    End Function
    Public Function DuplicateVector() As GH_Vector
      Return New GH_Vector(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatVectorValidity(m_value, "Vector", False, False)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatVector(m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D vector construct"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Vector"
      End Get
    End Property

#Region "casting methods"
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHVector(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_vector3d) Then
        Dim m_val As Object = m_value
        target = DirectCast(m_val, T)
        Return True
      End If

      Return False
    End Function
#End Region
#End Region

#Region "Casting"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.vec
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to 9 decimals makes values that differ only beyond that point hash alike. XOR
      ' ignores order, so (1, 2, 3) and (3, 2, 1) share a hash.
      Dim hashX As Integer = Math.Round(m_value.X, 9).GetHashCode()
      Dim hashY As Integer = Math.Round(m_value.Y, 9).GetHashCode()
      Dim hashZ As Integer = Math.Round(m_value.Z, 9).GetHashCode()

      Return (hashX Xor hashY Xor hashZ)
    End Function

    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Dim t As Double

      ' A point partner computes the distance itself. A vector partner is compared by turning this
      ' vector into a GH_Point so the point distance is reused. A text partner is compared against
      ' this vector's formatted text. Any other type throws.
      Select Case other.QC_Type
        Case GH_QuickCastType.pt
          t = other.QC_Distance(Me)
        Case GH_QuickCastType.vec
          Dim pt As New GH_Point(New Point3d(m_value))
          t = pt.QC_Distance(other)
        Case GH_QuickCastType.text
          t = other.QC_Distance(New GH_String(GH_Format.FormatVector(m_value)))
        Case Else
          Throw New InvalidOperationException("GH_Vector.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select

      Return t
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' False only for the zero vector.
      Return Not m_value.IsZero
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      ' Z is dropped.
      Return New Complex(m_value.X, m_value.Y)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Vector cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Convert.ToInt32 rounds halves to even, so a length of 2.5 gives 2 and 3.5 gives 4.
      Return Convert.ToInt32(m_value.Length)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return m_value.Length
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatVector(m_value)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return New Point3d(m_value)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return m_value
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' White is the starting value handed to the conversion, and the result is whatever the
      ' conversion leaves in it.
      Dim rC As Color = Color.White
      GH_Convert.ToColor(m_value, rC, GH_Conversion.Secondary)
      Return rC
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Vector cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different kinds sort by their QC_Type. Vectors then sort by X, Y and Z in turn,
      ' treating differences up to 1e-9 as equal: (1, 2, 3) against (1 + 1e-10, 5, 0) passes on X
      ' and returns a negative value on Y.
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      Dim eps As Double = 0.000000001
      Dim vec As Vector3d = other.QC_Vec()

      If Math.Abs(m_value.X - vec.X) > eps Then
        Return m_value.X.CompareTo(vec.X)
      End If
      If Math.Abs(m_value.Y - vec.Y) > eps Then
        Return m_value.Y.CompareTo(vec.Y)
      End If
      If Math.Abs(m_value.Z - vec.Z) > eps Then
        Return m_value.Z.CompareTo(vec.Z)
      End If
      Return 0
    End Function

#End Region

#Region "I/O"
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stored as a Point3D; Read takes the same key back into a vector.
      writer.SetPoint3D("vector", New GH_IO.Types.GH_Point3D(m_value.X, m_value.Y, m_value.Z))
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim pt As GH_IO.Types.GH_Point3D = reader.GetPoint3D("vector")

      ' Assigns through Value rather than m_value.
      Value = New Vector3d(pt.x, pt.y, pt.z)
      Return True
    End Function
#End Region
  End Class
End Namespace
