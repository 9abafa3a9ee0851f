' Declares a persistent parameter for three-dimensional transformations. Both prompts cancel and
' the value menu items are disabled, so data enters only through casting from a Rhino Transform.
' The help page describes the parameter and notes how failed conversions are reported.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.HTML
Imports My.Resources


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Transform
  Inherits GH_PersistentParam(Of GH_Transform)
    ''' <summary>
    ''' Initializes a new instance of the class.
    ''' </summary>
    Public Sub New()
    MyBase.New(New GH_InstanceDescription("Transform", "Transform", "Contains a collection of three-dimensional transformations", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Transform
      return new GH_Transform()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Transform
      ' Only Rhino Transform values are wrapped; anything else returns Nothing from this method.
      If TypeOf data Is Transform Then
        Return New GH_Transform(CType(data, Transform))
      End if
      Return Nothing
    End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_Transform) As GH_GetterResult
    ' Transforms cannot be picked interactively, so both prompts report cancel.
    Return GH_GetterResult.cancel
  End Function
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Transform)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Seventh toolbar tier, shown inside a dropdown.
            Return GH_Exposure.septenary Or  GH_Exposure.dropdown
        End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Transform_24x24
      End Get
    End Property

  ''' <summary>
  ''' Assembles the help page from a title, a description and a remark on failed casts.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New GH_HtmlFormatter(Me)
    html.Title = "Transform parameter"
    html.Description = "Represents a collection of three-dimensional linear transforms. Transforms can consist of both affine transformations such as translation and rotations and non-affine transformations such as shearing and tapering."
        html.ContactURI = "https://discourse.teltera.com/"
    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    Return html.HtmlFormat()
  End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' Shown disabled, so the menu lists the option without allowing manual entry.
      Dim item As New ToolStripMenuItem("Set one Transform")
      item.Enabled = False
      Return item
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Disabled like the single-value item; multiple transforms cannot be entered by hand either.
      Dim item As New ToolStripMenuItem("Set multiple Transforms")
      item.Enabled = False
      Return item
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{28F40E48-E739-4211-91BD-F4AEFA5965F8}")
      End Get
    End Property
  End Class
End Namespace
