' Implements a transform parameter holding GH_Transform values, converting only
' Rhino.Geometry.Transform input directly. It offers no way to enter values by hand. Both prompts
' cancel, and both custom menu items are created disabled, so data can only arrive from connected
' sources.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Provides a Parameter Type for Grasshopper Transform data.
  ''' </summary>
  Public Class Param_Transform
    Inherits GH_PersistentParam(Of GH_Transform)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Transform", "Transform", "Contains a collection of three-dimensional transformations", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Transform
      Return New GH_Transform()
    End Function

    ''' <summary>
    ''' A Rhino Transform structure is wrapped in a new GH_Transform; anything else makes this
    ''' override return Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Transform
      If (TypeOf (data) Is Rhino.Geometry.Transform) Then Return New GH_Transform(CType(data, Rhino.Geometry.Transform))
      Return Nothing
    End Function

    ''' <summary>
    ''' Cancelling here and in Prompt_Plural means no user prompt can produce transform data.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Transform) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Transform)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combines the septenary and dropdown flags into one exposure value.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Transform_24x24
      End Get
    End Property

#Region "UI elements"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Transform parameter"
      html.Description = "Represents a collection of three-dimensional linear transforms. Transforms " +
                         "can consist of both affine transformations such as translation and rotations " +
                         "and non-affine transformations such as shearing and tapering."
      html.ContactURI = "https://discourse.example/"
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Returned disabled, so the menu shows the entry but clicking it does nothing.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("Set one Transform")
      item.Enabled = False
      Return item
    End Function
    ''' <summary>
    ''' Also disabled; together with the single-value item, this means persistent transforms cannot
    ''' be set from the menu.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("Set multiple Transforms")
      item.Enabled = False
      Return item
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The Guid is parsed from a constant literal, so every call yields the same identifier.
        Return New Guid("{28F40E48-E739-4211-91BD-F4AEFA5965F8}")
      End Get
    End Property

#End Region

  End Class

End Namespace
