' Exposes an ordinary assembly through GH_AssemblyInfo, with all metadata gathered once in the
' constructor. For a .rhp file whose path yields a plug-in id, Rhino's plug-in info supplies the
' id, icon, version, name, description, organization and email. Name, description and author still
' empty are then taken from assembly attributes. The property getters fall back further to
' base-class values or to the assembly's own name and version.
Imports System.IO
Imports System.Reflection
Imports Rhino.PlugIns

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Utility class for using the <see cref="GH_AssemblyInfo"/> interface
  ''' with ordinary assemblies.</summary>
  Public NotInheritable Class GH_AssemblyInfoStub : Inherits GH_AssemblyInfo

    ''' <summary>
    ''' Nullable so Id can tell a found plug-in id from none. It stays Nothing for non-.rhp files or
    ''' an empty id.
    ''' </summary>
    Private ReadOnly m_id As Guid?

    Private ReadOnly m_icon As Bitmap

    Private ReadOnly m_version As String

    Private ReadOnly m_name As String

    Private ReadOnly m_description As String

    Private ReadOnly m_author As String

    Private ReadOnly m_contact As String


    ''' <summary>Initializes a new instance of the <see
    ''' cref="GH_AssemblyInfoStub"/> class.</summary>
    Public Sub New(ByVal assembly As Assembly)
      If assembly Is Nothing Then
        Throw New ArgumentNullException("assembly")
      End If

      Me.m_assembly = assembly
      Me.m_location = assembly.Location

      ' The extension test ignores case, so ".rhp" and ".RHP" both match.
      If String.Equals(Path.GetExtension(m_location), ".RHP", StringComparison.OrdinalIgnoreCase) Then
        Dim pid As Guid = Global.Rhino.PlugIns.PlugIn.IdFromPath(m_location)
        ' An empty id means no plug-in was identified, so all plug-in metadata is skipped.
        If pid <> Guid.Empty Then
          Me.m_id = pid
          Dim info = Global.Rhino.PlugIns.PlugIn.GetPlugInInfo(pid)
          If info IsNot Nothing Then
            Me.m_icon = info.Icon(New Size(24, 24))
            Me.m_version = info.Version
            Me.m_name = info.Name
            Me.m_description = info.Description
            Me.m_author = info.Organization
            Me.m_contact = info.Email
          End If
        End If
      End If

      ' Attribute fallbacks. The null-conditional leaves the field Nothing when the attribute is
      ' absent.
      If String.IsNullOrEmpty(Me.m_name) Then
        Me.m_name = Me.m_assembly.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
      End If

      If String.IsNullOrEmpty(Me.m_description) Then
        Me.m_description = Me.m_assembly.GetCustomAttribute(Of AssemblyDescriptionAttribute)()?.Description
      End If

      If String.IsNullOrEmpty(Me.m_author) Then
        Me.m_author = Me.m_assembly.GetCustomAttribute(Of AssemblyCompanyAttribute)()?.Company
      End If
    End Sub

    Public Overrides ReadOnly Property Id As Guid
      Get
        ' Uses the base Id only when no plug-in id was stored.
        Return If(m_id, MyBase.Id)
      End Get
    End Property

    Public Overrides ReadOnly Property AssemblyIcon As Bitmap
      Get
        Return If(m_icon, MyBase.AssemblyIcon)
      End Get
    End Property

    Public Overrides ReadOnly Property AssemblyVersion As String
      Get
        Return If(Not String.IsNullOrEmpty(m_version), m_version, m_assembly.GetName().Version.ToString())
      End Get
    End Property

    Public Overrides ReadOnly Property AssemblyName As String
      Get
        Return If(Not String.IsNullOrEmpty(m_name), m_name, m_assembly.GetName().Name)
      End Get
    End Property

    Public Overrides ReadOnly Property AssemblyDescription As String
      Get
        ' Unlike name and version, only Nothing falls back here. An empty description from the
        ' attribute is returned unchanged.
        Return If(m_description, MyBase.AssemblyDescription)
      End Get
    End Property

    Public Overrides ReadOnly Property AuthorName As String
      Get
        Return If(m_author, MyBase.AuthorName)
      End Get
    End Property

    Public Overrides ReadOnly Property AuthorContact As String
      Get
        Return If(m_contact, MyBase.AuthorContact)
      End Get
    End Property

  End Class
End Namespace
