' Wraps a DateTime value as a data item, with DateTime.MaxValue as the only unset, invalid value
' and MinValue as the default. Text comes from GH_Format, parsing and casting from GH_Convert, and
' storage uses a single "datetime" entry. The nested proxy lets each date and time field be edited
' on its own. Each setter clamps the input, rebuilds the immutable DateTime from the old fields
' plus the new one, and assigns it to Owner.Value. Changing the year or month also pulls the day
' into the new month's length.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  Public Class GH_Time
    Inherits GH_Goo(Of DateTime)

#Region "Constructors"
    Public Sub New()
      ' A default of MinValue passes IsValid, since only MaxValue is rejected.
      m_value = DateTime.MinValue
    End Sub

    Public Sub New(ByVal time As DateTime)
      m_value = time
    End Sub

    Public Sub New(ByVal other As GH_Time)
      m_value = other.m_value
    End Sub
#End Region

#Region "Properties"
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateDateTime()
    End Function

    Public Function DuplicateDateTime() As GH_Time
      Return New GH_Time(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' MaxValue is the unset marker; every other moment, MinValue included, is valid.
        If m_value = DateTime.MaxValue Then Return False
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If (m_value = DateTime.MaxValue) Then Return "Time is unset."
        Return String.Empty
      End Get
    End Property
#End Region

#Region "Methods"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatDate(m_value)
    End Function
#End Region

#Region "Desc"
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A unique moment in time."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Time"
      End Get
    End Property
#End Region

#Region "Casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' GH_Convert writes its result into m_value by reference.
      Return GH_Convert.ToDate(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Boxing through Object is what lets the value be DirectCast to a generic T. Any T that can
      ' take the type in GH_TypeLib.t_time, Object included, succeeds.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_time) Then
        Dim tmp As Object = m_value
        target = DirectCast(tmp, T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "I/O"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key must match the one read back in Read.
      writer.SetDate("datetime", m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_value = reader.GetDate("datetime")
      Return True
    End Function
#End Region

#Region "Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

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
      ''' A failed parse returns False and leaves the owner as it was.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim time As DateTime
        If (Not GH_Convert.ToDate_Secondary([in], time)) Then Return False
        Owner.Value = time
        Return True
      End Function

      Public Overrides Function MutateString(ByVal [in] As String) As String
        ' Works on a fresh GH_Time, so checking the text never touches the owner; input that fails
        ' to parse is returned unchanged.
        Dim tempTime As New GH_Proxy(New GH_Time)
        If (Not tempTime.FromString([in])) Then Return [in]
        Return tempTime.ToString()
      End Function

      <System.ComponentModel.Category("Format")> _
      <System.ComponentModel.Description("Hour value of the current time (24 hour format)")> _
      Public Property Type() As DateTimeKind
        Get
          Return Owner.Value.Kind
        End Get
        Set(ByVal value As DateTimeKind)
          ' With evaluates Owner.Value once into a copy, so the dotted reads keep the old fields
          ' even while Owner.Value is reassigned inside the block.
          With Owner.Value
            ' Only Kind is swapped, so 10:00 Local becomes 10:00 Utc with no conversion of the
            ' clock.
            Owner.Value = New DateTime(.Year, .Month, .Day, .Hour, .Minute, .Second, .Millisecond, value)
          End With
        End Set
      End Property

      <System.ComponentModel.Category("Time")> _
      <System.ComponentModel.Description("Hour value of the current time (24 hour format)")> _
      Public Property Hour() As Integer
        Get
          Return Owner.Value.Hour
        End Get
        Set(ByVal value As Integer)
          ' Clamped, not rejected: 24 becomes 23 and -1 becomes 0. Minutes and seconds use 0–59
          ' and milliseconds 0–999 the same way.
          value = Math.Min(value, 23)
          value = Math.Max(value, 0)
          With Owner.Value
            Owner.Value = New DateTime(.Year, .Month, .Day, value, .Minute, .Second, .Millisecond, .Kind)
          End With
        End Set
      End Property
      <System.ComponentModel.Category("Time")> _
      <System.ComponentModel.Description("Minute value of the current time")> _
      Public Property Minute() As Integer
        Get
          Return Owner.Value.Minute
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          With Owner.Value
            Owner.Value = New DateTime(.Year, .Month, .Day, .Hour, value, .Second, .Millisecond, .Kind)
          End With
        End Set
      End Property
      <System.ComponentModel.Category("Time")> _
      <System.ComponentModel.Description("Second value of the current time")> _
      Public Property Second() As Integer
        Get
          Return Owner.Value.Second
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          With Owner.Value
            Owner.Value = New DateTime(.Year, .Month, .Day, .Hour, .Minute, value, .Millisecond, .Kind)
          End With
        End Set
      End Property
      <System.ComponentModel.Category("Time")> _
      <System.ComponentModel.Description("Millisecond value of the current time")> _
      Public Property MilliSecond() As Integer
        Get
          Return Owner.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 999)
          value = Math.Max(value, 0)
          With Owner.Value
            Owner.Value = New DateTime(.Year, .Month, .Day, .Hour, .Minute, .Second, value, .Kind)
          End With
        End Set
      End Property

      <System.ComponentModel.Category("Date")> _
      <System.ComponentModel.Description("Year value of the current date")> _
      Public Property Year() As Integer
        Get
          Return Owner.Value.Year
        End Get
        Set(ByVal value As Integer)
          ' The year is held to DateTime's 1–9999 range, and the day is capped by the month's
          ' length in the new year, so day 29 of February becomes 28 in a non-leap year.
          value = Math.Min(value, 9999)
          value = Math.Max(value, 1)
          With Owner.Value
            Owner.Value = New DateTime(value, .Month, Math.Min(.Day, Date.DaysInMonth(value, .Month)), .Hour, .Minute, .Second, .Millisecond, .Kind)
          End With
        End Set
      End Property
      <System.ComponentModel.Category("Date")> _
      <System.ComponentModel.Description("Month value of the current date")> _
      Public Property Month() As Integer
        Get
          Return Owner.Value.Month
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 12)
          value = Math.Max(value, 1)
          With Owner.Value
            ' Day 31 moved into a 30-day month becomes 30, which keeps the constructor's arguments
            ' legal.
            Owner.Value = New DateTime(.Year, value, Math.Min(.Day, Date.DaysInMonth(.Year, value)), .Hour, .Minute, .Second, .Millisecond, .Kind)
          End With
        End Set
      End Property

      <System.ComponentModel.Category("Date")> _
      <System.ComponentModel.Description("Day value of the current date")> _
      Public Property Day() As Integer
        Get
          Return Owner.Value.Day
        End Get
        Set(ByVal value As Integer)
          With Owner.Value
            ' The cap is the length of the current month, and 0 or less becomes 1.
            value = Math.Min(value, Date.DaysInMonth(.Year, .Month))
            value = Math.Max(value, 1)
            Owner.Value = New DateTime(.Year, .Month, value, .Hour, .Minute, .Second, .Millisecond, .Kind)
          End With
        End Set
      End Property

      <System.ComponentModel.Category("Date")> _
      <System.ComponentModel.Description("Day of the year value of the current date")> _
      <System.ComponentModel.DisplayName("Day of year")> _
      Public ReadOnly Property DayOfYear() As Integer
        Get
          Return Owner.Value.DayOfYear
        End Get
      End Property
    End Class
#End Region

  End Class
End Namespace
