Imports GH_IO
Imports GH_IO.Serialization
Imports System.ComponentModel

Namespace Grasshopper.Kernel
    Public Class GH_Author
        Implements GH_ISerializable
        Implements IGH_Author

#Region "Members"
        ''' <summary>
        ''' The backing fields start as Nothing with the parameterless constructor; Clear and Write
        ''' turn them into empty strings.
        ''' </summary>
        Private _Name As String
        Private _EMail As String
        Private _Phone As String
        Private _Company As String
        Private _Address As String
        Private _Website As String
        Private _Copyright As String
#End Region

#Region "Explicit IGH_Author Interface"

        ''' <summary>
        ''' The explicit interface members are private and hidden from editor browsing; each simply
        ''' forwards to the matching public property.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Address As String Implements IGH_Author.Address
            Get
                Return Address
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Company As String Implements IGH_Author.Company
            Get
                Return Company
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Copyright As String Implements IGH_Author.Copyright
            Get
                Return Copyright
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Email As String Implements IGH_Author.Email
            Get
                Return EMail
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Name As String Implements IGH_Author.Name
            Get
                Return Name
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Phone As String Implements IGH_Author.Phone
            Get
                Return Phone
            End Get
        End Property
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private ReadOnly Property IGH_Author_Website As String Implements IGH_Author.Website
            Get
                Return Website
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' All fields stay Nothing; IsEmpty still reports True because it treats Nothing like an
        ''' empty string.
        ''' </summary>
        Public Sub New()
            'Do nothing constructor
        End Sub
        Public Sub New(other As IGH_Author)
            ' A Nothing source produces empty strings rather than Nothing fields.
            If (other Is Nothing) Then
                Clear()
            Else
                Me.Name = other.Name
                Me.EMail = other.Email
                Me.Phone = other.Phone
                Me.Company = other.Company
                Me.Address = other.Address
                Me.Website = other.Website
                Me.Copyright = other.Copyright
            End If
        End Sub

#End Region

#Region "Properties"
        Public Property Name As String
            Get
                ' Assigning to the property name sets its return value, a Visual Basic idiom used
                ' by every getter here.
                Name = _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property
        Public Property EMail As String
            Get
                EMail = _EMail
            End Get
            Set(value As String)
                _EMail = value
            End Set
        End Property
        Public Property Phone As String
            Get
                Phone = _Phone
            End Get
            Set(value As String)
                _Phone = value
            End Set
        End Property
        Public Property Company As String
            Get
                Company = _Company
            End Get
            Set(value As String)
                _Company = value
            End Set
        End Property
        Public Property Address As String
            Get
                Address = _Address
            End Get
            Set(value As String)
                _Address = value
            End Set
        End Property
        Public Property Website As String
            Get
                Website = _Website
            End Get
            Set(value As String)
                _Website = value
            End Set
        End Property
        Public Property Copyright As String
            Get
                Copyright = _Copyright
            End Get
            Set(value As String)
                _Copyright = value
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGH_Author.IsEmpty
            Get
                ' A single non-empty field makes the result False. For example, with only Website
                ' set, IsEmpty is False.
                If String.IsNullOrEmpty(Me.Name) AndAlso
                   String.IsNullOrEmpty(Me.EMail) AndAlso
                   String.IsNullOrEmpty(Me.Phone) AndAlso
                   String.IsNullOrEmpty(Me.Company) AndAlso
                   String.IsNullOrEmpty(Me.Address) AndAlso
                   String.IsNullOrEmpty(Me.Website) AndAlso
                   String.IsNullOrEmpty(Me.Copyright) Then
                    IsEmpty = True
                Else
                    IsEmpty = False
                End If
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Sets empty strings, not Nothing, so IsEmpty is True afterwards and Write's null checks
        ''' find nothing to replace.
        ''' </summary>
        Public Sub Clear()
            Name = String.Empty
            Company = String.Empty
            Copyright = String.Empty
            Address = String.Empty
            Website = String.Empty
            EMail = String.Empty
            Phone = String.Empty
        End Sub
#End Region

#Region "Serialization"
        Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            ' Write changes the object itself: Nothing fields become empty strings, so the Length
            ' checks below cannot fail on Nothing.
            If (Name Is Nothing) Then
                Me.Name = String.Empty
            End If
            If (EMail Is Nothing) Then
                Me.EMail = String.Empty
            End If
            If (Phone Is Nothing) Then
                Me.Phone = String.Empty
            End If
            If (Company Is Nothing) Then
                Me.Company = String.Empty
            End If
            If (Address Is Nothing) Then
                Me.Address = String.Empty
            End If
            If (Website Is Nothing) Then
                Me.Website = String.Empty
            End If
            If (Copyright Is Nothing) Then
                Me.Copyright = String.Empty
            End If

            If (Me.Name.Length > 0) Then writer.SetString("Name", Me.Name)
            If (Me.EMail.Length > 0) Then writer.SetString("EMail", Me.EMail)
            If (Me.Phone.Length > 0) Then writer.SetString("Phone", Me.Phone)
            If (Me.Company.Length > 0) Then writer.SetString("Company", Me.Company)
            If (Me.Address.Length > 0) Then writer.SetString("Address", Me.Address)
            If (Me.Website.Length > 0) Then writer.SetString("Website", Me.Website)
            If (Me.Copyright.Length > 0) Then writer.SetString("Copyright", Me.Copyright)

            ' Always reports success; failures in the writer are not checked here.
            Return True
        End Function

        Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            ' Clearing first means any key absent from the archive ends up as an empty string
            ' instead of keeping an earlier value. Together with Write leaving out empty fields,
            ' this lets empty fields round-trip as empty.
            Me.Clear()
            ' The key names must match those used in Write exactly, including the capitalisation
            ' of "EMail".
            If (reader.ItemExists("Name")) Then Me.Name = reader.GetString("Name")
            If (reader.ItemExists("EMail")) Then Me.EMail = reader.GetString("EMail")
            If (reader.ItemExists("Phone")) Then Me.Phone = reader.GetString("Phone")
            If (reader.ItemExists("Company")) Then Me.Company = reader.GetString("Company")
            If (reader.ItemExists("Address")) Then Me.Address = reader.GetString("Address")
            If (reader.ItemExists("Website")) Then Me.Website = reader.GetString("Website")
            If (reader.ItemExists("Copyright")) Then Me.Copyright = reader.GetString("Copyright")
            Return True
        End Function
#End Region

    End Class
End Namespace
