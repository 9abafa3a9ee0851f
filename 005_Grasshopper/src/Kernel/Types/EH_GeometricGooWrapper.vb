' Defines the goo types for geometry and numeric domains: a wrapper that holds one inner
' IEH_GeometricGoo in m_goo and forwards its geometric members to it, an abstract geometry base, a
' 1D interval and a 2D interval. The wrapper serialises the inner object under an
' assembly-qualified type name and a per-write chunk id. Its Read resolves that name through
' FindType, builds the object with Activator.CreateInstance and lets it read its own chunk. The 1D
' interval reuses OnInterval's m_t bounds, while the 2D interval keeps four doubles and uses NaN
' to mark an unset direction. Each interval type emits a nested proxy that edits its owner's
' fields in place and never works on a copy.
Imports RMA

Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' When m_goo is Nothing, each forwarding member returns a neutral value instead of calling
  ''' through: Nothing, False, Guid.Empty or a fixed text.
  ''' </summary>
  Public NotInheritable Class EH_GeometricGooWrapper
    Implements IEH_GeometricGoo

#Region "Members"
    ''' <summary>
    ''' The only state of the wrapper; Nothing means empty. Read, CastFrom, Transform and Morph can
    ''' replace it.
    ''' </summary>
    Protected m_goo As IEH_GeometricGoo = Nothing
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Stores the given reference without duplicating it, so later changes to goo show through this
    ''' wrapper.
    ''' </summary>
    Public Sub New(ByVal goo As IEH_GeometricGoo)
      m_goo = goo
    End Sub
#End Region

#Region "Interface implementations"
    ''' <summary>
    ''' Routed through DuplicateGeometry so both interface members produce the same kind of copy.
    ''' </summary>
    Public Function Duplicate() As IEH_Goo Implements IEH_Goo.Duplicate
      Return DuplicateGeometry()
    End Function

    ''' <summary>
    ''' An empty wrapper copies to a new empty wrapper. Otherwise the inner goo copies itself and
    ''' the copy is wrapped, so the two wrappers do not share one m_goo.
    ''' </summary>
    Public Function DuplicateGeometry() As IEH_GeometricGoo Implements IEH_GeometricGoo.DuplicateGeometry
      If m_goo Is Nothing Then
        Return New EH_GeometricGooWrapper
      Else
        Return New EH_GeometricGooWrapper(m_goo.DuplicateGeometry)
      End If
    End Function

    ''' <summary>
    ''' Hands out the inner reference itself, not a duplicate.
    ''' </summary>
    Public Function InternalGoo() As IEH_GeometricGoo
      Return m_goo
    End Function

    Public Function EmitProxy() As IEH_GooProxy Implements IEH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <summary>
    ''' The doubled braces in "{{{0}}}" are literal braces, so inner text "Curve" becomes "{Curve}".
    ''' TypeDescription and TypeName use the same pattern.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IEH_Goo.ToString
      If m_goo Is Nothing Then
        Return "Empty geometry wrapper"
      Else
        Return String.Format("{{{0}}}", m_goo.ToString)
      End If
    End Function

    ''' <summary>
    ''' An empty wrapper writes no items and reports success. Read then finds no "TypeName" item and
    ''' reads it back as empty.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements IEH_GeometricGoo.Write
      If (m_goo Is Nothing) Then
        Return True
      End If
      ' The assembly-qualified name lets Type.GetType in FindType locate the same type again when
      ' reading.
      writer.SetString("TypeName", m_goo.GetType.AssemblyQualifiedName)
      ' A new Guid per write names the child chunk "Goo_<guid>" and is stored as text under
      ' "ChunkID", so Read can rebuild the chunk name. Because the inner goo writes into its own
      ' chunk, its item names cannot clash with "TypeName" or "ChunkID".
      Dim chunkID As String = String.Format("{0}", System.Guid.NewGuid)
      writer.SetString("ChunkID", chunkID)
      Dim gw As GH_IWriter
      gw = writer.CreateChunk("Goo_" & chunkID)
      Return m_goo.Write(gw)
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements IEH_GeometricGoo.Read
      ' The old content is dropped first, so it is gone even if the rest of the read fails.
      m_goo = Nothing
      ClearCaches()
      ' This is the empty case written by Write, and it counts as a successful read.
      If Not (reader.ItemExists("TypeName")) Then Return True

      Dim typeName As String = reader.GetString("TypeName")
      Dim chunkID As String = reader.GetString("ChunkID")

      Dim gr As GH_IReader
      gr = reader.FindChunk("Goo_" & chunkID)
      ' A missing chunk returns False and leaves the wrapper empty.
      If gr Is Nothing Then Return False

      Dim rc As Boolean
      Try
        Dim gooType As Type
        ' Only types assignable to IEH_GeometricGoo are accepted, so the object created below can
        ' be stored in m_goo.
        gooType = FindType(typeName, GetType(IEH_GeometricGoo))

        ' Needs a public parameterless constructor on the found type. An exception in lookup,
        ' construction or the inner Read goes to the reader as an error message, and rc keeps its
        ' default of False.
        Dim gooObject As Object = Activator.CreateInstance(gooType)
        m_goo = gooObject
        rc = m_goo.Read(gr)
      Catch ex As Exception
        reader.AddMessage("An error occured while instantiating geometric data: " & ex.Message, GH_Message_Type.error)
      End Try

      Return rc
    End Function
    ''' <summary>
    ''' Works in two stages. First it tries an exact, case-insensitive Type.GetType lookup and
    ''' accepts the result only if it is assignable to base_Type (or base_Type is Nothing). If that
    ''' fails, it scans the types of the calling assembly. For d = "Ns.Foo, Asm", a type with
    ''' FullName "Ns.Foo" is returned at once. A type merely named "Foo" in another namespace is
    ''' kept only as a fallback. Matching is by substring, so a short name can also match inside a
    ''' longer one.
    ''' </summary>
    Private Function FindType(ByVal d As String, ByVal base_Type As Type) As Type
      Dim foundType As Type
      Try
        ' Passing False for throwOnError returns Nothing for unknown names. Any other exception is
        ' swallowed so that the assembly scan still runs.
        foundType = Type.GetType(d, False, True)
        If Not (foundType Is Nothing) Then
          If (base_Type Is Nothing) OrElse base_Type.IsAssignableFrom(foundType) Then Return foundType
        End If
      Catch ex As Exception

      End Try

      ' The fallback searches only the types of the assembly that GetCallingAssembly reports, and
      ' finds nothing defined elsewhere.
      Dim tpa As Type() = System.Reflection.Assembly.GetCallingAssembly.GetTypes
      If tpa Is Nothing Then Return Nothing
      If tpa.Length = 0 Then Return Nothing

      Dim rc As New List(Of Type)
      For Each t As Type In tpa
        ' Types outside base_Type are skipped before any name test.
        If Not (base_Type Is Nothing) Then If Not base_Type.IsAssignableFrom(t) Then Continue For

        If d.Contains(t.FullName) Then Return t
        If d.Contains(t.Name) Then rc.Add(t)
      Next
      ' When only short names matched, the first in GetTypes order wins.
      If rc.Count > 0 Then Return rc(0)
      Return Nothing
    End Function

    ''' <summary>
    ''' Not cached here; any caching belongs to the inner goo.
    ''' </summary>
    Public Function CalculateBoundingBox() As OpenNURBS.OnBoundingBox Implements IEH_GeometricGoo.CalculateBoundingBox
      If m_goo Is Nothing Then Return Nothing
      Return m_goo.CalculateBoundingBox
    End Function

    ReadOnly Property Boundingbox() As OpenNURBS.OnBoundingBox Implements IEH_GeometricGoo.Boundingbox
      Get
        If m_goo Is Nothing Then Return Nothing
        Return m_goo.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Forwarded so that the inner goo drops its own caches; an empty wrapper has nothing to clear.
    ''' </summary>
    Public Sub ClearCaches() Implements IEH_GeometricGoo.ClearCaches
      If m_goo Is Nothing Then Return
      m_goo.ClearCaches()
    End Sub

    ''' <summary>
    ''' An empty wrapper has nothing to load and reports False.
    ''' </summary>
    Public Function LoadGeometry() As Boolean Implements IEH_GeometricGoo.LoadGeometry
      If m_goo Is Nothing Then Return False
      Return m_goo.LoadGeometry
    End Function
    ReadOnly Property IsGeometryLoaded() As Boolean Implements IEH_GeometricGoo.IsGeometryLoaded
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsGeometryLoaded
      End Get
    End Property

    Public ReadOnly Property IsReferencedGeometry() As Boolean Implements IEH_GeometricGoo.IsReferencedGeometry
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsReferencedGeometry
      End Get
    End Property
    ''' <summary>
    ''' On an empty wrapper the getter gives Guid.Empty, matching IsReferencedGeometry being False,
    ''' and the setter does nothing.
    ''' </summary>
    Property ReferenceID() As Guid Implements IEH_GeometricGoo.ReferenceID
      Get
        If (m_goo Is Nothing) Then Return Guid.Empty
        Return m_goo.ReferenceID
      End Get
      Set(ByVal value As Guid)
        If (m_goo Is Nothing) Then Return
        m_goo.ReferenceID = value
      End Set
    End Property

    ''' <summary>
    ''' The inner Transform may return a replacement object. If it does, that object becomes the new
    ''' m_goo, so the wrapper keeps its identity while its content changes. The wrapper itself
    ''' returns Nothing in every case, so callers keep using the wrapper.
    ''' </summary>
    Public Function Transform(ByVal xForm As OpenNURBS.IOnXform) As IEH_GeometricGoo Implements IEH_GeometricGoo.Transform
      If m_goo Is Nothing Then Return Nothing
      Dim g As IEH_GeometricGoo
      g = m_goo.Transform(xForm)
      If Not (g Is Nothing) Then m_goo = g
      Return Nothing
    End Function
    ''' <summary>
    ''' Follows the same pattern as Transform: a non-Nothing result from the inner Morph replaces
    ''' m_goo, and the wrapper returns Nothing.
    ''' </summary>
    Public Function Morph(ByVal xMorph As OpenNURBS.IOnSpaceMorph) As IEH_GeometricGoo Implements IEH_GeometricGoo.Morph
      If m_goo Is Nothing Then Return Nothing
      Dim g As IEH_GeometricGoo
      g = m_goo.Morph(xMorph)
      If Not (g Is Nothing) Then m_goo = g
      Return Nothing
    End Function
    Public Sub Translate(ByVal vMove As OpenNURBS.IOn3dVector) Implements IEH_GeometricGoo.Translate
      If m_goo Is Nothing Then Return
      m_goo.Translate(vMove)
    End Sub

    ''' <summary>
    ''' An empty wrapper is never valid.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean Implements IEH_Goo.IsValid
      Get
        If m_goo Is Nothing Then Return False
        Return m_goo.IsValid
      End Get
    End Property

    ReadOnly Property TypeDescription() As String Implements IEH_Goo.TypeDescription
      Get
        If m_goo Is Nothing Then Return "A generic geometry wrapper object"
        Return String.Format("{{{0}}}", m_goo.TypeDescription)
      End Get
    End Property
    ReadOnly Property TypeName() As String Implements IEH_Goo.TypeName
      Get
        If m_goo Is Nothing Then Return "Generic geometry"
        Return String.Format("{{{0}}}", m_goo.TypeName)
      End Get
    End Property

    ''' <summary>
    ''' The wrapper test must come before the interface test, because a wrapper is itself an
    ''' IEH_GeometricGoo and would otherwise be nested inside this one. When the source is a
    ''' wrapper, its inner reference is taken over without duplication. An empty source wrapper
    ''' empties this one and still returns True.
    ''' </summary>
    Public Function CastFrom(ByVal source As Object) As Boolean Implements IEH_Goo.CastFrom
      If source Is Nothing Then Return False

      If (TypeOf (source) Is EH_GeometricGooWrapper) Then
        Dim G As EH_GeometricGooWrapper = source
        If G.m_goo Is Nothing Then
          m_goo = Nothing
          Return True
        Else
          m_goo = G.m_goo
          Return True
        End If
      End If

      ' Any other geometric goo is stored directly. All remaining sources return False and leave
      ' m_goo unchanged.
      If GetType(IEH_GeometricGoo).IsAssignableFrom(source.GetType) Then
        Dim G As IEH_GeometricGoo = source
        m_goo = G
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' If T can hold an IEH_GeometricGoo (for example Object or the interface itself), target
    ''' receives a duplicate of the inner goo, never the wrapper. Every other T is left to the inner
    ''' CastTo.
    ''' </summary>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IEH_Goo.CastTo
      If m_goo Is Nothing Then Return False
      If GetType(T).IsAssignableFrom(GetType(IEH_GeometricGoo)) Then
        target = m_goo.DuplicateGeometry
        Return True
      End If
      Return m_goo.CastTo(target)
    End Function
#End Region
  End Class


  ''' <summary>
  ''' Derived geometry supplies the duplicate, the bounding-box calculation, Transform, Morph, I/O
  ''' and ToString. This base adds a lazily cached bounding box, a reference id, and Translate built
  ''' on Transform.
  ''' </summary>
  Public MustInherit Class EH_GeometricGoo
    Implements IEH_GeometricGoo
#Region "Members"
    ''' <summary>
    ''' Filled by Boundingbox and cleared by ClearCaches. Code that changes the geometry must call
    ''' ClearCaches, or Boundingbox keeps returning the old box.
    ''' </summary>
    Protected m_Box As OpenNURBS.OnBoundingBox
    ''' <summary>
    ''' Guid.Empty means the geometry is not referenced; see IsReferencedGeometry.
    ''' </summary>
    Protected m_UUID As Guid = Guid.Empty
#End Region

#Region "Constructors"
    Protected Sub New()
    End Sub
    Protected Sub New(ByVal uuid As Guid)
      m_UUID = uuid
    End Sub
#End Region

#Region "Interface implementations"
    Public MustOverride Function DuplicateGeometry() As IEH_GeometricGoo Implements IEH_GeometricGoo.DuplicateGeometry
    Public MustOverride Overrides Function ToString() As String Implements IEH_Goo.ToString
    Public MustOverride Function CalculateBoundingBox() As OpenNURBS.OnBoundingBox Implements IEH_GeometricGoo.CalculateBoundingBox
    Public MustOverride Function Transform(ByVal xForm As OpenNURBS.IOnXform) As IEH_GeometricGoo Implements IEH_GeometricGoo.Transform
    Public MustOverride Function Morph(ByVal xMorph As OpenNURBS.IOnSpaceMorph) As IEH_GeometricGoo Implements IEH_GeometricGoo.Morph
    Public MustOverride Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IEH_GeometricGoo.Write
    Public MustOverride Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IEH_GeometricGoo.Read

    Public Overridable Function Duplicate() As IEH_Goo Implements IEH_Goo.Duplicate
      Return DuplicateGeometry()
    End Function
    Public Overridable Function EmitProxy() As IEH_GooProxy Implements IEH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <summary>
    ''' The first call computes the box and stores it. A Nothing result is not kept, so it is
    ''' computed again on the next call.
    ''' </summary>
    ReadOnly Property Boundingbox() As OpenNURBS.OnBoundingBox Implements IEH_GeometricGoo.Boundingbox
      Get
        If m_Box IsNot Nothing Then Return m_Box
        m_Box = CalculateBoundingBox()
        Return m_Box
      End Get
    End Property

    ''' <summary>
    ''' Builds a pure translation transform and passes it to Transform. The value Transform returns
    ''' is not used, so only in-place changes made by the derived Transform take effect.
    ''' </summary>
    Public Overridable Sub Translate(ByVal vMove As OpenNURBS.IOn3dVector) Implements IEH_GeometricGoo.Translate
      Dim xForm As New OpenNURBS.OnXform()
      xForm.Translation(vMove.x, vMove.y, vMove.z)
      Transform(xForm)
    End Sub
    Overridable ReadOnly Property IsValid() As Boolean Implements IEH_Goo.IsValid
      Get
        Return True
      End Get
    End Property

    Public Overridable Function LoadGeometry() As Boolean Implements IEH_GeometricGoo.LoadGeometry
      Return False
    End Function
    ''' <summary>
    ''' Depends only on m_UUID: any id other than Guid.Empty counts as referenced.
    ''' </summary>
    ReadOnly Property IsReferencedGeometry() As Boolean Implements IEH_GeometricGoo.IsReferencedGeometry
      Get
        Return Not (m_UUID = Guid.Empty)
      End Get
    End Property
    Property ReferenceID() As Guid Implements IEH_GeometricGoo.ReferenceID
      Get
        Return m_UUID
      End Get
      Set(ByVal value As Guid)
        m_UUID = value
      End Set
    End Property

    ''' <summary>
    ''' Derived classes with more caches should call MyBase so the box is cleared too.
    ''' </summary>
    Public Overridable Sub ClearCaches() Implements IEH_GeometricGoo.ClearCaches
      m_Box = Nothing
    End Sub
    ''' <summary>
    ''' By default no conversion is supported in either direction; derived classes override these.
    ''' </summary>
    Public Overridable Function CastFrom(ByVal source As Object) As Boolean Implements IEH_Goo.CastFrom
      Return False
    End Function
    Public Overridable Function CastTo(Of T)(ByRef target As T) As Boolean Implements IEH_Goo.CastTo
      Return False
    End Function

#End Region

  End Class


  ''' <summary>
  ''' Its two bounds are the base class's m_t(0) and m_t(1), which the proxy and serialization read
  ''' and write directly.
  ''' </summary>
  Public Class EH_Interval
    Inherits OpenNURBS.OnInterval
    Implements IEH_Goo

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal nMin As Double, ByVal nMax As Double)
      MyBase.New(nMin, nMax)
    End Sub
    ''' <summary>
    ''' A Nothing argument leaves the bounds as the implicit base constructor set them.
    ''' </summary>
    Public Sub New(ByVal nInterval As OpenNURBS.IOnInterval)
      [Set](nInterval)
    End Sub
#End Region

#Region "Specific implementations"
    ''' <summary>
    ''' Copies both bounds and ignores Nothing. This overload sits beside the base Set(Double,
    ''' Double) used in parsing and in Read.
    ''' </summary>
    Public Overloads Sub [Set](ByVal iOther As OpenNURBS.IOnInterval)
      If (iOther Is Nothing) Then Return
      MyBase.m_t(0) = iOther.m_t(0)
      MyBase.m_t(1) = iOther.m_t(1)
    End Sub
#End Region

#Region "Common methods"
    Public Function Duplicate() As IEH_Goo Implements IEH_Goo.Duplicate
      Return DuplicateInterval()
    End Function
    Public Overloads Function DuplicateInterval() As EH_Interval
      Return New EH_Interval(Me)
    End Function

    ''' <summary>
    ''' The proxy wraps Me, not a copy, so edits made through it change this interval.
    ''' </summary>
    Public Overloads Function EmitProxy() As IEH_GooProxy Implements IEH_Goo.EmitProxy
      Return New EH_IntervalProxy(Me)
    End Function

    ''' <summary>
    ''' Shadows the base member so the interface's IsValid maps onto OnInterval's own validity test.
    ''' </summary>
    Public Shadows ReadOnly Property IsValid() As Boolean Implements IEH_Goo.IsValid
      Get
        Return MyBase.IsValid
      End Get
    End Property
    Public Overrides Function ToString() As String Implements IEH_Goo.ToString
      Return EH_Format.FormatInterval(Me)
    End Function
    ReadOnly Property TypeDescription() As String Implements IEH_Goo.TypeDescription
      Get
        Return "Numeric interval (domain)"
      End Get
    End Property
    ReadOnly Property TypeName() As String Implements IEH_Goo.TypeName
      Get
        Return "Interval"
      End Get
    End Property

    ''' <summary>
    ''' Converts the source into Me with implicit rules; the result says whether that succeeded.
    ''' </summary>
    Public Function CastFrom(ByVal source As Object) As Boolean Implements IEH_Goo.CastFrom
      Return EH_Convert.ToEHInterval(source, EH_Conversion.Implicit, Me)
    End Function
    ''' <summary>
    ''' Only target types that can hold EH_TypeLib.t_on_interval are served, and an invalid interval
    ''' is refused. The value is boxed through Object so it can be assigned to the generic target,
    ''' and target receives a new OnInterval copy, never Me.
    ''' </summary>
    Public Overloads Function CastTo(Of T)(ByRef target As T) As Boolean Implements IEH_Goo.CastTo
      If GetType(T).IsAssignableFrom(EH_TypeLib.t_on_interval) Then
        If Not IsValid Then Return False
        Dim B As Object
        B = New OpenNURBS.OnInterval(Me)
        target = B
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' The word test uses an upper-cased, space-free copy, so "Unit Interval" gives 0 to 1.
    ''' Splitting uses the original text: ";", ":" and " to " (only in lower, title or upper case)
    ''' are turned into "»" and split on. "2 to 5" gives 2 to 5, "5" gives 0 to 5, and "1;2;3"
    ''' fails. On failure, dest is left as it was.
    ''' </summary>
    Public Shared Function TryParseString(ByVal text As String, ByRef dest As EH_Interval) As Boolean
      If String.IsNullOrEmpty(text) Then Return False

      Dim remainder As String = text.ToUpperInvariant.Replace(" ", "")
      If remainder = "UNIT" OrElse remainder = "UNITINTERVAL" Then
        ' dest is ByRef: a Nothing dest receives a new instance, while an existing one is updated
        ' in place.
        If (dest Is Nothing) Then
          dest = New EH_Interval(0, 1)
        Else
          dest.Set(0, 1)
        End If
        Return True
      End If

      text = text.Replace(";", "»")
      text = text.Replace(":", "»")
      text = text.Replace(" to ", "»")
      text = text.Replace(" To ", "»")
      text = text.Replace(" TO ", "»")
      Dim tokens As String() = text.Split("»".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
      If (tokens Is Nothing) Then Return False
      Dim t_0 As String, t_1 As String
      t_0 = String.Empty : t_1 = String.Empty
      Select Case tokens.Length
        Case 0 : Return False
        ' A single token is taken as the end, with the start fixed at 0.
        Case 1 : t_0 = "0" : t_1 = tokens(0)
        Case 2 : t_0 = tokens(0) : t_1 = tokens(1)
        Case Else : Return False
      End Select

      Dim P_0 As IEH_ParserVariant = EH_Convert.ParseExpression(t_0, True)
      Dim P_1 As IEH_ParserVariant = EH_Convert.ParseExpression(t_1, True)

      ' Both tokens must parse as numeric expressions, and a NaN result is rejected as well.
      If Not P_0.IsNumeric OrElse Not P_1.IsNumeric Then Return False
      Dim a0 As Double = P_0.VariantToDouble
      Dim a1 As Double = P_1.VariantToDouble
      If Double.IsNaN(a0) Then Return False
      If Double.IsNaN(a1) Then Return False
      If dest Is Nothing Then
        dest = New EH_Interval(a0, a1)
      Else
        dest.Set(a0, a1)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Both bounds go into one "Interval" item, the same key Read looks up.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IEH_Goo.Write
      writer.SetInterval1D("Interval", New GH_IO.Types.GH_Interval1D(MyBase.m_t(0), MyBase.m_t(1)))
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IEH_Goo.Read
      Dim i As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("Interval")
      Me.Set(i.a, i.b)
      Return True
    End Function

#End Region

#Region "Proxy implementation"
    ''' <summary>
    ''' Works as a property-grid view of one interval. Every setter writes straight into m_owner.
    ''' </summary>
    Public Class EH_IntervalProxy
      Inherits EH_GooProxy(Of EH_Interval)
      Public Sub New(ByVal nValue As EH_Interval)
        MyBase.New(nValue)
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Parses into the owner in place through the ByRef dest of TryParseString.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return EH_Interval.TryParseString([in], m_owner)
      End Function
      ''' <summary>
      ''' RefreshProperties.All makes the grid re-read Middle, Length and the other values after
      ''' Start changes.
      ''' </summary>
      <ComponentModel.Description("Start of numeric domain")> _
      <ComponentModel.Category("Domain")> _
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      Public Property Start() As Double
        Get
          Return m_owner.m_t(0)
        End Get
        Set(ByVal value As Double)
          m_owner.m_t(0) = value
        End Set
      End Property

      <ComponentModel.Description("End of numeric domain")> _
      <ComponentModel.Category("Domain")> _
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      Public Property [End]() As Double
        Get
          Return m_owner.m_t(1)
        End Get
        Set(ByVal value As Double)
          m_owner.m_t(1) = value
        End Set
      End Property

      <ComponentModel.Category("Properties")> _
      <ComponentModel.Description("Middle of numeric domain")> _
      Public ReadOnly Property Middle() As Double
        Get
          Return m_owner.Mid()
        End Get
      End Property

      <ComponentModel.Category("Properties")> _
      <ComponentModel.Description("Length of numeric domain")> _
      Public Property Length() As Double
        Get
          Return m_owner.Length
        End Get
        Set(ByVal value As Double)
          ' Keeps the start and moves the end. For example, start 2 with length 3 gives 2 to 5.
          m_owner.Set(m_owner.m_t(0), m_owner.m_t(0) + value)
        End Set
      End Property
      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.Category("Properties")> _
      Public Property IsIncreasing() As Boolean
        Get
          Return m_owner.IsIncreasing
        End Get
        Set(ByVal value As Boolean)
          ' The interval is made increasing first and then reversed if False was asked for, so
          ' False always leaves the bounds in decreasing order.
          m_owner.MakeIncreasing()
          If Not value Then m_owner.Reverse()
        End Set
      End Property

      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.Category("Properties")> _
      Public Property IsNormalized() As Boolean
        Get
          ' Compares exactly with 1.0. Setting True keeps the start and places the end one unit
          ' after it; setting False changes nothing.
          Return Length = 1.0
        End Get
        Set(ByVal value As Boolean)
          If value Then m_owner.Set(m_owner.m_t(0), m_owner.m_t(0) + 1)
        End Set
      End Property

    End Class
#End Region
  End Class


  ''' <summary>
  ''' Stores two independent ranges, U and V. A NaN bound marks that direction as unset and makes
  ''' IsValid False.
  ''' </summary>
  Public Class EH_Interval2D
    Implements IEH_Goo

#Region "members"
    Protected m_u0, m_u1, m_v0, m_v1 As Double
#End Region

#Region "constructors"
    Public Sub New()
      m_u0 = 0
      m_u1 = 0
      m_v0 = 0
      m_v1 = 0
    End Sub
    ''' <summary>
    ''' The same interval is used for both U and V.
    ''' </summary>
    Public Sub New(ByVal nInterval As OpenNURBS.IOnInterval)
      [Set](nInterval, nInterval)
    End Sub
    Public Sub New(ByVal nU As OpenNURBS.IOnInterval, ByVal nV As OpenNURBS.IOnInterval)
      [Set](nU, nV)
    End Sub
    Public Sub New(ByVal nUMin As Double, ByVal nUMax As Double, ByVal nVMin As Double, ByVal nVMax As Double)
      m_u0 = nUMin
      m_u1 = nUMax
      m_v0 = nVMin
      m_v1 = nVMax
    End Sub
    ''' <summary>
    ''' A Nothing argument leaves all four bounds at their default of zero.
    ''' </summary>
    Public Sub New(ByVal nInterval As EH_Interval2D)
      [Set](nInterval)
    End Sub
#End Region

#Region "Specific implementations"
    Public Overloads Sub [Set](ByVal iOther As EH_Interval2D)
      If iOther Is Nothing Then Return
      m_u0 = iOther.m_u0
      m_u1 = iOther.m_u1
      m_v0 = iOther.m_v0
      m_v1 = iOther.m_v1
    End Sub
    ''' <summary>
    ''' Each direction is copied on its own, and a Nothing argument leaves that direction unchanged.
    ''' </summary>
    Public Overloads Sub [Set](ByVal iU As OpenNURBS.IOnInterval, ByVal iV As OpenNURBS.IOnInterval)
      If iU IsNot Nothing Then
        m_u0 = iU.m_t(0)
        m_u1 = iU.m_t(1)
      End If
      If iV IsNot Nothing Then
        m_v0 = iV.m_t(0)
        m_v1 = iV.m_t(1)
      End If
    End Sub

    ''' <summary>
    ''' Index 0 is U and index 1 is V. The getter returns a new OnInterval, so editing it does not
    ''' write back; use the setter for that. Assigning Nothing stores NaN in both bounds, after
    ''' which the getter returns Nothing. Any other index raises an assertion: the getter returns
    ''' Nothing and the setter changes nothing.
    ''' </summary>
    Default Property Interval(ByVal dir As Integer) As OpenNURBS.OnInterval
      Get
        If dir = 0 Then
          If (Double.IsNaN(m_u0)) OrElse (Double.IsNaN(m_u1)) Then Return Nothing
          Return New OpenNURBS.OnInterval(m_u0, m_u1)
        ElseIf (dir = 1) Then
          If (Double.IsNaN(m_v0)) OrElse (Double.IsNaN(m_v1)) Then Return Nothing
          Return New OpenNURBS.OnInterval(m_v0, m_v1)
        Else
          Dim id As Guid = New Guid("{58F65A72-E13B-4da9-8F24-BCF643B8ACC9}")
          ASSERT_Util.ASSERT(id, "Invalid direction specifier: " & dir)
        End If
        Return Nothing
      End Get
      Set(ByVal value As OpenNURBS.OnInterval)
        If (dir = 0) Then
          If (value Is Nothing) Then
            m_u0 = (Double.NaN)
            m_u1 = (Double.NaN)
          Else
            m_u0 = (value.m_t(0))
            m_u1 = (value.m_t(1))
          End If
        ElseIf (dir = 1) Then
          If (value Is Nothing) Then
            m_v0 = (Double.NaN)
            m_v1 = (Double.NaN)
          Else
            m_v0 = (value.m_t(0))
            m_v1 = (value.m_t(1))
          End If
        Else
          Dim id As Guid = New Guid("{0E2B90DC-FF8C-4d12-9F2C-B648DE6B0E17}")
          ASSERT_Util.ASSERT(id, "Invalid direction specifier: " & dir)
        End If
      End Set
    End Property
    ''' <summary>
    ''' Gives the signed length, end minus start, so it is negative for decreasing bounds.
    ''' </summary>
    ReadOnly Property Length(ByVal dir As Integer) As Double
      Get
        If dir = 0 Then Return m_u1 - m_u0
        If dir = 1 Then Return m_v1 - m_v0
        Dim id As Guid = New Guid("{10C3FF4C-B56E-4ad9-B540-21C22CC236B5}")
        ASSERT_Util.ASSERT(id, "Invalid direction specifier: " & dir)
      End Get
    End Property
    Property U0() As Double
      Get
        Return m_u0
      End Get
      Set(ByVal value As Double)
        m_u0 = value
      End Set
    End Property
    Property U1() As Double
      Get
        Return m_u1
      End Get
      Set(ByVal value As Double)
        m_u1 = value
      End Set
    End Property
    Property V0() As Double
      Get
        Return m_v0
      End Get
      Set(ByVal value As Double)
        m_v0 = value
      End Set
    End Property
    Property V1() As Double
      Get
        Return m_v1
      End Get
      Set(ByVal value As Double)
        m_v1 = value
      End Set
    End Property

    ''' <summary>
    ''' Signed product of the two lengths. For U 0 to 2 and V 5 to 2, this gives 2 × -3 = -6.
    ''' </summary>
    ReadOnly Property Area() As Double
      Get
        Return Length(0) * Length(1)
      End Get
    End Property

    ''' <summary>
    ''' dir 2 applies the change to both directions; equal bounds are left as they are.
    ''' </summary>
    Public Sub MakeIncreasing(ByVal dir As Integer)
      If (dir = 0) Then
        If (m_u1 < m_u0) Then Me.Reverse(0)
      ElseIf (dir = 1) Then
        If (m_v1 < m_v0) Then Me.Reverse(1)
      ElseIf (dir = 2) Then
        If (m_u1 < m_u0) Then Me.Reverse(0)
        If (m_v1 < m_v0) Then Me.Reverse(1)
      Else
        Dim id As Guid = New Guid("{26F35F90-C860-4e55-83C1-0132DE318006}")
        ASSERT_Util.ASSERT(id, "Invalid direction specifier: " & dir)
      End If
    End Sub

    ''' <summary>
    ''' Swaps the two bounds through a temporary. For example,
    ''' u0=2, u1=5 becomes u0=5, u1=2.
    ''' </summary>
    Public Sub Reverse(ByVal dir As Integer)
      Dim tmp As Double
      If (dir = 0) Then
        tmp = m_u0
        m_u0 = m_u1
        m_u1 = tmp
      ElseIf (dir = 1) Then
        tmp = m_v0
        m_v0 = m_v1
        m_v1 = tmp
      Else
        Dim id As Guid = New Guid("{ED2A399B-BAF4-4e3b-B7BE-9D45F1FB7DAC}")
        ASSERT_Util.ASSERT(id, "Invalid direction specifier: " & dir)
      End If
    End Sub

    ''' <summary>
    ''' u and v are normalised parameters: 0 maps to the start and 1 to the end, and values outside
    ''' 0..1 extrapolate. For U 2 to 6, u = 0.25 gives x = 3. z is always 0.
    ''' </summary>
    Public Function Evaluate(ByVal u As Double, ByVal v As Double) As OpenNURBS.On3dPoint
      Dim x As Double = m_u0 + (u * (m_u1 - m_u0))
      Dim y As Double = m_v0 + (v * (m_v1 - m_v0))
      Return New OpenNURBS.On3dPoint(x, y, 0.0)
    End Function

#End Region

#Region "common methods"
    Public Function Duplicate() As IEH_Goo Implements IEH_Goo.Duplicate
      Return DuplicateInterval()
    End Function

    Public Overloads Function DuplicateInterval() As EH_Interval2D
      Return New EH_Interval2D(Me)
    End Function

    ''' <summary>
    ''' The proxy edits this instance directly.
    ''' </summary>
    Public Overloads Function EmitProxy() As IEH_GooProxy Implements IEH_Goo.EmitProxy
      Return New EH_Interval2DProxy(Me)
    End Function


    ''' <summary>
    ''' Only NaN makes it invalid, so decreasing or zero-length ranges still count as valid.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean Implements IEH_Goo.IsValid
      Get
        If Double.IsNaN(m_u0) Then Return False
        If Double.IsNaN(m_u1) Then Return False
        If Double.IsNaN(m_v0) Then Return False
        If Double.IsNaN(m_v1) Then Return False
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As String Implements IEH_Goo.ToString
      Return EH_Format.FormatInterval(Me)
    End Function
    ReadOnly Property TypeDescription() As String Implements IEH_Goo.TypeDescription
      Get
        Return "2D numeric interval (domain)"
      End Get
    End Property
    ReadOnly Property TypeName() As String Implements IEH_Goo.TypeName
      Get
        Return "Interval²"
      End Get
    End Property

    Public Function CastFrom(ByVal source As Object) As Boolean Implements IEH_Goo.CastFrom
      Return EH_Convert.ToEHInterval2D(source, EH_Conversion.Implicit, Me)
    End Function
    ''' <summary>
    ''' No outgoing conversions are offered; every call returns False.
    ''' </summary>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IEH_Goo.CastTo
      Return False
    End Function
    ''' <summary>
    ''' All four bounds go into one "Interval" item, and Read maps u.a, u.b, v.a, v.b back in the
    ''' same order.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IEH_Goo.Write
      writer.SetInterval2D("Interval", New GH_IO.Types.GH_Interval2D(m_u0, m_u1, m_v0, m_v1))
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IEH_Goo.Read
      Dim i As GH_IO.Types.GH_Interval2D = reader.GetInterval2D("Interval")
      m_u0 = i.u.a
      m_u1 = i.u.b
      m_v0 = i.v.a
      m_v1 = i.v.b
      Return True
    End Function
#End Region

#Region "proxy implementation"
    ''' <summary>
    ''' Exposes U and V separately in the property grid, writing straight into the owner's fields.
    ''' </summary>
    Public Class EH_Interval2DProxy
      Inherits EH_GooProxy(Of EH_Interval2D)
      Public Sub New(ByVal nValue As EH_Interval2D)
        MyBase.New(nValue)
      End Sub

      <ComponentModel.Description("Start of domain in U direction")> _
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      <ComponentModel.Category("U Domain")> _
      Public Property UStart() As Double
        Get
          Return m_owner.m_u0
        End Get
        Set(ByVal value As Double)
          m_owner.m_u0 = value
        End Set
      End Property
      <ComponentModel.Description("End of domain in U direction")> _
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      <ComponentModel.Category("U Domain")> _
      Public Property UEnd() As Double
        Get
          Return m_owner.m_u1
        End Get
        Set(ByVal value As Double)
          m_owner.m_u1 = value
        End Set
      End Property
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      <ComponentModel.Description("Start of domain in V direction")> _
      <ComponentModel.Category("V Domain")> _
      Public Property VStart() As Double
        Get
          Return m_owner.m_v0
        End Get
        Set(ByVal value As Double)
          m_owner.m_v0 = value
        End Set
      End Property
      <ComponentModel.Description("End of domain in V direction")> _
      <ComponentModel.RefreshPropertiesAttribute(ComponentModel.RefreshProperties.All)> _
      <ComponentModel.Category("V Domain")> _
      Public Property VEnd() As Double
        Get
          Return m_owner.m_v1
        End Get
        Set(ByVal value As Double)
          m_owner.m_v1 = value
        End Set
      End Property

      <ComponentModel.Description("Signed area of 2D domain")> _
      <ComponentModel.Category("Properties")> _
      Public ReadOnly Property Area() As Double
        Get
          ' Uses the proxy's own signed lengths, giving the same value as the owner's Area.
          Return ULength * VLength
        End Get
      End Property

      <ComponentModel.Category("U Properties")> _
      <ComponentModel.DisplayName("Middle")> _
      <ComponentModel.Description("Middle of numeric domain")> _
      Public ReadOnly Property UMiddle() As Double
        Get
          Return 0.5 * (m_owner.m_u0 + m_owner.m_u1)
        End Get
      End Property
      <ComponentModel.DisplayName("Length")> _
      <ComponentModel.Description("Length of numeric domain")> _
      <ComponentModel.Category("U Properties")> _
      Public ReadOnly Property ULength() As Double
        Get
          Return m_owner.m_u1 - m_owner.m_u0
        End Get
      End Property

      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.Category("U Properties")> _
      <ComponentModel.DisplayName("IsIncreasing")> _
      Public Property UIsIncreasing() As Boolean
        Get
          ' A strict comparison, so equal bounds read as not increasing.
          Return m_owner.m_u1 > m_owner.m_u0
        End Get
        Set(ByVal value As Boolean)
          ' The bounds are made increasing first and reversed only when False is set, which leaves
          ' them decreasing.
          m_owner.MakeIncreasing(0)
          If Not value Then m_owner.Reverse(0)
        End Set
      End Property
      <ComponentModel.DisplayName("IsNormalized")> _
      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.Category("U Properties")> _
      Public Property UIsNormalized() As Boolean
        Get
          Return ULength = 1.0
        End Get
        Set(ByVal value As Boolean)
          ' Keeps UStart and sets the end one unit after it; False changes nothing. The V
          ' counterparts below work the same way.
          If value Then m_owner.m_u1 = m_owner.m_u0 + 1.0
        End Set
      End Property

      <ComponentModel.Description("Middle of numeric domain")> _
      <ComponentModel.DisplayName("Middle")> _
      <ComponentModel.Category("V Properties")> _
      Public ReadOnly Property VMiddle() As Double
        Get
          Return 0.5 * (m_owner.m_v0 + m_owner.m_v1)
        End Get
      End Property
      <ComponentModel.Description("Length of numeric domain")> _
      <ComponentModel.Category("V Properties")> _
      <ComponentModel.DisplayName("Length")> _
      Public ReadOnly Property VLength() As Double
        Get
          Return m_owner.m_v1 - m_owner.m_v0
        End Get
      End Property
      <ComponentModel.DisplayName("IsIncreasing")> _
      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.Category("V Properties")> _
      Public Property VIsIncreasing() As Boolean
        Get
          Return m_owner.m_v1 > m_owner.m_v0
        End Get
        Set(ByVal value As Boolean)
          m_owner.MakeIncreasing(1)
          If Not value Then m_owner.Reverse(1)
        End Set
      End Property
      <ComponentModel.Description("Increasing interval bounds")> _
      <ComponentModel.DisplayName("IsNormalized")> _
      <ComponentModel.Category("V Properties")> _
      Public Property VIsNormalized() As Boolean
        Get
          Return VLength = 1.0
        End Get
        Set(ByVal value As Boolean)
          If value Then m_owner.m_v1 = m_owner.m_v0 + 1.0
        End Set
      End Property

    End Class
#End Region
  End Class

End Namespace
