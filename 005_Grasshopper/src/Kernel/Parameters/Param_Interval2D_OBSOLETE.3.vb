' Defines a retired parameter type that holds two-dimensional number domains (GH_Interval2D). It
' derives from GH_Param rather than a persistent-parameter base, so it stores no user-set values.
' Its hidden exposure keeps it off the toolbar, while its fixed Guid lets existing definitions
' still resolve to it. The remaining members supply the icon and the help page.
Imports System
Imports System.Drawing

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Not4
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
Public Class Param_Interval2D_OBSOLETE
	Inherits GH_Param(Of GH_Interval2D)

#Region "Constructors"

	Public Sub New()
		MyBase.New(New GH_InstanceDescription("Domain²", "Domain²", "Contains a collection of 2D number domains. This parameter is obsolete, it has been replaced with a parameter that can store persistent data.", "Params", "Primitive"))
	End Sub

#End Region

#Region "UI Methods"

	Public Overrides ReadOnly Property Exposure() As GH_Exposure
		Get
			' Hidden exposure removes it from the component panels; instances that already exist
			' keep working.
			Return GH_Exposure.hidden
		End Get
	End Property

	Protected Overrides ReadOnly Property Icon() As Bitmap
		Get
			Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
		End Get
	End Property

#End Region

#Region "HtmlHelp"

	Protected Friend Overrides Function HtmlHelp_Source() As String

		Dim html As New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me) With {
			   .Title = "Domain² parameter",
			   .Description = "Represents a collection of two-dimensional domains. 2D Domains are typically used to represent surface UV domains. A 2D domain consists of two 1D domains.",
			   .ContactURI = "https://discourse.teltera.com/"
		   }

		' Each remark is drawn in black on white, unlike the red warning on the generic parameter.
		html.AddRemark("2D Domains can instantiate themselves from 1D domains. The 1D domain is copied into both the U and the V component.", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
		html.AddRemark("2D Domains can instantiate themselves from all surface types. In these cases the surface domain is duplicated", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
		html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)

		Return html.HtmlFormat()
	End Function

#End Region

#Region "GUID binding"
	''' <summary>
	''' Constant value; each call builds a new Guid with the same contents.
	''' </summary>
	Public Overrides ReadOnly Property ComponentGuid() As System.Guid
		Get
			Return New Guid("{FA36C19D-B108-440c-B33D-A0A4642B45CC}")
		End Get
	End Property
#End Region

End Class
End Namespace
