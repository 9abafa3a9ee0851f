' An upgrader and the library information for the Grasshopper core assembly. The upgrader replaces
' a saved component whose id equals UpgradeFrom with the component whose id equals UpgradeTo. The
' GH_AssemblyInfo subclass supplies the library's name, description, version, license, icon and
' id.
Imports System

Namespace Grasshopper.Kernel.Components

  Public Class Upgrade_StreamGateComponent
    Implements IGH_UpgradeObject

    Public Function Upgrade(target As IGH_DocumentObject, document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade
      Dim _target As IGH_Component = TryCast(target, IGH_Component)
      If _target Is Nothing Then Return Nothing

      ' Unlike the clean-tree upgrader, no parameters are added; the result of SwapComponents,
      ' Nothing included, is returned as is.
      Return GH_UpgradeUtil.SwapComponents(_target, UpgradeTo)
    End Function

    Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        Return New Guid("{D6313940-216B-487f-B511-6C8A5B87EAE7}")
      End Get
    End Property

    Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        Return New Guid("{71FCC052-6ADD-4d70-8D97-CFB37EA9D169}")
      End Get
    End Property

    Public ReadOnly Property Version As Date Implements IGH_UpgradeObject.Version
      Get
        Return New Date(2011, 12, 7, 16, 10, 0)
      End Get
    End Property

  End Class

  ''' <summary>
  ''' EditorBrowsable Never hides this class from code completion in editors.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Class GH_GrasshopperLibraryInfo
    Inherits GH_AssemblyInfo

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Grasshopper"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Grasshopper core library"
      End Get
    End Property
    Public Overrides ReadOnly Property Version As String
      Get
        ' The version text is read from Versioning.VersionString, so it follows the build's
        ' version string.
        Return Versioning.VersionString
      End Get
    End Property
    Public Overrides ReadOnly Property License As GH_LibraryLicense
      Get
        ' The library is reported with the commercial license value.
        Return GH_LibraryLicense.commercial
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Grasshopper_Core_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Id As Guid
      Get
        Return New Guid("{E0D8B0DC-549E-442b-91BB-F975C585C42A}")
      End Get
    End Property
    Public Overrides ReadOnly Property AuthorName As String
      Get
        Return "Robert TelteRa & Associates"
      End Get
    End Property
    Public Overrides ReadOnly Property AuthorContact As String
      Get
        Return "https://discourse.teltera.com/c/grasshopper/"
      End Get
    End Property
  End Class
End Namespace
