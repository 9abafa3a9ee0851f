' Stores the descriptive strings, optional keyword list and instance Guid of an object, and
' serializes them through GH_IO in two pairs: Write/Read cover name, nickname, description and
' Guid, while WriteFull/ReadFull add category and subcategory. Each instance starts with a fresh
' random Guid that constructors and CopyFrom leave alone; only NewInstanceGuid, which both Read
' methods call, replaces it. A category of "Math" is rewritten to "Maths" by the five-argument
' constructor and the Category setter.
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents a manifest of object properties used to describe that object.
  ''' </summary>
  Public Class GH_InstanceDescription
    Implements IGH_InstanceDescription

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance definition.
    ''' </summary>
    Public Sub New()
      ' Strings start empty rather than Nothing; m_keywords stays Nothing, and m_id already holds
      ' a new Guid from its field initializer.
      m_name = String.Empty
      m_nickname = String.Empty
      m_description = String.Empty
      m_category = String.Empty
      m_subcategory = String.Empty
    End Sub

    ''' <summary>
    ''' Initializes a new instance definition.
    ''' </summary>
    ''' <param name="name">Instance name.</param>
    ''' <param name="nickName">Instance nick name.</param>
    ''' <param name="description">Instance long description.</param>
    ''' <param name="category">Instance category.</param>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub New(ByVal name As String, ByVal nickName As String, ByVal description As String, ByVal category As String)
      m_name = name
      m_nickname = nickName
      m_description = description
      ' A dotted path is split into category and subcategory, e.g. "Params.Geometry" gives
      ' "Params" and "Geometry"; a path without a dot leaves the subcategory Nothing.
      SetCategory(category)
    End Sub

    ''' <summary>
    ''' Initializes a new instance definition.
    ''' </summary>
    ''' <param name="name">Instance name.</param>
    ''' <param name="nickName">Instance nick name.</param>
    ''' <param name="description">Instance long description.</param>
    ''' <param name="category">Instance category.</param>
    ''' <param name="subCategory">Instance sub category.</param>
    Public Sub New(ByVal name As String, ByVal nickName As String, ByVal description As String, ByVal category As String, ByVal subCategory As String)
      m_name = name
      m_nickname = nickName
      m_description = description
      ' Only a category equal to "Math" is renamed; the field is assigned directly, bypassing the
      ' overridable Category setter.
      If category = "Math" Then category = "Maths"
      m_category = category
      m_subcategory = subCategory
    End Sub

    ''' <summary>
    ''' Initializes a new instance definition.
    ''' </summary>
    ''' <param name="other">Instance definition to copy.</param>
    Public Sub New(ByVal other As IGH_InstanceDescription)
      ' Copies the other description's fields but not its InstanceGuid, so the copy keeps its own
      ' newly generated Guid.
      CopyFrom(other)
    End Sub
#End Region

#Region " Member Variables "
    Private m_name As String
    Private m_nickname As String
    Private m_description As String

    Private m_keywords As String()
    Private m_category As String
    Private m_subcategory As String
    ''' <summary>
    ''' Every instance gets its own random Guid from this initializer before the constructor body's
    ''' own statements run.
    ''' </summary>
    Private m_id As Guid = Guid.NewGuid()
#End Region

#Region " Implementation of IGH_InstanceDescription "
    ''' <summary>
    ''' Splits on Delimiter, dropping empty pieces, and keeps the first piece as category and the
    ''' second, if any, as subcategory; further pieces are ignored, and with a single piece the
    ''' subcategory keeps its previous value. E.g. "Maths..Vector.Field" gives "Maths" and "Vector".
    ''' A CategoryPath of Nothing throws, and one made only of delimiters, such as ".", is stored
    ''' whole with subcategory Nothing.
    ''' </summary>
    Friend Sub SetCategory(ByVal CategoryPath As String, Optional ByVal Delimiter As Char = "."c)
      Dim components As String() = CategoryPath.Split({Delimiter}, StringSplitOptions.RemoveEmptyEntries)

      If components Is Nothing OrElse components.Length = 0 Then
        m_category = CategoryPath
        m_subcategory = Nothing
      Else
        m_category = components(0)
        If components.Length > 1 Then m_subcategory = components(1)
      End If
    End Sub

    Public Sub CopyFrom(ByVal other As IGH_InstanceDescription)
      'Return to original defaults.
      If (other Is Nothing) Then
        m_name = String.Empty
        m_nickname = String.Empty
        m_description = String.Empty

        m_category = String.Empty
        m_subcategory = String.Empty
        ' Unlike the default constructor, this also clears any keywords; m_id is left unchanged.
        m_keywords = Nothing
        Return
      End If

      ' Values are read through the source's interface properties but assigned to fields directly,
      ' so this class's overridable setters and the Math rename are not applied.
      m_name = other.Name
      m_nickname = other.NickName
      m_description = other.Description
      m_category = other.Category
      m_subcategory = other.SubCategory

      ' Null or empty keywords are dropped; when none remain, or other has no keywords, m_keywords
      ' keeps whatever it held before.
      Dim keys = other.Keywords
      If keys IsNot Nothing Then
        Dim sane = New List(Of String)()
        For Each key As String In keys
          If Not String.IsNullOrEmpty(key) Then
            sane.Add(key)
          End If
        Next key

        If sane.Count > 0 Then
          m_keywords = sane.ToArray()
        End If
      End If
    End Sub

    Public Overridable Property [Name] As String Implements IGH_InstanceDescription.Name
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_name
      End Get
      <System.Diagnostics.DebuggerStepThrough> Set(ByVal Value As String)
        m_name = Value
      End Set
    End Property

    Public Overridable Property NickName As String Implements IGH_InstanceDescription.NickName
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_nickname
      End Get
      <System.Diagnostics.DebuggerStepThrough> Set(ByVal Value As String)
        m_nickname = Value
      End Set
    End Property

    Public Overridable Property Description As String Implements IGH_InstanceDescription.Description
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_description
      End Get
      <System.Diagnostics.DebuggerStepThrough> Set(ByVal Value As String)
        m_description = Value
      End Set
    End Property

    ''' <summary>
    ''' Returns the overridable Description property, so an override of Description is reflected
    ''' here too.
    ''' </summary>
    Public Overridable ReadOnly Property InstanceDescription As String Implements IGH_InstanceDescription.InstanceDescription
      <System.Diagnostics.DebuggerStepThrough> Get
        Return Description
      End Get
    End Property

    Public Overridable ReadOnly Property Keywords As IEnumerable(Of String) Implements IGH_InstanceDescription.Keywords
      <System.Diagnostics.DebuggerStepThrough> Get
        ' Returns the stored array itself, or Nothing when no keywords were set.
        Return m_keywords
      End Get
    End Property

    Public Overridable Property Category As String Implements IGH_InstanceDescription.Category
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_category
      End Get
      <System.Diagnostics.DebuggerStepThrough> Set(ByVal Value As String)
        ' A "Math" value becomes "Maths"; any other value, including Nothing, is stored unchanged.
        If Value = "Math" Then Value = "Maths"
        m_category = Value
      End Set
    End Property

    Public Overridable Property SubCategory As String Implements IGH_InstanceDescription.SubCategory
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_subcategory
      End Get
      <System.Diagnostics.DebuggerStepThrough> Set(ByVal Value As String)
        m_subcategory = Value
      End Set
    End Property

    ''' <summary>
    ''' False for both Nothing and an empty string; a whitespace-only value counts as a category.
    ''' </summary>
    Public ReadOnly Property HasCategory As Boolean Implements IGH_InstanceDescription.HasCategory
      <System.Diagnostics.DebuggerStepThrough> Get
        If (m_category Is Nothing) Then Return False
        If (m_category.Length = 0) Then Return False
        Return True
      End Get
    End Property

    Public ReadOnly Property HasSubCategory As Boolean Implements IGH_InstanceDescription.HasSubCategory
      <System.Diagnostics.DebuggerStepThrough> Get
        If (m_subcategory Is Nothing) Then Return False
        If (m_subcategory.Length = 0) Then Return False
        Return True
      End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough>
    Public Sub NewInstanceGuid() Implements IGH_InstanceDescription.NewInstanceGuid
      m_id = Guid.NewGuid()
    End Sub

    <System.Diagnostics.DebuggerStepThrough>
    Public Sub NewInstanceGuid(UUID As System.Guid) Implements IGH_InstanceDescription.NewInstanceGuid
      ' Any Guid, Guid.Empty included, is stored as given.
      m_id = UUID
    End Sub

    Public ReadOnly Property InstanceGuid As Guid Implements IGH_InstanceDescription.InstanceGuid
      <System.Diagnostics.DebuggerStepThrough> Get
        Return m_id
      End Get
    End Property
#End Region

#Region " Reading and Writing "
    ''' <summary>
    ''' Basic writing method, only to be used in internal Grasshopper scopes.
    ''' </summary>
    Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Values go through the overridable properties, while Read assigns fields directly, so a
      ' subclass overriding a setter is bypassed on reading.
      writer.SetString("Name", Name)
      writer.SetString("NickName", NickName)
      writer.SetString("Description", Description)

      writer.SetGuid("InstanceGuid", InstanceGuid)
      Return True
    End Function

    ''' <summary>
    ''' Basic reading method, only to be used in internal Grasshopper scopes.
    ''' </summary>
    Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Reads only what Write stores; Category and SubCategory in the archive are not read here
      ' and keep their current values.
      reader.TryGetString("Name", m_name)
      reader.TryGetString("NickName", m_nickname)
      reader.TryGetString("Description", m_description)

      If reader.ItemExists("InstanceGuid") Then 'Early Grasshopper 1.0 did not serialize the InstanceGuid
        NewInstanceGuid(reader.GetGuid("InstanceGuid"))
      Else 'During Deserialization, we will assign new guids to absent items. 
        NewInstanceGuid(Guid.NewGuid())
      End If

      Return True
    End Function

    ''' <summary>
    ''' Basic writing method, to be used by Gh_Component code.
    ''' </summary>
    Public Overridable Function WriteFull(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetString("Name", Name)
      writer.SetString("NickName", NickName)
      writer.SetString("Category", Category)
      writer.SetString("SubCategory", SubCategory)
      writer.SetString("Description", Description)
      writer.SetGuid("InstanceGuid", InstanceGuid)
      Return True
    End Function

    ''' <summary>
    ''' Basic reading method, to be used by Gh_Component code.
    ''' </summary>
    Public Overridable Function ReadFull(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      reader.TryGetString("Name", m_name)
      reader.TryGetString("NickName", m_nickname)
      reader.TryGetString("Description", m_description)
      reader.TryGetString("Category", m_category)
      reader.TryGetString("SubCategory", m_subcategory)
      ' Unlike Read, there is no presence check: InstanceGuid is expected here because WriteFull
      ' always writes it.
      NewInstanceGuid(reader.GetGuid("InstanceGuid"))
      Return True
    End Function
#End Region

  End Class
End Namespace
