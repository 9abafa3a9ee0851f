Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents an Interval2D parameter.
  ''' </summary>
  Public Class Param_Interval2D_OBSOLETE
    Inherits GH_Param(Of GH_Interval2D)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_Interval2D_OBSOLETE"/> class.
    ''' </summary>
    Public Sub New()
      ' Passes the name, nickname, description, category and subcategory to the base description;
      ' the category pair decides where the parameter would be listed if it were shown.
      MyBase.New(New GH_InstanceDescription("二维区间²", "Domain²", "包含一组二维数值区间。此参数已过时，已被可存储持久数据的参数取代", "参数", "初始"))
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter out of the component panels while the class itself
        ' stays usable.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        ' My.Resources is strongly typed, so renaming or removing this icon resource breaks
        ' compilation rather than failing at runtime.
        Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Title, description and contact are set in the initializer; remarks are appended
      ' afterwards, and the page is only rendered at the final return.
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Domain² parameter",
        .Description = "Represents a collection of two-dimensional domains. 2D Domains are typically used to represent surface UV domains. A 2D domain consists of two 1D domains.",
        .ContactURI = "https://forum.example/"
      }

      ' Each remark uses black text on a white background.
      html.AddRemark("2D Domains can instantiate themselves from 1D domains. The 1D domain is copied into both the U and the V component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("2D Domains can instantiate themselves from all surface types. In these cases the surface domain is duplicated", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Gets the unique GUID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Built from a fixed literal on every call, so all instances report the same identifier.
        Return New Guid("{FA36C19D-B108-440c-B33D-A0A4642B45CC}")
      End Get
    End Property

  End Class ' End class
End Namespace ' End namespace
