Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special

Imports Rhino
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_Time mimics System.DateTime but only to a precision of ticks (10,000,000 ticks per second)
  ''' </summary>
  Public Class GH_Time
    Inherits GH_Goo(Of DateTime)

#Region " Constructors "

    Public Sub New()
      MyBase.New(DateTime.MinValue)
    End Sub

    ''' <summary>
    ''' Construct a new GH_Time from a fully specified DateTime.
    ''' </summary>
    ''' <param name="time">Time.</param>
    Public Sub New(ByVal time As DateTime)
      MyBase.New(time)
    End Sub

    ''' <summary>
    ''' Construct a duplicate of another GH_Time instance.
    ''' </summary>
    ''' <param name="other">Other instance to duplicate.</param>
    Public Sub New(ByVal other As GH_Time)
      MyBase.new(other.m_value)
    End Sub

    ''' <summary>
    ''' Make a complete duplicate of the current instance and value.
    ''' </summary>
    ''' <returns>A new instance of Time.</returns>
    Public Overrides Function Duplicate() As IGH_Goo

      Return DuplicateDateTime()

    End Function

    ''' <summary>
    ''' Hides and overrides the base DupliateGoo method
    ''' </summary>
    ''' <returns>A strongly typed duplicate of this Time.</returns>
    Public Function DuplicateDateTime() As GH_Time

      Return New GH_Time(Me)

    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets a value indicating whether this instance is considered valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' DateTime.MinValue marks an unset time. A GH_Time from the parameterless constructor
        ' stays invalid until a real value is assigned.
        Return (m_value <> DateTime.MinValue)
      End Get
    End Property

    ''' <summary>
    ''' Provides the string representation of the current instance.
    ''' </summary>
    ''' <returns>A string representation of the current instance.</returns>
    Public Overrides Function ToString() As String

      Return GH_Format.FormatDate(m_value)

    End Function

    ''' <summary>
    ''' Gets a short description about this type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A date and time value with an accuracy of 100 nanoseconds"
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of this type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Time"
      End Get
    End Property

#End Region

#Region " Casting "

    ''' <summary>
    ''' Tries to cast the input instance to something that can be stored inside this DateTime instance.
    ''' This method should support at least it's own type,
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      Return GH_Convert.ToDate(source, m_value, GH_Conversion.Both)

    End Function

    ''' <summary>
    ''' Tries to cast the contents of this container to the target data type.
    ''' </summary>
    ''' <typeparam name="T">Type of data to which this container should be cast.</typeparam>
    ''' <param name="target">This value will hold the casted data.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Succeeds for any T that GH_TypeLib.t_time can be assigned to. The value is boxed first so
      ' DirectCast can hand it back as T.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_time)) Then
        target = DirectCast(CObj(m_value), T)
        Return True
      End If

      Return False

    End Function

#End Region

#Region " Serialization "

    ''' <summary>
    ''' Writes the contents of this instance to the supplied writer object.
    ''' </summary>
    ''' <returns>Always True.</returns>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

      writer.SetDate("datetime", m_value)
      Return True

    End Function

    ''' <summary>
    ''' Reads the contents of this instance from the supplied reader object.
    ''' </summary>
    ''' <returns>Always True.</returns>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

      m_value = reader.GetDate("datetime")
      Return True

    End Function

#End Region

#Region " Proxy Class "

    ''' <summary>
    ''' Provide an IGH_GooProxy class that interfaces GH_Time with the Grasshopper GUI.
    ''' </summary>
    ''' <returns>A new GH_Proxy instance matching this instance.</returns>
    Public Overrides Function EmitProxy() As IGH_GooProxy

      Return New GH_Proxy(Me)

    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Time)

      Public Sub New(ByVal Value As GH_Time)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean

        Dim time As DateTime
        If (GH_Convert.ToDate_Secondary([in], time)) Then
          m_owner.Value = time
          Return True
        Else
          Return False
        End If

      End Function

      Public Overrides Function MutateString(ByVal [in] As String) As String

        ' Parsing happens on a throwaway instance so the owner is not changed. The text is
        ' returned in normalised form on success, or unchanged if it cannot be parsed.
        Dim proxy As New GH_Proxy(New GH_Time())
        If (proxy.FromString([in])) Then
          Return DirectCast(proxy, GH_GooProxy(Of GH_Time)).ToString()
        Else
          Return [in]
        End If

      End Function

      <Description("Hour value of the current time (24 hour format)")> _
      <Category("Format")> _
      Public Property Type() As DateTimeKind
        Get
          Return m_owner.Value.Kind
        End Get
        Set(ByVal value As DateTimeKind)
          Dim t As DateTime = m_owner.Value
          ' Passing a DateTimeKind only relabels the value. No conversion between local and UTC
          ' takes place. Like the other setters, it rebuilds from whole milliseconds, so any ticks
          ' below one millisecond are dropped.
          m_owner.Value = New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second, t.Millisecond, value)
        End Set
      End Property

      <Description("Hour value of the current time (24 hour format)")> _
      <Category("Time")> _
      Public Property Hour() As Integer
        Get
          Return m_owner.Value.Hour
        End Get
        Set(ByVal value As Integer)
          ' Out-of-range entries are clamped rather than rejected, so 25 becomes 23 and -3 becomes
          ' 0.
          value = Math.Min(value, 23)
          value = Math.Max(value, 0)

          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(t.Year, t.Month, t.Day, value, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Minute value of the current time")> _
      <Category("Time")> _
      Public Property Minute() As Integer
        Get
          Return m_owner.Value.Minute
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)

          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(t.Year, t.Month, t.Day, t.Hour, value, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Second value of the current time")> _
      <Category("Time")> _
      Public Property Second() As Integer
        Get
          Return m_owner.Value.Second
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, value, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Millisecond value of the current time")> _
      <Category("Time")> _
      Public Property MilliSecond() As Integer
        Get
          Return m_owner.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 999)
          value = Math.Max(value, 0)

          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second, value, t.Kind)
        End Set
      End Property

      <Description("Year value of the current date")> _
      <Category("Date")> _
      Public Property Year() As Integer
        Get
          Return m_owner.Value.Year
        End Get
        Set(ByVal value As Integer)
          ' 1..9999 is the full year range DateTime accepts.
          value = Math.Min(value, 9999)
          value = Math.Max(value, 1)

          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(value, t.Month, Math.Min(t.Day, DateTime.DaysInMonth(value, t.Month)), t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Month value of the current date")> _
      <Category("Date")> _
      Public Property Month() As Integer
        Get
          Return m_owner.Value.Month
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 12)
          value = Math.Max(value, 1)

          Dim t As DateTime = m_owner.Value
          m_owner.Value = New DateTime(t.Year, value, Math.Min(t.Day, DateTime.DaysInMonth(t.Year, value)), t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Day value of the current date")> _
      <Category("Date")> _
      Public Property Day() As Integer
        Get
          Return m_owner.Value.Day
        End Get
        Set(ByVal value As Integer)
          Dim t As DateTime = m_owner.Value
          ' The upper bound depends on the current year and month: 31 becomes 29 in February 2024
          ' and 28 in February 2023.
          value = Math.Min(value, DateTime.DaysInMonth(t.Year, t.Month))
          value = Math.Max(value, 1)
          m_owner.Value = New DateTime(t.Year, t.Month, value, t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <Description("Day of the year value of the current date")> _
      <Category("Date")> _
      <DisplayName("Day of year")> _
      Public ReadOnly Property DayOfYear() As Integer
        Get
          Return m_owner.Value.DayOfYear
        End Get
      End Property
    End Class

#End Region

  End Class

  ''' <summary>
  ''' GH_Vector is the defined Goo data type for 3D vectors.
  ''' </summary>
  Public Class GH_Vector
    Inherits GH_Goo(Of Vector3d)
    Implements IGH_QuickCast

#Region " Constructors "

    ''' <summary>
    ''' Constructs a new empty vector.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a new vector with the supplied value.
    ''' </summary>
    ''' <param name="vector">Vector to wrap.</param>
    Public Sub New(ByVal vector As Vector3d)
      MyBase.New(vector)
    End Sub

    ''' <summary>
    ''' Constructs a duplicate of another vector.
    ''' </summary>
    ''' <param name="other">Other to duplicate.</param>
    Public Sub New(ByVal other As GH_Vector)
      MyBase.New(other.Value)
    End Sub

    ''' <summary>
    ''' Creates a complete duplicate of the current instance and value.
    ''' </summary>
    ''' <returns>A new instance of GH_Vector.</returns>
    Public Overrides Function Duplicate() As IGH_Goo

      Return DuplicateVector()

    End Function

    ''' <summary>
    ''' Hides and overrides the base DupliateGoo method.
    ''' </summary>
    ''' <returns>A strongly typed duplicate of this Vector.</returns>
    Public Function DuplicateVector() As GH_Vector

      Return New GH_Vector(Me)

    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets a value indicating whether this instance is considered valid.
    ''' <para>Empty or invalid vectors are not considered valid.</para>
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Vector3d.IsValid only checks that each component is a valid double. A zero-length vector
        ' therefore still counts as valid.
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Provides the string representation of the current instance.
    ''' </summary>
    ''' <returns>A string representation of the current instance.</returns>
    Public Overrides Function ToString() As String

      Return GH_Format.FormatVector(m_value)

    End Function

    ''' <summary>
    ''' Gets a short description about this type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D vector construct"
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of this type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Vector"
      End Get
    End Property

#End Region

#Region " Casting "

    ''' <summary>
    ''' Tries to cast the input instance to something that can be stored inside this Vector instance.
    ''' This method supports Vector3d or any type supported by the GH_Convert.ToVector conversion.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      ' Passing Me lets the conversion write the result straight into this instance.
      Return GH_Convert.ToGHVector(source, GH_Conversion.Both, Me)

    End Function

    ''' <summary>
    ''' Tries to cast the contents of this container to the target data type.
    ''' </summary>
    ''' <typeparam name="T">Type of data to which this container should be cast.</typeparam>
    ''' <param name="target">This value will hold the casted data.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_vector3d)) Then
        target = DirectCast(CObj(m_value), T)
        Return True
      End If

      Return False

    End Function

#End Region

#Region " Implicit casting "

    ''' <summary>
    ''' Gets the quickcast type for this instance.
    ''' </summary>
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.vec
      End Get
    End Property

    ''' <summary>
    ''' Gets a boolean equivalent of the current value.
    ''' </summary>
    ''' <returns>A boolean representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Only the exact zero vector maps to False.
      Return Not (m_value.IsZero)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      ' Z has no place in a complex number and is dropped.
      Return New Complex(m_value.X, m_value.Y)
    End Function

    ''' <summary>
    ''' Gets an integer equivalent of the current value.
    ''' </summary>
    ''' <returns>An integer representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Convert.ToInt32 rounds half to even, so a length of 2.5 gives 2 and 3.5 gives 4. Lengths
      ' beyond the Int32 range throw OverflowException.
      Return Convert.ToInt32(m_value.Length)
    End Function

    ''' <summary>
    ''' Gets a double equivalent of the current value.
    ''' </summary>
    ''' <returns>A double representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return m_value.Length
    End Function

    ''' <summary>
    ''' Gets a string equivalent of the current value.
    ''' </summary>
    ''' <returns>A string representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatVector(m_value)
    End Function

    ''' <summary>
    ''' Gets a point equivalent of the current value.
    ''' </summary>
    ''' <returns>A Point representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return New Point3d(m_value)
    End Function

    ''' <summary>
    ''' Gets a vector equivalent of the current value.
    ''' </summary>
    ''' <returns>A 3D vector representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return m_value
    End Function

    ''' <summary>
    ''' Gets a color equivalent of the current value.
    ''' </summary>
    ''' <returns>A colour representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Col() As Drawing.Color Implements IGH_QuickCast.QC_Col
      ' White is the starting value handed to the conversion. Its success flag is not checked.
      Dim col As Color = Color.White
      GH_Convert.ToColor(m_value, col, GH_Conversion.Secondary)
      Return col
    End Function

    ''' <summary>
    ''' Gets an interval equivalent of the current value.
    ''' </summary>
    ''' <returns>An interval representing the current value.</returns>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      ' No interval can be derived from a vector, so this always throws.
      Throw New InvalidCastException("GH_Vector cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Compares the current value with another value
    ''' </summary>
    ''' <param name="other">Value to compare against.</param>
    ''' <returns>An integer value &lt; 0 if this value is smaller than other. 
    ''' A value of 0 if the values are equivalent.
    ''' An integer value &gt; 0 if this value is larger than other.
    ''' </returns>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Compares lexicographically by X, then Y, then Z, with exact equality and no tolerance. (1,
      ' 5, 0) sorts before (2, 0, 0).
      Dim test As Vector3d = other.QC_Vec
      If m_value.X = test.X Then
        If m_value.Y = test.Y Then
          Return m_value.Z.CompareTo(test.Z)
        Else
          Return m_value.Y.CompareTo(test.Y)
        End If
      Else
        Return m_value.X.CompareTo(test.X)
      End If
    End Function

#End Region

#Region " Serialization "

    ''' <summary>
    ''' Writes the contents of this instance to the supplied writer object.
    ''' </summary>
    ''' <returns>Always True.</returns>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

      ' The vector is stored as a Point3D under the key "vector". Read must use the same key and
      ' type.
      writer.SetPoint3D("vector", New GH_IO.Types.GH_Point3D(m_value.X, m_value.Y, m_value.Z))
      Return True

    End Function

    ''' <summary>
    ''' Reads the contents of this instance from the supplied reader object.
    ''' </summary>
    ''' <returns>Always True.</returns>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

      Dim pt As GH_IO.Types.GH_Point3D = reader.GetPoint3D("vector")
      Value = New Vector3d(pt.x, pt.y, pt.z)
      Return True

    End Function

#End Region

#Region " Proxy Class "

    ''' <summary>
    ''' Provide an IGH_GooProxy class that interfaces GH_Vector with the Grasshopper GUI.
    ''' </summary>
    ''' <returns>A new GH_VectorProxy instance matching this instance.</returns>
    Public Overrides Function EmitProxy() As IGH_GooProxy

      Return New GH_VectorProxy(Me)

    End Function
    ''' <summary>
    ''' GH_VectorProxy defines an interface between Grasshopper and GH_Vector
    ''' </summary>
    Public Class GH_VectorProxy
      Inherits GH_GooProxy(Of GH_Vector)

      Public Sub New(ByVal nOwner As GH_Vector)
        MyBase.New(nOwner)
      End Sub

      ''' <summary>
      ''' Specifies whether this proxy allows explicit and/or external
      ''' via the Grasshopper user-interface.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Defines how a string gets parsed to the underlying type of this
      ''' GH_Goo-proxy.
      ''' </summary>
      ''' <param name="in">String output by replacement.</param>
      ''' <returns>True if parsing was successful, False if it wasn't.</returns>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean

        Return GH_Convert.ToGHVector([in], GH_Conversion.Both, m_owner)

      End Function


      ''' <summary>
      ''' Provides a string representation of Vector geometry in the following format
      ''' {X,Y,Z} where X, Y, Z are numbers.
      ''' </summary>
      ''' <returns>String representation of the vector.</returns>
      Public Overrides Function ToString() As String
        ' Doubled braces produce literal braces. Numbers use the current culture, so (1, 2, 3)
        ' prints as "{1, 2, 3}".
        Return String.Format("{{{0}, {1}, {2}}}", m_owner.Value.X, m_owner.Value.Y, m_owner.Value.Z)
      End Function

      ''' <summary>
      ''' RefreshProperties.All makes the property grid re-read every property, so Length updates
      ''' after a component is edited.
      ''' </summary>
      <RefreshProperties(RefreshProperties.All)> _
      <Description("X-component")> _
      <Category("Geometry")> _
      Public Property X() As String
        Get
          Return NumberToString(m_owner.m_value.X)
        End Get
        Set(ByVal value As String)
          Dim tempx As Double = StringToNumber(value)
          ' Input that does not yield a valid double leaves the component unchanged.
          If RhinoMath.IsValidDouble(tempx) Then
            m_owner.m_value.X = tempx
            m_userstring = Nothing
          End If
        End Set
      End Property
      <Description("Y-component")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Y() As String
        Get
          Return NumberToString(m_owner.m_value.Y)
        End Get
        Set(ByVal value As String)
          Dim tempy As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(tempy) Then
            m_owner.m_value.Y = tempy
            m_userstring = Nothing
          End If
        End Set
      End Property
      <Description("Z-component")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Z() As String
        Get
          Return NumberToString(m_owner.m_value.Z)
        End Get
        Set(ByVal value As String)
          Dim tempz As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(tempz) Then
            m_owner.m_value.Z = tempz
            m_userstring = Nothing
          End If
        End Set
      End Property

      <RefreshProperties(RefreshProperties.All)> _
      <Description("Length of vector")> _
      <Category("Properties")> _
      Public Property Length() As String
        Get
          Return NumberToString(m_owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim l As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(l) Then
            ' The direction is kept and only the length changes: (3, 4, 0) set to 10 gives (6, 8,
            ' 0). A negative entry flips the direction. A zero vector has no direction and stays
            ' zero whatever length is entered.
            m_owner.m_value.Unitize()
            m_owner.m_value *= l
            m_userstring = Nothing
          End If
        End Set
      End Property

    End Class

#End Region

  End Class

End Namespace
