' Wraps a 3D vector as a Grasshopper data value. It supports conversion to and from other types,
' quick-cast access used for generic comparison and distance between values, and storage of the X,
' Y and Z components. Write and Read store the components as a point under the key "vector". The
' nested proxy exposes the components and length as editable strings, and can ask the user to pick
' a new vector on screen.
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a 3d-vector type
  ''' </summary>
  Public Class GH_Vector
    Inherits GH_Goo(Of Rhino.Geometry.Vector3d)
    Implements IGH_QuickCast

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_VectorProxy(Me)
    End Function

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal vector As Rhino.Geometry.Vector3d)
      MyBase.New(vector)
    End Sub

    Public Sub New(ByVal other As GH_Vector)
      ' Vector3d is a structure, so this copies the value and the two instances stay independent.
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateVector()
    End Function

    Public Function DuplicateVector() As GH_Vector
      Return New GH_Vector(Me)
    End Function


#Region "Properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
#End Region

#Region " Methods "
    Public Overrides Function ToString() As String
      Return GH_Format.FormatVector(m_value)
    End Function
#End Region

#Region "Description"
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D vector construct"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Vector"
      End Get
    End Property
#End Region

#Region "casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHVector(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Matches when T is the type in GH_TypeLib.t_rc_vector3d, a base type of it, or an interface
      ' it implements. Going through Object is needed because a structure value cannot be
      ' converted straight to an open generic T.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_vector3d) Then
        Dim tmp As Object = m_value
        target = DirectCast(tmp, T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "IGH_QuickCast"
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.vec
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Components are rounded to 9 decimals so that nearly equal vectors hash alike. XOR makes
      ' the result independent of component order, so (1,2,3) and (3,2,1) share a hash.
      Dim i As Integer = Math.Round(m_value.X, 9).GetHashCode()
      Dim j As Integer = Math.Round(m_value.Y, 9).GetHashCode()
      Dim k As Integer = Math.Round(m_value.Z, 9).GetHashCode()
      Return (i Xor j Xor k)
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.pt
          ' Point against vector is left to the point's own implementation, with the arguments
          ' swapped.
          Return other.QC_Distance(Me)
        Case GH_QuickCastType.vec
          Return (Me.m_value - other.QC_Vec()).Length
        Case GH_QuickCastType.text
          ' Against text, this vector is formatted as a string and the string type measures the
          ' distance.
          Return other.QC_Distance(New GH_String(GH_Format.FormatVector(Me.m_value)))
        Case Else
          Throw New InvalidOperationException("GH_Vector.QC_Distance cannot be called with a parameter of type " + other.GetType().FullName)
      End Select
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Only the zero vector counts as False.
      Return Not Me.m_value.IsZero
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      ' The Z component is dropped.
      Return New Grasshopper.Kernel.Types.Complex(m_value.X, m_value.Y)
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Vector cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' CInt rounds half to even, so a length of 2.5 gives 2 and a length of 3.5 gives 4.
      Return CInt(Me.m_value.Length)
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return Me.m_value.Length
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatVector(Me.m_value)
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Return New Rhino.Geometry.Point3d(m_value)
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Return Me.m_value
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' White is the starting value and is returned if the conversion does not replace it.
      Dim col As Drawing.Color = Color.White
      GH_Convert.ToColor(Me.m_value, col, GH_Conversion.Secondary)
      Return col
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.Browsable(False)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Vector cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types are ordered by their type enum. Only values of the
      ' same type reach the component comparison.
      If Not Me.QC_Type = other.QC_Type Then Return Me.QC_Type.CompareTo(other.QC_Type)
      Dim o As Rhino.Geometry.Vector3d = other.QC_Vec()
      Dim thresh As Double = 0.000000001
      ' Components are compared in X, Y, Z order, and differences up to 1e-9 count as equal. For
      ' example, (1,2,3) against (1,2.5,0) ties on X and returns -1 on Y.
      If Math.Abs(Me.m_value.X - o.X) > thresh Then Return Me.m_value.X.CompareTo(o.X)
      If Math.Abs(Me.m_value.Y - o.Y) > thresh Then Return Me.m_value.Y.CompareTo(o.Y)
      If Math.Abs(Me.m_value.Z - o.Z) > thresh Then Return Me.m_value.Z.CompareTo(o.Z)

      Return 0
    End Function
#End Region

#Region "I/O"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key "vector" must match the one used in Read.
      writer.SetPoint3D("vector", New GH_IO.Types.GH_Point3D(Me.m_value.X, Me.m_value.Y, Me.m_value.Z))
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim p = reader.GetPoint3D("vector")
      Me.Value = New Rhino.Geometry.Vector3d(p.x, p.y, p.z)
      Return True
    End Function
#End Region

    Public Class GH_VectorProxy
      Inherits GH_GooProxy(Of GH_Vector)

      Public Sub New(ByVal nOwner As GH_Vector)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor fades out while the user picks, and the Finally block always brings it
          ' back, even if picking throws.
          Instances.DocumentEditorFadeOut()
          Dim gh_v = GH_VectorGetter.GetVector()
          ' Nothing means the pick was cancelled, so the current value is kept.
          If gh_v IsNot Nothing Then
            Me.Owner.Value = gh_v.Value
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
        Return GH_Convert.ToGHVector([in], GH_Conversion.Both, Me.Owner)
      End Function

      Public Overrides Function ToString() As String
        ' Doubled braces are literal braces, giving text such as "{1, 2, 3}".
        Return String.Format("{{{0}, {1}, {2}}}", Me.Owner.Value.X, Me.Owner.Value.Y, Me.Owner.Value.Z)
      End Function

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("X-component")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property X() As String
        Get
          Return NumberToString(Me.Owner.m_value.X)
        End Get
        Set(value As String)
          Dim num As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(num) Then
            ' m_value is a field, so this changes the stored vector in place rather than a copy.
            ' Input that does not give a valid number is ignored.
            Me.Owner.m_value.X = num
            Me.UserString = Nothing
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Y-component")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property Y() As String
        Get
          Return NumberToString(Me.Owner.m_value.Y)
        End Get
        Set(value As String)
          Dim num As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(num) Then
            Me.Owner.m_value.Y = num
            Me.UserString = Nothing
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Z-component")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property Z() As String
        Get
          Return NumberToString(Me.Owner.m_value.Z)
        End Get
        Set(value As String)
          Dim num As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(num) Then
            Me.Owner.m_value.Z = num
            Me.UserString = Nothing
          End If
        End Set
      End Property
      <System.ComponentModel.Category("Properties")> _
      <System.ComponentModel.Description("Length of vector")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property Length() As String
        Get
          Return NumberToString(Me.Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim num As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(num) Then
            ' The vector is scaled to the new length while keeping its direction. For example,
            ' (3,4,0) set to 10 becomes (0.6,0.8,0) and then (6,8,0); a negative length reverses
            ' the direction.
            Me.Owner.m_value.Unitize()
            Me.Owner.m_value *= num
            Me.UserString = Nothing
          End If
        End Set
      End Property

    End Class ' GH_VectorProxy
  End Class

End Namespace
