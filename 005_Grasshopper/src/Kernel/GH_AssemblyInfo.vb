Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Base class for the information a component library (*.gha) provides about itself.
  ''' Libraries derive from this class; the component server fills in where and how the
  ''' library was loaded.
  ''' </summary>
  Public MustInherit Class GH_AssemblyInfo

    Friend m_assembly As Assembly
    Friend m_location As String
    Friend m_mechanism As GH_LoadingMechanism = GH_LoadingMechanism.Unknown

    Protected Sub New()
    End Sub

#Region "loading"
    ''' <summary>
    ''' Gets the assembly this library was loaded from.
    ''' </summary>
    Public ReadOnly Property Assembly As Assembly
      Get
        Return If(m_assembly, Me.GetType().Assembly)
      End Get
    End Property

    ''' <summary>
    ''' Gets the file the library was loaded from.
    ''' </summary>
    Public ReadOnly Property Location As String
      Get
        If m_location IsNot Nothing Then Return m_location
        Return Assembly.Location
      End Get
    End Property

    Public ReadOnly Property LoadingMechanism As GH_LoadingMechanism
      Get
        Return m_mechanism
      End Get
    End Property

    ''' <summary>
    ''' Gets whether this library ships with Grasshopper itself: the Grasshopper assembly, or a
    ''' library in the folder of the Grasshopper assembly or its Components subfolder.
    ''' </summary>
    Public ReadOnly Property IsCoreLibrary As Boolean
      Get
        Dim core As Assembly = GetType(GH_AssemblyInfo).Assembly
        If Object.ReferenceEquals(Assembly, core) Then Return True
        If String.IsNullOrEmpty(Location) OrElse String.IsNullOrEmpty(core.Location) Then Return False
        Dim coreFolder As String = Path.GetDirectoryName(Path.GetFullPath(core.Location))
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(Location))
        Return String.Equals(folder, coreFolder, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(folder, Path.Combine(coreFolder, "Components"), StringComparison.OrdinalIgnoreCase)
      End Get
    End Property
#End Region

#Region "description"
    ''' <summary>
    ''' Gets the unique id of the library. By default this is the Guid attribute of the assembly,
    ''' or an id derived from the assembly name.
    ''' </summary>
    Public Overridable ReadOnly Property Id As Guid
      Get
        Dim attribute As GuidAttribute = Assembly.GetCustomAttribute(Of GuidAttribute)()
        Dim parsed As Guid
        If attribute IsNot Nothing AndAlso Guid.TryParse(attribute.Value, parsed) Then Return parsed
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
          Return New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(Assembly.GetName().Name)))
        End Using
      End Get
    End Property

    Public Overridable ReadOnly Property Name As String
      Get
        Return AssemblyName
      End Get
    End Property
    Public Overridable ReadOnly Property Version As String
      Get
        Return AssemblyVersion
      End Get
    End Property
    Public Overridable ReadOnly Property Description As String
      Get
        Return AssemblyDescription
      End Get
    End Property
    Public Overridable ReadOnly Property Icon As Bitmap
      Get
        Return AssemblyIcon
      End Get
    End Property
    Public Overridable ReadOnly Property License As GH_LibraryLicense
      Get
        Return AssemblyLicense
      End Get
    End Property

    Public Overridable ReadOnly Property AssemblyName As String
      Get
        Return Assembly.GetName().Name
      End Get
    End Property
    Public Overridable ReadOnly Property AssemblyVersion As String
      Get
        Return Assembly.GetName().Version.ToString()
      End Get
    End Property
    Public Overridable ReadOnly Property AssemblyDescription As String
      Get
        Return String.Empty
      End Get
    End Property
    Public Overridable ReadOnly Property AssemblyIcon As Bitmap
      Get
        Return Nothing
      End Get
    End Property
    Public Overridable ReadOnly Property AssemblyLicense As GH_LibraryLicense
      Get
        Return GH_LibraryLicense.unset
      End Get
    End Property
    ''' <summary>The licence as the library info dialog shows it.</summary>
    Public Shared Function LicenseToString(ByVal license As GH_LibraryLicense) As String
      Select Case license
        Case GH_LibraryLicense.expired : Return "Expired license"
        Case GH_LibraryLicense.alpha : Return "Alpha release"
        Case GH_LibraryLicense.beta : Return "Beta release"
        Case GH_LibraryLicense.free : Return "Free license"
        Case GH_LibraryLicense.opensource : Return "Open source license"
        Case GH_LibraryLicense.trial : Return "Trial license"
        Case GH_LibraryLicense.commercial : Return "Commercial license"
        Case GH_LibraryLicense.educational : Return "Educational license"
        Case GH_LibraryLicense.developer : Return "Developer license"
        Case GH_LibraryLicense.reseller : Return "Reseller license"
        Case GH_LibraryLicense.other : Return "Other license"
        Case GH_LibraryLicense.wip : Return "Work in progress"
        Case Else : Return "No license data available"
      End Select
    End Function

    Public Overridable ReadOnly Property AuthorName As String
      Get
        Return String.Empty
      End Get
    End Property
    Public Overridable ReadOnly Property AuthorContact As String
      Get
        Return String.Empty
      End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
      Return String.Format("{0} {1}", Name, Version)
    End Function
  End Class
End Namespace
