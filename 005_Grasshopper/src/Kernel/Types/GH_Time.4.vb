' Wraps a DateTime as a data item. DateTime.MaxValue marks an unset, invalid time, while the
' parameterless constructor starts at MinValue, which counts as valid. Text, casting and
' serialization go through GH_Format, GH_Convert and the "datetime" key. The nested proxy exposes
' each date and time field for editing. Because DateTime is immutable, every setter reads
' Owner.Value, builds a new DateTime with one field replaced and the rest, Kind included, copied
' over, then writes it back.
Imports System.ComponentModel

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  Public Class GH_Time
    Inherits GH_Goo(Of DateTime)

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Time)

      Public Sub New(ByVal Value As GH_Time)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' On a failed parse the owner keeps its value and False is returned.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim result As DateTime = Nothing
        If Not GH_Convert.ToDate_Secondary([in], result) Then
          Return False
        End If
        Owner.Value = result
        Return True
      End Function

      ''' <summary>
      ''' Parses into a throwaway GH_Time so the owner is never changed. Unparseable input comes
      ''' back as typed; otherwise the temporary proxy's text is returned.
      ''' </summary>
      Public Overrides Function MutateString(ByVal [in] As String) As String
        Dim proxy As New GH_Proxy(New GH_Time())
        If Not proxy.FromString([in]) Then
          Return [in]
        End If
        Return proxy.ToString()
      End Function

      <Description("Hour value of the current time (24 hour format)")>
      <Category("Format")>
      Public Property [Type] As DateTimeKind
        Get
          Return Owner.Value.Kind
        End Get
        Set(ByVal value As DateTimeKind)
          ' Only Kind changes and the clock fields are copied as they are, so 10:00 Local becomes
          ' 10:00 Utc with no time-zone conversion.
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value2.Month, value2.Day, value2.Hour, value2.Minute, value2.Second, value2.Millisecond, value)
        End Set
      End Property

      <Description("Hour value of the current time (24 hour format)")>
      <Category("Time")>
      Public Property Hour As Integer
        Get
          Return Owner.Value.Hour
        End Get
        Set(ByVal value As Integer)
          ' Out-of-range input is clamped rather than rejected: 25 becomes 23 and -3 becomes 0.
          ' The same pattern limits minutes and seconds to 0–59 and milliseconds to 0–999.
          value = Math.Min(value, 23)
          value = Math.Max(value, 0)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value2.Month, value2.Day, value, value2.Minute, value2.Second, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Minute value of the current time")>
      <Category("Time")>
      Public Property Minute As Integer
        Get
          Return Owner.Value.Minute
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value2.Month, value2.Day, value2.Hour, value, value2.Second, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Second value of the current time")>
      <Category("Time")>
      Public Property Second As Integer
        Get
          Return Owner.Value.Second
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value2.Month, value2.Day, value2.Hour, value2.Minute, value, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Millisecond value of the current time")>
      <Category("Time")>
      Public Property MilliSecond As Integer
        Get
          Return Owner.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 999)
          value = Math.Max(value, 0)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value2.Month, value2.Day, value2.Hour, value2.Minute, value2.Second, value, value2.Kind)
        End Set
      End Property

      <Description("Year value of the current date")>
      <Category("Date")>
      Public Property Year As Integer
        Get
          Return Owner.Value.Year
        End Get
        Set(ByVal value As Integer)
          ' 1 to 9999 is the year range DateTime accepts.
          value = Math.Min(value, 9999)
          value = Math.Max(value, 1)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value, value2.Month, value2.Day, value2.Hour, value2.Minute, value2.Second, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Month value of the current date")>
      <Category("Date")>
      Public Property Month As Integer
        Get
          Return Owner.Value.Month
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 12)
          value = Math.Max(value, 1)
          Dim value2 As DateTime = Owner.Value
          Owner.Value = New DateTime(value2.Year, value, value2.Day, value2.Hour, value2.Minute, value2.Second, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Day value of the current date")>
      <Category("Date")>
      Public Property Day As Integer
        Get
          Return Owner.Value.Day
        End Get
        Set(ByVal value As Integer)
          Dim value2 As DateTime = Owner.Value
          ' The upper limit comes from the current year and month, so 31 in a 30-day month becomes
          ' 30, and 0 or less becomes 1.
          value = Math.Min(value, DateTime.DaysInMonth(value2.Year, value2.Month))
          value = Math.Max(value, 1)
          Owner.Value = New DateTime(value2.Year, value2.Month, value, value2.Hour, value2.Minute, value2.Second, value2.Millisecond, value2.Kind)
        End Set
      End Property

      <Description("Day of the year value of the current date")>
      <Category("Date")>
      <DisplayName("Day of year")>
      Public ReadOnly Property DayOfYear As Integer
        Get
          Return Owner.Value.DayOfYear
        End Get
      End Property
    End Class

    Public Sub New()
      ' MinValue is not the unset marker, so a default time is valid.
      MyBase.New(DateTime.MinValue)
    End Sub

    Public Sub New(ByVal time As DateTime)
      MyBase.New(time)
    End Sub

    ''' <summary>
    ''' DateTime is a value type, so the copy is independent of other.
    ''' </summary>
    Public Sub New(ByVal other As GH_Time)
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateDateTime()
    End Function

    Public Function DuplicateDateTime() As GH_Time
      Return New GH_Time(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Only MaxValue is treated as unset; every other moment, MinValue included, passes.
        Return m_value <> DateTime.MaxValue
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If m_value = DateTime.MaxValue Then
          Return "Time is unset."
        Else
          Return String.Empty
        End If
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDate(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A unique moment in time."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Time"
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' The conversion writes its result straight into m_value.
      Return GH_Convert.ToDate(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds when T can hold the type in GH_TypeLib.t_time, for instance Object; boxing
      ' through obj lets DirectCast reach the generic T.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_time) Then
        Dim obj As Object = m_value
        target = DirectCast(obj, T)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Read looks up the same "datetime" key, so the two must stay in step.
      writer.SetDate("datetime", m_value)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetDate("datetime")
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
  End Class
End Namespace
