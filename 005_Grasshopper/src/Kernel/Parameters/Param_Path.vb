' Stores file or folder paths as GH_String values, with support for persistent data. It builds its
' instance description, reports hidden exposure, answers the single-value prompt with cancel, and
' supplies its icon and help page.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Path : Inherits GH_PersistentParam(Of GH_String)

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the Url Path parameter class.
    ''' </summary>
    Public Sub New()
      ' The five strings are passed in this order: name, nickname, description, category and
      ' subcategory.
      MyBase.New(New GH_InstanceDescription("Uri path", "Uri", "Represents a collection of file or folder paths", "Params", "Primitive"))
    End Sub
#End Region

#Region "Casting"
    ''' <summary>
    ''' Returns a blank GH_String whenever the base class needs a fresh instance.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the regular toolbar panels.
        Return Grasshopper.Kernel.GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Returns cancel straight away without asking the user, so no value is ever set through this
    ''' prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Function Prompt_SingleFile(ByRef value As GH_String) As GH_GetterResult
      Dim Picker As New OpenFileDialog

    End Function
    Protected Function Prompt_SingleFolder(ByRef value As GH_String) As GH_GetterResult

    End Function
    Protected Function Prompt_SingleUrl(ByRef value As GH_String) As GH_GetterResult

    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult

    End Function

    ''' <summary>
    ''' Supplies the 24×24 icon from the object icon resources.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property
#End Region

#Region "HTML help"
    ''' <summary>
    ''' Builds the help page from a title, a description and two remarks about where path values
    ''' come from.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Path parameter"
      html.Description = "Represents a collection of Uri path strings. Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@mail.example"
      html.AddRemark("Path parameters are used by components which need to read or write data to local or remote files/folders.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Since it is not possible to verify the validity of a Uri format, it is usually better to specify a persistent value rather than to inherit String data from elsewhere which may or may not be a valid Uri.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function
#End Region

#Region "IGH_Goo Identity Methods"
    ''' <summary>
    ''' A fixed identifier for this parameter type. It must stay unchanged for anything that looks
    ''' the type up by it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{6F54D4B5-3D9D-483f-A46C-1DF63881122B}")
      End Get
    End Property
#End Region
  End Class
End Namespace
