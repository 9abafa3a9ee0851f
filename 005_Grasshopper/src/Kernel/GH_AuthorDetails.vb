Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Identifies contact details on an author, company or other relevant source.
  ''' </summary>
  Public Class GH_AuthorDetails
    Implements GH_ISerializable

#Region "members"
    ''' <summary>
    ''' Every field starts as String.Empty, and each setter turns Nothing into String.Empty, so no
    ''' field is ever Nothing and IsEmpty and Write can call Length without a null check.
    ''' </summary>
    Private m_name As String = String.Empty
    Private m_email As String = String.Empty
    Private m_phone As String = String.Empty
    Private m_company As String = String.Empty
    Private m_address As String = String.Empty
    Private m_website As String = String.Empty
    Private m_copyright As String = String.Empty
#End Region

    ''' <summary>
    ''' Initializes a new <see cref="GH_AuthorDetails"/>.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new <see cref="GH_AuthorDetails"/> from information from another <see cref="GH_AuthorDetails"/>.
    ''' </summary>
    Public Sub New(ByVal other As GH_AuthorDetails)
      ' Strings are immutable, so sharing the references with other still leaves the two instances
      ' independent.
      If other Is Nothing Then Throw New ArgumentNullException("other")

      m_name = other.m_name
      m_email = other.m_email
      m_phone = other.m_phone
      m_company = other.m_company
      m_address = other.m_address
      m_website = other.m_website
      m_copyright = other.m_copyright
    End Sub

    ''' <summary>
    ''' Gets or sets the author's name.
    ''' </summary>
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        ' Nothing is stored as an empty string to keep every field non-null.
        If value Is Nothing Then value = String.Empty
        m_name = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's e-mail.
    ''' </summary>
    Public Property EMail() As String
      Get
        Return m_email
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_email = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's phone number.
    ''' </summary>
    Public Property Phone() As String
      Get
        Return m_phone
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_phone = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's company.
    ''' </summary>
    Public Property Company() As String
      Get
        Return m_company
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_company = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's company's address.
    ''' </summary>
    Public Property Address() As String
      Get
        Return m_address
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_address = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's company's web address.
    ''' </summary>
    Public Property Website() As String
      Get
        Return m_website
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_website = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the author's copyright information.
    ''' </summary>
    Public Property Copyright() As String
      Get
        Return m_copyright
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_copyright = value
      End Set
    End Property

    ''' <summary>
    ''' Returns true if all of this contact's details are blank.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
      Get
        ' Lengths are never negative, so the sum is zero only when all seven fields are blank.
        Return Name.Length + Company.Length + Copyright.Length + Address.Length + Website.Length + EMail.Length + Phone.Length = 0
      End Get
    End Property

    ''' <summary>
    ''' Void every piece of contact information.
    ''' </summary>
    Public Sub Clear()
      m_name = String.Empty
      m_company = String.Empty
      m_copyright = String.Empty
      m_address = String.Empty
      m_website = String.Empty
      m_email = String.Empty
      m_phone = String.Empty
    End Sub

    ''' <summary>
    ''' Serialization
    ''' </summary>
    ''' <param name="writer">Serialization writer.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      ' Blank fields are left out of the document. Read leaves a missing item blank, so an omitted
      ' field and an empty one read back the same way.
      If Name.Length > 0 Then writer.SetString("Name", Name)
      If EMail.Length > 0 Then writer.SetString("EMail", EMail)
      If Phone.Length > 0 Then writer.SetString("Phone", Phone)
      If Company.Length > 0 Then writer.SetString("Company", Company)
      If Address.Length > 0 Then writer.SetString("Address", Address)
      If Website.Length > 0 Then writer.SetString("Website", Website)
      If Copyright.Length > 0 Then writer.SetString("Copyright", Copyright)

      ' No path here reports failure.
      Return True
    End Function

    ''' <summary>
    ''' Deserialization
    ''' </summary>
    ''' <param name="reader">Serialization reader.</param>
    ''' <returns>True on succes, false on failure.</returns>
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' Clearing first stops fields that are absent from the document from keeping their earlier
      ' values. Without it, a partial record would merge with old data.
      Clear()

      ' Values pass through the property setters, so a Nothing read from the document is stored as
      ' String.Empty.
      If reader.ItemExists("Name") Then Name = reader.GetString("Name")
      If reader.ItemExists("EMail") Then EMail = reader.GetString("EMail")
      If reader.ItemExists("Phone") Then Phone = reader.GetString("Phone")
      If reader.ItemExists("Company") Then Company = reader.GetString("Company")
      If reader.ItemExists("Address") Then Address = reader.GetString("Address")
      If reader.ItemExists("Website") Then Website = reader.GetString("Website")
      If reader.ItemExists("Copyright") Then Copyright = reader.GetString("Copyright")

      Return True
    End Function
  End Class
End Namespace
