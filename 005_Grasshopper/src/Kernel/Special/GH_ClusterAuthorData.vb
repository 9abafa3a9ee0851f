Imports Grasshopper.Kernel
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Class GH_ClusterAuthorData
    Implements GH_ISerializable
    Sub New()

    End Sub
    ''' <summary>
    ''' Copies the raw backing fields, so a Nothing field stays Nothing and still reads as empty.
    ''' </summary>
    Sub New(other As GH_ClusterAuthorData)
      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      Else
        m_name = other.m_name
        m_company = other.m_company
        m_contact = other.m_contact
        m_copyright = other.m_copyright
      End If
    End Sub

    Public Property Name As String
      Get
        If m_name Is Nothing Then Return String.Empty
        Return m_name
      End Get
      Set(value As String)
        m_name = value
      End Set
    End Property
    Private m_name As String

    Public Property Company As String
      Get
        If m_company Is Nothing Then Return String.Empty
        Return m_company
      End Get
      Set(value As String)
        m_company = value
      End Set
    End Property
    Private m_company As String

    Public Property Contact As String
      Get
        If m_contact Is Nothing Then Return String.Empty
        Return m_contact
      End Get
      Set(value As String)
        m_contact = value
      End Set
    End Property
    Private m_contact As String

    Public Property Copyright As String
      Get
        If m_copyright Is Nothing Then Return String.Empty
        Return m_copyright
      End Get
      Set(value As String)
        m_copyright = value
      End Set
    End Property
    Private m_copyright As String

    ''' <summary>
    ''' True only when all four fields are empty or Nothing.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
      Get
        Return (Name.Length + Company.Length + Contact.Length + Copyright.Length) = 0
      End Get
    End Property

    ''' <summary>
    ''' Sets the fields to Nothing, which the getters then report as empty strings.
    ''' </summary>
    Public Sub Clear()
      Name = Nothing
      Company = Nothing
      Contact = Nothing
      Copyright = Nothing
    End Sub

    ''' <summary>
    ''' Empty fields are left out of the archive; Read then sees no item for them and keeps them
    ''' cleared.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      If Name.Length > 0 Then writer.SetString("Name", Name)
      If Company.Length > 0 Then writer.SetString("Company", Company)
      If Contact.Length > 0 Then writer.SetString("Contact", Contact)
      If Copyright.Length > 0 Then writer.SetString("Copyright", Copyright)
      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Clear()
      If reader.ItemExists("Name") Then Name = reader.GetString("Name")
      If reader.ItemExists("Company") Then Company = reader.GetString("Company")
      If reader.ItemExists("Contact") Then Contact = reader.GetString("Contact")
      If reader.ItemExists("Copyright") Then Copyright = reader.GetString("Copyright")

      Return True
    End Function
  End Class
End Namespace
