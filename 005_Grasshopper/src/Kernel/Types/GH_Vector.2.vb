' A goo type wrapping a Rhino Vector3d, with quick-cast support and a property-grid proxy.
' Validity is taken from the vector's own IsValid. The quick-cast members map the vector to other
' types: a point with the same coordinates, a colour from clamped scaled components, an interval
' from zero to the length, and comparison against the other value's vector; most other targets
' return fixed defaults. The proxy parses text through GH_Convert and edits X, Y, Z and Length as
' strings. Each edit replaces m_value with a new GH_Vector instead of changing the target in
' place.
Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a vector goo type.
  ''' </summary>
  Public Class GH_Vector
    Inherits GH_Goo(Of Rhino.Geometry.Vector3d)
    Implements IGH_QuickCast

#Region " Overrides "

    ''' <summary>
    ''' Build a generic goo type proxy for this goo class
    ''' </summary>
    ''' <returns>An IGhGooProxy</returns>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      ' The proxy wraps this instance.
      Return New GH_VectorProxy(Me)
    End Function

    ''' <summary>
    ''' Duplication: Creates a duplicate of this object.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Vector3d is a structure, so the copy made by the copy constructor holds its own value.
      Return New GH_Vector(Me)
    End Function

    ''' <summary>
    ''' Duplication: Creates a duplicate of this object.
    ''' </summary>
    Public Function DuplicateVector() As GH_Vector
      Return New GH_Vector(Me)
    End Function

    ''' <summary>
    ''' Validity: in this case we delegate it to the internal value.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (m_value.IsValid)
      End Get
    End Property

    ''' <summary>
    ''' Validity: a string containing information regarding validity.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Empty text when the vector is valid, otherwise a fixed message.
        If (m_value.IsValid) Then Return (String.Empty)
        Return ("A vector with length zero is not valid")
      End Get
    End Property

    ''' <summary>
    ''' Convert this object to a string
    ''' </summary>
    Public Overrides Function ToString() As String
      Return (Value.ToString)
    End Function

    ''' <summary>
    ''' TypeDescription: a short sentence describing the type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return ("Represents a 3d vector")
      End Get
    End Property

    ''' <summary>
    ''' TypeName: a short sentence describing the type name.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return ("Vector3d")
      End Get
    End Property

    ''' <summary>
    ''' CastFrom: appropriately convert arbitrary object to actual.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return (MyBase.CastFrom(source))
    End Function

    ''' <summary>
    ''' CastTo: appropriately copy actual to arbitrary target.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return (MyBase.CastTo(target))
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.Vec
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' The hash is the vector's own hash, so equal vectors give equal hashes.
      Return m_value.GetHashCode
    End Function
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' The distance is 0.0 whatever the other value is.
      Return 0.0
    End Function
    ''' <summary>
    ''' QC_Bool, QC_Complex, QC_Int, QC_Num and QC_Text return fixed defaults that ignore the
    ''' vector, and QC_Matrix returns the identity.
    ''' </summary>
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return False
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return 0.0
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Return Rhino.Geometry.Matrix.Identity
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return 0
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return 0.0
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return String.Empty
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      ' The point keeps the vector's X, Y and Z.
      Return New Rhino.Geometry.Point3d(m_value.X, m_value.Y, m_value.Z)
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Return m_value
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Col() As Drawing.Color Implements IGH_QuickCast.QC_Col
      ' Each component is scaled by 255, rounded by CInt and clamped to 0 to 255. So (0.5, 1.2,
      ' -0.1) gives 127.5 -> 128, 306 -> 255 and -25.5 -> -26 -> 0, that is RGB (128, 255, 0).
      Return Drawing.Color.FromArgb(Math.Max(Math.Min(CInt(m_value.X * 255), 255), 0), Math.Max(Math.Min(CInt(m_value.Y * 255), 255), 0), Math.Max(Math.Min(CInt(m_value.Z * 255), 255), 0))
    End Function
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      ' (3, 4, 0) gives the interval 0 to 5.
      Return New Rhino.Geometry.Interval(0, m_value.Length)
    End Function
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Ordering follows Vector3d.CompareTo against the other value's quick-cast vector.
      Return m_value.CompareTo(other.QC_Vec)
    End Function

#End Region

#Region " IO "

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

#Region " Members "

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
      MyBase.New(New Rhino.Geometry.Vector3d())
    End Sub

    ''' <summary>
    ''' Duplication constructor
    ''' </summary>
    ''' <param name="vector">Vector to duplicate</param>
    Public Sub New(ByVal vector As GH_Vector)
      MyBase.New(vector)
    End Sub

    ''' <summary>
    ''' Value constructor
    ''' </summary>
    ''' <param name="vector">Vector to copy value from</param>
    Public Sub New(ByVal vector As Rhino.Geometry.Vector3d)
      MyBase.New(vector)
    End Sub


#End Region

    Public Class GH_VectorProxy
      Inherits GH_GooProxy(Of GH_Vector)

      Public Sub New(ByVal owner As GH_Vector)
        MyBase.New(owner)
      End Sub

      Public Overrides Sub Construct()
        MyBase.Construct()
        m_behaviour_property.IsBrowsable = False
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString([in] As String) As Boolean
        Dim s As String = [in]
        Dim vec As Rhino.Geometry.Vector3d

        ' Conversion runs with GH_Conversion.Both. On success a new GH_Vector replaces m_value; on
        ' failure nothing changes and False is returned.
        If GH_Convert.ToVector3d(s, vec, GH_Conversion.Both) Then
          m_value = New GH_Vector(vec)
          Return True
        End If

        Return False
      End Function

      Public Overrides Function ToString() As String
        ' Falls back to the base text when m_value is Nothing.
        If m_value Is Nothing Then Return MyBase.ToString()
        Return m_value.ToString()
      End Function

      ''' <summary>
      ''' RefreshProperties.All makes the property grid re-read every property after a change, so
      ''' Length updates when X is edited.
      ''' </summary>
      <ComponentModel.Description("X-component"), ComponentModel.Category("Geometry"), ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property X As String
        Get
          ' Shown in Settings.CurrentProperties.Culture, while the setter parses between
          ' SetCulture(InvariantCulture) and RestorePreviousCulture.
          Return Target.Value.X.ToString(Settings.CurrentProperties.Culture)
        End Get
        Set(value As String)
          ' The lock on Settings.SyncObject stops other code that locks on it from switching
          ' culture in the middle of this parse. Text that cannot be parsed leaves the vector
          ' unchanged.
          SyncLock Settings.SyncObject
            Settings.SetCulture(Settings.CurrentCultureEnum.InvariantCulture)
            Dim d As Double
            If Double.TryParse(value, d) Then
              ' Only X is replaced; Y and Z come from the current Target.
              m_value = New GH_Vector(New Rhino.Geometry.Vector3d(d, Target.Value.Y, Target.Value.Z))
            End If
            Settings.RestorePreviousCulture()
          End SyncLock
        End Set
      End Property

      <ComponentModel.Description("Y-component"), ComponentModel.Category("Geometry"), ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Y As String
        Get
          Return Target.Value.Y.ToString(Settings.CurrentProperties.Culture)
        End Get
        Set(value As String)
          SyncLock Settings.SyncObject
            Settings.SetCulture(Settings.CurrentCultureEnum.InvariantCulture)
            Dim d As Double
            If Double.TryParse(value, d) Then
              ' Only Y is replaced; X and Z are kept from Target.
              m_value = New GH_Vector(New Rhino.Geometry.Vector3d(Target.Value.X, d, Target.Value.Z))
            End If
            Settings.RestorePreviousCulture()
          End SyncLock
        End Set
      End Property

      <ComponentModel.Description("Z-component"), ComponentModel.Category("Geometry"), ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Z As String
        Get
          Return Target.Value.Z.ToString(Settings.CurrentProperties.Culture)
        End Get
        Set(value As String)
          SyncLock Settings.SyncObject
            Settings.SetCulture(Settings.CurrentCultureEnum.InvariantCulture)
            Dim d As Double
            If Double.TryParse(value, d) Then
              ' Only Z is replaced; X and Y are kept from Target.
              m_value = New GH_Vector(New Rhino.Geometry.Vector3d(Target.Value.X, Target.Value.Y, d))
            End If
            Settings.RestorePreviousCulture()
          End SyncLock
        End Set
      End Property

      <ComponentModel.Description("Length of vector"), ComponentModel.Category("Properties"), ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Length As String
        Get
          Return Target.Value.Length.ToString(Settings.CurrentProperties.Culture)
        End Get
        Set(value As String)
          SyncLock Settings.SyncObject
            Settings.SetCulture(Settings.CurrentCultureEnum.InvariantCulture)
            Dim d As Double
            If Double.TryParse(value, d) Then
              ' Negative lengths are clamped to 0. For (3, 4, 0) with Length "10", the unit vector
              ' (0.6, 0.8, 0) is scaled to (6, 8, 0).
              If (d < 0) Then d = 0
              ' Vector3d is a structure, so unitising this local copy leaves Target.Value itself
              ' untouched.
              Dim unit As Rhino.Geometry.Vector3d = Target.Value
              unit.Unitize()
              m_value = New GH_Vector(unit * d)
            End If
            Settings.RestorePreviousCulture()
          End SyncLock
        End Set
      End Property

    End Class

  End Class
End Namespace
