Option Explicit On

Imports Grasshopper.Plugin

Namespace Grasshopper.Plugin
''' <summary>
''' Each override returns a fixed literal. Nothing is read from settings or the install folder.
''' </summary>
Public Class EH_GrasshopperPluginAttributes
    Inherits RMA.Rhino.MRhinoPlugInAttributes

    ''' <summary>
    ''' Address is the only override built from two literals, joined by ASSERT_Util.lf, rather than
    ''' returned as a single string.
    ''' </summary>
    Public Overrides Function Address() As String
        Return "100 Example Street" + ASSERT_Util.lf + "Springfield, ST 00000"
    End Function

    Public Overrides Function Country() As String
        Return "United States"
    End Function

    Public Overrides Function Email() As String
        Return "developer@mail.example"
    End Function

    ''' <summary>
    ''' Fax and Phone return the same fixed value, so a caller cannot tell the two fields apart by
    ''' their content.
    ''' </summary>
    Public Overrides Function Fax() As String
        Return ""
    End Function

    Public Overrides Function Organization() As String
        Return "Example Software Ltd."
    End Function

    Public Overrides Function Phone() As String
        Return ""
    End Function

    ''' <summary>
    ''' UpdateURL and Website are separate overrides with their own literals, so either can change
    ''' without touching the other.
    ''' </summary>
    Public Overrides Function UpdateURL() As String
        Return "http://updates.vendor.example/"
    End Function

    Public Overrides Function Website() As String
        Return "http://www.vendor.example"
    End Function

End Class
End Namespace
