' Wraps a CultureInfo as a Grasshopper data item that defaults to the invariant culture and may
' also hold no culture at all. The constructors clone the incoming culture, and ScriptVariable
' hands scripts a clone, so held and handed-out instances are separate objects. Serialization
' stores only the LCID and rebuilds the culture from it on reading. The nested proxy edits the
' culture as text or as an LCID, and keeps its own validity flag from the last parse.
Imports System.Globalization
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  Public Class GH_Culture
    Inherits GH_Goo(Of CultureInfo)

    Public Sub New()
      MyBase.New(CultureInfo.InvariantCulture)
    End Sub
    Public Sub New(culture As CultureInfo)
      ' A Nothing culture leaves Value unassigned by this constructor. Otherwise Clone gives this
      ' item its own copy, so later changes to the caller's object do not reach it.
      If (culture Is Nothing) Then Return
      culture = CType(culture.Clone(), CultureInfo)
      Value = culture
    End Sub
    Public Sub New(other As GH_Culture)
      ' Goes through the cloning constructor, so a duplicate never shares its CultureInfo with the
      ' original; other itself must not be Nothing.
      Me.New(other.Value)
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateCulture()
    End Function
    Public Function DuplicateCulture() As GH_Culture
      Return New GH_Culture(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function ToString() As String
      If (Value Is Nothing) Then Return "Null Culture"
      ' Cultures are matched by LCID, so any culture with the invariant identifier prints as
      ' "Invariant", and all others print their English name.
      If (Value.LCID = CultureInfo.InvariantCulture.LCID) Then Return "Invariant"
      Return Value.EnglishName
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A set of data describing a specific culture or locale."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Culture"
      End Get
    End Property

#Region " Value Access "

    Public Overrides Function ScriptVariable() As Object
      If (Value Is Nothing) Then Return Nothing
      Return Value.Clone()
    End Function

#End Region

#Region " Casting "

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToCulture(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      Dim type As Type = GetType(T)
      ' The checks run in order, so a T of Object takes the first branch and receives the
      ' CultureInfo, not the string or the LCID.
      If (type.IsAssignableFrom(GetType(CultureInfo))) Then
        Dim temp As Object = CType(m_value, Object)
        target = CType(temp, T)
        Return True
      End If
      If (type.IsAssignableFrom(GH_TypeLib.t_string)) Then
        Dim temp As Object = ToString()
        target = CType(temp, T)
        Return True
      End If
      If (type.IsAssignableFrom(GH_TypeLib.t_int32)) Then
        Dim temp As Object = Nothing
        ' A missing culture casts to the integer -1.
        If (Value Is Nothing) Then
          temp = -1
        Else
          temp = Value.LCID
        End If
        target = CType(temp, T)
        Return True
      End If

      Return False
    End Function

#End Region

#Region "IO methods"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' With no culture, nothing is written; Read then finds no LCID and restores the invariant
      ' culture, so an empty item reloads as invariant.
      If Value IsNot Nothing Then
        writer.SetInt32("LCID", Value.LCID)
      End If
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The invariant culture is set first so that a missing LCID, or one the CultureInfo
      ' constructor rejects with an exception, still leaves a usable value.
      Value = CultureInfo.InvariantCulture
      If (reader.ItemExists("LCID")) Then
        Dim lcid As Integer = reader.GetInt32("LCID")
        Try
          Value = New CultureInfo(lcid)
        Catch ex As Exception

        End Try
      End If
      Return True
    End Function
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Culture)

      Sub New(value As GH_Culture)
        MyBase.New(value)
        ' m_valid starts as True and afterwards changes only in FromString; Valid reports this
        ' flag.
        m_valid = True
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(in_ As String) As Boolean
        Dim culture As CultureInfo = Nothing
        ' When parsing fails, the owner is cleared to Nothing and False is returned; the Details
        ' properties then show empty text, and LCID shows -1.
        If GH_Convert.ToCulture(in_, culture, GH_Conversion.Secondary) Then
          m_valid = True
          Owner.Value = culture
        Else
          m_valid = False
          Owner.Value = Nothing
        End If
        Return m_valid
      End Function

      <Description("Decimal notation")>
      <Category("Format")>
      <DisplayName("LCID")>
      Public Property LCID As Integer
        Get
          If (Owner.Value Is Nothing) Then Return -1
          Return Owner.Value.LCID
        End Get
        Set(value As Integer)
          ' An identifier that the CultureInfo constructor rejects is ignored, leaving both the
          ' current culture and m_valid unchanged.
          Try
            Dim temp As New CultureInfo(value)
            Owner.Value = temp
          Catch ex As Exception

          End Try
        End Set
      End Property

      <Description("The calendar used by this culture")>
      <Category("Details")>
      <DisplayName("Calendar")>
      Public ReadOnly Property Calendar As String
        Get
          If (Owner.Value Is Nothing) Then Return String.Empty
          Return Owner.Value.Calendar.ToString()
        End Get
      End Property

      <Description("The name of this culture in English")>
      <Category("Details")>
      <DisplayName("English name")>
      Public ReadOnly Property EnglishName As String
        Get
          If (Owner.Value Is Nothing) Then Return String.Empty
          Return Owner.Value.EnglishName
        End Get
      End Property

      <Description("The name of this culture in the local language")>
      <Category("Details")>
      <DisplayName("Native name)")>
      Public ReadOnly Property NativeName As String
        Get
          If (Owner.Value Is Nothing) Then Return String.Empty
          Return Owner.Value.NativeName
        End Get
      End Property

      Public Overrides ReadOnly Property Valid() As Boolean
        Get
          Return m_valid
        End Get
      End Property
    End Class
  End Class
End Namespace
