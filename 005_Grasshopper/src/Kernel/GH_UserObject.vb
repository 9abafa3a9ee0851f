' Packages one document object as a user object: its serialized bytes plus a description, the Guid
' of its base type, an exposure level and an optional icon. SetDataFromObject fills the bytes,
' CreateDefaultPath picks a .ghuser path, and SaveToFile writes everything as a single binary
' GH_LooseChunk. The path constructor calls ReadFromFile to load such a file. InstantiateObject
' turns the stored bytes back into a live object by emitting the base type and letting it read
' them.
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace Grasshopper.Kernel
  Public Class GH_UserObject
    Private m_path As String
    Private m_data As Byte()
    ''' <summary>
    ''' Each instance starts with its own random id.
    ''' </summary>
    Private m_guid As System.Guid = System.Guid.NewGuid()
    Private m_base As System.Guid
    Private m_icon As Bitmap
    Private m_desc As GH_InstanceDescription = New GH_InstanceDescription()
    ''' <summary>
    ''' A new instance starts hidden, whereas Clear resets this to primary; ReadFromFile calls Clear
    ''' before it reads the stored exposure.
    ''' </summary>
    Private m_exposure As GH_Exposure = GH_Exposure.hidden

    Public Sub New()

    End Sub

    Public Sub New(ByVal source_file As String)
      Me.Path = source_file
      Me.ReadFromFile()
    End Sub

    Public Property Path As String
      Get
        Return m_path
      End Get
      Set(ByVal value As String)
        m_path = value
      End Set
    End Property

    Public Property Guid As System.Guid
      Get
        Return m_guid
      End Get
      Set(ByVal value As System.Guid)
        m_guid = value
      End Set
    End Property

    Public Property BaseGuid As System.Guid
      Get
        Return m_base
      End Get
      Set(ByVal value As System.Guid)
        m_base = value
      End Set
    End Property

    Public Property Data As Byte()
      Get
        Return m_data
      End Get
      Set(ByVal value As Byte())
        m_data = value
      End Set
    End Property

    Public Property Icon As Bitmap
      Get
        ' Falls back to the built-in user object icon. The field itself stays Nothing, so
        ' SaveToFile writes no icon in that case.
        If m_icon Is Nothing Then
          Return My.Resources.Res_ObjectIcons.Obj_UserObject_24x24
        End If
        Return m_icon
      End Get
      Set(ByVal value As Bitmap)
        m_icon = value
      End Set
    End Property

    Public Property Exposure As GH_Exposure
      Get
        Return m_exposure
      End Get
      Set(ByVal value As GH_Exposure)
        m_exposure = value
      End Set
    End Property

    Public Property Description As GH_InstanceDescription
      Get
        Return m_desc
      End Get
      Set(ByVal value As GH_InstanceDescription)
        ' Null is replaced by an empty description, so the field never becomes Nothing through
        ' this setter.
        If value Is Nothing Then
          m_desc = New GH_InstanceDescription()
          Return
        End If
        m_desc = value
      End Set
    End Property

    ''' <summary>
    ''' Only the object bytes are set. BaseGuid must be set separately, since SaveToFile refuses an
    ''' empty one.
    ''' </summary>
    Public Sub SetDataFromObject(ByVal obj As IGH_DocumentObject)
      Dim chunk As New GH_LooseChunk("UserObject")
      obj.Write(chunk)
      m_data = chunk.Serialize_Binary()
    End Sub

    Public Sub Clear()
      Me.m_data = Nothing
      Me.m_base = System.Guid.Empty
      Me.m_desc = New GH_InstanceDescription
      Me.m_exposure = GH_Exposure.primary
      ' The icon bitmap is owned by this instance, so it is disposed before being dropped.
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If
    End Sub

    ''' <summary>
    ''' If the folder cannot be created, the path is left unchanged. With avoid_conflict, when
    ''' Name.ghuser is taken it tries Name_1.ghuser, then Name_2.ghuser, until a free name is found.
    ''' </summary>
    Public Sub CreateDefaultPath(ByVal avoid_conflict As Boolean)
      Dim directory As String = Folders.DefaultUserObjectFolder
      Try
        If Not System.IO.Directory.Exists(directory) Then
          System.IO.Directory.CreateDirectory(directory)
        End If
      Catch exception As Exception
        Return
      End Try
      Me.m_path = String.Format("{0}\{1}.ghuser", directory, Me.m_desc.Name)
      If avoid_conflict Then
        Dim num As Integer = 1
        Do While System.IO.File.Exists(Me.m_path)
          Me.m_path = String.Format("{0}\{1}_{2}.ghuser", directory, Me.m_desc.Name, num)
          num += 1
        Loop
      End If
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when the bytes, base Guid, description or path are
    ''' missing, or when serializing or writing fails.
    ''' </summary>
    Public Function SaveToFile() As Boolean
      If m_data Is Nothing Then
        Return False
      End If
      If m_base = System.Guid.Empty Then
        Return False
      End If
      If m_desc Is Nothing Then
        Return False
      End If
      If String.IsNullOrEmpty(m_path) Then
        Return False
      End If
      Dim chunk As New GH_LooseChunk("UserObject")
      m_desc.WriteFull(chunk)
      chunk.SetGuid("BaseID", m_base)
      chunk.SetInt32("Exposure", CInt(m_exposure))
      ' The field is written, not the Icon property, so the default icon is never stored and the
      ' Icon item is absent when there is no icon.
      Dim iconBytes As Byte() = WriteImage(m_icon)
      If iconBytes IsNot Nothing Then
        chunk.SetByteArray("Icon", iconBytes)
      End If
      chunk.SetByteArray("Object", m_data)
      Try
        Dim bytes As Byte() = chunk.Serialize_Binary()
        If bytes Is Nothing Then
          Return False
        End If
        Dim folder As String = System.IO.Path.GetDirectoryName(m_path)
        If Not System.IO.Directory.Exists(folder) Then
          System.IO.Directory.CreateDirectory(folder)
        End If
        System.IO.File.WriteAllBytes(m_path, bytes)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException when the path is unset or the file is missing. Any failure
    ''' while reading becomes a single corrupt-file InvalidOperationException.
    ''' </summary>
    Public Sub ReadFromFile()
      If String.IsNullOrEmpty(m_path) Then
        Throw New InvalidOperationException("Source path uri is not set")
      End If
      If Not System.IO.File.Exists(m_path) Then
        Throw New InvalidOperationException("UserObject source file doesn't exist")
      End If
      Try
        Dim chunk As New GH_LooseChunk("UserObject")
        ' The bytes are parsed before Clear, so a file that fails to parse leaves the current
        ' state untouched; a failure after Clear leaves it partly reset.
        chunk.Deserialize_Binary(System.IO.File.ReadAllBytes(m_path))
        Clear()
        m_desc.ReadFull(chunk)
        m_base = chunk.GetGuid("BaseID")
        m_exposure = CType(chunk.GetInt32("Exposure"), GH_Exposure)
        ' Icon is the only item checked for presence before it is read.
        If chunk.ItemExists("Icon") Then
          m_icon = ParseImage(chunk.GetByteArray("Icon"))
        End If
        m_data = chunk.GetByteArray("Object")
      Catch ex As Exception
        Throw New InvalidOperationException("User Object source file is corrupt")
      End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than throwing on any failure, including missing data or a base type
    ''' the component server cannot emit.
    ''' </summary>
    Public Function InstantiateObject() As IGH_DocumentObject
      Try
        If m_data Is Nothing Then
          Return Nothing
        End If
        Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(BaseGuid)
        If obj Is Nothing Then
          Tracing.Assert(New System.Guid("{E1757621-73F5-415a-8A7D-A19AA235CA36}"), "The User Object could not be created as the base type is missing.")
          Return Nothing
        End If
        If obj.Attributes Is Nothing Then
          obj.CreateAttributes()
        End If
        Dim chunk As New GH_LooseChunk("UserObject")
        chunk.Deserialize_Binary(m_data)
        If Not obj.Read(chunk) Then
          Tracing.Assert(New System.Guid("{E1757621-73F5-415a-8A7D-A19AA235CA36}"), "Base object deserialization failed")
          Return Nothing
        End If
        obj.IsolateObject()
        obj.Attributes.Selected = False
        If TypeOf obj Is GH_DocumentObject Then
          ' The Icon property is used here, so the default icon applies when none is stored.
          DirectCast(obj, GH_DocumentObject).SetIconOverride(Icon)
        End If
        Dim attributes As New List(Of IGH_Attributes)()
        obj.Attributes.AppendToAttributeTree(attributes)
        Dim guidMap As New SortedDictionary(Of System.Guid, System.Guid)()
        Dim dependent As IGH_InstanceGuidDependent
        ' Every object in the attribute tree gets a new instance Guid, so each instantiation has
        ' ids different from those stored in the data. The old-to-new map lets objects that track
        ' ids update their references.
        For Each attribute As IGH_Attributes In attributes
          Dim oldId As System.Guid = attribute.DocObject.InstanceGuid
          attribute.DocObject.NewInstanceGuid()
          Dim newId As System.Guid = attribute.DocObject.InstanceGuid
          guidMap.Add(oldId, newId)
        Next
        dependent = TryCast(obj, IGH_InstanceGuidDependent)
        If dependent IsNot Nothing Then
          dependent.InstanceGuidsChanged(guidMap)
        End If
        If TypeOf obj Is GH_InstanceDescription Then
          DirectCast(obj, GH_InstanceDescription).CopyFrom(Description)
        End If
        Return obj
      Catch ex As Exception
        Tracing.Assert(New System.Guid("{BA753022-0A84-43c3-88ED-4D1C2963E178}"), "User Object failed to deserialize")
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for null, empty or unreadable bytes.
    ''' </summary>
    Friend Shared Function ParseImage(ByVal img As Byte()) As Bitmap
      If img Is Nothing Then
        Return Nothing
      End If
      If img.Length = 0 Then
        Return Nothing
      End If
      Try
        Dim stream As New MemoryStream(img)
        Return New Bitmap(stream)
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    Friend Shared Function WriteImage(ByVal img As Bitmap) As Byte()
      If img Is Nothing Then
        Return Nothing
      End If
      Try
        ' Icons are stored as PNG. The capacity is only a starting size; the stream grows as
        ' needed.
        Dim stream As New MemoryStream(2304)
        img.Save(stream, ImageFormat.Png)
        Return stream.ToArray()
      Catch ex As Exception
        Return Nothing
      End Try
    End Function
  End Class
End Namespace
