' A parameter type holding two-dimensional intervals as GH_Interval2D, with a fixed id, an icon
' and HTML help, and no menu or prompt overrides.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Interval2D_OBSOLETE
    Inherits GH_Param(Of Types.GH_Interval2D)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Param_Interval2D_OBSOLETE class.
    ''' </summary>
    Public Sub New()
      ' The description passed here states that the parameter is obsolete and has been replaced by
      ' a parameter that stores persistent data.
      MyBase.New(New GH_InstanceDescription("Domain²", "Domain²", "包含一组二维数字区间。此参数已过时，已被替换为可以存储持久性数据的参数.", "Params", "Primitive"))
    End Sub
#End Region

#Region "Component Properties"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' A hidden exposure keeps the parameter off the component panels.
        Return GH_Exposure.hidden
      End Get
    End Property

  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
    End Get
  End Property
#End Region

#Region "HTML help"
  ''' <summary>
  ''' The help text is built from three remarks, covering creation from one-dimensional intervals,
  ''' creation from surfaces, and failed conversions.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Domain² parameter",
        .Description = "表示一组二维区间。二维区间通常用于表示曲面的UV区间。二维区间由两个一维区间组成.",
        .ContactURI = "https://support.example/"
        }
    help.AddRemark(
         "二维区间可以从一维区间实例化。一维区间被复制到U和V分量中。",
         GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    help.AddRemark(
         "二维区间可以从全部曲面类型中实例化。在此情况下，曲面区间被复制",
         GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    help.AddRemark(
         "若面临不可塑造的数据，该参数将包含每个失败转换的错误消息",
         GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Return help.HtmlFormat
  End Function
#End Region

#Region "Sticky"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This fixed id lets saved documents still resolve to this parameter type.
        Return New System.Guid("{FA36C19D-B108-440c-B33D-A0A4642B45CC}")
      End Get
    End Property
#End Region
  End Class
End Namespace
