''' <summary>
''' Registers the plug-in with Grasshopper by supplying its name, description, icon, license status,
''' version string, author details and a fixed GUID that identifies the assembly. Every member is a
''' read-only override returning a constant or an embedded resource.
''' </summary>
Public Class GalapagosInfo
  Inherits Grasshopper.Kernel.GH_AssemblyInfo

  Public Overrides ReadOnly Property Description As String
    Get
      Return "Implements the Galapagos Evolutionary Solver within Grasshopper."
    End Get
  End Property

  Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.Galapagos_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property License As Grasshopper.Kernel.GH_LibraryLicense
    Get
      Return Grasshopper.Kernel.GH_LibraryLicense.wip
    End Get
  End Property

  Public Overrides ReadOnly Property Name As String
    Get
      Return "Galapagos"
    End Get
  End Property

  Public Overrides ReadOnly Property Version As String
    Get
      Return "1.0.0.0"
    End Get
  End Property

  Public Overrides ReadOnly Property Id As System.Guid
    Get
      Return New Guid("{E69797FD-7922-4824-A578-ABDECEDAA4AE}")
    End Get
  End Property

  Public Overrides ReadOnly Property AuthorName As String
    Get
      Return "Jordan Example"
    End Get
  End Property

  Public Overrides ReadOnly Property AuthorContact As String
    Get
      Return "jordan@mail.example"
    End Get
  End Property
End Class
