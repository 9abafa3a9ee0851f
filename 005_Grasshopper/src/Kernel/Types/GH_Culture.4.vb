' Wraps a CultureInfo as Grasshopper data so locales can be passed, cast, stored and edited.
' Incoming cultures are cloned in the constructors, and duplicates and script values get clones as
' well. A null culture counts as invalid and maps to "Null Culture" or LCID −1. Files store only
' the LCID and fall back to the invariant culture when it is missing or unsupported. The nested
' proxy lets a culture be parsed from text or set by LCID, and shows its names and calendar.
Imports System.ComponentModel
Imports System.Globalization

Namespace Grasshopper.Kernel.Types
''' <summary>
''' GH_Culture wraps a System.Globalization.CultureInfo locale description.
''' </summary>
  Public Class GH_Culture
    Inherits GH_Goo(Of Globalization.CultureInfo)

#Region "Constructors"
    Public Sub New()
      MyBase.New(CultureInfo.InvariantCulture)
    End Sub
    ''' <summary>
    ''' Clones the given culture so this instance does not share it with the caller; a null culture
    ''' assigns nothing here.
    ''' </summary>
    Public Sub New(ByVal culture As CultureInfo)
      If (culture IsNot Nothing) Then
        culture = CType(culture.Clone(), CultureInfo)
        Value = culture
      End If
    End Sub
    ''' <summary>
    ''' Copies through the culture constructor, so the copy gets its own clone.
    ''' </summary>
    Public Sub New(ByVal other As GH_Culture)
      Me.New(other.Value)
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateCulture()
    End Function
    Public Function DuplicateCulture() As GH_Culture
      Return New GH_Culture(Me)
    End Function
#End Region

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Value Is Nothing Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Compares LCIDs, so any culture with the invariant LCID prints as Invariant.
    ''' </summary>
    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return "Null Culture"
      If Value.LCID = CultureInfo.InvariantCulture.LCID Then Return "Invariant"
      Return Value.EnglishName
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A set of data describing a specific culture or locale."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Culture"
      End Get
    End Property

    Public Overrides Function ScriptVariable() As Object
      If Value Is Nothing Then Return Nothing
      Return Value.Clone
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      If (GH_Convert.ToCulture(source, m_value, GH_Conversion.Both)) Then Return True
      Return False
    End Function
    ''' <summary>
    ''' Checked in order. A type that can hold a CultureInfo, including Object, gets the stored
    ''' instance itself. String gets ToString, and Int32 gets the LCID, or −1 when there is no
    ''' culture. Any other type fails.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Dim t_target As Type = GetType(T)

      If (t_target.IsAssignableFrom(GetType(CultureInfo))) Then
        Dim element As Object = Me.Value
        target = DirectCast(element, T)
        Return True
      ElseIf (t_target.IsAssignableFrom(GH_TypeLib.t_string)) Then
        Dim element As Object = Me.ToString
        target = DirectCast(element, T)
        Return True
      ElseIf (t_target.IsAssignableFrom(GH_TypeLib.t_int32)) Then
        Dim element As Object = Nothing
        If Value Is Nothing Then element = -1 Else element = Me.Value.LCID
        target = DirectCast(element, T)
        Return True
      Else
        Return False
      End If

    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' A null culture writes nothing, so on reading it comes back as the invariant culture.
      If (Value IsNot Nothing) Then writer.SetInt32("LCID", Value.LCID)
      Return True 'Always true, method does not fail
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults to the invariant culture so a missing or unsupported LCID still leaves a usable
      ' culture.
      Me.Value = CultureInfo.InvariantCulture
      If (reader.ItemExists("LCID")) Then
        Dim lcid As Integer = reader.GetInt32("LCID")
        Try
          Me.Value = New CultureInfo(lcid)
        Catch
          'Ignore this error; the locale is probably unsupported.
        End Try
      End If
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Culture)

      Public Sub New(ByVal Value As GH_Culture)
        MyBase.New(Value)
        m_valid = True
      End Sub
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Uses only secondary conversions from text; on failure the culture is cleared and the proxy
      ''' is marked invalid.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim t_culture As CultureInfo = Nothing
        If (GH_Convert.ToCulture([in], t_culture, GH_Conversion.Secondary)) Then
          m_valid = True
          MyBase.Owner.Value = t_culture
        Else
          m_valid = False
          MyBase.Owner.Value = Nothing
        End If
        Return m_valid
      End Function

      <Description("Decimal notation")> _
      <DisplayName("LCID")> _
      <Category("Format")> Public Property LCID() As Integer
        Get
          If (MyBase.Owner.Value Is Nothing) Then Return -1
          Return MyBase.Owner.Value.LCID
        End Get
        Set(ByVal value As Integer)
          ' An LCID that cannot create a culture is ignored, so the current value stays and
          ' validity is unchanged.
          Try
            Dim t_culture As New System.Globalization.CultureInfo(value)
            MyBase.Owner.Value = t_culture
          Catch ex As Exception

          End Try
        End Set
      End Property

      <Description("The calendar used by this culture")> _
      <DisplayName("Calendar")> _
      <Category("Details")> Public ReadOnly Property Calendar() As String
        Get
          ' The detail properties show empty text when there is no culture.
          If (MyBase.Owner.Value Is Nothing) Then Return String.Empty
          Return MyBase.Owner.Value.Calendar.ToString
        End Get
      End Property
      <Description("The name of this culture in English")> _
      <DisplayName("English name")> _
      <Category("Details")> Public ReadOnly Property EnglishName() As String
        Get
          If (MyBase.Owner.Value Is Nothing) Then Return String.Empty
          Return MyBase.Owner.Value.EnglishName
        End Get
      End Property
      <Description("The name of this culture in the local language")> _
      <DisplayName("Native name")> _
      <Category("Details")> Public ReadOnly Property NativeName() As String
        Get
          If (MyBase.Owner.Value Is Nothing) Then Return String.Empty
          Return MyBase.Owner.Value.NativeName
        End Get
      End Property

      Public Overrides ReadOnly Property Valid() As Boolean
        Get
          Return m_valid
        End Get
      End Property
      Private m_valid As Boolean
    End Class
    
  End Class

End Namespace
