Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' A base-class useful for Goo that represent Rhino Model Content like Blocks, Views, ... base Rhino object tables.
  ''' Currently, GH_ModelContent derives from GH_ModelData and inherits all properties, etc. from GH_ModelData.
  ''' Each Goo also needs an Attributes class that derives from GH_ModelContent.Attributes.
  ''' </summary>
  <DebuggerDisplay("{" & NameOf(TooltipString) & "()}")>
  <TypeName("Model Content")>
  <TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelContent
    Inherits GH_ModelData
    Implements IGH_ReferencedData, IGH_ModelContent, IGH_InternaliseAwareData

#Region "statics"
    ''' <summary>
    ''' We restrict the layer name separator to "::"
    ''' </summary>
    Public Shared ReadOnly Property NamePathSeparator As String
      Get
        Return ModelComponent.NamePathSeparator
      End Get
    End Property
    Public Shared ReadOnly Property NamePathSeparators As String()
      Get
        Return ModelComponent.NamePathSeparators
      End Get
    End Property

#End Region

#Region "Commons"
    Public Function ToAttributes() As Attributes
      Return Attribs
    End Function
#End Region

#Region "TooldTip & ToString & Details"

    Public Overrides Function TooltipString() As String
      Dim v As String = ""
      ' For example "Path: A::B: Name". A blank path and blank name give an empty string.
      v += CStr(If(Not String.IsNullOrWhiteSpace(Path), $"Path: {Path}", ""))
      v += CStr(If(Not String.IsNullOrWhiteSpace(Name), $": {Name}", ""))
      Return v
    End Function
    Public Overrides Function ToDetails() As String
      Dim r = ""
      Dim v As String
      v = CStr(If(Not String.IsNullOrWhiteSpace(Path), $"{Path}", ""))
      v += CStr(If(Not String.IsNullOrWhiteSpace(Name), $": {Name}", ""))
      r += v

      ' IsReferencedData is read-only and starts False, and nothing shown sets it, so this line
      ' reads "✖NOT ref'd".
      v = CStr(If(IsReferencedData, $"✔Ref'd", "✖NOT ref'd"))
      r += PrefixDetailLine(v)

      v = CStr(If(Not String.IsNullOrWhiteSpace(Notes), $"{Notes}", ""))
      r += PrefixDetailLine(v)

      v = CStr(If(Not String.IsNullOrWhiteSpace(Tags), $"{Tags}", ""))
      r += PrefixDetailLine(v)
      Return r
    End Function
    Public Overrides Function ToString() As String
      Return $"{NameOf(GH_ModelContent)}: {Path}"
    End Function
#End Region

    Private _attribs As Attributes
    ''' <summary>
    ''' The model attributes represented by this goo
    ''' </summary>
    Protected Property Attribs As Attributes
      Get
        Return _attribs
      End Get
      Set(value As Attributes)
        _attribs = value
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Name comes from Attribs, so content without attributes is never valid.
        Return MyBase.IsValid AndAlso
          Not String.IsNullOrWhiteSpace(Name)
      End Get
    End Property

    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim w = MyBase.IsValidWhyNot
        If Not String.IsNullOrWhiteSpace(w) Then Return w
        If String.IsNullOrWhiteSpace(Name) Then Return $"Invalid {NameOf(Name)}"
        ' Nothing here means valid.
        Return Nothing
      End Get
    End Property
#Region "Referenced Data (Document/DB/SQLite, ...)"
    ''' <summary>
    ''' If set to False, then since all our GH_ModelContent derived data comes only from within Rhino, we never have to internalise and can never
    ''' register our UnLoadData functions.
    ''' </summary>
    Protected ReadOnly Property IsReferencedData As Boolean = False Implements IGH_ReferencedData.IsReferencedData
    Protected Property IsReferencedDataLoaded As Boolean

    Protected Overridable Function LoadReferencedData() As Boolean Implements IGH_ReferencedData.LoadReferencedData
      Return False
    End Function
    ''' <summary>
    ''' Clean up possible resources
    ''' </summary>
    Protected Overridable Sub UnloadReferencedData() Implements IGH_ReferencedData.UnloadReferencedData
    End Sub
#End Region

#Region "Properties"
    Protected Overridable Property ReferenceID As Guid Implements IGH_ReferencedData.ReferenceID
    Public ReadOnly Property Id As Guid?
      Get
        Return Attribs?.Id
      End Get
    End Property
    Public ReadOnly Property FullName As String
      Get
        Return Attribs?.FullName
      End Get
    End Property
    <HiddenProperty>
    Public ReadOnly Property ParentName As String
      Get
        Return Attribs?.ParentName
      End Get
    End Property
    Public Overrides ReadOnly Property Name As String
      Get
        Return Attribs?.Name
      End Get
    End Property
    Public ReadOnly Property Notes As String
      Get
        Return Attribs?.Notes
      End Get
    End Property
    Public ReadOnly Property Tags As String
      Get
        Return Attribs?.Tags
      End Get
    End Property

#End Region

#Region "Comparisons: Overrides, Equals, =, and GetHashCode"
    Public Overrides Function GetHashCode() As Integer
      ' Content without attributes hashes to 0. Otherwise the hash comes from the attributes,
      ' which hash their ToString text.
      If Attribs Is Nothing Then Return 0
      Return Attribs.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      If TypeOf other Is GH_ModelContent Then
        Return Equals(CType(other, GH_ModelContent))
      End If
      Return False
    End Function

    Public Overloads Function Equals(other As GH_ModelContent) As Boolean
      If other Is Nothing Then
        Return False
      End If
      If ReferenceEquals(Me, other) Then
        Return True
      End If
      ' Content of different types is never equal, in any build.
      If Me.GetType() IsNot other.GetType() Then Return False
      ' Object.Equals treats two Nothing attributes as equal.
      Return Object.Equals(Attribs, other.Attribs)
    End Function

#End Region

#Region "casting"
    ''' <remarks>
    ''' Should be overriden by derived classes to, for example, extract information from layer or instance definition names. 
    ''' Implementations can assume that CastFrom has already been called as well as a CastTo(out GH_ModelContent). 
    ''' Implementations should call their base member first then set their own properties and then CastTo 'target' if it's "set".
    ''' </remarks>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
    ''' <remarks>
    ''' Since no exact cast happened, we should try to cast to our Attributes type.
    ''' </remarks>
    Protected Overrides Function CastFrom(source As Object) As Boolean

      ' Asks the enabler for attributes at indices 0 through 8 and stops at the first one that is
      ' not Nothing. Attribs changes only when something is found.
      Dim i = 0
      Dim attc = 0
      Dim attr As Attributes
      Do
        attr = TryCast(ModelContentEnabler.GetAttributesFrom(source, i), Attributes)
        If attr IsNot Nothing Then
          Attribs = attr
        End If
        i += 1
        attc += CInt((CInt(If(attr IsNot Nothing, 1, 0))))
      Loop While attc <= 0 AndAlso i < 9 'We use less than /// 9 /// arbitrarily ; just too not overboard.
      Return attr IsNot Nothing
    End Function
#End Region

#Region "Serialization"

    Protected Overrides Function Write(writer As GH_IWriter) As Boolean
      If Attribs IsNot Nothing Then Attribs.Write(writer.CreateChunk(NameOf(Attribs)))
      Return MyBase.Write(writer)
    End Function

    Protected Overrides Function Read(reader As GH_IReader) As Boolean
      If MyBase.Read(reader) Then
        ' Fails unless the base read succeeds and an Attributes archive can be read under the
        ' "Attribs" key.
        If Not reader.TryGetArchivable(Of Attributes)(NameOf(Attribs), Attribs) Then
          Return False
        End If
        Return True
      End If
      Return False
    End Function


#End Region

#Region "Internalise/Externalize Data"

    ''' <remarks>
    ''' This is mostly not intended to be called directly but rather indirectly when necessary. This is left public
    ''' just in case someone actually needs to call it.
    ''' </remarks>
    Protected Function InternaliseData() As Boolean Implements IGH_InternaliseAwareData.InternaliseData
      ' Internalising is not supported, so this always returns False.
      Return False 'It is a no-op and we are telling the user
    End Function

#End Region

#Region "Constructors (must be scoped protected for copying, etc.)"
    Protected Sub New()
      MyBase.New()
      _attribs = Nothing
    End Sub
#End Region


    ''' <summary>
    ''' This describes attributes for any object deriving from <see cref="GH_ModelContent"></see>. The generic
    ''' context was not used since nothing prevents Goo and Attributes both expecting to pair to the same
    ''' Rhino object table. In other words, we could have GH_BlockDef and GH_Block both deriving from 
    ''' <see cref="GH_ModelContent"></see> both deriving respectively from Attributes and Attribute both
    ''' deriving from <see cref="GH_ModelContent.Attributes"></see>.
    ''' </summary>
    Public MustInherit Class Attributes
      Inherits GH_ModelData.Attributes
      Protected Sub New()
      End Sub

#Region "Commons"
      Public Property Id As Guid?
      Public Property FullName As String
      Public Property ParentName As String
      Public Property Name As String
      Public Property Notes As String
      Public Property Tags As String

#End Region

#Region "ToString"
      Public Overrides Function ToString() As String
        ' Example: "GH_ModelContent: Layer::Sub". Equality and hashing depend on this text alone,
        ' so attributes with the same FullName but different Ids compare equal.
        Return $"{GetType(GH_ModelContent).Name}: {If(FullName, "")}"
      End Function
#End Region

#Region "Comparison: GetHashCode, Equals, Overloads Equals"
      Public Overrides Function GetHashCode() As Integer
        Return ToString.GetHashCode()
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return If(other Is Nothing OrElse TypeOf [other] IsNot Attributes, False, Equals(CType([other], Attributes)))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        Return If(other Is Nothing, False, If(ReferenceEquals(Me, other), True, ToString = other.ToString))
      End Function
#End Region

#Region "Serialization"
      ''' <remarks>
      ''' To aid in refactoring, we inject a functionality that at a glance is a bit convoluted but will help, in my opinion. Basically, the
      ''' base-class will implement write and call a specialized write(BaseClassWriter). This base-class's write is sealed so only the 
      ''' specialized base-class write method is override-able by further derived classes. In effect, this always appends to the passed in
      ''' writer as it expects base classes to have already written their data first (it's done in this order for the read section as well).
      ''' </remarks>
      Protected Friend NotOverridable Overrides Function Write(writer As GH_IWriter) As Boolean
        ' WriteData runs first. If it returns False the base write is skipped.
        Return WriteData(writer) AndAlso MyBase.Write(writer)
      End Function

      Protected Overridable Function WriteData(writer As GH_IWriter) As Boolean
        ' Keys use the type name of Attributes, not the runtime type, so every subclass writes
        ' these same six keys. A missing Id is written as the empty Guid.
        writer.SetString($"{GetType(Attributes).ToString}_Id", If(Id?.ToString(), Guid.Empty.ToString()))
        writer.SetString($"{GetType(Attributes).ToString}_FullName", If(FullName, String.Empty))
        writer.SetString($"{GetType(Attributes).ToString}_ParentName", If(ParentName, String.Empty))
        writer.SetString($"{GetType(Attributes).ToString}_Name", If(Name, String.Empty))
        writer.SetString($"{GetType(Attributes).ToString}_Notes", If(Notes, String.Empty))
        writer.SetString($"{GetType(Attributes).ToString}_Tags", If(Tags, String.Empty))
        Return True
      End Function

      Protected Friend NotOverridable Overrides Function Read(reader As GH_IReader) As Boolean
        ' Mirrors Write. ReadData runs first and the base read is skipped if it fails.
        Return ReadData(reader) AndAlso MyBase.Read(reader)
      End Function

      ''' <remarks>
      ''' This is expecte by inheritors of this class to be overriden as they should call
      ''' their base class first and then process/read the remainder.
      ''' </remarks>
      Protected Overridable Function ReadData(reader As GH_IReader) As Boolean
        Dim s As String
        reader.TryGetString($"{GetType(Attributes).ToString}_Id", s)
        Dim id As Guid
        ' If the id is missing or cannot be parsed, TryParse leaves Guid.Empty, so Id is never
        ' Nothing after a read.
        Guid.TryParse(s, id)
        Me.Id = id
        reader.TryGetString($"{GetType(Attributes).ToString}_FullName", s) : Me.FullName = s
        reader.TryGetString($"{GetType(Attributes).ToString}_ParentName", s) : Me.ParentName = s
        reader.TryGetString($"{GetType(Attributes).ToString}_Name", s) : Me.Name = s
        reader.TryGetString($"{GetType(Attributes).ToString}_Notes", s) : Me.Notes = s
        reader.TryGetString($"{GetType(Attributes).ToString}_Tags", s) : Me.Tags = s
        Return True
      End Function

#End Region

    End Class

#Region "ModelContentEnabler"
    Friend Class ModelContentEnabler(Of TModelContent As {GH_ModelContent})
      Inherits Rhinoceros.ModelContentEnabler(Of TModelContent)

      Public Sub New()
        MyBase.New()
      End Sub

    End Class
#End Region

#Region "IGH_ModelContent"
    Public ReadOnly Property ContentId As String Implements IGH_ModelContent.ContentId
      Get
        ' Nothing when the attributes carry no Id.
        Return CStr(Id?.ToString)
      End Get
    End Property
#End Region

  End Class

End Namespace
