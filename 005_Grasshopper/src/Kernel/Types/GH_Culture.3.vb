' Wraps a CultureInfo as Grasshopper data, giving each wrapper its own clone of the culture it is
' built from. Casting turns it into a CultureInfo, a display string or an Int32 LCID.
' Serialization stores only the LCID. Reading rebuilds the culture from that number and falls back
' to the invariant culture when the item is absent or the number is rejected. A nested proxy lets
' an editor parse a culture from text or set it by LCID, and it shows read-only details.
Imports System

Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Special

Imports System.Globalization

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines structure that wraps System.Globalization.CultureInfo.
  ''' </summary>
  Public Class GH_Culture
    Inherits GH_Goo(Of CultureInfo)

#Region " Construction "
    Public Sub New()
      MyBase.New(CultureInfo.InvariantCulture)
    End Sub
    ''' <summary>
    ''' The culture is cloned so that later changes to the caller's instance cannot reach this
    ''' wrapper; a Nothing culture leaves Value unassigned by this constructor.
    ''' </summary>
    Public Sub New(ByVal culture As CultureInfo)
      If (Not culture Is Nothing) Then
        culture = DirectCast(culture.Clone, CultureInfo)
        MyBase.Value = culture
      End If
    End Sub
    ''' <summary>
    ''' Routing other.Value through the cloning constructor gives the copy its own CultureInfo;
    ''' other itself must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal other As GH_Culture)
      Me.New(other.Value)
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateCulture()
    End Function
    Function DuplicateCulture() As GH_Culture
      Return New GH_Culture(Me)
    End Function
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Not Me.Value Is Nothing
      End Get
    End Property
    Public Overrides Function ToString() As String
      If (Me.Value Is Nothing) Then
        Return "Null Culture"
      End If

      ' The comparison is by LCID, so any culture sharing the invariant LCID displays as
      ' "Invariant", not only the InvariantCulture instance.
      If (Me.Value.LCID = CultureInfo.InvariantCulture.LCID) Then
        Return "Invariant"
      End If

      Return Me.Value.EnglishName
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
    ''' <summary>
    ''' A clone is handed out so that script code cannot alter the stored culture.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If (Me.Value Is Nothing) Then Return Nothing
      Return DirectCast(Me.Value.Clone(), CultureInfo)
    End Function
#End Region

#Region " Casting "
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToCulture(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' Branches are tried in order and the first match wins, so a T of Object receives the stored
    ''' CultureInfo itself, uncloned. A string target gets the ToString text, for example
    ''' "Invariant". An Int32 target gets the LCID, or -1 when there is no culture.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(CultureInfo)) Then
        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_string) Then
        Dim ptr As Object = Me.ToString
        target = DirectCast(ptr, T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_int32)) Then
        Dim ptr As Object = Nothing
        If (Me.Value Is Nothing) Then
          ptr = -1
        Else
          ptr = Me.Value.LCID
        End If
        target = DirectCast(ptr, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region " I/O "
    ''' <summary>
    ''' A Nothing culture writes no item, so Read later restores it as the invariant culture rather
    ''' than Nothing.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If Not (Me.Value Is Nothing) Then
        writer.SetInt32("LCID", Me.Value.LCID)
      End If
      Return True
    End Function
    ''' <summary>
    ''' Value is reset to invariant first, so a missing item or an LCID that the CultureInfo
    ''' constructor rejects still leaves a usable culture and Read reports success.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Me.Value = CultureInfo.InvariantCulture
      If (reader.ItemExists("LCID")) Then
        Dim lcid As Integer = reader.GetInt32("LCID")
        Try
          Me.Value = New CultureInfo(lcid)
        Catch ex As Exception
        End Try
      End If

      Return True
    End Function
#End Region

#Region " Proxy "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Culture)

      Public Sub New(ByVal Value As GH_Culture)
        MyBase.New(Value)
        ' The proxy starts out valid; only FromString changes this flag.
        Me.m_valid = True
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' A failed parse sets the owner's value to Nothing as well as clearing the flag, so the
      ''' owner's IsValid also turns False.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim culture As CultureInfo = Nothing
        If (GH_Convert.ToCulture([in], culture, GH_Conversion.Secondary)) Then
          Me.m_valid = True
          Me.Owner.Value = culture
        Else
          Me.m_valid = False
          Me.Owner.Value = Nothing
        End If
        Return Me.m_valid
      End Function

      <Category("Format")> _
      <DisplayName("LCID")> _
      <Description("Decimal notation")> _
      Public Property LCID() As Integer
        Get
          ' -1 stands for "no culture", matching the Int32 cast in CastTo.
          If (Me.Owner.Value Is Nothing) Then Return -1
          Return Me.Owner.Value.LCID
        End Get
        Set(ByVal value As Integer)
          ' Any LCID that CultureInfo refuses is ignored, leaving the previous culture in place.
          Try
            Dim culture As CultureInfo = New CultureInfo(value)
            Me.Owner.Value = culture
          Catch ex As Exception
          End Try
        End Set
      End Property
      <Category("Details")> _
      <DisplayName("Calendar")> _
      <Description("The calendar used by this culture")> _
      Public ReadOnly Property Calendar() As String
        Get
          If (Me.Owner.Value Is Nothing) Then Return String.Empty
          Return Me.Owner.Value.Calendar.ToString()
        End Get
      End Property
      <Category("Details")> _
      <DisplayName("English name")> _
      <Description("The name of this culture in English")> _
      Public ReadOnly Property EnglishName() As String
        Get
          If (Me.Owner.Value Is Nothing) Then Return String.Empty
          Return Me.Owner.Value.EnglishName
        End Get
      End Property
      <Category("Details")> _
      <DisplayName("Native name)")> _
      <Description("The name of this culture in the local language")> _
      Public ReadOnly Property NativeName() As String
        Get
          If (Me.Owner.Value Is Nothing) Then Return String.Empty
          Return Me.Owner.Value.NativeName
        End Get
      End Property
      Public Overrides ReadOnly Property Valid() As Boolean
        Get
          Return m_valid
        End Get
      End Property
    End Class
#End Region

  End Class
End Namespace
