' Keeps an older Domain² parameter loadable. It stores GH_Interval2D values through the plain
' GH_Param base, without persistent data, and is hidden from the toolbar.
Imports System.Drawing
Imports GH_IO.Serialization
Imports My.Resources
Imports Rhino.Geometry
Imports GH_GUI = Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Interval2D_OBSOLETE
    Inherits GH_Param(Of Types.GH_Interval2D)

    Public Sub New()
      ' The description text itself marks the parameter as obsolete; the category arguments still
      ' place it under Params, Primitive.
      MyBase.New(New GH_InstanceDescription("Domain²", "Domain²", "Contains a collection of 2D number domains. This parameter is obsolete, it has been replaced with a parameter that can store persistent data.", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return Res_ObjectIcons.Param_2DInterval_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim m_html As GH_GUI.HTML.GH_HtmlFormatter = New GH_GUI.HTML.GH_HtmlFormatter(CType(Me, IGH_InstanceDescription))
      m_html.Title = "Domain² parameter"
      m_html.Description = "Represents a collection of two-dimensional domains. 2D Domains are typically used to represent surface UV domains. A 2D domain consists of two 1D domains."
      m_html.ContactURI = "https://forum.example/"

      ' Each AddRemark appends one note to the help page, in the order added and with the same two
      ' palette colours.
      m_html.AddRemark("2D Domains can instantiate themselves from 1D domains. The 1D domain is copied into both the U and the V component.", GH_GUI.HTML.GH_HtmlFormatterPalette.Black, GH_GUI.HTML.GH_HtmlFormatterPalette.White)
      m_html.AddRemark("2D Domains can instantiate themselves from all surface types. In these cases the surface domain is duplicated", GH_GUI.HTML.GH_HtmlFormatterPalette.Black, GH_GUI.HTML.GH_HtmlFormatterPalette.White)
      m_html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_GUI.HTML.GH_HtmlFormatterPalette.Black, GH_GUI.HTML.GH_HtmlFormatterPalette.White)

      Return m_html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Links stored instances to this class, so it must stay unchanged for them to resolve.
        Return New Guid("{FA36C19D-B108-440c-B33D-A0A4642B45CC}")
      End Get
    End Property

  End Class

End Namespace
