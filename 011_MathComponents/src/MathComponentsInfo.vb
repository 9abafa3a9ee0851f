' Supplies the library-level metadata that Grasshopper reads for this assembly: display name,
' icon, description, license kind, version string and author details. Every member is a constant
' override of GH_AssemblyInfo, with no state or logic of its own.
Imports System.Drawing
Imports Grasshopper.Kernel


Public Class MathComponentsInfo
    Inherits GH_AssemblyInfo


    Public Overrides ReadOnly Property AssemblyName() As String
        Get
            Return "Math Components"
        End Get
    End Property
    Public Overrides ReadOnly Property AssemblyIcon() As Bitmap
        Get
            Return My.Resources.MathComponentsLibrary
        End Get
    End Property
    Public Overrides ReadOnly Property AssemblyDescription() As String
        Get
            Return "Provides components for various mathematical and programmatic operations"
        End Get
    End Property

    Public Overrides ReadOnly Property AssemblyLicense() As GH_LibraryLicense
        Get
            ' Declares the library's license category as open source in the assembly metadata.
            Return GH_LibraryLicense.opensource
        End Get
    End Property
    Public Overrides ReadOnly Property AssemblyVersion() As String
        Get
            Return "1.0.0.0"
        End Get
    End Property


    Public Overrides ReadOnly Property AuthorName() As String
        Get
            Return "Sample Tools Group"
        End Get
    End Property
    Public Overrides ReadOnly Property AuthorContact() As String
        Get
            Return "http://www.grasshopper3d.com"
        End Get
    End Property

End Class
