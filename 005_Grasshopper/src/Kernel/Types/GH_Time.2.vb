' A goo type wrapping a DateTime. It is always valid, prints as a short time, and its default
' constructor captures the current moment. Its proxy parses text with DateTime.TryParse and
' exposes the date and time fields as editable properties. Each field setter rebuilds the whole
' DateTime with one field replaced and the others, including Kind, copied.
Option Infer On

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Defines a time goo type.
  ''' </summary>
  Public Class GH_Time
    Inherits GH_Goo(Of DateTime)

#Region " Overrides "

    Public Overrides Function Duplicate() As IGH_Goo
      ' Copies through the GH_Time copy constructor; DateTime is a structure, so the copy holds
      ' its own value.
      Return New GH_Time(Me)
    End Function
    Public Function DuplicateDateTime() As GH_Time
      Return New GH_Time(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Every value counts as valid, so IsValidWhyNot is always empty.
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return (String.Empty)
      End Get
    End Property
    Public Overrides Function ToString() As String
      ' The "t" pattern prints only the short time in the current culture, for example 14:05 or
      ' 2:05 PM; the date is omitted.
      Return Value.ToString("t")
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return ("Represents a Time")
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return ("Time")
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return (MyBase.CastFrom(source))
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return (MyBase.CastTo(target))
    End Function

    ' -------------------------------------------------------------------------------
    ' I/O methods
    ' -------------------------------------------------------------------------------

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

#End Region

#Region " Members "

    Public Sub New()
      ' The default is "now plus zero", so instances made at different moments hold different
      ' values.
      Me.New(New TimeSpan(0))
    End Sub

    Public Sub New(ByVal time As GH_Time)
      MyBase.New(time)
    End Sub

    Public Sub New(ByVal time As TimeSpan)
      ' The span is added to the current local time; a two-hour span gives a value two hours from
      ' now.
      MyBase.New(DateTime.Now + time)
    End Sub

#End Region

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Time)

      Public Sub New(ByVal owner As GH_Time)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' TryParse overwrites time even on failure, but Target is assigned only when parsing
        ' succeeds.
        Dim time As DateTime = DateTime.Now
        If DateTime.TryParse([in], time) Then
          Target.Value = time
          Return True
        End If
        Return False
      End Function

      Public Overrides Function MutateString(ByVal [in] As String) As String
        Dim time As DateTime
        ' Parsable text is returned unchanged, and anything else becomes an empty string.
        If DateTime.TryParse([in], time) Then Return [in]
        Return String.Empty
      End Function

      <ComponentModel.Description("Hour value of the current time (24 hour format)"), ComponentModel.Category("Format")>
      Public Property Type As DateTimeKind
        Get
          Return Target.Value.Kind
        End Get
        Set(ByVal value As DateTimeKind)
          ' Only Kind changes; every clock field is copied, so 10:00 Local becomes 10:00 Utc with
          ' no conversion.
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, Target.Value.Day, Target.Value.Hour, Target.Value.Minute, Target.Value.Second, Target.Value.Millisecond, value)
        End Set
      End Property

      <ComponentModel.Description("Hour value of the current time (24 hour format)"), ComponentModel.Category("Time")>
      Public Property Hour As Integer
        Get
          Return Target.Value.Hour
        End Get
        Set(ByVal value As Integer)
          ' Out-of-range values make the DateTime constructor throw, for example hour 24.
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, Target.Value.Day, value, Target.Value.Minute, Target.Value.Second, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Minute value of the current time"), ComponentModel.Category("Time")>
      Public Property Minute As Integer
        Get
          Return Target.Value.Minute
        End Get
        Set(ByVal value As Integer)
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, Target.Value.Day, Target.Value.Hour, value, Target.Value.Second, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Second value of the current time"), ComponentModel.Category("Time")>
      Public Property Second As Integer
        Get
          Return Target.Value.Second
        End Get
        Set(ByVal value As Integer)
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, Target.Value.Day, Target.Value.Hour, Target.Value.Minute, value, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Millisecond value of the current time"), ComponentModel.Category("Time")>
      Public Property MilliSecond As Integer
        Get
          Return Target.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, Target.Value.Day, Target.Value.Hour, Target.Value.Minute, Target.Value.Second, value, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Year value of the current date"), ComponentModel.Category("Date")>
      Public Property Year As Integer
        Get
          Return Target.Value.Year
        End Get
        Set(ByVal value As Integer)
          ' Changing the year of 29 February to a non-leap year throws, because the day no longer
          ' exists.
          Target.Value = New DateTime(value, Target.Value.Month, Target.Value.Day, Target.Value.Hour, Target.Value.Minute, Target.Value.Second, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Month value of the current date"), ComponentModel.Category("Date")>
      Public Property Month As Integer
        Get
          Return Target.Value.Month
        End Get
        Set(ByVal value As Integer)
          ' Moving 31 March to month 4 throws, since April has 30 days; the day is not clamped.
          Target.Value = New DateTime(Target.Value.Year, value, Target.Value.Day, Target.Value.Hour, Target.Value.Minute, Target.Value.Second, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Day value of the current date"), ComponentModel.Category("Date")>
      Public Property Day As Integer
        Get
          Return Target.Value.Day
        End Get
        Set(ByVal value As Integer)
          Target.Value = New DateTime(Target.Value.Year, Target.Value.Month, value, Target.Value.Hour, Target.Value.Minute, Target.Value.Second, Target.Value.Millisecond, Target.Value.Kind)
        End Set
      End Property

      <ComponentModel.Description("Day of the year value of the current date")>
      <ComponentModel.Category("Date")>
      <ComponentModel.DisplayName("Day of year")>
      Public ReadOnly Property DayOfYear As Integer
        Get
          ' Derived from the date and read-only; 1 February gives 32.
          Return Target.Value.DayOfYear
        End Get
      End Property

    End Class

  End Class

End Namespace
