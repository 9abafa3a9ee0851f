Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types.Transforms

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Goo wrapper around a transformation: a chain of partial transforms whose product is the
  ''' matrix. A matrix given directly becomes one generic partial transform.
  ''' </summary>
  Partial Public Class GH_Transform

    ''' <summary>
    ''' Holds the partial transforms in order of application, and m_value is their product once
    ''' ClearCaches has run. The copy constructor duplicates each entry, so two goos never share
    ''' one.
    ''' </summary>
    Private ReadOnly m_compound As New List(Of ITransform)

    ''' <summary>
    ''' The list starts empty and m_value is identity, which ToString reports as "Identity".
    ''' </summary>
    Public Sub New()
      MyBase.New(Rhino.Geometry.Transform.Identity)
    End Sub

    Public Sub New(ByVal xform As Rhino.Geometry.Transform)
      MyBase.New(xform)
      m_compound.Add(New Generic(xform))
    End Sub

    Public Sub New(ByVal other As GH_Transform)
      MyBase.New(other.Value)
      For Each item As ITransform In other.m_compound
        m_compound.Add(item.Duplicate())
      Next
    End Sub

    ''' <summary>
    ''' The partial transforms, first to last. Call ClearCaches after changing the list.
    ''' </summary>
    Public ReadOnly Property CompoundTransforms As List(Of ITransform)
      Get
        Return m_compound
      End Get
    End Property

    ''' <summary>
    ''' Recomputes the matrix as the product of the partial transforms.
    ''' </summary>
    Public Sub ClearCaches()
      ' An empty list yields identity.
      Dim xform As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Identity
      For Each item As ITransform In m_compound
        ' Each later matrix multiplies on the left, so it acts after the earlier ones. For [A, B]
        ' the result is B·A, so A moves a point first and then B.
        xform = item.ToMatrix() * xform
      Next
      m_value = xform
    End Sub

    Public Overrides Property Value As Rhino.Geometry.Transform
      Get
        Return m_value
      End Get
      Set(ByVal value As Rhino.Geometry.Transform)
        ' Setting the matrix discards the chain and wraps the new matrix as one Generic entry, so
        ' the list and m_value agree again.
        m_value = value
        m_compound.Clear()
        m_compound.Add(New Generic(value))
      End Set
    End Property

    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_Transform(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Transform"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A geometric transformation"
      End Get
    End Property

    Public Overrides Function ToString() As String
      If m_compound.Count = 0 Then Return "Identity"
      If m_compound.Count = 1 Then Return m_compound(0).ToString()
      Return String.Format("Compound ({0} transforms)", m_compound.Count)
    End Function

    ''' <summary>
    ''' Both accepted inputs go through the Value setter, so any chain in a source GH_Transform is
    ''' reduced to one Generic entry.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      If TypeOf source Is GH_Transform Then
        Value = DirectCast(source, GH_Transform).Value
        Return True
      End If
      If TypeOf source Is Rhino.Geometry.Transform Then
        Value = DirectCast(source, Rhino.Geometry.Transform)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      If GetType(Q).IsAssignableFrom(GetType(Rhino.Geometry.Transform)) Then
        Dim obj As Object = m_value
        target = DirectCast(obj, Q)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Count and each chunk index pair with Read. The Type string is the class full name, which
      ' Read passes to System.Type.GetType to rebuild the entry.
      writer.SetInt32("Count", m_compound.Count)
      For i As Integer = 0 To m_compound.Count - 1
        Dim chunk As GH_IWriter = writer.CreateChunk("Transform", i)
        chunk.SetString("Type", m_compound(i).GetType().FullName)
        m_compound(i).Write(chunk)
      Next
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_compound.Clear()
      Dim count As Integer = 0
      ' A missing Count leaves count at 0, so the result is identity.
      reader.TryGetInt32("Count", count)
      For i As Integer = 0 To count - 1
        Dim chunk As GH_IReader = reader.FindChunk("Transform", i)
        If chunk Is Nothing Then Continue For
        Dim type As System.Type = System.Type.GetType(chunk.GetString("Type"))
        If type Is Nothing Then Continue For
        ' The entry type needs a parameterless constructor for Activator.CreateInstance. Missing
        ' chunks, unknown types and entries whose Read fails are skipped, so the remaining ones
        ' close up.
        Dim item As ITransform = TryCast(Activator.CreateInstance(type), ITransform)
        If item Is Nothing OrElse Not item.Read(chunk) Then Continue For
        m_compound.Add(item)
      Next
      ' Rebuilds m_value from the entries read, since Write stored no matrix.
      ClearCaches()
      Return True
    End Function
  End Class
End Namespace
