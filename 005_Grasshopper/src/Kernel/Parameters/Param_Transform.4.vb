' Declares a persistent parameter for GH_Transform values that arrive only through wires or
' casting. Both prompts return cancel and both set entries in the menu are disabled. PreferredCast
' wraps raw Rhino Transform objects, and HtmlHelp_Source supplies the text of the help page.
Imports System.Collections.Generic
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a data param that holds one or more geometric transforms.
  ''' </summary>
  Public Class Param_Transform
    Inherits GH_PersistentParam(Of GH_Transform)

    #Region "Constructor"

    ''' <summary>
    ''' Create a new instance of the Param_Transform class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("变形", "变形", "包含三维变形的集合", "参数", "几何"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Transform
      Return New GH_Transform()
    End Function

    ''' <summary>
    ''' If a transform is dragged on the canvas or scripted in, cast it to the desired Goo structure.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Transform
      ' A Transform is wrapped in new goo. Any other object gets Nothing from this method.
      If TypeOf data Is Transform Then Return New GH_Transform(CType(data, Transform))
      Return Nothing
    End Function

    #End Region

    #Region "Input and Output"

    ''' <summary>
    ''' Both prompts decline, so there is no viewport input for transforms.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Transform) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Transform)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    #End Region

    #Region "Custom UI"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Transform_24x24
      End Get
    End Property

    ''' <summary>
    ''' Builds the help page from a title, a description covering affine and non-affine transforms,
    ''' and a remark on failed conversions.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      H.Title = "Transform parameter"
      H.Description = _
        "Represents a collection of three-dimensional linear transforms. " & _
        "Transforms can consist of both affine transformations such as " & _
        "translation and rotations and non-affine transformations such " & _
        "as shearing and tapering."
      H.ContactURI = "https://discourse.teltera.com/"
      H.AddRemark( _
        "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
         GH_HtmlFormatterPalette.Black, _
         GH_HtmlFormatterPalette.White)
      Return H.HtmlFormat()
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The entry is shown but disabled, so transforms cannot be entered by hand. The multi-value
      ' entry below follows the same pattern.
      Dim item As New ToolStripMenuItem("设置一个变形数据")
      item.Enabled = False
      Return item
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("设置多个变形数据")
      item.Enabled = False
      Return item
    End Function

    #End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{28F40E48-E739-4211-91BD-F4AEFA5965F8}")
      End Get
    End Property

  End Class
End Namespace
