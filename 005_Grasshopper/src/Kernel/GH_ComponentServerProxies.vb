' Proxies describe palette objects without creating them: a compiled proxy snapshots a live
' prototype object and its assembly, a user-object proxy snapshots a user object read from a file,
' and both answer IGH_ObjectProxy queries from those stored fields. Icons are resolved late and,
' when missing, are filled in from an object emitted by the component server or from a stock
' unknown-object icon. DuplicateProxy copies each field into a new proxy made through a private
' empty constructor, cloning the icon so the twin gets its own bitmap. CreateInstance builds a
' fresh document object, by reflection for compiled types or by rereading the file for user
' objects, and returns Nothing when anything fails. GH_GraphProxy separately records a graph's
' name, description, id, type and icon and sorts by name.
Imports System.Drawing
Imports System.Reflection

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' CompiledObjectProxies represent compiled (i.e. regular) .NET assemblies containing instantiable components.
  ''' </summary>
  Friend Class GH_CompiledObjectProxy
    Implements IGH_ObjectProxy

    Private m_id As Guid
    Private m_type As Type
    ''' <summary>
    ''' Deferred icon; the factory keeps the prototype object alive so Icon_24x24 is read only on
    ''' the first access through Icon or DuplicateProxy.
    ''' </summary>
    Private m_icon As Lazy(Of Bitmap)
    Private m_obsolete As Boolean
    Private m_compliant As Boolean
    Private m_exposure As GH_Exposure
    Private m_assembly As GH_AssemblyInfo
    Private m_description As IGH_InstanceDescription

    Private Shared Function GetBitmap(ByVal obj As IGH_DocumentObject) As Bitmap
      Return obj.Icon_24x24
    End Function

    ''' <summary>
    ''' Identity, type, exposure and obsolescence are copied from the prototype at once; only the
    ''' icon is deferred.
    ''' </summary>
    Friend Sub New(ByVal obj As IGH_DocumentObject, ByVal assembly As GH_AssemblyInfo)
      m_id = obj.ComponentGuid
      m_icon = New Lazy(Of Bitmap)(Function() GetBitmap(obj))
      m_type = obj.[GetType]()
      m_exposure = obj.Exposure
      m_obsolete = obj.Obsolete
      m_description = New GH_InstanceDescription(obj)
      m_assembly = assembly
      m_compliant = True
      ' Only active objects are asked about SDK compliancy, checked against the running Rhino
      ' version and service release; any other object keeps the default of compliant.
      If TypeOf obj Is IGH_ActiveObject Then
        If Not (CType(obj, IGH_ActiveObject)).SDKCompliancy(Rhino.RhinoApp.ExeVersion, Rhino.RhinoApp.ExeServiceRelease) Then m_compliant = False
      End If
    End Sub

    ''' <summary>
    ''' Used by DuplicateProxy, which sets every field itself.
    ''' </summary>
    Private Sub New()
    End Sub

    Public ReadOnly Property LibraryGuid() As Guid Implements IGH_ObjectProxy.LibraryGuid
      Get
        Return m_assembly.Id
      End Get
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements IGH_ObjectProxy.Icon
      Get
        Dim bmp As Bitmap = m_icon.Value
        ' A missing icon is looked up only when a component server exists; otherwise the Nothing
        ' is returned as it is.
        If bmp Is Nothing AndAlso Instances.IsComponentServer Then
          Dim proto As IGH_DocumentObject = Instances.ComponentServer.EmitObject(Guid)
          ' The Lazy is replaced rather than patched because a Lazy caches its first result; when
          ' no prototype or a Nothing icon comes back, the stock unknown icon is stored, so later
          ' reads find a non-Nothing value and skip this lookup.
          If proto IsNot Nothing Then m_icon = New Lazy(Of Bitmap)(Function() proto.Icon_24x24)
          If m_icon.Value Is Nothing Then m_icon = New Lazy(Of Bitmap)(Function() My.Resources.Res_ObjectIcons.Obj_Unknown_24x24)
          bmp = m_icon.Value
        End If
        Return bmp
      End Get
    End Property


    Public ReadOnly Property Desc() As IGH_InstanceDescription Implements IGH_ObjectProxy.Desc
      Get
        Return m_description
      End Get
    End Property


    Public ReadOnly Property Type() As Type Implements IGH_ObjectProxy.Type
      Get
        Return m_type
      End Get
    End Property


    Public ReadOnly Property Kind() As GH_ObjectType Implements IGH_ObjectProxy.Kind
      Get
        Return GH_ObjectType.CompiledObject
      End Get
    End Property

    Public ReadOnly Property Guid() As Guid Implements IGH_ObjectProxy.Guid
      Get
        Return m_id
      End Get
    End Property

    Public Property Exposure() As GH_Exposure Implements IGH_ObjectProxy.Exposure
      Get
        Return m_exposure
      End Get
      Set(ByVal value As GH_Exposure)
        m_exposure = value
      End Set
    End Property

    Public ReadOnly Property SDKCompliant() As Boolean Implements IGH_ObjectProxy.SDKCompliant
      Get
        Return m_compliant
      End Get
    End Property
    Public ReadOnly Property Obsolete() As Boolean Implements IGH_ObjectProxy.Obsolete
      Get
        Return m_obsolete
      End Get
    End Property

    Public ReadOnly Property Assembly() As GH_AssemblyInfo
      Get
        Return m_assembly
      End Get
    End Property

    Public ReadOnly Property Location() As String Implements IGH_ObjectProxy.Location
      Get
        ' Comes from the owning assembly, so every proxy built with the same assembly info reports
        ' the same location.
        Return Assembly.Location
      End Get
    End Property

    Public Function DuplicateProxy() As IGH_ObjectProxy Implements IGH_ObjectProxy.DuplicateProxy
      Dim twin As New GH_CompiledObjectProxy()
      twin.m_description = New GH_InstanceDescription(Desc)
      twin.m_id = Guid
      twin.m_type = Type
      twin.m_exposure = Exposure
      twin.m_assembly = Assembly
      twin.m_obsolete = Obsolete
      twin.m_compliant = SDKCompliant
      ' Reading Value here runs this proxy's own deferred icon load if it hasn't happened yet.
      Dim img As Bitmap = m_icon.Value
      ' Cloned so the twin can dispose or alter its bitmap without touching this proxy's.
      If img IsNot Nothing Then img = CType(img.Clone(), Bitmap)
      twin.m_icon = New Lazy(Of Bitmap)(Function() img)
      ' Forces the twin's Lazy at once, so it already holds the cloned bitmap (or Nothing).
      img = twin.m_icon.Value
      Return twin
    End Function

    ''' <summary>
    ''' Activator.CreateInstance needs a public parameterless constructor on Type; a missing one, a
    ''' throwing constructor, or a type that isn't an IGH_DocumentObject all end in Nothing.
    ''' </summary>
    Public Function CreateInstance() As IGH_DocumentObject Implements IGH_ObjectProxy.CreateInstance
      Try
        Dim rs As Object = Activator.CreateInstance([Type])
        If rs Is Nothing Then Return Nothing

        Return TryCast(rs, IGH_DocumentObject)
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

  End Class
  ''' <summary>
  ''' UserObjectProxies represent collections of components as a file on disk.
  ''' </summary>
  Friend Class GH_UserObjectProxy
    Implements IGH_ObjectProxy

    Private m_id As Guid
    Private m_type As Type
    ''' <summary>
    ''' Held directly, not lazily; it may stay Nothing until the Icon getter fills it.
    ''' </summary>
    Private m_icon As Bitmap
    Private m_lib_id As Guid
    Private m_location As String = String.Empty
    Private m_obsolete As Boolean
    Private m_compliant As Boolean
    Private m_exposure As GH_Exposure
    Private m_description As IGH_InstanceDescription

    ''' <summary>
    ''' Obsolete is always False here, and compliance is taken from the proxy of the object this
    ''' user object is based on when the component server returns one; otherwise it stays True.
    ''' </summary>
    Friend Sub New(ByVal obj As GH_UserObject)
      m_description = New GH_InstanceDescription(obj.Description)
      m_id = obj.Guid
      m_icon = obj.Icon
      m_exposure = obj.Exposure
      m_obsolete = False
      m_compliant = True
      m_location = obj.Path
      ' The library id is derived from the file path string instead of from an assembly.
      m_lib_id = GH_Convert.StringToGuid(m_location)

      Dim proto As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(obj.BaseGuid)
      If proto IsNot Nothing Then
        m_compliant = proto.SDKCompliant
      End If
    End Sub

    Private Sub New()

    End Sub

    Public ReadOnly Property Location() As String Implements IGH_ObjectProxy.Location
      Get
        Return m_location
      End Get
    End Property

    Public ReadOnly Property LibraryGuid() As Guid Implements IGH_ObjectProxy.LibraryGuid
      Get
        Return m_lib_id
      End Get
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements IGH_ObjectProxy.Icon
      Get
        ' The first read on a component server with no icon stores either the emitted object's
        ' icon or the stock unknown icon, so the lookup is not repeated on later reads.
        If m_icon Is Nothing AndAlso Instances.IsComponentServer Then
          Dim proto As IGH_DocumentObject = Instances.ComponentServer.EmitObject(Guid)
          If proto IsNot Nothing Then m_icon = proto.Icon_24x24
          If m_icon Is Nothing Then m_icon = My.Resources.Res_ObjectIcons.Obj_Unknown_24x24
        End If
        Return m_icon
      End Get
    End Property

    Public ReadOnly Property Desc() As IGH_InstanceDescription Implements IGH_ObjectProxy.Desc
      Get
        Return m_description
      End Get
    End Property

    Public ReadOnly Property Type() As Type Implements IGH_ObjectProxy.Type
      Get
        Return m_type
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_ObjectType Implements IGH_ObjectProxy.Kind
      Get
        Return GH_ObjectType.UserObject
      End Get
    End Property

    Public ReadOnly Property Guid() As Guid Implements IGH_ObjectProxy.Guid
      Get
        Return m_id
      End Get
    End Property

    Public Property Exposure() As GH_Exposure Implements IGH_ObjectProxy.Exposure
      Get
        Return m_exposure
      End Get
      Set(ByVal value As GH_Exposure)
        m_exposure = value
      End Set
    End Property

    Public ReadOnly Property SDKCompliant() As Boolean Implements IGH_ObjectProxy.SDKCompliant
      Get
        Return m_compliant
      End Get
    End Property

    Public ReadOnly Property Obsolete() As Boolean Implements IGH_ObjectProxy.Obsolete
      Get
        Return m_obsolete
      End Get
    End Property

    Public Function DuplicateProxy() As IGH_ObjectProxy Implements IGH_ObjectProxy.DuplicateProxy
      Dim twin As New GH_UserObjectProxy()
      twin.m_description = New GH_InstanceDescription(Desc)
      twin.m_id = Guid
      twin.m_type = Type
      twin.m_location = Location
      twin.m_exposure = Exposure
      twin.m_lib_id = LibraryGuid
      twin.m_compliant = SDKCompliant
      twin.m_obsolete = Obsolete
      ' A Nothing icon stays Nothing in the twin, which may then fill it through its own Icon
      ' getter.
      If m_icon IsNot Nothing Then twin.m_icon = CType(m_icon.Clone(), Bitmap)
      Return twin
    End Function
    ''' <summary>
    ''' Each call rereads the file from disk, so the instance reflects the file as it is now rather
    ''' than when the proxy was built; any read or instantiation failure gives Nothing.
    ''' </summary>
    Public Function CreateInstance() As IGH_DocumentObject Implements IGH_ObjectProxy.CreateInstance
      Try
        Dim uo As New GH_UserObject() With {.Path = m_location}
        Call uo.ReadFromFile()
        Return uo.InstantiateObject()
      Catch ex As Exception
        Return Nothing
      End Try
    End Function
  End Class

  Public Class GH_GraphProxy
    Implements IComparable(Of GH_GraphProxy)

#Region "Members"

    Protected m_name As String
    Protected m_desc As String
    Protected m_guid As Guid
    Protected m_type As Type
    Protected m_icon As Image
#End Region

#Region "Construction"

    Public Sub New(ByVal nGraph As Graphs.IGH_Graph, ByVal T As Type)
      m_name = nGraph.Name
      m_desc = nGraph.Description
      m_guid = nGraph.GraphTypeID

      ' The 16x16 icon is read only when not running on Rhino core; otherwise Icon returns
      ' Nothing.
      If Rhino.Runtime.HostUtils.RunningOnRhinoCore = False Then
        m_icon = nGraph.Icon_16x16
      Else
        m_icon = Nothing
      End If

      m_type = T
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Name() As String
      Get
        Return m_name
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return m_desc
      End Get
    End Property

    Public ReadOnly Property GUID() As Guid
      Get
        Return m_guid
      End Get
    End Property

    Public ReadOnly Property Type() As Type
      Get
        Return m_type
      End Get
    End Property

    Public ReadOnly Property Icon() As Image
      Get
        Return m_icon
      End Get

    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Orders by name with String.CompareTo, which is culture-sensitive; a Nothing other is
    ''' compared as an empty name, so any non-empty name sorts after it.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_GraphProxy) As Integer Implements IComparable(Of GH_GraphProxy).CompareTo
      If other Is Nothing Then
        Return m_name.CompareTo(String.Empty)
      End If

      Return m_name.CompareTo(other.m_name)
    End Function

#End Region

  End Class

End Namespace
