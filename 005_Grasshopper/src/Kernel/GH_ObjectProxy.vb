Imports Grasshopper.Kernel


Namespace Grasshopper.Kernel
''' <summary>
''' The GH_ObjectProxy class is used as a light-weight representation
''' of a Grasshopper object. It is not meant to be instantiated, but
''' is filled out by libraries that register an object.
''' </summary>
Public Class GH_ObjectProxy
  Implements IComparable(Of GH_ObjectProxy)

#Region "Members"
  Private m_id As Guid
  Private m_type As Type
  Private m_icon As System.Drawing.Bitmap
  Private m_kind As GH_ObjectType
  Private m_lib_id As Guid
  Private m_obsolete As Boolean
  Private m_compliant As Boolean
  Private m_exposure As GH_Exposure
  Private m_location As String = String.Empty

  Private m_description As IGH_InstanceDescription

#End Region

#Region "Initialisation"

  ''' <summary>
  ''' A proxy for a compiled object is non-compliant only when the object is active and reports
  ''' itself incompatible with the running Rhino version.
  ''' </summary>
  Friend Sub New(ByVal obj As IGH_DocumentObject)
    m_description = New GH_InstanceDescription(obj)
    m_kind = GH_ObjectType.CompiledObject
    m_id = obj.ComponentGuid
    m_icon = obj.Icon_24x24
    m_exposure = obj.Exposure
    m_obsolete = obj.Obsolete
    m_compliant = True

    If TypeOf obj Is IGH_ActiveObject Then
      Dim actObj As IGH_ActiveObject = TryCast(obj, IGH_ActiveObject)
      If (actObj.SDKCompliancy(Rhino.RhinoApp.ExeVersion, Rhino.RhinoApp.ExeServiceRelease) = False) Then
        m_compliant = False
      End If
    End If

    m_type = obj.GetType()
    Dim o_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(obj.GetType)

    If (o_assembly Is Nothing) Then
      m_lib_id = Guid.Empty
      m_location = System.String.Empty
    Else
      m_lib_id = GH_ComponentServer.Assembly2Guid(o_assembly)
      m_location = o_assembly.Location
    End If

    ' After this line m_location is never Nothing, so the Length check below and any callers of
    ' Location can rely on a string.
    If m_location Is Nothing Then m_location = String.Empty

    If (m_location.Length > 0) Then
      m_location = m_location.Replace("file:///", String.Empty)
      m_location = m_location.Replace("/", System.IO.Path.DirectorySeparatorChar)
    End If

  End Sub

  ''' <summary>
  ''' A user object takes its library id from its file path. It inherits compliance from its base
  ''' object's proxy, and stays True when no such proxy exists.
  ''' </summary>
  Friend Sub New(ByVal obj As GH_UserObject)
    m_description = New GH_InstanceDescription(obj.Description)
    m_kind = GH_ObjectType.UserObject
    m_id = obj.Guid
    m_icon = obj.Icon
    m_exposure = obj.Exposure
    m_obsolete = False
    m_compliant = True
    m_location = obj.Path
    m_lib_id = GH_ComponentServer.String2Guid(m_location)

    Dim proxy As GH_ObjectProxy
    proxy = GH_InstanceServer.ComponentServer.EmitObjectProxy(obj.BaseGuid)

    If Not proxy Is Nothing Then
      m_compliant = proxy.Compliant
    End If
  End Sub

  ''' <summary>
  ''' The description is rebuilt, but the icon, type and other fields are copied by reference or
  ''' value.
  ''' </summary>
  Friend Sub New(ByVal other As GH_ObjectProxy)
    m_id = other.m_id
    m_type = other.m_type
    m_icon = other.m_icon
    m_kind = other.m_kind
    m_lib_id = other.m_lib_id
    m_exposure = other.m_exposure
    m_location = other.m_location
    m_compliant = other.m_compliant
    m_obsolete = other.m_obsolete
    m_description = New GH_InstanceDescription(other.m_description)
  End Sub
#End Region

#Region "Properties"

  '''<summary>
  ''' Gets the location of the object.
  '''</summary>
  Public ReadOnly Property Location() As String
    Get
      Return m_location
    End Get
  End Property

  ''' <summary>
  ''' Gets the Library ID of the library the object belongs to.
  ''' </summary>
  Public ReadOnly Property LibraryGuid() As Guid
    Get
      Return m_lib_id
    End Get
  End Property

  ''' <summary>
  ''' Gets the associated Bitmap icon of the Object.
  ''' </summary>
  Public ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      ' The icon is loaded on first access, and only while a component server exists. Otherwise
      ' this can return Nothing. The fallback icon is cached so the object is not emitted again on
      ' later calls.
      If (m_icon Is Nothing) Then
        If (GH_InstanceServer.IsComponentServer) Then
          Dim OBJ As IGH_DocumentObject = GH_InstanceServer.ComponentServer.EmitObject(Me.Guid)
          If Not OBJ Is Nothing Then
            m_icon = OBJ.Icon_24x24
          End If

          If (m_icon Is Nothing) Then
            m_icon = My.Resources.Res_ObjectIcons.Obj_Unknown_24x24
          End If
        End If
      End If
      Return m_icon
    End Get
  End Property

  ''' <summary>
  ''' Gets a light-weight description interface to the object.
  ''' </summary>
  Public ReadOnly Property Desc() As IGH_InstanceDescription
    Get
      Return m_description
    End Get
  End Property

  ''' <summary>
  ''' Gets the System.Type of the object.
  ''' </summary>
  Public ReadOnly Property Type() As Type
    Get
      Return m_type
    End Get
  End Property

  ''' <summary>
  ''' Gets the kind of object that is represented by this proxy.
  ''' </summary>
  Public ReadOnly Property Kind() As GH_ObjectType
    Get
      Return m_kind
    End Get
  End Property

  ''' <summary>
  ''' Gets the Component GUID of the object.
  ''' </summary>
  Public ReadOnly Property Guid() As Guid
    Get
      Return m_id
    End Get
  End Property

  ''' <summary>
  ''' Gets the exposure of the object.
  ''' </summary>
  Public ReadOnly Property Exposure() As GH_Exposure
    Get
      Return m_exposure
    End Get
  End Property

  Friend Sub SetExposure(ByVal newExposure As GH_Exposure)
    m_exposure = newExposure
  End Sub

  ''' <summary>
  ''' Clearing the cache makes the next Icon access rebuild it.
  ''' </summary>
  Friend Sub DestroyIconCache()
    m_icon = Nothing
  End Sub

  ''' <summary>
  ''' Gets the SDK compliancy of the object. If "False" is returned
  ''' then the object must update its source before it can be used.
  ''' </summary>
  Public ReadOnly Property Compliant() As Boolean
    Get
      Return m_compliant
    End Get
  End Property

  ''' <summary>
  ''' Gets a value indicating whether this component has been 
  ''' marked as obsolete.
  ''' </summary>
  Public ReadOnly Property Obsolete() As Boolean
    Get
      Return m_obsolete
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Creates a new instance of the object.
  ''' </summary>
  Public Function CreateNewInstance() As Kernel.IGH_DocumentObject
    ' Every failure, including an unknown kind or a throwing constructor, returns Nothing instead
    ' of raising an exception.
    Select Case m_kind

      Case GH_ObjectType.None
        Return Nothing

      Case GH_ObjectType.CompiledObject
        Try
          Dim o_obj As Object = System.Activator.CreateInstance(m_type)
          If (o_obj Is Nothing) Then Return Nothing
          Return DirectCast(o_obj, Kernel.IGH_DocumentObject)
        Catch ex As Exception
          Return Nothing
        End Try

      ' The user object file is read from disk on every call.
      Case GH_ObjectType.UserObject
        Try
          Dim usrObj As GH_UserObject = New GH_UserObject
          usrObj.Path = m_location
          usrObj.ReadFromFile()

          Return usrObj.InstantiateObject
        Catch ex As Exception
          Return Nothing
        End Try

      Case Else
        Return Nothing

    End Select

  End Function

  Function CompareTo(ByVal other As GH_ObjectProxy) As Integer Implements System.IComparable(Of GH_ObjectProxy).CompareTo
    ' Hidden entries sort after all visible ones and by name among themselves.
    If (m_exposure = GH_Exposure.hidden) Then
      If (other.m_exposure = GH_Exposure.hidden) Then
        Return Desc.Name.CompareTo(other.Desc.Name)
      Else
        Return 1
      End If
    End If

    If (other.m_exposure = GH_Exposure.hidden) Then Return -1

    Dim exp1, exp2 As Integer
    ' Bit &H10000 is ignored for ranking, and a remaining value of 0 ranks as 128, so exposure 0
    ' sorts after exposure 2.
    exp1 = CInt(m_exposure) And Not &H10000

    If (exp1 = 0) Then exp1 = 128

    exp2 = CInt(other.m_exposure) And Not &H10000

    If (exp2 = 0) Then exp2 = 128

    Dim dd1 As Boolean = ((m_exposure And GH_Exposure.dropdown) = GH_Exposure.dropdown)
    Dim dd2 As Boolean = ((other.m_exposure And GH_Exposure.dropdown) = GH_Exposure.dropdown)

    Select Case (exp1.CompareTo(exp2))
      Case -1
        Return -1

      Case 0
        ' At equal rank, entries without the dropdown flag come first, then the order is by name.
        If (Not dd1 And dd2) Then Return -1
        If (dd1 And Not dd2) Then Return 1
        Return Desc.Name.CompareTo(other.Desc.Name)

      Case 1
        Return 1

    End Select

  End Function
#End Region

End Class
End Namespace
