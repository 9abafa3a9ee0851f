' Lets a property grid edit the separate date and time parts of a time value. Text parsing is
' switched off, so all edits go through the typed properties. Getters read from Source, while each
' setter takes CurrentGoo's DateTime, builds a new DateTime with one part replaced and the other
' parts and Kind kept, stores it as a new GH_Time in CurrentGoo and calls ExpireSolution. The date
' setters clamp the day so that a shorter month or a non-leap year does not make the DateTime
' constructor fail.
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Time
    Inherits GH_Goo(Of DateTime)
#Region "UI Bindings"
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Time)

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          ' With parsing disabled, the value cannot be typed as text and is changed only through
          ' the properties below.
          Return False
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function
      Public Overrides Function MutateString(ByVal [in] As String) As String
        ' The input string is returned unchanged because no text conversion is applied.
        Return [in]
      End Function


      <Category("Format")> _
      <Description("Hour value of the current time (24 hour format)")> _
      Public Property Type() As DateTimeKind
        Get
          Return Source.Kind
        End Get
        Set(value As DateTimeKind)
          Dim this As DateTime = CurrentGoo.Value
          ' Utc and Local convert the moment with ToUniversalTime or ToLocalTime, which can shift
          ' the hour and date. Any other kind only relabels the same clock reading through
          ' SpecifyKind.
          Select Case value
            Case DateTimeKind.Utc
              this = this.ToUniversalTime
            Case DateTimeKind.Local
              this = this.ToLocalTime
            Case Else
              this = DateTime.SpecifyKind(this, value)
          End Select
          CurrentGoo = New GH_Time(this)
          ExpireSolution()
        End Set
      End Property

      <Category("Time")> _
      <Description("Hour value of the current time (24 hour format)")> _
      Public Property Hour() As Integer
        Get
          Return Source.Hour
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          ' The hour is not clamped, so a value outside 0 to 23 makes the DateTime constructor
          ' throw. The same holds for the minute, second and millisecond setters below.
          CurrentGoo = New GH_Time(New DateTime(this.Year, this.Month, this.Day, value, this.Minute, this.Second, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Time")> _
      <Description("Minute value of the current time")> _
      Public Property Minute() As Integer
        Get
          Return Source.Minute
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          CurrentGoo = New GH_Time(New DateTime(this.Year, this.Month, this.Day, this.Hour, value, this.Second, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Time")> _
      <Description("Second value of the current time")> _
      Public Property Second() As Integer
        Get
          Return Source.Second
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          CurrentGoo = New GH_Time(New DateTime(this.Year, this.Month, this.Day, this.Hour, this.Minute, value, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Time")> _
      <Description("Millisecond value of the current time")> _
      Public Property MilliSecond() As Integer
        Get
          Return Source.Millisecond
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          CurrentGoo = New GH_Time(New DateTime(this.Year, this.Month, this.Day, this.Hour, this.Minute, this.Second, value, this.Kind))
          ExpireSolution()
        End Set
      End Property


      <Category("Date")> _
      <Description("Year value of the current date")> _
      Public Property Year() As Integer
        Get
          Return Source.Year
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          ' The day is clamped to the length of that month in the new year. For example, 29
          ' February 2024 with Year set to 2023 gives DaysInMonth(2023, 2) = 28, so the day
          ' becomes 28.
          Dim d As Integer = Math.Min(this.Day, System.DateTime.DaysInMonth(value, this.Month))
          CurrentGoo = New GH_Time(New DateTime(value, this.Month, d, this.Hour, this.Minute, this.Second, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Date")> _
      <Description("Month value of the current date")> _
      Public Property Month() As Integer
        Get
          Return Source.Month
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          ' The day is clamped to the new month's length. For example, 31 January with Month set
          ' to 4 becomes 30 April. A month outside 1 to 12 makes DaysInMonth throw.
          Dim d As Integer = Math.Min(this.Day, System.DateTime.DaysInMonth(this.Year, value))
          CurrentGoo = New GH_Time(New DateTime(this.Year, value, d, this.Hour, this.Minute, this.Second, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Date")> _
      <Description("Day value of the current date")> _
      Public Property Day() As Integer
        Get
          Return Source.Day
        End Get
        Set(ByVal value As Integer)
          Dim this As DateTime = CurrentGoo.Value
          Dim d As Integer = System.DateTime.DaysInMonth(this.Year, this.Month)
          ' The day is bounded to 1 through the month's length. In April, 35 becomes 30 and 0 or
          ' any negative value becomes 1.
          CurrentGoo = New GH_Time(New DateTime(this.Year, this.Month, Math.Max(Math.Min(value, d), 1), this.Hour, this.Minute, this.Second, this.Millisecond, this.Kind))
          ExpireSolution()
        End Set
      End Property
      <Category("Date")> _
      <Description("Day of the year value of the current date")> _
      <DisplayName("Day of year")> _
      Public ReadOnly Property DayOfYear() As Integer
        Get
          ' Read-only because it is derived from the year, month and day.
          Return Source.DayOfYear
        End Get
      End Property

    End Class

#End Region

  End Class
End Namespace
