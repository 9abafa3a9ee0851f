' Holds the descriptive text of an object (name, nickname, description, category, sub-category)
' together with a per-instance GUID. Persists only the nickname and GUID through the GH_IO writer
' and reader. Each instance gets a fresh GUID when it is constructed. NewInstanceGuid replaces
' that GUID, and Read restores a stored one. Category values are either given directly or split
' from a dotted path by SetCategory.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
Public Class EH_InstanceDescription
  Implements IEH_InstanceDescription

#Region "Members"
  Private m_Name As String
  Private m_NickName As String
  Private m_Description As String
  Private m_Category As String
  Private m_SubCategory As String
  ''' <summary>
  ''' A fresh GUID is generated for every instance, including those built by the copy constructor,
  ''' which does not copy the source GUID.
  ''' </summary>
  Private m_UUID As GUID = GUID.NewGuid()
#End Region

#Region "(de)Constructors"
  Sub New()

  End Sub
  ''' <summary>
  ''' Here the category argument is a delimited path, and SetCategory splits it into category and
  ''' sub-category.
  ''' </summary>
  Sub New(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal sCategory As String)
    m_Name = sName
    m_NickName = sNickName
    m_Description = sDescription
    SetCategory(sCategory)
  End Sub
  Sub New(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
    m_Name = sName
    m_NickName = sNickName
    m_Description = sDescription
    m_Category = sCategory
    m_SubCategory = sSubCategory
  End Sub

  ''' <summary>
  ''' Copies only the descriptive text, so the new object keeps its own newly generated
  ''' InstanceGuid.
  ''' </summary>
  Sub New(ByVal nPreDefObj As IEH_InstanceDescription)
    m_Name = nPreDefObj.Name
    m_Description = nPreDefObj.Description
    m_NickName = nPreDefObj.NickName
    m_Category = nPreDefObj.Category
    m_SubCategory = nPreDefObj.SubCategory
  End Sub
#End Region

  ''' <summary>
  ''' Example: "Maths.Trig" gives category "Maths" and sub-category "Trig". "Maths..Trig" gives the
  ''' same result because empty pieces are dropped. "a.b.c" ignores "c". A null path throws from
  ''' Split.
  ''' </summary>
  Protected Sub SetCategory(ByVal CategoryPath As String, Optional ByVal Delimiter As Char = "."c)
    Dim pieces As String() = CategoryPath.Split(New Char() {Delimiter}, System.StringSplitOptions.RemoveEmptyEntries)

    ' An empty or all-delimiter path such as "..." yields zero pieces. In that case the raw path
    ' is stored as the category and the sub-category is cleared.
    If pieces Is Nothing OrElse pieces.Length = 0 Then
      m_Category = CategoryPath
      m_SubCategory = Nothing
    Else
      m_Category = pieces(0)
      ' With a single piece, any existing sub-category is left unchanged rather than cleared.
      If pieces.Length > 1 Then
        m_SubCategory = pieces(1)
      End If
    End If
  End Sub

#Region "Properties"

  ''' <summary>
  ''' Default Name of the component instance
  ''' </summary>
  Public Overridable Property Name As String Implements IEH_InstanceDescription.Name
    Get
      Return Me.m_Name
    End Get
    Set(ByVal value As String)
      Me.m_Name = value
    End Set
  End Property

  ''' <summary>
  ''' Default NickName of the component instance
  ''' </summary>
  Public Overridable Property NickName As String Implements IEH_InstanceDescription.NickName
    Get
      Return Me.m_NickName
    End Get
    Set(ByVal value As String)
      Me.m_NickName = value
    End Set
  End Property

  Public Overridable Property Description As String Implements IEH_InstanceDescription.Description
    Get
      Return Me.m_Description
    End Get
    Set(ByVal value As String)
      Me.m_Description = value
    End Set
  End Property

  ''' <summary>
  ''' [READONLY] Tooltip information
  ''' </summary>
  Public Overridable ReadOnly Property InstanceDescription As String
    Get
      ' Reads through the overridable Description, so an override of Description also changes this
      ' value.
      Return Description
    End Get
  End Property

  ''' <summary>
  ''' [READONLY] Category information
  ''' </summary>
  Public Overridable ReadOnly Property Category As String Implements IEH_InstanceDescription.Category
    Get
      Return m_Category
    End Get
  End Property

  ''' <summary>
  ''' [READONLY] Sub-Category information
  ''' </summary>
  Public Overridable ReadOnly Property SubCategory As String Implements IEH_InstanceDescription.SubCategory
    Get
      Return m_SubCategory
    End Get
  End Property

  Public ReadOnly Property HasCategory As Boolean
    Get
      Return Not String.IsNullOrEmpty(m_Category)
    End Get
  End Property

  Public ReadOnly Property HasSubCategory As Boolean
    Get
      Return Not String.IsNullOrEmpty(m_SubCategory)
    End Get
  End Property

#End Region

#Region "UUID"
  Public Sub NewInstanceGuid() Implements IEH_InstanceDescription.NewInstanceGuid
    m_UUID = GUID.NewGuid()
  End Sub

  Public Sub NewInstanceGuid(ByVal UUID As GUID) Implements IEH_InstanceDescription.NewInstanceGuid
    m_UUID = UUID
  End Sub

  Public ReadOnly Property InstanceGuid As System.Guid Implements IEH_InstanceDescription.InstanceGuid
    Get
      Return m_UUID
    End Get
  End Property
#End Region

#Region "IO"
  ''' <summary>
  ''' Only NickName and InstanceGuid are written, so the name, description and categories are not
  ''' persisted.
  ''' </summary>
  Public Overridable Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    writer.SetString("NickName", Me.NickName)
    writer.SetGuid("InstanceGuid", Me.InstanceGuid)

    Return True
  End Function
  Public Overridable Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
    Me.NickName = reader.GetString("NickName")
    ' Uses the overload that takes a GUID, so the stored value replaces the one generated at
    ' construction.
    Me.NewInstanceGuid(reader.GetGuid("InstanceGuid"))
    Return True
  End Function
#End Region
End Class
End Namespace
