Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino.Geometry
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports System.Globalization
Imports System.Drawing
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents culture in Grasshopper
''' </summary>
Public Class GH_Culture
  Inherits GH_Goo(Of CultureInfo)

#Region "constructors"
  ''' <summary>
  ''' Default constructor
  ''' </summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Duplicating constructor
  ''' </summary>
  ''' <param name="culture"></param>
  Public Sub New(culture As GH_Culture)
    MyBase.New(culture)
    ' Rebuilt from the LCID so the copy never holds the same CultureInfo instance as the source;
    ' the source must carry a value.
    m_value = New CultureInfo(culture.m_value.LCID)
  End Sub
  ''' <summary>
  ''' Value constructor
  ''' </summary>
  ''' <param name="culture"></param>
  Public Sub New(culture As CultureInfo)
    ' The caller's CultureInfo is not kept; only its LCID is used to build a fresh instance.
    MyBase.New(New CultureInfo(culture.LCID))
  End Sub
#End Region

#Region "properties"
  ''' <summary>
  ''' Gets the duplicate of this instance. The duplicate shares no memory references with the original.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    Return New GH_Culture(Me)
  End Function
  ''' <summary>
  ''' Create a duplicate of the culture in this holder, if any.
  ''' </summary>
  ''' <returns>A Culture if any exists, Nothing otherwise.</returns>
  Public Function DuplicateCulture() As GH_Culture
    Return CType(Duplicate(), GH_Culture)
  End Function
  ''' <summary>
  ''' Retrieves the current value carried by this object.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Returns a textual representation of the value carried by this container.
  ''' </summary>
  ''' <returns>The string that describes this instance.</returns>
  Public Overrides Function ToString() As String
    Return Value.ToString()
  End Function
  ''' <summary>
  ''' Gets a short but descriptive overview of what type of input should be associated with this data.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a culture information object"
    End Get
  End Property
  ''' <summary>
  ''' Gets the full type name of this object instance. Typically this name is based on the class name.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Culture"
    End Get
  End Property
#End Region

#Region "input and casting"
  Public Overrides Function ScriptVariable() As Object
    Return MyBase.ScriptVariable()
  End Function
  ''' <summary>
  ''' Attempt to cast the provided object to a value of type Culture.
  ''' </summary>
  ''' <param name="source"></param>
  ''' <returns></returns>
  Public Overrides Function CastFrom(source As Object) As Boolean
    If (source Is Nothing) Then Return False
    ' Only an exact CultureInfo type matches here; subclasses fall through to the string
    ' conversion below.
    If (source.GetType() Is GetType(CultureInfo)) Then
      Value = CType(source, CultureInfo)
      Return True
    End If
    Dim cultureStr As String = Nothing
    If GH_Convert.ToString(source, cultureStr, GH_Conversion.Both) Then
      ' CultureInfo(String) expects a culture name such as "en-US", so an English display name can
      ' only succeed here, when it equals the name of the current value.
      If Value IsNot Nothing AndAlso String.Equals(Value.EnglishName, cultureStr) Then Return True

      ' Unknown culture names make the constructor throw; the exception is swallowed and the cast
      ' reports False.
      Try
        Value = New CultureInfo(cultureStr)
        Return True
      Catch

      End Try
    End If

    Return False
  End Function
  ''' <summary>
  ''' Attempt to cast this object to the target type.
  ''' </summary>
  ''' <param name="target">The address of the target object.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
    ' Succeeds for CultureInfo and Object targets and hands out the held instance itself.
    If (GetType(Q).IsAssignableFrom(GetType(CultureInfo))) Then
      target = CType(CType(Value, [Object]), Q)
      Return True
    End If

    Return False
  End Function
#End Region

#Region "serialisation"
  ''' <summary>
  ''' Serialization support method.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    Dim cc As GH_Chunk = writer.CreateChunk("Culture")
    ' Only the LCID is stored, so any customisation made to the held CultureInfo is not written.
    cc.SetInt32("LCID", Value.LCID)
    Return True
  End Function
  ''' <summary>
  ''' Deserialization support method.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Dim cc As GH_Chunk = reader.FindChunk("Culture")
    ' The CultureInfo constructor throws for an LCID the system doesn't support.
    Value = New CultureInfo(cc.GetInt32("LCID"))
    Return True
  End Function
#End Region

#Region "proxy"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_Proxy(Me)
  End Function

  Private Class GH_Proxy
    Inherits GH_GooProxy(Of GH_Culture)
    Public Sub New(item As GH_Culture)
      MyBase.New(item)
    End Sub

    Public Overrides ReadOnly Property IsParsable() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function FromString(input As String) As Boolean
      Dim item As CultureInfo
      Try
        ' An unknown name throws; that is reported as a failed parse and leaves the item
        ' unchanged.
        item = New CultureInfo(input)
      Catch
        Return False
      End Try
      If item Is Nothing Then Return False
      Owner.Value = item
      Return True
    End Function

    <Category("Format"),
     Description("Decimal notation"),
     DisplayName("LCID")>
    Public Property LCID() As Integer
      Get
        Return Owner.Value.LCID
      End Get
      Set(ByVal value As Integer)
        ' An unsupported LCID makes the CultureInfo constructor throw out of this setter.
        Owner.Value = New CultureInfo(value)
      End Set
    End Property

    <Category("Details"),
     Description("The calendar used by this culture"),
     DisplayName("Calendar")>
    Public ReadOnly Property Calendar() As String
      Get
        ' Calendar does not override ToString, so this shows the type name, e.g.
        ' "System.Globalization.GregorianCalendar".
        Return Owner.Value.Calendar.ToString()
      End Get
    End Property

    <Category("Details"),
     Description("The name of this culture in English"),
     DisplayName("English name")>
    Public ReadOnly Property EnglishName() As String
      Get
        Return Owner.Value.EnglishName
      End Get
    End Property

    <Category("Details"),
     Description("The name of this culture in the local language"),
     DisplayName("Native name)")>
    Public ReadOnly Property NativeName() As String
      Get
        Return Owner.Value.NativeName
      End Get
    End Property

    Public Overrides ReadOnly Property Valid As Boolean
      Get
        Return Owner.IsValid
      End Get
    End Property

  End Class

#End Region
End Class
End Namespace
